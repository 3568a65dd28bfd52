' Holds the read-only header of a job cost or job estimate transaction and presents it as one row
' of an enquiry. Each value is registered once as a shared PropertyInfo field and read back by a
' read-only property through GetProperty. Two name properties are computed from stored enum
' values. The Friend GetObject factory accepts only the two job transaction types and hands the
' data reader and type to DataPortal.FetchChild, which creates the concrete subclass T. The
' private IEnquiryDetail members map this header onto the enquiry contract: they point at its
' project and return fixed zero or Nothing where the contract has no counterpart.
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Extensions.StringExtensions

Namespace JobCosting.Enquiry

    ''' <summary>
    ''' The self-referencing type parameter makes the shared registrations and GetObject work with
    ''' the concrete subclass, so GetObject returns T rather than this base type. Serializable lets
    ''' instances move through the CSLA data portal.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class JobTransactionHeaderInfo(Of T As JobTransactionHeaderInfo(Of T))
        Inherits CalvefenReadOnlyBase(Of T)
        Implements IEnquiryDetail

#Region " Shared "

        ''' <summary>
        ''' Shared fields in a generic class exist once per constructed type, so every subclass T
        ''' gets its own set of registrations. Each lambda names the matching property so CSLA can
        ''' link field and property.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Stored as the enum itself, unlike the estimate status below, which is kept as a raw
        ''' Integer.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionType)
        Protected Shared ReadOnly _JobTransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobTransactionNumber)
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Protected Shared ReadOnly _IsPostedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsPosted)
        Protected Shared ReadOnly _TotalCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.TotalCost)
        Protected Shared ReadOnly _TotalOutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.TotalOutstanding)
        Protected Shared ReadOnly _TotalChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.TotalCharge)
        Protected Shared ReadOnly _ProjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProjectId)
        Protected Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
        Protected Shared ReadOnly _ProjectNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectName)
        Protected Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        ''' <summary>
        ''' The field name lacks the Property suffix used elsewhere, and JobEstimateStatus reads
        ''' through this exact name. The value is an Integer rather than an enum, and
        ''' JobEstimateStatusName maps it to text.
        ''' </summary>
        Protected Shared ReadOnly _JobEstimateStatus As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.JobEstimateStatus)
        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.LastModifiedOn)
        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)

        ''' <summary>
        ''' A second group of header details. The Analysis and SalesRepresentative integers each
        ''' come with a code and a description or name string, held as separate registered values.
        ''' </summary>
        Protected Shared ReadOnly _DiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Discount)
        Protected Shared ReadOnly _InstructionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Instructions)
        Protected Shared ReadOnly _NoteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Note)
        Protected Shared ReadOnly _AnalysisProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Analysis)
        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)
        Protected Shared ReadOnly _AnalysisDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisDescription)
        Protected Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        Protected Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeCode)
        Protected Shared ReadOnly _SalesRepresentativeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeName)

        ''' <summary>
        ''' Only a stored flag; nothing in this class loads or checks the document it refers to.
        ''' </summary>
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)

#End Region

#Region " Properties "

        ''' <summary>
        ''' Overrides the base class Id with the registered value; IEnquiryDetail.TransactionId
        ''' returns this same number.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionType As Enumerations.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionTypeName() As String
            Get
                ' Turns the enum member's name text into display text with the StringExtensions
                ' ToFriendlyName helper. It is computed on every read and is not stored as a
                ' registered property.
                Return Me.TransactionType.ToString.ToFriendlyName()
            End Get
        End Property

        Public ReadOnly Property JobTransactionNumber As String
            Get
                Return GetProperty(_JobTransactionNumberProperty)
            End Get
        End Property

        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionDate As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Public ReadOnly Property IsPosted As Boolean
            Get
                Return GetProperty(_IsPostedProperty)
            End Get
        End Property

        Public ReadOnly Property TotalCost As Decimal
            Get
                Return GetProperty(_TotalCostProperty)
            End Get
        End Property

        Public ReadOnly Property TotalOutstanding As Decimal
            Get
                Return GetProperty(_TotalOutstandingProperty)
            End Get
        End Property

        Public ReadOnly Property TotalCharge As Decimal
            Get
                Return GetProperty(_TotalChargeProperty)
            End Get
        End Property

        Public ReadOnly Property ProjectId As Integer
            Get
                Return GetProperty(_ProjectIdProperty)
            End Get
        End Property

        Public ReadOnly Property ProjectCode As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Public ReadOnly Property ProjectName As String
            Get
                Return GetProperty(_ProjectNameProperty)
            End Get
        End Property

        Public ReadOnly Property ProjectDescription As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Public ReadOnly Property JobEstimateStatus As Integer
            Get
                Return GetProperty(_JobEstimateStatus)
            End Get
        End Property

        ''' <summary>
        ''' Derived, not registered, so it always reflects the current JobEstimateStatus value.
        ''' </summary>
        Public ReadOnly Property JobEstimateStatusName() As String
            Get
                ' Enum.GetName returns Nothing when the integer matches no member of
                ' JobEstimateStatus, so callers must allow a null name, for example when the
                ' stored status is 0 and 0 is not a defined member.
                Return System.Enum.GetName(GetType(Enumerations.JobEstimateStatus), JobEstimateStatus)
            End Get
        End Property

        Public ReadOnly Property CreatedOn As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Public ReadOnly Property LastModifiedOn As DateTime
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Public ReadOnly Property Discount As Decimal
            Get
                Return GetProperty(_DiscountProperty)
            End Get
        End Property

        Public ReadOnly Property Instructions As String
            Get
                Return GetProperty(_InstructionsProperty)
            End Get
        End Property

        Public ReadOnly Property Note As String
            Get
                Return GetProperty(_NoteProperty)
            End Get
        End Property

        Public ReadOnly Property Analysis As Integer
            Get
                Return GetProperty(_AnalysisProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisCode As String
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Public ReadOnly Property AnalysisDescription As String
            Get
                Return GetProperty(_AnalysisDescriptionProperty)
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

        Public ReadOnly Property SalesRepresentativeName As String
            Get
                Return GetProperty(_SalesRepresentativeNameProperty)
            End Get
        End Property

        Public ReadOnly Property HasDocument As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Protected, so code outside the class hierarchy cannot create a header directly;
        ''' instances come from the data portal through GetObject.
        ''' </summary>
        Protected Sub New()

        End Sub

        ''' <summary>
        ''' Friend, so only code in the same assembly can build headers from a reader. The reader
        ''' and type are not checked beyond the type guard below.
        ''' </summary>
        Friend Overloads Shared Function GetObject(edr As Data.ExtendedSafeDataReader, JobTransactionType As Enumerations.TransactionType) As T
            ' Only these two values pass: TransactionType.JobCost and TransactionType.JobEstimate.
            If JobTransactionType = Enumerations.TransactionType.JobCost _
                OrElse JobTransactionType = Enumerations.TransactionType.JobEstimate Then

                ' FetchChild creates T and passes both arguments to its child fetch method, in
                ' process, so the subclass reads its fields from the same reader and knows which
                ' job type it is loading.
                Return DataPortal.FetchChild(Of T)(edr, JobTransactionType)
            Else
                ' Any other transaction type stops here with an exception before a reader is used,
                ' so non-job rows cannot be loaded through this class.
                Throw New InvalidOperationException("Only job transaction types are allowed")
            End If
        End Function

#End Region

#Region " IEnquiryDetail Implementation "

        ''' <summary>
        ''' A header has no line position, so the enquiry contract always gets 0 here.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Implemented explicitly under a private name because the public TransactionType returns
        ''' the plain enum while the interface expects a Nullable. The widening conversion means
        ''' this never returns Nothing.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType As Nullable(Of Enumerations.TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        ''' <summary>
        ''' The header's own Id is the transaction id that the enquiry uses to find this record.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Me.Id
            End Get
        End Property


        ''' <summary>
        ''' A job header has no linked alternate transaction, so Nothing is returned here and 0 for
        ''' the matching id below.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType As Nullable(Of Enumerations.TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Stays 0 to match the Nothing alternate type above.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Paired with ObjectType.Project below, so an enquiry row for this header refers to its
        ''' project by ProjectId.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Me.ProjectId
            End Get
        End Property

        ''' <summary>
        ''' Fixed for every job header, whatever its TransactionType.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectType As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Enumerations.ObjectType.Project
            End Get
        End Property

        ''' <summary>
        ''' Forwards the public AuditNo; the private name avoids clashing with that public member.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return Me.AuditNo
            End Get
        End Property

        ''' <summary>
        ''' No source order applies to a job header, so both this id and the line id below are 0.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Always 0, consistent with SourceOrderId.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

    End Class
End Namespace
