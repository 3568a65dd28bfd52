' Holds one product row of a price scale update, with its current price on the destination scale,
' a proposed new price the user can edit and an Include flag. The list creates each row from a
' reader record through GetObject, which the data portal routes to Child_Create. Child_Create
' loads every property directly and derives the new price from the source price and a percentage.
' It then runs the rules so that a missing source price shows as a warning.
Imports Calvefen.Vision.Platform.Core
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Csla.Validation

Namespace Inventory

<Serializable()> _
Public Class PriceScaleUpdateWizardInfo
    Inherits CalvefenGeneralBusinessBase(Of PriceScaleUpdateWizardInfo)

#Region " Business methods "

#Region " Properties "

    ''' <summary>
    ''' Id is not read from the data row; Child_Create assigns it from GetNextId.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)
    Public ReadOnly Property ProductId As Integer
        Get
            Return GetProperty(_ProductIdProperty)
        End Get
    End Property

    Private Shared ReadOnly _ProductCodeAndDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductCodeAndDescription)
    Public ReadOnly Property ProductCodeAndDescription As String
        Get
            Return GetProperty(_ProductCodeAndDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _PriceScaleIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PriceScaleId)
    Public ReadOnly Property PriceScaleId As Integer
        Get
            Return GetProperty(_PriceScaleIdProperty)
        End Get
    End Property

    Private Shared ReadOnly _OldPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.OldPrice)
    Public ReadOnly Property OldPrice As Decimal
        Get
            Return GetProperty(_OldPriceProperty)
        End Get
    End Property

    Private Shared ReadOnly _NewPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.NewPrice)
    <PositiveRange()> _
    Public Property NewPrice As Decimal
        Get
            Return GetProperty(_NewPriceProperty)
        End Get
        Set(value As Decimal)
            SetProperty(_NewPriceProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Include)
    ''' <summary>
    ''' Include starts True when a source price was found and False otherwise. The setter goes
    ''' through SetProperty, so a change made by the user marks the object changed and reruns its
    ''' rules.
    ''' </summary>
    Public Property Include As Boolean
        Get
            Return GetProperty(_IncludeProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IncludeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SourceIsNullProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SourceIsNull)
    ''' <summary>
    ''' This private flag is set once in Child_Create and read only by ValidateSource.
    ''' </summary>
    Private ReadOnly Property SourceIsNull As Boolean
        Get
            Return GetProperty(_SourceIsNullProperty)
        End Get
    End Property

#End Region

#Region " Business Rules "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' The rule hangs on ProductCodeAndDescription, so the warning is reported against the
        ' displayed product text even though the rule tests SourceIsNull.
        ValidationRules.AddRule(Of PriceScaleUpdateWizardInfo)(AddressOf ValidateSource, _ProductCodeAndDescriptionProperty)
    End Sub

    ''' <summary>
    ''' Returning False records a broken rule at Warning severity rather than Error, carrying the
    ''' description below. A row that has a source price passes with True.
    ''' </summary>
    Private Shared Function ValidateSource(target As PriceScaleUpdateWizardInfo, e As RuleArgs) As Boolean
        If target.SourceIsNull Then
            e.Description = "The source price scale did not exist for this product"
            e.Severity = RuleSeverity.Warning
            Return False
        End If

        Return True
    End Function

#End Region

#End Region

#Region " CSLA Framework Usage "

#Region " Factory Methods "

    Private Sub New()
        ' require use of factory methods 
    End Sub

    ''' <summary>
    ''' The list calls this once per reader row. DataPortal.CreateChild forwards the same three
    ''' arguments to Child_Create, and priceScaleId is the destination scale id passed down by the
    ''' list.
    ''' </summary>
    Friend Shared Function GetObject(edr As ExtendedSafeDataReader, percentage As Decimal, priceScaleId As Integer) As PriceScaleUpdateWizardInfo
        Return DataPortal.CreateChild(Of PriceScaleUpdateWizardInfo)(edr, percentage, priceScaleId)
    End Function

    Private Sub Child_Create(edr As ExtendedSafeDataReader, percentage As Decimal, priceScaleId As Integer)
        With edr
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_ProductIdProperty, .GetInteger("ProductId"))
            LoadProperty(_ProductCodeAndDescriptionProperty,
                         String.Format("{0} ({1})", .GetString("Code"), .GetString("Description")))
            LoadProperty(_OldPriceProperty, .GetDecimal("OldPrice"))
            LoadProperty(_PriceScaleIdProperty, priceScaleId)

            ' With no source price the row keeps its old price as the new price, is flagged for
            ' the warning and is excluded by default, so it is not changed unless the user ticks
            ' it.
            If .IsDBNull("SourcePrice") Then
                LoadProperty(_NewPriceProperty, .GetDecimal("OldPrice"))
                LoadProperty(_SourceIsNullProperty, True)
                LoadProperty(_IncludeProperty, False)
            Else
                ' The new price is the source price raised by percentage and rounded to five
                ' places, with halves rounded away from zero. For example, a source of 3 with
                ' 12.345678 percent gives 3 × 1.12345678 = 3.37037034, which is stored as 3.37037.
                ' A negative percentage lowers the price.
                LoadProperty(_NewPriceProperty, Decimal.Round(.GetDecimal("SourcePrice") * (1 + (percentage / 100)), 5, MidpointRounding.AwayFromZero))
                LoadProperty(_SourceIsNullProperty, False)
                LoadProperty(_IncludeProperty, True)
            End If
        End With

        MyBase.Child_Create()
        ' LoadProperty does not run rules, so CheckRules is needed here for ValidateSource to
        ' register its warning on a newly created row.
        CheckRules()

    End Sub

#End Region

#End Region

#Region " Data Access "

#End Region

End Class

End Namespace
