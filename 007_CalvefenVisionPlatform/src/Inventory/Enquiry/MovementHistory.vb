' Holds the filter for a product's stock-movement enquiry: a date window chosen by a DateChoice
' preset or typed in under Custom. It also lazily supplies the matching movement lines. Fetching
' sets the last-month preset and runs its rule, which fills StartDate and EndDate from the system
' date. The line list loads on first read from the Id, dates and StructuredProduct flag in force
' then, and stays cached until InvalidateData resets it.
Imports System.Security
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry

Namespace Inventory.Enquiry

    <Serializable()> _
    Public Class MovementHistory
        Inherits CalvefenBusinessBase(Of MovementHistory)
        Implements IInvalidateViewData

#Region " Business Methods "

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        Public Property StartDate As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        Public Property EndDate As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        Public Property DateRange As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of MovementLineInfoList) = RegisterProperty(Of MovementLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList As MovementLineInfoList
            Get
                ' Nothing means no list has been fetched since the last InvalidateData, so the
                ' query runs with the current Id, dates and flag. Later reads return the cached
                ' list even if those values have since changed.
                If ReadProperty(_LineListProperty) Is Nothing Then LoadProperty(_LineListProperty, MovementLineInfoList.GetList(Id, StartDate, EndDate, StructuredProduct))
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        Private Shared ReadOnly _StructuredProductProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StructuredProduct)
        Public Property StructuredProduct As Boolean
            Get
                Return GetProperty(_StructuredProductProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_StructuredProductProperty, value)
            End Set
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Public Shared Function GetObject(ByVal id As Integer, StructuredProduct As Boolean) As MovementHistory
            ' An id of zero or less creates a new object through the data portal, guarded by
            ' CanAdd. Any positive id is fetched as a product with the given StructuredProduct
            ' flag.
            If id <= 0 Then
                If Not CanAdd() Then
                    Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(MovementHistory).Name))
                End If

                Return DataPortal.Create(Of MovementHistory)()
            Else
                ' Throws only when the user has neither edit nor access rights, so either one is
                ' enough to open an existing history.
                If Not CanEdit() AndAlso Not CanAccess() Then
                    Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(MovementHistory).Name))
                End If

                Return DataPortal.Fetch(Of MovementHistory)(New ProductCriteria(id, StructuredProduct))
            End If
        End Function

#End Region

#Region " Business and Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' ValidateStartEnd hangs on StartDate alone; the dependency below makes it rerun when
            ' EndDate changes too.
            ValidationRules.AddRule(Of MovementHistory)(AddressOf ValidateStartEnd, _StartDateProperty)
            ' Always returns True; it is registered for its side effect of recomputing both dates
            ' whenever DateRange changes.
            ValidationRules.AddRule(Of MovementHistory)(AddressOf SetStartEndDate, _DateRangeProperty)

            ' Setting EndDate rechecks StartDate's rules.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

        End Sub


        Private Shared Function ValidateStartEnd(target As MovementHistory, e As RuleArgs) As Boolean
            ' Equal dates pass; only a start strictly after the end breaks the rule, which is
            ' reported against StartDate.
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If
            Return True
        End Function

        Private Shared Function SetStartEndDate(ByVal target As MovementHistory, e As RuleArgs) As Boolean
            ' Each preset ends at the user-default system date and starts one month, three months,
            ' one year or three years earlier. AddMonths clamps to the last valid day, so a 31st
            ' stepped back into a 30-day month lands on the 30th. A choice not listed, such as
            ' Custom, leaves both dates unchanged.
            Select Case target.DateRange
                Case DateChoice.LastMonth
                    ' LoadProperty is used because CanWriteProperty refuses these dates under any
                    ' preset, and it triggers no rules.
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            End Select
            ' Needed because LoadProperty skips rule checking; this reruns ValidateStartEnd on the
            ' new dates.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)
            Return True
        End Function

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' Start and end dates are writable only under Custom, since every preset derives them.
            ' Other properties fall through to the base check.
            If ((propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name) AndAlso _
                    DateRange <> DateChoice.Custom) Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Interface Implementations "

        ''' <summary>
        ''' For the IInvalidateViewData - Clear out all the data on this object.
        ''' </summary>
        ''' <remarks>If you add data to this object, please add it in here too.</remarks>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            ' Resetting to Nothing makes the next LineList read query again.
            LoadProperty(_LineListProperty, CType(Nothing, MovementLineInfoList))
        End Sub

#End Region

#Region " Data Access & Factory Hooks "

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of MovementHistory, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ' Must follow the DateRange load, because the rule reads DateRange to pick the dates
            ' and LoadProperty does not trigger it.
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As ProductCriteria)
            ' Same sequence as the fetch above, also storing the flag that LineList passes to its
            ' query.
            LoadProperty(_IdProperty, criteria.ProductId)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            LoadProperty(_StructuredProductProperty, criteria.StructuredProduct)
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()
        End Sub


#End Region

#Region "Criteria"

        ''' <summary>
        ''' Carries the product id and StructuredProduct flag from GetObject to DataPortal_Fetch;
        ''' the flag defaults to False.
        ''' </summary>
        <Serializable()> _
     Private Class ProductCriteria
            Inherits CriteriaBase

            Private _productId As Integer
            Private _StructuredProduct As Boolean

            Public ReadOnly Property ProductId() As Integer
                Get
                    Return _productId
                End Get
            End Property

            Public ReadOnly Property StructuredProduct() As Boolean
                Get
                    Return _StructuredProduct
                End Get
            End Property

            Public Sub New(ByVal productId As Integer, Optional StructuredProduct As Boolean = False)
                _productId = productId
                _StructuredProduct = StructuredProduct
            End Sub

        End Class

#End Region

    End Class

End Namespace
