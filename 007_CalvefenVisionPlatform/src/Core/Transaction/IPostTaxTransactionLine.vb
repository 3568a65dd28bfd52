Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.Transaction

	''' <summary>
	''' Read-only tax posting record. ITaxTransactionLine exposes a sequence of these.
	''' </summary>
	Public Interface IPostTaxTransactionLine

        ''' <summary>
        ''' Use to preserve Tax Code on A/P or A/R Invoice original line
        ''' </summary>
		ReadOnly Property TransactionId() As Integer
		''' <summary>
		''' Can be 0 if no tax code specified on line
		''' </summary>
		ReadOnly Property TaxCode() As Integer
		ReadOnly Property TransactionDate() As Date

		''' <summary>
		''' Customer and Supplier are both present as integers on the same record.
		''' </summary>
		ReadOnly Property Customer() As Integer
		ReadOnly Property Supplier() As Integer
		ReadOnly Property Account() As Integer
        ''' <summary>
        ''' Can be Transaction Id or Transaction Line Id, depends on SourceTransactionType. Used for GroupBy in report
        ''' </summary>
		ReadOnly Property Source() As Integer
		ReadOnly Property SourceLine() As Integer
		ReadOnly Property SourceLineNo() As Integer
		''' <summary>
		''' Depends on SourceTransactionType, can be either line reference or transaction reference
		''' </summary>
		ReadOnly Property Reference() As String
		ReadOnly Property ExternalReference() As String
		''' <summary>
		''' Depends on SourceTransactionType, can be either line description or transaction description
		''' </summary>
		ReadOnly Property Description() As String

		''' <summary>
		''' Exclusive, taxable and tax amounts are kept as three separate values.
		''' </summary>
		ReadOnly Property ExclusiveAmount() As Decimal
		ReadOnly Property TaxableAmount() As Decimal
		ReadOnly Property TaxAmount() As Decimal

		''' <summary>
		''' TransactionType is not nullable, but SourceTransactionType is. Check HasValue before
		''' reading the source type.
		''' </summary>
		ReadOnly Property TransactionType() As TransactionType

        ''' <summary>
        ''' The source transaction type
        ''' </summary>
		ReadOnly Property SourceTransactionType() As Nullable(Of TransactionType)

	End Interface

End Namespace
