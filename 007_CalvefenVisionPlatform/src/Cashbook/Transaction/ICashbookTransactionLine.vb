' A cashbook line that is also a transaction line, adding a transaction date, voluntary and
' withholding amounts, a tax method and its offset lines. Each Add...Postings method takes a
' caller-supplied list for one ledger: general ledger, bank, debtors, creditors, job ledger or
' tax.
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common

Namespace Cashbook.Transaction
  Public Interface ICashbookTransactionLine
    Inherits ITransactionLine
    Inherits ICashbookLine

    Property TransactionDate() As Date
    Property VoluntaryAmount() As Decimal
    Property WithHoldingAmount() As Decimal
    ReadOnly Property OffsetsLoaded() As Boolean
    ReadOnly Property TaxMethod() As CashbookTaxMethod
    ReadOnly Property OffsetLines() As CashbookLineOffsetList

    Overloads Sub AddGeneralLedgerPostings(autoPostings As AutoPostingList, Postings As List(Of IPostGLTransactionLine))
    Overloads Sub AddBankPostings(Postings As List(Of IPostBKTransactionLine))
    Overloads Sub AddDebtorPostings(Postings As List(Of IPostDRTransactionLine))
    Overloads Sub AddCreditorPostings(Postings As List(Of IPostCRTransactionLine))
    Overloads Sub AddJobLedgerPostings(Postings As List(Of IPostJCTransactionLine))
    Overloads Sub AddTaxPostings(Postings As List(Of IPostTaxTransactionLine))
    ''' <summary>
    ''' Tax postings come in three kinds, ordinary, cash and discount, all using the
    ''' IPostTaxTransactionLine list type.
    ''' </summary>
    Overloads Sub AddCashTaxPostings(Postings As List(Of IPostTaxTransactionLine))
    Overloads Sub AddDiscountTaxPostings(Postings As List(Of IPostTaxTransactionLine))

    ''' <summary>
    ''' previousLineAdded and Lines are ByRef, so the implementation can replace the caller's
    ''' references; the copy flags and DefaultGroupReference match the ICashbookTransaction settings
    ''' of the same names.
    ''' </summary>
    Overloads Sub TemplatePopulateLineData(line As CashbookTemplateLine, ByRef previousLineAdded As CashbookLine,
                                           ByRef Lines As CashbookLineList, SelectedTransactionDate As DateTime,
                                           CopyPreviousLinesDescription As Boolean, DefaultGroupReference As String,
                                           CopyPreviousLinesReference As Boolean, Defaults As DefaultManager)

  End Interface
End Namespace
