' Plugs job records into the generic export base and supplies a new JobImportBase as its matching
' import class.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Import
Namespace Export
  Public Class JobExport
    Inherits CalvefenExportBase(Of JobExportInfoList, JobExportInfo)
    Public Overrides ReadOnly Property ImportClass As ImportBase
      Get
        Return New JobImportBase
      End Get
    End Property
  End Class
End Namespace
