' Pairs the product-supplier export list and row types with a product-supplier import, and gates
' viewing on the current principal's access to the product export type's full name.
Namespace Export
Public Class ProductSupplierExport
    Inherits CalvefenExportBase(Of ProductSupplierExportInfoList, ProductSupplierExportInfo)

    Public Overrides ReadOnly Property ImportClass() As Import.ImportBase
        Get
            Return New Import.ProductSupplierImportBase
        End Get
    End Property

    Public Overrides ReadOnly Property CanAccessView() As Boolean
        Get
            Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(ProductExport).FullName)
        End Get
    End Property

End Class
End Namespace
