' Binds the service-item export to its list and item types through the generic base and names
' ServiceItemImportBase as its import class.
Imports Calvefen.Vision.Platform.Core

Namespace Export
Public Class ServiceItemExport
    Inherits CalvefenExportBase(Of ServiceItemExportInfoList, ServiceItemExportInfo)

    Public Overrides ReadOnly Property ImportClass As Calvefen.Vision.Platform.Import.ImportBase
        Get
            Return New Calvefen.Vision.Platform.Import.ServiceItemImportBase()
        End Get
    End Property

    ''' <summary>
    ''' The view opens only when the current principal can access this type's full name.
    ''' </summary>
    Public Overrides ReadOnly Property CanAccessView As Boolean
        Get
            Return Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal().CanAccessObject(GetType(ServiceItemExport).FullName)
        End Get
    End Property
End Class
End Namespace
