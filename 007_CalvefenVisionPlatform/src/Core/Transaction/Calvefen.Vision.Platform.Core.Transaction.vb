' Declares the interfaces that transaction objects implement so ledger posting can read them in
' one shape per ledger: bank, inventory, general ledger, creditors, debtors and fixed assets. Each
' line shape carries its own account key, date, references, debit, credit and TransactionType.
' Container interfaces expose sequences of those lines, so one transaction line can feed zero or
' many postings, and inventory containers can nest through IMFTransactionLine. Further interfaces
' add foreign-exchange rates, tax posting lists, job offset quantities and overloaded rule
' checking.
Imports System.Collections.Generic
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Core.Transaction

	#Region " ICheckRules "

	''' <summary>
	''' Inherit this on any objects that implement business rules.
	''' Is used to stop applying duplicate rules when that object is a child of another.
	''' E.G. PurchaseOrderHeader is a child of the Purchase Order object and is exposed on its public interface.
	''' </summary>
	''' <remarks>
	''' </remarks>
	Public Interface ICheckRules
		''' <summary>
		''' The overloads let a caller narrow a rule run to one property, given as a CSLA
		''' IPropertyInfo or by name, to one ValidationRuleState, or to both together. The
		''' parameterless form takes no filter.
		''' </summary>
		Sub CheckRules()
		Sub CheckRules(ByVal state As Validation.ValidationRuleState)
		Sub CheckRules(ByVal propertyInfo As Csla.Core.IPropertyInfo)
		Sub CheckRules(ByVal propertyName As String)
		Sub CheckRules(ByVal state As Validation.ValidationRuleState, ByVal propertyName As String)
		Sub CheckRules(ByVal state As Validation.ValidationRuleState, ByVal propertyInfo As Csla.Core.IPropertyInfo)
	End Interface

	#End Region

	#Region " IJobOffset "

	''' <summary>
	''' Id and TransactionId identify the offset and are read-only. Quantity is the only value
	''' callers can set.
	''' </summary>
	Public Interface IJobOffset
		ReadOnly Property Id As Integer
		ReadOnly Property TransactionId As Integer
		Property Quantity As Decimal
	End Interface

	#End Region

	#Region " IForeignExchange "

	'Is used to add Foreign exchange transactionline capability.
	Public Interface IForeignExchange

		''' <summary>
		''' Only ExchangeRate and ExchangeRateIsFixed are writable. Whether foreign exchange applies
		''' and how the currency details are oriented are reported by the implementer.
		''' </summary>
		ReadOnly Property UseForeignExchange As Boolean
		ReadOnly Property CurrencyDetailsInverted As Boolean
		Property ExchangeRate() As Decimal
		Property ExchangeRateIsFixed() As Boolean
		ReadOnly Property CurrencyDetails() As Calvefen.Vision.Platform.Common.CurrencyDetailInfo

	End Interface

	#End Region

	#Region " IPostBKTransactionLine "

	''' <summary>
	''' ParentSourceId is paired with ParentSourceTransactionType, so a bank line can point back to
	''' a parent of a different transaction type than its own. Debit and Credit are separate values
	''' rather than one signed amount.
	''' </summary>
	Public Interface IPostBKTransactionLine
		ReadOnly Property SourceId() As Integer
		ReadOnly Property ParentSourceId() As Integer
		ReadOnly Property ParentSourceTransactionType As Enumerations.TransactionType
		ReadOnly Property BankAccount() As Integer
		ReadOnly Property TransactionDate() As Date
		ReadOnly Property Reference() As String
		ReadOnly Property GroupReference() As String
		ReadOnly Property Description() As String
		ReadOnly Property Debit() As Decimal
		ReadOnly Property Credit() As Decimal
		ReadOnly Property TransactionType() As Enumerations.TransactionType
		ReadOnly Property Presented() As Boolean

	End Interface

	#End Region

	#Region " ITaxTransactionLine "

	''' <summary>
	''' Has the same single TaxPostings member as ICashTaxTransactionLine, so code that consumes tax
	''' postings reads discount and cash lines the same way.
	''' </summary>
	Public Interface IDiscountTaxTransactionLine
		ReadOnly Property TaxPostings As IEnumerable(Of IPostTaxTransactionLine)
	End Interface

	#End Region

	#Region " ICashTaxTransactionLine "
	''' <summary>
	''' Represents a cash tax transaction line.
	''' </summary>
	Public Interface ICashTaxTransactionLine
		''' <summary>
		''' Gets the tax postings.
		''' </summary>
		ReadOnly Property TaxPostings As IEnumerable(Of IPostTaxTransactionLine)
	End Interface

	#End Region

	#Region " IPostICTransactionLine "

	''' <summary>
	''' Money and stock movement are reported separately. Debit and Credit give value, DebitStock
	''' and CreditStock give stock value, and QuantityIn and QuantityOut give units. Product and
	''' Location are integer keys, not objects.
	''' </summary>
	Public Interface IPostICTransactionLine
		ReadOnly Property SourceId As Integer
		ReadOnly Property MaterialId As Integer
		ReadOnly Property Product As Integer
		ReadOnly Property Location As Integer
		ReadOnly Property TransactionDate As DateTime
		ReadOnly Property Reference As String
		ReadOnly Property ExternalReference As String
		ReadOnly Property Description As String
		ReadOnly Property Debit() As Decimal
		ReadOnly Property Credit() As Decimal
		ReadOnly Property DebitStock() As Decimal
		ReadOnly Property CreditStock() As Decimal
		ReadOnly Property QuantityIn() As Decimal
		ReadOnly Property QuantityOut() As Decimal
		ReadOnly Property TransactionType() As Enumerations.TransactionType

	End Interface

	#End Region

	#Region " IPostICComponentTransactionLine "

	''' <summary>
	''' Adds ItemType, which uses ComponentItemType to tell normal items apart from labour items and
	''' overhead costs.
	''' </summary>
	Public Interface IPostICComponentTransactionLine : Inherits IPostICTransactionLine
		ReadOnly Property ItemType() As ComponentItemType
	End Interface

	#End Region

	#Region " IPostGLTransactionLine "

	''' <summary>
	''' Account and Project are integer keys. A general ledger line has no source or parent id,
	''' unlike the bank, creditor and debtor lines.
	''' </summary>
	Public Interface IPostGLTransactionLine
		ReadOnly Property Account() As Integer
		ReadOnly Property Debit() As Decimal
		ReadOnly Property Credit() As Decimal
		ReadOnly Property Description() As String
		ReadOnly Property Reference() As String
		ReadOnly Property TransactionDate() As Date
		ReadOnly Property Project() As Integer
		ReadOnly Property ExternalReference As String
		ReadOnly Property TransactionType() As Enumerations.TransactionType
	End Interface

	#End Region

	#Region " IPostCRTransactionLine "

	''' <summary>
	''' Each amount is held in local currency and again in foreign currency, with Currency,
	''' ExchangeRate and ExchangeRateIsFixed alongside. UnRealisedGain and UnRealisedLoss are
	''' separate values. Offsets and OffsetAdjustments list the allocations against this line.
	''' </summary>
	Public Interface IPostCRTransactionLine
		ReadOnly Property SourceId As Integer
		ReadOnly Property ParentSourceId As Integer
		ReadOnly Property ParentSourceTransactionType As Enumerations.TransactionType
		ReadOnly Property Supplier As Integer
		ReadOnly Property TransactionDate() As Date
		ReadOnly Property AgingDate As DateTime
		ReadOnly Property Reference() As String
		ReadOnly Property ExternalReference() As String
		ReadOnly Property Description() As String
		ReadOnly Property Debit() As Decimal
		ReadOnly Property Credit() As Decimal
		ReadOnly Property Outstanding() As Decimal
		ReadOnly Property ForeignDebit() As Decimal
		ReadOnly Property ForeignCredit() As Decimal
		ReadOnly Property ForeignOutstanding() As Decimal
		ReadOnly Property Currency() As Integer
		ReadOnly Property ExchangeRateIsFixed() As Boolean
		ReadOnly Property ExchangeRate() As Decimal
		''' <summary>
		''' Resulting GL value
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		ReadOnly Property UnRealisedGain() As Decimal
		''' <summary>
		''' Resulting GL value
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		ReadOnly Property UnRealisedLoss() As Decimal
		ReadOnly Property TransactionType() As Enumerations.TransactionType
		ReadOnly Property Offsets As IEnumerable(Of ITransactionOffset)
        ReadOnly Property OffsetAdjustments As IEnumerable(Of ITransactionOffsetAdjustment)

    End Interface

    #End Region

    #Region " IPostDRTransactionLine "

    ''' <summary>
    ''' Has the same members as IPostCRTransactionLine except that Customer replaces Supplier.
    ''' Posting code written for one ledger can follow the other if the two lists stay matched.
    ''' </summary>
    Public Interface IPostDRTransactionLine
		ReadOnly Property SourceId As Integer
		ReadOnly Property ParentSourceId As Integer
		ReadOnly Property ParentSourceTransactionType As Enumerations.TransactionType
		ReadOnly Property Customer As Integer
		ReadOnly Property TransactionDate() As Date
		ReadOnly Property AgingDate As DateTime
		ReadOnly Property Reference() As String
		ReadOnly Property ExternalReference() As String
		ReadOnly Property Description() As String
		ReadOnly Property Debit() As Decimal
		ReadOnly Property Credit() As Decimal
		ReadOnly Property Outstanding() As Decimal
		ReadOnly Property ForeignDebit() As Decimal
		ReadOnly Property ForeignCredit() As Decimal
		ReadOnly Property ForeignOutstanding() As Decimal
		ReadOnly Property Currency() As Integer
		ReadOnly Property ExchangeRateIsFixed() As Boolean
		ReadOnly Property ExchangeRate() As Decimal
		''' <summary>
		''' Resulting GL Value
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		ReadOnly Property UnRealisedGain() As Decimal
		''' <summary>
		''' Resulting GL Value
		''' </summary>
		''' <value></value>
		''' <returns></returns>
		''' <remarks></remarks>
		ReadOnly Property UnRealisedLoss() As Decimal
		ReadOnly Property TransactionType() As Enumerations.TransactionType
		ReadOnly Property Offsets As IEnumerable(Of ITransactionOffset)
        ReadOnly Property OffsetAdjustments As IEnumerable(Of ITransactionOffsetAdjustment)

    End Interface

    #End Region

    #Region " IMFTransactionLine "
    ''' <summary>
    ''' Inherits IICTransactionLine and adds InventoryLines, whose items are IICTransactionLine too.
    ''' A manufacture line therefore exposes its own inventory postings plus a nested set of lines,
    ''' each with its own postings.
    ''' </summary>
    Public Interface IMFTransactionLine : Inherits IICTransactionLine
        ReadOnly Property InventoryLines As IEnumerable(Of IICTransactionLine)
    End Interface

    #End Region

    #Region " IICTransactionLine "

    ''' <summary>
    ''' A single transaction line returns a sequence of inventory postings, so it may post to
    ''' several products or locations, or to none.
    ''' </summary>
    Public Interface IICTransactionLine

        ReadOnly Property InventoryPosting As IEnumerable(Of IPostICTransactionLine)

    End Interface

    #End Region

    #Region " IPostFATransactionLine "
    ''' <summary>
    ''' Fixed asset lines carry the asset and depreciation book as integer keys.
    ''' FixedAssetPostingMethod is declared here as Integer rather than as the enumeration of the
    ''' same name.
    ''' </summary>
    Public Interface IPostFATransactionLine
        ReadOnly Property FixedAsset() As Integer
        ReadOnly Property DepreciationBook() As Integer
        ReadOnly Property FixedAssetPostingMethod() As Integer
        ReadOnly Property TransactionDate() As Date
        ReadOnly Property Reference() As String
        ReadOnly Property ExternalReference() As String
        ReadOnly Property Description() As String
        ReadOnly Property Debit() As Decimal
        ReadOnly Property Credit() As Decimal

        ''' <summary>
        ''' This is used to restore the Historic DepreciationValue for a line.
        ''' </summary>
        ReadOnly Property SourceId As Integer

        ReadOnly Property TransactionType() As Enumerations.TransactionType

    End Interface

#End Region


End Namespace
