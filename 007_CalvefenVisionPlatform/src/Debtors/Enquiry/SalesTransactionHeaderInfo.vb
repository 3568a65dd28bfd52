' Exposes a read-only header record for a sales transaction, such as its number, audit fields,
' amounts, and the codes and descriptions of the linked analysis, sales representative, currency
' and project. Each value is registered once as a shared CSLA property and read back through
' GetProperty, so the object has no setters and its state is filled only while it is fetched. A
' fetch starts in one of the Friend GetObject factories, which hand an open data reader, and
' optionally a transaction type, to DataPortal.FetchChild for the concrete type T. The same header
' also answers the IEnquiryDetail contract through private members that map it onto generic
' enquiry fields.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Enquiry
    ''' <summary>
    ''' The object must be serializable because the CSLA data portal may copy it across process or
    ''' network boundaries when it returns a fetched child.
    ''' </summary>
    <Serializable()> _
    Public Class SalesTransactionHeaderInfo(Of T As SalesTransactionHeaderInfo(Of T))
        Inherits CalvefenReadOnlyBase(Of T)
        Implements IEnquiryDetail

#Region " Properties "

        ''' <summary>
        ''' Shared fields of a generic class exist once per closed type, so each subclass used as T
        ''' registers its own set of these properties. The lambda names the property being
        ''' registered, which keeps the registration in step if the property is renamed.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Overrides the base Id.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Like every registered property here, this one is read-only, and its value comes from the
        ''' field manager as loaded during the fetch.
        ''' </summary>
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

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

        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Total and Discount are nullable, so a missing amount stays Nothing instead of reading as
        ''' zero.
        ''' </summary>
        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.Total)
        Public ReadOnly Property Total() As Nullable(Of Decimal)
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DiscountProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.Discount)
        Public ReadOnly Property Discount() As Nullable(Of Decimal)
            Get
                Return GetProperty(_DiscountProperty)
            End Get
        End Property

        Protected Shared ReadOnly _InstructionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Instructions)
        Public ReadOnly Property Instructions() As String
            Get
                Return GetProperty(_InstructionsProperty)
            End Get
        End Property

        Protected Shared ReadOnly _NoteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Note)
        Public ReadOnly Property Note() As String
            Get
                Return GetProperty(_NoteProperty)
            End Get
        End Property

        ''' <summary>
        ''' The integer fields for analysis, sales representative, currency and project each sit
        ''' beside their code and description strings, so a caller can show the text without a
        ''' further lookup.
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

        Protected Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Currency)
        Public ReadOnly Property Currency() As Integer
            Get
                Return GetProperty(_CurrencyProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CurrencyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CurrencyCode)
        Public ReadOnly Property CurrencyCode() As String
            Get
                Return GetProperty(_CurrencyCodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CurrencyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CurrencyDescription)
        Public ReadOnly Property CurrencyDescription() As String
            Get
                Return GetProperty(_CurrencyDescriptionProperty)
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
        ''' The transaction type is held as the enumeration itself, and the display text is worked
        ''' out from it below.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As Enumerations.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' This value is not registered and is rebuilt on every read by turning the enum member's
        ''' name into friendly text, so it always follows TransactionType and is not stored with the
        ''' object's state.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' The flag is returned exactly as it was loaded, and this class does not derive it from
        ''' any other property.
        ''' </summary>
        Protected Shared ReadOnly _TransactionUsedorCompleteProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.TransactionUsedorComplete)
        Public ReadOnly Property TransactionUsedorComplete() As Boolean
            Get
                Return GetProperty(_TransactionUsedorCompleteProperty)
            End Get
        End Property

        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property


        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        Protected Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderId)
        Public ReadOnly Property SourceOrderId() As Integer
            Get
                Return GetProperty(_SourceOrderIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _QuoteStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QuoteStatus)
        Public ReadOnly Property QuoteStatus() As String
            Get
                Return GetProperty(_QuoteStatusProperty)
            End Get
        End Property


#End Region

#Region " Enquiry Related "

        ''' <summary>
        ''' The IEnquiryDetail members are Private, so callers reach them only through the interface
        ''' and they add nothing to the public surface of the header. A header has no line of its
        ''' own, so LineNumber is always 0.
        ''' </summary>
        Private ReadOnly Property LineNumber() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The interface expects a nullable type, and the stored non-nullable enumeration widens
        ''' into it, so this value always has a value for a header.
        ''' </summary>
        Private ReadOnly Property TransactionType1() As Nullable(Of Calvefen.Vision.Platform.Core.Enumerations.TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property TransactionId() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' A header never points to an alternate transaction. The type is Nothing and the matching
        ''' id below is 0.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType() As Nullable(Of Calvefen.Vision.Platform.Core.Enumerations.TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The enquiry object is always reported as the linked project, paired with
        ''' ObjectType.Project below. If no project was loaded, the id is simply the Integer default
        ''' of 0.
        ''' </summary>
        Private ReadOnly Property ObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Project
            End Get
        End Property

        Private ReadOnly Property ObjectType() As Calvefen.Vision.Platform.Core.Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Calvefen.Vision.Platform.Core.Enumerations.ObjectType.Project
            End Get
        End Property

        ''' <summary>
        ''' AuditNo and SourceOrderId pass straight through to the public properties of the same
        ''' names and need different member names only to avoid clashing with them.
        ''' </summary>
        Private ReadOnly Property AuditNo1() As String Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

        Private ReadOnly Property SourceOrderId1() As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return SourceOrderId
            End Get
        End Property

        ''' <summary>
        ''' Only the order id is known at header level, so the source order line is always reported
        ''' as 0.
        ''' </summary>
        Private ReadOnly Property SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#Region " Constructor / Factory Methods "

        ''' <summary>
        ''' The constructor is Protected, so outside code cannot create the object with New.
        ''' Instances come from subclasses and the data portal, which builds T before it calls the
        ''' object's child fetch.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' FetchChild creates T and passes the reader and the transaction type to the child fetch
        ''' handler whose parameters match these two arguments. The reader must already be
        ''' positioned on the row to load, and the caller still owns it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal SalesTransactionType As Enumerations.TransactionType) As T
            Return DataPortal.FetchChild(Of T)(edr, SalesTransactionType)
        End Function

        ''' <summary>
        ''' This overload passes only the reader, so the data portal resolves it to a one-argument
        ''' child fetch on T, and any transaction type must then come from the row itself.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As T
            Return DataPortal.FetchChild(Of T)(edr)
        End Function

#End Region

    End Class

End Namespace
