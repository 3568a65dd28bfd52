' Job stock transfer history: the constructor sets ObjectTypeId to Job through the auto-property
' that overrides StockTransferHistory's one.
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace JobCosting.Enquiry
    Public Class JobStockTransferHistory
        Inherits StockTransferHistory(Of JobStockTransferHistory)

        Public Sub New()
            ObjectTypeId = Calvefen.Vision.Platform.Core.Enumerations.ObjectType.Job
        End Sub

        Public Overrides Property ObjectTypeId As Calvefen.Vision.Platform.Core.Enumerations.ObjectType
    End Class
End Namespace
