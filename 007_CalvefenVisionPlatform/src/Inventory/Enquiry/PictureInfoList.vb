' Inventory picture list that adds nothing to the common generic picture list.
Namespace Inventory.Enquiry

    <Serializable()> _
    Public NotInheritable Class PictureInfoList
        Inherits Common.Enquiry.PictureInfoList(Of PictureInfoList)

    End Class

End Namespace
