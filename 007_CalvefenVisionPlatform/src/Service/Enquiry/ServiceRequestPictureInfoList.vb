' Service-request form of the generic picture list, adding no members.
Namespace Service.Enquiry
   <Serializable()> _
   Public NotInheritable Class ServiceRequestPictureInfoList
      Inherits Common.Enquiry.PictureInfoList(Of ServiceRequestPictureInfoList)
   End Class
End Namespace
