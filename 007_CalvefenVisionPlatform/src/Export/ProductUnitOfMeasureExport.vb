' Exports product units of measure by pairing the export list and item types with the product
' unit-of-measure import class, and grants access through the product export permission.
Imports Calvefen.Vision.Platform.Import

Namespace Export

    Public Class ProductUnitOfMeasureExport
        Inherits CalvefenExportBase(Of ProductUnitOfMeasureExportInfoList, ProductUnitOfMeasureExportInfo)

        Public Sub New()
            MyBase.New()
        End Sub

        Public Overrides ReadOnly Property ImportClass As ImportBase
            Get
                Return New ProductUnitOfMeasureImportBase
            End Get
        End Property

        Public Overrides ReadOnly Property CanAccessView() As Boolean
            Get
                ' Checks access against ProductExport's full type name, so this view is available
                ' exactly when product export is.
                Return Security.Principal.CurrentPrincipal().CanAccessObject(GetType(ProductExport).FullName)
            End Get
        End Property

    End Class

End Namespace
