' Cashbook transaction lines are modelled here as CSLA managed properties. Amounts are held in the
' line's currency, and base-currency and "real" views are derived from them through two
' complementary exchange-rate divisors. Validation rules keep deposit, payment, discount and
' settlement percentage consistent, fill group references and compute tax. Each line sits in a
' CashbookLineList whose RootParent supplies the bank account, offset method and processed state.
' A split line takes its date and group reference from its first child, and later children take
' them from the parent line. Lines are loaded by Child_Create or OnFetch and then checked in the
' OnFetch rule state; OnInsertUpdate merges the row, then updates children, then writes bank
' transfer and deposit records.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common

Namespace Cashbook.Transaction

  ''' <summary>
  ''' Abstract base for the CR, DR, GL and JC line classes built in TemplatePopulateLineData.
  ''' Derived classes supply CurrencyDetails and ledger postings. The three tax-posting interfaces
  ''' are answered by private properties that call the overridable Add*Postings hooks.
  ''' </summary>
  <Serializable()> Public MustInherit Class CashbookLine
    Inherits CalvefenGeneralBusinessBase(Of CashbookLine)
    Implements ICashbookTransactionLine, Core.Transaction.IProcessable, ITaxTransactionLine, ICashTaxTransactionLine, IDiscountTaxTransactionLine, ICloneAsNew
#Region " Member Variables "

    ''' <summary>
    ''' Working result of the last CalculateTax run. It is overwritten by the line-currency pass and
    ''' then by the base-currency pass, so afterwards it holds the base result plus any rounding
    ''' variance.
    ''' </summary>
    Protected vTaxResult As New TaxEngine.TaxResult

#End Region

#Region " Properties and Methods "

#Region " Properties "

    ''' <summary>
    ''' Must not return Nothing once amounts are set. The Deposit, Payment, DiscountAmount and
    ''' SettlementDiscount setters round to its Decimals, and CurrencyCode and CurrencyDescription
    ''' read it directly.
    ''' </summary>
    Public MustOverride ReadOnly Property CurrencyDetails() As CurrencyDetailInfo Implements ICashbookLine.CurrencyDetails

    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id", "Id"))
    ''' <summary>
    ''' Public read-only. It is assigned only through LoadProperty: a temporary GetNextId value on
    ''' create or clone, the database key on fetch, and the key returned by the merge procedure
    ''' after the first insert.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements ICashbookLine.Id
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Public ReadOnly Property LineNo() As Integer Implements ICashbookLine.LineNo
      Get
        If TypeOf Parent Is CashbookLineList Then
          Return CType(Parent, CashbookLineList).IndexOf(Me) + 1
        Else
          Return 0
        End If
      End Get
    End Property

    Public ReadOnly Property CurrencyCode As String Implements ICashbookLine.CurrencyCode
      Get
        Return CurrencyDetails.Code
      End Get
    End Property

    Public ReadOnly Property CurrencyDescription As String Implements ICashbookLine.CurrencyDescription
      Get
        Return CurrencyDetails.Description
      End Get
    End Property

    Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Project", "Project"))
    Public Overridable Property Project() As Integer Implements ICashbookTransactionLine.Project
      Get
        Return GetProperty(_ProjectProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_ProjectProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("AnalysisCode", "AnalysisCode"))
    Public Property AnalysisCode() As Integer Implements ICashbookTransactionLine.AnalysisCode
      Get
        Return GetProperty(_AnalysisCodeProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_AnalysisCodeProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("TransactionDate", "Transaction Date"))
    ''' <summary>
    ''' The getter checks four cases in order. A split line with children returns child 1's date. A
    ''' split line with no children returns the system date. A child at position 2 or later in a
    ''' split list returns the parent line's date. Anything else returns the stored value. The
    ''' setter always stores its value, but the getter may ignore it, so setting a date on a later
    ''' split child has no visible effect.
    ''' </summary>
    Public Property TransactionDate() As Date Implements ICashbookTransactionLine.TransactionDate
      Get
        If SplitLines IsNot Nothing AndAlso SplitLines.Count > 0 AndAlso AccountType = CashbookTransactionLineType.SPLIT Then
          Return CType(SplitLines, CashbookLineList)(0).TransactionDate
        ElseIf SplitLines IsNot Nothing AndAlso SplitLines.Count = 0 AndAlso AccountType = CashbookTransactionLineType.SPLIT Then
          Return UserDefaultManager.GetManager().CM.SystemDate
        ElseIf Parent IsNot Nothing AndAlso CType(Parent, ICashbookTransactionLineList).IsSplitList AndAlso LineNo > 1 Then
          Return CType(Parent, CashbookLineList).ParentLine.TransactionDate
        Else
          Return GetProperty(_TransactionDateProperty)
        End If
      End Get
      Set(ByVal value As Date)
        SetProperty(_TransactionDateProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _PayeeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Payee", "Payee"))
    Public Property Payee() As String Implements ICashbookLine.Payee
      Get
        Return GetProperty(_PayeeProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_PayeeProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Description", "Description"))
    Public Property Description() As String Implements ICashbookLine.Description
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_DescriptionProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _DepositProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("Deposit", "Deposit"))
    Public Property Deposit() As Decimal Implements ICashbookLine.Deposit
      Get
        Return GetProperty(_DepositProperty)
      End Get
      Set(ByVal value As Decimal)
        ' Rounds half away from zero to the line currency's decimals, so with 2 decimals 10.005
        ' becomes 10.01. Values written with LoadProperty (fetch, template create) skip this
        ' rounding.
        SetProperty(_DepositProperty, Decimal.Round(value, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
      End Set
    End Property

    Protected Shared ReadOnly _PaymentProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("Payment", "Payment"))
    Public Property Payment() As Decimal Implements ICashbookLine.Payment
      Get
        Return GetProperty(_PaymentProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_PaymentProperty, Decimal.Round(value, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
      End Set
    End Property

    ''' <summary>
    ''' Unlike Deposit and Payment, this amount and VoluntaryAmount are stored unrounded.
    ''' </summary>
    Protected Shared ReadOnly _WithHoldingAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("WithHoldingAmount"))
    Public Property WithHoldingAmount() As Decimal Implements ICashbookTransactionLine.WithHoldingAmount
      Get
        Return GetProperty(_WithHoldingAmountProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_WithHoldingAmountProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _VoluntaryAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("VoluntaryAmount"))
    Public Property VoluntaryAmount() As Decimal Implements ICashbookTransactionLine.VoluntaryAmount
      Get
        Return GetProperty(_VoluntaryAmountProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_VoluntaryAmountProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("DiscountAmount"))
    Public Overridable Property DiscountAmount() As Decimal Implements ICashbookLine.DiscountAmount
      Get
        Return GetProperty(_DiscountAmountProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_DiscountAmountProperty, Decimal.Round(value, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
      End Set
    End Property

    ''' <summary>
    ''' Selects the Account column used on fetch and save. It also decides which rules apply: most
    ''' rules return early or skip work for SPLIT lines.
    ''' </summary>
    Protected Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of CashbookTransactionLineType) = RegisterProperty(Of CashbookTransactionLineType)(New PropertyInfo(Of CashbookTransactionLineType)("AccountType", "AccountType?"))
    Public Property AccountType() As CashbookTransactionLineType Implements ICashbookLine.AccountType
      Get
        Return GetProperty(_AccountTypeProperty)
      End Get
      Set(ByVal Value As CashbookTransactionLineType)
        SetProperty(_AccountTypeProperty, Value)
      End Set
    End Property

    Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Account", "Account"))
    Public Property Account() As Integer Implements ICashbookLine.Account
      Get
        Return GetProperty(_AccountProperty)
      End Get
      Set(ByVal Value As Integer)
        SetProperty(_AccountProperty, Value)
      End Set
    End Property

    Protected Shared ReadOnly _GroupReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("GroupReference", "Group Reference"))
    Public Property GroupReference() As String Implements ICashbookLine.GroupReference
      Get
        ' Same lookup order as TransactionDate, except that a split line with no children reports
        ' an empty string instead of the system date.
        If SplitLines IsNot Nothing AndAlso SplitLines.Count > 0 AndAlso AccountType = CashbookTransactionLineType.SPLIT Then
          Return CType(SplitLines, CashbookLineList)(0).GroupReference
        ElseIf SplitLines IsNot Nothing AndAlso SplitLines.Count = 0 AndAlso AccountType = CashbookTransactionLineType.SPLIT Then
          Return String.Empty
        ElseIf Parent IsNot Nothing AndAlso CType(Parent, ICashbookTransactionLineList).IsSplitList AndAlso LineNo > 1 Then
          Return CType(Parent, CashbookLineList).ParentLine.GroupReference
        Else
          Return GetProperty(_GroupReferenceProperty)
        End If
      End Get
      Set(ByVal value As String)
        SetProperty(_GroupReferenceProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Reference", "Reference"))
    Public Property Reference() As String Implements ICashbookLine.Reference
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_ReferenceProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _SettlementDiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("SettlementDiscount", "SettlementDiscount"))
    ''' <summary>
    ''' Holds a percentage, derived by the discount rules from DiscountAmount and the net amount.
    ''' Because the setter rounds to currency decimals, a percentage such as 33.333 is kept as 33.33
    ''' in a 2-decimal currency.
    ''' </summary>
    Public Property SettlementDiscount() As Decimal Implements ICashbookLine.SettlementDiscount
      Get
        Return GetProperty(_SettlementDiscountProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_SettlementDiscountProperty,
        Decimal.Round(value, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
      End Set
    End Property

    Protected Shared ReadOnly _PresentedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("Presented", "Presented"))
    Public Property Presented() As Boolean Implements ICashbookLine.Presented
      Get
        Return GetProperty(_PresentedProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_PresentedProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _PrintableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("Printable", "Printable"))
    Public Property Printable() As Boolean Implements ICashbookLine.Printable
      Get
        Return GetProperty(_PrintableProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_PrintableProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _EFTProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("EFT", "EFT"))
    Public Property EFT() As Boolean Implements ICashbookLine.EFT
      Get
        Return GetProperty(_EFTProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_EFTProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _BankAccountBankBranchNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("BankAccountBankBranchNumber", "BankAccountBankBranchNumber"))
    Public Property BankAccountBankBranchNumber() As String Implements ICashbookLine.BankAccountBankBranchNumber
      Get
        Return GetProperty(_BankAccountBankBranchNumberProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_BankAccountBankBranchNumberProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _BankAccountAccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("BankAccountAccountNumber", "BankAccountAccountNumber"))
    Public Property BankAccountAccountNumber() As String Implements ICashbookLine.BankAccountAccountNumber
      Get
        Return GetProperty(_BankAccountAccountNumberProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_BankAccountAccountNumberProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _PayeeReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("PayeeReference", "PayeeReference"))
    Private ReadOnly Property PayeeReference() As String
      Get
        Return GetProperty(_PayeeReferenceProperty)
      End Get
    End Property

    Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("TaxCode", "TaxCode"))
    Public Property TaxCode() As Integer Implements ICashbookLine.TaxCode
      Get
        Return GetProperty(_TaxCodeProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_TaxCodeProperty, value)
      End Set
    End Property


    Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("Tax", "Tax"))
    ''' <summary>
    ''' There is no setter. CalculateTax fills it with LoadProperty, and fetch and template creation
    ''' copy a stored value into it.
    ''' </summary>
    Public ReadOnly Property Tax() As Decimal Implements ICashbookLine.Tax
      Get
        ' This will be calculated on retrieval.
        Return GetProperty(_TaxProperty)
      End Get
    End Property

    ''' <summary>
    ''' Always returns an empty string; any value assigned is discarded.
    ''' </summary>
    Public Property Notes() As String Implements ITransactionLine.Notes
      Get
        Return String.Empty
      End Get
      Set(ByVal value As String)
      End Set
    End Property

    Protected Shared ReadOnly _TaxMethodProperty As PropertyInfo(Of CashbookTaxMethod) = RegisterProperty(Of CashbookTaxMethod)(New PropertyInfo(Of CashbookTaxMethod)("TaxMethod", "TaxMethod", CashbookTaxMethod.Default))
    Public Property TaxMethod() As CashbookTaxMethod Implements ICashbookTransactionLine.TaxMethod
      Get
        Return GetProperty(_TaxMethodProperty)
      End Get
      Set(ByVal value As CashbookTaxMethod)
        SetProperty(_TaxMethodProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("ExchangeRateIsFixed", "Is Exchange Rate Fixed"))
    Public Property ExchangeRateIsFixed() As Boolean Implements ICashbookLine.ExchangeRateIsFixed
      Get
        Return GetProperty(_ExchangeRateIsFixedProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_ExchangeRateIsFixedProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("ExchangeRate", "ExchangeRate"))
    ''' <summary>
    ''' The range keeps the rate above zero. Every Base* amount divides by it, either directly or
    ''' through BaseExchangeRate, so a zero rate would raise a division error.
    ''' </summary>
    <Validation.Range(0.00000001, 99999.99)>
    Public Property ExchangeRate() As Decimal Implements ICashbookLine.ExchangeRate
      Get
        Return GetProperty(_ExchangeRateProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_ExchangeRateProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Only a positive Deposit makes a receipt. A line with both amounts zero, or with a negative
    ''' deposit, counts as a payment, which also decides the sign in NetTotal, BaseNetTotal and
    ''' RealNetTotal.
    ''' </summary>
    Public Overridable ReadOnly Property TransactionType() As TransactionType Implements ICashbookLine.TransactionType
      Get
        If Deposit > 0 Then
          Return TransactionType.Receipt
        Else
          Return TransactionType.Payment
        End If
      End Get
    End Property

    ''' <summary>
    ''' The outstanding amount this transaction refers to if applicable. 
    ''' So if the transaction issues a credit it is the whole amount, if it is a partial
    ''' payment the amount is debitted to the the outstanding against this transaction minus the amount of the partial payment.
    ''' </summary>
    Protected Friend Overridable ReadOnly Property Outstanding() As Decimal Implements ICashbookLine.Outstanding
      Get
        Return Decimal.Zero
      End Get
    End Property

    Public Overridable ReadOnly Property Total() As Decimal Implements ICashbookLine.Total
      Get
        ' Sums all five components without signs. SingleValueOnly keeps only one of Payment and
        ' Deposit non-zero, so normally one side contributes here.
        Return Payment + Deposit + DiscountAmount + WithHoldingAmount + VoluntaryAmount
      End Get
    End Property

    ''' <summary>
    ''' Signed version of Total. For Payment 100 with DiscountAmount 5, Total is 105 and NetTotal is
    ''' -105. For Deposit 100 it stays +105.
    ''' </summary>
    Public ReadOnly Property NetTotal() As Decimal Implements ICashbookLine.NetTotal
      Get
        If TransactionType = Calvefen.Vision.Platform.Core.Enumerations.TransactionType.Payment Then
          Return (Total * -1)
        Else
          Return Total
        End If
      End Get
    End Property

    ''' <summary>
    ''' Returns Nothing in this class, so the split branches of TransactionDate and GroupReference
    ''' fall through here. RemoveUnmodifiedOffsets and TemplatePopulateLineData iterate or clear the
    ''' value for SPLIT lines.
    ''' </summary>
    Public Overridable ReadOnly Property SplitLines() As ICashbookLineList Implements ICashbookLine.SplitLines
      Get
        Return Nothing
      End Get
    End Property

    Protected Shared ReadOnly _SplitLinesProperty As PropertyInfo(Of CashbookLineList) = RegisterProperty(Of CashbookLineList)(New PropertyInfo(Of CashbookLineList)("SplitLines", "Split Lines"))

    Protected Shared ReadOnly _OffsetLinesProperty As PropertyInfo(Of CashbookLineOffsetList) = RegisterProperty(Of CashbookLineOffsetList)(New PropertyInfo(Of CashbookLineOffsetList)("OffsetLines", "Offset Lines"))
    ''' <summary>
    ''' True only when the offset field has been registered on this instance and holds a list.
    ''' OnFetch loads it only for DR and CR lines flagged OffsetsExist, and CloneAsNew resets it to
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property OffsetsLoaded() As Boolean Implements ICashbookTransactionLine.OffsetsLoaded
      Get
        Return Me.FieldManager.FieldExists(_OffsetLinesProperty) AndAlso ReadProperty(_OffsetLinesProperty) IsNot Nothing
      End Get
    End Property
    Public Overridable ReadOnly Property OffsetLines() As CashbookLineOffsetList Implements ICashbookTransactionLine.OffsetLines
      Get
        ' Returns a new empty list on every call, so changes made to the result here are not kept
        ' between calls.
        Return CashbookLineOffsetList.NewList
      End Get
    End Property

    Friend ReadOnly Property BaseCurrencyDetails() As CurrencyDetailInfo
      Get
        ' Base-currency settings. All Base* amounts and Charge round to this currency's Decimals
        ' rather than the line currency's.
        Return UserDefaultManager.GetManager().CM.Currency
      End Get
    End Property

    Protected Shared ReadOnly _BaseTaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("BaseTax", "BaseTax"))
    Public Overridable ReadOnly Property BaseTax() As Decimal Implements ICashbookLine.BaseTax
      Get
        Return GetProperty(_BaseTaxProperty)
      End Get
    End Property

    ''' <summary>Only return the bank account of the underlying cashbook not the line as it might be a gap</summary>
    Friend ReadOnly Property BankAccountDetails As Calvefen.Vision.Platform.GeneralLedger.BankAccountDetailInfo
      Get
        ' Returns the bank account of the root cashbook, or Nothing for a detached line.
        ' BaseExchangeRate, RealExchangeRate and BankVariation dereference this result without a
        ' check, so they need the line to be attached.
        If Parent IsNot Nothing AndAlso CType(Parent, ICashbookTransactionLineList).RootParent IsNot Nothing Then
          Return CType(Parent, ICashbookTransactionLineList).RootParent.BankAccountDetails
        End If
        Return Nothing
      End Get
    End Property

    'the primary rule here is that we never allow LCY in both the bank and the cashbook entry 
    Public Overridable ReadOnly Property UseForeignExchange() As Boolean Implements ICashbookLine.UseForeignExchange
      Get
        ' True when both currencies are valid and at least one of them is not the base currency. A
        ' base line on a base bank gives False; a foreign line on a base bank, or a base line on a
        ' foreign bank, gives True.
        Return CurrencyDetails.IsValid AndAlso
               BankAccountDetails IsNot Nothing AndAlso
               BankAccountDetails.Currency.IsValid AndAlso
               (Not CurrencyDetails.IsBaseCurrency OrElse Not BankAccountDetails.Currency.IsBaseCurrency())
      End Get
    End Property

    Private Shared ReadOnly _CashProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("Cash", "Cash"))
    Public Property Cash() As Boolean Implements ICashbookLine.Cash
      Get
        Return GetProperty(_CashProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_CashProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _ChequeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("Cheque", "Cheque"))
    Public Property Cheque() As Boolean Implements ICashbookLine.Cheque
      Get
        Return GetProperty(_ChequeProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_ChequeProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _ChequeNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("ChequeNumber", "Cheque Number"))
    Public Property ChequeNumber() As String Implements ICashbookLine.ChequeNumber
      Get
        Return GetProperty(_ChequeNumberProperty)
      End Get
      Set(value As String)
        SetProperty(_ChequeNumberProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Divisor that converts line amounts to base amounts. It is 1 for a GL line in a foreign
    ''' currency on a base-currency bank, and for a DR or CR line in base currency on a foreign
    ''' bank. Every other case uses ExchangeRate. RealExchangeRate returns the opposite choice in
    ''' those same two cases.
    ''' </summary>
    Protected Friend ReadOnly Property BaseExchangeRate() As Decimal
      Get
        If AccountType = CashbookTransactionLineType.GL AndAlso BankAccountDetails.Currency.IsBaseCurrency AndAlso Not CurrencyDetails.IsBaseCurrency Then
          Return 1
        Else
          If AccountType = CashbookTransactionLineType.DR OrElse AccountType = CashbookTransactionLineType.CR Then
            If Not BankAccountDetails.Currency.IsBaseCurrency AndAlso CurrencyDetails.IsBaseCurrency Then
              Return 1
            End If
          End If
          Return ExchangeRate
        End If
      End Get
    End Property

    Public Overridable ReadOnly Property BaseDeposit() As Decimal Implements ICashbookLine.BaseDeposit
      Get
        ' Example: Deposit 100 at BaseExchangeRate 0.8 gives 125, rounded to base decimals as
        ' 125.00. When the rate case yields 1, BaseDeposit equals Deposit.
        Dim testVal As Decimal = Deposit / BaseExchangeRate

        Return Decimal.Round(testVal, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get

    End Property

    Public Overridable ReadOnly Property BasePayment() As Decimal Implements ICashbookLine.BasePayment
      Get
        Return Decimal.Round(Payment / BaseExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public Overridable ReadOnly Property BaseWithHoldingAmount() As Decimal Implements ICashbookLine.BaseWithHoldingAmount
      Get
        Return Decimal.Round(WithHoldingAmount / BaseExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public Overridable ReadOnly Property BaseVoluntaryAmount() As Decimal Implements ICashbookLine.BaseVoluntaryAmount
      Get
        Return Decimal.Round(VoluntaryAmount / BaseExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public Overridable ReadOnly Property BaseDiscountAmount() As Decimal Implements ICashbookLine.BaseDiscountAmount
      Get
        Return Decimal.Round(DiscountAmount / BaseExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public Overridable ReadOnly Property BaseTotal() As Decimal Implements ICashbookLine.BaseTotal
      Get
        ' Each component is rounded before summing, so BaseTotal can differ by a rounding unit
        ' from Total divided by the rate.
        Return BasePayment + BaseDeposit + BaseDiscountAmount + BaseWithHoldingAmount + BaseVoluntaryAmount
      End Get
    End Property

    Public ReadOnly Property BaseNetTotal() As Decimal Implements ICashbookLine.BaseNetTotal
      Get
        If TransactionType = Calvefen.Vision.Platform.Core.Enumerations.TransactionType.Payment Then
          Return (BaseTotal * -1)
        Else
          Return BaseTotal
        End If
      End Get
    End Property

    Friend ReadOnly Property BaseOutstanding() As Decimal
      Get
        ' Outstanding is 0 in this class, so this is 0 unless a subclass overrides Outstanding.
        Return Decimal.Round(Outstanding / BaseExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

#Region "Real Data"
    ''' <summary>
    ''' Mirror of BaseExchangeRate: it returns ExchangeRate in exactly the two cases where
    ''' BaseExchangeRate returns 1, and 1 otherwise. For any line, one of the Base and Real views is
    ''' therefore an undivided copy of the entered amount.
    ''' </summary>
    Private ReadOnly Property RealExchangeRate As Decimal
      Get
        If AccountType = CashbookTransactionLineType.GL AndAlso BankAccountDetails.Currency.IsBaseCurrency AndAlso Not CurrencyDetails.IsBaseCurrency Then
          Return ExchangeRate
        Else
          If AccountType = CashbookTransactionLineType.DR OrElse AccountType = CashbookTransactionLineType.CR Then
            If Not BankAccountDetails.Currency.IsBaseCurrency AndAlso CurrencyDetails.IsBaseCurrency Then
              Return ExchangeRate
            End If
          End If
          Return 1
        End If
      End Get
    End Property

    Public ReadOnly Property RealDeposit() As Decimal Implements ICashbookLine.RealDeposit
      Get

        ' Example: a GL line in a foreign currency on a base bank, with rate 2 and Deposit 100,
        ' gives BaseDeposit 100 and RealDeposit 50. The result is rounded to the line currency's
        ' decimals, not the base currency's.
        Dim depT As Decimal = Deposit / RealExchangeRate
        Return Decimal.Round(depT, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property RealPayment() As Decimal Implements ICashbookLine.RealPayment
      Get
        Dim payT As Decimal = Payment / RealExchangeRate
        Return Decimal.Round(payT, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property RealWithHoldingAmount() As Decimal Implements ICashbookLine.RealWithHoldingAmount
      Get
        Dim WithHold As Decimal = WithHoldingAmount / RealExchangeRate
        Return Decimal.Round(WithHold, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property RealVoluntaryAmount() As Decimal Implements ICashbookLine.RealVoluntaryAmount
      Get
        Dim VolT As Decimal = VoluntaryAmount / RealExchangeRate
        Return Decimal.Round(VolT, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property RealDiscountAmount() As Decimal Implements ICashbookLine.RealDiscountAmount
      Get
        Dim DiscT As Decimal = DiscountAmount / RealExchangeRate
        Return Decimal.Round(DiscT, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property RealTotal() As Decimal Implements ICashbookLine.RealTotal
      Get
        Return RealPayment + RealDeposit + RealDiscountAmount + RealWithHoldingAmount + RealVoluntaryAmount
      End Get
    End Property

    Public ReadOnly Property RealNetTotal() As Decimal Implements ICashbookLine.RealNetTotal
      Get
        If TransactionType = Calvefen.Vision.Platform.Core.Enumerations.TransactionType.Payment Then
          Return (RealTotal * -1)
        Else
          Return RealTotal
        End If
      End Get
    End Property

    Public ReadOnly Property RealTax() As Decimal Implements ICashbookLine.RealTax
      Get
        ' Applies the same divisor as the other Real amounts to the line-currency Tax computed by
        ' CalculateTax.
        Dim exchangedRealTax As Decimal = Tax / RealExchangeRate
        Return Decimal.Round(exchangedRealTax, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Friend ReadOnly Property RealOutstanding() As Decimal
      Get
        ' Follows the same Real conversion as the other amounts; it is 0 unless Outstanding is
        ' overridden.
        Return Decimal.Round(Outstanding / RealExchangeRate, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property
#End Region

    Protected Shared ReadOnly _CostCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("CostCategory", "CostCategory"))
    Public Property CostCategory() As Integer Implements ICashbookTransactionLine.CostCategory
      Get
        Return GetProperty(_CostCategoryProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_CostCategoryProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _CostCentreProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("CostCentre", "CostCentre"))
    Public Property CostCentre() As Integer Implements ICashbookTransactionLine.CostCentre
      Get
        Return GetProperty(_CostCentreProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_CostCentreProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _StageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Stage", "Stage"))
    Public Property Stage() As Integer Implements ICashbookTransactionLine.Stage
      Get
        Return GetProperty(_StageProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_StageProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("Charge", "Charge"))
    Public Property Charge() As Decimal Implements ICashbookTransactionLine.Charge
      Get
        Return GetProperty(_ChargeProperty)
      End Get
      Set(ByVal value As Decimal)
        ' Charge rounds to base-currency decimals, unlike the other amount setters, which use the
        ' line currency.
        SetProperty(_ChargeProperty, Decimal.Round(value, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
      End Set
    End Property
    Public ReadOnly Property CostCategoryDetails() As JobCosting.CostCategoryDetailInfo
      Get
        ' The three lookups fetch detail objects from the shared cache keyed by the stored integer
        ' ids; JC lines load and save these ids.
        Return DetailInfoCache.GetCache().GetObject(Of JobCosting.CostCategoryDetailInfo)(CostCategory)
      End Get
    End Property
    Public ReadOnly Property CostCentreDetails() As JobCosting.CostCentreDetailInfo
      Get
        Return DetailInfoCache.GetCache().GetObject(Of JobCosting.CostCentreDetailInfo)(CostCentre)
      End Get
    End Property
    Public ReadOnly Property StageDetails() As JobCosting.StageDetailInfo
      Get
        Return DetailInfoCache.GetCache().GetObject(Of JobCosting.StageDetailInfo)(Stage)
      End Get
    End Property

    ''' <summary>
    ''' For a non-split line on a foreign-currency bank, this is the real net amount converted at
    ''' the bank account's rate, minus the base net amount. Example: RealDeposit 100 at bank rate
    ''' 0.5 gives 200; with BaseDeposit 198 the variation is 2. Split lines and base-currency banks
    ''' give 0.
    ''' </summary>
    Friend ReadOnly Property BankVariation() As Decimal
      Get
        Dim bankRate As Decimal = BankAccountDetails.ExchangeRate
        If Not BankAccountDetails.Currency.IsBaseCurrency AndAlso AccountType <> CashbookTransactionLineType.SPLIT Then
          Return Decimal.Round(((RealDeposit - RealPayment) / bankRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero) - (BaseDeposit - BasePayment)
        Else
          Return 0
        End If
      End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Each concrete line type must add its own general-ledger and bank postings; the other ledgers
    ''' have empty overridable defaults further down.
    ''' </summary>
    Protected Friend MustOverride Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As List(Of IPostGLTransactionLine)) Implements ICashbookTransactionLine.AddGeneralLedgerPostings

    Protected Friend MustOverride Sub AddBankPostings(ByVal Postings As List(Of IPostBKTransactionLine)) Implements ICashbookTransactionLine.AddBankPostings

    ''' <summary>
    ''' For a non-split template line, the template values are copied onto this line and
    ''' UpdateNewLineBatchValues links it to the previously added line, which it then replaces as
    ''' prevLineAdded. For a SPLIT template, the existing children are cleared and one child is
    ''' built per template split line of type CR, DR, GL or JC; other types are skipped. Each child
    ''' becomes the new prevLineAdded in turn.
    ''' </summary>
    Public Sub TemplatePopulateLineData(ByVal line As CashbookTemplateLine, ByRef prevLineAdded As CashbookLine, ByRef lines As CashbookLineList, ByVal selectTranDate As Date, ByVal copyPrevLineDesc As Boolean, ByVal defGroupRef As String, ByVal copyPrevLineRef As Boolean, ByVal defaults As DefaultManager) Implements ICashbookTransactionLine.TemplatePopulateLineData

      ' The setters used below run with this line's property checks bypassed, so copying values
      ' does not trigger this line's rules on every assignment.
      Using BypassPropertyChecks
        If line.AccountType <> CashbookTransactionLineType.SPLIT Then
          SetImportedValues(Me, line, selectTranDate, copyPrevLineDesc, defGroupRef, copyPrevLineRef, lines, defaults)
          If prevLineAdded IsNot Nothing Then
            lines.UpdateNewLineBatchValues(prevLineAdded, Nothing, line)
          End If
          prevLineAdded = Me
        Else
          SplitLines.Clear()
          For Each sLine As CashbookTemplateLine In line.SplitLines
            Dim nsLine As CashbookLine = Nothing
            Select Case sLine.AccountType
              Case CashbookTransactionLineType.CR : nsLine = CashbookLineCR.NewObject()
              Case CashbookTransactionLineType.DR : nsLine = CashbookLineDR.NewObject()
              Case CashbookTransactionLineType.GL : nsLine = CashbookLineGL.NewObject()
              Case CashbookTransactionLineType.JC : nsLine = CashbookLineJC.NewObject()
            End Select
            If nsLine IsNot Nothing Then
              ' The child is added to the list before its values are set, so its Parent is already
              ' in place when setters run. Its LineNo and its date and group-reference lookups
              ' then resolve against the split list.
              SplitLines.Add(nsLine)
              SetImportedValues(nsLine, sLine, selectTranDate, copyPrevLineDesc, defGroupRef, copyPrevLineRef, lines, defaults)
              lines.UpdateNewLineBatchValues(nsLine, prevLineAdded, line)
              prevLineAdded = nsLine
            End If
          Next
        End If
      End Using
    End Sub

    ''' <remarks>allows for some crazy date swapping here</remarks>
    Private Sub SetImportedValues(ByVal nLine As CashbookLine, ByVal line As ICashbookLine, ByVal selectTranDate As Date, ByVal copyPrevLineDesc As Boolean, ByVal defGroupRef As String, ByVal copyPrevLineRef As Boolean, ByRef lines As CashbookLineList, ByVal defaults As DefaultManager)
      ' Every copy is guarded by CanWriteProperty, so properties the target line may not write
      ' keep their current values instead of raising an error.
      With nLine
        ' CanWriteProperty is reached through the BusinessBase type of the target line.
        Dim busBase As BusinessBase = nLine

        If busBase.CanWriteProperty("Account") Then
          .Account = line.Account
        End If

        If busBase.CanWriteProperty("Payee") Then
          .Payee = line.Payee
        End If

        If busBase.CanWriteProperty("Deposit") Then
          .Deposit = line.Deposit
        End If

        If busBase.CanWriteProperty("Payment") Then
          .Payment = line.Payment
        End If

        If busBase.CanWriteProperty("Description") Then
          ' The template description is copied unless copy-previous is on, there is more than one
          ' line, and the template description is blank. Example: with copyPrevLineDesc True,
          ' lines.Count 3 and a template description of "", the existing description stays in
          ' place.
          If Not copyPrevLineDesc OrElse lines.Count <= 1 OrElse Not String.IsNullOrWhiteSpace(line.Description) Then
            .Description = line.Description
          End If
        End If

        If busBase.CanWriteProperty("GroupReference") Then
          ' A non-blank default group reference causes the template's own group reference to be
          ' ignored.
          If defGroupRef.Trim = String.Empty Then
            .GroupReference = line.GroupReference
          End If
        End If

        If busBase.CanWriteProperty("Reference") Then
          ' Same rule as Description: a blank template reference keeps the existing reference when
          ' copy-previous is on and the list has more than one line.
          If Not copyPrevLineRef OrElse lines.Count <= 1 OrElse Not String.IsNullOrWhiteSpace(line.Reference) Then
            .Reference = line.Reference
          End If
        End If

        If busBase.CanWriteProperty("TransactionDate") Then
          ' The date always comes from the caller's selected date, never from the template line.
          .TransactionDate = selectTranDate
        End If

        If busBase.CanWriteProperty("DiscountAmount") Then
          .DiscountAmount = line.DiscountAmount
        End If
        If busBase.CanWriteProperty("TaxCode") Then
          .TaxCode = line.TaxCode
        End If

        If busBase.CanWriteProperty("Project") Then
          ' Project and AnalysisCode are copied only when they are captured per line, and only
          ' when the template holds a non-zero id, so 0 never overwrites an existing value.
          If defaults.CB.ProjectLevel = TransactionLevelMethod.ByLine AndAlso Not line.Project = 0 Then .Project = line.Project
        End If

        If busBase.CanWriteProperty("AnalysisCode") Then
          If defaults.CB.AnalysisCodeLevel = TransactionLevelMethod.ByLine AndAlso Not line.AnalysisCode = 0 Then .AnalysisCode = line.AnalysisCode
        End If

        If busBase.CanWriteProperty("EFT") Then
          ' Only a template with EFT set changes anything. A template with EFT False leaves the
          ' line's EFT flag and bank details as they are, and the bank details are copied only
          ' together with EFT True.
          If line.EFT Then
            .EFT = line.EFT
            If busBase.CanWriteProperty("BankAccountAccountNumber") Then
              .BankAccountAccountNumber = line.BankAccountAccountNumber
            End If
            If busBase.CanWriteProperty("BankAccountBankBranchNumber") Then
              .BankAccountBankBranchNumber = line.BankAccountBankBranchNumber
            End If
          End If
        End If

        If busBase.CanWriteProperty("Printable") Then
          .Printable = line.Printable
        End If

        If busBase.CanWriteProperty("CostCategory") Then
          .CostCategory = line.CostCategory
        End If

        If busBase.CanWriteProperty("CostCentre") Then
          .CostCentre = line.CostCentre
        End If

        If busBase.CanWriteProperty("Stage") Then
          .Stage = line.Stage
        End If

        If busBase.CanWriteProperty("Charge") Then
          .Charge = line.Charge
        End If

      End With
    End Sub

    Friend Sub RemoveUnmodifiedOffsets()
      ' Non-split lines act on whatever OffsetLines returns. Split lines recurse into each child,
      ' so offsets are pruned at every level of the split.
      If AccountType <> CashbookTransactionLineType.SPLIT Then
        If OffsetLines IsNot Nothing Then
          OffsetLines.RemoveUnmodifiedOffsets()
        End If
      Else
        For Each splitLine As CashbookLine In SplitLines
          splitLine.RemoveUnmodifiedOffsets()
        Next
      End If
    End Sub

    Protected Overridable Sub UpdateParentProperties()
    End Sub

    ''' <summary>
    ''' Interface members are implemented privately and forward to Protected Overridable hooks, so
    ''' subclasses change behaviour by overriding the hook. DoProcess and
    ''' GetClonedForeignExchangeObject use the same pattern.
    ''' </summary>
    Private Sub UpdateParentProperties_() Implements ICashbookLine.UpdateParentProperties
      UpdateParentProperties()
    End Sub

#Region "ICloneable/ICloneAsNew -- own code -- not really used"
    ''' <summary>
    ''' The clone receives a fresh temporary Id and is marked new so that saving it inserts a row.
    ''' The project and analysis-code rules are then re-run on the copy.
    ''' </summary>
    Private Function Copy() As ITransactionLine Implements ITransactionLine.Copy
      Dim data As CashbookLine = Clone()
      data.LoadProperty(_IdProperty, GetNextId)
      data.MarkNew()
      data.RunLineValidationRefreshRules()
      Return data
    End Function

    Protected Overridable Sub DoProcess()

    End Sub

    Private Sub IProcess_Process() Implements ITransactionLine.DoProcess
      DoProcess()
    End Sub

    Private Sub IProcess_MarkAsDirty() Implements ITransactionLine.MarkAsDirty
      ' The True argument is CSLA's suppress-event flag, so the line becomes dirty without raising
      ' a property-changed notification.
      MarkDirty(True)
    End Sub

    Protected Overridable Function GetClonedForeignExchangeObject() As ForeignExchange

      ' Returns Nothing by default; subclasses may return their own object.
      Return Nothing
    End Function

    Private Function GetClonedForeignExchangeObject_() As ForeignExchange Implements ICashbookLine.GetClonedForeignExchangeObject
      Return GetClonedForeignExchangeObject()
    End Function

    ''' <summary>
    ''' Re-runs only the rules attached to Project and AnalysisCode. ValidProject reads the cashbook
    ''' defaults, so its result can change without the line's own values changing.
    ''' </summary>
    Friend Sub RunLineValidationRefreshRules() Implements ICashbookLine.RunLineValidationRefreshRules
      ValidationRules.CheckRules(_ProjectProperty)
      ValidationRules.CheckRules(_AnalysisCodeProperty)
    End Sub

#End Region

    ''' <summary>
    ''' The five hooks below add nothing by default. Subclasses override the ones for the ledgers
    ''' they post to, and the TaxPostings properties collect their output.
    ''' </summary>
    Protected Friend Overridable Sub AddDebtorPostings(ByVal Postings As List(Of IPostDRTransactionLine)) Implements ICashbookTransactionLine.AddDebtorPostings
    End Sub

    Protected Friend Overridable Sub AddCreditorPostings(ByVal Postings As List(Of IPostCRTransactionLine)) Implements ICashbookTransactionLine.AddCreditorPostings
    End Sub

    Protected Friend Overridable Sub AddJobLedgerPostings(ByVal Postings As List(Of IPostJCTransactionLine)) Implements ICashbookTransactionLine.AddJobLedgerPostings
    End Sub

    Protected Friend Overridable Sub AddTaxPostings(ByVal Postings As List(Of IPostTaxTransactionLine)) Implements ICashbookTransactionLine.AddTaxPostings
    End Sub

    Protected Friend Overridable Sub AddCashTaxPostings(ByVal Postings As List(Of IPostTaxTransactionLine)) Implements ICashbookTransactionLine.AddCashTaxPostings
    End Sub

    Protected Friend Overridable Sub AddDiscountTaxPostings(ByVal Postings As List(Of IPostTaxTransactionLine)) Implements ICashbookTransactionLine.AddDiscountTaxPostings
    End Sub


#End Region

#End Region

#Region " Business Rules "

    ''' <summary>
    ''' Bubble when Offset Lines property changed.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
      ' When an offset child reports a property change, it is re-raised as a change of Deposit,
      ' but only while the parent list raises list-changed events. That refreshes bindings and
      ' re-runs Deposit's rules together with its dependents, GroupReference and AccountType. The
      ' parent must be a CashbookLineList for the cast to succeed.
      MyBase.OnChildChanged(e)
      If TypeOf e.ChildObject Is CashbookLineOffset Then
        If e.PropertyChangedArgs IsNot Nothing Then
          If Parent IsNot Nothing Then
            If CType(Parent, CashbookLineList).RaiseListChangedEvents Then
              PropertyHasChanged(_DepositProperty.Name)
            End If
          End If
        End If
      End If
    End Sub

#Region "Add rules"
    ''' <summary>
    ''' Priorities order rules that share a property: SingleValueOnly runs at 1, after priority-0
    ''' rules. Through the dependencies, a change to Deposit or Payment also re-runs
    ''' GroupReferenceRequired and the AccountType rules, WarnIfOutstanding and HasLicenseValidated.
    ''' CalculateTax is attached to TaxCode and ExchangeRate, and SingleValueOnly reaches it by
    ''' rechecking TaxCode.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' Static data
      ValidationRules.AddRule(Of CashbookLine)(AddressOf DescriptionRequired, _DescriptionProperty)
      ' Deposit and Payment share one rule, which branches on e.PropertyName to decide which side
      ' to clear.
      ValidationRules.AddRule(Of CashbookLine)(AddressOf SingleValueOnly, _DepositProperty, 1)
      ValidationRules.AddRule(Of CashbookLine)(AddressOf SingleValueOnly, _PaymentProperty, 1)
      ValidationRules.AddRule(Of CashbookLine)(AddressOf SettlementDiscountUpdated, _SettlementDiscountProperty, 0)
      ValidationRules.AddRule(Of CashbookLine)(AddressOf DiscountAmountUpdated, _DiscountAmountProperty, 0)
      ' The same tax rule is attached to both TaxCode and ExchangeRate, so a rate change
      ' recomputes Tax and BaseTax.
      ValidationRules.AddRule(Of CashbookLine)(AddressOf CalculateTax, _TaxCodeProperty)
      ValidationRules.AddRule(Of CashbookLine)(AddressOf CalculateTax, _ExchangeRateProperty)
      ValidationRules.AddRule(Of CashbookLine)(AddressOf CommonRules.ValidTransactionDate, _TransactionDateProperty)
      ValidationRules.AddRule(Of CashbookLine)(AddressOf CommonRules.ValidTurnoverYear, _TransactionDateProperty)
      ValidationRules.AddRule(Of CashbookLine)(AddressOf GroupReferenceRequired, _GroupReferenceProperty)
      ValidationRules.AddRule(Of CashbookLine)(AddressOf WarnIfOutstanding, _AccountTypeProperty)
      ValidationRules.AddRule(Of CashbookLine)(AddressOf BankDetailsRequired, _BankAccountBankBranchNumberProperty)
      ValidationRules.AddRule(Of CashbookLine)(AddressOf BankDetailsRequired, _BankAccountAccountNumberProperty)
      ValidationRules.AddRule(Of CashbookLine)(AddressOf ChequeDetailsRequired, _ChequeNumberProperty)
      ValidationRules.AddDependentProperty(_DepositProperty, _GroupReferenceProperty)
      ValidationRules.AddDependentProperty(_PaymentProperty, _GroupReferenceProperty)

      ValidationRules.AddDependentProperty(_DepositProperty, _AccountTypeProperty)
      ValidationRules.AddDependentProperty(_PaymentProperty, _AccountTypeProperty)
      ValidationRules.AddDependentProperty(_WithHoldingAmountProperty, _AccountTypeProperty)
      ValidationRules.AddDependentProperty(_VoluntaryAmountProperty, _AccountTypeProperty)
      ValidationRules.AddDependentProperty(_TaxProperty, _AccountTypeProperty)

      'license rights
      ValidationRules.AddRule(Of CashbookLine)(AddressOf HasLicenseValidated, _AccountTypeProperty)
      ValidationRules.AddRule(Of CashbookLine)(AddressOf ValidProject, _ProjectProperty)
    End Sub
#End Region

    ''' <summary>
    ''' Processed lines always pass. For AccountType, each ledger type needs its matching module
    ''' right and fails with a message otherwise. SPLIT always passes, and any other type fails as
    ''' unknown. When invoked for any other property name, the rule passes.
    ''' </summary>
    Private Shared Function HasLicenseValidated(target As CashbookLine, e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then
        Return True
      End If
      If e.PropertyName = _AccountTypeProperty.Name Then
        Select Case target.AccountType
          Case CashbookTransactionLineType.GL
            If Not Licensing.LicenseRights.ModuleRights.HasGeneralLedgerMaintenance Then
              e.Description = "A general ledger line cannot be used as you do not have license rights to do so"
              Return False
            End If

          Case CashbookTransactionLineType.CR
            If Not Licensing.LicenseRights.ModuleRights.HasCreditorLedgerMaintenance Then
              e.Description = "A creditor ledger line cannot be used as you do not have license rights to do so"
              Return False
            End If

          Case CashbookTransactionLineType.DR
            If Not Licensing.LicenseRights.ModuleRights.HasDebtorLedgerMaintenance Then
              e.Description = "A debtor ledger line cannot be used as you do not have license rights to do so"
              Return False
            End If

          Case CashbookTransactionLineType.JC
            If Not Licensing.LicenseRights.ModuleRights.HasJobLedgerMaintenance Then
              e.Description = "A job costing line cannot be used as you do not have license rights to do so"
              Return False
            End If

          Case CashbookTransactionLineType.SPLIT
            Return True

          Case Else
            e.Description = "An unknown ledger line cannot be used as you do not have license rights to do so"
            Return False
        End Select
      End If

      Return True
    End Function

    ''' <summary>
    ''' Only runs in the None or OnFetch rule state, and not on processed lines. It reports a
    ''' warning, not an error, when Outstanding is non-zero. Outstanding is 0 in this class, so the
    ''' warning comes only from subclasses that override it.
    ''' </summary>
    Private Shared Function WarnIfOutstanding(target As CashbookLine, e As Csla.Validation.RuleArgs) As Boolean
      If target.RuleState <> ValidationRuleState.None AndAlso
         target.RuleState <> ValidationRuleState.OnFetch Then
        Return True
      End If

      If target.IsProcessed Then
        Return True
      End If

      Dim origOffsetMethod As System.Nullable(Of OffsetMethod) = Nothing

      ' During fetch, the root's offset method is switched to ByTransaction so that Outstanding is
      ' evaluated in that mode. The original value is kept so that it can be restored.
      If target.Parent IsNot Nothing AndAlso
         CType(target.Parent, ICashbookTransactionLineList).RootParent IsNot Nothing AndAlso
         target.RuleState = ValidationRuleState.OnFetch Then
        origOffsetMethod = CType(target.Parent, ICashbookTransactionLineList).RootParent.OffsetMethod
        CType(target.Parent, ICashbookTransactionLineList).RootParent.OffsetMethod = OffsetMethod.ByTransaction
      End If

      If target.Parent IsNot Nothing AndAlso
         CType(target.Parent, ICashbookTransactionLineList).RootParent IsNot Nothing AndAlso
         target.Outstanding <> 0 Then
        e.Severity = Csla.Validation.RuleSeverity.Warning
        e.Description = "An outstanding transaction will be created"
        ' The offset method is restored on the warning path as well as on the normal path, so the
        ' root does not stay forced to ByTransaction after this rule.
        target.ResetOffsetMethod(target, origOffsetMethod)
        Return False
      End If

      'reset the state of the offset method back on the parent
      target.ResetOffsetMethod(target, origOffsetMethod)

      Return True
    End Function

    ''' <summary>
    ''' The restore happens under the same conditions that saved the value: a value is present, the
    ''' root exists and the state is OnFetch. Without a saved value the root's setting is left
    ''' alone.
    ''' </summary>
    Private Sub ResetOffsetMethod(target As CashbookLine, tmpOffsetMethod As System.Nullable(Of OffsetMethod))

      If tmpOffsetMethod.HasValue AndAlso
                target.Parent IsNot Nothing AndAlso
                CType(target.Parent, ICashbookTransactionLineList).RootParent IsNot Nothing AndAlso
                target.RuleState = ValidationRuleState.OnFetch Then CType(target.Parent, ICashbookTransactionLineList).RootParent.OffsetMethod = tmpOffsetMethod.Value
    End Sub

    ''' <summary>
    ''' Skipped for processed lines, during OnUpdate, and for SPLIT lines, whose children carry
    ''' their own tax. Detached lines also keep their previous Tax and BaseTax, because the work
    ''' needs the root cashbook. Only Deposit plus Payment is taxed; discount, withholding and
    ''' voluntary amounts are not included.
    ''' </summary>
    Protected Shared Function CalculateTax(ByVal target As CashbookLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then
        Return True
      End If

      If target.RuleState = ValidationRuleState.OnUpdate Then
        Return True
      End If

      If target.AccountType <> CashbookTransactionLineType.SPLIT Then
        Using target.BypassPropertyChecks
          If target.Parent IsNot Nothing AndAlso TryCast(target.Parent, ICashbookTransactionLineList).RootParent IsNot Nothing Then
            ' Foreign tax is worked out on the net line amount (deposit plus payment, which are
            ' already net of discount), rounded to the decimals of the cashbook's bank currency
            ' rather than the line currency.
            target.vTaxResult = TaxEngine.CalculateInclusiveTax(target.Deposit + target.Payment, _
                                                                 target.TaxCode, CType(target.Parent, ICashbookTransactionLineList).RootParent.BankAccountDetails.Currency.Decimals)
            target.LoadProperty(_TaxProperty, target.vTaxResult.TotalTax)
            ' The second pass computes tax independently on the base amounts, rounded to base
            ' decimals. It replaces the line-currency result in vTaxResult.
            target.vTaxResult = TaxEngine.CalculateInclusiveTax(target.BaseDeposit + target.BasePayment, _
                                                                target.TaxCode, target.BaseCurrencyDetails.Decimals)
            ' Converting the line-currency Tax to base can differ from the independent base
            ' calculation by rounding. Example: Tax 15.00 at BaseExchangeRate 0.8 is 18.75, while
            ' the base pass gives 18.74, so 0.01 is passed to AddTaxVariance. No variance is added
            ' when the base tax is zero.
            If target.vTaxResult.TotalTax <> 0 AndAlso Decimal.Subtract(Decimal.Round(target.Tax / target.BaseExchangeRate, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero), target.vTaxResult.TotalTax) <> 0 Then
              target.vTaxResult.AddTaxVariance(Decimal.Subtract(Decimal.Round(target.Tax / target.BaseExchangeRate, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero), target.vTaxResult.TotalTax))
            End If
            ' BaseTax takes whatever TotalTax reports after the optional variance, and this is the
            ' value saved as @Tax.
            target.LoadProperty(_BaseTaxProperty, target.vTaxResult.TotalTax)
          End If
        End Using
      End If
      Return True
    End Function

    ''' <summary>
    ''' Runs only in the None rule state, which means user edits, and not during fetch, create or
    ''' update checks.
    ''' </summary>
    Private Shared Function SingleValueOnly(ByVal target As CashbookLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If target.RuleState <> ValidationRuleState.None Then
        Return True
      End If

      If target.IsProcessed Then
        Return True
      End If

      Using target.BypassPropertyChecks
        If e.PropertyName = _DepositProperty.Name Then
          ' Entering a non-zero value on one side clears the other. Example: with Payment 50,
          ' entering Deposit 20 sets Payment to 0, so a line never keeps both.
          If target.Deposit <> 0 Then
            target.Payment = 0
          End If
        ElseIf e.PropertyName = _PaymentProperty.Name Then
          If target.Payment <> 0 Then
            target.Deposit = 0
          End If
        End If

        ' A 100 percent settlement discount means nothing is paid or received, so both amounts are
        ' forced to zero.
        If target.SettlementDiscount = 100L Then
          If target.Deposit <> 0 OrElse target.Payment <> 0 Then
            target.Deposit = 0
            target.Payment = 0
          End If
        End If

        Dim lineList As ICashbookTransactionLineList = TryCast(target.Parent, ICashbookTransactionLineList)
        If lineList IsNot Nothing AndAlso (lineList.IsSplitList AndAlso target.LineNo = 1 OrElse Not lineList.IsSplitList) Then
          ' Example: the root default is "DEP1", the root excludes group references on payments,
          ' and a payment line holds "DEP1"; the line's reference is blanked. In any other case, a
          ' blank reference is filled from the root default.
          If lineList.RootParent.DefaultGroupReference = target.GroupReference AndAlso
            lineList.RootParent.ExcludeGroupReferenceOnPayments AndAlso
            target.Payment <> 0 Then
            target.GroupReference = ""
          Else
            If String.IsNullOrEmpty(target.GroupReference) Then
              target.GroupReference = lineList.RootParent.DefaultGroupReference
            End If
          End If

        End If

        If target.AccountType <> CashbookTransactionLineType.SPLIT Then
          ' A non-split line with no amount cannot be EFT, and a positive payment cannot be a
          ' cheque. ProcessBankDeposit only uses Cheque for deposits.
          If target.Payment + target.Deposit = 0 Then
            target.EFT = False
          End If

          If target.Payment > 0 Then target.Cheque = False
        End If

      End Using

      ' Rechecking DiscountAmount recomputes the settlement percentage against the new amount.
      ' Rechecking TaxCode recomputes Tax and BaseTax.
      target.ValidationRules.CheckRules(_DiscountAmountProperty)
      target.ValidationRules.CheckRules(_TaxCodeProperty)
      Return True
    End Function

    ''' <summary>
    ''' Runs only for user edits (None state) on unprocessed lines. A percentage above 100 is capped
    ''' at 100, and 100 clears both amounts.
    ''' </summary>
    Private Shared Function SettlementDiscountUpdated(ByVal target As CashbookLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then
        Return True
      End If

      If target.RuleState <> ValidationRuleState.None Then
        Return True
      End If

      If e.PropertyName = _SettlementDiscountProperty.Name Then
        Using target.BypassPropertyChecks
          If target.SettlementDiscount > 100 Then target.SettlementDiscount = 100
          If target.SettlementDiscount = 100 Then
            target.Deposit = 0
            target.Payment = 0
          Else
            ' Amounts are net of discount, so the discount grosses the net back up. Example: net
            ' 95 at 5 percent gives 95 / 0.95 = 100, so DiscountAmount becomes 5. The
            ' DiscountAmount setter then rounds the result to currency decimals.
            target.DiscountAmount = ((target.Payment + target.Deposit) / ((100 - target.SettlementDiscount) / 100)) - (target.Payment + target.Deposit)
          End If
          If target.AccountType <> CashbookTransactionLineType.SPLIT Then
            If target.Payment + target.Deposit = 0 Then
              target.EFT = False
            End If
          End If
        End Using
      End If
      Return True
    End Function

    ''' <summary>
    ''' This is the inverse of SettlementDiscountUpdated. Unlike it, it also runs in the OnFetch
    ''' state. OnFetch does not load SettlementDiscount, so the fetch-time rule check derives the
    ''' percentage from the stored discount here.
    ''' </summary>
    Private Shared Function DiscountAmountUpdated(ByVal target As CashbookLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

      If target.RuleState <> ValidationRuleState.None AndAlso
                target.RuleState <> ValidationRuleState.OnFetch Then
        Return True
      End If

      If target.IsProcessed Then
        Return True
      End If

      If e.PropertyName = _DiscountAmountProperty.Name Then
        Using target.BypassPropertyChecks
          ' A negative discount is clamped to 0 before the percentage is derived.
          If target.DiscountAmount < 0 Then
            target.DiscountAmount = 0
          End If
          ' When nothing remains (net plus discount is 0), the percentage is 0, which avoids
          ' dividing by zero.
          If target.Deposit + target.Payment + target.DiscountAmount = 0 Then
            target.SettlementDiscount = 0
            Return True
          Else
            ' Example: net 95 with discount 5 gives 5 / 100 * 100 = 5 percent. A discount of 1 on
            ' net 2 gives 33.33 after the setter's rounding to 2 decimals.
            target.SettlementDiscount = (target.DiscountAmount / (target.Deposit + target.Payment + target.DiscountAmount)) * 100
          End If
        End Using
      End If

      Return True

    End Function

    Protected Shared Function GroupReferenceRequired(ByVal target As CashbookLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then
        Return True
      End If

      Using target.BypassPropertyChecks
        ' Only non-split deposit lines need a group reference. VB string equality treats Nothing
        ' as equal to String.Empty, so a missing reference fails the same way as an empty one.
        If target.AccountType <> CashbookTransactionLineType.SPLIT AndAlso
           target.Deposit <> 0 AndAlso
           target.GroupReference = String.Empty Then
          e.Description = "Group reference required for deposits"
          Return False
        End If
      End Using

      Return True
    End Function

    ''' <summary>
    ''' Attached to both bank-detail properties. CallByName reads whichever property triggered the
    ''' rule, so one function checks each field separately whenever EFT is set.
    ''' </summary>
    Protected Shared Function BankDetailsRequired(ByVal target As CashbookLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then
        Return True
      End If

      Using target.BypassPropertyChecks
        If target.AccountType <> CashbookTransactionLineType.SPLIT Then
          If target.EFT AndAlso
             String.IsNullOrEmpty(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get))) Then
            e.Description = "Bank details required for EFT"
            Return False
          End If
        End If
      End Using
      Return True
    End Function

    ''' <summary>
    ''' Reads the triggering property by name in the same way as BankDetailsRequired. It is attached
    ''' to ChequeNumber, so a cheque line needs a non-empty cheque number.
    ''' </summary>
    Protected Shared Function ChequeDetailsRequired(ByVal target As CashbookLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then
        Return True
      End If

      Using target.BypassPropertyChecks
        If target.AccountType <> CashbookTransactionLineType.SPLIT Then
          If target.Cheque AndAlso
             String.IsNullOrEmpty(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get))) Then
            e.Description = "Cheque details required"
            Return False
          End If
        End If
      End Using
      Return True
    End Function

    ''' <summary>
    ''' Split lines and processed lines pass. The description is trimmed first, so a value of spaces
    ''' only fails.
    ''' </summary>
    Private Shared Function DescriptionRequired(ByVal target As CashbookLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.AccountType = CashbookTransactionLineType.SPLIT Then
        Return True
      End If

      If target.IsProcessed Then
        Return True
      End If

      If String.IsNullOrEmpty(target.Description.Trim) Then
        e.Description = "Description requires a value"
        Return False
      End If
      Return True
    End Function

    ''' <summary>
    ''' A project is required only when projects are captured per line and the defaults force a
    ''' project. Any value below 1, including the default 0, then fails.
    ''' </summary>
    Private Shared Function ValidProject(ByVal target As CashbookLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.AccountType = CashbookTransactionLineType.SPLIT Then
        Return True
      End If
      If target.IsProcessed Then
        Return True
      End If

      If DefaultManager.GetManager.CB.ProjectLevel = TransactionLevelMethod.ByLine AndAlso
         DefaultManager.GetManager().CB.ForceProject AndAlso
         target.Project < 1 Then
        e.Description = "Project is required"
        Return False
      Else
        Return True
      End If
    End Function

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Disabling IEditableObject stops data binding from taking BeginEdit and CancelEdit snapshots
    ''' of each line.
    ''' </summary>
    Protected Sub New()
      MyBase.DisableIEditableObject = True
    End Sub


#End Region

#Region " Factory Methods "

#Region "Child Create"

    ''' <summary>
    ''' Assigns a temporary Id. When no date is given, it also fixes the exchange rate at 1 and uses
    ''' the system date; a supplied date leaves the exchange-rate fields unchanged. The OnFetch
    ''' check at the end runs the fetch-aware rules, while rules gated on the None state, such as
    ''' SingleValueOnly, return early.
    ''' </summary>
    Protected Sub Child_Create(Optional ByVal transactionDate As Date? = Nothing)

      Me.LoadProperty(_IdProperty, GetNextId)
      If transactionDate Is Nothing Then
        LoadProperty(_ExchangeRateIsFixedProperty, True)
        LoadProperty(_ExchangeRateProperty, 1D)
      End If
      If transactionDate IsNot Nothing Then
        Me.LoadProperty(_TransactionDateProperty, transactionDate.Value)
      Else
        Me.LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
      End If
      CheckRules(Validation.ValidationRuleState.OnFetch)
    End Sub

    ''' <summary>
    ''' The source line is not read; this overload behaves like a parameterless create.
    ''' </summary>
    Protected Sub Child_Create(ByVal source As ICashbookTransactionLine)
      Child_Create()
    End Sub

    ''' <summary>
    ''' The template's values are loaded without setters, so no rounding or rules run per field.
    ''' TaxMethod is always reset to Default rather than copied. The OnFetch check then runs the
    ''' fetch-aware rules over the copied values, and the group-reference rule is checked again by
    ''' name at the end.
    ''' </summary>
    Protected Sub Child_Create(ByVal templateLine As ICashbookLine, ByVal transactionDate As Date)
      ' Account is loaded before the base create and checked straight afterwards, so rules on
      ' Account see the template value.
      Me.LoadProperty(_AccountProperty, templateLine.Account)
      Child_Create(transactionDate)

      ValidationRules.CheckRules(_AccountProperty)

      LoadProperty(_ReferenceProperty, templateLine.Reference)
      LoadProperty(_DescriptionProperty, templateLine.Description)
      LoadProperty(_DepositProperty, templateLine.Deposit)
      LoadProperty(_PaymentProperty, templateLine.Payment)
      LoadProperty(_ProjectProperty, templateLine.Project)
      LoadProperty(_AnalysisCodeProperty, templateLine.AnalysisCode)

      LoadProperty(_SettlementDiscountProperty, templateLine.SettlementDiscount)
      LoadProperty(_DiscountAmountProperty, templateLine.DiscountAmount)
      LoadProperty(_TaxCodeProperty, templateLine.TaxCode)
      LoadProperty(_TaxProperty, templateLine.Tax)

      LoadProperty(_PresentedProperty, templateLine.Presented)
      LoadProperty(_PayeeProperty, templateLine.Payee)
      LoadProperty(_BankAccountAccountNumberProperty, templateLine.BankAccountAccountNumber)
      LoadProperty(_BankAccountBankBranchNumberProperty, templateLine.BankAccountBankBranchNumber)
      LoadProperty(_EFTProperty, templateLine.EFT)
      LoadProperty(_TaxMethodProperty, CashbookTaxMethod.Default)
      LoadProperty(_GroupReferenceProperty, templateLine.GroupReference)
      LoadProperty(_PrintableProperty, templateLine.Printable)
      LoadProperty(_CostCategoryProperty, templateLine.CostCategory)
      LoadProperty(_CostCentreProperty, templateLine.CostCentre)
      LoadProperty(_StageProperty, templateLine.Stage)
      LoadProperty(_ChargeProperty, templateLine.Charge)
      CheckRules(Validation.ValidationRuleState.OnFetch)

      ValidationRules.CheckRules(_GroupReferenceProperty.Name)

    End Sub

#End Region

#Region "Child Fetch"

    ''' <summary>
    ''' The account type comes from the caller, and it selects the column that fills Account:
    ''' AccountId, CustomerId, SupplierId or JobId. JC lines also load their job-costing ids and
    ''' charge.
    ''' </summary>
    Protected Sub OnFetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As CashbookTransactionLineType)
      With edr

        LoadProperty(_IdProperty, .GetInteger("CashbookLineId"))
        LoadProperty(_AccountTypeProperty, AccountType)
        Select Case AccountType
          Case CashbookTransactionLineType.GL
            LoadProperty(_AccountProperty, .GetInteger("AccountId"))
          Case CashbookTransactionLineType.DR
            LoadProperty(_AccountProperty, .GetInteger("CustomerId"))
          Case CashbookTransactionLineType.CR
            LoadProperty(_AccountProperty, .GetInteger("SupplierId"))
          Case CashbookTransactionLineType.JC
            LoadProperty(_AccountProperty, .GetInteger("JobId"))
            LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
            LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
            LoadProperty(_StageProperty, .GetInteger("StageId"))
            LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
        End Select

        LoadProperty(_PayeeProperty, .GetString("Payee"))
        LoadProperty(_GroupReferenceProperty, .GetString("GroupReference"))
        LoadProperty(_ReferenceProperty, .GetString("Reference"))
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        'This is easier to manipulate in the DB in the ex rate

        LoadProperty(_DepositProperty, .GetDecimal("ForeignDeposit"))
        LoadProperty(_PaymentProperty, .GetDecimal("ForeignPayment"))
        LoadProperty(_DiscountAmountProperty, .GetDecimal("ForeignDiscountAmount"))
        LoadProperty(_VoluntaryAmountProperty, .GetDecimal("ForeignVoluntaryAmount"))
        LoadProperty(_WithHoldingAmountProperty, .GetDecimal("ForeignWithHoldingAmount"))

        LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
        LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
        LoadProperty(_ExchangeRateProperty, .GetDecimal("ExchangeRate"))
        LoadProperty(_ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))
        LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
        LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
        LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
        LoadProperty(_PresentedProperty, .GetBoolean("Presented"))
        LoadProperty(_PrintableProperty, .GetBoolean("Printable"))
        LoadProperty(_EFTProperty, .GetBoolean("EFT"))
        LoadProperty(_BankAccountBankBranchNumberProperty, .GetString("BankBranchNumber"))
        LoadProperty(_BankAccountAccountNumberProperty, .GetString("BankAccountNumber"))
        LoadProperty(_BankAccountAccountNumberProperty, .GetString("BankAccountNumber"))
        LoadProperty(_CashProperty, .GetBoolean("Cash"))
        LoadProperty(_ChequeProperty, .GetBoolean("Cheque"))
        LoadProperty(_ChequeNumberProperty, .GetString("ChequeNumber"))
        LoadProperty(_TaxMethodProperty, .GetEnum(Of CashbookTaxMethod)("TaxMethod"))

        If (AccountType = CashbookTransactionLineType.DR OrElse AccountType = CashbookTransactionLineType.CR) Then
          If .GetBoolean("OffsetsExist") Then
            ' Offsets are fetched only for DR and CR lines flagged with OffsetsExist. They are
            ' keyed by Id, Account and TransactionDate, which is why those values are loaded
            ' earlier in this method.
            LoadProperty(_OffsetLinesProperty, CashbookLineOffsetList.GetList(Me.Id, Me.Account, If(AccountType = CashbookTransactionLineType.DR, PartyType.Customer, PartyType.Supplier), Me.TransactionDate))
          End If
        End If

        ' The check in the OnFetch state rebuilds Tax and BaseTax, derives SettlementDiscount from
        ' DiscountAmount and evaluates the outstanding warning for the loaded line.
        CheckRules(Validation.ValidationRuleState.OnFetch)


      End With
    End Sub

#End Region

#Region "Child Delete"

    ''' <summary>
    ''' Deletes the row by the line's Id through a stored procedure on the platform company
    ''' connection.
    ''' </summary>
    Protected Sub OnDeleteSelf(ByVal parent As Cashbook)
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = ctx.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[cb].[deleteCashbookLine]"

          With cmd
            .Parameters.AddWithValue("@CashbookLineId", Id)
            .ExecuteNonQuery()
          End With
        End Using
      End Using
    End Sub

#End Region

#Region "Child Update"

    Protected Sub OnInsertUpdate(ByVal parent As Cashbook, ByVal splitLine As CashbookLine, ByVal IsPosted As Boolean)

      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlCommand = ctx.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[cb].[mergeCashbookLine]"

          Dim param As SqlParameter

          With cmd.Parameters
            param = .AddWithValue("@CashbookLineId", Id)
            param.Direction = ParameterDirection.InputOutput

            .AddWithValue("@CashbookId", parent.Id)
            Select Case AccountType
              Case CashbookTransactionLineType.GL
                .AddWithValue("@AccountId", Me.Account)
              Case CashbookTransactionLineType.DR
                .AddWithValue("@CustomerId", Me.Account)
              Case CashbookTransactionLineType.CR
                .AddWithValue("@SupplierId", Me.Account)
              Case CashbookTransactionLineType.JC
                .AddWithValue("@JobId", Me.Account)
                .AddWithValue("@Charge", Me.Charge)
                .AddWithValue("@CostCategoryId", Me.CostCategory)
                .AddWithValue("@CostCentreId", Me.CostCentre)
                .AddWithValue("@StageId", Me.Stage)
            End Select

            ' A parent split line is referenced only when the given line is a CashbookLineSplit;
            ' otherwise no split id is sent.
            If splitLine IsNot Nothing AndAlso
               TypeOf splitLine Is CashbookLineSplit Then
              .AddWithValue("@SplitLineId", splitLine.Id)
            End If
            ' LineNo, TransactionDate and GroupReference go through their getters, so a split
            ' child stores the date and group reference inherited from its split, not its own
            ' stored values.
            .AddWithValue("@LineNo", LineNo)
            .AddWithValue("@TransactionDate", TransactionDate)
            .AddWithValue("@GroupReference", GroupReference)
            .AddWithValue("@Reference", Reference)
            .AddWithValue("@Description", Description)
            ' Both views are saved: the base amounts (line amounts divided by BaseExchangeRate)
            ' and the raw line-currency amounts. OnFetch reads back only the Foreign* columns.
            .AddWithValue("@Deposit", BaseDeposit)
            .AddWithValue("@Payment", BasePayment)
            .AddWithValue("@VoluntaryAmount", BaseVoluntaryAmount)
            .AddWithValue("@WithHoldingAmount", BaseWithHoldingAmount)
            .AddWithValue("@DiscountAmount", BaseDiscountAmount)
            .AddWithValue("@TaxCodeId", TaxCode)
            .AddWithValue("@Tax", BaseTax)
            .AddWithValue("@ForeignDeposit", Deposit)
            .AddWithValue("@ForeignPayment", Payment)
            .AddWithValue("@ForeignVoluntaryAmount", VoluntaryAmount)
            .AddWithValue("@ForeignWithHoldingAmount", WithHoldingAmount)
            .AddWithValue("@ForeignDiscountAmount", DiscountAmount)
            .AddWithValue("@ForeignTax", Tax)
            ' if our account is GL then make sure we follow the lcy here
            If TypeOf Me Is CashbookLineGL Then
              Dim accountBankDetails As GeneralLedger.BankAccountDetailInfo = DetailInfoCache.GetCache.GetObject(Of GeneralLedger.BankAccountDetailInfo)(Account)
              ' For a GL line whose account is a bank account in the same currency as the
              ' cashbook's bank, the line currency is saved. Otherwise the cashbook bank's
              ' currency is saved.
              .AddWithValue("@CurrencyId", If(accountBankDetails.IsValid AndAlso accountBankDetails.Currency.Id = BankAccountDetails.Currency.Id, CurrencyDetails.Id, BankAccountDetails.Currency.Id))
            Else
              .AddWithValue("@CurrencyId", CurrencyDetails.Id)
            End If
            .AddWithValue("@ExchangeRateIsFixed", ExchangeRateIsFixed)
            .AddWithValue("@ExchangeRate", ExchangeRate)
            .AddWithValue("@ProjectId", Project)
            .AddWithValue("@AnalysisCodeId", AnalysisCode)
            .AddWithValue("@Presented", Presented)
            .AddWithValue("@Printable", Printable)
            .AddWithValue("@EFT", EFT)
            .AddWithValue("@BankBranchNumber", BankAccountBankBranchNumber)
            .AddWithValue("@BankAccountNumber", BankAccountAccountNumber)
            .AddWithValue("@Payee", Payee)
            .AddWithValue("@Cash", Cash)
            .AddWithValue("@Cheque", Cheque)
            .AddWithValue("@ChequeNumber", ChequeNumber)
            .AddWithValue("@TaxMethod", TaxMethod)
            .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

            cmd.ExecuteNonQuery()

            ' The returned key replaces the temporary GetNextId value, and this must happen before
            ' the children are updated.
            If IsNew Then
              Me.LoadProperty(_IdProperty, Convert.ToInt32(param.Value))
            End If

            ' Children are saved after the line itself, so they see the key assigned by the
            ' database. The bank transfer and bank deposit records are written afterwards.
            FieldManager.UpdateChildren(parent, Me, IsPosted)

            ProcessBankTransfer(parent, IsPosted)
            ProcessBankDeposit(parent, IsPosted)
          End With
        End Using
      End Using

    End Sub

    Private Sub ProcessBankTransfer(ByVal parent As Cashbook, ByVal IsPosted As Boolean)

      ' A transfer record is written only for posted, non-split EFT lines with a non-zero Payment
      ' minus Deposit. A line with both amounts at 0 writes nothing. The amounts sent are in line
      ' currency.
      If IsPosted AndAlso
         AccountType <> CashbookTransactionLineType.SPLIT AndAlso
         EFT AndAlso (Payment - Deposit) <> 0 Then
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
          Using cmd As SqlCommand = ctx.Connection.CreateCommand()

            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "[cb].[addBankTransferLine]"

            With cmd.Parameters
              .AddWithValue("@CashbookLineId", Id)
              .AddWithValue("@BankAccountId", parent.BankAccount)
              .AddWithValue("@TransactionDate", TransactionDate)
              .AddWithValue("@TransactionReference", Reference)
              .AddWithValue("@PayeeReference", PayeeReference)
              .AddWithValue("@Payee", Payee)
              .AddWithValue("@Description", Description)
              .AddWithValue("@Payment", Payment)
              .AddWithValue("@Deposit", Deposit)
              .AddWithValue("@WithHoldingAmount", WithHoldingAmount)
              .AddWithValue("@BankBranchNumber", BankAccountBankBranchNumber)
              .AddWithValue("@AccountNumber", BankAccountAccountNumber)
            End With

            cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
            cmd.ExecuteNonQuery()

          End Using
        End Using
      End If
    End Sub

    Private Sub ProcessBankDeposit(ByVal parent As Cashbook, ByVal IsPosted As Boolean)

      ' A deposit record is written only for posted, non-split cash or cheque lines with a
      ' non-zero deposit. Bank details and the cheque number are sent only for cheques, and empty
      ' strings otherwise.
      If IsPosted AndAlso
         AccountType <> CashbookTransactionLineType.SPLIT Then
        If Cheque OrElse Cash Then

          If Deposit <> 0 Then
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
              Using cmd As SqlCommand = ctx.Connection.CreateCommand()

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[cb].[addBankDepositLine]"

                With cmd.Parameters
                  .AddWithValue("@BankAccountId", parent.BankAccount)
                  .AddWithValue("@TransactionDate", TransactionDate)
                  .AddWithValue("@TransactionReference", Reference)
                  .AddWithValue("@Payee", Payee)
                  .AddWithValue("@Cash", Cash)
                  .AddWithValue("@Cheque", Cheque)
                  .AddWithValue("@Description", Description)
                  .AddWithValue("@Amount", Deposit)
                  .AddWithValue("@BankBranchNumber", If(Cheque, BankAccountBankBranchNumber, String.Empty))
                  .AddWithValue("@AccountNumber", If(Cheque, BankAccountAccountNumber, String.Empty))
                  .AddWithValue("@ChequeNumber", If(Cheque, ChequeNumber, String.Empty))
                  .AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                End With

                cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                cmd.ExecuteNonQuery()

              End Using
            End Using
          End If
        End If
      End If
    End Sub

#End Region

#End Region
#Region "Implements ITaxTransactionLine"

    ''' <summary>
    ''' Each tax interface gets a new list filled by its own hook. In this class the hooks add
    ''' nothing, so the lists are empty unless a subclass overrides them.
    ''' </summary>
    Private ReadOnly Property TaxPostings As IEnumerable(Of Core.Transaction.IPostTaxTransactionLine) Implements Core.Transaction.ITaxTransactionLine.TaxPostings
      Get
        Dim list = New List(Of Core.Transaction.IPostTaxTransactionLine)
        AddTaxPostings(list)
        Return list
      End Get
    End Property

    Private ReadOnly Property TaxPostings2 As IEnumerable(Of Core.Transaction.IPostTaxTransactionLine) Implements Core.Transaction.ICashTaxTransactionLine.TaxPostings
      Get
        Dim list = New List(Of Core.Transaction.IPostTaxTransactionLine)
        AddCashTaxPostings(list)
        Return list
      End Get
    End Property

    Private ReadOnly Property TaxPostings3 As IEnumerable(Of Core.Transaction.IPostTaxTransactionLine) Implements Core.Transaction.IDiscountTaxTransactionLine.TaxPostings
      Get
        Dim list = New List(Of Core.Transaction.IPostTaxTransactionLine)
        AddDiscountTaxPostings(list)
        Return list
      End Get
    End Property
#End Region

#Region "ICloneAsNew"

    Public ReadOnly Property IsProcessable As Boolean Implements Core.Transaction.IProcessable.IsProcessable
      Get
        ' Delegates to the root cashbook. The cast and the dereference assume the line is attached
        ' to a line list that has a root.
        Dim x As Core.Transaction.IProcessable = CType(Parent, ICashbookTransactionLineList).RootParent
        Return x.IsProcessable
      End Get
    End Property


    ''' <summary>
    ''' False for a detached line. Nearly every rule checks this first and passes as soon as the
    ''' root cashbook is processed.
    ''' </summary>
    Public ReadOnly Property IsProcessed As Boolean Implements Core.Transaction.IProcessable.IsProcessed
      Get
        If Parent IsNot Nothing AndAlso CType(Parent, ICashbookTransactionLineList).RootParent IsNot Nothing Then
          Return CType(Parent, ICashbookTransactionLineList).RootParent.IsProcessed
        End If
        Return False
      End Get
    End Property


    Private Sub CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew

      ' After cloning, the line is marked new so that a save inserts a row, and it receives a
      ' fresh temporary Id.
      MarkNew()

      SetProperty(_IdProperty, GetNextId)

      LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
      ' When the root offsets by transaction, the amounts are zeroed, because the copied offsets
      ' are dropped just below.
      If Parent IsNot Nothing AndAlso CType(Parent, CashbookLineList).RootParent.OffsetMethod = OffsetMethod.ByTransaction Then
        LoadProperty(_DepositProperty, 0D)
        LoadProperty(_PaymentProperty, 0D)
      End If
      ' Clearing the offsets makes OffsetsLoaded False for the clone.
      LoadProperty(_OffsetLinesProperty, Nothing)

    End Sub
#End Region

  End Class

End Namespace
