Namespace Cashbook.Transaction
  ''' <summary>
  ''' A reconciliation line as the reconciliation reads it: dates, references, amounts, its
  ''' presented state and the detail lines it groups.
  ''' </summary>
  Public Interface IBankReconciliationLine

    ReadOnly Property TransactionDate() As DateTime
    ReadOnly Property GroupReference() As String
    ReadOnly Property Reference() As String
    ReadOnly Property Description() As String
    ReadOnly Property Debit() As Decimal
    ReadOnly Property Credit() As Decimal
    Property TempPresented() As Boolean?
    ReadOnly Property DetailLines() As BankReconciliationDetailLineList
    ReadOnly Property DetailCount() As Integer

  End Interface
End Namespace
