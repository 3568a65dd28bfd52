' Ties the job-contract export list and row types to the export base, and supplies a matching
' import class and a view-permission check keyed on this class's full name.
Namespace Export
	Public Class JobContractExport
		Inherits CalvefenExportBase(Of JobContractExportInfoList, JobContractExportInfo)

		Public Overrides ReadOnly Property ImportClass() As Import.ImportBase
			Get
				Return New Import.JobContractImportBase
			End Get
		End Property

		Public Overrides ReadOnly Property CanAccessView As Boolean
			Get
				Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(JobContractExport).FullName)
			End Get
		End Property
	End Class
End Namespace
