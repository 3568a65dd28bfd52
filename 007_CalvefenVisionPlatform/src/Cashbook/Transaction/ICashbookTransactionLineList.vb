' Cashbook line list that can reach its root transaction and its parent line.
Namespace Cashbook.Transaction
  Public Interface ICashbookTransactionLineList
    Inherits ICashbookLineList


    ReadOnly Property RootParent() As ICashbookTransaction
    ReadOnly Property ParentLine() As ICashbookTransactionLine

  End Interface
End Namespace
