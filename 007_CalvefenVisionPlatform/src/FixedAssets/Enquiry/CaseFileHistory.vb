' Narrows the generic case-file history enquiry to fixed assets by overriding ObjectType so that
' it reports FixedAsset.
Imports Calvefen.Vision.Platform.ContactManagement.Enquiry
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace FixedAssets.Enquiry


Public Class CaseFileHistory
    Inherits CaseFileHistory(Of CaseFileHistory)

    Public Overrides ReadOnly Property ObjectType As ObjectType
        Get
            Return Calvefen.Vision.Platform.Core.Enumerations.ObjectType.FixedAsset
        End Get

 
    End Property

End Class

End Namespace
