' Read-only row describing one transaction within a tax period: its date, references, exclusive,
' tax and inclusive amounts, the tax box and tax code it falls under, and its account code, name
' and type.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace BusinessActivity.Transaction
  Public Interface ITaxPeriodTransactionInfo
    ReadOnly Property Id As Integer
    ReadOnly Property [Date] As DateTime
    ReadOnly Property Reference As String
    ReadOnly Property ExternalReference As String
    ReadOnly Property Description As String
    ReadOnly Property ExclusiveAmount As Decimal
    ReadOnly Property TaxAmount As Decimal
    ReadOnly Property InclusiveAmount As Decimal
    ''' <summary>
    ''' TransactionTypeId holds the TransactionType enum, while the property named TransactionType
    ''' further down is a String.
    ''' </summary>
    ReadOnly Property TransactionTypeId As TransactionType
    ReadOnly Property AuditNo As String
    ReadOnly Property TaxBoxId As Integer
    ReadOnly Property TaxBoxCode As String
    ReadOnly Property TaxCode As String
    ReadOnly Property TaxDescription As String
    ReadOnly Property TransactionType As String
    ReadOnly Property AccountCode As String
    ReadOnly Property AccountName As String
    ReadOnly Property AccountType As String
  End Interface
End Namespace
