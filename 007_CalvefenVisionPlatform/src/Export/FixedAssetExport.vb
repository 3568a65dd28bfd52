' Export definition for fixed assets over FixedAssetExportInfoList rows, paired with a new
' FixedAssetImportBase as its import class. The view is available only when the current principal
' can access this type's full name.
Imports Calvefen.Vision.Platform.Import
Imports Calvefen.Vision.Platform.Command

Namespace Export

    Public Class FixedAssetExport
        Inherits CalvefenExportBase(Of FixedAssetExportInfoList, FixedAssetExportInfo)

#Region " Properties "

        Public Overrides ReadOnly Property ImportClass As ImportBase
            Get
                Return New FixedAssetImportBase
            End Get
        End Property

        Public Overrides ReadOnly Property CanAccessView As Boolean
            Get
                Return Vision.Platform.Security.Principal.CurrentPrincipal _
                    .CanAccessObject(GetType(FixedAssetExport).FullName)
            End Get
        End Property

#End Region

    End Class

End Namespace
