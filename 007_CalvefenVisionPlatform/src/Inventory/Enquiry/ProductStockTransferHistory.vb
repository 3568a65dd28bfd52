' Builds a stock transfer history enquiry for products by fixing the object type filter to Product
' in its constructor; all other behaviour comes from StockTransferHistory.
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace Inventory.Enquiry

    Public Class ProductStockTransferHistory

        Inherits StockTransferHistory(Of ProductStockTransferHistory)

        Public Sub New()
            Me.ObjectTypeId = Core.Enumerations.ObjectType.Product
        End Sub

        Public Overrides Property ObjectTypeId As Core.Enumerations.ObjectType

    End Class

End Namespace
