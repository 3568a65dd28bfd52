' Like the header viewer info but also carrying the transaction line id, so a viewer can point at
' one line.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common.Enquiry
  Public Interface ITransactionLineViewerInfo

    ReadOnly Property TransactionId As Integer
    ReadOnly Property TransactionLineId As Integer
    ReadOnly Property TransactionType As TransactionType
    ReadOnly Property TransactionTypeName As String

  End Interface
End Namespace
