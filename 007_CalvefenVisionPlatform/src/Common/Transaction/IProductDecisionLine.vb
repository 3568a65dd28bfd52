' One product decision: a quantity tied to a sales transaction line.
Imports Calvefen.Vision.Platform.Debtors.Transaction

Namespace Common.Transaction
  Public Interface IProductDecisionLine
    ReadOnly Property Id As Integer
    ReadOnly Property Quantity As Decimal
    ReadOnly Property TransactionLine As ISalesTransactionLine
  End Interface
End Namespace
