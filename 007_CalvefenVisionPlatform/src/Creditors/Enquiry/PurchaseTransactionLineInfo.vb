' Defines a read-only, serializable base type for one line of a purchase transaction in a creditor
' enquiry. It is generic over its own concrete subtype, so the inherited CSLA base and the data
' portal both work with that subtype. Each value is a CSLA managed property: a Protected Shared
' PropertyInfo field registered for each closed type, plus a getter that reads the field through
' GetProperty. Nothing here assigns the values; a concrete subtype loads them when GetObject hands
' a data reader and the transaction type to DataPortal.FetchChild. Generic enquiry code then sees
' the line through IEnquiryDetail, whose members map onto properties declared here.
Option Explicit On
Option Strict On

Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.Enquiry

  ''' <summary>
  ''' Serializable is required because CSLA moves business objects across the data portal by
  ''' serialization. The constraint T As PurchaseTransactionLineInfo(Of T) lets this base type name
  ''' its concrete subtype, so GetObject returns T directly without a cast.
  ''' </summary>
  <Serializable()>
  Public MustInherit Class PurchaseTransactionLineInfo(Of T As PurchaseTransactionLineInfo(Of T))
    Inherits CalvefenReadOnlyBase(Of T)
    Implements IEnquiryDetail

#Region " Business Methods "

#Region " Properties & Methods "

    ''' <summary>
    ''' These fields are Shared inside a generic class, so each closed type T gets its own copy and
    ''' registration runs once for each concrete subtype. CSLA reads the lambda only for the
    ''' property name and never runs it, so it must point at the property that reads this same
    ''' field. The fields are Protected so a subtype's fetch can load values into them.
    ''' </summary>
    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    ''' <summary>
    ''' Overrides the identifier from CalvefenReadOnlyBase, so code holding the base type still gets
    ''' this line's own Id.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    ''' <summary>
    ''' LineNo is the value that enquiry code receives as IEnquiryDetail.LineNumber.
    ''' </summary>
    Protected Shared ReadOnly _LineNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNo)
    Public ReadOnly Property LineNo() As Integer
      Get
        Return GetProperty(_LineNoProperty)
      End Get
    End Property

    ''' <summary>
    ''' Nullable, so a line can carry no account type at all; read HasValue before Value, or reading
    ''' Value throws.
    ''' </summary>
    Protected Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of PurchaseLineType?) = RegisterProperty(Of PurchaseLineType?)(Function(c) c.AccountType)
    Public ReadOnly Property AccountType() As PurchaseLineType?
      Get
        Return GetProperty(_AccountTypeProperty)
      End Get
    End Property

    ''' <summary>
    ''' Relies on Nullable ToString: when a value is present it returns the enum member name, and
    ''' when there is none it returns an empty string rather than Nothing or an exception. Display
    ''' code therefore gets blank text for a line with no account type.
    ''' </summary>
    Public ReadOnly Property AccountTypeName() As String
      Get
        Return Me.AccountType.ToString
      End Get
    End Property

    ''' <summary>
    ''' Account is the integer key. AccountCode and AccountDescription are loaded alongside it, so
    ''' the line can show them directly. The same key also serves as IEnquiryDetail.ObjectId.
    ''' </summary>
    Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account)
    Public ReadOnly Property Account() As Integer
      Get
        Return GetProperty(_AccountProperty)
      End Get
    End Property

    Protected Shared ReadOnly _AccountCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountCode)
    Public ReadOnly Property AccountCode() As String
      Get
        Return GetProperty(_AccountCodeProperty)
      End Get
    End Property

    Protected Shared ReadOnly _AccountDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountDescription)
    Public ReadOnly Property AccountDescription() As String
      Get
        Return GetProperty(_AccountDescriptionProperty)
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Description is the line's own text, separate from AccountDescription.
    ''' </summary>
    Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property

#Region " Properties & Methods "
    ''' <summary>
    ''' Project follows the same key, code and description pattern as Account.
    ''' </summary>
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
#End Region

#Region " Properties & Methods "
    ''' <summary>
    ''' Analysis follows the same key, code and description pattern as Account.
    ''' </summary>
    Protected Shared ReadOnly _AnalysisProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Analysis)
    Public ReadOnly Property Analysis() As Integer
      Get
        Return GetProperty(_AnalysisProperty)
      End Get
    End Property

    Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)
    Public ReadOnly Property AnalysisCode() As String
      Get
        Return GetProperty(_AnalysisCodeProperty)
      End Get
    End Property

    Protected Shared ReadOnly _AnalysisDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisDescription)
    Public ReadOnly Property AnalysisDescription() As String
      Get
        Return GetProperty(_AnalysisDescriptionProperty)
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Quantities and money use Decimal, which avoids binary rounding when values are summed.
    ''' Nothing here computes Cost, Tax or Total from Quantity and the unit costs; each is returned
    ''' exactly as loaded, so they agree only as far as the fetched data does.
    ''' </summary>
    Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
    Public ReadOnly Property Quantity() As Decimal
      Get
        Return GetProperty(_QuantityProperty)
      End Get
    End Property

    Protected Shared ReadOnly _UnitCostExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCostExclusive)
    Public ReadOnly Property UnitCostExclusive() As Decimal
      Get
        Return GetProperty(_UnitCostExclusiveProperty)
      End Get
    End Property

    ''' <summary>
    ''' Both the exclusive and the inclusive unit cost are stored, and this class derives neither
    ''' from the other.
    ''' </summary>
    Protected Shared ReadOnly _UnitCostInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCostInclusive)
    Public ReadOnly Property UnitCostInclusive() As Decimal
      Get
        Return GetProperty(_UnitCostInclusiveProperty)
      End Get
    End Property

    Protected Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Cost)
    Public ReadOnly Property Cost() As Decimal
      Get
        Return GetProperty(_CostProperty)
      End Get
    End Property

    ''' <summary>
    ''' DiscountPercentage and DiscountAmount are separate stored values; the class does not
    ''' recompute one from the other.
    ''' </summary>
    Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountPercentage)
    Public ReadOnly Property DiscountPercentage() As Decimal
      Get
        Return GetProperty(_DiscountPercentageProperty)
      End Get
    End Property

    Protected Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountAmount)
    Public ReadOnly Property DiscountAmount() As Decimal
      Get
        Return GetProperty(_DiscountAmountProperty)
      End Get
    End Property

#Region " Properties & Methods "
    ''' <summary>
    ''' TaxCode is the integer key and TaxCodeCode is its text code, so the two are different values
    ''' despite the similar names. The description completes the same triple pattern used for
    ''' Account.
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
#End Region

    ''' <summary>
    ''' Tax is a stored amount, not computed here from TaxCode or Cost.
    ''' </summary>
    Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
    Public ReadOnly Property Tax() As Decimal
      Get
        Return GetProperty(_TaxProperty)
      End Get
    End Property

    ''' <summary>
    ''' Unlike TransactionDate this date is nullable, so a line without a delivery date returns
    ''' Nothing rather than a default Date.
    ''' </summary>
    Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(c) c.DeliveryDate)
    Public ReadOnly Property DeliveryDate() As Nullable(Of Date)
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

#Region " Properties & Methods "
    ''' <summary>
    ''' SourceDocumentId, SourceDocumentType, SourceDocumentNumber and SourceLineId identify a
    ''' source document and line. They are returned as loaded and are not checked against each other
    ''' here.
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
#End Region

    ''' <summary>
    ''' SourceOrderId and SourceOrderLineId pass through unchanged to the IEnquiryDetail members of
    ''' the same names.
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

#Region " Properties & Methods "
    ''' <summary>
    ''' Location follows the same key, code and description pattern as Account.
    ''' </summary>
    Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Location)
    Public ReadOnly Property Location() As Integer
      Get
        Return GetProperty(_LocationProperty)
      End Get
    End Property

    Protected Shared ReadOnly _LocationCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationCode)
    Public ReadOnly Property LocationCode() As String
      Get
        Return GetProperty(_LocationCodeProperty)
      End Get
    End Property

    Protected Shared ReadOnly _LocationDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LocationDescription)
    Public ReadOnly Property LocationDescription() As String
      Get
        Return GetProperty(_LocationDescriptionProperty)
      End Get
    End Property
#End Region

    ''' <summary>
    ''' Total is read as loaded; it is not the sum of Cost and Tax computed here.
    ''' </summary>
    Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
    Public ReadOnly Property Total() As Decimal
      Get
        Return GetProperty(_TotalProperty)
      End Get
    End Property

#Region " Properties & Methods "
    ''' <summary>
    ''' HeaderId is what IEnquiryDetail.TransactionId returns, so enquiry code sees this value as
    ''' the id of the line's transaction.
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
#End Region

#Region " Created & Modified Properties "
    ''' <summary>
    ''' Audit stamps are read as stored, and no time-zone conversion happens in this class.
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
#End Region

    Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    Public ReadOnly Property Reference() As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
    End Property

    ''' <summary>
    ''' Not nullable, so a value that was never loaded reads as Date's default instead of Nothing.
    ''' </summary>
    Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
    Public ReadOnly Property TransactionDate() As Date
      Get
        Return GetProperty(_TransactionDateProperty)
      End Get
    End Property

    ''' <summary>
    ''' IEnquiryDetail.TransactionType exposes this value widened to a nullable type. Because this
    ''' property is not nullable, that interface member always has a value.
    ''' </summary>
    Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
    Public ReadOnly Property TransactionType() As TransactionType
      Get
        Return GetProperty(_TransactionTypeProperty)
      End Get
    End Property

    ''' <summary>
    ''' Turns the enum member name into text and passes it through the ToFriendlyName extension, so
    ''' the result depends only on TransactionType.
    ''' </summary>
    Public ReadOnly Property TransactionTypeName() As String
      Get
        Return Me.TransactionType.ToString.ToFriendlyName
      End Get
    End Property

    ''' <summary>
    ''' If the fetch never sets this flag, GetProperty yields the Boolean default, False.
    ''' </summary>
    Protected Shared ReadOnly _LineUsedorCompleteProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LineUsedorComplete)
    Public ReadOnly Property LineUsedorComplete() As Boolean
      Get
        Return GetProperty(_LineUsedorCompleteProperty)
      End Get
    End Property

    Protected Shared ReadOnly _PricingMethodProperty As PropertyInfo(Of PricingMethod) = RegisterProperty(Of PricingMethod)(Function(c) c.PricingMethod)
    Public ReadOnly Property PricingMethod() As PricingMethod
      Get
        Return GetProperty(_PricingMethodProperty)
      End Get
    End Property

    ''' <summary>
    ''' QuantityInvoiced and QuantityDelivered are stored separately from Quantity. This class
    ''' neither compares them nor derives an outstanding amount.
    ''' </summary>
    Protected Shared ReadOnly _QuantityInvoicedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityInvoiced)
    Public ReadOnly Property QuantityInvoiced() As Decimal
      Get
        Return GetProperty(_QuantityInvoicedProperty)
      End Get
    End Property

    Protected Shared ReadOnly _QuantityDeliveredProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityDelivered)
    Public ReadOnly Property QuantityDelivered() As Decimal
      Get
        Return GetProperty(_QuantityDeliveredProperty)
      End Get
    End Property

    ''' <summary>
    ''' AuditNo is also exposed unchanged as IEnquiryDetail.AuditNo.
    ''' </summary>
    Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
    Public ReadOnly Property AuditNo() As String
      Get
        Return GetProperty(_AuditNoProperty)
      End Get
    End Property

#Region " Properties & Methods "
    ''' <summary>
    ''' UnitOfMeasure follows the same key, code and description pattern as Account.
    ''' </summary>
    Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
    Public ReadOnly Property UnitOfMeasure() As Integer
      Get
        Return GetProperty(_UnitOfMeasureProperty)
      End Get
    End Property

    Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureCode)
    Public ReadOnly Property UnitOfMeasureCode() As String
      Get
        Return GetProperty(_UnitOfMeasureCodeProperty)
      End Get
    End Property

    Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UnitOfMeasureDescription)
    Public ReadOnly Property UnitOfMeasureDescription() As String
      Get
        Return GetProperty(_UnitOfMeasureDescriptionProperty)
      End Get
    End Property
#End Region

    ''' <summary>
    ''' SalesOrderId and SalesOrderNumber are loaded together. Neither one is part of
    ''' IEnquiryDetail.
    ''' </summary>
    Protected Shared ReadOnly _SalesOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesOrderId)
    Public ReadOnly Property SalesOrderId() As Integer
      Get
        Return GetProperty(_SalesOrderIdProperty)
      End Get
    End Property

    Protected Shared ReadOnly _SalesOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesOrderNumber)
    Public ReadOnly Property SalesOrderNumber() As String
      Get
        Return GetProperty(_SalesOrderNumberProperty)
      End Get
    End Property

    ''' <summary>
    ''' The field is Protected so subtypes can load it, but the property is Private. Outside code
    ''' reaches the value only through IEnquiryDetail.ObjectType, where it pairs with Account as
    ''' ObjectId.
    ''' </summary>
    Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)
    Private ReadOnly Property ObjectType() As ObjectType
      Get
        Return GetProperty(_ObjectTypeProperty)
      End Get
    End Property

    ''' <summary>
    ''' SourceOrderNumber and SourceOrderReference are display values that go with SourceOrderId.
    ''' Only the id is passed on through IEnquiryDetail.
    ''' </summary>
    Protected Shared ReadOnly _SourceOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceOrderNumber)
    Public ReadOnly Property SourceOrderNumber() As String
      Get
        Return GetProperty(_SourceOrderNumberProperty)
      End Get
    End Property

    Protected Shared ReadOnly _SourceOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SourceOrderReference)
    Public ReadOnly Property SourceOrderReference() As String
      Get
        Return GetProperty(_SourceOrderReferenceProperty)
      End Get
    End Property

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Friend, so only code in this assembly creates lines this way. DataPortal.FetchChild creates
    ''' a T and calls its child fetch method with these two arguments, and it runs locally without a
    ''' data portal round trip. The reader is passed as is, so the caller must already have it
    ''' positioned on this line's row and keeps ownership of it.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, ByVal PurchaseTransactionType As TransactionType) As T
      Return DataPortal.FetchChild(Of T)(dr, PurchaseTransactionType)
    End Function

#End Region

#Region " Interface Implementation "

    ''' <summary>
    ''' These Private implementations carry a 1 suffix where needed so they don't clash with the
    ''' public properties of the same name. They can only be reached through an IEnquiryDetail
    ''' reference.
    ''' </summary>
    Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
      Get
        Return Me.LineNo
      End Get
    End Property

    ''' <summary>
    ''' Widens the non-nullable TransactionType, so this never returns Nothing.
    ''' </summary>
    Private ReadOnly Property TransactionType1 As TransactionType? Implements IEnquiryDetail.TransactionType
      Get
        Return Me.TransactionType
      End Get
    End Property

    ''' <summary>
    ''' Maps the interface's transaction id onto HeaderId rather than onto this line's own Id.
    ''' </summary>
    Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
      Get
        Return Me.HeaderId
      End Get
    End Property

    ''' <summary>
    ''' Purchase lines report no alternate transaction: this type is always Nothing and
    ''' AlternateTransactionId is always 0.
    ''' </summary>
    Private ReadOnly Property AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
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
    ''' ObjectId is the Account key. Callers read it together with ObjectType1 to know what kind of
    ''' object the key refers to.
    ''' </summary>
    Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
      Get
        Return Me.Account
      End Get
    End Property

    ''' <summary>
    ''' Exposes the Private ObjectType property; this is the only public route to that value.
    ''' </summary>
    Private ReadOnly Property ObjectType1 As ObjectType Implements IEnquiryDetail.ObjectType
      Get
        Return Me.ObjectType
      End Get
    End Property

    ''' <summary>
    ''' Passes AuditNo through unchanged.
    ''' </summary>
    Private ReadOnly Property AuditNo1 As String Implements IEnquiryDetail.AuditNo
      Get
        Return Me.AuditNo
      End Get
    End Property

    ''' <summary>
    ''' Passes SourceOrderId through unchanged, so it equals the public property of the same name.
    ''' </summary>
    Private ReadOnly Property SourceOrderId1 As Integer Implements IEnquiryDetail.SourceOrderId
      Get
        Return Me.SourceOrderId
      End Get
    End Property

    ''' <summary>
    ''' Passes SourceOrderLineId through unchanged, so it equals the public property of the same
    ''' name.
    ''' </summary>
    Private ReadOnly Property SourceOrderLineId1 As Integer Implements IEnquiryDetail.SourceOrderLineId
      Get
        Return Me.SourceOrderLineId
      End Get
    End Property

#End Region

  End Class

End Namespace
