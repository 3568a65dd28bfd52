' Material line list for a manufacture transaction; RootParent returns the owning
' IManufactureTransaction, and no other members are declared.
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Inventory.Transaction

    Public Interface IManufactureTransactionMaterialLineList
        ReadOnly Property RootParent As IManufactureTransaction
    End Interface

End Namespace
