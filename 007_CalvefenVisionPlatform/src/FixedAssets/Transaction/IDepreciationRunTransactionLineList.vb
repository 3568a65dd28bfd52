' Line list whose RootParent returns the owning depreciation run transaction.
Namespace FixedAssets.Transaction

    Public Interface IDepreciationRunTransactionLineList

        ReadOnly Property RootParent() As IDepreciationRunTransaction

    End Interface

End Namespace
