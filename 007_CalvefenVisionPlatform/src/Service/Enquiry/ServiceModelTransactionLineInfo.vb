' Defines a read-only, serializable base for one line of a service-model transaction, as used by
' enquiry and transaction-line viewer screens, plus a criteria object that selects such lines by
' model and date range. A concrete subclass, named through the self-referencing type parameter T,
' is created by GetObject, which passes an open data reader to the CSLA child data portal. Each
' stored value lives in a CSLA managed property field registered once per closed type, and each
' public property reads its value back through GetProperty. Two display names are worked out from
' enum values instead of being stored. The IEnquiryDetail members are private explicit
' implementations that forward to the public properties. ServiceModelTransactionViewCriteria is an
' immutable set of a model id and start and end dates, assigned only in its constructor.
Imports Csla
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Service.Enquiry

    ''' <summary>
    ''' Marked serializable so the CSLA data portal can serialize instances when it moves them
    ''' between client and server.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class ServiceModelTransactionLineInfo(Of T As ServiceModelTransactionLineInfo(Of T))
        Inherits CalvefenReadOnlyBase(Of T)
        Implements IEnquiryDetail, ITransactionLineViewerInfo

#Region " Member vars "

        ''' <summary>
        ''' These shared fields belong to a generic class, so each constructed subclass type gets
        ''' its own set. Each property is therefore registered once per concrete line type, not once
        ''' for all of them.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Id)
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(o) o.TransactionType)
        Protected Shared ReadOnly _TransactionTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.TransactionTypeName)
        ''' <summary>
        ''' TransactionId identifies the parent transaction, and Id identifies this line within it.
        ''' Both are exposed to the viewer interface and to IEnquiryDetail.
        ''' </summary>
        Protected Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.TransactionId)
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.TransactionNumber)
        ''' <summary>
        ''' Nullable, so a line with no transaction date reads back as Nothing and not as a default
        ''' date.
        ''' </summary>
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(o) o.TransactionDate)
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Reference)
        Protected Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.LineNumber)
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Notes)
        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.Description)
        ''' <summary>
        ''' Date and DateTime are the same type in VB, so Nullable(Of Date) matches the declared
        ''' PropertyInfo(Of Nullable(Of DateTime)).
        ''' </summary>
        Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of Date))(Function(o) o.DeliveryDate)
        ''' <summary>
        ''' Quantity and the monetary fields below are all nullable. This lets an absent amount stay
        ''' distinct from a real zero, so consumers must handle Nothing before doing arithmetic.
        ''' </summary>
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(o) o.Quantity)
        Protected Shared ReadOnly _UnitCostExclusiveProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(o) o.UnitCostExclusive)
        Protected Shared ReadOnly _UnitCostInclusiveProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(o) o.UnitCostInclusive)
        Protected Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(o) o.ExtendedPrice)
        Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(o) o.DiscountPercentage)
        Protected Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(o) o.DiscountAmount)
        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(o) o.Tax)
        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(o) o.Total)
        ''' <summary>
        ''' Each reference field is stored as an integer key plus a denormalised code and
        ''' description for display. The three must be loaded together so they stay consistent.
        ''' </summary>
        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.AnalysisCode)
        Protected Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.AnalysisCodeCode)
        Protected Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.AnalysisCodeDescription)
        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Project)
        Protected Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.ProjectCode)
        Protected Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.ProjectDescription)
        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.TaxCode)
        Protected Shared ReadOnly _TaxCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.TaxCodeCode)
        Protected Shared ReadOnly _TaxCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.TaxCodeDescription)
        ''' <summary>
        ''' Party and PartyObjectType together name the counterparty. IEnquiryDetail later uses them
        ''' as its ObjectId and ObjectType.
        ''' </summary>
        Protected Shared ReadOnly _PartyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Party)
        Protected Shared ReadOnly _PartyObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(o) o.PartyObjectType)
        Protected Shared ReadOnly _PartyTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.PartyCode)
        Protected Shared ReadOnly _PartyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.PartyCode)
        Protected Shared ReadOnly _PartyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.PartyDescription)
        Protected Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.SalesRepresentative)
        Protected Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.SalesRepresentativeCode)
        Protected Shared ReadOnly _SalesRepresentativeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.SalesRepresentativeDescription)
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.UnitOfMeasure)
        Protected Shared ReadOnly _UnitOfMeasureCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.UnitOfMeasureCode)
        Protected Shared ReadOnly _UnitOfMeasureDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.UnitOfMeasureDescription)
        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.CreatedBy)
        ''' <summary>
        ''' CreatedOn and LastModifiedOn are non-nullable, unlike the transaction and delivery
        ''' dates, so they cannot signal a missing value.
        ''' </summary>
        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(o) o.CreatedOn)
        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.LastModifiedBy)
        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(o) o.LastModifiedOn)
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(o) o.HasDocument)
        Protected Shared ReadOnly _QuoteStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.QuoteStatus)
        ''' <summary>
        ''' SourceOrderId and SourceOrderLineId link this line back to the order line it came from,
        ''' and both are forwarded through IEnquiryDetail.
        ''' </summary>
        Protected Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.SourceOrderId)
        Protected Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.SourceOrderLineId)
        Protected Shared ReadOnly _SourceOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.SourceOrderNumber)
        Protected Shared ReadOnly _SourceOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.SourceOrderReference)
        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(o) o.AuditNo)
        Protected Shared ReadOnly _RequisitionStatusProperty As PropertyInfo(Of PurchaseRequisitionStatus) = RegisterProperty(Of PurchaseRequisitionStatus)(Function(s) s.RequisitionStatus)
        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(o) o.Id)

#End Region

#Region " Construction "

        ''' <summary>
        ''' Protected, so outside code cannot call New directly. Instances are built by the data
        ''' portal through GetObject, and subclasses chain to this constructor.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Friend, so only this assembly can create lines from a reader. FetchChild creates a T and
        ''' invokes its child-fetch handler with the reader as the argument. This method neither
        ''' advances nor closes the reader, so the caller keeps control of the row loop and the
        ''' reader's lifetime.
        ''' </summary>
        Friend Shared Function GetObject(dr As Core.Data.ExtendedSafeDataReader) As T

            Return DataPortal.FetchChild(Of T)(dr)

        End Function

#End Region

#Region " Properties "

        ''' <summary>
        ''' Overrides the base Id and also satisfies ITransactionLineViewerInfo.TransactionLineId.
        ''' The viewer therefore sees the line's own key as its line id.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionType As TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Implements the viewer's type name without reading the stored name field.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                ' Works the name out from the TransactionType enum member's name each time it is
                ' read, so it always agrees with TransactionType.
                Return TransactionType.ToString.ToFriendlyName()

            End Get
        End Property

        Public ReadOnly Property TransactionId As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' TransactionNumber, TransactionDate and Reference are header-level values repeated on
        ''' each line. They are not part of either interface, so they are visible only through the
        ''' concrete type.
        ''' </summary>
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionDate As Date?
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' LineNumber gives this line's position within its transaction, and IEnquiryDetail exposes
        ''' it unchanged.
        ''' </summary>
        Public ReadOnly Property LineNumber As Integer
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property DeliveryDate As Date?
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        Public ReadOnly Property Quantity As Decimal?
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        Public ReadOnly Property UnitCostExclusive As Decimal?
            Get
                Return GetProperty(_UnitCostExclusiveProperty)
            End Get
        End Property

        Public ReadOnly Property UnitCostInclusive As Decimal?
            Get
                Return GetProperty(_UnitCostInclusiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' ExtendedPrice, the discount figures, Tax and Total are returned exactly as loaded. No
        ''' property in this class calculates one from another.
        ''' </summary>
        Public ReadOnly Property ExtendedPrice As Decimal?
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        Public ReadOnly Property DiscountPercentage As Decimal?
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        Public ReadOnly Property DiscountAmount As Decimal?
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
        End Property

        Public ReadOnly Property Tax As Decimal?
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        Public ReadOnly Property Total As Decimal?
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisCodeCode As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisCodeDescription As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        Public ReadOnly Property ProjectCode As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Public ReadOnly Property ProjectDescription As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property TaxCode As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
        End Property

        Public ReadOnly Property TaxCodeCode As String
            Get
                Return GetProperty(_TaxCodeCodeProperty)
            End Get
        End Property

        Public ReadOnly Property TaxCodeDescription As String
            Get
                Return GetProperty(_TaxCodeDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property Party As Integer
            Get
                Return GetProperty(_PartyProperty)
            End Get
        End Property

        ''' <summary>
        ''' Carries the ObjectType of the party record, so the enquiry layer can tell which kind of
        ''' entity the Party id refers to.
        ''' </summary>
        Public ReadOnly Property PartyObjectType As ObjectType
            Get
                Return GetProperty(_PartyObjectTypeProperty)
            End Get
        End Property

        Public ReadOnly Property PartyCode As String
            Get
                Return GetProperty(_PartyCodeProperty)
            End Get
        End Property

        Public ReadOnly Property PartyDescription As String
            Get
                Return GetProperty(_PartyDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property SalesRepresentative As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        Public ReadOnly Property SalesRepresentativeCode As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property

        Public ReadOnly Property SalesRepresentativeDescription As String
            Get
                Return GetProperty(_SalesRepresentativeDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasure As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureCode As String
            Get
                Return GetProperty(_UnitOfMeasureCodeProperty)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDescription As String
            Get
                Return GetProperty(_UnitOfMeasureDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        ''' <summary>
        ''' If the fetch never loads CreatedOn, this returns the managed field's default Date, not
        ''' Nothing.
        ''' </summary>
        Public ReadOnly Property CreatedOn As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Public ReadOnly Property LastModifiedOn As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Tells callers whether a document is attached to the line. The flag is read as loaded.
        ''' </summary>
        Public ReadOnly Property HasDocument As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ''' <summary>
        ''' Kept as free text rather than an enum, unlike RequisitionStatus, so no friendly-name
        ''' conversion is applied to it.
        ''' </summary>
        Public ReadOnly Property QuoteStatus As String
            Get
                Return GetProperty(_QuoteStatusProperty)
            End Get
        End Property

        Public ReadOnly Property SourceOrderId As Integer
            Get
                Return GetProperty(_SourceOrderIdProperty)
            End Get
        End Property

        Public ReadOnly Property SourceOrderLineId As Integer
            Get
                Return GetProperty(_SourceOrderLineIdProperty)
            End Get
        End Property

        Public ReadOnly Property SourceOrderNumber As String
            Get
                Return GetProperty(_SourceOrderNumberProperty)
            End Get
        End Property

        Public ReadOnly Property SourceOrderReference As String
            Get
                Return GetProperty(_SourceOrderReferenceProperty)
            End Get
        End Property

        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        ''' <summary>
        ''' The stored value is the enum itself. Its display form is produced by
        ''' RequistionStatusName below.
        ''' </summary>
        Public ReadOnly Property RequisitionStatus As PurchaseRequisitionStatus
            Get
                Return GetProperty(_RequisitionStatusProperty)
            End Get
        End Property

        ''' <summary>
        ''' A display-only name derived from RequisitionStatus. It has no managed field of its own,
        ''' so it always reflects the current status value.
        ''' </summary>
        Public ReadOnly Property RequistionStatusName As String
            Get
                ' The "g" format gives the enum member's name, or the underlying number when the
                ' value matches no defined member. That text is then passed through
                ' ToFriendlyName.
                Return RequisitionStatus.ToString("g").ToFriendlyName()
            End Get
        End Property

#End Region

#Region " IEnquiryDetail "

        ''' <summary>
        ''' The IEnquiryDetail members are private explicit implementations. This avoids clashing
        ''' with the public properties of the same names and lets some of them change type, such as
        ''' TransactionType becoming nullable.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements Platform.Core.IEnquiryDetail.LineNumber
            Get
                Return LineNumber
            End Get
        End Property

        ''' <summary>
        ''' The non-nullable TransactionType is widened implicitly to TransactionType?, so this
        ''' member always has a value for these lines.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType As TransactionType? Implements Platform.Core.IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements Platform.Core.IEnquiryDetail.TransactionId
            Get
                Return TransactionId
            End Get
        End Property

        ''' <summary>
        ''' Returning Nothing from a nullable enum property yields an empty nullable, so these lines
        ''' never report an alternate transaction type.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType As TransactionType? Implements Platform.Core.IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Nothing converted to Integer is 0, so callers always receive 0 as the alternate
        ''' transaction id and should treat that as no link.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId As Integer Implements Platform.Core.IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' For enquiry purposes, the object a line belongs to is its party. ObjectType and ObjectId
        ''' map to PartyObjectType and Party, not to the transaction.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectType As ObjectType Implements Platform.Core.IEnquiryDetail.ObjectType
            Get
                Return PartyObjectType
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements Platform.Core.IEnquiryDetail.ObjectId
            Get
                Return Party
            End Get
        End Property

        ''' <summary>
        ''' This member and those below pass the matching public property straight through, so any
        ''' change to a public property also changes what the enquiry layer sees.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements Platform.Core.IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements Platform.Core.IEnquiryDetail.SourceOrderId
            Get
                Return SourceOrderId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements Platform.Core.IEnquiryDetail.SourceOrderLineId
            Get
                Return SourceOrderLineId
            End Get
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Serializable, so the criteria can travel through the data portal alongside the fetch
    ''' request. Inheriting CriteriaBase is what lets CSLA accept it as fetch criteria.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ServiceModelTransactionViewCriteria
        Inherits CriteriaBase

        ''' <summary>
        ''' These fields have no setters and are assigned only in the constructor, so a criteria
        ''' object cannot change after it is built.
        ''' </summary>
        Private _ServiceModelId As Integer

        ''' <summary>
        ''' The range is held as plain Date values with their time parts kept. Any inclusive or
        ''' exclusive handling of the bounds is left to the code that applies them.
        ''' </summary>
        Private _startDate As Date
        Private _endDate As Date

        Public ReadOnly Property ServiceModelId As Integer
            Get
                Return _ServiceModelId
            End Get

        End Property

        Public ReadOnly Property StartDate As Date
            Get
                Return _startDate
            End Get
        End Property

        Public ReadOnly Property EndDate As Date
            Get
                Return _endDate
            End Get

        End Property

        ''' <summary>
        ''' Values are stored as given, with no check that startDate comes before endDate or that
        ''' the id is positive. Inside this constructor the parameter ServiceModelId hides the
        ''' read-only property of the same name, which is why the backing field is assigned
        ''' directly.
        ''' </summary>
        Public Sub New(ServiceModelId As Integer, startDate As Date, endDate As Date)
            _ServiceModelId = ServiceModelId
            _startDate = startDate
            _endDate = endDate
        End Sub

    End Class

End Namespace
