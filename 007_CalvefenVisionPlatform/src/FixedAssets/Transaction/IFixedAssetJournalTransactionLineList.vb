' Line list whose RootParent returns the owning fixed asset journal.
Namespace FixedAssets.Transaction

    Public Interface IFixedAssetJournalTransactionLineList
        ReadOnly Property RootParent() As IFixedAssetJournalTransaction
    End Interface


End Namespace
