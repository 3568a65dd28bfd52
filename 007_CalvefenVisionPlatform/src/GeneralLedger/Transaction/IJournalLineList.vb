' Line list whose RootParent returns the owning general ledger journal transaction.
Namespace GeneralLedger.Transaction

    Public Interface IJournalLineList
        ReadOnly Property RootParent() As IJournalTransaction
    End Interface
End Namespace
