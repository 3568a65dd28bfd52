' Closes the shared generic picture list over this class, yielding a concrete serializable picture
' list type with no members of its own.
Namespace FixedAssets.Enquiry

    <Serializable()> _
    Public NotInheritable Class PictureInfoList
        Inherits Calvefen.Vision.Platform.Common.Enquiry.PictureInfoList(Of PictureInfoList)

#Region " Factory Methods "

        Public Sub New()

            ' require use of factory methods
        End Sub


#End Region


    End Class

End Namespace
