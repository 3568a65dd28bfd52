' Exports suppliers: rows and columns come from the generic base over SupplierExportInfoList and
' SupplierExportInfo, and ImportClass pairs it with SupplierImportBase.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Data
Imports System.Data.SqlClient

Namespace Export

    Public Class SupplierExport : Inherits CalvefenExportBase(Of SupplierExportInfoList, SupplierExportInfo)

        Public Overrides ReadOnly Property ImportClass As Import.ImportBase
            Get
                Return New Import.SupplierImportBase()
            End Get
        End Property

    End Class

End Namespace
