' Base for read-only order tracking lists. GetList wraps an order id and order line id in a
' private criteria object for the CSLA data portal, whose DataPortal_Fetch hands both ids to the
' subclass's OnFetch.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Viewer.Enquiry

  ''' <summary>
  ''' The self-referencing T lets the shared GetList return the concrete subclass type.
  ''' </summary>
  <Serializable()> _
  Public MustInherit Class OrderTrackingLineInfoList(Of T As OrderTrackingLineInfoList(Of T, C), C As OrderTrackingLineInfo(Of C))
    Inherits CalvefenReadOnlyListBase(Of T, C)

    Public Shared Function GetList(OrderId As Integer, OrderLineId As Integer) As T
      Return DataPortal.Fetch(Of T)(New OrderTrackingCriteria(OrderId, OrderLineId))
    End Function

    Private Overloads Sub DataPortal_Fetch(criteria As OrderTrackingCriteria)
      OnFetch(criteria.OrderId, criteria.OrderLineId)
    End Sub

    Protected Friend MustOverride Sub OnFetch(OrderId As Integer, OrderLineId As Integer)

    ''' <summary>
    ''' Nested and private, so only this class can build the criteria.
    ''' </summary>
    Private Class OrderTrackingCriteria
      Inherits CriteriaBase

      Public ReadOnly Property OrderId() As Integer
        Get
          Return _orderId
        End Get
      End Property
      Private _orderId As Integer
      Public ReadOnly Property OrderLineId() As Integer
        Get
          Return _orderlineid
        End Get
      End Property
      Private _orderlineid As Integer

      Public Sub New(OrderId As Integer, OrderLineId As Integer)
        _orderId = OrderId
        _orderlineid = OrderLineId
      End Sub
    End Class
  End Class

End Namespace
