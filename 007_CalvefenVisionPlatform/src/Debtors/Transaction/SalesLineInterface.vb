' Declares the contract for one line of a sales document and for the list that holds such lines. A
' line carries its account choice, units, location, pricing, source-document links, quantities for
' each stage from order through credit, costs and charges in both plain and Base-prefixed forms,
' plus margins. The list exposes its owning ISalesTransaction as RootParent and creates lines
' through AddNew, keyed by SalesLineType.
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.UnitManagement

Namespace Debtors.Transaction

    Public Interface ISalesTransactionLine
        Inherits ITransactionLine

        ReadOnly Property Id() As Integer
        ''' <summary>
        ''' Same SalesLineType enum that ISalesTransactionLineList.AddNew takes when a line is
        ''' created.
        ''' </summary>
        Property AccountType() As SalesLineType
        Property Account As Integer
        Property Account2 As Integer
        Property Assembly As Integer
        Property Description As String
        Property Project As Integer
        Property AnalysisCode As Integer
        Property Location As Integer
        Property PricingMethod As PricingMethod
        Property SalesRepresentative As Integer
        Property UnitOfMeasure As Integer
        ''' <summary>
        ''' Read-only, paired with the settable UnitOfMeasure above; the Base quantities below are
        ''' read-only too, except BaseQuantityManufacture.
        ''' </summary>
        ReadOnly Property UnitOfMeasureFactor As Decimal

        ''' <summary>
        ''' These six fields link a line to where it came from: a source document by id, type and
        ''' number with its line id, and an order by id and line id.
        ''' </summary>
        Property SourceDocumentId() As Integer
        Property SourceDocumentType() As String
        Property SourceDocumentNumber() As String
        Property SourceLineId As Integer
        Property SourceOrderId() As Integer
        Property SourceOrderLineId() As Integer

        ReadOnly Property BaseQuantity As Decimal
        ReadOnly Property BaseQuantityOrder As Decimal
        ReadOnly Property BaseQuantityDeliver As Decimal
        ReadOnly Property BaseQuantityInvoice As Decimal
        ReadOnly Property BaseQuantityReturn As Decimal
        ReadOnly Property BaseQuantityCredit As Decimal
        ReadOnly Property BaseQuantityBackOrder As Decimal
        Property BaseQuantityManufacture As Decimal

        ''' <summary>
        ''' Settable per-stage quantities; the past-tense set further down, such as QuantityOrdered
        ''' and QuantityDelivered, is read-only, and UpdateTransactedQuantities takes another line
        ''' named Order as its argument.
        ''' </summary>
        Property Quantity As Decimal
        Property QuantityOrder As Decimal
        Property QuantityDeliver As Decimal
        Property QuantityInvoice As Decimal
        Property QuantityBackOrder As Decimal
        Property QuantityReturn As Decimal
        Property QuantityCredit As Decimal
        Property QuantityAllocate As Decimal
        ReadOnly Property QuantityPacked As Decimal
        ReadOnly Property QuantityPicking As Decimal
        ''' <summary>
        ''' Nullable, so a line can carry no reserve date at all; readers must check HasValue before
        ''' using it.
        ''' </summary>
        Property ReserveDate As Date?

        ReadOnly Property QuantityOrdered As Decimal
        ReadOnly Property QuantityDelivered As Decimal
        ReadOnly Property QuantityInvoiced As Decimal
        ReadOnly Property QuantityReturned As Decimal
        ReadOnly Property QuantityCredited As Decimal
        ReadOnly Property QuantityNetDelivered As Decimal
        ReadOnly Property QuantityNetInvoiced As Decimal
        ReadOnly Property QuantityBackOrdered As Decimal
        ReadOnly Property QuantityAllocated As Decimal

        Property BaseUnitCost As Decimal
        ReadOnly Property Cost As Decimal

        Property UnitChargeExclusive As Decimal
        Property UnitChargeInclusive As Decimal

        ''' <summary>
        ''' The Obsolete attribute is given only a message, so using Charge compiles with a warning
        ''' rather than an error.
        ''' </summary>
        <Obsolete("Use ChargeExclusive instead")> _
        Property Charge As Decimal

        ''' <summary>
        ''' Exclusive and inclusive forms are both settable, as are the unit charges above.
        ''' </summary>
        Property ChargeExclusive As Decimal
        Property ChargeInclusive As Decimal

        Property DiscountPercentage As Decimal
        ReadOnly Property Discount As Decimal
        Property TaxCode As Integer
        ReadOnly Property Tax As Decimal
        Property DeliveryDate As Date
        ReadOnly Property Total As Decimal
        ReadOnly Property TotalExclusive As Decimal
        ReadOnly Property OrderTotal As Decimal
        ReadOnly Property OrderTotalExclusive As Decimal
        ReadOnly Property LineNo() As Integer

        Sub UpdateTransactedQuantities(ByVal Order As ISalesTransactionLine)
        Sub ValidateNewLine()
        Sub UpdatesForExchangeRateChanged()
        Sub RecalculateTax()

        ReadOnly Property QuantityForOrder As Decimal
        ReadOnly Property LineUsed() As Boolean

        ReadOnly Property ExtendedProperties() As ExtendedPropertyList

        ReadOnly Property ExchangeRate As Decimal

        ReadOnly Property BaseUnitChargeExclusive As Decimal
        ReadOnly Property BaseUnitChargeInclusive As Decimal

        ReadOnly Property BaseCost As Decimal

        ReadOnly Property UnitCost As Decimal

        ''' <summary>
        ''' Same as Charge above: a warning-only Obsolete that points callers to
        ''' BaseChargeExclusive.
        ''' </summary>
        <Obsolete("Use BaseChargeExclusive instead")> _
        ReadOnly Property BaseCharge As Decimal

        ReadOnly Property BaseChargeExclusive As Decimal

        ReadOnly Property BaseChargeInclusive As Decimal

        ReadOnly Property BaseDiscount As Decimal
        ReadOnly Property BaseTax As Decimal
        ReadOnly Property BaseTotal As Decimal
        ReadOnly Property BaseTotalExclusive As Decimal

        ReadOnly Property SalesMargin As Decimal
        ReadOnly Property SalesMarkup As Decimal
        ReadOnly Property GrossMargin As Decimal

        ReadOnly Property LocationIsValid As Boolean


        Sub DeleteOldTrackingDetails(ByVal transactionType As TransactionType, ByVal transactionLineId As Integer)
        ''' <summary>
        ''' Takes the source sales transaction, a Type for the parent and another sales line.
        ''' </summary>
        Sub PopulateLineData(ByVal source As ISalesTransaction, ByVal parentType As Type, ByVal line As ISalesTransactionLine)
        ''' <summary>
        ''' Takes a template and one of its lines, the currency, and three TransactionLevelMethod
        ''' values for analysis code, project and sales representative.
        ''' </summary>
        Sub TemplatePopulateLineData(ByVal template As SalesTemplate, ByVal line As SalesTemplateLine, ByVal currency As CurrencyDetailInfo, ByVal dfAnalysisCode As TransactionLevelMethod, ByVal dfProject As TransactionLevelMethod, ByVal dfSalesRep As TransactionLevelMethod)

        Sub RefreshCharge()

        ''' <summary>
        ''' Checks writability by a property name passed as a string, so renaming a property means
        ''' updating the strings its callers pass.
        ''' </summary>
        Function CanWriteProperty(ByVal propertyName As String) As Boolean

        ReadOnly Property TotalWeight() As Mass
        ReadOnly Property TotalVolume() As Volume

        ''' <summary>
        ''' Combine the extended description fields together to get the description that we'll use for display
        ''' </summary>
        ReadOnly Property ExtendedDescription() As String

        ReadOnly Property PurchaseOrderNumber As String
        ReadOnly Property PurchaseOrderId As Integer

        ReadOnly Property CustomerPartCode As String

        Property Priority() As Boolean

        ReadOnly Property AlternateProductsExist As Boolean
        ReadOnly Property AssociatedProductsExist As Boolean

        ReadOnly Property SourcedFrom As SalesLineSourceProductFrom
        ReadOnly Property SourcedFromExists As Boolean
    End Interface

    Public Interface ISalesTransactionLineList
        ReadOnly Property RootParent() As ISalesTransaction
        ''' <summary>
        ''' runLineValidationRules is Optional with a default of True, so callers that omit it
        ''' behave as if they passed True.
        ''' </summary>
        Function AddNew(ByVal type As SalesLineType, Optional runLineValidationRules As Boolean = True) As ISalesTransactionLine
    End Interface

End Namespace
