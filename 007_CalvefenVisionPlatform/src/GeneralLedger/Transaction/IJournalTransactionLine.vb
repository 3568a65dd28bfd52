' Read-only view of a general ledger journal line: account, date, reference, description, separate
' debit and credit amounts, project and analysis code, all without setters.
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace GeneralLedger.Transaction

    Public Interface IJournalTransactionLine
        Inherits ITransactionLine

        ReadOnly Property Account() As Integer
        ReadOnly Property TransactionDate() As Date
        ReadOnly Property Reference() As String
        ReadOnly Property Description() As String
        ReadOnly Property Debit() As Decimal
        ReadOnly Property Credit() As Decimal
        ReadOnly Property Project() As Integer
        ReadOnly Property AnalysisCode() As Integer

    End Interface
End Namespace
