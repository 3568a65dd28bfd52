' Specializes the generic service history enquiry for fixed assets by reporting FixedAsset as its
' object type.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Service.Enquiry

Namespace FixedAssets.Enquiry
<Serializable()>
Public NotInheritable Class ServiceHistory
    Inherits Service.Enquiry.ServiceHistory(Of ServiceHistory)

    Public Overrides ReadOnly Property ObjectType As ObjectType
        Get
            Return ObjectType.FixedAsset
        End Get

    End Property


End Class

End Namespace
