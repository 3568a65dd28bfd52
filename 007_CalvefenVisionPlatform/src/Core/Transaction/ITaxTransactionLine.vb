' Lets a line expose its tax postings as an enumerable of IPostTaxTransactionLine.
Namespace Core.Transaction

	Public Interface ITaxTransactionLine

		ReadOnly Property TaxPostings() As IEnumerable(Of IPostTaxTransactionLine)

	End Interface

End Namespace
