' Describes one line sent to job posting as a read-only contract, so a consumer can read the line
' but cannot change it through this interface. Each Integer source or parent id is paired with a
' TransactionType, so the id is read together with the kind of transaction it refers to.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.Transaction

	Public Interface IPostJCTransactionLine

		ReadOnly Property SourceId As Integer
		ReadOnly Property ParentSourceId As Integer
		ReadOnly Property ParentSourceTransactionType As TransactionType

		ReadOnly Property Job As Integer
		ReadOnly Property AccountType As JobLineType
		ReadOnly Property TransactionDate As Date
		ReadOnly Property Reference As String
		ReadOnly Property ExternalReference As String
		ReadOnly Property Description As String

		ReadOnly Property Quantity As Decimal
		ReadOnly Property Debit As Decimal
		ReadOnly Property Credit As Decimal

		ReadOnly Property EstimatedCharge As Decimal
		ReadOnly Property ActualCost As Decimal

		ReadOnly Property Customer As Integer
		ReadOnly Property ChargePosting As Boolean
		ReadOnly Property Account As Integer
		ReadOnly Property Supplier As Integer
		ReadOnly Property Product As Integer
		ReadOnly Property Staff As Integer

		ReadOnly Property LabourType As Integer
		ReadOnly Property LabourRate As Integer

		ReadOnly Property TransactionType As TransactionType

		ReadOnly Property CostCentre  As Integer
		ReadOnly Property Stage As Integer
		ReadOnly Property CostCategory As Integer

		ReadOnly Property RetentionAmount As Decimal
		ReadOnly Property RetentionTaxCode  As Integer

		''' <summary>
		''' Typed as IEnumerable, so consumers can only enumerate the job offsets. They cannot add
		''' or remove offsets through this property.
		''' </summary>
		ReadOnly Property Offsets() As IEnumerable(Of IJobOffset)

	End Interface

End Namespace
