' Read-only row giving the allocated quantity of one product at one location.
Namespace Inventory.Transaction

    Public Interface IAllocatedStockListLine

        ReadOnly Property Product() As Integer
        ReadOnly Property Location() As Integer
        ReadOnly Property Allocated() As Decimal

    End Interface

End Namespace
