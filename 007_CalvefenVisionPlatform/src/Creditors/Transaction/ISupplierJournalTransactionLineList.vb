' Line list contract whose only member returns its root supplier journal transaction.
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Creditors.Transaction

	Public Interface  ISupplierJournalTransactionLineList
		

#Region " Properties "

		ReadOnly Property RootParent() As ISupplierJournalTransaction

#End Region

	End Interface

End Namespace
