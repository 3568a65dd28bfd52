' Read-only posting line for service requests. It is built like the job posting line, but uses
' ServiceRequest and MeterBillingLine in place of the job analysis fields, and IncomePosting in
' place of ChargePosting.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.Transaction

    Public Interface IPostSVTransactionLine
        ReadOnly Property SourceId As Integer
        ReadOnly Property ParentSourceId As Integer
        ReadOnly Property ParentSourceTransactionType As TransactionType
        ReadOnly Property ServiceRequest As Integer
        ReadOnly Property MeterBillingLine As Integer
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
        ReadOnly Property IncomePosting As Boolean
        ReadOnly Property Account As Integer
        ReadOnly Property Supplier As Integer
        ReadOnly Property Product As Integer
        ReadOnly Property Staff As Integer
        ReadOnly Property LabourType As Integer
        ReadOnly Property LabourRate As Integer
        ReadOnly Property TransactionType As TransactionType
        ''' <summary>
        ''' The sequence itself is read-only, but each IServiceRequestOffset has a settable
        ''' Quantity. A consumer can therefore still change quantities on the items it enumerates.
        ''' </summary>
        ReadOnly Property Offsets As IEnumerable(Of IServiceRequestOffset)
    End Interface
End Namespace
