' Contract for one cashbook line: an account of a given line type, references and payee, deposit
' or payment with tax, discount and totals, bank details and cash or cheque flags, plus project,
' analysis, stage and cost allocation ids. Each main amount also appears with a Base and a Real
' prefix, all read-only, next to currency and exchange-rate properties.
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Cashbook.Transaction
  Public Interface ICashbookLine

    ReadOnly Property Id() As Integer

    Property AccountType() As CashbookTransactionLineType
    Property Account() As Integer
    Property GroupReference() As String
    Property Reference() As String
    Property Description() As String
    Property Payee() As String
    Property Deposit() As Decimal
    Property Payment() As Decimal
    Property Project() As Integer
    Property AnalysisCode() As Integer
    Property SettlementDiscount() As Decimal
    Property DiscountAmount() As Decimal
    Property EFT() As Boolean
    Property BankAccountBankBranchNumber() As String
    Property BankAccountAccountNumber() As String

    ''' <summary>
    ''' Only TaxCode is settable here; Tax, Total and NetTotal are read-only, so through this
    ''' interface tax changes only by choosing a code.
    ''' </summary>
    Property TaxCode() As Integer
    ReadOnly Property Tax() As Decimal
    ReadOnly Property Total() As Decimal

    ReadOnly Property NetTotal() As Decimal

    ReadOnly Property TransactionType() As TransactionType
    Property Presented() As Boolean
    Property Printable() As Boolean
    ReadOnly Property LineNo() As Integer

    ''' <summary>
    ''' SplitLines has the same ICashbookLineList type as ICashbook.Lines, so a line can own a
    ''' nested list of lines.
    ''' </summary>
    ReadOnly Property SplitLines() As ICashbookLineList

    ReadOnly Property Outstanding() As Decimal
    ReadOnly Property CurrencyCode() As String
    ReadOnly Property CurrencyDescription() As String

    ReadOnly Property BaseDeposit() As Decimal
    ReadOnly Property BasePayment() As Decimal
    ReadOnly Property BaseDiscountAmount() As Decimal
    ReadOnly Property BaseTax() As Decimal
    ReadOnly Property BaseTotal() As Decimal
    ReadOnly Property BaseNetTotal() As Decimal
    ReadOnly Property BaseVoluntaryAmount() As Decimal
    ReadOnly Property BaseWithHoldingAmount() As Decimal

    ReadOnly Property RealDeposit() As Decimal
    ReadOnly Property RealPayment() As Decimal
    ReadOnly Property RealDiscountAmount() As Decimal
    ReadOnly Property RealTax() As Decimal
    ReadOnly Property RealTotal() As Decimal
    ReadOnly Property RealNetTotal() As Decimal
    ReadOnly Property RealVoluntaryAmount() As Decimal
    ReadOnly Property RealWithHoldingAmount() As Decimal

    Function GetClonedForeignExchangeObject() As ForeignExchange

    Overloads Sub RunLineValidationRefreshRules()

    Property Cash() As Boolean
    Property Cheque() As Boolean
    Property ChequeNumber() As String
    Property Charge As Decimal
    Property Stage As Integer
    Property CostCentre As Integer
    Property CostCategory As Integer

    Sub UpdateParentProperties()

    ReadOnly Property CurrencyDetails() As Common.CurrencyDetailInfo
    ReadOnly Property UseForeignExchange() As Boolean
    ''' <summary>
    ''' ExchangeRate and ExchangeRateIsFixed are settable on the line, while UseForeignExchange is
    ''' read-only.
    ''' </summary>
    Property ExchangeRateIsFixed() As Boolean
    Property ExchangeRate() As Decimal
  End Interface
End Namespace
