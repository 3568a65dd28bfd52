' Pairs the project export list and row types with the project import, and gates viewing on the
' current principal's access to this type's full name.
Namespace Export
<Serializable()> Public Class ProjectExport
    Inherits CalvefenExportBase(Of ProjectExportInfoList, ProjectExportInfo)

    Public Overrides ReadOnly Property ImportClass() As Import.ImportBase
        Get
            Return New Import.ProjectImportBase
        End Get
    End Property

    Public Overrides ReadOnly Property CanAccessView() As Boolean
        Get
            Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(ProjectExport).FullName)
        End Get
    End Property

End Class
End Namespace
