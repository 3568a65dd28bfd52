' Read-only record of an adjustment tied to an offset. It holds its own ids, type, reference and
' description, and a parent transaction's id, type, references, description, source and source
' line. Amounts and discounts come in pairs, one in transaction currency and one in base currency,
' alongside the exchange rate and the unrealised gain and loss.
Imports Calvefen.Vision.Platform.Core.Enumerations
Namespace Core.Transaction

    Public Interface ITransactionOffsetAdjustment

        ''' <summary>
        ''' OffsetId, TransactionId and ParentTransactionId are three separate Integer keys. Each
        ''' one identifies a different record, so they are not interchangeable.
        ''' </summary>
        ReadOnly Property OffsetId() As Integer
        ReadOnly Property TransactionId() As Integer
        ReadOnly Property ParentTransactionId() As Integer
        ReadOnly Property TransactionType() As TransactionType
        ReadOnly Property ParentReference() As String
        ReadOnly Property ParentExternalReference() As String
        ReadOnly Property ParentDescription() As String
        ReadOnly Property ParentTransactionType() As TransactionType
        ReadOnly Property SourceId() As Integer
        ReadOnly Property ParentSourceId() As Integer
        ReadOnly Property ParentSourceLineId() As Integer
        ReadOnly Property ParentSourceLineNo() As Integer

        ReadOnly Property Description() As String
        ReadOnly Property Reference() As String
        ReadOnly Property ExternalReference() As String
        ReadOnly Property Amount() As Decimal
        ReadOnly Property BaseAmount() As Decimal
        ReadOnly Property DiscountAmount() As Decimal
        ReadOnly Property BaseDiscountAmount() As Decimal
        ReadOnly Property ExchangeRate() As Decimal
        ReadOnly Property UnRealisedGain() As Decimal
        ReadOnly Property UnRealisedLoss() As Decimal

    End Interface

End Namespace
