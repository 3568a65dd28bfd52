' Lets a bank reconciliation line list reach its root transaction.
Namespace Cashbook.Transaction
  Public Interface IBankReconciliationLineList

    ReadOnly Property RootParent As IBankReconciliationTransaction

  End Interface
End Namespace
