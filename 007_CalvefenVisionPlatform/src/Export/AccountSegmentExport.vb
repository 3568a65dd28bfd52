' Exposes the account segment export by returning a new AccountSegmentImportBase as its import
' class, and grants view access when the current principal can access AccountExport's full type
' name.
Namespace Export
<Serializable> _
Public Class AccountSegmentExport
  Inherits CalvefenExportBase(Of AccountSegmentExportInfoList, AccountSegmentExportInfo)

  Public Overrides ReadOnly Property ImportClass As Import.ImportBase
    Get
      Return New Import.AccountSegmentImportBase
    End Get
  End Property

  Public Overrides ReadOnly Property CanAccessView As Boolean
    Get
      Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(AccountExport).FullName)
    End Get
  End Property

End Class
End Namespace
