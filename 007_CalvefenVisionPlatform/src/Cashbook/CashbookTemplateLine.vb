' A cashbook template line is an abstract CSLA child business object: it holds one line's amounts,
' ledger account, tax code, currency and EFT bank details, and derives base-currency and
' line-currency ("real") figures from them. The parent CashbookTemplateLineList, and that list's
' RootParent, supply the bank account. The bank account's currency then decides which of two
' complementary rates divides the entered amounts. Validation rules registered in AddBusinessRules
' keep the data consistent: Deposit and Payment are mutually exclusive, SettlementDiscount and
' DiscountAmount track each other, and Tax and BaseTax are recomputed. Most rules act only in
' certain RuleState values. OnFetch loads a line from a data reader, and OnInsertUpdate and
' OnDeleteSelf persist it through stored procedures.
Imports Csla
Imports Csla.Validation

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.TaxEngine
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Validation

Namespace Cashbook
    ''' <summary>
    ''' MustInherit because concrete line kinds must supply CurrencyDetails and may override
    ''' SplitLines, Outstanding and the foreign-exchange hooks. The Serializable attribute is what
    ''' lets CSLA's Clone, used by Copy, duplicate a line.
    ''' </summary>
    <Serializable> _
    Public MustInherit Class CashbookTemplateLine
        Inherits Core.CalvefenGeneralBusinessBase(Of CashbookTemplateLine)
        Implements Transaction.ICashbookLine

#Region " Variables "

        ''' <summary>
        ''' Working result of the tax engine. CalculateTax overwrites it twice per run, first for
        ''' the line-currency tax and then for the base-currency tax, so after a run it holds the
        ''' base-currency result, including any variance added. It is protected so derived line
        ''' types can read it.
        ''' </summary>
        Protected vTaxResult As New TaxEngine.TaxResult

#End Region

#Region " Properties "
        ''' <summary>
        ''' Supplied by each derived line type. CurrencyCode, CurrencyDescription,
        ''' UseForeignExchange, the Base/Real rate selection and the rounding of every Real* amount
        ''' all read it, so it must not return Nothing.
        ''' </summary>
        Public MustOverride ReadOnly Property CurrencyDetails() As Common.CurrencyDetailInfo Implements Transaction.ICashbookLine.CurrencyDetails

        ''' <summary>
        ''' Set from GetNextId when a line is created or copied. After the first insert,
        ''' OnInsertUpdate replaces it with the value the merge procedure returns.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer Implements Transaction.ICashbookLine.Id
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Besides the Required attribute, ValidProject enforces a nonzero Project, but only when
        ''' the cashbook settings demand a project per line.
        ''' </summary>
        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        ''' <summary>
        ''' Gets or sets the Project value
        ''' </summary>
        ''' <returns></returns>
        ''' <value>Allows clients to set the Project, by integer value</value>
        <Required()> _
        Public Overridable Property Project() As Integer Implements Transaction.ICashbookLine.Project
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' CanWriteProperty always refuses AnalysisCode. Its value therefore comes from OnFetch,
        ''' and RunLineValidationRefreshRules re-checks its rules on demand.
        ''' </summary>
        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Public Property AnalysisCode() As Integer Implements Transaction.ICashbookLine.AnalysisCode
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Customer)
        Public Property Customer() As Integer
            Get
                Return GetProperty(_CustomerProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CustomerProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Supplier)
        Public Property Supplier() As Integer
            Get
                Return GetProperty(_SupplierProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SupplierProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' OnFetch fills Job from the JobId column for every line type. For JC lines the same
        ''' column also becomes Account.
        ''' </summary>
        Protected Shared ReadOnly _JobProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Job)
        Public Property Job() As Integer
            Get
                Return GetProperty(_JobProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_JobProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' One-based position within the parent list. For example, the third item has IndexOf 2, so
        ''' LineNo is 3. A detached line, or one whose parent is not a CashbookTemplateLineList,
        ''' reports 0. OnInsertUpdate saves this value, so the order of the list decides the stored
        ''' line order.
        ''' </summary>
        Public ReadOnly Property LineNo() As Integer Implements Transaction.ICashbookLine.LineNo
            Get
                If TypeOf Parent Is CashbookTemplateLineList Then
                    Return DirectCast(Parent, CashbookTemplateLineList).IndexOf(Me) + 1
                End If
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Both currency properties pass straight through to CurrencyDetails, so they show whatever
        ''' the derived type reports.
        ''' </summary>
        Public ReadOnly Property CurrencyCode() As String Implements Transaction.ICashbookLine.CurrencyCode
            Get
                Return CurrencyDetails.Code
            End Get
        End Property

        Public ReadOnly Property CurrencyDescription() As String Implements Transaction.ICashbookLine.CurrencyDescription
            Get
                Return CurrencyDetails.Description
            End Get
        End Property

        ''' <summary>
        ''' Company base currency taken from the user default manager on each read. Its Decimals
        ''' sets the rounding of every Base* amount, BankVariation and Charge.
        ''' </summary>
        Friend ReadOnly Property BaseCurrencyDetails() As Common.CurrencyDetailInfo
            Get
                Dim manager = Common.UserDefaultManager.GetManager
                Return manager.CM.Currency
            End Get
        End Property


        ''' <summary>
        ''' The tax that was calculated based on the deposit/payment
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _BaseTaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BaseTax)
        ''' <summary>
        ''' Read-only. Only CalculateTax sets it, through LoadProperty, after reconciling the
        ''' base-currency tax with the line tax.
        ''' </summary>
        Public ReadOnly Property BaseTax() As Decimal Implements Transaction.ICashbookLine.BaseTax
            Get
                Return GetProperty(_BaseTaxProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public Property Description() As String Implements Transaction.ICashbookLine.Description
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Determines whether the currency code value of this transactions exchange 
        ''' calculations results are different from the that of the bank account
        ''' </summary>
        ''' <returns>True if they are different, False otherwise</returns>
        ''' <remarks>This will allow retrieving exchange rate, price lists, and rounding values from
        ''' the correct currency for the circumstance</remarks>
        Public Overridable ReadOnly Property UseForeignExchange() As Boolean Implements Transaction.ICashbookLine.UseForeignExchange
            Get
                ' True only when the line and bank currencies are both valid, the bank details are
                ' reachable through a parent, and at least one of the two currencies is not the
                ' base currency. For example, a base-currency line on a foreign-currency bank
                ' account gives True. CanWriteProperty applies the same test to decide whether
                ' ExchangeRate is editable.
                Return CurrencyDetails.IsValid AndAlso BankAccountDetails IsNot Nothing AndAlso _
                    BankAccountDetails.Currency.IsValid AndAlso _
                    (Not CurrencyDetails.IsBaseCurrency OrElse Not BankAccountDetails.Currency.IsBaseCurrency)
            End Get
        End Property

        ''' <summary>
        ''' Deposit and Payment are never both nonzero after a user edit. SingleValueOnly clears the
        ''' other one, and a positive Deposit is what makes the line a Receipt.
        ''' </summary>
        Protected Shared ReadOnly _DepositProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Deposit)
        Public Property Deposit() As Decimal Implements Transaction.ICashbookLine.Deposit
            Get
                Return GetProperty(_DepositProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_DepositProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _PaymentProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Payment)
        Public Property Payment() As Decimal Implements Transaction.ICashbookLine.Payment
            Get
                Return GetProperty(_PaymentProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_PaymentProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the discount as an amount, and SettlementDiscount holds the same discount as a
        ''' percentage of the gross. Each one's rule recalculates the other, so Payment or Deposit
        ''' plus DiscountAmount gives the gross.
        ''' </summary>
        Protected Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountAmount)
        ''' <summary>
        ''' Gets or sets the DiscountAmount value
        ''' </summary>
        ''' <returns></returns>
        ''' <value>Allows clients to set the DiscountAmount, by decimal value</value>
        ''' <remarks>System is dependant on this value being calculated.  Therefore
        ''' setting this value can truly alter the functionality of the system</remarks>
        Public Property DiscountAmount() As Decimal Implements Transaction.ICashbookLine.DiscountAmount
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_DiscountAmountProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Picks which ledger Account belongs to. That choice drives which column OnFetch reads and
        ''' which parameter OnInsertUpdate sends, which bank account record GetBankAccountDetails
        ''' looks up, which licence HasLicenseValidated checks, and which exchange-rate branch
        ''' applies. SPLIT lines bypass most rules.
        ''' </summary>
        Protected Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of Core.Enumerations.CashbookTransactionLineType) = RegisterProperty(Of Core.Enumerations.CashbookTransactionLineType)(Function(c) c.AccountType)
        Public Property AccountType() As Enumerations.CashbookTransactionLineType Implements Transaction.ICashbookLine.AccountType
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
            Set(ByVal value As Enumerations.CashbookTransactionLineType)
                SetProperty(_AccountTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A ledger id whose meaning depends on AccountType: a GL account, customer, supplier or
        ''' job.
        ''' </summary>
        Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account)
        Public Property Account() As Integer Implements Transaction.ICashbookLine.Account
            Get
                Return GetProperty(_AccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AccountProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A plain field outside CSLA's field manager. Setting it does not mark the line dirty or
        ''' run rules, and OnFetch and OnInsertUpdate neither load nor save it. The property is
        ''' private, so only callers going through ICashbookLine can reach it.
        ''' </summary>
        Private _GroupReference As String
        Private Property GroupReference() As String Implements Transaction.ICashbookLine.GroupReference
            Get
                Return _GroupReference
            End Get
            Set(ByVal value As String)
                _GroupReference = value
            End Set
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public Property Reference() As String Implements Transaction.ICashbookLine.Reference
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A percentage that SettlementDiscountUpdated clamps to the range 0 to 100. A value of
        ''' exactly 100 forces both Deposit and Payment to zero.
        ''' </summary>
        Protected Shared ReadOnly _SettlementDiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SettlementDiscount)
        ''' <summary>
        ''' Gets or sets the SettlementDiscount value
        ''' </summary>
        ''' <returns></returns>
        ''' <value>Allows clients to set the SettlementDiscount, by decimal value</value>
        ''' <remarks>System is dependant on this value being calculated.  Therefore
        ''' setting this value can truly alter the functionality of the system</remarks>
        Public Property SettlementDiscount() As Decimal Implements Transaction.ICashbookLine.SettlementDiscount
            Get
                Return GetProperty(_SettlementDiscountProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_SettlementDiscountProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _PresentedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Presented)
        Public Property Presented() As Boolean Implements Transaction.ICashbookLine.Presented
            Get
                Return GetProperty(_PresentedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_PresentedProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _PrintableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Printable)
        Public Property Printable() As Boolean Implements Transaction.ICashbookLine.Printable
            Get
                Return GetProperty(_PrintableProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_PrintableProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _EFTProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EFT)
        Public Property EFT() As Boolean Implements Transaction.ICashbookLine.EFT
            Get
                Return GetProperty(_EFTProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_EFTProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
        Public Property TaxCode() As Integer Implements Transaction.ICashbookLine.TaxCode
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
        ''' <summary>
        ''' Read-only. CalculateTax recomputes it from the amount and tax code, and OnFetch loads
        ''' the stored value.
        ''' </summary>
        Public ReadOnly Property Tax() As Decimal Implements Transaction.ICashbookLine.Tax
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gross amount before discount. Because only one of Payment or Deposit is normally
        ''' nonzero, Payment 90 with DiscountAmount 10 gives 100.
        ''' </summary>
        Public ReadOnly Property Total() As Decimal Implements Transaction.ICashbookLine.Total
            Get
                Return Payment + Deposit + DiscountAmount
            End Get
        End Property

        ''' <summary>
        ''' Signs the gross by direction. The Payment 90, DiscountAmount 10 line gives -100, and the
        ''' same amounts as a deposit give +100.
        ''' </summary>
        Public ReadOnly Property NetTotal() As Decimal Implements Transaction.ICashbookLine.NetTotal
            Get
                If TransactionType = Enumerations.TransactionType.Payment Then
                    Return -Total
                End If
                Return Total
            End Get
        End Property

        ''' <summary>
        ''' Only a Deposit greater than zero counts as a Receipt. A line with both amounts zero, or
        ''' with a negative deposit, is reported as a Payment.
        ''' </summary>
        Public ReadOnly Property TransactionType() As Enumerations.TransactionType Implements Transaction.ICashbookLine.TransactionType
            Get
                If Deposit > 0 Then
                    Return Enumerations.TransactionType.Receipt
                End If
                Return Enumerations.TransactionType.Payment
            End Get
        End Property

        ''' <summary>
        ''' Registered so derived split types can store a child list here. This base implementation
        ''' returns Nothing.
        ''' </summary>
        Protected Shared ReadOnly _SplitLinesProperty As PropertyInfo(Of CashbookTemplateLineList) = RegisterProperty(Of CashbookTemplateLineList)(Function(c) c.SplitLines)
        Public Overridable ReadOnly Property SplitLines() As Transaction.ICashbookLineList Implements Transaction.ICashbookLine.SplitLines
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Zero for plain lines. Derived types can override it, and BaseOutstanding and
        ''' RealOutstanding convert whatever it returns.
        ''' </summary>
        Protected Friend Overridable ReadOnly Property Outstanding() As Decimal Implements Transaction.ICashbookLine.Outstanding
            Get
                Return 0
            End Get
        End Property

        Protected Shared ReadOnly _PayeeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Payee)
        Public Property Payee() As String Implements Transaction.ICashbookLine.Payee
            Get
                Return GetProperty(_PayeeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PayeeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' True when the ledger bank account record for this Account has a branch or account
        ''' number, or when the line's own EFT number fields hold either one. The record is looked
        ''' up again on every read.
        ''' </summary>
        Public ReadOnly Property HasBankAccountDetails() As Boolean
            Get
                Dim bankAccountInfo = GetBankAccountDetails()
                Return ((bankAccountInfo IsNot Nothing AndAlso _
                    (Not String.IsNullOrEmpty(bankAccountInfo.BankBranchNumber) OrElse _
                    Not String.IsNullOrEmpty(bankAccountInfo.AccountNumber))) OrElse _
                (Not String.IsNullOrEmpty(BankAccountAccountNumber) OrElse _
                Not String.IsNullOrEmpty(BankAccountBankBranchNumber)))
            End Get
        End Property

        ''' <summary>
        ''' Reached through the parent list's RootParent, that is, the template. A detached line
        ''' returns Nothing, so UseForeignExchange then reports False.
        ''' </summary>
        Friend ReadOnly Property BankAccountDetails() As GeneralLedger.BankAccountDetailInfo
            Get
                If Not Parent Is Nothing Then
                    Return CType(Parent, CashbookTemplateLineList).RootParent.BankAccountDetails
                End If
                Return Nothing
            End Get
        End Property

        Protected Shared ReadOnly _BankAccountAccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountAccountNumber)
        Public Property BankAccountAccountNumber() As String Implements Transaction.ICashbookLine.BankAccountAccountNumber
            Get
                Return GetProperty(_BankAccountAccountNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccountAccountNumberProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _BankAccountBankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccountBankBranchNumber)
        Public Property BankAccountBankBranchNumber() As String Implements Transaction.ICashbookLine.BankAccountBankBranchNumber
            Get
                Return GetProperty(_BankAccountBankBranchNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BankAccountBankBranchNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True on creation. CanWriteProperty never allows it to be edited, so it
        ''' changes only through loading.
        ''' </summary>
        Protected Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ExchangeRateIsFixed)
        Public Property ExchangeRateIsFixed() As Boolean Implements Transaction.ICashbookLine.ExchangeRateIsFixed
            Get
                Return GetProperty(_ExchangeRateIsFixedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ExchangeRateIsFixedProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExchangeRate)
        <Range(0.00000001, 99999.99)> _
        Public Property ExchangeRate() As Decimal Implements Transaction.ICashbookLine.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_ExchangeRateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Cash, Cheque and ChequeNumber are always refused by CanWriteProperty at this level.
        ''' </summary>
        Private Shared ReadOnly _CashProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Cash)
        Public Property Cash() As Boolean Implements Transaction.ICashbookLine.Cash
            Get
                Return GetProperty(_CashProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CashProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ChequeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Cheque)
        Public Property Cheque() As Boolean Implements Transaction.ICashbookLine.Cheque
            Get
                Return GetProperty(_ChequeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ChequeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ChequeNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ChequeNumber)
        Public Property ChequeNumber() As String Implements Transaction.ICashbookLine.ChequeNumber
            Get
                Return GetProperty(_ChequeNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ChequeNumberProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Divisor that turns the entered amounts into base currency, and the exact complement of
        ''' RealExchangeRate: in each case one of the two returns ExchangeRate and the other returns
        ''' 1. It returns 1 when a GL line in a foreign currency sits on a base-currency bank
        ''' account, or when a DR/CR line in base currency sits on a foreign bank account. Either
        ''' branch reads the bank currency, so the line needs a parent.
        ''' </summary>
        Private ReadOnly Property BaseExchangeRate() As Decimal
            Get
                If AccountType = Enumerations.CashbookTransactionLineType.GL AndAlso _
                    BankAccountDetails.Currency.IsBaseCurrency AndAlso Not CurrencyDetails.IsBaseCurrency Then
                    Return 1
                ElseIf (AccountType = Enumerations.CashbookTransactionLineType.DR OrElse _
                    AccountType = Enumerations.CashbookTransactionLineType.CR) AndAlso _
                    Not BankAccountDetails.Currency.IsBaseCurrency AndAlso CurrencyDetails.IsBaseCurrency Then
                    Return 1
                Else
                    Return ExchangeRate
                End If
            End Get
        End Property

        ''' <summary>
        ''' Rounds to the base currency's decimals with midpoints away from zero. For example,
        ''' Deposit 250 at rate 1.6 gives 156.25, and 100.005 would round to 100.01.
        ''' </summary>
        Public Overridable ReadOnly Property BaseDeposit() As Decimal Implements Transaction.ICashbookLine.BaseDeposit
            Get
                Return Math.Round(Deposit / BaseExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public Overridable ReadOnly Property BasePayment() As Decimal Implements Transaction.ICashbookLine.BasePayment
            Get
                Return Math.Round(Payment / BaseExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Withholding and voluntary amounts are always zero for template lines. These private
        ''' members exist only to satisfy ICashbookLine.
        ''' </summary>
        Private ReadOnly Property BaseWithHoldingAmount() As Decimal Implements Transaction.ICashbookLine.BaseWithHoldingAmount
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property BaseVoluntaryAmount() As Decimal Implements Transaction.ICashbookLine.BaseVoluntaryAmount
            Get
                Return 0
            End Get
        End Property

        Public Overridable ReadOnly Property BaseDiscountAmount() As Decimal Implements Transaction.ICashbookLine.BaseDiscountAmount
            Get
                Return Math.Round(DiscountAmount / BaseExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Adds parts that were each rounded, so it can differ from rounding Total divided by the
        ''' rate. For example, at rate 3, Payment 10 with DiscountAmount 10 gives 3.33 + 3.33 =
        ''' 6.66, whereas 20/3 rounds to 6.67.
        ''' </summary>
        Public ReadOnly Property BaseTotal() As Decimal Implements Transaction.ICashbookLine.BaseTotal
            Get
                Return BasePayment + BaseDeposit + BaseDiscountAmount
            End Get
        End Property

        ''' <summary>
        ''' Same sign rule as NetTotal, applied to the base-currency gross.
        ''' </summary>
        Public ReadOnly Property BaseNetTotal() As Decimal Implements Transaction.ICashbookLine.BaseNetTotal
            Get
                If TransactionType = Enumerations.TransactionType.Payment Then
                    Return -BaseTotal
                End If
                Return BaseTotal
            End Get
        End Property
        ''' <summary>
        ''' Converts Outstanding with the same base divisor and rounding as the other Base* amounts.
        ''' </summary>
        Friend ReadOnly Property BaseOutstanding() As Decimal
            Get
                Return Math.Round(Outstanding / BaseExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Returns ExchangeRate exactly where BaseExchangeRate returns 1, and 1 everywhere else.
        ''' Example: a GL line in a foreign currency on a base-currency bank at rate 2, with Payment
        ''' 100, gives BasePayment 100 and RealPayment 50.
        ''' </summary>
        Private ReadOnly Property RealExchangeRate() As Decimal
            Get
                If AccountType = Enumerations.CashbookTransactionLineType.GL AndAlso _
                    BankAccountDetails.Currency.IsBaseCurrency AndAlso Not CurrencyDetails.IsBaseCurrency Then
                    Return ExchangeRate
                ElseIf (AccountType = Enumerations.CashbookTransactionLineType.DR OrElse _
                    AccountType = Enumerations.CashbookTransactionLineType.CR) AndAlso _
                    Not BankAccountDetails.Currency.IsBaseCurrency AndAlso CurrencyDetails.IsBaseCurrency Then
                    Return ExchangeRate
                Else
                    Return 1
                End If
            End Get
        End Property

        ''' <summary>
        ''' Rounds to the line currency's decimals rather than the base currency's. In the ordinary
        ''' case RealExchangeRate is 1, so this equals Deposit.
        ''' </summary>
        Public ReadOnly Property RealDeposit() As Decimal Implements Transaction.ICashbookLine.RealDeposit
            Get
                Return Math.Round(Deposit / RealExchangeRate, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property RealPayment() As Decimal Implements Transaction.ICashbookLine.RealPayment
            Get
                Return Math.Round(Payment / RealExchangeRate, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Private ReadOnly Property RealWithHoldingAmount() As Decimal Implements Transaction.ICashbookLine.RealWithHoldingAmount
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property RealVoluntaryAmount() As Decimal Implements Transaction.ICashbookLine.RealVoluntaryAmount
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property RealDiscountAmount() As Decimal Implements Transaction.ICashbookLine.RealDiscountAmount
            Get
                Return Math.Round(DiscountAmount / RealExchangeRate, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Like BaseTotal, a sum of individually rounded Real* parts.
        ''' </summary>
        Public ReadOnly Property RealTotal() As Decimal Implements Transaction.ICashbookLine.RealTotal
            Get
                Return RealPayment + RealDeposit + RealDiscountAmount
            End Get
        End Property

        Public ReadOnly Property RealNetTotal() As Decimal Implements Transaction.ICashbookLine.RealNetTotal
            Get
                If TransactionType = Enumerations.TransactionType.Payment Then
                    Return -RealTotal
                End If
                Return RealTotal
            End Get
        End Property
        ''' <summary>
        ''' Converts the line Tax into line currency using the Real rate and decimals, like the
        ''' other Real* amounts.
        ''' </summary>
        Public ReadOnly Property RealTax() As Decimal Implements Transaction.ICashbookLine.RealTax
            Get
                Return Math.Round(Tax / RealExchangeRate, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property
        ''' <summary>
        ''' Outstanding converted the same way as the other Real* amounts.
        ''' </summary>
        Friend ReadOnly Property RealOutstanding() As Decimal
            Get
                Return Math.Round(Outstanding / RealExchangeRate, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Protected Shared ReadOnly _CostCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCategory)
        Public Property CostCategory() As Integer Implements Transaction.ICashbookLine.CostCategory
            Get
                Return GetProperty(_CostCategoryProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CostCategoryProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _CostCentreProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCentre)
        Public Property CostCentre() As Integer Implements Transaction.ICashbookLine.CostCentre
            Get
                Return GetProperty(_CostCentreProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CostCentreProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _StageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Stage)
        Public Property Stage() As Integer Implements Transaction.ICashbookLine.Stage
            Get
                Return GetProperty(_StageProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_StageProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Charge is a job-costing value that OnFetch loads and OnInsertUpdate saves only for JC
        ''' lines. CanWriteProperty refuses it at this level.
        ''' </summary>
        Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
        Public Property Charge() As Decimal Implements Transaction.ICashbookLine.Charge
            Get
                Return GetProperty(_ChargeProperty)
            End Get
            Set(ByVal value As Decimal)
                ' The setter rounds to base-currency decimals away from zero, so 12.345 is stored
                ' as 12.35. OnFetch uses LoadProperty and stores the database value unrounded.
                SetProperty(_ChargeProperty, _
                    Math.Round(value, BaseCurrencyDetails.Decimals, _
                    MidpointRounding.AwayFromZero))
            End Set
        End Property

        Protected Shared ReadOnly _CostCategoryDetailsProperty As PropertyInfo(Of CostCategoryDetailInfo) = RegisterProperty(Of CostCategoryDetailInfo)(Function(c) c.CostCategoryDetails)
        ''' <summary>
        ''' Lazy cache. The detail object is fetched again whenever none is cached or its Id no
        ''' longer matches CostCategory, so changing CostCategory refreshes it on the next read.
        ''' With CostCategory unset, GetObject receives 0.
        ''' </summary>
        Public ReadOnly Property CostCategoryDetails() As CostCategoryDetailInfo
            Get
                If ReadProperty(_CostCategoryDetailsProperty) Is Nothing OrElse ReadProperty(_CostCategoryDetailsProperty).Id <> CostCategory Then
                    LoadProperty(_CostCategoryDetailsProperty, CostCategoryDetailInfo.GetObject(CostCategory))
                End If
                Return GetProperty(_CostCategoryDetailsProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CostCentreDetailsProperty As PropertyInfo(Of CostCentreDetailInfo) = RegisterProperty(Of CostCentreDetailInfo)(Function(c) c.CostCentreDetails)
        ''' <summary>
        ''' Same cache-and-refresh pattern, keyed on CostCentre.
        ''' </summary>
        Public ReadOnly Property CostCentreDetails() As CostCentreDetailInfo
            Get
                If ReadProperty(_CostCentreDetailsProperty) Is Nothing OrElse ReadProperty(_CostCentreDetailsProperty).Id <> CostCentre Then
                    LoadProperty(_CostCentreDetailsProperty, CostCentreDetailInfo.GetObject(CostCentre))
                End If
                Return GetProperty(_CostCentreDetailsProperty)
            End Get
        End Property

        Protected Shared ReadOnly _StageDetailsProperty As PropertyInfo(Of StageDetailInfo) = RegisterProperty(Of StageDetailInfo)(Function(c) c.StageDetails)
        ''' <summary>
        ''' Same cache-and-refresh pattern, keyed on Stage.
        ''' </summary>
        Public ReadOnly Property StageDetails() As StageDetailInfo
            Get
                If ReadProperty(_StageDetailsProperty) Is Nothing OrElse ReadProperty(_StageDetailsProperty).Id <> Stage Then
                    LoadProperty(_StageDetailsProperty, StageDetailInfo.GetObject(Stage))
                End If
                Return GetProperty(_StageDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Only for non-split lines on a foreign-currency bank account. It converts the signed
        ''' line-currency net through the bank's own rate and subtracts the net computed with the
        ''' line's rate. Example: RealDeposit 100 at bank rate 1.25 gives 80.00; with BaseDeposit
        ''' 78.00 the variation is 2.00. In every other case it returns Nothing, which is 0 for a
        ''' Decimal.
        ''' </summary>
        Friend ReadOnly Property BankVariation As Decimal
            Get
                If Not BankAccountDetails.Currency.IsBaseCurrency AndAlso AccountType <> Enumerations.CashbookTransactionLineType.SPLIT Then
                    Return Math.Round((RealDeposit - RealPayment) / BankAccountDetails.ExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero) - (BaseDeposit - BasePayment)
                Else
                    Return Nothing
                End If
            End Get
        End Property

#End Region

#Region " Methods "
        ''' <summary>
        ''' Exposes CSLA's protected MarkDirty to other types in the assembly. The True argument
        ''' suppresses the property-changed notification that would otherwise be raised.
        ''' </summary>
        Friend Sub MarkAsDirty()
            MarkDirty(True)
        End Sub

        ''' <summary>
        ''' Re-checks Project and AnalysisCode on request. ValidProject depends on cashbook settings
        ''' and on CanWriteProperty, and these can change without either property being set.
        ''' </summary>
        Friend Sub RunLineValidationRefreshRules() Implements Transaction.ICashbookLine.RunLineValidationRefreshRules
            ValidationRules.CheckRules(_ProjectProperty)
            ValidationRules.CheckRules(_AnalysisCodeProperty)
        End Sub

        ''' <summary>
        ''' Looks up the ledger bank account record for Account according to AccountType. JC, SPLIT
        ''' and any other type return Nothing. HasBankAccountDetails and OnFetch use the result.
        ''' </summary>
        Private Function GetBankAccountDetails() As Core.IBankAccount
            Select Case AccountType
                Case Enumerations.CashbookTransactionLineType.CR
                    Return Creditors.BankAccount.GetObject(Account)
                Case Enumerations.CashbookTransactionLineType.DR
                    Return Debtors.BankAccount.GetObject(Account)
                Case Enumerations.CashbookTransactionLineType.GL
                    Return GeneralLedger.BankAccount.GetObject(Account, AccountType)
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' The checks run in order, and the first one that matches decides the result. Anything not
        ''' locked here falls through to the base class's own permission check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Dim cbTemplateLineList = TryCast(Parent, CashbookTemplateLineList)

            ' EFT is read-only while the line has no amount, or when the template's bank account
            ' does not allow EFT. The second condition is tested only when the parent is a
            ' CashbookTemplateLineList, and it then reads RootParent's bank details.
            If propertyName.Equals(_EFTProperty.Name) AndAlso _
                ((Payment = 0 AndAlso Deposit = 0) OrElse _
                (cbTemplateLineList IsNot Nothing AndAlso Not DirectCast(cbTemplateLineList, CashbookTemplateLineList).RootParent.BankAccountDetails.EFTAllowed)) Then
                Return False
            End If

            ' The EFT account and branch numbers can be edited only once EFT is switched on.
            ' BankDetailsRequired then insists that they are filled.
            If Not EFT AndAlso _
                (propertyName.Equals(_BankAccountAccountNumberProperty.Name) OrElse _
                propertyName.Equals(_BankAccountBankBranchNumberProperty.Name)) Then
                Return False
            End If
            If propertyName.Equals(_ExchangeRateIsFixedProperty.Name) Then
                Return False
            End If

            ' Editable under exactly the conditions of UseForeignExchange. When both currencies
            ' are base, the rate stays at its default of 1.
            If propertyName.Equals(_ExchangeRateProperty.Name) Then
                Return CurrencyDetails.IsValid AndAlso BankAccountDetails IsNot Nothing AndAlso _
                    BankAccountDetails.Currency.IsValid AndAlso _
                    (Not CurrencyDetails.IsBaseCurrency OrElse Not BankAccountDetails.Currency.IsBaseCurrency)
            End If

            If propertyName.Equals(_ChequeNumberProperty.Name) OrElse _
                propertyName.Equals(_CashProperty.Name) OrElse _
                propertyName.Equals(_ChequeProperty.Name) Then
                Return False
            End If

            ' The job-costing fields and AnalysisCode are locked at this level. Their values come
            ' from OnFetch or from derived types.
            If propertyName.Equals(_CostCategoryProperty.Name) OrElse _
                propertyName.Equals(_CostCentreProperty.Name) OrElse _
                propertyName.Equals(_StageProperty.Name) OrElse _
                propertyName.Equals(_ChargeProperty.Name) OrElse _
                propertyName.Equals(_AnalysisCodeProperty.Name) Then
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Within a property, CSLA runs rules in ascending priority, so TaxCodeRequired (-1)
        ''' precedes CalculateTax (0). CalculateTax is hooked to both TaxCode and ExchangeRate.
        ''' SingleValueOnly in turn re-checks DiscountAmount and TaxCode, so editing an amount also
        ''' refreshes the discount percentage and the tax.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of CashbookTemplateLine)(AddressOf SingleValueOnly, _DepositProperty, 1)
            ValidationRules.AddRule(Of CashbookTemplateLine)(AddressOf SingleValueOnly, _PaymentProperty, 1)
            ValidationRules.AddRule(Of CashbookTemplateLine)(AddressOf SettlementDiscountUpdated, _SettlementDiscountProperty)
            ValidationRules.AddRule(Of CashbookTemplateLine)(AddressOf DiscountAmountUpdated, _DiscountAmountProperty)
            ValidationRules.AddRule(Of CashbookTemplateLine)(AddressOf CalculateTax, _TaxCodeProperty)
            ValidationRules.AddRule(Of CashbookTemplateLine)(AddressOf TaxCodeRequired, _TaxCodeProperty, -1)

            ValidationRules.AddRule(Of CashbookTemplateLine)(AddressOf CalculateTax, _ExchangeRateProperty)

            ValidationRules.AddRule(Of CashbookTemplateLine)(AddressOf AccountRequired, _AccountProperty, 1)
            ValidationRules.AddRule(Of CashbookTemplateLine)(AddressOf BankDetailsRequired, _BankAccountAccountNumberProperty)
            ValidationRules.AddRule(Of CashbookTemplateLine)(AddressOf BankDetailsRequired, _BankAccountBankBranchNumberProperty)
            ValidationRules.AddRule(Of CashbookTemplateLine)(AddressOf HasLicenseValidated, _AccountTypeProperty)
            ValidationRules.AddRule(Of CashbookTemplateLine)(AddressOf ValidTaxAmount, _TaxProperty)
            ValidationRules.AddRule(Of CashbookTemplateLine)(AddressOf ValidProject, _ProjectProperty)
        End Sub


        ''' <summary>
        ''' Checks that a Tax Code is assigned
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function TaxCodeRequired(ByVal target As CashbookTemplateLine, ByVal e As RuleArgs) As Boolean
            ' A zero TaxCode passes for a line that has a parent. A nonzero code, or a line
            ' without a parent, is judged by CommonRules.ValidTaxCode.
            If target.Parent IsNot Nothing AndAlso target.TaxCode = 0 Then
                Return True
            Else
                Return Validation.CommonRules.ValidTaxCode(target, e)
            End If
        End Function

        ''' <summary>
        ''' In VB an unset (Nothing) Reference compares equal to the empty string, so both produce
        ''' the message. Because the severity is Warning, CSLA reports it without making the line
        ''' invalid.
        ''' </summary>
        Protected Shared Function ReferenceWarning(ByVal target As CashbookTemplateLine, ByVal e As RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                If target.Reference = "" Then
                    e.Description = "Reference should be entered."
                    e.Severity = RuleSeverity.Warning
                    Return False
                End If
            End Using
            Return True
        End Function

        ''' <summary>
        ''' Acts only when the rule was triggered for AccountType. Each ledger type needs its module
        ''' licence, SPLIT always passes, and any type not listed fails with the unknown-ledger
        ''' message.
        ''' </summary>
        Private Shared Function HasLicenseValidated(ByVal target As CashbookTemplateLine, ByVal e As RuleArgs) As Boolean
            If e.PropertyName = _AccountTypeProperty.Name Then
                Select Case target.AccountType
                    Case Enumerations.CashbookTransactionLineType.GL
                        If Not Licensing.LicenseRights.ModuleRights.HasGeneralLedgerMaintenance Then
                            e.Description = "A general ledger line cannot be used as you do not have license rights to do so"
                            Return False
                        End If
                    Case Enumerations.CashbookTransactionLineType.CR
                        If Not Licensing.LicenseRights.ModuleRights.HasCreditorLedgerMaintenance Then
                            e.Description = "A creditor ledger line cannot be used as you do not have license rights to do so"
                            Return False
                        End If
                    Case Enumerations.CashbookTransactionLineType.DR
                        If Not Licensing.LicenseRights.ModuleRights.HasDebtorLedgerMaintenance Then
                            e.Description = "A debtor ledger line cannot be used as you do not have license rights to do so"
                            Return False
                        End If
                    Case Enumerations.CashbookTransactionLineType.JC
                        If Not Licensing.LicenseRights.ModuleRights.HasJobLedgerMaintenance Then
                            e.Description = "A job ledger line cannot be used as you do not have license rights to do so"
                            Return False
                        End If
                    Case Enumerations.CashbookTransactionLineType.SPLIT
                        Return True
                    Case Else
                        e.Description = "An unknown ledger line cannot be used as you do not have license rights to do so"
                        Return False
                End Select

            End If
            Return True
        End Function

        Protected Shared Function CalculateTax(ByVal target As CashbookTemplateLine, ByVal e As RuleArgs) As Boolean
            ' Skipped during the OnUpdate state, and for SPLIT lines, so neither case recalculates
            ' the stored Tax or BaseTax.
            If target.RuleState = Validation.ValidationRuleState.OnUpdate Then
                Return True
            End If

            If target.AccountType = Enumerations.CashbookTransactionLineType.SPLIT Then
                Return True
            End If

            ' Inside BypassPropertyChecks, CSLA setters skip authorization and rule checks, so
            ' values written within this block do not trigger further rules.
            Using target.BypassPropertyChecks
                If target.Parent IsNot Nothing AndAlso DirectCast(target.Parent, CashbookTemplateLineList).RootParent IsNot Nothing Then
                    ' Line tax is taken as tax-inclusive on Deposit + Payment, which are already net
                    ' of DiscountAmount, and rounded to the bank account currency's decimals.
                    ' Example: Payment 90 with DiscountAmount 10 is taxed on 90.
                    target.vTaxResult = TaxEngine.CalculateInclusiveTax(target.Deposit + target.Payment, target.TaxCode, DirectCast(target.Parent, CashbookTemplateLineList).RootParent.BankAccountDetails.Currency.Decimals)
                    ' Line-currency tax is loaded directly into the read-only Tax property, and
                    ' the next steps convert it.
                    target.LoadProperty(_TaxProperty, target.vTaxResult.TotalTax)
                    ' Tax is computed again from the base-currency amounts at base decimals. This
                    ' second result replaces the first one in vTaxResult.
                    target.vTaxResult = TaxEngine.CalculateInclusiveTax(target.BaseDeposit + target.BasePayment, target.TaxCode, target.BaseCurrencyDetails.Decimals)
                    ' If the line tax, converted at BaseExchangeRate, differs from the base
                    ' calculation, the difference goes to AddTaxVariance. Example: Tax 15.00 at
                    ' rate 1.5 gives 10.00; against a base result of 9.99, the variance 0.01 is
                    ' passed on. A zero base tax is never adjusted.
                    If target.vTaxResult.TotalTax <> 0 AndAlso Math.Round(target.Tax / target.BaseExchangeRate, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero) - target.vTaxResult.TotalTax <> 0 Then
                        target.vTaxResult.AddTaxVariance(Math.Round(target.Tax / target.BaseExchangeRate, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero) - target.vTaxResult.TotalTax)
                    End If

                    ' BaseTax takes the base result after any variance, so it comes from the
                    ' second calculation rather than from Tax.
                    target.LoadProperty(_BaseTaxProperty, target.vTaxResult.TotalTax)
                End If
            End Using
            Return True
        End Function

        ''' <summary>
        ''' Validates that either a deposit or a payment amount is entered
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks>This amount is being altered by the user and therefore no check is necessary</remarks>
        Private Shared Function SingleValueOnly(ByVal target As CashbookTemplateLine, ByVal e As RuleArgs) As Boolean
            ' Runs only in the Normal state, that is, on a user edit. Loading and the other states
            ' leave stored amounts untouched.
            If target.RuleState <> Validation.ValidationRuleState.Normal Then
                Return True
            End If
            Using target.BypassPropertyChecks
                ' The edited side wins. For example, with Payment 50, setting Deposit to 20 clears
                ' Payment to 0. Setting an amount to zero leaves the other side as it was.
                If e.PropertyName = _DepositProperty.Name AndAlso target.Deposit <> 0 Then
                    target.Payment = 0
                ElseIf e.PropertyName = _PaymentProperty.Name AndAlso target.Payment <> 0 Then
                    target.Deposit = 0
                End If

                ' A 100% settlement discount leaves nothing to pay or receive, so both amounts are
                ' forced to zero.
                If target.SettlementDiscount = 100 Then
                    If target.Deposit <> 0 OrElse target.Payment <> 0 Then
                        target.Deposit = 0
                        target.Payment = 0
                    End If
                End If

                ' A non-split line with no amount loses EFT, matching CanWriteProperty, which
                ' locks EFT in the same case.
                If Not target.AccountType = Enumerations.CashbookTransactionLineType.SPLIT AndAlso _
                    target.Deposit = 0 AndAlso target.Payment = 0 Then
                    ' If a transaction has a nil value then don't allow EFT -- For now
                    target.EFT = False
                End If
            End Using
            ' Calculate the dependent rules
            target.ValidationRules.CheckRules(_DiscountAmountProperty)
            ' Re-checking TaxCode runs TaxCodeRequired and then CalculateTax, so Tax and BaseTax
            ' follow the new amount.
            target.ValidationRules.CheckRules(_TaxCodeProperty)
            Return True
        End Function


        ''' <summary>
        ''' Runs only for user edits of SettlementDiscount. It clamps the percentage to the range 0
        ''' to 100, then derives DiscountAmount from the net amount.
        ''' </summary>
        Private Shared Function SettlementDiscountUpdated(ByVal target As CashbookTemplateLine, ByVal e As RuleArgs) As Boolean
            If target.RuleState <> Validation.ValidationRuleState.Normal Then
                Return True
            End If
            If e.PropertyName = _SettlementDiscountProperty.Name Then
                Using target.BypassPropertyChecks
                    If target.SettlementDiscount > 100 Then
                        target.SettlementDiscount = 100
                    End If
                    If target.SettlementDiscount < 0 Then
                        target.SettlementDiscount = 0
                    End If
                    If target.SettlementDiscount = 100 Then
                        target.Deposit = 0
                        target.Payment = 0
                    Else
                        ' Grosses the net up by the discount rate and subtracts the net. For
                        ' example, Payment 90 at 10% gives 90 / 0.9 - 90 = 10. The branch for 100%
                        ' comes first, so the division never sees a zero divisor.
                        target.DiscountAmount = ((target.Payment + target.Deposit) / ((100 - target.SettlementDiscount) / 100)) - (target.Payment + target.Deposit)
                    End If
                    If Not target.AccountType = Enumerations.CashbookTransactionLineType.SPLIT AndAlso _
                        target.Deposit = 0 AndAlso target.Payment = 0 Then
                        ' If a transaction has a nil value then don't allow EFT -- For now
                        target.EFT = False
                    End If
                End Using
            End If
            Return True
        End Function

        Private Shared Function DiscountAmountUpdated(ByVal target As CashbookTemplateLine, ByVal e As RuleArgs) As Boolean
            ' Also runs in the OnFetch state. A rule check made while loading therefore re-derives
            ' SettlementDiscount from the loaded amounts, replacing the stored percentage.
            If target.RuleState <> Validation.ValidationRuleState.Normal AndAlso target.RuleState <> Validation.ValidationRuleState.OnFetch Then
                Return True
            End If
            If e.PropertyName = _DiscountAmountProperty.Name Then
                Using target.BypassPropertyChecks
                    If target.DiscountAmount < 0 Then
                        target.DiscountAmount = 0
                    End If

                    ' This is the inverse of SettlementDiscountUpdated: discount divided by gross,
                    ' times 100. Payment 90 with DiscountAmount 10 gives 10 / 100 * 100 = 10%. A
                    ' zero gross yields 0 rather than a division by zero.
                    If target.Deposit + target.Payment + target.DiscountAmount = 0 Then
                        target.SettlementDiscount = 0
                    Else
                        target.SettlementDiscount = (target.DiscountAmount / (target.Deposit + target.Payment + target.DiscountAmount)) * 100
                    End If
                End Using
            End If
            Return True
        End Function

        Protected Shared Function AccountRequired(ByVal target As CashbookTemplateLine, ByVal e As RuleArgs) As Boolean
            If Not (target.AccountType = Enumerations.CashbookTransactionLineType.SPLIT) Then
                ' Non-split lines must give Account a value that passes the same Required check
                ' used on Project. Split lines always pass.
                Return New RequiredAttribute().IsValid(target.Account)
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Registered on both EFT number fields. CallByName reads whichever property triggered the
        ''' rule, so one rule reports on either field.
        ''' </summary>
        Protected Shared Function BankDetailsRequired(ByVal target As CashbookTemplateLine, ByVal e As RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                ' Applies only to non-split lines with EFT on. A null or empty value for the
                ' triggering property fails the rule.
                If Not target.AccountType = Enumerations.CashbookTransactionLineType.SPLIT AndAlso _
                    target.EFT AndAlso _
                    String.IsNullOrEmpty(CStr(CallByName(target, e.PropertyName, CallType.Get))) Then
                    e.Description = "Bank details required for EFT"
                    Return False
                End If
            End Using

            Return True
        End Function

        Private Shared Function ValidTaxAmount(ByVal target As CashbookTemplateLine, ByVal e As RuleArgs) As Boolean
            If Not target.AccountType = Enumerations.CashbookTransactionLineType.SPLIT Then
                Dim rule = New PositiveRangeAttribute()
                ' For non-split lines, Tax must satisfy PositiveRangeAttribute, and the
                ' attribute's own message becomes the broken rule's description.
                If Not rule.IsValid(target.Tax) Then
                    e.Description = rule.ErrorMessage
                    Return False
                End If
            End If
            Return True
        End Function

        Private Shared Function ValidProject(ByVal target As CashbookTemplateLine, ByVal e As RuleArgs) As Boolean
            ' Enforced only when projects are set per line, the settings force a project, and
            ' Project is currently writable. Otherwise the rule passes.
            If Common.DefaultManager.GetManager.CB.ProjectLevel = Enumerations.TransactionLevelMethod.ByLine AndAlso _
                Common.DefaultManager.GetManager.CB.ForceProject AndAlso target.CanWriteProperty("Project") Then
                ' The description is set before the test so that the message is ready if Project
                ' is 0. A nonzero Project passes.
                e.Description = "Project is required"
                Return (target.Project <> 0)
            End If
            Return True
        End Function


        ''' <summary>
        ''' Protected because only derived line types construct instances. CSLA then calls
        ''' Child_Create or OnFetch to populate them.
        ''' </summary>
        Protected Sub New()
            MyBase.New()
            ' Avoid IEditableObject implementation as it causes problems
            ' with VSTO/Managed Word if binding directly to underlying data
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' A new line gets a fresh Id, is not presented, has EFT off, and has a fixed rate of 1.
        ''' With that rate, Base* and Real* amounts equal the entered ones until a rate is set.
        ''' </summary>
        Protected Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_PresentedProperty, False)
            LoadProperty(_EFTProperty, False)
            LoadProperty(_ExchangeRateIsFixedProperty, True)
            LoadProperty(_ExchangeRateProperty, 1)
            ' Passes the OnFetch state. In that state SingleValueOnly and
            ' SettlementDiscountUpdated return at once, while DiscountAmountUpdated and
            ' CalculateTax still proceed.
            CheckRules(Validation.ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' The source line is not read. This overload produces the same defaulted line as the
        ''' parameterless one.
        ''' </summary>
        Protected Sub Child_Create(ByVal source As CashbookTemplateLine)
            Child_Create()
        End Sub

        ''' <summary>
        ''' The caller supplies the line type; it is not read from the reader. AccountType and
        ''' Account are loaded before the bank-details test because GetBankAccountDetails depends on
        ''' both.
        ''' </summary>
        Protected Sub OnFetch(ByVal edr As ExtendedSafeDataReader, ByVal lineType As Core.Enumerations.CashbookTransactionLineType)
            With edr
                LoadProperty(_IdProperty, .GetInteger("CashbookTemplateLineId"))
                LoadProperty(_JobProperty, .GetInteger("JobId"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_DepositProperty, .GetDecimal("Deposit"))
                LoadProperty(_PaymentProperty, .GetDecimal("Payment"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("DiscountAmount"))
                LoadProperty(_AccountTypeProperty, lineType)
                ' Account comes from the column that belongs to the ledger. Only JC lines load the
                ' job-costing fields, so the others keep their defaults.
                Select Case lineType
                    Case Enumerations.CashbookTransactionLineType.GL
                        LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    Case Enumerations.CashbookTransactionLineType.DR
                        LoadProperty(_AccountProperty, .GetInteger("CustomerId"))
                    Case Enumerations.CashbookTransactionLineType.CR
                        LoadProperty(_AccountProperty, .GetInteger("SupplierId"))
                    Case Enumerations.CashbookTransactionLineType.JC
                        LoadProperty(_AccountProperty, .GetInteger("JobId"))
                        LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
                        LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
                        LoadProperty(_StageProperty, .GetInteger("StageId"))
                        LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                End Select
                LoadProperty(_PayeeProperty, .GetString("Payee"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_SettlementDiscountProperty, .GetDecimal("SettlementDiscount"))
                LoadProperty(_PresentedProperty, .GetBoolean("Presented"))
                LoadProperty(_PrintableProperty, .GetBoolean("Printable"))
                LoadProperty(_EFTProperty, .GetBoolean("EFT"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxProperty, .GetDecimal("Tax"))
                LoadProperty(_ExchangeRateProperty, .GetDecimal("ExchangeRate"))
                LoadProperty(_ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))
                ' At this point the line's own bank number fields have not been loaded, so the
                ' test depends on the ledger bank account record. When that record has a number,
                ' its values replace the ones stored on the line; otherwise the stored columns are
                ' used.
                If HasBankAccountDetails Then
                    Dim bankAccountInfo = GetBankAccountDetails()
                    LoadProperty(_BankAccountAccountNumberProperty, bankAccountInfo.AccountNumber)
                    LoadProperty(_BankAccountBankBranchNumberProperty, bankAccountInfo.BankBranchNumber)
                Else
                    LoadProperty(_BankAccountAccountNumberProperty, .GetString("BankAccountNumber"))
                    LoadProperty(_BankAccountBankBranchNumberProperty, .GetString("BankBranchNumber"))
                End If
                ' Rules run once, after every field is loaded, so derived values such as
                ' SettlementDiscount and Tax see the complete line.
                CheckRules(Validation.ValidationRuleState.OnFetch)
            End With
        End Sub

        Protected Sub OnDeleteSelf(ByVal parentTemplate As CashbookTemplate)
            ' Deletes by Id through a stored procedure on the platform connection. Each call opens
            ' its own connection manager and command and disposes both.
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cb].[deleteCashbookTemplateLine]"
                    cmd.Parameters.AddWithValue("@CashbookTemplateLineId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Protected Sub OnInsertUpdate(ByVal parentTemplate As CashbookTemplate, ByVal splitLine As CashbookTemplateLine)
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cn.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cb].[mergeCashbookTemplateLine]"
                    With cmd
                        ' The Id is sent as InputOutput so the merge procedure can return the key
                        ' it assigned to a new line.
                        Dim idParameter = .Parameters.AddWithValue("@CashbookTemplateLineId", Me.Id)
                        idParameter.Direction = ParameterDirection.InputOutput
                        .Parameters.AddWithValue("@CashbookTemplateId", parentTemplate.Id)
                        .Parameters.AddWithValue("@LineNo", LineNo)
                        .Parameters.AddWithValue("@ProjectId", Project)
                        .Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
                        .Parameters.AddWithValue("@Description", Description)
                        .Parameters.AddWithValue("@Deposit", Deposit)
                        .Parameters.AddWithValue("@Payment", Payment)
                        .Parameters.AddWithValue("@DiscountAmount", DiscountAmount)
                        .Parameters.AddWithValue("@AccountType", AccountType)
                        ' Only the id parameter that matches AccountType is added, plus the
                        ' job-costing values for JC lines. Other ledger parameters are not sent.
                        Select Case AccountType
                            Case Enumerations.CashbookTransactionLineType.GL
                                .Parameters.AddWithValue("@AccountId", Account)
                            Case Enumerations.CashbookTransactionLineType.DR
                                .Parameters.AddWithValue("@CustomerId", Account)
                            Case Enumerations.CashbookTransactionLineType.CR
                                .Parameters.AddWithValue("@SupplierId", Account)
                            Case Enumerations.CashbookTransactionLineType.JC
                                .Parameters.AddWithValue("@JobId", Account)
                                .Parameters.AddWithValue("@Charge", Charge)
                                .Parameters.AddWithValue("@CostCategoryId", CostCategory)
                                .Parameters.AddWithValue("@CostCentreId", CostCentre)
                                .Parameters.AddWithValue("@StageId", Stage)
                        End Select
                        ' A parent line is recorded only when the caller passes a
                        ' CashbookTemplateLineSplit. Top-level lines send no SplitLineId.
                        If splitLine IsNot Nothing AndAlso TypeOf splitLine Is CashbookTemplateLineSplit Then
                            .Parameters.AddWithValue("@SplitLineId", splitLine.Id)
                        End If
                        .Parameters.AddWithValue("@Reference", Reference)
                        .Parameters.AddWithValue("@SettlementDiscount", SettlementDiscount)
                        .Parameters.AddWithValue("@Presented", Presented)
                        .Parameters.AddWithValue("@Printable", Printable)
                        .Parameters.AddWithValue("@EFT", EFT)
                        .Parameters.AddWithValue("@TaxCodeId", TaxCode)
                        .Parameters.AddWithValue("@Tax", Tax)
                        .Parameters.AddWithValue("@Payee", Payee)
                        .Parameters.AddWithValue("@BankAccountNumber", BankAccountAccountNumber)
                        .Parameters.AddWithValue("@BankBranchNumber", BankAccountBankBranchNumber)
                        .Parameters.AddWithValue("@ExchangeRateIsFixed", ExchangeRateIsFixed)
                        .Parameters.AddWithValue("@ExchangeRate", ExchangeRate)
                        .ExecuteNonQuery()
                        ' A new line replaces its locally assigned Id with the database key. This
                        ' must happen before the children are saved so that they receive the real
                        ' Id through splitLine.
                        If IsNew Then
                            LoadProperty(_IdProperty, Convert.ToInt32(idParameter.Value))
                        End If
                        ' Saves child objects held in the field manager, passing the template and
                        ' this line as arguments, so this line becomes the splitLine of their own
                        ' OnInsertUpdate.
                        Me.FieldManager.UpdateChildren(parentTemplate, Me)
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Empty hook that derived line types override to push their totals to a parent.
        ''' </summary>
        Protected Overridable Sub UpdateParentProperties() Implements Transaction.ICashbookLine.UpdateParentProperties
        End Sub

        ''' <summary>
        ''' Clones the line, gives the copy a fresh Id and marks it new, so saving it inserts a
        ''' separate row. Its rules then run in the OnFetch state, as for a created line.
        ''' </summary>
        Public Function Copy() As CashbookTemplateLine
            Dim newLine = Clone()
            newLine.LoadProperty(_IdProperty, GetNextId)
            newLine.MarkNew()
            newLine.CheckRules(Validation.ValidationRuleState.OnFetch)
            Return newLine
        End Function

        ''' <summary>
        ''' Returns Nothing at this level; derived types that carry foreign-exchange data override
        ''' it.
        ''' </summary>
        Protected Overridable Function GetClonedForeignExchangeObject() As Core.Transaction.ForeignExchange Implements Transaction.ICashbookLine.GetClonedForeignExchangeObject
            Return Nothing
        End Function

#End Region

    End Class
End Namespace
