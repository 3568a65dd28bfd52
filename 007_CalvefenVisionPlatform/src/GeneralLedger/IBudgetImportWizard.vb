' Budget import wizard holding the DataTable to import and its file name; Save returns the wizard,
' and ProgressChanged reports progress.
Imports Calvefen.Vision.Platform.Core
Imports System.Data

Namespace GeneralLedger

    Public Interface IBudgetImportWizard

        Function Save() As IBudgetImportWizard

        Property BudgetDataToImport() As DataTable
        ReadOnly Property FileName() As String
        Event ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)

    End Interface

End Namespace
