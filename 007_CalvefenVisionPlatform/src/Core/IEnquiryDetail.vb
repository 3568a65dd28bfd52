' Enquiry row linking to a transaction, an alternate transaction, an object and a source order
' line; both transaction types are nullable, so either may be absent.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core
  Public Interface IEnquiryDetail
    ReadOnly Property LineNumber As Integer
    ReadOnly Property TransactionType As TransactionType?
    ReadOnly Property TransactionId As Integer
    ReadOnly Property AlternateTransactionType As TransactionType?
    ReadOnly Property AlternateTransactionId As Integer
    ReadOnly Property ObjectId As Integer
    ReadOnly Property ObjectType As ObjectType
    ReadOnly Property AuditNo As String

    ReadOnly Property SourceOrderId As Integer
    ReadOnly Property SourceOrderLineId As Integer

  End Interface
End Namespace
