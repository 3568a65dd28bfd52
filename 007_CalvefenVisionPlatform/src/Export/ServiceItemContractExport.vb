' Ties the service-item-contract export list and row types to the export base, and supplies a
' matching import class and a view-permission check keyed on this class's full name.
Namespace Export
	Public Class ServiceItemContractExport
		Inherits CalvefenExportBase(Of ServiceItemContractExportInfoList, ServiceItemContractExportInfo)

		Public Overrides ReadOnly Property ImportClass() As Import.ImportBase
			Get
				Return New Import.ServiceItemContractImportBase
			End Get
		End Property

		Public Overrides ReadOnly Property CanAccessView As Boolean
			Get
				Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(ServiceItemContractExport).FullName)
			End Get
		End Property
	End Class
End Namespace
