' Ties the product-customer export list and row types to the export base, and supplies a
' product-customer import class and a permission check for viewing.
Namespace Export

	Public Class ProductCustomerExport
		Inherits CalvefenExportBase(Of ProductCustomerExportInfoList, ProductCustomerExportInfo)

		Public Overrides ReadOnly Property ImportClass() As Import.ImportBase
			Get
				Return New Import.ProductCustomerImportBase
			End Get
		End Property

		Public Overrides ReadOnly Property CanAccessView As Boolean
			Get
				Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(ProductExport).FullName)
			End Get
		End Property
	End Class

End Namespace
