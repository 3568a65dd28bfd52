' Line list whose RootParent also returns an IStockTransaction, like the transfer list.
Namespace Inventory.Transaction

    Public Interface IStocktakeLineList
        ReadOnly Property RootParent() As IStockTransaction
    End Interface

End Namespace
