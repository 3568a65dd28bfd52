' List contract whose only member returns the owning ICustomerOffsetAllocationTransaction as its
' root.
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Debtors.Transaction

	Public Interface ICustomerOffsetAllocationTransactionLineList
		

#Region " Properties "

		ReadOnly Property RootParent() As ICustomerOffsetAllocationTransaction

#End Region

	End Interface

End Namespace
