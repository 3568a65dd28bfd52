' Budget export wizard: Save returns the wizard, GetBudgetData supplies a DataTable, plus file
' name and open-after flag.
Imports System.Data

Namespace GeneralLedger

    Public Interface IBudgetExportWizard
        Function Save() As IBudgetExportWizard
        Function GetBudgetData() As DataTable

        ReadOnly Property FileName() As String

        ReadOnly Property OpenFileAfterCreation() As Boolean
    End Interface

End Namespace
