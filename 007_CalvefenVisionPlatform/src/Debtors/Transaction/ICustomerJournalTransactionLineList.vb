' List contract whose only member returns its root ICustomerJournalTransaction.
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Debtors.Transaction

    Public Interface ICustomerJournalTransactionLineList

#Region " Properties "

        ReadOnly Property RootParent() As ICustomerJournalTransaction

#End Region

    End Interface

End Namespace
