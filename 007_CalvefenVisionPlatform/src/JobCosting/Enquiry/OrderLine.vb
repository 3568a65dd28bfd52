' Loads read-only lines of posted sales orders and purchase orders for one job within a date
' range, and exposes them to enquiry and line-viewer screens in a single shape.
' OrderLineInfoList.GetList packs the job id and dates into a nested criteria object. Its fetch
' runs one query over the sales order line and header views, then one over the purchase order
' views, and hands each row to OrderLineInfo.GetObject. GetObject accepts only the two order
' transaction types and goes through the data portal to Child_Fetch, which records the type and
' picks the sales or purchase column mapping. Sales quantities and amounts are stored negated
' while purchase ones keep their sign, so the two kinds of line carry opposite signs for the same
' database values.
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Calvefen.Vision.Platform.Extensions

Namespace JobCosting.Enquiry

    ''' <summary>
    ''' Immutable once fetched: every value is set through LoadProperty in the fetch routines, and
    ''' the public properties only read. It answers two interfaces: ITransactionLineViewerInfo
    ''' through its public members, and Core.IEnquiryDetail through private explicit implementations
    ''' further down.
    ''' </summary>
    <Serializable()> _
    Public Class OrderLineInfo
        Inherits CalvefenReadOnlyBase(Of OrderLineInfo)
        Implements ITransactionLineViewerInfo
        Implements Core.IEnquiryDetail

#Region " ILineViewerInfo "

        ''' <summary>
        ''' Holds the order line's own key, SalesOrderLineId or PurchaseOrderLineId depending on the
        ''' fetch path. Id overrides the base class property and also serves as the viewer's
        ''' TransactionLineId, so one value feeds both.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id, "Id")
        Public Overrides ReadOnly Property Id As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

#End Region

#Region " Properties "

        ''' <summary>
        ''' Header key of the order the line belongs to, SalesOrderId or PurchaseOrderId; it is also
        ''' what IEnquiryDetail.TransactionId returns.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.TransactionId, "Transaction Id")
        Public ReadOnly Property TransactionId As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set first in Child_Fetch from the caller's argument rather than read from a column, so
        ''' for any object built by GetObject it is SalesOrder or PurchaseOrder.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(p) p.TransactionType, "Transaction Type")
        Public ReadOnly Property TransactionType As TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TransactionNumber, "Transaction Number")
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.TransactionDate, "Transaction Date")
        Public ReadOnly Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Ordered quantity, negated for sales lines and kept as read for purchase lines. Example:
        ''' a sales line ordering 10 gives -10, while a purchase line ordering 10 gives 10.
        ''' </summary>
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.Quantity)
        Public ReadOnly Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' Quantity still to be received, filled only on the purchase path; sales lines load zero
        ''' here and put their outstanding quantity in DueOut instead.
        ''' </summary>
        Private Shared ReadOnly _DueInProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.DueIn)
        Public ReadOnly Property DueIn As Decimal
            Get
                Return GetProperty(_DueInProperty)
            End Get
        End Property

        ''' <summary>
        ''' Quantity still to be delivered, filled only on the sales path; purchase lines load zero.
        ''' Unlike Quantity it is not negated, so an outstanding sales quantity reads positive.
        ''' </summary>
        Private Shared ReadOnly _DueOutProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.DueOut)
        Public ReadOnly Property DueOut As Decimal
            Get
                Return GetProperty(_DueOutProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unit price before tax: negated UnitCharge on sales lines, UnitCost as read on purchase
        ''' lines.
        ''' </summary>
        Private Shared ReadOnly _UnitPriceExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.UnitPriceExclusive)
        Public ReadOnly Property UnitPriceExclusive As Decimal
            Get
                Return GetProperty(_UnitPriceExclusiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Line value from the Charge column for sales (negated) or the Cost column for purchases.
        ''' </summary>
        Private Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.ExtendedPrice)
        Public ReadOnly Property ExtendedPrice As Decimal
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Line total, negated for sales and taken as read for purchases, following the same sign
        ''' rule as the other amounts.
        ''' </summary>
        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.Total)
        Public ReadOnly Property Total As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' Customer for sales lines and Supplier for purchase lines, fixed by the fetch path rather
        ''' than read from a column; PartyTypeName formats it for display.
        ''' </summary>
        Private Shared ReadOnly _PartyTypeProperty As PropertyInfo(Of PartyType) = RegisterProperty(Of PartyType)(Function(o) o.PartyType)
        Public ReadOnly Property PartyType As PartyType
            Get
                Return GetProperty(_PartyTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' CustomerId or SupplierId, depending on the path. It is also the value returned as
        ''' IEnquiryDetail.ObjectId.
        ''' </summary>
        Private Shared ReadOnly _PartyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.PartyId)
        Public ReadOnly Property PartyId As Integer
            Get
                Return GetProperty(_PartyIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' True only when the row's IsLineOutstanding column is zero; any other value leaves it
        ''' False.
        ''' </summary>
        Private Shared ReadOnly _CompletedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o) o.Completed)
        Public ReadOnly Property Completed As Boolean
            Get
                Return GetProperty(_CompletedProperty)
            End Get
        End Property

        ''' <summary>
        ''' The row's LineNo column; this public value is not what IEnquiryDetail.LineNumber
        ''' reports.
        ''' </summary>
        Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.LineNumber)
        Public ReadOnly Property LineNumber As Integer
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.TaxCode)
        Public ReadOnly Property TaxCode As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Created and last-modified user names and times are copied as read on both paths.
        ''' </summary>
        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.CreatedBy)
        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(o) o.CreatedOn)
        Public ReadOnly Property CreatedOn As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(o) o.DeliveryDate)
        Public ReadOnly Property DeliveryDate As Date
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Discount percentage and discount amount are copied as read on both paths; unlike prices,
        ''' they are not negated for sales lines.
        ''' </summary>
        Private Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.DiscountPercentage)
        Public ReadOnly Property DiscountPercentage As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        Private Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.DiscountAmount)
        Public ReadOnly Property DiscountAmount As Decimal
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(o) o.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unit price including tax: negated UnitChargeIncl for sales, UnitCostIncl as read for
        ''' purchases.
        ''' </summary>
        Private Shared ReadOnly _UnitPriceInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.UnitPriceInclusive)
        Public ReadOnly Property UnitPriceInclusive As Decimal
            Get
                Return GetProperty(_UnitPriceInclusiveProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.AnalysisCode)
        Public ReadOnly Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Project)
        Public ReadOnly Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Reference)
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Sales representative id, code and name are loaded only on the sales path; purchase lines
        ''' leave all three unloaded.
        ''' </summary>
        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.SalesRepresentative)
        Public ReadOnly Property SalesRepresentative As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Tax amount, multiplied by -1 for sales lines and left as read for purchase lines.
        ''' </summary>
        Private Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(o) o.Tax)
        Public ReadOnly Property Tax As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' On both paths this holds the same header id as TransactionId, and SourceOrderLineId
        ''' below matches Id, so IEnquiryDetail reports each line as its own source order line.
        ''' </summary>
        Private Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SourceOrderId, "Source Order Id")
        Public ReadOnly Property SourceOrderId As Integer
            Get
                Return GetProperty(_SourceOrderIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SourceOrderLineId, "Source Order Id")
        Public ReadOnly Property SourceOrderLineId As Integer
            Get
                Return GetProperty(_SourceOrderLineIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Computed on each read, not stored: the enum member name passed through the
        ''' ToFriendlyName extension.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return Me.TransactionType.ToString().ToFriendlyName()
            End Get
        End Property

        ''' <summary>
        ''' Code and name of the customer or supplier, taken from OrderCustomerCode and
        ''' OrderCustomerName for sales, or from SupplierCode and SupplierName for purchases.
        ''' </summary>
        Private Shared ReadOnly _PartyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PartyCode, "Party Code")
        Public ReadOnly Property PartyCode As String
            Get
                Return GetProperty(_PartyCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _PartyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PartyDescription, "Party Description")
        Public ReadOnly Property PartyDescription As String
            Get
                Return GetProperty(_PartyDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' The paired Code and Description properties in this block are display text read alongside
        ''' their id columns (TaxCodeId, AnalysisCodeId, ProjectId, SalesRepresentativeId), so a
        ''' screen can show them without another lookup.
        ''' </summary>
        Private Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TaxCodeCode, "Tax Code Code")
        Public ReadOnly Property TaxCodeCode As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TaxCodeDescription, "Tax Code Description")
        Public ReadOnly Property TaxCodeDescription As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AnalysisCodeCode, "Analysis Code Code")
        Public ReadOnly Property AnalysisCodeCode As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AnalysisCodeDescription, "Analysis Code Description")
        Public ReadOnly Property AnalysisCodeDescription As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SalesRepresentativeCode, "Sales Representative Code")
        Public ReadOnly Property SalesRepresentativeCode As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesRepresentativeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SalesRepresentativeDescription, "Sales Representative Description")
        Public ReadOnly Property SalesRepresentativeDescription As String
            Get
                Return GetProperty(_SalesRepresentativeDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ProjectCode, "Project Code")
        Public ReadOnly Property ProjectCode As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ProjectDescription, "Project Description")
        Public ReadOnly Property ProjectDescription As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unit of measure code and description are registered Protected rather than Private, so a
        ''' derived class can load them as well.
        ''' </summary>
        Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.UnitOfMeasureCode, "Unit Of Measure Code")
        Public ReadOnly Property UnitOfMeasureCode As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.UnitOfMeasureDescription, "Unit Of Measure Description")
        Public ReadOnly Property UnitOfMeasureDescription As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Notes, "Notes")
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property


        ''' <summary>
        ''' The property is Private, so outside code sees it only through IEnquiryDetail.ObjectType.
        ''' The fetch paths set it to Customer or Supplier to match PartyType.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(p) p.ObjectType, "Object Type")
        Private ReadOnly Property ObjectType As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

#Region " Extended Properties "

        Protected Shared ReadOnly _TransactionUsedorCompleteProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o) o.TransactionUsedorComplete)
        Public ReadOnly Property TransactionUsedorComplete As Boolean
            Get
                Return GetProperty(_TransactionUsedorCompleteProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LineUsedorCompleteProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o) o.LineUsedorComplete)
        Public ReadOnly Property LineUsedorComplete As Boolean
            Get
                Return GetProperty(_LineUsedorCompleteProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from the HasDocument column only on the sales path; purchase lines never load it.
        ''' </summary>
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o) o.HasDocument)
        Public ReadOnly Property HasDocument As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(New PropertyInfo(Of Integer)("ObjectId", "Object Id"))

#End Region

#End Region


#Region " Enquiry iterface Implementation "

        ''' <summary>
        ''' The IEnquiryDetail members are implemented privately, so callers reach them only through
        ''' the interface. This one reports 0 even though the public LineNumber holds the row's
        ''' LineNo.
        ''' </summary>
        Private ReadOnly Property LineNumber1 As Integer Implements Core.IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Widens the stored, non-nullable TransactionType to the nullable form the interface
        ''' declares.
        ''' </summary>
        Private ReadOnly Property TransactionType1 As Core.Enumerations.TransactionType? Implements Core.IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property TransactionId1 As Integer Implements Core.IEnquiryDetail.TransactionId
            Get
                Return TransactionId
            End Get
        End Property

        ''' <summary>
        ''' Order lines have no alternate transaction: the type comes back as Nothing, and the id
        ''' below as 0.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType As Core.Enumerations.TransactionType? Implements Core.IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId As Integer Implements Core.IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The interface's object id is the party id, so together with ObjectType it names a
        ''' customer or supplier record.
        ''' </summary>
        Private ReadOnly Property ObjectId1 As Integer Implements Core.IEnquiryDetail.ObjectId
            Get
                Return PartyId
            End Get
        End Property

        Private ReadOnly Property ObjectType1 As Core.Enumerations.ObjectType Implements Core.IEnquiryDetail.ObjectType
            Get
                Return ObjectType
            End Get
        End Property

        ''' <summary>
        ''' Order lines carry no audit number, so the interface gets an empty string.
        ''' </summary>
        Private ReadOnly Property AuditNo As String Implements Core.IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Both source members forward the values loaded in the fetch paths, which equal the line's
        ''' own header and line ids.
        ''' </summary>
        Private ReadOnly Property SourceOrderId1 As Integer Implements Core.IEnquiryDetail.SourceOrderId
            Get
                Return Me.SourceOrderId
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId1 As Integer Implements Core.IEnquiryDetail.SourceOrderLineId
            Get
                Return Me.SourceOrderLineId
            End Get
        End Property

        ''' <summary>
        ''' Friendly display text for PartyType, built the same way as TransactionTypeName.
        ''' </summary>
        Public ReadOnly Property PartyTypeName As String
            Get
                Return Me.PartyType.ToString().ToFriendlyName()
            End Get
        End Property

#End Region

#Region " Constructors "

        Protected Sub New()
            'require factory method to ensure correct data reader is passed into constructor
        End Sub

#End Region

#Region " Creation "

#Region " Factory Methods "

        ''' <summary>
        ''' The only entry point for building a line; the list fetch calls it once per reader row.
        ''' It checks the type before calling the data portal, which passes both arguments on to
        ''' Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader, salesPurchaseTransactionType As TransactionType) As OrderLineInfo
            If (salesPurchaseTransactionType = TransactionType.PurchaseOrder OrElse salesPurchaseTransactionType = TransactionType.SalesOrder) Then
                Return DataPortal.FetchChild(Of OrderLineInfo)(edr, salesPurchaseTransactionType)
            End If
            ' Reached for any type other than SalesOrder or PurchaseOrder, so no half-loaded
            ' object is ever returned.
            Throw New InvalidOperationException("Only sales and purchase order transaction types are allowed")
        End Function


#End Region

#Region " Data Portal "

        ''' <summary>
        ''' The data portal calls this with GetObject's arguments. The type is stored before the
        ''' branch so it is set whichever mapping runs.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, salesPurchaseTransactionType As TransactionType)
            Me.LoadProperty(_TransactionTypeProperty, salesPurchaseTransactionType)
            ' GetObject has already ruled out other types, so exactly one of these branches runs.
            If salesPurchaseTransactionType = TransactionType.SalesOrder Then
                Me.FetchSalesOrder(edr)
            ElseIf salesPurchaseTransactionType = TransactionType.PurchaseOrder Then
                Me.FetchPurchaseOrder(edr)
            End If
        End Sub

        ''' <summary>
        ''' Maps one sales order row onto the properties. The reader must be positioned on a row
        ''' that carries both line and header columns, which the list query's join provides.
        ''' </summary>
        Private Sub FetchSalesOrder(edr As ExtendedSafeDataReader)
            With edr
                Me.LoadProperty(_IdProperty, .GetInteger("SalesOrderLineId"))
                ' On this path, quantities and money values are multiplied by -1; discount values
                ' and DueOut are not.
                Me.LoadProperty(_QuantityProperty, -1 * .GetDecimal("QuantityOrdered"))
                Me.LoadProperty(_DueInProperty, 0)
                ' Outstanding quantity is ordered minus delivered plus returned, so returned goods
                ' count as outstanding again. Example: ordered 10, delivered 6 and returned 1
                ' gives DueOut 5, while Quantity holds -10.
                Me.LoadProperty(_DueOutProperty, .GetDecimal("QuantityOrdered") - .GetDecimal("QuantityDelivered") + .GetDecimal("QuantityReturned"))
                Me.LoadProperty(_UnitPriceExclusiveProperty, (-1 * .GetDecimal("UnitCharge")))
                Me.LoadProperty(_ExtendedPriceProperty, (-1 * .GetDecimal("Charge")))
                Me.LoadProperty(_TotalProperty, (-1 * .GetDecimal("Total")))
                Me.LoadProperty(_CompletedProperty, .GetInteger("IsLineOutstanding") = 0)
                Me.LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
                Me.LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                Me.LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                Me.LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                Me.LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))
                Me.LoadProperty(_UnitPriceInclusiveProperty, -1 * .GetDecimal("UnitChargeIncl"))
                Me.LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                Me.LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                Me.LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                Me.LoadProperty(_TaxProperty, .GetDecimal("Tax") * -1)
                ' Source ids come from the same columns as Id and TransactionId. SourceOrderId is
                ' loaded again further down with the same SalesOrderId value.
                Me.LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SalesOrderLineId"))
                Me.LoadProperty(_SourceOrderIdProperty, .GetInteger("SalesOrderId"))
                Me.LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                Me.LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                Me.LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                Me.LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                Me.LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                Me.LoadProperty(_SalesRepresentativeDescriptionProperty, .GetString("SalesRepresentativeName"))
                Me.LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                Me.LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                Me.LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                Me.LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                Me.LoadProperty(_NotesProperty, .GetString("Notes"))
                'key line
                Me.LoadProperty(_TransactionIdProperty, .GetInteger("SalesOrderId"))
                Me.LoadProperty(_SourceOrderIdProperty, .GetInteger("SalesOrderId"))
                Me.LoadProperty(_TransactionNumberProperty, .GetString("SalesOrderNumber"))
                Me.LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' Party type and object type are fixed by this path rather than read, so every
                ' sales line names a customer.
                Me.LoadProperty(_PartyTypeProperty, PartyType.Customer)
                Me.LoadProperty(_PartyIdProperty, .GetInteger("CustomerId"))
                Me.LoadProperty(_PartyDescriptionProperty, .GetString("OrderCustomerName"))
                Me.LoadProperty(_PartyCodeProperty, .GetString("OrderCustomerCode"))
                Me.LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                Me.LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                Me.LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                Me.LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                Me.LoadProperty(_ReferenceProperty, .GetString("Reference"))
                Me.LoadProperty(_ObjectTypeProperty, ObjectType.Customer)
                Me.LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            End With
        End Sub

        ''' <summary>
        ''' Purchase counterpart of FetchSalesOrder. It loads the same properties except the sales
        ''' representative fields and HasDocument, and amounts keep the sign they have in the
        ''' database.
        ''' </summary>
        Private Sub FetchPurchaseOrder(edr As ExtendedSafeDataReader)
            With edr
                Me.LoadProperty(_IdProperty, .GetInteger("PurchaseOrderLineId"))
                Me.LoadProperty(_QuantityProperty, .GetDecimal("QuantityOrdered"))
                ' Same formula as the sales DueOut, but stored in DueIn. Example: ordered 10,
                ' delivered 6 and returned 1 gives DueIn 5, with Quantity 10.
                Me.LoadProperty(_DueInProperty, .GetDecimal("QuantityOrdered") - .GetDecimal("QuantityDelivered") + .GetDecimal("QuantityReturned"))
                Me.LoadProperty(_DueOutProperty, 0)
                ' The cost columns (UnitCost, Cost, UnitCostIncl) fill the price properties that
                ' sales lines fill from charge columns.
                Me.LoadProperty(_UnitPriceExclusiveProperty, (.GetDecimal("UnitCost")))
                Me.LoadProperty(_ExtendedPriceProperty, (.GetDecimal("Cost")))
                Me.LoadProperty(_TotalProperty, (.GetDecimal("Total")))
                Me.LoadProperty(_CompletedProperty, .GetInteger("IsLineOutstanding") = 0)
                Me.LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
                Me.LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                Me.LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                Me.LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                Me.LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))
                Me.LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitCostIncl"))
                Me.LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                Me.LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                Me.LoadProperty(_TaxProperty, .GetDecimal("Tax"))
                Me.LoadProperty(_SourceOrderLineIdProperty, .GetInteger("PurchaseOrderLineId"))
                Me.LoadProperty(_SourceOrderIdProperty, .GetInteger("PurchaseOrderId"))
                Me.LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                Me.LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                Me.LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                Me.LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                Me.LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                Me.LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))
                Me.LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                Me.LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))
                Me.LoadProperty(_NotesProperty, .GetString("Notes"))
                'key line
                Me.LoadProperty(_TransactionIdProperty, .GetInteger("PurchaseOrderId"))
                Me.LoadProperty(_SourceOrderIdProperty, .GetInteger("PurchaseOrderId"))
                Me.LoadProperty(_TransactionNumberProperty, .GetString("PurchaseOrderNumber"))
                Me.LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' Every purchase line names a supplier; ObjectType is set to match at the end of
                ' the block.
                Me.LoadProperty(_PartyTypeProperty, PartyType.Supplier)
                Me.LoadProperty(_PartyIdProperty, .GetInteger("SupplierId"))
                Me.LoadProperty(_PartyCodeProperty, .GetString("SupplierCode"))
                Me.LoadProperty(_PartyDescriptionProperty, .GetString("SupplierName"))
                Me.LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                Me.LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                Me.LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                Me.LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                Me.LoadProperty(_ReferenceProperty, .GetString("Reference"))
                Me.LoadProperty(_ObjectTypeProperty, ObjectType.Supplier)
            End With
        End Sub

#End Region

#End Region

    End Class

    ''' <summary>
    ''' Read-only list that combines sales and purchase order lines for one job. Its private
    ''' constructor forces creation through GetList and the data portal.
    ''' </summary>
    <Serializable()> _
    Public Class OrderLineInfoList
        Inherits CalvefenReadOnlyListBase(Of OrderLineInfoList, OrderLineInfo)

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Creation "

        ''' <summary>
        ''' The argument order differs from the criteria constructor: GetList takes the account id
        ''' first and passes it last to JobTransactionViewCriteria. The account id is matched
        ''' against the JobId column of the line views.
        ''' </summary>
        Friend Shared Function GetList(accountId As Integer, startDate As Date, endDate As Date) As OrderLineInfoList
            Return DataPortal.Fetch(Of OrderLineInfoList)(New JobTransactionViewCriteria(startDate, endDate, accountId))
        End Function

#End Region

#Region " Data Portal "

        ''' <summary>
        ''' Runs both queries on one connection and one command, appending sales lines first and
        ''' purchase lines after. Neither query has an ORDER BY, so rows within each group come in
        ''' whatever order the database returns them.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As JobTransactionViewCriteria)

            ' The base list blocks Add while it is read-only, so it is unlocked for the load and
            ' locked again at the end.
            Me.IsReadOnly = False

            ' Turned off so that adding many rows does not raise a change event for each one; it
            ' is restored after loading.
            RaiseListChangedEvents = False

            ' Both Using blocks dispose the connection manager and the command once the two result
            ' sets have been read.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Uses the platform's extended timeout value instead of the command's default.
                    cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut

                    ' Joins the line view to the header view on the order id and returns only
                    ' posted headers (IsPosted = 1) whose TransactionDate lies between StartDate
                    ' and EndDate, both ends included. Only fixed view and column names go into
                    ' the format placeholders; the job id and dates are sent as parameters.
                    cmd.CommandText =
                        String.Format("SELECT L.*, H.* 
                              FROM {0} L 
                              INNER JOIN {1} H 
                                ON L.{2} = H.{3} 
                              WHERE L.{4} = @JobId 
                                AND H.{5} >= @StartDate 
                                AND H.{6} <= @EndDate 
                                AND H.{7} = 1",
                                      "[dr].[SalesOrderLineExpanded]",
                                      "[dr].[SalesOrderExpanded]",
                                      "SalesOrderId",
                                      "SalesOrderId",
                                      "JobId",
                                      "TransactionDate",
                                      "TransactionDate",
                                      "IsPosted")
                    ' These three parameters are added once and stay on the command, so the
                    ' purchase query below reuses them without adding them again.
                    cmd.Parameters.AddWithValue("@JobId", criteria.AccountId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    ' Each row becomes one sales OrderLineInfo. The reader is disposed before the
                    ' command is reused.
                    Using sdr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While sdr.Read
                            Me.Add(OrderLineInfo.GetObject(sdr, TransactionType.SalesOrder))
                        End While
                    End Using

                    ' Same shape as the sales query, run against the purchase order views;
                    ' replacing CommandText leaves the earlier parameters in place for it.
                    cmd.CommandText =
                        String.Format("SELECT L.*, H.*
                            FROM {0} L
                            INNER JOIN {1} H
                                ON L.{2} = H.{3}
                            WHERE L.{4} = @JobId
                              AND H.{5} >= @StartDate
                              AND H.{6} <= @EndDate
                              AND H.{7} = 1",
                                      "[cr].[PurchaseOrderLineExpanded]",
                                      "[cr].[PurchaseOrderExpanded]",
                                      "PurchaseOrderId",
                                      "PurchaseOrderId",
                                      "JobId",
                                      "TransactionDate",
                                      "TransactionDate",
                                      "IsPosted")
                    ' The sales reader has already been closed by its Using block, so this
                    ' ExecuteReader can run on the same connection.
                    Using sdr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While sdr.Read
                            Me.Add(OrderLineInfo.GetObject(sdr, TransactionType.PurchaseOrder))
                        End While
                    End Using
                End Using
            End Using

            ' Relocks the list and re-enables change events once both result sets are loaded.
            Me.IsReadOnly = True

            RaiseListChangedEvents = True

        End Sub

#End Region

#Region "JobTransactionViewCriteria nested"

        ''' <summary>
        ''' Carries the job id and date range from GetList to DataPortal_Fetch. It is serializable
        ''' so the data portal can move it, and its values are fixed at construction.
        ''' </summary>
        <Serializable>
        Private Class JobTransactionViewCriteria
            Inherits CriteriaBase

            Private _startDate As Date
            Public ReadOnly Property StartDate As Date
                Get
                    Return _startDate
                End Get
            End Property

            Private _endDate As Date
            Public ReadOnly Property EndDate As Date
                Get
                    Return _endDate
                End Get
            End Property

            Private _accountId As Integer
            Public ReadOnly Property AccountId As Integer
                Get
                    Return _accountId
                End Get
            End Property

            ''' <summary>
            ''' Parameters come in the order start, end, account, which is the reverse of the
            ''' account-first order GetList takes.
            ''' </summary>
            Public Sub New(startDate As Date, endDate As Date, accountId As Integer)
                _startDate = startDate
                _endDate = endDate
                _accountId = accountId
            End Sub

        End Class

#End Region

    End Class

End Namespace
