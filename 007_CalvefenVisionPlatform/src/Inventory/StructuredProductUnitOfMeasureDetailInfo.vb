Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory

    ''' <summary>
    ''' One unit of measure for a structured product. It carries flags only and no conversion
    ''' factor.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class StructuredProductUnitOfMeasureDetailInfo
        Inherits CalvefenReadOnlyBase(Of StructuredProductUnitOfMeasureDetailInfo)

#Region " Attributes "

        ''' <summary>
        ''' Each PropertyInfo is registered once for the type and shared by every instance. The
        ''' lambda ties it to the public property of the same name, and GetProperty and LoadProperty
        ''' use it as the key for that property's stored value.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Private Shared ReadOnly _BaseProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Base)
        Private Shared ReadOnly _CanSellProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanSell)
        ''' <summary>
        ''' No property has a setter, so these seven values stay fixed once Child_Fetch has loaded
        ''' them.
        ''' </summary>
        Private Shared ReadOnly _CanBuyProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanBuy)

#End Region

#Region " Properties "

        ''' <summary>
        ''' Overrides the base class member, so code working through the base type gets the
        ''' UnitOfMeasureId column value loaded in Child_Fetch.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property
        Public ReadOnly Property Base() As Boolean
            Get
                Return GetProperty(_BaseProperty)
            End Get
        End Property
        Public ReadOnly Property CanSell() As Boolean
            Get
                Return GetProperty(_CanSellProperty)
            End Get
        End Property
        Public ReadOnly Property CanBuy() As Boolean
            Get
                Return GetProperty(_CanBuyProperty)
            End Get
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private so that other code cannot create an instance directly. The data portal builds
        ''' the instance itself when GetObject asks for it.
        ''' </summary>
        Private Sub New()
            ' require use of factory method
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Reads the reader's current row. The caller moves the reader on.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As StructuredProductUnitOfMeasureDetailInfo
            ' The one-element array becomes the single argument passed to Child_Fetch. The data
            ' portal finds that method by its parameter type, so the reader's type must match that
            ' parameter.
            Return DataPortal.FetchChild(Of StructuredProductUnitOfMeasureDetailInfo)(New Object() {dr})
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Every column is read by name, so the order of these calls does not matter. Each
            ' named column must still be present in the reader's current row.
            With edr

                LoadProperty(_IdProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_CanSellProperty, .GetBoolean("CanSell"))
                ' The CanBuy property is filled from the CanPurchase column.
                LoadProperty(_CanBuyProperty, .GetBoolean("CanPurchase"))
                ' The Base property is filled from the IsDefault column.
                LoadProperty(_BaseProperty, .GetBoolean("IsDefault"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                ' Code and Description are not trimmed or checked here, so they stay exactly as
                ' the reader returns them.
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' The Active property is filled from the IsActive column.
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

            End With

        End Sub

#End Region

    End Class

End Namespace
