' Defines one line of a purchase document on top of ITransactionLine. It carries line type,
' accounts, analysis, source document and order links, unit of measure, quantities in line and
' base units, and exclusive and inclusive costs with discount and tax. It also has base currency
' figures, landed cost, job cost fields and tracking cleanup. IPurchaseTransactionLineList,
' declared beside it, exposes the owning document and creates new lines by type.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Core.ExtendedProperties

Namespace Creditors.Transaction

    Public Interface IPurchaseTransactionLine
        Inherits ITransactionLine

        ReadOnly Property Id() As Integer

        Property AccountType() As PurchaseLineType

        Property Account() As Integer
        Property Account2() As Integer

        Property Description() As String
        Property Project() As Integer
        Property AnalysisCode() As Integer
        Property Location() As Integer
        Property Job() As Integer

        Property SourceDocumentId() As Integer
        Property SourceDocumentType() As String
        Property SourceDocumentNumber() As String

        Property SourceLineId() As Integer
        Property SourceOrderId() As Integer
        Property SourceOrderLineId() As Integer
        Property SourceSalesOrderLineId() As Integer

        ''' <summary>
        ''' UnitOfMeasure is settable, but UnitOfMeasureFactor is read-only.
        ''' </summary>
        Property UnitOfMeasure() As Integer
        ReadOnly Property UnitOfMeasureFactor() As Decimal

        ''' <summary>
        ''' Each of the seven settable Quantity properties below has a read-only Base counterpart
        ''' here. For example, QuantityInvoice pairs with BaseQuantityInvoice.
        ''' </summary>
        ReadOnly Property BaseQuantity() As Decimal
        ReadOnly Property BaseQuantityOrder() As Decimal
        ReadOnly Property BaseQuantityDeliver() As Decimal
        ReadOnly Property BaseQuantityInvoice() As Decimal
        ReadOnly Property BaseQuantityReturn() As Decimal
        ReadOnly Property BaseQuantityCredit() As Decimal
        ReadOnly Property BaseQuantityBackOrder() As Decimal

        Property Quantity() As Decimal
        Property QuantityOrder() As Decimal
        Property QuantityDeliver() As Decimal
        Property QuantityInvoice() As Decimal
        Property QuantityBackOrder() As Decimal
        Property QuantityReturn() As Decimal
        Property QuantityCredit() As Decimal

        Property PricingMethod() As PricingMethod

        ''' <summary>
        ''' These past-tense quantities are read-only, unlike the settable ones above.
        ''' QuantityForOrder, QuantityNetDelivered and QuantityNetInvoiced have no settable
        ''' counterpart.
        ''' </summary>
        ReadOnly Property QuantityOrdered() As Decimal
        ReadOnly Property QuantityDelivered() As Decimal
        ReadOnly Property QuantityInvoiced() As Decimal
        ReadOnly Property QuantityReturned() As Decimal
        ReadOnly Property QuantityCredited() As Decimal
        ReadOnly Property QuantityForOrder() As Decimal
        ReadOnly Property QuantityNetDelivered() As Decimal
        ReadOnly Property QuantityNetInvoiced() As Decimal
        ReadOnly Property QuantityBackOrdered() As Decimal

        ''' <summary>
        ''' Both the exclusive and the inclusive unit costs are settable. The discounted exclusive
        ''' unit cost is read-only.
        ''' </summary>
        Property UnitCostExclusive() As Decimal
        Property UnitCostInclusive() As Decimal
        ReadOnly Property UnitCostExclusiveWithDiscount() As Decimal

		''' <summary>
		''' Marked Obsolete, so every use compiles with a warning that points to CostExclusive.
		''' </summary>
		<Obsolete("Use CostExclusive instead")>
        Property Cost() As Decimal

		Property CostExclusive() As Decimal
		Property CostInclusive() As Decimal

		''' <summary>
		''' The percentage is settable, while the Discount amount beside it is read-only.
		''' </summary>
		Property DiscountPercentage() As Decimal
        ReadOnly Property Discount() As Decimal

        ''' <summary>
        ''' TaxCode is settable and Tax is read-only. RecalculateTax further down is a separate
        ''' call.
        ''' </summary>
        Property TaxCode() As Integer
        ReadOnly Property Tax() As Decimal

        Property DeliveryDate() As Date

        ReadOnly Property Total() As Decimal
        ReadOnly Property TotalExclusive() As Decimal

        ReadOnly Property LineNo() As Integer
        ReadOnly Property BaseStockValue() As Decimal

        ReadOnly Property LineUsed() As Boolean

        ''' <summary>
        ''' Unlike the header's ExchangeRate, the line's rate has no setter.
        ''' UpdatesForExchangeRateChanged is a separate method on the line.
        ''' </summary>
        ReadOnly Property ExchangeRate() As Decimal
        ReadOnly Property BaseUnitCostExclusive() As Decimal
        ReadOnly Property BaseUnitCostInclusive() As Decimal

		''' <summary>
		''' Marked Obsolete, so every use compiles with a warning that points to BaseCostExclusive.
		''' </summary>
		<Obsolete("Use BaseCostExclusive instead")>
        ReadOnly Property BaseCost() As Decimal

		ReadOnly Property BaseCostExclusive() As Decimal
		ReadOnly Property BaseCostInclusive() As Decimal


        ReadOnly Property StockValue() As Decimal

        ReadOnly Property BaseDiscount() As Decimal

        ReadOnly Property BaseTax() As Decimal

        ReadOnly Property BaseTotal() As Decimal
        ReadOnly Property BaseTotalExclusive() As Decimal

        ''' <summary>
        ''' Takes the transaction type and line id as arguments, so the caller chooses which
        ''' tracking records are addressed. The line does not supply its own values here.
        ''' </summary>
        Sub DeleteOldTrackingDetails(ByVal transactionType As TransactionType, ByVal transactionLineId As Integer)

        ''' <summary>
        ''' The argument is another IPurchaseTransactionLine, passed under the name Order.
        ''' </summary>
        Sub UpdateTransactedQuantities(ByVal Order As IPurchaseTransactionLine)
        Sub UpdatesForExchangeRateChanged()
		Sub RecalculateTax()
		Sub ValidateNewLine()

        ReadOnly Property Locations() As ProductLocationDetailInfoList
        ReadOnly Property ExtendedProperties() As ExtendedPropertyList

        ReadOnly Property BaseLandedCost() As Decimal
        ReadOnly Property LandedCost() As Decimal
        ReadOnly Property LandedCharge() As Decimal

		''' <summary>
		''' Takes the template, one of its lines, the currency, and two TransactionLevelMethod
		''' values, one for analysis code and one for project.
		''' </summary>
		Sub TemplatePopulateLineData(ByVal template As PurchaseTemplate, ByVal line As PurchaseTemplateLine,
									  ByVal currency As CurrencyDetailInfo,
									  ByVal dfAnalysisCode As TransactionLevelMethod,
									  ByVal dfProject As TransactionLevelMethod)

		''' <summary>
		''' Takes the source document, the parent's System.Type and a source line, all passed in by
		''' the caller.
		''' </summary>
		Sub PopulateLineData(ByVal source As IPurchaseTransaction,
					         ByVal parentType As System.Type,
					         ByVal line As IPurchaseTransactionLine)

		''' <summary>
		''' These three Integer fields have the same names as the cost fields on
		''' IPostJCTransactionLine, and sit alongside Job above.
		''' </summary>
		Property CostCentre() As Integer
		Property Stage() As Integer
		Property CostCategory() As Integer

		''' <summary>
		''' Charge is settable, while UnitCharge is read-only.
		''' </summary>
		Property Charge() As Decimal
		ReadOnly Property UnitCharge() As Decimal

		ReadOnly Property TotalWeight() As Mass
		ReadOnly Property TotalVolume() As Volume

		ReadOnly Property ExtendedDescription() As String

		''' <summary>
		''' Returns the owning purchase document. IPurchaseTransactionLineList exposes a RootParent
		''' of the same type.
		''' </summary>
		ReadOnly Property RootParent() As IPurchaseTransaction

		ReadOnly Property SupplierPartCode As String

		''' <summary>
		''' Force recalculate cost, so when Tracking Unit Cost Method is Specific Serial, Specific Lot or Tracking Average Cost, and
		''' user make modification on tracking, cost is updated accordingly
		''' </summary>
		Sub RefreshCost()
	End Interface

    ''' <summary>
    ''' Line list contract for purchase documents: it exposes the root document and adds new lines.
    ''' </summary>
    Public Interface IPurchaseTransactionLineList

        ReadOnly Property RootParent As IPurchaseTransaction

        ''' <summary>
        ''' Callers that omit runLineValidationRules get True. IPurchaseTransaction also offers
        ''' CheckLineRules as a separate call.
        ''' </summary>
        Function AddNew(ByVal type As PurchaseLineType, Optional ByVal runLineValidationRules As Boolean = True) As IPurchaseTransactionLine

    End Interface

End Namespace
