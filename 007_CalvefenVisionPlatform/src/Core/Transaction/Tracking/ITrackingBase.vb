' Lists the common tracking members inherited by IAssemblyLineTracking and
' ITransactionLineTracking: serial and lot number lists, product details, the tracking type, and
' the quantity still left to allocate.
Imports Calvefen.Vision.Platform.Core.Tracking

Namespace Core.Transaction.Tracking

    Public Interface ITrackingBase

        ReadOnly Property QuantityLeftToAllocate() As Decimal
        ReadOnly Property SerialNumbers() As SerialNumberTransactionInfoList
        ReadOnly Property LotNumbers() As LotNumberTransactionInfoList
        ReadOnly Property ProductDetails() As Inventory.ProductDetailInfo
        ReadOnly Property TrackingType() As TrackingCommon.TrackingType

    End Interface

End Namespace
