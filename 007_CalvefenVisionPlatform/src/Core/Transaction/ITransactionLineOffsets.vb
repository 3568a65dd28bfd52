' Describes a transaction that is settled against other transactions through offsets. Amounts come
' in three groups (transaction, offset and outstanding), each split into amount, discount and
' total. Currency details are given for the transaction and for the base currency. Four methods
' act on the offset set: process all, clear all, reload and automatically offset.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common

Namespace Core.Transaction

    ''' <exclude />
    Public Interface ITransactionLineOffsets

#Region " Methods "

        Sub ProcessAllOffsets()
		Sub ClearAllOffsets()
		Sub ReloadOffsets()
		Sub AutomaticallyOffset()

#End Region

#Region " Properties "

		ReadOnly Property PartyType() As String
		ReadOnly Property AccountCode() As String
		ReadOnly Property AccountName() As String

		ReadOnly Property TransactionType() As TransactionType
		ReadOnly Property TransactionTypeDescription() As String
		ReadOnly Property TransactionMethod() As TransactionMethod
		ReadOnly Property TransactionMethodDescription() As String
		ReadOnly Property TransactionDate() As Date
		ReadOnly Property TransactionReference() As String
		ReadOnly Property TransactionAmount() As Decimal
		ReadOnly Property TransactionDiscount() As Decimal
		ReadOnly Property TransactionTotal() As Decimal
		ReadOnly Property IsDiscountingAllowed() As Boolean

		ReadOnly Property OffsetAmount() As Decimal
		ReadOnly Property OffsetDiscount() As Decimal
		ReadOnly Property OffsetTotal() As Decimal
		ReadOnly Property OffsetMethod() As OffsetMethod

		ReadOnly Property OutstandingAmount() As Decimal
		ReadOnly Property OutstandingDiscount() As Decimal
		ReadOnly Property OutstandingTotal() As Decimal

        ''' <summary>
        ''' The sequence cannot be changed through this property, but each ITransactionOffset has
        ''' settable Amount, Discount, DiscountAmount and Process values, so allocations are edited
        ''' on the items themselves.
        ''' </summary>
        ReadOnly Property Offsets() As IEnumerable(Of ITransactionOffset)

		ReadOnly Property CurrencyDetails() As CurrencyDetailInfo
		ReadOnly Property BaseCurrencyDetails() As CurrencyDetailInfo

		''' <summary>
		''' A single read-only Boolean that callers can check against the offsets as a whole.
		''' </summary>
		ReadOnly Property OffsetsValid() As Boolean

#End Region

	End Interface

End Namespace
