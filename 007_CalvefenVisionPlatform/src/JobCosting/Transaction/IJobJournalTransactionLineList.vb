' Line list whose RootParent returns the owning job journal transaction.
Namespace JobCosting.Transaction

    Public Interface IJobJournalTransactionLineList

        ReadOnly Property RootParent() As IJobJournalTransaction

    End Interface

End Namespace
