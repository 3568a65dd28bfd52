Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common

Namespace Core.Transaction

    ''' <summary>
    ''' Amount, Discount, DiscountAmount and Process are the only settable members. Everything else
    ''' is read-only.
    ''' </summary>
    Public Interface ITransactionOffset

#Region " Properties "

        ReadOnly Property Id() As Integer
        ReadOnly Property TransactionId() As Integer
		ReadOnly Property TransactionType() As TransactionType
        ReadOnly Property TransactionNumber() As String
		ReadOnly Property TransactionDate() As Date
		ReadOnly Property Reference() As String
        ReadOnly Property Total() As Decimal
		ReadOnly Property Tax() As Decimal
		ReadOnly Property Outstanding() As Decimal
		ReadOnly Property SettlementDiscount() As Decimal
		ReadOnly Property AmountDue() As Decimal

		ReadOnly Property SourceId() As Integer

        Property Amount() As Decimal
        Property Discount() As Decimal
        Property DiscountAmount() As Decimal
        ''' <summary>
        ''' Base amounts are read-only, so they follow Amount and DiscountAmount rather than being
        ''' set on their own.
        ''' </summary>
        ReadOnly Property BaseAmount() As Decimal
        ReadOnly Property BaseDiscountAmount() As Decimal
        ReadOnly Property UnPaid() As Decimal
		Property Process() As Boolean
		ReadOnly Property CurrencyDetails() As CurrencyDetailInfo
		ReadOnly Property BaseCurrencyDetails() As CurrencyDetailInfo
		''' <summary>
		''' Unrealised gain and loss each have a ToPost variant. Only a realised gain is exposed,
		''' with no realised loss member.
		''' </summary>
		ReadOnly Property UnRealisedGain() As Decimal
		ReadOnly Property UnRealisedLoss() As Decimal
		''' <summary>
		''' The fixed-rate flag is read-only here but settable on IPurchaseTransaction.
		''' </summary>
		ReadOnly Property ExchangeRateIsFixed() As Boolean
		ReadOnly Property ExchangeRate() As Decimal
		ReadOnly Property UnRealisedGainToPost() As Decimal
		ReadOnly Property UnRealisedLossToPost() As Decimal
		ReadOnly Property RealisedGain() As Decimal

		''' <summary>
		''' Used primarily for unit tests in cases where the ledger is not yet defined so that we can tell the difference between
        ''' a supplier ('S') and a customer ('C') code.
		''' </summary>
		ReadOnly Property PartyType() As PartyType

		''' <summary>
		''' Use for all reports where user is prompted for specific Aging Date
		''' </summary>
		ReadOnly Property AgingDate() As Date

#End Region

    End Interface

End Namespace
