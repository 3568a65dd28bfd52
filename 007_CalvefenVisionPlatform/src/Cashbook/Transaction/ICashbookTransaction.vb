' A cashbook that is also a transaction, with options deciding whether new lines copy the previous
' line's date, description or reference, whether references increment and which group reference
' applies by default, plus adding a template by id for a chosen date.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Cashbook.Transaction
  Public Interface ICashbookTransaction
    Inherits ICashbook
    Inherits ITransaction

    Property CopyPreviousLinesDate() As Boolean
    Property CopyPreviousLinesDescription() As Boolean
    Property IncrementReference() As Boolean
    Property CopyPreviousLinesReference() As Boolean
    Property DefaultGroupReference() As String
    Property ExcludeGroupReferenceOnPayments() As Boolean

    Overloads Property OffsetMethod() As OffsetMethod


    Overloads Sub AddTemplateDocument(templateId As Integer, selectedTransactionDate As DateTime)

  End Interface
End Namespace
