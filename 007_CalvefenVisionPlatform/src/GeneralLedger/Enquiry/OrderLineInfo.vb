' Holds one read-only line of a sales order or a purchase order for enquiry screens, loaded from
' the current row of an ExtendedSafeDataReader. GetObject rejects other transaction types, then
' DataPortal.FetchChild calls Child_Fetch. Child_Fetch records the type and hands off to
' FetchSalesOrder or FetchPurchaseOrder, which map that side's columns onto one shared set of
' registered properties. Sales lines store quantity, extended price, total, discount and tax
' negated; purchase lines store them as read. Each property is read-only after the fetch, and the
' ITransactionLineViewerInfo and IEnquiryDetail members expose either these loaded values or fixed
' constants.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.GeneralLedger.Enquiry

Namespace GeneralLedger.Enquiry

    ''' <summary>
    ''' Represents a sales or a purchase order line
    ''' </summary>
    ''' <remarks>
    ''' This object has been coded in this way to save the team from
    ''' duplicating fields that are similar over multiple classes. We realise
    ''' that this is not ideal OO practice and would suggest it be refactored
    ''' in future version when not merely trying to extend a standard product.
    ''' </remarks>
    <Serializable()> _
    Public Class OrderLineInfo : Inherits CalvefenReadOnlyBase(Of OrderLineInfo)
        Implements ITransactionLineViewerInfo, IEnquiryDetail

#Region " Business Methods "

        ''' <summary>
        ''' Loaded from SalesOrderLineId or PurchaseOrderLineId, so it is the line's own key. It
        ''' overrides the base Id, serves as ITransactionLineViewerInfo.TransactionLineId, and is
        ''' returned again by IEnquiryDetail.SourceOrderLineId.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Both fetches fill this from the order header key (SalesOrderId or PurchaseOrderId), so
        ''' it always equals HeaderId.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Despite its name this is an Integer. It holds the customer id (OrderCustomerId) for a
        ''' sales line or the supplier id (SupplierId) for a purchase line. The readable name is in
        ''' PartyDescription, and IEnquiryDetail.ObjectId returns this value.
        ''' </summary>
        Private Shared ReadOnly _PartyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PartyName)
        Public ReadOnly Property PartyName() As Integer
            Get
                Return GetProperty(_PartyProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PartyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyCode)
        Public ReadOnly Property PartyCode() As String
            Get
                Return GetProperty(_PartyCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _PartyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyDescription)
        Public ReadOnly Property PartyDescription() As String
            Get
                Return GetProperty(_PartyDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Fixed by the fetch branch rather than read from a column: Customer for sales lines,
        ''' Supplier for purchase lines.
        ''' </summary>
        Protected Shared ReadOnly _PartyTypeProperty As PropertyInfo(Of PartyType) = RegisterProperty(Of PartyType)(Function(c) c.PartyType)
        Public ReadOnly Property PartyType() As PartyType
            Get
                Return GetProperty(_PartyTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Derived on each read from the enum member's name through the ToFriendlyName extension;
        ''' nothing is stored for it.
        ''' </summary>
        Public ReadOnly Property PartyTypeName() As String
            Get
                Return PartyType.ToString.ToFriendlyName
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Public ReadOnly Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
        Public ReadOnly Property ProjectCode() As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
        Public ReadOnly Property ProjectDescription() As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Numeric analysis code id; AnalysisCodeCode and AnalysisCodeDescription come from the
        ''' same row in both branches.
        ''' </summary>
        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Public ReadOnly Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeCode)
        Public ReadOnly Property AnalysisCodeCode() As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)
        Public ReadOnly Property AnalysisCodeDescription() As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' The three sales representative properties are loaded only by FetchSalesOrder. Purchase
        ''' lines keep each property's registered default.
        ''' </summary>
        Protected Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        Public ReadOnly Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeCode)
        Public ReadOnly Property SalesRepresentativeCode() As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SalesRepresentativeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeName)
        Public ReadOnly Property SalesRepresentativeName() As String
            Get
                Return GetProperty(_SalesRepresentativeNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Sign depends on the side. A sales line that ordered 10 holds -10, while a purchase line
        ''' that ordered 10 holds 10.
        ''' </summary>
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property
        ''' <summary>
        ''' Outstanding quantity for purchase lines only; sales lines load 0 here and put their
        ''' outstanding amount in DueOut.
        ''' </summary>
        Protected Shared ReadOnly _DueInProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DueIn)
        Public ReadOnly Property DueIn() As Decimal
            Get
                Return GetProperty(_DueInProperty)
            End Get
        End Property
        ''' <summary>
        ''' Outstanding quantity for sales lines only, kept positive even though the sales Quantity
        ''' is negated; purchase lines load 0.
        ''' </summary>
        Protected Shared ReadOnly _DueOutProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DueOut)
        Public ReadOnly Property DueOut() As Decimal
            Get
                Return GetProperty(_DueOutProperty)
            End Get
        End Property
        ''' <summary>
        ''' True only when the IsLineOutstanding column is 0; any other value marks the line as
        ''' still outstanding.
        ''' </summary>
        Private Shared ReadOnly _CompletedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Completed)
        Public ReadOnly Property Completed() As Boolean
            Get
                Return GetProperty(_CompletedProperty)
            End Get
        End Property
        ''' <summary>
        ''' Comes from UnitCharge on sales lines or UnitCost on purchase lines, and is not negated
        ''' on either side.
        ''' </summary>
        Protected Shared ReadOnly _UnitPriceExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitPriceExclusive)
        Public ReadOnly Property UnitPriceExclusive() As Decimal
            Get
                Return GetProperty(_UnitPriceExclusiveProperty)
            End Get
        End Property
        ''' <summary>
        ''' Sales lines read this from UnitChargeIncl. Purchase lines have no such column, so
        ''' FetchPurchaseOrder derives it from the totals and leaves it at 0 when Quantity is 0.
        ''' </summary>
        Protected Shared ReadOnly _UnitPriceInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitPriceInclusive)
        Public ReadOnly Property UnitPriceInclusive() As Decimal
            Get
                Return GetProperty(_UnitPriceInclusiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Comes from Charge (negated) on sales lines or Cost (as read) on purchase lines; the
        ''' purchase unit-inclusive calculation subtracts it from Total.
        ''' </summary>
        Protected Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExtendedPrice)
        Public ReadOnly Property ExtendedPrice() As Decimal
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property
        ''' <summary>
        ''' The percentage is never negated, unlike DiscountAmount on sales lines.
        ''' </summary>
        Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountPercentage)
        Public ReadOnly Property DiscountPercentage() As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property
        ''' <summary>
        ''' Negated for sales lines, so a discount of 5 reads as -5; purchase lines keep the sign
        ''' read.
        ''' </summary>
        Private Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountAmount)
        Public ReadOnly Property DiscountAmount() As Decimal
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property
        ''' <summary>
        ''' Numeric tax code id; TaxCodeCode and TaxCodeDescription are read alongside it in both
        ''' branches.
        ''' </summary>
        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
        Public ReadOnly Property TaxCode() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeCode)
        Public ReadOnly Property TaxCodeCode() As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeDescription)
        Public ReadOnly Property TaxCodeDescription() As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property
        ''' <summary>
        ''' Tax amount, negated for sales lines and kept as read for purchase lines.
        ''' </summary>
        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
        Public ReadOnly Property Tax() As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property
        Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.DeliveryDate)
        Public ReadOnly Property DeliveryDate() As DateTime
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' The four source document properties come from the same column names in both branches.
        ''' </summary>
        Protected Shared ReadOnly _SourceDocumentIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceDocumentId)
        Public ReadOnly Property SourceDocumentId() As Integer
            Get
                Return GetProperty(_SourceDocumentIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceDocumentTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceDocumentType)
        Public ReadOnly Property SourceDocumentType() As String
            Get
                Return GetProperty(_SourceDocumentTypeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceDocumentNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceDocumentNumber)
        Public ReadOnly Property SourceDocumentNumber() As String
            Get
                Return GetProperty(_SourceDocumentNumberProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceLineId)
        Public ReadOnly Property SourceLineId() As Integer
            Get
                Return GetProperty(_SourceLineIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Both fetches load 0 here and in SourceOrderLineId. The IEnquiryDetail members with these
        ''' names return HeaderId and Id instead of these properties.
        ''' </summary>
        Protected Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderId)
        Public ReadOnly Property SourceOrderId() As Integer
            Get
                Return GetProperty(_SourceOrderIdProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderLineId)
        Public ReadOnly Property SourceOrderLineId() As Integer
            Get
                Return GetProperty(_SourceOrderLineIdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Line total, negated for sales lines. On purchase lines it also feeds the
        ''' UnitPriceInclusive derivation.
        ''' </summary>
        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' The order header key; IEnquiryDetail.SourceOrderId returns it.
        ''' </summary>
        Protected Shared ReadOnly _HeaderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.HeaderId)
        Public ReadOnly Property HeaderId() As Integer
            Get
                Return GetProperty(_HeaderIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' The audit fields (created and last modified, on and by) are read from identically named
        ''' columns for both order kinds.
        ''' </summary>
        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn() As DateTime
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from the TransactionDate column, separate from CreatedOn and DeliveryDate.
        ''' </summary>
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set in Child_Fetch from the argument passed to GetObject, not from the reader. After the
        ''' guard it can only be SalesOrder or PurchaseOrder.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As Enumerations.TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Computed on each read from TransactionType through ToFriendlyName, like PartyTypeName.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return Me.TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Private, and reachable from outside only through IEnquiryDetail.ObjectType. Set to
        ''' Customer or Supplier so that, together with the party id, it identifies the
        ''' counterparty.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of Enumerations.ObjectType) = RegisterProperty(Of Enumerations.ObjectType)(Function(c) c.ObjectType)
        Private ReadOnly Property ObjectType() As Enumerations.ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionUsedorCompleteProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.TransactionUsedorComplete)
        Public ReadOnly Property TransactionUsedorComplete() As Boolean
            Get
                Return GetProperty(_TransactionUsedorCompleteProperty)
            End Get
        End Property
        Protected Shared ReadOnly _LineUsedorCompleteProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LineUsedorComplete)
        Public ReadOnly Property LineUsedorComplete() As Boolean
            Get
                Return GetProperty(_LineUsedorCompleteProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from the HasDocument column in both branches.
        ''' </summary>
        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

#End Region

#Region "Transaction Line Interface"

        ''' <summary>
        ''' Order lines report no line number through IEnquiryDetail; this is always 0.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The interface expects a nullable type. The loaded TransactionType is widened into it, so
        ''' this never returns Nothing here.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType() As System.Nullable(Of Enumerations.TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_TransactionId() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return TransactionId
            End Get
        End Property

        ''' <summary>
        ''' Order lines have no alternate transaction, so the type is Nothing and the id below is 0.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType() As System.Nullable(Of Enumerations.TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Returns the party id held in PartyName. Paired with ObjectType, it points enquiry code
        ''' at the customer or supplier record.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return PartyName
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_ObjectType() As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType
            End Get
        End Property

        ''' <summary>
        ''' No audit number is kept for order lines, so an empty string is returned.
        ''' </summary>
        Private ReadOnly Property AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Maps the interface's source order to this line's own header, not to the SourceOrderId
        ''' property, which is always 0.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_SourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return HeaderId
            End Get
        End Property

        ''' <summary>
        ''' Likewise returns the line's own Id rather than the SourceOrderLineId property.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Id
            End Get
        End Property

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Non-public so that callers go through GetObject; DataPortal.FetchChild creates the
        ''' instance itself.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Instantiates a new <see cref="OrderLineInfo" /> instance from the 
        ''' supplied <see cref="ExtendedSafeDataReader" /> for the specified 
        ''' <see cref="Enumerations.TransactionType" />
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, ByVal SalesPurchaseTransactionType As Enumerations.TransactionType) As OrderLineInfo
            ' Guard: any type other than PurchaseOrder or SalesOrder throws before a fetch starts.
            ' Child_Fetch's If/ElseIf therefore always takes one of its two branches.
            If SalesPurchaseTransactionType <> Enumerations.TransactionType.PurchaseOrder AndAlso SalesPurchaseTransactionType <> Enumerations.TransactionType.SalesOrder Then
                Throw New InvalidOperationException("Only sales and purchase order transaction types are allowed")
            End If
            ' FetchChild builds the object and invokes Child_Fetch with these same two arguments.
            ' The reader is not advanced here, so the caller must already have it positioned on
            ' the row to load.
            Return DataPortal.FetchChild(Of OrderLineInfo)(dr, SalesPurchaseTransactionType)
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Loads the transaction type first, then lets exactly one branch fill every other property
        ''' from the reader's current row.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal SalesPurchaseTransactionType As Enumerations.TransactionType)

            LoadProperty(_TransactionTypeProperty, SalesPurchaseTransactionType)

            If SalesPurchaseTransactionType = Enumerations.TransactionType.SalesOrder Then
                FetchSalesOrder(edr)
            ElseIf SalesPurchaseTransactionType = Enumerations.TransactionType.PurchaseOrder Then
                FetchPurchaseOrder(edr)
            End If

        End Sub

        ''' <summary>
        ''' Maps a sales order row. Monetary amounts and Quantity are negated so that sales lines
        ''' carry the opposite sign to purchase lines, while unit prices and the discount percentage
        ''' keep the sign read.
        ''' </summary>
        Private Sub FetchSalesOrder(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("SalesOrderLineId"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                ' analysis code
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))

                ' sales rep
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))

                ' project
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                ' quantity fields
                LoadProperty(_QuantityProperty, (-1) * .GetDecimal("QuantityOrdered"))

                ' load due informaiton
                LoadProperty(_DueInProperty, 0D)
                ' Outstanding quantity = ordered - delivered + returned, read fresh from the
                ' columns and not negated. For example, 10 ordered, 7 delivered and 2 returned
                ' gives DueOut 5, while Quantity holds -10.
                LoadProperty(_DueOutProperty, .GetDecimal("QuantityOrdered") - .GetDecimal("QuantityDelivered") + .GetDecimal("QuantityReturned"))

                ' completed check 
                LoadProperty(_CompletedProperty, .GetInteger("IsLineOutstanding") = 0)

                ' load unit price and other related attributes
                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCharge"))
                ' Both unit prices come straight from columns here; only the purchase branch has
                ' to derive the inclusive price.
                LoadProperty(_UnitPriceInclusiveProperty, .GetDecimal("UnitChargeIncl"))
                ' Extended price is negated, so a Charge of 250 loads as -250.
                LoadProperty(_ExtendedPriceProperty, (-1) * .GetDecimal("Charge"))

                ' Total is negated the same way; the sales branch never recomputes it from the
                ' parts.
                LoadProperty(_TotalProperty, ((-1) * .GetDecimal("Total")))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                ' Only the amount is negated; the percentage on the line above stays positive.
                LoadProperty(_DiscountAmountProperty, ((-1) * .GetDecimal("Discount")))

                ' Tax code 
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))

                ' Tax is negated to match the other sales amounts.
                LoadProperty(_TaxProperty, ((-1) * .GetDecimal("Tax")))

                ' load the delivery date + notes
                LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

                ' load source document information
                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))

                ' load header information
                LoadProperty(_HeaderIdProperty, .GetInteger("SalesOrderId"))
                ' The SourceOrder properties are not read from the row for sales lines and always
                ' hold 0.
                LoadProperty(_SourceOrderIdProperty, 0)
                LoadProperty(_SourceOrderLineIdProperty, 0)
                'transactionID
                LoadProperty(_TransactionIdProperty, .GetInteger("SalesOrderId"))
                ' party load
                LoadProperty(_PartyTypeProperty, Enumerations.PartyType.Customer)
                ' The customer id goes into PartyName. Description and code come from the
                ' OrderCustomer columns, not from any reader field named for a party.
                LoadProperty(_PartyProperty, .GetInteger("OrderCustomerId"))
                LoadProperty(_PartyDescriptionProperty, .GetString("OrderCustomerName"))
                LoadProperty(_PartyCodeProperty, .GetString("OrderCustomerCode"))

                ' transaction information
                LoadProperty(_TransactionNumberProperty, .GetString("SalesOrderNumber"))


                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))

                ' invoice details 
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

                ' Pairs with the customer id in PartyName so that IEnquiryDetail reports the
                ' line's object as a customer.
                LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Customer)
                ' Read as a boolean column; no document lookup happens here.
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

            End With
        End Sub

        ''' <summary>
        ''' Maps a purchase order row. Amounts keep their stored sign, no sales representative
        ''' columns are read, and UnitPriceInclusive is computed rather than read. The order of
        ''' loads matters, because that calculation reads properties already set above it.
        ''' </summary>
        Private Sub FetchPurchaseOrder(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("PurchaseOrderLineId"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                ' analysis code
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))

                ' project
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                ' quantity fields
                LoadProperty(_QuantityProperty, .GetDecimal("QuantityOrdered"))
                LoadProperty(_DueOutProperty, 0D)
                ' Outstanding quantity = ordered - delivered + returned. For example, 20 ordered,
                ' 15 delivered and 1 returned gives DueIn 6.
                LoadProperty(_DueInProperty, .GetDecimal("QuantityOrdered") - .GetDecimal("QuantityDelivered") + .GetDecimal("QuantityReturned"))

                LoadProperty(_CompletedProperty, .GetInteger("IsLineOutstanding") = 0)

                ' load unit cost and other related attributes
                LoadProperty(_UnitPriceExclusiveProperty, .GetDecimal("UnitCost"))
                ' Extended price comes from Cost here; it must be loaded before the
                ' inclusive-price calculation below.
                LoadProperty(_ExtendedPriceProperty, .GetDecimal("Cost"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))

                ' ensure we've got a non-zero quantity
                If Quantity <> 0 Then
                    ' Spreads the non-exclusive part of the total over the quantity, e.g. UnitCost
                    ' 10, Quantity 5, Cost 50 and Total 57.5 give 10 + (57.5 - 50) / 5 = 11.5.
                    ' When Quantity is 0 the step is skipped to avoid dividing by zero, and the
                    ' property keeps its default of 0. It reads Quantity, UnitPriceExclusive,
                    ' Total and ExtendedPrice, so it must stay after their loads.
                    LoadProperty(_UnitPriceInclusiveProperty, UnitPriceExclusive + ((Total - ExtendedPrice) / Quantity))
                End If

                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                ' Purchase discounts keep the stored sign, unlike the negated sales amount.
                LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))

                ' Tax code information
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))

                ' Tax as stored. It is not used in the inclusive-price derivation above, which
                ' works only from Total and Cost.
                LoadProperty(_TaxProperty, .GetDecimal("Tax"))

                ' load the delivery date + notes
                LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

                ' load source document information
                LoadProperty(_SourceDocumentIdProperty, .GetInteger("SourceDocumentId"))
                LoadProperty(_SourceDocumentTypeProperty, .GetString("SourceDocumentType"))
                LoadProperty(_SourceDocumentNumberProperty, .GetString("SourceDocumentNumber"))
                LoadProperty(_SourceLineIdProperty, .GetInteger("SourceLineId"))

                ' load header information
                LoadProperty(_HeaderIdProperty, .GetInteger("PurchaseOrderId"))
                ' As in the sales branch, these properties are fixed at 0 and are never read from
                ' the row.
                LoadProperty(_SourceOrderIdProperty, 0)
                LoadProperty(_SourceOrderLineIdProperty, 0)
                'transactionid
                LoadProperty(_TransactionIdProperty, .GetInteger("PurchaseOrderId"))
                ' party load 
                LoadProperty(_PartyTypeProperty, Enumerations.PartyType.Supplier)
                ' The supplier id fills PartyName; name and code come from the Supplier columns.
                LoadProperty(_PartyProperty, .GetInteger("SupplierId"))
                LoadProperty(_PartyDescriptionProperty, .GetString("SupplierName"))
                LoadProperty(_PartyCodeProperty, .GetString("SupplierCode"))

                ' transaction information
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseOrderNumber"))

                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))

                ' invoice details 
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))

                ' Marks the enquiry object as a supplier, matching the supplier id held in
                ' PartyName.
                LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Supplier)
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

            End With

        End Sub

#End Region

    End Class

End Namespace
