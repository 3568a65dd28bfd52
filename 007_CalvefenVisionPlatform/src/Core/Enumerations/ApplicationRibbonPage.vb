' Ribbon pages, from GeneralLedger to Service, numbered from 0.
Namespace Core.Enumerations
  Public Enum ApplicationRibbonPage
    GeneralLedger
    Debtors
    Creditors
    Inventory
    Manufacturing
    JobCosting
    Cashbook
    FixedAsset
    CRM
    Service
  End Enum
End Namespace
