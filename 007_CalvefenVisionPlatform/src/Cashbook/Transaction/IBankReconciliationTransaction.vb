Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Cashbook.Transaction
  ''' <summary>
  ''' A bank reconciliation, which its line lists reach as their root parent.
  ''' </summary>
  Public Interface IBankReconciliationTransaction
    Inherits ITransaction

  End Interface
End Namespace
