' Job-specific picture list adding nothing to the common generic list.
Namespace JobCosting.Enquiry

    <Serializable()> _
    Public NotInheritable Class PictureInfoList
        Inherits Common.Enquiry.PictureInfoList(Of PictureInfoList)

    End Class

End Namespace
