' Identifies a transaction for a viewer by id, TransactionType enum and type name.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common.Enquiry
  Public Interface ITransactionHeaderViewerInfo

    ReadOnly Property TransactionId As Integer
    ReadOnly Property TransactionType As TransactionType
    ReadOnly Property TransactionTypeName As String

  End Interface
End Namespace
