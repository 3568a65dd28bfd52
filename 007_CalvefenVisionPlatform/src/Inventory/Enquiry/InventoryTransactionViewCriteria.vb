' Criteria object carrying a date range and a product id for inventory transaction views. Each
' value is set once in the constructor and exposed only through read-only properties, so an
' instance cannot change after it is built.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Inventory.Enquiry

    <Serializable()>
    Public NotInheritable Class InventoryTransactionViewCriteria
        Inherits CriteriaBase

#Region " Properties "

        Private _startDate As Date
        ''' <summary> The criteria start date </summary>
        Public ReadOnly Property StartDate() As Date
            Get
                Return _startDate
            End Get
        End Property

        Private _endDate As Date
        ''' <summary> The criteria end date </summary>
        Public ReadOnly Property EndDate() As Date
            Get
                Return _endDate
            End Get
        End Property


        Private _productId As Integer
        ''' <summary> An id of product </summary>
        Public ReadOnly Property ProductId() As Integer
            Get
                Return _productId
            End Get
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Stores the arguments exactly as given. It does not check that startDate precedes endDate
        ''' or that productId refers to an existing product, so callers must supply a sensible
        ''' range.
        ''' </summary>
        Public Sub New(ByVal startDate As Date, ByVal endDate As Date, ByVal productId As Integer)

            _startDate = startDate
            _endDate = endDate
            _productId = productId


        End Sub

#End Region

    End Class


End Namespace
