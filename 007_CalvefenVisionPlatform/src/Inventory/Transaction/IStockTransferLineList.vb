' Line list whose RootParent returns the owning IStockTransaction.
Namespace Inventory.Transaction

    Public Interface IStockTransferLineList
        ReadOnly Property RootParent() As IStockTransaction
    End Interface

End Namespace
