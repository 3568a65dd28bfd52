' Product decisions for one sales transaction: the transaction, its decision lines and the
' ProductDecisionMode in use.
Imports Calvefen.Vision.Platform.Debtors.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common.Transaction
  Public Interface IProductDecision
    ReadOnly Property Id As Integer
    ReadOnly Property Transaction As ISalesTransaction
    ReadOnly Property ProductDecisions As ProductDecisionLineList
    ReadOnly Property ProductDecisionMode As ProductDecisionMode
  End Interface
End Namespace
