' Holds one customer-ledger posting line as a read-only value exposed through
' IPostDRTransactionLine. Because the constructor is private and there are no setters, the shared
' NewObject overloads are the only way to create one. The public overloads choose defaults for the
' aging date, the parent source and which offset collection is present. They then delegate to the
' private NewObject, which stores the values and puts each signed amount on a side: negative
' debits become credits and negative credits become debits. The local and foreign amounts are
' treated as two independent pairs.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.Transaction
    <Serializable>
    Public Class DRPosting
        Implements IPostDRTransactionLine
        Private _customer As Integer = 0
        ''' <summary>
        ''' Left at zero unless a positive credit or a negative debit is routed here; the later +=
        ''' in NewObject assumes it starts at zero.
        ''' </summary>
        Private _credit As Decimal = 0.0
        Private _debit As Decimal = 0.0
        Private _description As String = ""
        Private _outstanding As Decimal = 0.0
        ''' <summary>
        ''' Filled only by the foreign sign rules in NewObject; otherwise zero.
        ''' </summary>
        Private _foreignCredit As Decimal = 0.0
        Private _foreignDebit As Decimal = 0.0
        Private _foreignOutstanding As Decimal = 0.0
        ''' <summary>
        ''' Every NewObject path replaces this 1 with the currency argument, and the same applies to
        ''' the other non-amount initialisers here.
        ''' </summary>
        Private _currency As Integer = 1
        ''' <summary>
        ''' Stored as given; no amount in this class is computed from it.
        ''' </summary>
        Private _exchangeRate As Decimal
        Private _exchangeRateIsFixed As Boolean
        ''' <summary>
        ''' Taken straight from the caller, together with the unrealised loss, and zero when the
        ''' offset-adjustment overload is used.
        ''' </summary>
        Private _unRealisedGain As Decimal = 0.0
        Private _unRealisedLoss As Decimal = 0.0
        Private _reference As String = ""
        Private _transactionDate As Date
        ''' <summary>
        ''' Matches TransactionDate on every path except the first public overload, which accepts
        ''' its own aging date.
        ''' </summary>
        Private _agingDate As Date
        Private _externalReference As String = ""
        ''' <summary>
        ''' Overwritten on construction, since the private NewObject always assigns the
        ''' transactionType argument.
        ''' </summary>
        Private _transactionType As TransactionType = TransactionType.SalesInvoice
        ''' <summary>
        ''' Can be Nothing when offsets are omitted or the offset-adjustment overload is used, so
        ''' code that reads Offsets must allow for a null value.
        ''' </summary>
        Private _offsets As IEnumerable(Of ITransactionOffset) = Nothing
        ''' <summary>
        ''' Set only through the second public overload and Nothing otherwise.
        ''' </summary>
        Private _offsetAdjustments As IEnumerable(Of ITransactionOffsetAdjustment) = Nothing
        Private _sourceId As Integer
        ''' <summary>
        ''' Zero unless the overload with an explicit parent is used.
        ''' </summary>
        Private _parentSourceId As Integer
        ''' <summary>
        ''' The overloads without a parent pass the line's own transaction type here instead of
        ''' keeping this default.
        ''' </summary>
        Private _parentSourceTransactionType As TransactionType = TransactionType.SalesInvoice

        Public ReadOnly Property Customer As Integer Implements IPostDRTransactionLine.Customer
            Get
                Return _customer
            End Get
        End Property

        ''' <summary>
        ''' Always zero or positive, because NewObject stores only positive or absolute values here.
        ''' </summary>
        Public ReadOnly Property Credit As Decimal Implements IPostDRTransactionLine.Credit
            Get
                Return _credit
            End Get
        End Property

        ''' <summary>
        ''' Also zero or positive. It can hold a value at the same time as Credit when both inputs
        ''' were positive.
        ''' </summary>
        Public ReadOnly Property Debit As Decimal Implements IPostDRTransactionLine.Debit
            Get
                Return _debit
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IPostDRTransactionLine.Description
            Get
                Return _description
            End Get
        End Property

        ''' <summary>
        ''' Keeps the caller's sign; only Debit, Credit and their foreign counterparts are
        ''' normalised.
        ''' </summary>
        Public ReadOnly Property Outstanding As Decimal Implements IPostDRTransactionLine.Outstanding
            Get
                Return _outstanding
            End Get
        End Property

        Public ReadOnly Property ForeignCredit As Decimal Implements IPostDRTransactionLine.ForeignCredit
            Get
                Return _foreignCredit
            End Get
        End Property

        Public ReadOnly Property ForeignDebit As Decimal Implements IPostDRTransactionLine.ForeignDebit
            Get
                Return _foreignDebit
            End Get
        End Property

        ''' <summary>
        ''' Stored with its original sign, like Outstanding.
        ''' </summary>
        Public ReadOnly Property ForeignOutstanding As Decimal Implements IPostDRTransactionLine.ForeignOutstanding
            Get
                Return _foreignOutstanding
            End Get
        End Property

        Public ReadOnly Property Currency As Integer Implements IPostDRTransactionLine.Currency
            Get
                Return _currency
            End Get
        End Property

        Public ReadOnly Property ExchangeRate As Decimal Implements IPostDRTransactionLine.ExchangeRate
            Get
                Return _exchangeRate
            End Get
        End Property

        Public ReadOnly Property ExchangeRateIsFixed As Boolean Implements IPostDRTransactionLine.ExchangeRateIsFixed
            Get
                Return _exchangeRateIsFixed
            End Get
        End Property

        Public ReadOnly Property UnRealisedGain As Decimal Implements IPostDRTransactionLine.UnRealisedGain
            Get
                Return _unRealisedGain
            End Get
        End Property

        Public ReadOnly Property UnRealisedLoss As Decimal Implements IPostDRTransactionLine.UnRealisedLoss
            Get
                Return _unRealisedLoss
            End Get
        End Property

        Public ReadOnly Property Reference As String Implements IPostDRTransactionLine.Reference
            Get
                Return _reference
            End Get
        End Property

        Public ReadOnly Property TransactionDate As Date Implements IPostDRTransactionLine.TransactionDate
            Get
                Return _transactionDate
            End Get
        End Property

        Public ReadOnly Property AgingDate As Date Implements IPostDRTransactionLine.AgingDate
            Get
                Return _agingDate
            End Get
        End Property

        Public ReadOnly Property ExternalReference As String Implements IPostDRTransactionLine.ExternalReference
            Get
                Return _externalReference
            End Get
        End Property

        Public ReadOnly Property TransactionType As TransactionType Implements IPostDRTransactionLine.TransactionType
            Get
                Return _transactionType
            End Get
        End Property

        Public ReadOnly Property Offsets As IEnumerable(Of ITransactionOffset) Implements IPostDRTransactionLine.Offsets
            Get
                Return _offsets
            End Get
        End Property

        Public ReadOnly Property OffsetAdjustments As IEnumerable(Of ITransactionOffsetAdjustment) Implements IPostDRTransactionLine.OffsetAdjustments
            Get
                Return _offsetAdjustments
            End Get
        End Property

        Public ReadOnly Property SourceId As Integer Implements IPostDRTransactionLine.SourceId
            Get
                Return _sourceId
            End Get
        End Property

        Public ReadOnly Property ParentSourceId As Integer Implements IPostDRTransactionLine.ParentSourceId
            Get
                Return _parentSourceId
            End Get
        End Property

        Public ReadOnly Property ParentSourceTransactionType As TransactionType Implements IPostDRTransactionLine.ParentSourceTransactionType
            Get
                Return _parentSourceTransactionType
            End Get
        End Property

        ''' <summary>
        ''' Private constructor, so every instance has passed through NewObject's sign handling.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Accepts a separate aging date but no parent source, so the parent id is 0 and the parent
        ''' type repeats transactionType. Offset adjustments are Nothing.
        ''' </summary>
        Public Shared Function NewObject(customer As Integer, sourceId As Integer, debit As Decimal, credit As Decimal, outstanding As Decimal, foreignDebit As Decimal, foreignCredit As Decimal, foreignOutstanding As Decimal,
                                         currency As Integer, exchangeRateIsFixed As Boolean, exchangeRate As Decimal,
                                         description As String, reference As String, externalReference As String, transactionDate As Date,
                                         agingDate As Date, transactionType As TransactionType, Optional offsets As IEnumerable(Of ITransactionOffset) = Nothing, Optional unRealisedGain As Decimal = 0.0, Optional unRealisedLoss As Decimal = 0.0) As DRPosting

            Return NewObject(customer, sourceId, 0, transactionType, debit, credit, outstanding,
                          foreignDebit, foreignCredit, foreignOutstanding, currency, exchangeRateIsFixed, exchangeRate,
                          description, reference, externalReference, transactionDate, agingDate, transactionType,
                          offsets, unRealisedGain, unRealisedLoss, Nothing)

        End Function

        ''' <summary>
        ''' Use for lines with offset adjustments. The aging date is copied from transactionDate,
        ''' offsets are Nothing, unrealised gain and loss are 0, and the parent id is 0.
        ''' </summary>
        Public Shared Function NewObject(customer As Integer, sourceId As Integer, debit As Decimal, credit As Decimal, outstanding As Decimal, foreignDebit As Decimal, foreignCredit As Decimal, foreignOutstanding As Decimal,
                                         currency As Integer, exchangeRateIsFixed As Boolean, exchangeRate As Decimal,
                                         description As String, reference As String, externalReference As String, transactionDate As Date, transactionType As TransactionType, offsetAdjustments As IEnumerable(Of ITransactionOffsetAdjustment)) As DRPosting

            Return NewObject(customer, sourceId, 0, transactionType, debit, credit, outstanding,
                          foreignDebit, foreignCredit, foreignOutstanding, currency, exchangeRateIsFixed, exchangeRate,
                          description, reference, externalReference, transactionDate, transactionDate, transactionType,
                          Nothing, 0, 0, offsetAdjustments)

        End Function


        ''' <summary>
        ''' Records a parent source and its type. The aging date falls back to transactionDate and
        ''' offset adjustments stay Nothing.
        ''' </summary>
        Public Shared Function NewObject(customer As Integer, sourceId As Integer, parentSourceId As Integer, parentSourceTransactionType As TransactionType, debit As Decimal, credit As Decimal, outstanding As Decimal, foreignDebit As Decimal, foreignCredit As Decimal, foreignOutstanding As Decimal,
                                         currency As Integer, exchangeRateIsFixed As Boolean, exchangeRate As Decimal,
                                         description As String, reference As String, externalReference As String, transactionDate As Date, transactionType As TransactionType, Optional offsets As IEnumerable(Of ITransactionOffset) = Nothing, Optional unRealisedGain As Decimal = 0.0, Optional unRealisedLoss As Decimal = 0.0) As DRPosting

            Return NewObject(customer, sourceId, parentSourceId, parentSourceTransactionType, debit, credit, outstanding,
                          foreignDebit, foreignCredit, foreignOutstanding, currency, exchangeRateIsFixed, exchangeRate,
                          description, reference, externalReference, transactionDate, transactionDate, transactionType,
                          offsets, unRealisedGain, unRealisedLoss, Nothing)


        End Function


        ''' <summary>
        ''' Copies every non-amount argument into its field, then sorts the four signed amounts in
        ''' the With block below.
        ''' </summary>
        Private Shared Function NewObject(customer As Integer, sourceId As Integer, parentSourceId As Integer, parentSourceTransactionType As TransactionType, debit As Decimal, credit As Decimal, outstanding As Decimal, foreignDebit As Decimal, foreignCredit As Decimal, foreignOutstanding As Decimal,
                                         currency As Integer, exchangeRateIsFixed As Boolean, exchangeRate As Decimal,
                                         description As String, reference As String, externalReference As String, transactionDate As Date,
                                         agingDate As Date, transactionType As TransactionType, offsets As IEnumerable(Of ITransactionOffset), unRealisedGain As Decimal, unRealisedLoss As Decimal, offsetAdjustments As IEnumerable(Of ITransactionOffsetAdjustment)) As DRPosting

            Dim o As New DRPosting With {._sourceId = sourceId,
                                         ._parentSourceId = parentSourceId,
                                         ._parentSourceTransactionType = parentSourceTransactionType,
                                         ._customer = customer,
                                         ._outstanding = outstanding,
                                         ._foreignOutstanding = foreignOutstanding,
                                         ._currency = currency,
                                         ._exchangeRate = exchangeRate,
                                         ._exchangeRateIsFixed = exchangeRateIsFixed,
                                         ._description = description,
                                         ._reference = reference,
                                         ._externalReference = externalReference,
                                         ._transactionDate = transactionDate,
                                         ._agingDate = agingDate,
                                         ._transactionType = transactionType,
                                         ._offsets = offsets,
                                         ._unRealisedGain = unRealisedGain,
                                         ._unRealisedLoss = unRealisedLoss,
                                         ._offsetAdjustments = offsetAdjustments}
            With o

                ' The debit is assigned before the credit is added, so a negative credit stacks
                ' onto a stored debit. For example, debit 80 with credit -20 gives Debit 100, and
                ' debit -60 with credit 15 gives Credit 75.
                If (debit < 0.0) Then
                    ._credit = Math.Abs(debit)
                ElseIf (debit <> 0.0) Then
                    ._debit = debit
                End If

                ' Positive values on both sides are not netted. For example, debit 300 with credit
                ' 120 stores both amounts unchanged.
                If (credit < 0.0) Then
                    ._debit += Math.Abs(credit)
                ElseIf (credit <> 0.0) Then
                    ._credit += credit
                End If

                ' Foreign amounts use the same rules on their own pair; no exchange rate links
                ' them to the local amounts.
                If (foreignDebit < 0.0) Then
                    ._foreignCredit = Math.Abs(foreignDebit)
                ElseIf (foreignDebit <> 0.0) Then
                    ._foreignDebit = foreignDebit
                End If

                ' For example, foreign debit -10 with foreign credit -5 gives ForeignCredit 10 and
                ' ForeignDebit 5.
                If (foreignCredit < 0.0) Then
                    ._foreignDebit += Math.Abs(foreignCredit)
                ElseIf (foreignCredit <> 0.0) Then
                    ._foreignCredit += foreignCredit
                End If

            End With

            Return o

        End Function

    End Class
End Namespace
