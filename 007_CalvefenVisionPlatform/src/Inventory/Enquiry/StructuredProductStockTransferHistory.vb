' Stock transfer history enquiry for structured products, which sets its object type to
' StructuredProduct on construction.
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace Inventory.Enquiry


    Public Class StructuredProductStockTransferHistory
        Inherits StockTransferHistory(Of StructuredProductStockTransferHistory)

        Public Sub New()
            Me.ObjectTypeId = Core.Enumerations.ObjectType.StructuredProduct
        End Sub

        ''' <summary>
        ''' This is an auto-implemented override, so it just stores and returns the assigned value.
        ''' </summary>
        Public Overrides Property ObjectTypeId As Core.Enumerations.ObjectType

    End Class

End Namespace
