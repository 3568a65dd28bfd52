' List contract whose only member returns the owning ISupplierOffsetAllocationTransaction as its
' root.
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Creditors.Transaction

	Public Interface ISupplierOffsetAllocationTransactionLineList
		

#Region " Properties "

		ReadOnly Property RootParent() As ISupplierOffsetAllocationTransaction

#End Region

	End Interface

End Namespace
