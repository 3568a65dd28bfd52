' List that exports itself as a DataTable, imports lines from one, and reports the import layout
' and whether importing is allowed.
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.BusinessActivity.Transaction
Imports Csla.Core
Imports Calvefen.Vision.Platform.Cashbook.Transaction
Imports Csla
Imports System

Namespace Core
  Public Interface IImportableList


    Function ExportData() As DataTable 'Used for the export wizard

    Sub ImportLines(ImportLines As DataTable)

    ReadOnly Property ImportLinesLayout As DataTable

    ReadOnly Property CanImportLines As Boolean

  End Interface
End Namespace
