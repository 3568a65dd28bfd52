' Ties the shared activity-history enquiry to fixed assets by overriding ObjectType so that it
' returns FixedAsset.
Imports Calvefen.Vision.Platform.ContactManagement.Enquiry
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace FixedAssets.Enquiry

<Serializable()>
Public Class ActivityHistory
    Inherits ActivityHistory(Of ActivityHistory)

    Public Overrides ReadOnly Property ObjectType As ObjectType
        Get
            Return Core.Enumerations.ObjectType.FixedAsset
        End Get

    End Property

End Class

End Namespace
