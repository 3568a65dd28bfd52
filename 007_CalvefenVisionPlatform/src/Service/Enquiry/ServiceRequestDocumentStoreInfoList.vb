' Service-request form of the generic document store list, adding no members.
Namespace Service.Enquiry
   <Serializable()> _
  Public NotInheritable Class ServiceRequestDocumentStoreInfoList
      Inherits Common.Enquiry.DocumentStoreInfoList(Of ServiceRequestDocumentStoreInfoList)
   End Class
End Namespace
