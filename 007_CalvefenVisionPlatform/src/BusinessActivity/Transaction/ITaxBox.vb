' Read-only tax box with its code, description, amount and tax period, which can list its
' transactions as ITaxPeriodTransactionInfo items, each of which carries a TaxBoxId.
Namespace BusinessActivity.Transaction
  Public Interface ITaxBox
    ReadOnly Property Id As Integer
    ReadOnly Property Code As String
    ReadOnly Property Description As String
    ReadOnly Property Amount As Decimal
    ReadOnly Property IsCalculateable As Boolean
    ReadOnly Property IsComparable As Boolean
    ReadOnly Property TaxPeriodId As Integer

    Function GetTaxBoxTransactions() As List(Of ITaxPeriodTransactionInfo)
  End Interface
End Namespace
