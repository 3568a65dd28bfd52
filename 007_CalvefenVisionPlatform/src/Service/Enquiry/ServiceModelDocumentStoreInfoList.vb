' Document store list for service models; all loading and behaviour come from the generic
' DocumentStoreInfoList base.
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace Service.Enquiry

    <Serializable()> _
  Public NotInheritable Class ServiceModelDocumentStoreInfoList
        Inherits DocumentStoreInfoList(Of ServiceModelDocumentStoreInfoList)

    End Class

End Namespace
