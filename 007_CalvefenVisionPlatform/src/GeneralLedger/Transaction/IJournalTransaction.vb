' General ledger journal header adding a transaction date and three Boolean settings named for
' copying description and reference and for incrementing the reference.
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Common

Namespace GeneralLedger.Transaction

    Public Interface IJournalTransaction
        Inherits ITransaction
        Property TransactionDate As Date
        Property CopyPreviousLinesDescription As Boolean
        Property CopyPreviousLinesReference As Boolean
        Property IncrementReference As Boolean
    End Interface

End Namespace
