' Defines a purchase document on top of ITransaction. It holds header fields, three supplier roles
' each with its own detail info, currency and exchange rate, landed cost and totals, lines through
' IPurchaseTransactionLineList, and extended properties for the header and the lines. Its methods
' bring content in from source documents, templates, barcodes and structured products. They also
' keep lines in step with header changes such as supplier, empty locations, delivery dates,
' discount and costs.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Common

Namespace Creditors.Transaction

	Public Interface IPurchaseTransaction
		Inherits ITransaction

#Region " Properties "

		Property TransactionNumber() As String

		''' <summary>
		''' Supplier, OrderSupplier and InvoiceSupplier are three separate Integer ids. Each is
		''' matched by its own SupplierDetailInfo property further down.
		''' </summary>
		Property Supplier() As Integer
		Property OrderSupplier() As Integer

		Property InvoiceSupplier() As Integer

		Property Reference() As String
		Property TransactionDate() As Date

		Property DeliveryDate() As Date
		Property AgingDate() As Date

		Property AnalysisCode() As Integer
		Property Project() As Integer
		Property Location() As Integer
		Property Notes() As String

		''' <summary>
		''' The fixed flag and the rate are both settable and can be assigned independently of each
		''' other.
		''' </summary>
		Property ExchangeRateIsFixed() As Boolean
		Property ExchangeRate() As Decimal
		Property DeliveryInstructions() As String
		Property DeliveryMethod() As Integer

		Property OrderNumber() As String
		Property OrderReference() As String

		ReadOnly Property SupplierDetails() As SupplierDetailInfo
		ReadOnly Property OrderSupplierDetails() As SupplierDetailInfo
		ReadOnly Property InvoiceSupplierDetails() As SupplierDetailInfo

		ReadOnly Property PhysicalAddress() As String
		ReadOnly Property PostalAddress() As String

		Property PriceEntryMode() As TransactionPriceMode

#End Region

#Region " Methods "

		Function GetShortTransactionName() As String
		Function IsSupplierValid() As Boolean
		Function GetClonedForeignExchangeObject() As ForeignExchange

		''' <summary>
		''' This is used by purchase order screens
		''' </summary>
		Sub AddSourceDocument(ByVal documents As System.Collections.Generic.List(Of TransactionFinderInfo))
        ''' <summary>
        ''' When method used to import purchase order on purchse invoice
        ''' </summary>
        ''' <param name="SourceId">Transaction Id from table PurchaseOrder.. for permamnat purchase orders, from table PurchaseOrderBase for temporary ones</param>
        ''' <param name="SourceTransactionType">Can be either PurchaseOrder->PurchaseOrderBase or InternalCommunication->PurchaseOrderScratchPad</param>
		Sub AddSourceDocument(ByVal SourceId As Integer, ByVal SourceTransactionType As TransactionType)
		''' <summary>
		''' Takes only a template id. Line building from the template happens behind this single
		''' call.
		''' </summary>
		Sub AddTemplateDocument(ByVal templateId As Integer)
		''' <summary>
		''' Takes a barcode string and returns a purchase line, so the caller can keep working on
		''' that line directly.
		''' </summary>
		Function AddICLine(ByVal barcode As String) As IPurchaseTransactionLine
		''' <summary>
		''' Keyed by an Int32 index, whereas RemoveBlankSPLines below is keyed by a structured
		''' product id. The two calls do not take the same kind of argument.
		''' </summary>
		Sub AddSPLines(ByVal index As Int32)
		Sub RemoveBlankSPLines(ByVal structuredProductId As Integer)
		''' <summary>
		''' The caller passes in the line to update; the method does not look the line up itself.
		''' </summary>
		Sub UpdateNewLineValues(ByVal NewLine As IPurchaseTransactionLine)
#End Region

#Region " Lines "

		ReadOnly Property TransactionLines() As IPurchaseTransactionLineList

#End Region

		''' <summary>
		''' These read-only members report the source document state around AddSourceDocument.
		''' AllowedSourceTransactionTypes returns a List of TransactionType values.
		''' </summary>
		ReadOnly Property HasSourceDocument() As Boolean
		ReadOnly Property CanAddSourceDocument() As Boolean
		ReadOnly Property HasOrder() As Boolean
		ReadOnly Property AllowedSourceTransactionTypes() As System.Collections.Generic.List(Of TransactionType)
		ReadOnly Property CurrencyDetails() As CurrencyDetailInfo

#Region " Extended Properties "

		ReadOnly Property ExtendedProperties() As ExtendedPropertyList
		ReadOnly Property LinesExtendedProperties() As ExtendedPropertyTemplateItemInfoList

#End Region

#Region " Totals "

		''' <summary>
		''' Landed cost has a settable method, amount and foreign-currency flag, while
		''' BaseLandedCost below is read-only.
		''' </summary>
		Property LandedCostMethod() As LandedCostCalculationMethod
		Property LandedCost() As Decimal
		Property UseForeignCurrencyLandedCost() As Boolean

		ReadOnly Property BaseLandedCost() As Decimal
		ReadOnly Property TotalWeight() As Mass
		ReadOnly Property TotalVolume() As Volume

		''' <summary>
		''' Total, BaseTotal and BaseTax have no setters, so callers cannot assign them through this
		''' interface.
		''' </summary>
		ReadOnly Property Total() As Decimal
		ReadOnly Property BaseTotal() As Decimal
		ReadOnly Property BaseTax() As Decimal

		ReadOnly Property ValidationOverridden() As Boolean

#End Region

#Region " New Behaviour "

		''' <summary>
		''' Settable header discount. UpdateLineDiscountValues below is a separate call from this
		''' setter.
		''' </summary>
		Property DiscountPercentage() As Decimal

		Sub UpdateAllEmptyLocations()
		Sub RefreshCosts()
		Sub UpdateAllDeliveryDates()
		Sub UpdateLineDiscountValues()

		''' <summary>
		''' IsOrderAutomatic can be set, while UseOrderAutomaticNumbering is read-only.
		''' </summary>
		Property IsOrderAutomatic() As Boolean
		ReadOnly Property UseOrderAutomaticNumbering() As Boolean
		Sub CheckLineRules()
		''' <summary>
		''' The refreshCosts argument lets the caller decide, per call, whether costs are refreshed
		''' with the supplier change. CanChangeSupplier is a separate query that a caller can test
		''' first.
		''' </summary>
		Sub ChangeSupplier(supplier As Integer, refreshCosts As Boolean)
		Function CanChangeSupplier() As Boolean
#End Region

	End Interface

End Namespace
