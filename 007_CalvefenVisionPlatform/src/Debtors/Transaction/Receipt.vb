' Records a debtor receipt or payment taken through pay and process against a sales transaction,
' job pre-invoice, job costed invoice or quick receipt. A factory method passes the source
' document to the matching Child_Create, which works out signed amounts and seeds receipt lines
' for the amount due, gift card loadings and deposits; the caller then edits the lines. Totals,
' rounding and change are derived from the lines on every read, and validation rechecks change
' whenever a line changes. When the parent saves as posted, Child_Insert refreshes the header
' fields, writes the header through a stored procedure and then saves the lines. The posting
' properties build debtor, general ledger and bank entries from the same derived totals.
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Transaction

    ''' <summary>
    ''' Amounts are held in base currency: Currency and CurrencyDetails come from the customer's
    ''' group, and the MustBeBaseCurrency rule rejects an unprocessed receipt whose group currency
    ''' isn't the base one.
    ''' </summary>
    <Serializable()> Public Class Receipt

        Inherits CalvefenTransactionBase(Of Receipt, ReceiptLineList, ReceiptLine)

#Region " Business Properties And Methods "

#Region " Properties "

        ''' <summary>
        ''' Loaded from GetNextId when the receipt is created, then replaced by the id the stored
        ''' procedure returns on insert.
        ''' </summary>
        Private Shared _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' always a new number for receipt
                Return ReadProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Reads and writes TransactionNumber directly, and CanWriteProperty checks its
        ''' authorization as TransactionNumber too.
        ''' </summary>
        <Obsolete("This property is now obsolete and TransactionNumber should now be used instead")> Public Property ReceiptNumber() As String
            Get
                Return TransactionNumber
            End Get
            Set(ByVal value As String)
                TransactionNumber = value
            End Set
        End Property

        ''' <summary>
        ''' Holds the source document's number when the number is automatic (at create, and at
        ''' insert of a new receipt); otherwise it is empty, except for quick receipts, where insert
        ''' sets it to the receipt's own number.
        ''' </summary>
        Private Shared _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        <StringLength(50)> Public ReadOnly Property Reference() As String
            Get
                Return ReadProperty(_ReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set from the source document on create and overwritten from the parent's date at insert.
        ''' </summary>
        Private Shared _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return ReadProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' The customer whose debtor account is posted; also the key CustomerDetails uses in the
        ''' detail cache.
        ''' </summary>
        Private Shared _CustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CustomerId)
        <Required()> Public ReadOnly Property CustomerId() As Integer
            Get
                Return ReadProperty(_CustomerIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set only when a sales transaction supplies an order customer and zero otherwise; deposit
        ''' lines post to this customer's group deposit control account.
        ''' </summary>
        Private Shared _DepositCustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DepositCustomerId)
        Private ReadOnly Property DepositCustomerId As Integer
            Get
                Return ReadProperty(_DepositCustomerIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Debtors control account of the customer's group, or of the order customer's group when
        ''' inserted under a sales order; it takes the balancing general ledger entries.
        ''' </summary>
        Private Shared _ControlAccountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ControlAccountId)
        <Required()> Public ReadOnly Property ControlAccountId() As Integer
            Get
                Return ReadProperty(_ControlAccountIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Id of the document this receipt settles; the debtor posting uses it with
        ''' SourceTransactionType to build the sales offset.
        ''' </summary>
        Private Shared _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)
        Public ReadOnly Property SourceId() As Integer
            Get
                Return ReadProperty(_SourceIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Decides TransactionType, the sales order branch of Change and the quick receipt amounts
        ''' in the debtor posting.
        ''' </summary>
        Private Shared _SourceTransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.SourceTransactionType)
        Public ReadOnly Property SourceTransactionType() As TransactionType
            Get
                Return ReadProperty(_SourceTransactionTypeProperty)
            End Get
        End Property

#End Region

#Region " Calculated Properties "
        ''' <summary>
        ''' A description we can use to lock the current receipt.
        ''' </summary>
        Protected Overrides ReadOnly Property LockDescription As String
            Get
                Return TransactionNumber
            End Get
        End Property

        ''' <summary>
        ''' Only the receipt date is handed to the base class for date checks.
        ''' </summary>
        Protected Overrides ReadOnly Property TransactionDatesToCheck As System.Collections.Generic.IEnumerable(Of Date)
            Get
                Return New List(Of Date) From {TransactionDate}
            End Get
        End Property

        ''' <summary>
        ''' A source of sales invoice, job pre-invoice, job costed invoice or quick receipt makes
        ''' this a receipt; any other source, such as a sales order or sales credit, makes it a
        ''' payment. General ledger postings use this value, while the debtor posting always passes
        ''' Receipt.
        ''' </summary>
        Overrides ReadOnly Property TransactionType() As TransactionType
            Get
                If (SourceTransactionType = TransactionType.SalesInvoice OrElse _
                    SourceTransactionType = TransactionType.JobPreInvoice OrElse _
                    SourceTransactionType = TransactionType.JobCostedInvoice OrElse _
                    SourceTransactionType = TransactionType.QuickReceipt) Then
                    Return TransactionType.Receipt
                Else
                    Return TransactionType.Payment
                End If
            End Get
        End Property

        Private Shared _ProjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Public ReadOnly Property Project() As Integer
            Get
                Return ReadProperty(_ProjectIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The registered field is never loaded or read; the getter derives the value from the
        ''' customer's group, and the property info is what the base-currency rule is attached to.
        ''' </summary>
        Private Shared _CurrencyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Currency)
        Public ReadOnly Property Currency() As Integer
            Get
                ' we just use base currency for receipts...
                Return CustomerDetails.Group.Currency.Id
            End Get
        End Property

        ''' <summary>
        ''' Looked up in the shared detail cache on every read, so it follows CustomerId when insert
        ''' reloads it.
        ''' </summary>
        Public ReadOnly Property CustomerDetails() As CustomerDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache().GetObject(Of CustomerDetailInfo)(CustomerId)
            End Get
        End Property

        ''' <summary>
        ''' With no deposit customer the lookup key is zero.
        ''' </summary>
        Public ReadOnly Property DepositCustomerDetails() As CustomerDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache().GetObject(Of CustomerDetailInfo)(DepositCustomerId)
            End Get
        End Property

        Public ReadOnly Property CurrencyDetails() As CurrencyDetailInfo
            Get
                ' we just use base currency for receipts...
                Return CustomerDetails.Group.Currency
            End Get
        End Property

        ''' <summary>
        ''' Signed amount due from the source: positive for a charge and negative when the source is
        ''' a sales credit; for a zero source total it falls back to the negated deposit amount.
        ''' </summary>
        Private Shared _TransactionAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.TransactionAmount)
        Public ReadOnly Property TransactionAmount() As Decimal
            Get
                Return ReadProperty(_TransactionAmountProperty)
            End Get
        End Property

        Private Shared _TransactionTaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.TransactionTax)
        Public ReadOnly Property TransactionTax() As Decimal
            Get
                Return ReadProperty(_TransactionTaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Total of the receipt lines that are placed on account.
        ''' </summary>
        Public ReadOnly Property AccountTotal() As Decimal
            Get
                ' Account lines are the part left owing on the customer's account rather than
                ' tendered now; they are subtracted from both ledger balances and get no general
                ' ledger line of their own.
                Return Lines.Sum(Function(o) If(o.ReceiptType = PayProcessDefaultAccountType.Account, o.Amount, 0))
            End Get
        End Property

        ''' <summary>
        ''' Total of the receipt lines, excluding gift card and deposit loadings.
        ''' </summary>
        Public ReadOnly Property Total() As Decimal
            Get
                ' Negative gift card and deposit lines are loadings, value put onto a card or
                ' deposit rather than tendered, so they are left out. Example: lines Cash 150 and
                ' GiftCard -50 give Total 150 and GiftCardLoadingAmount -50, while a positive
                ' deposit line of 30 would count toward Total.
                Return Lines.Sum(Function(o) If((o.ReceiptType = PayProcessDefaultAccountType.GiftCard OrElse _
                                                o.ReceiptType = PayProcessDefaultAccountType.Deposit) AndAlso o.Amount < 0, 0, o.Amount))
            End Get
        End Property

        ''' <summary>
        ''' Calculated surcharge total based on the receipt lines.
        ''' </summary>
        Public ReadOnly Property Surcharge() As Decimal
            Get
                ' Surcharges sit inside each line's Amount, so Surcharge is taken off wherever
                ' tender is compared with the charge.
                Return Lines.Sum(Function(o) o.SurchargeAmount)
            End Get
        End Property

        ''' <summary>
        ''' Calculated surcharge tax total based on the receipt lines.
        ''' </summary>
        Public ReadOnly Property SurchargeTax() As Decimal
            Get
                Return Lines.Sum(Function(o) o.SurchargeTax)
            End Get
        End Property

        Private Shared _RoundingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Rounding)
        Public ReadOnly Property Rounding() As Decimal
            Get
                ' Rounding applies only when there is a non-zero cash line; otherwise the amount
                ' is settled exactly and this is zero.
                If Lines.Any(Function(o) o.ReceiptType = PayProcessDefaultAccountType.Cash AndAlso o.Amount <> 0) Then
                    ' Non-cash tender, net of surcharge, is taken as exact, so only the part left
                    ' for cash gets rounded.
                    Dim roundTotal As Decimal = Lines.Where(Function(o) o.ReceiptType <> PayProcessDefaultAccountType.Cash).Sum(Function(o) o.Amount - o.SurchargeAmount)
                    ' Example: TransactionAmount 49.97 with EFTPOS 30.50 including a 0.50
                    ' surcharge gives roundTotal 30; if GetRoundedValue(19.97) returned 19.95,
                    ' fixedAmount would be 49.95 and Rounding -0.02.
                    Dim fixedAmount As Decimal = roundTotal + CurrencyDetails.GetRoundedValue(TransactionAmount - roundTotal)
                    Return fixedAmount - TransactionAmount
                Else
                    Return 0
                End If
            End Get
        End Property

        Private Shared _ChangeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Change)
        Public ReadOnly Property Change() As Decimal
            Get
                ' for sales orders, the change is calculated so that the remainder goes on the account unless the customer is giving it as a deposit.
                If SourceTransactionType = TransactionType.SalesOrder Then
                    Return CurrencyDetails.GetRoundedValue(DepositRefundAmount + Total - Rounding - Surcharge - TransactionAmount)
                Else
                    ' Change is tender beyond the charge: lines net of loadings, less surcharge,
                    ' with rounding removed. Example: Cash 50 against 49.97 with Rounding -0.02
                    ' gives 50 + 0.02 - 49.97 = 0.05 before rounding.
                    Return CurrencyDetails.GetRoundedValue(Total - Rounding - Surcharge - TransactionAmount)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Sum of negative gift card lines, so it is zero or negative; on a sales invoice these
        ''' come from gift card products sold on it.
        ''' </summary>
        Public ReadOnly Property GiftCardLoadingAmount() As Decimal
            Get
                Return Lines.Sum(Function(o) If(o.ReceiptType = PayProcessDefaultAccountType.GiftCard AndAlso
                                                o.Amount < 0, o.Amount, 0))
            End Get
        End Property

        ''' <summary>
        ''' Sum of negative deposit lines, so it is zero or negative.
        ''' </summary>
        Public ReadOnly Property DepositLoadingAmount() As Decimal
            Get
                Return Lines.Sum(Function(o) If(o.ReceiptType = PayProcessDefaultAccountType.Deposit AndAlso
                                                o.Amount < 0, o.Amount, 0))
            End Get
        End Property

        ''' <summary>
        ''' Sum of positive deposit lines, so it is zero or positive; only Change reads it, and only
        ''' for sales orders.
        ''' </summary>
        Private ReadOnly Property DepositRefundAmount() As Decimal
            Get
                Return Lines.Sum(Function(o) If(o.ReceiptType = PayProcessDefaultAccountType.Deposit AndAlso
                                                o.Amount > 0, o.Amount, 0))
            End Get
        End Property

#End Region

#End Region

#Region " Business Logic "

#Region "Posting"

#Region "Debtor Ledger Postings"

        Protected NotOverridable Overrides ReadOnly Property DebtorLedgerPostings As IEnumerable(Of IPostDRTransactionLine)
            Get
                Dim postings As New List(Of IPostDRTransactionLine)
                ' Tender plus deposit loadings, less what stays on account, surcharge, change and
                ' rounding; gift card loadings are not added back here, unlike the general ledger
                ' balance. Example: Cash 60 against 49.97 with Change 10.05 and Rounding -0.02
                ' gives 60 - 10.05 + 0.02 = 49.97.
                Dim balance As Decimal = Total + DepositLoadingAmount - AccountTotal - Surcharge - Change - Rounding
                If balance <> 0 Then
                    ' A single posting carries the whole balance and is offset against the source
                    ' document through SalesOffset; for quick receipts the negated balance also
                    ' goes into two of the amount arguments.
                    postings.Add(DRPosting.NewObject(CustomerId, Id, SourceId, SourceTransactionType, 0, balance, If(SourceTransactionType = TransactionType.QuickReceipt, -balance, 0), 0, balance, If(SourceTransactionType = TransactionType.QuickReceipt, -balance, 0), Currency, True, 1, Me.GetType().Name.ToFriendlyName, TransactionNumber, Reference, TransactionDate(), TransactionType.Receipt, New List(Of ITransactionOffset) From {SalesOffset.GetObject(SourceTransactionType, SourceId, balance, BaseCurrencyDetails)}, 0, 0))
                End If
                Return postings
            End Get
        End Property

#End Region

#Region "General Ledger Postings"

        Protected Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As System.Collections.Generic.List(Of IPostGLTransactionLine))
            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)
            ' Same balance as the debtor posting, except that gift card loadings are included
            ' here.
            Dim balance = Total + GiftCardLoadingAmount + DepositLoadingAmount - AccountTotal - Surcharge - Change - Rounding
            If balance <> 0 Then
                ' The control account gets two entries in opposite columns, the balance plus
                ' surcharge and then the surcharge alone, which net to the balance.
                AutoPostings.Add(GLPosting.NewObject(ControlAccountId, 0,
                        Total + GiftCardLoadingAmount + DepositLoadingAmount - AccountTotal - Change - Rounding, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project))
                AutoPostings.Add(GLPosting.NewObject(ControlAccountId, Surcharge, 0, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project))
            End If

            ' Each line posts to its own account: deposits to the deposit customer's deposit
            ' control, other tender to its clearing account with the surcharge split into net and
            ' tax, while account lines are skipped because nothing was tendered for them.
            For Each line As ReceiptLine In Lines
                If line.ReceiptType = PayProcessDefaultAccountType.Deposit Then
                    AutoPostings.Add(GLPosting.NewObject(DepositCustomerDetails.Group.DepositControl.Id, line.Amount, 0, "AUTOPOSTING", _
                                                         TransactionNumber, Reference, TransactionDate, TransactionType, Project))
                ElseIf line.ReceiptType <> PayProcessDefaultAccountType.Account Then
                    AutoPostings.Add(GLPosting.NewObject(line.ClearingAccountDetails().Id, line.Amount, 0, "AUTOPOSTING", _
                                                         TransactionNumber, Reference, TransactionDate, TransactionType, Project))
                    ' Net surcharge goes to the line's surcharge account and its tax to the
                    ' customer group's tax on invoice control; both are added for every
                    ' non-account, non-deposit line, even when the surcharge is zero.
                    AutoPostings.Add(GLPosting.NewObject(line.SurchargeAccountDetails.Id, 0, line.SurchargeAmount - line.SurchargeTax, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project))
                    AutoPostings.Add(GLPosting.NewObject(CustomerDetails.Group.TaxOnInvoiceControl.Id, 0, line.SurchargeTax, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project))
                End If
            Next

            If Rounding <> 0 Then
                Lines.First(Function(c) c.ReceiptType = PayProcessDefaultAccountType.Cash)
                ' The rounding amount is written to the customer group's discounts control
                ' account.
                AutoPostings.Add(GLPosting.NewObject(CustomerDetails.Group.DiscountsControl.Id, 0, Rounding, "AUTOPOSTING", TransactionNumber, Reference, TransactionDate, TransactionType, Project))
            End If
        End Sub

#End Region

#Region "Bank Postings"

        Protected Overrides ReadOnly Property BankPostings As IEnumerable(Of IPostBKTransactionLine)
            Get
                Dim postings As New List(Of IPostBKTransactionLine)
                ' Each line appends its own bank entries to the shared list, iterating over a copy
                ' of the line list.
                Lines.ToList().ForEach(Sub(obj) obj.AddBankPostings(postings))
                Return postings
            End Get
        End Property

#End Region

#End Region


#Region "State"

        Protected Overrides Sub DoProcess()
        End Sub

#End Region

#End Region

#Region " Validation Rules "

        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            ' Any line change marks Change as changed, which reruns the rules attached to it, so
            ' ValidateChange sees edited tender straight away.
            PropertyHasChanged(_ChangeProperty.Name)
        End Sub

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Authorization for ReceiptNumber is checked as TransactionNumber, the property it
            ' forwards to.
            If propertyName.Equals("ReceiptNumber") Then
                Return MyBase.CanWriteProperty("TransactionNumber")
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Add any rules here that apply only to this type
            ValidationRules.AddRule(AddressOf ValidateChange, _ChangeProperty)

            ' The currency value comes from the customer's group, so this rule rejects customers
            ' whose group uses a foreign currency.
            ValidationRules.AddRule(AddressOf MustBeBaseCurrency, _CurrencyIdProperty)
            ' Receipt numbers must be unique; the arguments give the shared rule the receipt
            ' table, its number column and its id column.
            ValidationRules.AddRule(AddressOf NoDuplicatesAllowed, _
                New NoDuplicatesAllowedArgs(_TransactionNumberProperty, "[dr].[Receipt]", "ReceiptNumber", "ReceiptId"))
        End Sub

        Private Shared Function ValidateChange(target As Receipt, e As Csla.Validation.RuleArgs) As Boolean
            ' Once processed, a receipt is no longer checked by this rule.
            If target.IsProcessed Then Return True

            If target.TransactionAmount = 0 Then
                e.Description = "Pay and process cannot be used for zero valued transactions"
                Return False
            End If

            ' Negative change on a positive charge is allowed only when a positive deposit line
            ' exists.
            If target.TransactionAmount > 0 AndAlso target.Change < 0 Then
                If Not target.Lines.Any(Function(ln) ln.ReceiptType = PayProcessDefaultAccountType.Deposit AndAlso ln.Amount > 0) Then
                    e.Description = "Change must be a postive amount"
                    Return False
                End If
            End If

            If target.TransactionAmount < 0 AndAlso target.Change > 0 Then
                e.Description = "Change must be a negative amount"
                Return False
            End If

            ' AndAlso binds tighter than OrElse, so this reads as (charge positive and account
            ' negative) or (charge negative and account positive).
            If target.TransactionAmount > 0 AndAlso target.AccountTotal < 0 OrElse
                target.TransactionAmount < 0 AndAlso target.AccountTotal > 0 Then
                e.Description = "Account total does not match the transaction amount sign"
                Return False
            End If

            ' Example: TransactionAmount 100, Rounding 0, Account 60 and EFTPOS 50 with no
            ' surcharge gives 110 against 100 and fails; with EFTPOS 40 it passes.
            If target.AccountTotal <> 0 AndAlso Math.Abs(target.Lines.Sum(Function(o) o.Amount - o.SurchargeAmount)) >
                Math.Abs(target.TransactionAmount + target.Rounding) Then
                e.Description = "Combined value of amount on account and other payments exceeds charge amount"
                Return False
            End If

            ' Zero charges are already rejected above, so this only blocks putting a whole
            ' non-zero charge on account.
            If target.AccountTotal = target.TransactionAmount Then
                e.Description = "Pay and process should not be used to put entire amount on account"
                Return False
            End If

            ' Counts cash lines; insert reduces only the first cash line by the change.
            If target.Change <> 0 AndAlso target.Lines.Sum(Function(c) If(c.ReceiptType = PayProcessDefaultAccountType.Cash, 1, 0)) > 1 Then
                e.Description = "Change is not allowed when multiple cash payment methods are present"
                Return False
            End If

            ' Checks the debtor defaults for a cash payment method, not the lines.
            If target.Change <> 0 AndAlso Not target.Defaults.DR.CashPaymentExists Then
                e.Description = "Change is not allowed a cash payment method is not present"
                Return False
            End If

            ' Change also needs a non-zero cash or EFTPOS line among the lines.
            If target.Change <> 0 AndAlso Not target.Lines.Any(Function(o) (o.ReceiptType = PayProcessDefaultAccountType.EFTPOS OrElse
                                                                      o.ReceiptType = PayProcessDefaultAccountType.Cash) AndAlso
                                                                      o.Amount <> 0) Then
                e.Description = "Change is only allowed when cash or EFTPOS is used"
                Return False
            End If

            Return True
        End Function

        Private Shared Function MustBeBaseCurrency(target As Receipt, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            ' Base currency is required because every amount is stored in both base and foreign
            ' columns with the same value.
            If Not target.CurrencyDetails.IsBaseCurrency Then
                e.Description = "Pay and process only allows base currency"
                Return False
            End If

            Return True
        End Function

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' prevent direct creation - require use of factory methods
            DisableIEditableObject = True
        End Sub

        Public Shared Function NewObject(ByVal QuickReceipt As QuickReceipt) As Receipt
            ' Each overload hands its source to the data portal, which calls the Child_Create
            ' taking the same type.
            Return DataPortal.CreateChild(Of Receipt)(QuickReceipt)
        End Function

        Public Shared Function NewObject(ByVal salesTransaction As ISalesTransaction) As Receipt
            Return DataPortal.CreateChild(Of Receipt)(salesTransaction)
        End Function

        Public Shared Function NewObject(ByVal preInvoice As Calvefen.Vision.Platform.JobCosting.Transaction.JobPreInvoice) As Receipt
            Return DataPortal.CreateChild(Of Receipt)(preInvoice)
        End Function

        Public Shared Function NewObject(ByVal costedInvoice As Calvefen.Vision.Platform.JobCosting.Transaction.JobCostedInvoice) As Receipt
            Return DataPortal.CreateChild(Of Receipt)(costedInvoice)
        End Function

        ''' <summary>
        ''' Create a new receipt from a quick receipt
        ''' </summary>
        Protected Sub Child_Create(ByVal sourceTransaction As QuickReceipt)
            DoCreate(sourceTransaction.TransactionType, sourceTransaction.TransactionDate, _
                     sourceTransaction.Amount, 0, sourceTransaction.CustomerDetails, sourceTransaction.Id, _
                     sourceTransaction.TransactionNumber, 0)
        End Sub

        Protected Sub Child_Create(ByVal sourceTransaction As ISalesTransaction)
            ' A sales credit whose lines were sourced from a sales invoice is refused.
            If sourceTransaction.TransactionType = TransactionType.SalesCredit AndAlso sourceTransaction.HasSourceDocument _
                AndAlso sourceTransaction.Lines.Cast(Of ISalesTransactionLine).Any(Function(o) o.SourceDocumentType = GetType(SalesInvoice).Name) Then
                Throw New ArgumentException("Unable to create a receipt for a sales credit that is offsetting an invoice")
            End If

            ' calculate deposits paid to source order that we need to remove. 
            ' Only use deposits attached directly to the order
            Dim correctionAmount As Decimal = 0
            ' For an order, deposit lines with nothing ordered are the deposits paid to it; their
            ' total becomes the whole receipt amount.
            If TypeOf sourceTransaction Is SalesOrder Then
                correctionAmount = sourceTransaction.Lines.Cast(Of ISalesTransactionLine).Sum(Function(ln)
                                                                                                  Return If(ln.AccountType = SalesLineType.DP AndAlso
                                                                                                            ln.QuantityOrdered = 0, ln.Total, 0)
                                                                                              End Function)
            End If

            ' For an invoice, the correction is deposit deductions not tied to an order line, less
            ' deposit payments that are tied to one.
            If TypeOf sourceTransaction Is SalesInvoice Then
                Dim invoiceDepositDeduction As Decimal = sourceTransaction.Lines.Cast(Of ISalesTransactionLine).Sum(Function(ln)
                                                                                                                        Return If(ln.AccountType = SalesLineType.DP AndAlso ln.SourceOrderLineId = 0, ln.OrderTotal, 0)
                                                                                                                    End Function)
                Dim invoiceDepositPayment As Decimal = sourceTransaction.Lines.Cast(Of ISalesTransactionLine).Sum(Function(ln)
                                                                                                                      Return If(ln.AccountType = SalesLineType.DP AndAlso ln.SourceOrderLineId <> 0, ln.Total, 0)
                                                                                                                  End Function)
                correctionAmount = invoiceDepositDeduction - invoiceDepositPayment
            End If

            ' A sales order receipt covers only its deposits and carries no tax. For other sources
            ' a negative correction raises the total by its size (correction -20 on 100 gives
            ' 120), while a positive one leaves it unchanged; either way it is passed on negated
            ' as the deposit amount.
            Dim baseTotal As Decimal = If(TypeOf sourceTransaction Is SalesOrder, _
                    Math.Abs(correctionAmount), _
                    sourceTransaction.BaseTotal + If(correctionAmount >= 0, 0, Math.Abs(correctionAmount)))
            Dim baseTax As Decimal = If(TypeOf sourceTransaction Is SalesOrder, _
                    0, _
                    sourceTransaction.BaseTax)
            Dim giftCardLines As New List(Of Decimal)
            If sourceTransaction.TransactionType = TransactionType.SalesInvoice Then
                ' Gift card product lines on an invoice become gift card loading lines at their
                ' tax-exclusive base total.
                giftCardLines = sourceTransaction.Lines.Cast(Of ISalesTransactionLine).Where(Function(ln) TryCast(ln, Calvefen.Vision.Platform.Inventory.Transaction.IProductDetail)?.ProductDetails.IsGiftCard).Select(Function(o) o.BaseTotalExclusive).ToList()
            End If

            DoCreate(sourceTransaction.TransactionType, sourceTransaction.TransactionDate, baseTotal, baseTax,
                     sourceTransaction.CustomerDetails, sourceTransaction.TransactionId, sourceTransaction.TransactionNumber, sourceTransaction.Project, giftCardLines, sourceTransaction.OrderCustomerDetails, -correctionAmount)
        End Sub

        ''' <summary>
        ''' Create a new receipt from a pre invoice
        ''' </summary>
        Protected Sub Child_Create(ByVal sourceTransaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobPreInvoice)
            DoCreate(sourceTransaction.TransactionType, sourceTransaction.TransactionDate, _
                     sourceTransaction.BaseInvoiceTotal, sourceTransaction.BaseInvoiceTax, _
                     sourceTransaction.CustomerDetails, sourceTransaction.Id, sourceTransaction.TransactionNumber, sourceTransaction.Project)
        End Sub

        ''' <summary>
        ''' Create a new receipt from a costed invoice
        ''' </summary>
        Protected Sub Child_Create(ByVal sourceTransaction As Calvefen.Vision.Platform.JobCosting.Transaction.JobCostedInvoice)
            DoCreate(sourceTransaction.TransactionType, sourceTransaction.TransactionDate, _
                     sourceTransaction.BaseInvoiceTotal, sourceTransaction.BaseInvoiceTax, _
                     sourceTransaction.CustomerDetails, sourceTransaction.Id, sourceTransaction.TransactionNumber, sourceTransaction.Project)
        End Sub

        Private Sub DoCreate(ByVal transactionType As TransactionType, ByVal transactionDate As Date, _
                                ByVal total As Decimal, ByVal baseTax As Decimal, customerDetails As CustomerDetailInfo, ByVal transactionId As Integer, ByVal transactionNumber As String, project As Integer, Optional giftCardLines As List(Of Decimal) = Nothing, _
                                Optional depositCustomerDetails As CustomerDetailInfo = Nothing, Optional depositAmount As Decimal = 0)
            ' A missing list is treated as no gift cards, so the sums and loops below have
            ' something to read.
            If giftCardLines Is Nothing Then giftCardLines = New List(Of Decimal)
            Try
                ' Temporary id; the insert replaces it with the id stored in the database.
                LoadProperty(_IdProperty, GetNextId())

                ' A sales credit flips the sign of every seeded amount, so its receipt is
                ' negative.
                Dim signage As Integer = If(transactionType = TransactionType.SalesCredit, -1, 1)
                LoadProperty(_TransactionAmountProperty, signage * If(total <> 0, total, -depositAmount))
                LoadProperty(_TransactionTaxProperty, signage * If(total <> 0, baseTax, 0))
                LoadProperty(_SourceTransactionTypeProperty, transactionType)

                ' LOAD RECEIPT LINES
                LoadProperty(_LinesProperty, ReceiptLineList.NewList)
                ' List events stay off while lines are seeded and come back on in Finally, even if
                ' creation throws.
                Lines.RaiseListChangedEvents = False
                ' GIFT CARD or Deposit
                If depositAmount >= 0 OrElse -depositAmount <> giftCardLines.Sum() Then
                    ' the deposit or gift card is included on a surcharge or sale order
                    If (total + depositAmount) > 0 OrElse depositAmount = 0 Then
                        ' Example: total 120 with depositAmount -20 adds a line of 100.
                        Lines.Add(signage * (total + If(depositAmount >= 0, 0, depositAmount)))
                    ElseIf (total + depositAmount) = 0 AndAlso depositAmount < 0 Then
                        ' Example: a sales order with 100 of deposits has total 100 and
                        ' depositAmount -100, so a line of -100 is added here and a Deposit line
                        ' of 100 is added below.
                        Lines.Add(signage * depositAmount)
                    End If
                End If

                For Each val As Decimal In giftCardLines
                    Lines.AddNew(PayProcessDefaultAccountType.GiftCard, -signage * val)
                Next

                ' DEPOSIT if its has been made as a standalone transaction
                If depositAmount <> 0 Then
                    ' The deposit line takes the opposite sign of depositAmount, after signage is
                    ' applied.
                    Lines.AddNew(PayProcessDefaultAccountType.Deposit, -signage * depositAmount)
                End If

                ' finalise
                LoadProperty(_TransactionDateProperty, transactionDate)
                ' Taken from the invoice customer's group at create; a sales order insert replaces
                ' it from the order customer's group.
                LoadProperty(_ControlAccountIdProperty, customerDetails.Group.DebtorsControl.Id)
                LoadProperty(_CustomerIdProperty, customerDetails.Id)
                LoadProperty(_DepositCustomerIdProperty, If(depositCustomerDetails Is Nothing, 0, depositCustomerDetails.Id))
                LoadProperty(_SourceIdProperty, transactionId)
                LoadProperty(_ProjectIdProperty, project)
                LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)

                ' Automatic numbering shows TransactionAutoNumber's default text until insert
                ' draws the real number; manual numbering starts from the current time in the
                ' sortable date format.
                If UseAutomaticNumbering() Then
                    LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetDefaultText())
                    LoadProperty(_ReferenceProperty, transactionNumber)
                Else
                    LoadProperty(_TransactionNumberProperty, String.Format("{0:s}", Date.Now()))
                    LoadProperty(_ReferenceProperty, String.Empty)
                End If

                ' Base child creation runs only after every field has been loaded.
                MyBase.Child_Create()
            Finally
                Lines.RaiseListChangedEvents = True
            End Try
        End Sub

#End Region

#Region " Data Access "

#Region " Insert "

        Private Sub Child_Insert(ByVal parent As SalesOrder, ByVal IsPosted As Boolean)
            ' Nothing is written unless the parent is being posted; an order takes its control
            ' account from the order customer's group and its id through the generic sales base
            ' class.
            If IsPosted Then
                DoInsert(parent.TransactionDate, DirectCast(parent, ISalesTransaction).OrderCustomerDetails.Group.DebtorsControl.Id, _
                             parent.Customer, DirectCast(parent, SalesTransaction(Of SalesOrder, SalesOrderLineList, SalesOrderLine)).Id, parent.TransactionType, parent.TransactionNumber, parent.Project, parent.BatchNo, _
                             parent.SequenceNo, False)
            End If
        End Sub

        Private Sub Child_Insert(ByVal parent As ISalesTransaction, ByVal IsPosted As Boolean)
            ' Nothing is written unless the parent is being posted; the control account comes from
            ' the customer's group.
            If IsPosted Then
                DoInsert(parent.TransactionDate, parent.CustomerDetails.Group.DebtorsControl.Id, _
                             parent.Customer, parent.TransactionId, parent.TransactionType, parent.TransactionNumber, parent.Project, parent.BatchNo, _
                             parent.SequenceNo, False)
            End If
        End Sub

        Private Sub Child_Insert(ByVal parent As Calvefen.Vision.Platform.JobCosting.Transaction.JobPreInvoice, ByVal IsPosted As Boolean)
            If IsPosted Then
                DoInsert(parent.TransactionDate, parent.CustomerDetails.Group.DebtorsControl.Id, _
                             parent.Customer, parent.Id, parent.TransactionType, parent.TransactionNumber, parent.Project, parent.BatchNo, _
                             parent.SequenceNo, False)
            End If
        End Sub

        Private Sub Child_Insert(ByVal parent As Calvefen.Vision.Platform.JobCosting.Transaction.JobCostedInvoice, ByVal IsPosted As Boolean)
            If IsPosted Then
                DoInsert(parent.TransactionDate, parent.CustomerDetails.Group.DebtorsControl.Id, _
                             parent.Customer, parent.Id, parent.TransactionType, parent.TransactionNumber, parent.Project, parent.BatchNo, _
                             parent.SequenceNo, False)
            End If
        End Sub

        Private Sub Child_Insert(ByVal parent As QuickReceipt, ByVal IsPosted As Boolean)
            If IsPosted Then
                ' Quick receipts pass project 0 and ask DoInsert to switch numbering off when the
                ' quick receipt itself isn't automatic.
                DoInsert(parent.TransactionDate, parent.CustomerDetails.Group.DebtorsControl.Id, _
                             parent.CustomerId, parent.Id, parent.TransactionType, parent.TransactionNumber, 0, parent.BatchNo, _
                             parent.SequenceNo, Not parent.IsAutomatic)
            End If
        End Sub

        ''' <summary>
        ''' Refreshes header fields from the parent, settles numbering and batch, inserts the
        ''' header, reduces the cash line by the change and then saves the lines, which happens
        ''' after the database id has been loaded.
        ''' </summary>
        Private Sub DoInsert(ByVal receiptDate As Date, ByVal accountId As Integer, ByVal receiptCustomerId As Integer, ByVal sourceTransactionId As Integer, ByVal sourceType As TransactionType, ByVal sourceReference As String, ByVal projectId As Integer, ByVal batchNumber As Integer?, ByVal sequenceNumber As Integer?, ByVal overrideAutomaticNumbering As Boolean)
            ' this only need updating when a receipt is posted as it is never sticks
            '  in any batch setup.
            LoadProperty(_TransactionDateProperty, receiptDate)
            LoadProperty(_ControlAccountIdProperty, accountId)
            LoadProperty(_CustomerIdProperty, receiptCustomerId)
            LoadProperty(_SourceIdProperty, sourceTransactionId)
            LoadProperty(_SourceTransactionTypeProperty, sourceType)
            LoadProperty(_ProjectIdProperty, projectId)

            'Once posting is executed, we will turn the auto numbering flag OFF
            If overrideAutomaticNumbering AndAlso IsAutomatic Then
                IsAutomatic = False
            End If

            ' Only a new, automatic receipt draws the next number; otherwise the source number
            ' becomes the receipt number and the reference is cleared.
            If IsAutomatic AndAlso IsNew Then 'If we are using automatic number then generate transaction number
                LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(GetType(Receipt)))
                LoadProperty(_ReferenceProperty, sourceReference)
            Else
                LoadProperty(_TransactionNumberProperty, sourceReference)
                LoadProperty(_ReferenceProperty, String.Empty)
            End If
            'Change to accodmodate allocation reference
            If sourceType = TransactionType.QuickReceipt Then
                LoadProperty(_ReferenceProperty, TransactionNumber)
            End If
            ' A missing batch or sequence makes the base class assign one; otherwise the parent's
            ' values are used.
            If Not batchNumber.HasValue OrElse Not sequenceNumber.HasValue Then
                GetBatchNo()
            Else
                SetBatchNo(batchNumber.Value, sequenceNumber.Value)
            End If

            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[addReceipt]"

                    With cmd.Parameters
                        ' The id is sent in and read back; the returned value replaces the
                        ' temporary one below.
                        Dim paramId As SqlParameter = .AddWithValue("@ReceiptId", Id)
                        paramId.Direction = ParameterDirection.InputOutput

                        Dim paramLastModifiedOn As SqlParameter = .AddWithValue("@LastModifiedOn", DateTime.Now)
                        paramLastModifiedOn.Direction = ParameterDirection.InputOutput

                        .AddWithValue("@TransactionDate", TransactionDate)
                        .AddWithValue("@CustomerId", CustomerId)
                        .AddWithValue("@ReceiptNumber", TransactionNumber)
                        .AddWithValue("@SourceId", SourceId)
                        .AddWithValue("@SourceTransactionTypeId", SourceTransactionType)
                        .AddWithValue("@MachineName", System.Environment.MachineName())
                        .AddWithValue("@UserName", Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal().UserName())
                        .AddWithValue("@UserId", Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal().UserId())
                        .AddWithValue("@Total", Total)
                        ' Foreign columns get the same values as the base ones, since receipts are
                        ' held in base currency.
                        .AddWithValue("@ForeignTotal", Total)
                        .AddWithValue("@Rounding", Rounding)
                        .AddWithValue("@ForeignRounding", Rounding)
                        .AddWithValue("@Change", Change)
                        .AddWithValue("@ForeignChange", Change)
                        .AddWithValue("@Surcharge", Surcharge)
                        .AddWithValue("@ForeignSurcharge", Surcharge)
                        .AddWithValue("@SurchargeTax", SurchargeTax)
                        .AddWithValue("@ForeignSurchargeTax", SurchargeTax)
                        .AddWithValue("@Reference", Reference)
                        ' The parent's batch values take priority, falling back to those set by
                        ' GetBatchNo.
                        .AddWithValue("@BatchNo", If(batchNumber, BatchNo))
                        .AddWithValue("@SequenceNo", If(sequenceNumber, SequenceNo))
                        .AddWithValue("@LastModifiedBy", Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal().UserName())
                        .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                        cmd.ExecuteNonQuery()

                        ' The header totals are already written; the first cash line, created at
                        ' zero if there is none, is then reduced by the change so the saved line
                        ' is net of it. Example: Cash 60 with Change 10.05 leaves 49.95.
                        If Change <> 0 Then
                            Dim cashLine As ReceiptLine = Lines.FirstOrDefault(Function(o) o.ReceiptType = PayProcessDefaultAccountType.Cash)
                            If cashLine Is Nothing Then
                                cashLine = Lines.AddNew(PayProcessDefaultAccountType.Cash, 0)
                            End If
                            cashLine.Amount -= Change
                        End If

                        _LastModifiedBy = Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal().UserName
                        _LastModifiedDateTime = Convert.ToDateTime(paramLastModifiedOn.Value)
                        ' The database id replaces the temporary one before logging and before the
                        ' lines are saved.
                        LoadProperty(_IdProperty, Convert.ToInt32(paramId.Value))
                        _CreatedBy = _LastModifiedBy
                        _CreationDateTime = _LastModifiedDateTime

                        Admin.ApplicationLog.WriteEntry(Convert.ToInt32(paramId.Value), Me.GetType, ApplicationLogAction.Process)

                        ' Saves the lines with this receipt as their parent, after the header row
                        ' exists.
                        FieldManager.UpdateChildren(Me)

                    End With
                End Using
            End Using
        End Sub

#End Region

#End Region

    End Class

End Namespace
