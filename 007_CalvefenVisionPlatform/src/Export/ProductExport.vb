' Product export on the shared export base, whose import class property returns a new product
' import on every read.
Namespace Export
    Public Class ProductExport
        Inherits CalvefenExportBase(Of ProductExportInfoList, ProductExportInfo)

        Public Overrides ReadOnly Property ImportClass As Import.ImportBase
            Get
                Return New Import.ProductImportBase
            End Get
        End Property

    End Class
End Namespace
