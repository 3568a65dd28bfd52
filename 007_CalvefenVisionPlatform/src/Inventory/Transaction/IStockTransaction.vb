' Stock transaction header adding only a settable transaction date.
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Inventory.Transaction

    Public Interface IStockTransaction
        Inherits ITransaction

        Property TransactionDate() As Date

    End Interface

End Namespace
