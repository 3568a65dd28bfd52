' Holds one saved job-costing transaction header as a read-only CSLA object, filled from the
' current row of an ExtendedSafeDataReader. A caller in the same assembly hands a positioned
' reader to GetObject, which goes through the CSLA data portal to Child_Fetch. Child_Fetch copies
' each column into a registered property with LoadProperty, and the public read-only properties
' read those values back with GetProperty. The private IEnquiryDetail members expose a subset of
' the values so generic enquiry code can treat the header like any other enquiry row, tied to its
' project rather than to a line.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace JobCosting.Enquiry

    ''' <summary>
    ''' Serializable lets the CSLA data portal and framework cloning copy the object's registered
    ''' field values. The class is sealed and has no public constructor, so instances come only from
    ''' GetObject.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class JobSavedTransactionHeaderInfo
        Inherits CalvefenReadOnlyBase(Of JobSavedTransactionHeaderInfo)
        Implements IEnquiryDetail

        ''' <summary>
        ''' Each PropertyInfo registers a managed property with CSLA, and the lambda supplies the
        ''' property name. The field is the key that LoadProperty writes in Child_Fetch and
        ''' GetProperty reads in the matching getter, so a field and its getter must stay paired.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)
        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)
        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        ''' <summary>
        ''' Holds the value of the DiscountPercentage column, not an amount in the same terms as
        ''' Total.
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
        Protected Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Currency)
        Protected Shared ReadOnly _CurrencyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CurrencyCode)
        Protected Shared ReadOnly _CurrencyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CurrencyDescription)
        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Protected Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
        Protected Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
        ''' <summary>
        ''' Stored as the enum itself, because TransactionTypeName and the interface's
        ''' TransactionType are both derived from this one value.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Protected Shared ReadOnly _TransactionUsedorCompleteProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.TransactionUsedorComplete)
        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)

#Region " Ienquiry Implementation "

        ''' <summary>
        ''' The interface members are Private, so they are reachable only through an IEnquiryDetail
        ''' reference and stay off the public surface. A header is not a line, so its line number is
        ''' fixed at 0.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Widens the non-nullable TransactionType into Nullable, so through the interface this
        ''' value is never null for a header.
        ''' </summary>
        Private ReadOnly Property TransactionType1 As Nullable(Of TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        ''' <summary>
        ''' The interface's transaction id is the header's own Id, which Child_Fetch fills from the
        ''' TransactionId column.
        ''' </summary>
        Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' Returning Nothing here yields a Nullable with no value, meaning there is no alternate
        ''' transaction type.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Nothing converted to Integer is 0, so the alternate transaction id always reads as 0.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The enquiry row is linked to its project. ObjectId is the ProjectId column and
        ''' ObjectType is always Project, so the two must change together.
        ''' </summary>
        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Project
            End Get
        End Property

        Private ReadOnly Property ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Enumerations.ObjectType.Project
            End Get
        End Property

        ''' <summary>
        ''' Passes the public AuditNo through unchanged; Me makes clear which AuditNo member is
        ''' meant.
        ''' </summary>
        Private ReadOnly Property AuditNo1 As String Implements IEnquiryDetail.AuditNo
            Get
                Return Me.AuditNo
            End Get
        End Property

        ''' <summary>
        ''' Like AlternateTransactionId, both source order members return Nothing, which is 0 for
        ''' Integer, so a header reports no source order or order line.
        ''' </summary>
        Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Overrides the Id declared by CalvefenReadOnlyBase; the value comes from the
        ''' TransactionId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Public ReadOnly Property CreatedOn As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property
        Public ReadOnly Property CreatedBy As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property
        Public ReadOnly Property LastModifiedOn As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property
        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property
        Public ReadOnly Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property
        Public ReadOnly Property Total As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property
        Public ReadOnly Property Discount As Decimal
            Get
                Return GetProperty(_DiscountProperty)
            End Get
        End Property
        ''' <summary>
        ''' Instructions and Note are read from the DeliveryInstructions and Notes columns. When
        ''' tracing data back to the query, expect the property names to differ from the column
        ''' names.
        ''' </summary>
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
        ''' <summary>
        ''' Analysis, SalesRepresentative, Currency and Project each come as a group: an integer id
        ''' from the matching Id column, plus a code and a description or name loaded alongside it.
        ''' The display text therefore needs no further lookup from this object.
        ''' </summary>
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
        Public ReadOnly Property Currency As Integer
            Get
                Return GetProperty(_CurrencyProperty)
            End Get
        End Property
        Public ReadOnly Property CurrencyCode As String
            Get
                Return GetProperty(_CurrencyCodeProperty)
            End Get
        End Property
        Public ReadOnly Property CurrencyDescription As String
            Get
                Return GetProperty(_CurrencyDescriptionProperty)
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
        Public ReadOnly Property TransactionType As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property
        ''' <summary>
        ''' Computed on each read, not stored. The enum member's name from ToString is passed
        ''' through the ToFriendlyName extension, so renaming an enum member changes this text.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName As String
            Get
                Return TransactionType.ToString.ToFriendlyName()
            End Get
        End Property

        Public ReadOnly Property TransactionUsedorComplete As Boolean
            Get
                Return GetProperty(_TransactionUsedorCompleteProperty)
            End Get
        End Property
        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Public ReadOnly Property HasDocument As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

#Region " Factory Methods "
        'Private - Shared - Must use factory Method
        Private Sub New()
            'Use Factory Methods
        End Sub
        'Shared Factory methods
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As JobSavedTransactionHeaderInfo
            ' FetchChild creates the instance through the private constructor and calls
            ' Child_Fetch in-process, passing the reader as its single argument. The reader must
            ' already be on the row to load; this method neither advances nor closes it.
            Return DataPortal.FetchChild(Of JobSavedTransactionHeaderInfo)(New Object() {edr})
        End Function

        ''' <summary>
        ''' Copies one row into the managed properties with LoadProperty, which sets values without
        ''' the authorization checks that apply to normal property setting. Each Get call names a
        ''' column in the caller's result set, so any column that is dropped or renamed in the query
        ''' must be changed here to match.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' The generic GetEnum converts the stored column value into a TransactionType member.
            LoadProperty(_TransactionTypeProperty, edr.GetEnum(Of TransactionType)("TransactionType"))

            LoadProperty(_IdProperty, edr.GetInteger("TransactionId"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("TransactionNumber"))

            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))

            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            LoadProperty(_TotalProperty, edr.GetDecimal("Total"))
            ' The percentage column is loaded into Discount as is; no calculation against Total is
            ' made here.
            LoadProperty(_DiscountProperty, edr.GetDecimal("DiscountPercentage"))
            LoadProperty(_InstructionsProperty, edr.GetString("DeliveryInstructions"))
            LoadProperty(_NoteProperty, edr.GetString("Notes"))
            LoadProperty(_AnalysisProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_AnalysisCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(_AnalysisDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
            LoadProperty(_SalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
            LoadProperty(_SalesRepresentativeCodeProperty, edr.GetString("SalesRepresentativeCode"))
            LoadProperty(_SalesRepresentativeNameProperty, edr.GetString("SalesRepresentativeName"))

            ' ProjectId also drives IEnquiryDetail.ObjectId, so this column decides which project
            ' the enquiry row points to.
            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            LoadProperty(_CurrencyProperty, edr.GetInteger("CurrencyId"))
            LoadProperty(_CurrencyCodeProperty, edr.GetString("CurrencyCode"))
            LoadProperty(_CurrencyDescriptionProperty, edr.GetString("CurrencyDescription"))

            ' HasDocument is read directly as a Boolean column; this class does no document lookup
            ' of its own.
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
        End Sub

#End Region

    End Class
End Namespace
