Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Service.Enquiry

    ''' <summary>
    ''' Shared base for service request transaction lines. T is the concrete subclass, so registered
    ''' properties and GetObject work with that type. Every property is read-only and filled only
    ''' through LoadProperty in a subclass fetch.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class ServiceRequestTransactionLineInfo(Of T As ServiceRequestTransactionLineInfo(Of T))
        Inherits CalvefenReadOnlyBase(Of T)
        Implements IEnquiryDetail
        Implements ITransactionLineViewerInfo

#Region " Business Methods "

#Region "Properties"

        ''' <summary>
        ''' Each registered PropertyInfo works in three steps: it is registered here once, a
        ''' subclass fetch fills it with LoadProperty, and the public getter reads it back with
        ''' GetProperty. Shared fields of a generic class exist once for each constructed type, so
        ''' every concrete T gets its own set of registrations. The constraint on T makes the lambda
        ''' parameter c a T, so c.Id resolves to a member of this class and RegisterProperty takes
        ''' the property name from the lambda.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Holds the line's own id, not the transaction's id, which is in TransactionId.
        ''' </summary>
        Public Overloads _
            Overrides ReadOnly Property Id As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                ' Reads whatever the subclass fetch loaded under _IdProperty. If the fetch never
                ' loaded it, the PropertyInfo's default comes back instead, so a fetch that skips
                ' this field gives a line with no usable id.
                Return GetProperty(_IdProperty)

            End Get
        End Property

        ''' <summary>
        ''' Registered with the enum type, so the fetch must load a TransactionType value and not a
        ''' raw number or string.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        ''' <summary>
        ''' The brackets and the fully qualified return type are needed because the property has the
        ''' same name as the enum. Without them, the name TransactionType inside this class would
        ''' bind to the property instead of the type.
        ''' </summary>
        Public ReadOnly Property [TransactionType] As Core.Enumerations.TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                ' TransactionTypeName and EnquiryTransactionType both read through this getter, so
                ' whatever is loaded here feeds all three views of the type.
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionTypeName)
        Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                ' Worked out from TransactionType on every read, so it always follows the loaded
                ' type.
                Return TransactionType.ToString.ToFriendlyName()
            End Get
        End Property

        ''' <summary>
        ''' Holds the id of the parent transaction. Several lines loaded from one transaction share
        ''' this value, while Id differs from line to line.
        ''' </summary>
        Protected Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        ''' <summary>
        ''' One property implements both interface members, so IEnquiryDetail and
        ''' ITransactionLineViewerInfo consumers always see the same stored transaction id.
        ''' </summary>
        Public Overloads ReadOnly Property TransactionId() As Integer Implements IEnquiryDetail.TransactionId, ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The transaction number, date and reference are repeated on every line. Each line can
        ''' then be shown on its own without loading the parent transaction.
        ''' </summary>
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' A plain Date cannot represent a missing value, unlike DeliveryDate. A fetch that does
        ''' not load it gives back the Date type's default rather than Nothing.
        ''' </summary>
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Exposed to IEnquiryDetail and used there together with TransactionId to place the line
        ''' within its transaction. Nothing here checks that line numbers are unique or in sequence.
        ''' </summary>
        Protected Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNumber)
        Public ReadOnly Property LineNumber() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Notes and Description are separate fields, each loaded independently. Neither is derived
        ''' from the other.
        ''' </summary>
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the line has no delivery date, so callers must handle the empty case.
        ''' </summary>
        Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(c) c.DeliveryDate)
        Public ReadOnly Property DeliveryDate() As Nullable(Of Date)
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' The quantity and all the amounts below are stored exactly as loaded. The class computes
        ''' none of them from the others and does not check that ExtendedPrice, DiscountAmount, Tax
        ''' and Total agree. A change to how one is figured belongs in the subclass fetch or its
        ''' data source.
        ''' </summary>
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public ReadOnly Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property

        ''' <summary>
        ''' The exclusive and inclusive unit costs are kept side by side. Code that needs both does
        ''' not have to apply TaxCode itself; it just reads the matching property.
        ''' </summary>
        Protected Shared ReadOnly _UnitCostExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCostExclusive)
        Public ReadOnly Property UnitCostExclusive() As Decimal
            Get
                Return GetProperty(_UnitCostExclusiveProperty)
            End Get
        End Property

        Protected Shared ReadOnly _UnitCostInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCostInclusive)
        Public ReadOnly Property UnitCostInclusive() As Decimal
            Get
                Return GetProperty(_UnitCostInclusiveProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ExtendedPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExtendedPrice)
        Public ReadOnly Property ExtendedPrice() As Decimal
            Get
                Return GetProperty(_ExtendedPriceProperty)
            End Get
        End Property

        ''' <summary>
        ''' DiscountPercentage and DiscountAmount are independent loaded values. Reading one never
        ''' updates or recalculates the other.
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

        ''' <summary>
        ''' Tax is a Decimal amount. TaxCode, TaxCodeCode and TaxCodeDescription further down
        ''' identify the code the tax was worked out with.
        ''' </summary>
        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
        Public ReadOnly Property Tax() As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable, unlike the other amounts, so a missing total stays Nothing instead of becoming
        ''' zero.
        ''' </summary>
        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.Total)
        Public ReadOnly Property Total() As Nullable(Of Decimal)
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        ''' <summary>
        ''' AnalysisCode starts one of six groups of the same shape; the others are Project,
        ''' TaxCode, Party, SalesRepresentative and UnitOfMeasure. Each group has an Integer id plus
        ''' a Code and a Description string, and each of the three is loaded separately. The class
        ''' does no lookup between them, so a fetch should load all three from the same row to keep
        ''' them consistent.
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
        ''' Same id, code and description group as AnalysisCode, for the project the line is booked
        ''' to.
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

        ''' <summary>
        ''' Integer id of the tax code. Its code text and description follow as separate loaded
        ''' strings.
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
        ''' Party is a bare Integer id. Its meaning depends on PartyObjectType, and ObjectId returns
        ''' it unchanged to IEnquiryDetail.
        ''' </summary>
        Protected Shared ReadOnly _PartyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Party)
        Public ReadOnly Property Party() As Integer
            Get
                Return GetProperty(_PartyProperty)
            End Get
        End Property

        ''' <summary>
        ''' Registered with the ObjectType enum, so the fetch must load an ObjectType value that
        ''' matches the kind of id stored in Party.
        ''' </summary>
        Protected Shared ReadOnly _PartyObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.PartyObjectType)
        ''' <summary>
        ''' Exposed to IEnquiryDetail as ObjectType. Together with ObjectId it tells enquiry
        ''' consumers whether Party holds a supplier or a customer id.
        ''' </summary>
        Public ReadOnly Property PartyObjectType() As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                ' A fetch that leaves this unloaded gives IEnquiryDetail the PropertyInfo's
                ' default ObjectType alongside a real Party id.
                Return GetProperty(_PartyObjectTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Registered by name because this class has no PartyTypeName property for a lambda to
        ''' point at.
        ''' </summary>
        Protected Shared ReadOnly _PartyTypeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("PartyTypeName"))

        ''' <summary>
        ''' Code and description of the party, loaded alongside the Party id and not looked up from
        ''' it.
        ''' </summary>
        Protected Shared ReadOnly _PartyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyCode)
        Public ReadOnly Property PartyCode() As String
            Get
                Return GetProperty(_PartyCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PartyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PartyDescription)
        Public ReadOnly Property PartyDescription() As String
            Get
                Return GetProperty(_PartyDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Same id, code and description group as AnalysisCode, for the sales representative on the
        ''' line.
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

        Protected Shared ReadOnly _SalesRepresentativeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeDescription)
        Public ReadOnly Property SalesRepresentativeDescription() As String
            Get
                Return GetProperty(_SalesRepresentativeDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Same id, code and description group as AnalysisCode, for the unit in which Quantity is
        ''' expressed.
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

        ''' <summary>
        ''' CreatedBy, CreatedOn, LastModifiedBy and LastModifiedOn are audit values copied in at
        ''' fetch time. They are read-only here and the class never updates them.
        ''' </summary>
        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        ''' <summary>
        ''' Like TransactionDate, this is a non-nullable Date, so an unloaded value reads as the
        ''' type's default rather than Nothing.
        ''' </summary>
        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)
        Public ReadOnly Property LastModifiedOn As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' A loaded flag only. The class holds no document data of its own, so HasDocument is only
        ''' as accurate as the fetch that set it.
        ''' </summary>
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ''' <summary>
        ''' Kept as a String, unlike RequisitionStatus, which is an enum. Comparisons on it are
        ''' plain text comparisons.
        ''' </summary>
        Protected Shared ReadOnly _QuoteStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QuoteStatus)
        Public ReadOnly Property QuoteStatus As String
            Get
                Return GetProperty(_QuoteStatusProperty)
            End Get
        End Property

        ''' <summary>
        ''' SourceOrderId and SourceOrderLineId link this line back to the order line it came from.
        ''' Both are handed to IEnquiryDetail consumers.
        ''' </summary>
        Protected Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderId)
        ''' <summary>
        ''' Integer, not nullable, so a line with no source order can only report whatever value the
        ''' fetch loads, such as 0, and never Nothing.
        ''' </summary>
        Public ReadOnly Property SourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return GetProperty(_SourceOrderIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderLineId)
        Public ReadOnly Property SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return GetProperty(_SourceOrderLineIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The source order number and reference are loaded as text next to the ids. This lets them
        ''' be shown without fetching the source order.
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

        ''' <summary>
        ''' Exposed to IEnquiryDetail as a String, so consumers compare it as text and not as a
        ''' number.
        ''' </summary>
        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo() As String Implements IEnquiryDetail.AuditNo
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        ''' <summary>
        ''' Registered with the PurchaseRequisitionStatus enum type. RequistionStatusName below
        ''' formats its value for display.
        ''' </summary>
        Protected Shared ReadOnly _RequisitionStatusProperty As PropertyInfo(Of PurchaseRequisitionStatus) = RegisterProperty(Of PurchaseRequisitionStatus)(Function(c) c.RequisitionStatus)
        Public ReadOnly Property RequisitionStatus() As PurchaseRequisitionStatus
            Get

                Return GetProperty(_RequisitionStatusProperty)

            End Get
        End Property

        ''' <summary>
        ''' The "g" format gives the enum member name for friendly formatting. A value that is not
        ''' defined in the enum comes out as its number.
        ''' </summary>
        Public ReadOnly Property RequistionStatusName As String
            Get
                ' Worked out again on every read, like TransactionTypeName. It has no registered
                ' field, so it cannot be loaded or set separately from RequisitionStatus.
                Return RequisitionStatus.ToString("g").ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Kept private so the nullable interface member does not clash with the public
        ''' TransactionType property. It always holds a value.
        ''' </summary>
        Private ReadOnly Property EnquiryTransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                ' The wrapped value follows whatever TransactionType holds. For example, if
                ' TransactionType was never loaded, HasValue is still True and the value is the
                ' PropertyInfo's default.
                Return New Nullable(Of TransactionType)(TransactionType)
            End Get
        End Property

        ''' <summary>
        ''' Lines here never have an alternate transaction, so IEnquiryDetail gets Nothing here and
        ''' 0 for the id.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                ' Always 0, to match the Nothing returned by AlternateTransactionType. Consumers
                ' get a pair that consistently reports no alternate transaction.
                Return 0
            End Get
        End Property

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ObjectId)
        ''' <summary>
        ''' Returns the party id, so it must stay paired with PartyObjectType to say which kind of
        ''' party is meant.
        ''' </summary>
        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                ' For example, a line loaded with Party 42 and a supplier PartyObjectType reports
                ' ObjectId 42 and ObjectType supplier. Changing Party therefore changes ObjectId
                ' as well.
                Return Party
            End Get
        End Property

#End Region

#End Region

#Region " Common Factory Methods "

        ''' <summary>
        ''' Protected so that only subclasses and the data portal create instances.
        ''' </summary>
        Protected Sub New()

        End Sub

#End Region

#Region " Child Factory Methods "

        ''' <summary>
        ''' Builds one line from the reader's current row. The caller must already have called Read,
        ''' and the concrete T decides which columns are read.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader, transactionType As TransactionType) As T

            ' Hands the reader and the transaction type to the CSLA data portal's child fetch. The
            ' portal creates T through the protected constructor and runs T's child fetch method
            ' with these two arguments. Each call uses only the reader's current row, so a caller
            ' reading many lines calls Read and then GetObject once per row. The transactionType
            ' argument comes from the caller, not from the reader, which lets a subclass load it
            ' without a column for it.
            Return DataPortal.FetchChild(Of T)(dr, transactionType)

        End Function

#End Region

    End Class

End Namespace
