' Holds one line of a sales transaction as a read-only CSLA object for enquiry views, with every
' value kept in a registered managed property and read back through GetProperty. Derived types are
' loaded only through the Friend GetObject overloads. These hand an ExtendedSafeDataReader, and
' optionally a transaction type, to DataPortal.FetchChild, which builds the concrete T and runs
' its child-fetch handler. The IEnquiryDetail members are implemented privately and map onto the
' line's own values, for example the transaction id onto HeaderId and the object id onto Account.
' Margin, markup and gross margin are checked against SalesTransactionExtendedSecurity on every
' read and come back empty when access is refused.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Debtors.Transaction

Namespace Debtors.Enquiry
''' <summary>
''' The type parameter is constrained to the class itself, so each concrete subclass closes it over
''' its own type. That lets RegisterProperty lambdas, the base class and the factory methods all
''' work with the derived type without casts. MustInherit plus the protected constructor mean only
''' subclasses are ever created.
''' </summary>
<Serializable()> _
Public MustInherit Class SalesTransactionLineInfo(Of T As SalesTransactionLineInfo(Of T))
    Inherits CalvefenReadOnlyBase(Of T)
    Implements IEnquiryDetail

#Region " Business Methods "

#Region " Properties "

    ''' <summary>
    ''' Overrides the base object's Id. The value comes from the managed field like every other
    ''' property here, not from a separate key.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property
    ''' <summary>
    ''' Each RegisterProperty lambda names the property whose storage the PropertyInfo identifies,
    ''' so the lambda must point at the matching property. Registration is Shared, so it happens
    ''' once for each closed generic type, not once per instance.
    ''' </summary>
    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    ''' <summary>
    ''' Surfaces to enquiry consumers as IEnquiryDetail.LineNumber.
    ''' </summary>
    Public ReadOnly Property LineNo() As Integer
        Get
            Return GetProperty(_LineNoProperty)
        End Get
    End Property
    Protected Shared ReadOnly _LineNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNo)

    Public ReadOnly Property AccountType() As SalesLineType
        Get
            Return GetProperty(_AccountTypeProperty)
        End Get
    End Property
    Protected Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of SalesLineType) = RegisterProperty(Of SalesLineType)(Function(c) c.AccountType)

    ''' <summary>
    ''' Overridable so a subclass can supply its own text. The base version is the plain enum member
    ''' name from ToString, whereas TransactionTypeName passes its enum name through ToFriendlyName.
    ''' </summary>
    Public Overridable ReadOnly Property AccountTypeName() As String
        Get
            Return AccountType.ToString
        End Get
    End Property

    ''' <summary>
    ''' This integer key is also what the line reports as IEnquiryDetail.ObjectId, paired with the
    ''' private ObjectType.
    ''' </summary>
    Public ReadOnly Property Account() As Integer
        Get
            Return GetProperty(_AccountProperty)
        End Get
    End Property
    Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account)

    Public ReadOnly Property AccountCode() As String
        Get
            Return GetProperty(_AccountCodeProperty)
        End Get
    End Property
    Protected Shared ReadOnly _AccountCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountCode)

    Public ReadOnly Property AccountDescription() As String
        Get
            Return GetProperty(_AccountDescriptionProperty)
        End Get
    End Property
    Protected Shared ReadOnly _AccountDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountDescription)

    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property
    Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    Public ReadOnly Property Project() As Integer
        Get
            Return GetProperty(_ProjectProperty)
        End Get
    End Property
    Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)

    Public ReadOnly Property ProjectCode() As String
        Get
            Return GetProperty(_ProjectCodeProperty)
        End Get
    End Property
    Protected Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)

    Public ReadOnly Property ProjectDescription() As String
        Get
            Return GetProperty(_ProjectDescriptionProperty)
        End Get
    End Property
    Protected Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)

    Public ReadOnly Property AnalysisCode() As Integer
        Get
            Return GetProperty(_AnalysisCodeProperty)
        End Get
    End Property
    Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)

    Public ReadOnly Property AnalysisCodeCode() As String
        Get
            Return GetProperty(_AnalysisCodeCodeProperty)
        End Get
    End Property
    Protected Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeCode)

    Public ReadOnly Property AnalysisCodeDescription() As String
        Get
            Return GetProperty(_AnalysisCodeDescriptionProperty)
        End Get
    End Property
    Protected Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)

    Public ReadOnly Property SalesRepresentative() As Integer
        Get
            Return GetProperty(_SalesRepresentativeProperty)
        End Get
    End Property
    Protected Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)

    Public ReadOnly Property SalesRepresentativeCode() As String
        Get
            Return GetProperty(_SalesRepresentativeCodeProperty)
        End Get
    End Property
    Protected Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeCode)

    Public ReadOnly Property SalesRepresentativeName() As String
        Get
            Return GetProperty(_SalesRepresentativeNameProperty)
        End Get
    End Property
    Protected Shared ReadOnly _SalesRepresentativeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeName)

    ''' <summary>
    ''' Amounts are Decimal?, so an unset value reads as Nothing rather than zero, and sums or
    ''' comparisons over lines must allow for empty values.
    ''' </summary>
    Public ReadOnly Property Quantity() As Decimal?
        Get
            Return GetProperty(_QuantityProperty)
        End Get
    End Property
    Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.Quantity)

    Public ReadOnly Property UnitChargeExclusive() As Decimal?
        Get
            Return GetProperty(_UnitChargeExclusiveProperty)
        End Get
    End Property
    Protected Shared ReadOnly _UnitChargeExclusiveProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.UnitChargeExclusive)

    Public ReadOnly Property UnitChargeInclusive() As Decimal?
        Get
            Return GetProperty(_UnitChargeInclusiveProperty)
        End Get
    End Property
    Protected Shared ReadOnly _UnitChargeInclusiveProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.UnitChargeInclusive)

    Public ReadOnly Property Charge() As Decimal?
        Get
            Return GetProperty(_ChargeProperty)
        End Get
    End Property
    Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.Charge)

    Public ReadOnly Property DiscountPercentage() As Decimal?
        Get
            Return GetProperty(_DiscountPercentageProperty)
        End Get
    End Property
    Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.DiscountPercentage)

    Public ReadOnly Property DiscountAmount() As Decimal?
        Get
            Return GetProperty(_DiscountAmountProperty)
        End Get
    End Property
    Protected Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.DiscountAmount)

    Public ReadOnly Property TaxCode() As Integer
        Get
            Return GetProperty(_TaxCodeProperty)
        End Get
    End Property
    Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)

    Public ReadOnly Property TaxCodeCode() As String
        Get
            Return GetProperty(_TaxCodeCodeProperty)
        End Get
    End Property
    Protected Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeCode)

    Public ReadOnly Property TaxCodeDescription() As String
        Get
            Return GetProperty(_TaxCodeDescriptionProperty)
        End Get
    End Property
    Protected Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodeDescription)

    Public ReadOnly Property Tax() As Decimal?
        Get
            Return GetProperty(_TaxProperty)
        End Get
    End Property
    Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.Tax)

    ''' <summary>
    ''' DeliveryDate is nullable, unlike CreatedOn, LastModifiedOn and TransactionDate, which are
    ''' plain Date and fall back to the type's default when nothing was loaded.
    ''' </summary>
    Public ReadOnly Property DeliveryDate() As Date?
        Get
            Return GetProperty(_DeliveryDateProperty)
        End Get
    End Property
    Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.DeliveryDate)

    Public ReadOnly Property Notes() As String
        Get
            Return GetProperty(_NotesProperty)
        End Get
    End Property
    Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

    Public ReadOnly Property SourceDocumentId() As Integer
        Get
            Return GetProperty(_SourceDocumentIdProperty)
        End Get
    End Property
    Protected Shared ReadOnly _SourceDocumentIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceDocumentId)

    Public ReadOnly Property SourceDocumentType() As String
        Get
            Return GetProperty(_SourceDocumentTypeProperty)
        End Get
    End Property
    Protected Shared ReadOnly _SourceDocumentTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceDocumentType)

    Public ReadOnly Property SourceDocumentNumber() As String
        Get
            Return GetProperty(_SourceDocumentNumberProperty)
        End Get
    End Property
    Protected Shared ReadOnly _SourceDocumentNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceDocumentNumber)

    Public ReadOnly Property SourceLineId() As Integer
        Get
            Return GetProperty(_SourceLineIdProperty)
        End Get
    End Property
    Protected Shared ReadOnly _SourceLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceLineId)

    ''' <summary>
    ''' Exposed again through IEnquiryDetail.SourceOrderId together with SourceOrderLineId, so both
    ''' should come from the same source order.
    ''' </summary>
    Public ReadOnly Property SourceOrderId() As Integer
        Get
            Return GetProperty(_SourceOrderIdProperty)
        End Get
    End Property
    Protected Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderId)

    Public ReadOnly Property SourceOrderLineId() As Integer
        Get
            Return GetProperty(_SourceOrderLineIdProperty)
        End Get
    End Property
    Protected Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderLineId)

    Public ReadOnly Property LocationCode() As String
        Get
            Return GetProperty(_LocationCodeProperty)
        End Get
    End Property
    Protected Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationCode)

    Public ReadOnly Property LocationDescription() As String
        Get
            Return GetProperty(_LocationDescriptionProperty)
        End Get
    End Property
    Protected Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationDescription)

    ''' <summary>
    ''' Read as stored; nothing here derives it from Quantity, Charge, DiscountAmount or Tax, so the
    ''' figures are only as consistent as the fetched data.
    ''' </summary>
    Public ReadOnly Property Total() As Decimal?
        Get
            Return GetProperty(_TotalProperty)
        End Get
    End Property
    Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.Total)

    ''' <summary>
    ''' The id of the transaction header this line belongs to, not the line's own Id. It is what
    ''' IEnquiryDetail.TransactionId returns.
    ''' </summary>
    Public ReadOnly Property HeaderId() As Integer
        Get
            Return GetProperty(_HeaderIdProperty)
        End Get
    End Property
    Protected Shared ReadOnly _HeaderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.HeaderId)

    Public ReadOnly Property TransactionNumber() As String
        Get
            Return GetProperty(_TransactionNumberProperty)
        End Get
    End Property
    Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)

    Public ReadOnly Property CreatedOn() As Date
        Get
            Return GetProperty(_CreatedOnProperty)
        End Get
    End Property
    Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)

    Public ReadOnly Property CreatedBy() As String
        Get
            Return GetProperty(_CreatedByProperty)
        End Get
    End Property
    Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)

    Public ReadOnly Property LastModifiedOn() As Date
        Get
            Return GetProperty(_LastModifiedOnProperty)
        End Get
    End Property
    Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)

    Public ReadOnly Property LastModifiedBy() As String
        Get
            Return GetProperty(_LastModifiedByProperty)
        End Get
    End Property
    Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)

    Public ReadOnly Property Reference() As String
        Get
            Return GetProperty(_ReferenceProperty)
        End Get
    End Property
    Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

    Public ReadOnly Property TransactionDate() As Date
        Get
            Return GetProperty(_TransactionDateProperty)
        End Get
    End Property
    Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)

    Public ReadOnly Property TransactionType() As TransactionType
        Get
            Return GetProperty(_TransactionTypeProperty)
        End Get
    End Property
    Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)

    ''' <summary>
    ''' Computed on each read rather than stored. The enum's member name is handed to the
    ''' ToFriendlyName extension, so a renamed enum member changes the displayed text.
    ''' </summary>
    Public ReadOnly Property TransactionTypeName() As String
        Get
            Return Me.TransactionType.ToString.ToFriendlyName
        End Get
    End Property

    Public ReadOnly Property LineUsedorComplete() As Boolean
        Get
            Return GetProperty(_LineUsedorCompleteProperty)
        End Get
    End Property
    Protected Shared ReadOnly _LineUsedorCompleteProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LineUsedorComplete)

    Public ReadOnly Property PricingMethod() As PricingMethod
        Get
            Return GetProperty(_PricingMethodProperty)
        End Get
    End Property
    Protected Shared ReadOnly _PricingMethodProperty As PropertyInfo(Of PricingMethod) = RegisterProperty(Of PricingMethod)(Function(c) c.PricingMethod)

    Public ReadOnly Property QuantityInvoiced() As Decimal?
        Get
            Return GetProperty(_QuantityInvoicedProperty)
        End Get
    End Property
    Protected Shared ReadOnly _QuantityInvoicedProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.QuantityInvoiced)

    Public ReadOnly Property QuantityDelivered() As Decimal?
        Get
            Return GetProperty(_QuantityDeliveredProperty)
        End Get
    End Property
    Protected Shared ReadOnly _QuantityDeliveredProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.QuantityDelivered)

    ''' <summary>
    ''' Returned unchanged through IEnquiryDetail.AuditNo.
    ''' </summary>
    Public ReadOnly Property AuditNo() As String
        Get
            Return GetProperty(_AuditNoProperty)
        End Get
    End Property
    Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)

    Public ReadOnly Property UnitOfMeasure() As Integer
        Get
            Return GetProperty(_UnitOfMeasureProperty)
        End Get
    End Property
    Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)

    Public ReadOnly Property UnitOfMeasureCode() As String
        Get
            Return GetProperty(_UnitOfMeasureCodeProperty)
        End Get
    End Property
    Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)

    Public ReadOnly Property UnitOfMeasureDescription() As String
        Get
            Return GetProperty(_UnitOfMeasureDescriptionProperty)
        End Get
    End Property
    Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)

    ''' <summary>
    ''' The permission check runs on every read, not at load time, so the stored value stays in the
    ''' object either way. Both branches of If are Decimal?, so Nothing here gives an empty value,
    ''' not 0; a caller without access cannot tell that apart from a line with no margin recorded.
    ''' </summary>
    Public ReadOnly Property SalesMargin() As Decimal?
        Get
            Return If(SalesTransactionExtendedSecurity.CanAccessMarginAndMarkup, GetProperty(_SalesMarginProperty), Nothing)
        End Get
    End Property
    Protected Shared ReadOnly _SalesMarginProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.SalesMargin)

    ''' <summary>
    ''' Guarded by the same CanAccessMarginAndMarkup check as SalesMargin, so the two are always
    ''' shown or hidden together.
    ''' </summary>
    Public ReadOnly Property SalesMarkup() As Decimal?
        Get
            Return If(SalesTransactionExtendedSecurity.CanAccessMarginAndMarkup, GetProperty(_SalesMarkupProperty), Nothing)
        End Get
    End Property
    Protected Shared ReadOnly _SalesMarkupProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.SalesMarkup)

    ''' <summary>
    ''' Uses a separate permission, CanAccessGrossMargin, so a user may see gross margin while
    ''' margin and markup stay hidden, or the reverse.
    ''' </summary>
    Public ReadOnly Property GrossMargin() As Decimal?
        Get
            Return If(SalesTransactionExtendedSecurity.CanAccessGrossMargin, GetProperty(_GrossMarginProperty), Nothing)
        End Get
    End Property
    Protected Shared ReadOnly _GrossMarginProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.GrossMargin)

    ''' <summary>
    ''' A value greater than zero is taken as meaning the line is linked to a purchase order; see
    ''' AlternateTransactionType.
    ''' </summary>
    Public ReadOnly Property PurchaseOrderId() As Integer
        Get
            Return GetProperty(_PurchaseOrderIdProperty)
        End Get
    End Property
    Protected Shared ReadOnly _PurchaseOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PurchaseOrderId)

    Public ReadOnly Property PurchaseOrderNumber() As String
        Get
            Return GetProperty(_PurchaseOrderNumberProperty)
        End Get
    End Property
    Protected Shared ReadOnly _PurchaseOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PurchaseOrderNumber)

    ''' <summary>
    ''' Private, so it is reachable only through IEnquiryDetail.ObjectType. It is still registered
    ''' so the fetch can load it like any other field.
    ''' </summary>
    Private ReadOnly Property ObjectType() As ObjectType
        Get
            Return GetProperty(_ObjectTypeProperty)
        End Get
    End Property
    Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)

    Public ReadOnly Property SourceOrderNumber() As String
        Get
            Return GetProperty(_SourceOrderNumberProperty)
        End Get
    End Property
    Protected Shared ReadOnly _SourceOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceOrderNumber)

    Public ReadOnly Property SourceOrderReference() As String
        Get
            Return GetProperty(_SourceOrderReferenceProperty)
        End Get
    End Property
    Protected Shared ReadOnly _SourceOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceOrderReference)

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Not public, so callers cannot create lines directly. FetchChild still creates the derived
    ''' instance through its own constructor chain, which reaches this one.
    ''' </summary>
    Protected Sub New()
        ' prevent direct creation
    End Sub

    ''' <summary>
    ''' FetchChild passes both arguments to the derived type's child-fetch handler whose parameters
    ''' match (ExtendedSafeDataReader, TransactionType). The reader is handed over unchanged, so the
    ''' row it is on is the row the handler sees. Friend limits loading to the declaring assembly.
    ''' </summary>
    Friend Shared Function GetObject(dr As ExtendedSafeDataReader, SalesTransactionType As TransactionType) As T

        Return Csla.DataPortal.FetchChild(Of T)(dr, SalesTransactionType)
    End Function

    ''' <summary>
    ''' Same as the overload above but with the reader alone, so it reaches the handler that takes
    ''' only an ExtendedSafeDataReader. If the derived type has no such handler, the data portal
    ''' fails at run time.
    ''' </summary>
    Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As T

        Return Csla.DataPortal.FetchChild(Of T)(edr)
    End Function

#End Region


#End Region


#Region " IEnquiryDetail Implementation "

    ''' <summary>
    ''' The IEnquiryDetail members are implemented privately, so they are reached only through an
    ''' IEnquiryDetail reference and do not clash with the class's own property names such as
    ''' TransactionType and AuditNo.
    ''' </summary>
    Private ReadOnly Property LineNumber() As Integer Implements IEnquiryDetail.LineNumber
        Get
            Return LineNo
        End Get
    End Property

    ''' <summary>
    ''' The interface wants TransactionType?, but the stored enum is not nullable and widens on
    ''' return, so this never yields Nothing.
    ''' </summary>
    Private ReadOnly Property TransactionType1() As TransactionType? Implements IEnquiryDetail.TransactionType
        Get
            Return TransactionType
        End Get
    End Property

    ''' <summary>
    ''' Maps the enquiry's transaction id to the header, so every line of one transaction reports
    ''' the same value here.
    ''' </summary>
    Private ReadOnly Property TransactionId() As Integer Implements IEnquiryDetail.TransactionId
        Get
            Return HeaderId
        End Get
    End Property

    ''' <summary>
    ''' Offers purchase order as the alternate transaction only when one is linked: PurchaseOrderId
    ''' 42 gives PurchaseOrder, while 0 or a negative id gives Nothing. The CType to
    ''' TransactionType? keeps both branches nullable; without it, If would type as the plain enum
    ''' and Nothing would turn into its zero member instead of an empty value.
    ''' </summary>
    Private ReadOnly Property AlternateTransactionType() As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
        Get
            Return If(GetProperty(_PurchaseOrderIdProperty) > 0, CType(TransactionType.PurchaseOrder, TransactionType?), Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Returned whatever AlternateTransactionType says, so when that is Nothing this still returns
    ''' the stored id, typically 0. Consumers should check the type first.
    ''' </summary>
    Private ReadOnly Property AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
        Get
            Return PurchaseOrderId
        End Get
    End Property

    ''' <summary>
    ''' The enquiry object id is the line's Account key, not the line or header id.
    ''' </summary>
    Private ReadOnly Property ObjectId() As Integer Implements IEnquiryDetail.ObjectId
        Get
            Return Account
        End Get
    End Property

    ''' <summary>
    ''' Reads the private ObjectType property, the only public route to that value.
    ''' </summary>
    Private ReadOnly Property ObjectType1() As ObjectType Implements IEnquiryDetail.ObjectType
        Get
            Return ObjectType
        End Get
    End Property

    ''' <summary>
    ''' Passes AuditNo through unchanged; an empty or Nothing value reaches the consumer as is.
    ''' </summary>
    Private ReadOnly Property AuditNo1() As String Implements IEnquiryDetail.AuditNo
        Get
            Return AuditNo
        End Get
    End Property

    ''' <summary>
    ''' Passes the source order id through so enquiry consumers can link back to the originating
    ''' order.
    ''' </summary>
    Private ReadOnly Property SourceOrderId1() As Integer Implements IEnquiryDetail.SourceOrderId
        Get
            Return SourceOrderId
        End Get
    End Property

    ''' <summary>
    ''' Pairs with SourceOrderId1; both come straight from their fields with no check that they
    ''' refer to the same order.
    ''' </summary>
    Private ReadOnly Property SourceOrderLineId1() As Integer Implements IEnquiryDetail.SourceOrderLineId
        Get
            Return SourceOrderLineId
        End Get
    End Property

#End Region


End Class
End Namespace
