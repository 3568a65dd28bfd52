' Builds a read-only, serializable view of one sales invoice, sales credit, purchase invoice or
' purchase credit line, for display in a viewer and in enquiry lists. GetObject accepts only those
' four transaction types and hands the data reader's current row to the CSLA data portal, which
' calls Child_Fetch. Child_Fetch stores the type and then dispatches to one of four fetch
' routines, each mapping its document's own column names onto the shared set of registered
' properties. The routines flip signs so that quantities and amounts read consistently across
' document kinds, and the two sales routines also derive margin, markup and gross margin. Security
' checks decide at read time whether those three figures are shown, and the IEnquiryDetail members
' are private forwards to the public properties.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Debtors.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace Inventory.Enquiry

    ''' <summary>
    ''' Represents the sales or purchase invoice or credit
    ''' line to be displayed inside a viewer.
    ''' </summary>
    <Serializable()>
    Public Class InvoiceLineInfo
        Inherits CalvefenReadOnlyBase(Of InvoiceLineInfo)
        Implements ITransactionLineViewerInfo
        Implements IEnquiryDetail

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Backing field for Id. Child_Fetch fills it from whichever line-id column the document
        ''' has (SalesInvoiceLineId, SalesCreditLineId, PurchaseInvoiceLineId or
        ''' PurchaseCreditLineId), so the one property identifies lines of all four kinds.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) =
            RegisterCalvefenProperty(Of Integer)(Function(x) x.Id, "InvoiceLineId", "Line Id")
        ''' <summary>
        ''' Overrides the base class Id and also satisfies
        ''' ITransactionLineViewerInfo.TransactionLineId, so the viewer and the base class read the
        ''' same line key.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                ' GetProperty returns whatever LoadProperty stored during fetch. In this class
                ' only the fetch routines call LoadProperty, so every public property is fixed
                ' once the object is built.
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the Id of the Invoice to which this line is associated
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) =
            RegisterCalvefenProperty(Of Integer)(Function(x) x.TransactionId, "InvoiceId", "Invoice Id")
        ''' <summary>
        ''' Parent document id, read from SalesInvoiceId, SalesCreditId, PurchaseInvoiceId or
        ''' PurchaseCreditId to match the type. Together with TransactionType it tells the viewer
        ''' which document the line belongs to.
        ''' </summary>
        Public ReadOnly Property TransactionId As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unlike the other fields, this value is not read from the row. Child_Fetch loads it from
        ''' the type argument passed to GetObject, before any fetch routine runs.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) =
            RegisterCalvefenProperty(Of TransactionType)(Function(x) x.TransactionType)
        Public ReadOnly Property TransactionType As TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Document number text, taken from the number column that matches the type, for example
        ''' SalesCreditNumber for a sales credit.
        ''' </summary>
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.TransactionNumber, "InvoiceNumber", "Invoice No.")
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) =
            RegisterCalvefenProperty(Of Date)(Function(x) x.TransactionDate, "InvoiceDate", "Invoice Date")
        Public ReadOnly Property TransactionDate As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Quantity with its sign normalised. Sales invoices and purchase credits negate the stored
        ''' column (QuantityInvoice or QuantityCredit), while sales credits and purchase invoices
        ''' use it as stored. For example, a stored sales invoice quantity of -5 is exposed as 5.
        ''' </summary>
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) =
            RegisterCalvefenProperty(Of Decimal)(Function(x) x.Quantity, "InvoiceQuantity", "Quantity")
        Public ReadOnly Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Quantity converted by UnitOfMeasureFactor and rounded to four decimals, away from zero
        ''' at the midpoint. It is built from the already-loaded Quantity, so it inherits that
        ''' property's sign correction. Quantity 3 with factor 12 gives 36; Quantity 1 with factor
        ''' 0.12345 gives 0.1235.
        ''' </summary>
        Private Shared ReadOnly _BaseQuantityProperty As PropertyInfo(Of Decimal) =
            RegisterCalvefenProperty(Of Decimal)(Function(x) x.BaseQuantity, "InvoiceBaseQuantity", "Base Quantity")
        Public ReadOnly Property BaseQuantity As Decimal
            Get
                Return GetProperty(_BaseQuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from QuantityOrder for invoices and QuantityBackorder for credits. It is negated
        ''' for sales invoices and purchase credits, and left as stored for sales credits and
        ''' purchase invoices.
        ''' </summary>
        Private Shared ReadOnly _OrderedQuantityProperty As PropertyInfo(Of Decimal) =
            RegisterCalvefenProperty(Of Decimal)(Function(x) x.OrderedQuantity, "InvoiceOrderedQuantity", "Ordered Quantity")
        Public ReadOnly Property OrderedQuantity As Decimal
            Get
                Return GetProperty(_OrderedQuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from QuantityDeliver for invoices and QuantityReturn for credits. Only the sales
        ''' invoice routine negates it; purchase credits keep QuantityReturn as stored, even though
        ''' their other quantities are negated.
        ''' </summary>
        Private Shared ReadOnly _DeliveredQuantityProperty As PropertyInfo(Of Decimal) =
            RegisterCalvefenProperty(Of Decimal)(Function(x) x.DeliveredQuantity, "InvoiceDeliveredQuantity", "Delivered Quantity")
        Public ReadOnly Property DeliveredQuantity As Decimal
            Get
                Return GetProperty(_DeliveredQuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Per-unit amount before tax: UnitCharge for sales lines, UnitCost for purchase lines. No
        ''' fetch routine changes its sign.
        ''' </summary>
        Private Shared ReadOnly _UnitPriceExclusiveProperty As PropertyInfo(Of Decimal) =
            RegisterCalvefenProperty(Of Decimal)(Function(x) x.UnitPriceExclusive, "InvoiceUnitPriceExclusive", "Unit Charge")
        Public ReadOnly Property UnitPriceExclusive As Decimal
            Get
                Return GetProperty(_UnitPriceExclusiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Line amount from Charge (sales) or Cost (purchases). It is negated for sales invoices
        ''' and purchase credits, in step with Quantity and Total.
        ''' </summary>
        Private Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) =
            RegisterCalvefenProperty(Of Decimal)(Function(x) x.ExtendedPrice, "InvoiceExtendedPrice", "Extended Price")
        Public ReadOnly Property ExtendedPrice As Decimal
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Line total, negated by the same two routines that negate ExtendedPrice.
        ''' </summary>
        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) =
            RegisterCalvefenProperty(Of Decimal)(Function(x) x.Total, "InvoiceTotal", "Total")
        Public ReadOnly Property Total As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' Chosen by the fetch routine rather than read from the row: Customer for both sales
        ''' routines, Supplier for both purchase routines.
        ''' </summary>
        Private Shared ReadOnly _PartyTypeProperty As PropertyInfo(Of PartyType) =
            RegisterCalvefenProperty(Of PartyType)(Function(x) x.PartyType, "InvoicePartyType", "Party Type")
        Public ReadOnly Property PartyType As PartyType
            Get
                Return GetProperty(_PartyTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Display text made by passing the enum member name through the ToFriendlyName extension.
        ''' Renaming a PartyType member therefore changes what is shown.
        ''' </summary>
        Public ReadOnly Property PartyTypeName As String
            Get
                Return PartyType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Holds CustomerId for sales lines or SupplierId for purchase lines. The IEnquiryDetail
        ''' ObjectId member returns this same value.
        ''' </summary>
        Private Shared ReadOnly _PartyIdProperty As PropertyInfo(Of Integer) =
            RegisterCalvefenProperty(Of Integer)(Function(x) x.PartyId, "InvoicePartyId", "Party Id")
        Public ReadOnly Property PartyId As Integer
            Get
                Return GetProperty(_PartyIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Position of the line within its document, read from LineNo in all four layouts and
        ''' forwarded to enquiries through LineNumber1.
        ''' </summary>
        Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) =
            RegisterCalvefenProperty(Of Integer)(Function(x) x.LineNumber, "InvoiceLineNo", "Line No.")

        Public ReadOnly Property LineNumber As Integer
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.Description, "InvoiceDescription", "Description")

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Integer id of the tax code. The readable code and description sit in TaxCodeCode and
        ''' TaxCodeDescription, read from the same row, so display needs no second lookup.
        ''' </summary>
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) =
            RegisterCalvefenProperty(Of Integer)(Function(x) x.TaxCode, "InvoiceTaxCodeId")

        Public ReadOnly Property TaxCode As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' CreatedBy, CreatedOn, LastModifiedBy and LastModifiedOn are read from identically named
        ''' columns in every layout.
        ''' </summary>
        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) =
             RegisterCalvefenProperty(Of String)(Function(x) x.CreatedBy)

        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) =
            RegisterCalvefenProperty(Of DateTime)(Function(x) x.CreatedOn)

        Public ReadOnly Property CreatedOn As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable, and read with GetNullableDateTime only by the two invoice routines. The credit
        ''' routines never load it.
        ''' </summary>
        Private Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of DateTime?) =
           RegisterCalvefenProperty(Of DateTime?)(Function(x) x.DeliveryDate, "InvoiceDeliveryDate")

        Public ReadOnly Property DeliveryDate As DateTime?
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' The percentage is taken as stored in every routine. DiscountAmount below is negated for
        ''' sales invoices and purchase credits, so the two values can differ in sign on the same
        ''' line.
        ''' </summary>
        Private Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) =
           RegisterCalvefenProperty(Of Decimal)(Function(x) x.DiscountPercentage, "InvoiceDiscountPercentage")

        Public ReadOnly Property DiscountPercentage As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from Discount. It is negated for sales invoices and purchase credits and used as
        ''' stored for the other two kinds.
        ''' </summary>
        Private Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) =
           RegisterCalvefenProperty(Of Decimal)(Function(x) x.DiscountAmount, "InvoiceDiscountAmount")

        Public ReadOnly Property DiscountAmount As Decimal
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.LastModifiedBy)

        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) =
            RegisterCalvefenProperty(Of DateTime)(Function(x) x.LastModifiedOn)

        Public ReadOnly Property LastModifiedOn As DateTime
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Tax-inclusive unit amount from UnitChargeIncl for sales or UnitCostIncl for purchases,
        ''' never negated.
        ''' </summary>
        Private Shared ReadOnly _UnitPriceInclusiveProperty As PropertyInfo(Of Decimal) =
            RegisterCalvefenProperty(Of Decimal)(Function(x) x.UnitPriceInclusive, "InvoiceUnitPriceInclusive", "Unit Charge Inc")

        Public ReadOnly Property UnitPriceInclusive As Decimal
            Get
                Return GetProperty(_UnitPriceInclusiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' AnalysisCode, Project and SalesRepresentative hold ids. Their matching Code and
        ''' Description properties hold display text read from the same row.
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) =
            RegisterCalvefenProperty(Of Integer)(Function(x) x.AnalysisCode, "InvoiceAnalysisCodeId")

        Public ReadOnly Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) =
            RegisterCalvefenProperty(Of Integer)(Function(x) x.Project, "InvoiceProjectId")

        Public ReadOnly Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.Reference, "InvoiceReference", "Reference")

        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Sales routines read SalesRepresentativeId. Purchase routines load a fixed 0 and never
        ''' load SalesRepresentativeCode or SalesRepresentativeDescription.
        ''' </summary>
        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) =
            RegisterCalvefenProperty(Of Integer)(Function(x) x.SalesRepresentative, "InvoiceSRId")

        Public ReadOnly Property SalesRepresentative As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Tax amount, negated for sales invoices and purchase credits in step with Total.
        ''' </summary>
        Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) =
            RegisterCalvefenProperty(Of Decimal)(Function(x) x.Tax, "InvoiceTax")

        Public ReadOnly Property Tax As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Order id read from SourceOrderId in every routine. SourceOrderNumber and
        ''' SourceOrderReference come from the sales order columns or the purchase order columns,
        ''' depending on the type.
        ''' </summary>
        Private Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) =
            RegisterCalvefenProperty(Of Integer)(Function(x) x.SourceOrderId, "InvoiceSalesOrderId")

        Public ReadOnly Property SourceOrderId As Integer
            Get
                Return GetProperty(_SourceOrderIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) =
            RegisterCalvefenProperty(Of Integer)(Function(x) x.SourceOrderLineId, "InvoiceSalesOrderLineId")

        Public ReadOnly Property SourceOrderLineId As Integer
            Get
                Return GetProperty(_SourceOrderLineIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Satisfies ITransactionLineViewerInfo.TransactionTypeName by passing the TransactionType
        ''' member name through ToFriendlyName.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Audit number read as text from AuditNo, also exposed to enquiries through AuditNo1.
        ''' </summary>
        Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) =
                RegisterCalvefenProperty(Of String)(Function(c) c.AuditNo)

        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unit of measure id. The row's UnitOfMeasureFactor is used only to compute BaseQuantity
        ''' and is not kept as a property.
        ''' </summary>
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) =
          RegisterCalvefenProperty(Of Integer)(Function(x) x.UnitOfMeasure)

        Public ReadOnly Property UnitOfMeasure As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property

        ''' <summary>
        ''' Customer code for sales lines (InvoiceCustomerCode) or supplier code for purchase lines
        ''' (SupplierCode).
        ''' </summary>
        Private Shared ReadOnly _PartyCodeProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.PartyCode)
        Public ReadOnly Property PartyCode As String
            Get
                Return GetProperty(_PartyCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Customer name for sales lines (InvoiceCustomerName) or supplier name for purchase lines
        ''' (SupplierName).
        ''' </summary>
        Private Shared ReadOnly _PartyDescriptionProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.PartyDescription)
        Public ReadOnly Property PartyDescription As String
            Get
                Return GetProperty(_PartyDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.TaxCodeCode)

        Public ReadOnly Property TaxCodeCode As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.TaxCodeDescription)

        Public ReadOnly Property TaxCodeDescription As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.AnalysisCodeCode)

        Public ReadOnly Property AnalysisCodeCode As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.AnalysisCodeDescription)

        Public ReadOnly Property AnalysisCodeDescription As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded only by the two sales routines, from SalesRepresentativeCode and
        ''' SalesRepresentativeName.
        ''' </summary>
        Private Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.SalesRepresentativeCode)

        Public ReadOnly Property SalesRepresentativeCode As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesRepresentativeDescriptionProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.SalesRepresentativeDescription)

        Public ReadOnly Property SalesRepresentativeDescription As String
            Get
                Return GetProperty(_SalesRepresentativeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.ProjectCode)

        Public ReadOnly Property ProjectCode As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.ProjectDescription)

        Public ReadOnly Property ProjectDescription As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.UnitOfMeasureCode)

        Public ReadOnly Property UnitOfMeasureCode As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.UnitOfMeasureDescription)

        Public ReadOnly Property UnitOfMeasureDescription As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Margin as a percentage of charge. Only the two sales routines compute it; the purchase
        ''' routines never load it.
        ''' </summary>
        Private Shared ReadOnly _SalesMarginProperty As PropertyInfo(Of Decimal?) =
            RegisterCalvefenProperty(Of Decimal?)(Function(x) x.SalesMargin, "InvoiceSalesMarginPercent")

        Public ReadOnly Property SalesMargin As Decimal?
            Get
                ' The stored value is returned only when CanAccessMarginAndMarkup allows it;
                ' otherwise the caller gets Nothing, which for this nullable means no value rather
                ' than zero. The check runs on every read, not once at fetch time.
                If Not SalesTransactionExtendedSecurity.CanAccessMarginAndMarkup() Then Return Nothing
                Return GetProperty(_SalesMarginProperty)
            End Get
        End Property

        ''' <summary>
        ''' Markup as a percentage of cost, computed by the sales routines alongside SalesMargin.
        ''' </summary>
        Private Shared ReadOnly _SalesMarkupProperty As PropertyInfo(Of Decimal?) =
            RegisterCalvefenProperty(Of Decimal?)(Function(x) x.SalesMarkup, "InvoiceSalesMarkupPercent")

        Public ReadOnly Property SalesMarkup As Decimal?
            Get
                ' Uses the same check as SalesMargin, so margin and markup are shown or hidden
                ' together.
                If Not SalesTransactionExtendedSecurity.CanAccessMarginAndMarkup() Then Return Nothing
                Return GetProperty(_SalesMarkupProperty)
            End Get
        End Property

        ''' <summary>
        ''' An amount rather than a percentage: charge minus discount minus cost. Like the
        ''' percentage figures, only the sales routines load it.
        ''' </summary>
        Protected Shared ReadOnly _GrossMarginProperty As PropertyInfo(Of Decimal?) =
            RegisterCalvefenProperty(Of Decimal?)(Function(x) x.GrossMargin, "InvoiceGrossMargin")

        Public ReadOnly Property GrossMargin As Decimal?
            Get
                ' Guarded by CanAccessGrossMargin, a separate check from margin and markup. A user
                ' can be allowed to see this figure but not the percentages, or the reverse.
                If Not SalesTransactionExtendedSecurity.CanAccessGrossMargin() Then Return Nothing
                Return GetProperty(_GrossMarginProperty)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.Notes, "SalesInvoiceLineNotes")
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Location code and description are read from LocationCode and LocationDescription in
        ''' every routine.
        ''' </summary>
        Private Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.LocationCode, "InvoiceLocationCode")

        Public ReadOnly Property LocationCode As String
            Get
                Return GetProperty(_LocationCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.LocationDescription, "InvoiceLocationDescription")

        Public ReadOnly Property LocationDescription As String
            Get
                Return GetProperty(_LocationDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set to ObjectType.Customer or ObjectType.Supplier in step with PartyType. The property
        ''' is private, so enquiries reach it only through ObjectType1.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) =
           RegisterCalvefenProperty(Of ObjectType)(Function(x) x.ObjectType, "ObjectType")

        Private ReadOnly Property ObjectType As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Line type text from SalesLineType or PurchaseLineType.
        ''' </summary>
        Protected Shared ReadOnly _AccountTypeNameProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(x) x.AccountTypeName, "TransactionLineType")

        Public ReadOnly Property AccountTypeName As String
            Get
                Return GetProperty(_AccountTypeNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read with GetBoolean from HasDocument in every routine.
        ''' </summary>
        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) =
                RegisterCalvefenProperty(Of Boolean)(Function(c) c.HasDocument)

        'True if the line has an attached document
        Public ReadOnly Property HasDocument As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ''' <summary>
        ''' SourceOrderNumber and SourceOrderReference come from SalesOrderNumber and
        ''' SalesOrderReference for sales lines, and from PurchaseOrderNumber and
        ''' PurchaseOrderReference for purchase lines.
        ''' </summary>
        Protected Shared ReadOnly _SourceOrderNumberProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(c) c.SourceOrderNumber)

        Public ReadOnly Property SourceOrderNumber As String
            Get
                Return GetProperty(_SourceOrderNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderReferenceProperty As PropertyInfo(Of String) =
            RegisterCalvefenProperty(Of String)(Function(c) c.SourceOrderReference)

        Public ReadOnly Property SourceOrderReference As String
            Get
                Return GetProperty(_SourceOrderReferenceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) =
            RegisterCalvefenProperty(Of Integer)(Function(c) c.ObjectId)

        ''' <summary>
        ''' Explicit IEnquiryDetail implementation that returns PartyId. An enquiry therefore sees
        ''' the customer or supplier id as the object id, matching ObjectType.
        ''' </summary>
        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return PartyId
            End Get
        End Property

        ''' <summary>
        ''' This and the following private members implement IEnquiryDetail by forwarding to public
        ''' properties. Because they are private, they can be reached only through an IEnquiryDetail
        ''' reference.
        ''' </summary>
        Private ReadOnly Property LineNumber1 As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return LineNumber
            End Get
        End Property

        ''' <summary>
        ''' Widens the non-nullable TransactionType into the interface's nullable type. It always
        ''' carries a value here.
        ''' </summary>
        Private ReadOnly Property TransactionType1 As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property TransactionId1 As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return TransactionId
            End Get
        End Property

        ''' <summary>
        ''' Invoice and credit lines have no alternate transaction, so this returns Nothing, which
        ''' is a null TransactionType?.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Nothing converts to 0 for an Integer, so enquiry consumers read 0 here rather than a
        ''' missing value.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Forwards the private ObjectType, which is Customer for sales lines and Supplier for
        ''' purchase lines.
        ''' </summary>
        Private ReadOnly Property ObjectType1 As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType
            End Get
        End Property

        Private ReadOnly Property AuditNo1 As String Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

        ''' <summary>
        ''' Forwards SourceOrderId; SourceOrderLineId1 below does the same for the order line id.
        ''' </summary>
        Private ReadOnly Property SourceOrderId1 As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return SourceOrderId
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId1 As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return SourceOrderLineId
            End Get
        End Property
#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Not public, so instances come from GetObject through the CSLA data portal, which then
        ''' calls Child_Fetch to fill them.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Builds one line from the reader's current row. The row's columns must match the layout
        ''' of the given type, because each fetch routine reads different column names. Nothing here
        ''' calls Read, so advancing the reader is left to the caller.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader, salesInvoiceTransactionType As TransactionType) As InvoiceLineInfo
            Select Case salesInvoiceTransactionType
                ' These four types are the only ones Child_Fetch dispatches. Any other type fails
                ' here with an InvalidOperationException before the data portal is called.
                Case TransactionType.SalesInvoice, TransactionType.SalesCredit, TransactionType.PurchaseInvoice, TransactionType.PurchaseCredit
                    ' FetchChild passes the reader and the type on to Child_Fetch, in that order.
                    Return DataPortal.FetchChild(Of InvoiceLineInfo)(edr, salesInvoiceTransactionType)

                Case Else
                    Throw New InvalidOperationException("Only sales and purchases invoice and credit types are allowed")
            End Select

        End Function

        ''' <summary>
        ''' Called by the data portal with the two arguments given to FetchChild.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, salesInvoiceTransactionType As TransactionType)

            ' Loaded before dispatch, so the type always comes from the argument; none of the
            ' fetch routines sets it.
            LoadProperty(_TransactionTypeProperty, salesInvoiceTransactionType)

            ' No Case Else is needed, because GetObject has already rejected every other type.
            Select Case salesInvoiceTransactionType

                Case TransactionType.SalesInvoice
                    FetchSalesInvoice(edr)

                Case TransactionType.SalesCredit
                    FetchSalesCredit(edr)

                Case TransactionType.PurchaseInvoice
                    FetchPurchaseInvoice(edr)

                Case TransactionType.PurchaseCredit
                    FetchPurchaseCredit(edr)

            End Select

        End Sub

        ''' <summary>
        ''' Maps a sales invoice row. It flips the sign of quantities, charge, discount, tax and
        ''' total, but not unit prices or DiscountPercentage. It then computes margin, markup and
        ''' gross margin from the raw, unflipped columns.
        ''' </summary>
        Private Sub FetchSalesInvoice(edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("SalesInvoiceLineId"))

                LoadProperty(_AccountTypeNameProperty, .GetString("SalesLineType"))

                'Sales invoices are stored with negative values (when compare to credits which are positive), hence transform here the values so that they can be consistent
                LoadProperty(_QuantityProperty, -1 * .GetDecimal("QuantityInvoice"))

                ' Must come after the Quantity load, because it multiplies the Quantity property,
                ' which already holds the negated value at this point.
                LoadProperty(_BaseQuantityProperty, Math.Round(Quantity * .GetDecimal("UnitOfMeasureFactor"), 4, MidpointRounding.AwayFromZero))
                LoadProperty(_DeliveredQuantityProperty, -1 * .GetDecimal("QuantityDeliver"))
                LoadProperty(_OrderedQuantityProperty, -1 * .GetDecimal("QuantityOrder")) 'This value is not stored in sales invoices - only used for Sales Order/ Sales Credit
                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCharge"))
                ' Negated for the display property only. The margin calculation further down
                ' rereads the raw Charge column.
                LoadProperty(_ExtendedPriceProperty, -1 * .GetDecimal("Charge"))
                LoadProperty(_TotalProperty, -1 * .GetDecimal("Total"))

                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))

                ' Kept as stored; only the discount amount on the next line is negated.
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, -1 * .GetDecimal("Discount"))
                LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitChargeIncl"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))

                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                ' Tax follows the same sign flip as Total.
                LoadProperty(_TaxProperty, -1 * .GetDecimal("Tax"))

                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeDescriptionProperty, .GetString("SalesRepresentativeName"))

                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))

                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                LoadProperty(_SourceOrderNumberProperty, edr.GetString("SalesOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, edr.GetString("SalesOrderReference"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

                'Calculate Sales Margin and Markup
                Dim charge = .GetDecimal("Charge")
                ' Charge, discount and cost are taken from the raw columns, before any sign
                ' change, so all three share the stored sign when they are combined below.
                Dim discount = .GetDecimal("Discount")
                ' Cost is UnitCost times the raw QuantityInvoice, so it carries the stored
                ' quantity's sign.
                Dim cost = .GetDecimal("UnitCost") * .GetDecimal("QuantityInvoice")

                ' Rounded to the Decimals of the currency detail from
                ' CurrencyDetailInfo.GetObject(1) before use. With 2 decimals, 3.3333 times -3
                ' gives -9.9999, which becomes -10.00.
                cost = Math.Round(cost, CurrencyDetailInfo.GetObject(1).Decimals)
                ' A zero charge would cause a division by zero, so margin is set to 0 instead.
                If charge = 0 Then
                    LoadProperty(_SalesMarginProperty, 0D)
                Else
                    ' Margin is (charge - discount - cost) / charge * 100, rounded to two places
                    ' away from zero. With Charge -100, Discount -10, UnitCost 6 and
                    ' QuantityInvoice -10: cost is -60, the profit term is -100 + 10 + 60 = -30,
                    ' and margin is -30 / -100 * 100 = 30.00.
                    LoadProperty(_SalesMarginProperty, Math.Round((((charge - discount - cost) / charge) * 100), 2, MidpointRounding.AwayFromZero))
                End If

                ' A zero cost would cause a division by zero, so markup is fixed at 100 instead.
                If cost = 0 Then
                    LoadProperty(_SalesMarkupProperty, 100D)
                Else
                    ' Markup divides the same profit term by cost. With the numbers above, -30 /
                    ' -60 * 100 = 50.00.
                    LoadProperty(_SalesMarkupProperty, Math.Round((((charge - discount - cost) / cost) * 100), 2, MidpointRounding.AwayFromZero))
                End If
                ' Gross margin is the unrounded profit term in the stored sign. With the numbers
                ' above it is -30; in margin and markup the signs cancel in the division instead.
                LoadProperty(_GrossMarginProperty, charge - discount - cost)

                LoadProperty(_TransactionIdProperty, .GetInteger("SalesInvoiceId"))
                LoadProperty(_TransactionNumberProperty, .GetString("SalesInvoiceNumber"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' The party is fixed as Customer for this routine, and CustomerId supplies
                ' PartyId.
                LoadProperty(_PartyTypeProperty, PartyType.Customer)
                LoadProperty(_PartyIdProperty, .GetInteger("CustomerId"))

                ' Customer name and code come from the InvoiceCustomerName and InvoiceCustomerCode
                ' columns.
                LoadProperty(_PartyDescriptionProperty, .GetString("InvoiceCustomerName"))
                LoadProperty(_PartyCodeProperty, .GetString("InvoiceCustomerCode"))

                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))

                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))

                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(_ObjectTypeProperty, ObjectType.Customer)

                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

            End With

        End Sub

        ''' <summary>
        ''' Maps a sales credit row with quantities and amounts taken as stored, with no sign
        ''' changes. It computes margin, markup and gross margin with the sales invoice formulas,
        ''' then negates the results.
        ''' </summary>
        Private Sub FetchSalesCredit(edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("SalesCreditLineId"))

                LoadProperty(_AccountTypeNameProperty, .GetString("SalesLineType"))
                ' QuantityCredit is used as stored, and BaseQuantity on the next line multiplies
                ' it by UnitOfMeasureFactor.
                LoadProperty(_QuantityProperty, .GetDecimal("QuantityCredit"))
                LoadProperty(_BaseQuantityProperty, Math.Round(Quantity * .GetDecimal("UnitOfMeasureFactor"), 4, MidpointRounding.AwayFromZero))
                ' Credits read QuantityReturn into DeliveredQuantity and, on the next line,
                ' QuantityBackorder into OrderedQuantity.
                LoadProperty(_DeliveredQuantityProperty, .GetDecimal("QuantityReturn"))
                LoadProperty(_OrderedQuantityProperty, .GetDecimal("QuantityBackorder"))
                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCharge"))
                LoadProperty(_ExtendedPriceProperty, .GetDecimal("Charge"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))

                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))

                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))
                LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitChargeIncl"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_TaxProperty, .GetDecimal("Tax"))
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))

                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeDescriptionProperty, .GetString("SalesRepresentativeName"))

                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                LoadProperty(_SourceOrderNumberProperty, edr.GetString("SalesOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, edr.GetString("SalesOrderReference"))

                'Calculate Sales Margin and Markup
                Dim charge = .GetDecimal("Charge")
                Dim discount = .GetDecimal("Discount")
                ' Cost uses QuantityCredit where the invoice routine uses QuantityInvoice.
                Dim cost = .GetDecimal("UnitCost") * .GetDecimal("QuantityCredit")

                ' Rounded to the same currency precision as in the sales invoice routine.
                cost = Math.Round(cost, CurrencyDetailInfo.GetObject(1).Decimals)
                ' Multiplier applied to the computed margin, markup and gross margin. With Charge
                ' 100, Discount 10, UnitCost 6 and QuantityCredit 10: cost is 60 and the profit
                ' term 30, giving margin -30.00, markup -50.00 and gross margin -30.
                Dim value As Decimal = -1
                If charge = 0 Then
                    LoadProperty(_SalesMarginProperty, 0D)
                Else
                    LoadProperty(_SalesMarginProperty, value * Math.Round((((charge - discount - cost) / charge) * 100), 2, MidpointRounding.AwayFromZero))
                End If

                ' The zero cases bypass the multiplier. A zero charge gives margin 0, and a zero
                ' cost gives markup 100, not -100.
                If cost = 0 Then
                    LoadProperty(_SalesMarkupProperty, 100D)
                Else
                    LoadProperty(_SalesMarkupProperty, value * Math.Round((((charge - discount - cost) / cost) * 100), 2, MidpointRounding.AwayFromZero))
                End If
                ' Unlike margin and markup, gross margin has the multiplier applied to the
                ' unrounded profit term.
                LoadProperty(_GrossMarginProperty, value * (charge - discount - cost))

                ' Parent id and number come from the SalesCreditId and SalesCreditNumber columns.
                LoadProperty(_TransactionIdProperty, .GetInteger("SalesCreditId"))
                LoadProperty(_TransactionNumberProperty, .GetString("SalesCreditNumber"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_PartyTypeProperty, PartyType.Customer)
                LoadProperty(_PartyIdProperty, .GetInteger("CustomerId"))

                LoadProperty(_PartyDescriptionProperty, .GetString("InvoiceCustomerName"))
                LoadProperty(_PartyCodeProperty, .GetString("InvoiceCustomerCode"))

                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))

                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))

                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(_ObjectTypeProperty, ObjectType.Customer)

                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

            End With

        End Sub

        ''' <summary>
        ''' Maps a purchase invoice row with values as stored, taking unit and line amounts from the
        ''' cost columns. No margin, markup or gross margin is computed, so this routine never loads
        ''' those properties.
        ''' </summary>
        Private Sub FetchPurchaseInvoice(edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("PurchaseInvoiceLineId"))

                LoadProperty(_AccountTypeNameProperty, .GetString("PurchaseLineType"))
                LoadProperty(_QuantityProperty, .GetDecimal("QuantityInvoice"))
                LoadProperty(_BaseQuantityProperty, Math.Round(Quantity * .GetDecimal("UnitOfMeasureFactor"), 4, MidpointRounding.AwayFromZero))
                LoadProperty(_DeliveredQuantityProperty, .GetDecimal("QuantityDeliver"))
                LoadProperty(_OrderedQuantityProperty, .GetDecimal("QuantityOrder"))
                ' Purchase lines read UnitCost and, two lines down, Cost where sales lines read
                ' UnitCharge and Charge, so UnitPriceExclusive and ExtendedPrice hold costs here.
                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCost"))
                LoadProperty(_ExtendedPriceProperty, .GetDecimal("Cost"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))

                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))

                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))
                LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitCostIncl"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))

                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                ' Not read from the row: purchases load a fixed 0, and the representative's code
                ' and description stay unloaded.
                LoadProperty(_SalesRepresentativeProperty, 0)
                LoadProperty(_TaxProperty, .GetDecimal("Tax"))
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))

                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))

                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                ' Order number and reference come from the purchase order columns.
                LoadProperty(_SourceOrderNumberProperty, edr.GetString("PurchaseOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, edr.GetString("PurchaseOrderReference"))

                LoadProperty(_TransactionIdProperty, .GetInteger("PurchaseInvoiceId"))
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseInvoiceNumber"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' The party is fixed as Supplier, and SupplierId supplies PartyId.
                LoadProperty(_PartyTypeProperty, PartyType.Supplier)
                LoadProperty(_PartyIdProperty, .GetInteger("SupplierId"))

                LoadProperty(_PartyCodeProperty, .GetString("SupplierCode"))
                LoadProperty(_PartyDescriptionProperty, .GetString("SupplierName"))

                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))

                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))

                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(_ObjectTypeProperty, ObjectType.Supplier)

                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

            End With

        End Sub

        ''' <summary>
        ''' Maps a purchase credit row. It negates Quantity, OrderedQuantity, ExtendedPrice, Total,
        ''' DiscountAmount and Tax, and leaves DeliveredQuantity, unit costs and DiscountPercentage
        ''' as stored. Like the purchase invoice routine, it computes no margins.
        ''' </summary>
        Private Sub FetchPurchaseCredit(edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("PurchaseCreditLineId"))

                LoadProperty(_AccountTypeNameProperty, .GetString("PurchaseLineType"))
                ' Negated before BaseQuantity reads it on the next line, so the base quantity
                ' carries the flipped sign too. A stored -4 with factor 6 gives Quantity 4 and
                ' BaseQuantity 24.
                LoadProperty(_QuantityProperty, -1 * .GetDecimal("QuantityCredit"))
                LoadProperty(_BaseQuantityProperty, Math.Round(Quantity * .GetDecimal("UnitOfMeasureFactor"), 4, MidpointRounding.AwayFromZero))
                ' Unlike the other quantities in this routine, QuantityReturn is not negated.
                LoadProperty(_DeliveredQuantityProperty, .GetDecimal("QuantityReturn"))
                LoadProperty(_OrderedQuantityProperty, -1 * .GetDecimal("QuantityBackorder"))
                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCost"))
                LoadProperty(_ExtendedPriceProperty, -1 * .GetDecimal("Cost"))
                LoadProperty(_TotalProperty, -1 * .GetDecimal("Total"))

                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))

                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, -1 * .GetDecimal("Discount"))
                LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitCostIncl"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))

                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_SalesRepresentativeProperty, 0)
                LoadProperty(_TaxProperty, -1 * .GetDecimal("Tax"))
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))

                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))

                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                LoadProperty(_SourceOrderNumberProperty, edr.GetString("PurchaseOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, edr.GetString("PurchaseOrderReference"))

                ' Parent id and number come from the PurchaseCreditId and PurchaseCreditNumber
                ' columns.
                LoadProperty(_TransactionIdProperty, .GetInteger("PurchaseCreditId"))
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseCreditNumber"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_PartyTypeProperty, PartyType.Supplier)
                LoadProperty(_PartyIdProperty, .GetInteger("SupplierId"))

                LoadProperty(_PartyCodeProperty, .GetString("SupplierCode"))
                LoadProperty(_PartyDescriptionProperty, .GetString("SupplierName"))

                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))

                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))

                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))

                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

                ' Loaded after HasDocument here, unlike in the other routines. The order has no
                ' effect, because neither load depends on the other.
                LoadProperty(_ObjectTypeProperty, ObjectType.Supplier)

            End With

        End Sub

#End Region

    End Class

End Namespace
