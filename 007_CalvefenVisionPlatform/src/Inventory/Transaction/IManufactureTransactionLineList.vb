' Line list with RootParent to the owning manufacture transaction, and a parameterless AddNew.
Namespace Inventory.Transaction

    Public Interface IManufactureTransactionLineList
        ReadOnly Property RootParent() As IManufactureTransaction
        Function AddNew() As IManufactureTransactionLine
    End Interface

End Namespace
