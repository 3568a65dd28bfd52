Imports Csla

Namespace Service.Enquiry

  ''' <summary>
  ''' Load parts for enquiry
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class PictureInfoList
    Inherits Common.Enquiry.PictureInfoList(Of PictureInfoList)

#Region " Factory Methods "

#End Region

  End Class

End Namespace
