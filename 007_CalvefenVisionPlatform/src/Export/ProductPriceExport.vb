' Pairs the product price list and row types with the export base, names
' Import.ProductPriceImportBase as its import counterpart, and checks view access against
' ProductExport's permission key.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Security

Namespace Export

	
	Public Class ProductPriceExport
		Inherits CalvefenExportBase(Of ProductPriceExportInfoList, ProductPriceExportInfo)


		Public Overrides ReadOnly Property ImportClass() As Import.ImportBase
			Get
				Return New Import.ProductPriceImportBase
			End Get
		End Property


		Public Overrides ReadOnly Property CanAccessView() As Boolean
			Get
				Return Principal.CurrentPrincipal.CanAccessObject(GetType(ProductExport).FullName)
			End Get
		End Property

	End Class
End Namespace
