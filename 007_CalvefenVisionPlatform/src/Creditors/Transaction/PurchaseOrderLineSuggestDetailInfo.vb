Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Transaction

    ''' <summary>
    ''' One outstanding order line (sales or purchase) of a suggested line's product and location,
    ''' with what is allocated to it and the sales order line a purchase order line is linked to.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class PurchaseOrderLineSuggestDetailInfo
        Inherits CalvefenReadOnlyBase(Of PurchaseOrderLineSuggestDetailInfo)

        Private Shared ReadOnly _OrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.OrderLineId)
        Private Shared ReadOnly _TransactionTypeIdProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(c) c.TransactionTypeId)
        Private Shared ReadOnly _LinkedOrderLineIdProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(c) c.LinkedOrderLineId)
        Private Shared ReadOnly _UnitOfMeasureIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasureId)
        Private Shared ReadOnly _QuantityOutstandingProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.QuantityOutstanding)
        Private Shared ReadOnly _QuantityAllocatedProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.QuantityAllocated)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return OrderLineId
            End Get
        End Property

        Public ReadOnly Property OrderLineId As Integer
            Get
                Return GetProperty(_OrderLineIdProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionTypeId As Integer?
            Get
                Return GetProperty(_TransactionTypeIdProperty)
            End Get
        End Property

        Public ReadOnly Property LinkedOrderLineId As Integer?
            Get
                Return GetProperty(_LinkedOrderLineIdProperty)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureId As Integer
            Get
                Return GetProperty(_UnitOfMeasureIdProperty)
            End Get
        End Property

        Public ReadOnly Property QuantityOutstanding As Decimal?
            Get
                Return GetProperty(_QuantityOutstandingProperty)
            End Get
        End Property

        Public ReadOnly Property QuantityAllocated As Decimal?
            Get
                Return GetProperty(_QuantityAllocatedProperty)
            End Get
        End Property

        Private Sub New()
            ' require use of factory method
        End Sub

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As PurchaseOrderLineSuggestDetailInfo
            Return DataPortal.FetchChild(Of PurchaseOrderLineSuggestDetailInfo)(edr)
        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_OrderLineIdProperty, .GetInteger("OrderLineId"))
                LoadProperty(_TransactionTypeIdProperty, .GetNullableInteger("TransactionTypeId"))
                LoadProperty(_LinkedOrderLineIdProperty, .GetNullableInteger("LinkedOrderLineId"))
                LoadProperty(_UnitOfMeasureIdProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_QuantityOutstandingProperty, .GetNullableDecimal("QuantityOutstanding"))
                LoadProperty(_QuantityAllocatedProperty, .GetNullableDecimal("QuantityAllocated"))
            End With
        End Sub

    End Class

End Namespace
