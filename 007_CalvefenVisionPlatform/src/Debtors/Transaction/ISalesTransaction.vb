' Declares what a sales document in Debtors exposes on top of ITransaction: customer ids for the
' order, delivery and invoice roles with looked-up details, dates, currency rate, addresses,
' totals and a typed line list. Lines can come in through TransactionLines, through source
' documents chosen from the allowed types, through a template id, or through AddICLine from a
' barcode. Several Update and Refresh methods, named for line discounts, locations, delivery dates
' and charges, take no arguments.
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.UnitManagement

Namespace Debtors.Transaction

    Public Interface ISalesTransaction
        Inherits ITransaction

        Property TransactionNumber() As String

        ''' <summary>
        ''' Three role-specific customer ids plus Customer, each an integer key; the matching
        ''' read-only CustomerDetails, OrderCustomerDetails, DeliveryCustomerDetails and
        ''' InvoiceCustomerDetails below return the detail records.
        ''' </summary>
        Property OrderCustomer As Integer
        Property DeliveryCustomer As Integer
        Property InvoiceCustomer As Integer
        Property Customer() As Integer

        Property Reference() As String
        Property TransactionDate() As Date
        Property DeliveryDate As Date
        Property AgingDate As Date
        Property DiscountPercentage() As Decimal
        Property AnalysisCode() As Integer
        Property Project() As Integer
        Property SalesRepresentative() As Integer
        Property Notes() As String

        Property ExchangeRateIsFixed() As Boolean
        Property ExchangeRate() As Decimal

        Property Location() As Integer

        Property Signature() As Byte()

        Property HeadBranchOfficeSetting As HeadBranchOfficeSetting

        ReadOnly Property CustomerDetails As CustomerDetailInfo

        ReadOnly Property OrderCustomerDetails As CustomerDetailInfo
        ReadOnly Property DeliveryCustomerDetails As CustomerDetailInfo
        ReadOnly Property InvoiceCustomerDetails As CustomerDetailInfo

        ReadOnly Property PhysicalAddress() As String
        ReadOnly Property PostalAddress() As String
        ReadOnly Property DeliveryAddress() As String
        ReadOnly Property DeliveryAddressId() As Integer
        ReadOnly Property DeliveryAddressList() As DeliveryAddressDetailInfoList
        ''' <summary>
        ''' The delivery address members here are read-only, so within this interface
        ''' ChangeDeliveryAddress is the way to switch to another entry, such as one from
        ''' DeliveryAddressList.
        ''' </summary>
        Sub ChangeDeliveryAddress(ByVal Address As DeliveryAddressDetailInfo)

        Property Instructions() As String

        Property PriceEntryMode() As TransactionPriceMode

        ''' <summary>
        ''' Two overloads: a list of finder results, or a single source id with its type;
        ''' CanAddSourceDocument, HasSourceDocument and AllowedSourceTransactionTypes let a caller
        ''' check first.
        ''' </summary>
        Sub AddSourceDocument(ByVal documents As List(Of TransactionFinderInfo))
        Sub AddSourceDocument(ByVal SourceId As Integer, ByVal SourceTransactionType As TransactionType)

        Sub AddTemplateDocument(ByVal templateId As Integer)

        ''' <summary>
        ''' AddSPLines takes a position index while RemoveBlankSPLines takes a structured product
        ''' id, so the two are not keyed the same way.
        ''' </summary>
        Sub AddSPLines(ByVal index As Integer)
        Sub RemoveBlankSPLines(ByVal structuredProductId As Integer)

        Function GetShortTransactionName() As String
        Function IsCustomerValid() As Boolean
        Function GetClonedForeignExchangeObject() As ForeignExchange

        ''' <summary>
        ''' Takes a single ISalesTransactionLine, unlike the parameterless Update methods that
        ''' follow.
        ''' </summary>
        Sub UpdateNewLineValues(ByVal NewLine As ISalesTransactionLine)
        Sub UpdateLineDiscountValues()
        Sub UpdateAllEmptyLocations()
        Sub UpdateAllInvalidLocations()
        Sub UpdateAllDeliveryDates()
        Sub RefreshCharges()

        Function AddICLine(ByVal barcode As String) As ISalesTransactionLine

        ReadOnly Property SalesMargin As Decimal

        ReadOnly Property TransactionLines() As ISalesTransactionLineList
        ReadOnly Property HasSourceDocument() As Boolean
        ReadOnly Property CanAddSourceDocument() As Boolean
        ReadOnly Property HasOrder() As Boolean

        ReadOnly Property AllowedSourceTransactionTypes() As List(Of TransactionType)

        ReadOnly Property CurrencyDetails As CurrencyDetailInfo

        ReadOnly Property ExtendedProperties() As ExtendedPropertyList
        ReadOnly Property LinesExtendedProperties() As ExtendedPropertyTemplateItemInfoList

        ReadOnly Property TotalWeight() As Mass
        ReadOnly Property TotalVolume() As Volume
        ReadOnly Property Total As Decimal
        ReadOnly Property BaseTotal As Decimal
        ReadOnly Property BaseTax As Decimal

        ReadOnly Property ValidationOverridden As Boolean

        ReadOnly Property UsingBackToBackOrdering As Boolean

        ReadOnly Property DeliveryMethod() As Integer

        ''' <summary>
        ''' Customer name, tax number and address parts are settable here, separate from the
        ''' read-only PhysicalAddress and PostalAddress strings above.
        ''' </summary>
        Property CustomerName() As String
        Property TaxNumber() As String

        Property Street() As String
        Property Suburb() As String
        Property State() As String
        Property PostCode() As String
        Property Country() As String

        ReadOnly Property Materials() As ManufactureMaterialLineList

        Sub CheckLineRules()

        ''' <summary>
        ''' CanChangeCustomer lets a caller ask in advance whether ChangeCustomer may be used;
        ''' ChangeCustomer takes the customer as an integer id.
        ''' </summary>
        Sub ChangeCustomer(ByVal customer As Integer)
        Function CanChangeCustomer() As Boolean

        Sub CalclulateTotalAdjustment(ByVal NewTotal As Decimal)
    End Interface

End Namespace
