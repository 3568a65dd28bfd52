Imports Calvefen.Vision.Platform.Import

Namespace Export
''' <summary>
''' Customer contract export. ImportClass returns a new CustomerContractImportBase on every read,
''' and CanAccessView checks the current user against this class's full name.
''' </summary>
Public Class CustomerContractExport
    Inherits CalvefenExportBase(Of CustomerContractExportInfoList, CustomerContractExportInfo)

    Public Overrides ReadOnly Property ImportClass() As ImportBase
        Get
            Return New CustomerContractImportBase()
        End Get
    End Property

    Public Overrides ReadOnly Property CanAccessView() As Boolean
        Get
            Return Security.Principal.CurrentPrincipal().CanAccessObject(GetType(CustomerContractExport).FullName)
        End Get
    End Property
End Class

End Namespace
