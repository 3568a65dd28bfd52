' Holds one read-only invoice or credit header row for job costing enquiries, filled from one row
' of a data reader. The only way to get an instance is GetObject, which hands the reader to
' DataPortal.FetchChild; CSLA then creates the object through the private constructor and calls
' Child_Fetch. Child_Fetch first checks the row's TransactionType column and throws for any type
' other than the seven invoice, credit, pre-invoice and costed-invoice types, so no half-loaded
' header exists. It then copies each column into a registered property, and the public getters
' simply read those values back. The private IEnquiryDetail members give a generic enquiry view of
' the same data: the header is a transaction with no line, and its party is the navigable object.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions


Namespace JobCosting.Enquiry

    ''' <summary>
    '''   The Job Invoice/Credit History Header.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class JobInvoiceHeaderInfo
        Inherits CalvefenReadOnlyBase(Of JobInvoiceHeaderInfo)
        Implements IEnquiryDetail

#Region "Business Methods"

#Region "Properties"

#Region "Base Property Definitions"

        ''' <summary>
        '''   TransactionHeader Id
        ''' </summary>
        Protected Shared Shadows ReadOnly _IdProperty As PropertyInfo(Of Integer) =
            RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        '''   Transaction Number
        ''' </summary>
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.TransactionNumber)

        ''' <summary>
        '''   Created On.
        ''' </summary>
        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) =
            RegisterProperty(Of Date)(Function(c) c.CreatedOn)

        ''' <summary>
        '''   Created By.
        ''' </summary>
        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.CreatedBy)


        ''' <summary>
        '''   LastModifiedOn
        ''' </summary>
        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) =
            RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)

        ''' <summary>
        '''   Last ModifiedBy.
        ''' </summary>
        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.LastModifiedBy)

        ''' <summary>
        '''   TransactionHeader Reference
        ''' </summary>
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.Reference)

        ''' <summary>
        '''   TransactionDate
        ''' </summary>
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) =
            RegisterProperty(Of Date)(Function(c) c.TransactionDate)

        ''' <summary>
        '''   Total
        ''' </summary>
        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) =
            RegisterProperty(Of Decimal)(Function(c) c.Total)

        ''' <summary>
        '''   InvoiceTotal
        ''' </summary>
        Protected Shared ReadOnly _InvoiceTotalProperty As PropertyInfo(Of Decimal) =
            RegisterProperty(Of Decimal)(Function(c) c.InvoiceTotal)

        ''' <summary>
        '''   RetentionAmount
        ''' </summary>
        Protected Shared ReadOnly _RetentionAmountProperty As PropertyInfo(Of Decimal) =
            RegisterProperty(Of Decimal)(Function(c) c.RetentionAmount)

        ''' <summary>
        '''   DiscountPercentage
        ''' </summary>
        Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) =
            RegisterProperty(Of Decimal)(Function(c) c.DiscountPercentage)

        ''' <summary>
        '''   Instructions
        ''' </summary>
        Protected Shared ReadOnly _InstructionsProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.Instructions)

        ''' <summary>
        '''   Notes
        ''' </summary>
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.Notes)

        ''' <summary>
        '''   Id AnalysisCode
        ''' </summary>
        Protected Shared ReadOnly _AnalysisProperty As PropertyInfo(Of Integer) =
            RegisterProperty(Of Integer)(Function(c) c.Analysis)

        ''' <summary>
        '''   Code AnalysisCode
        ''' </summary>
        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.AnalysisCode)

        ''' <summary>
        '''   Description AnalysisCode
        ''' </summary>
        Protected Shared ReadOnly _AnalysisDescriptionProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.AnalysisDescription)

        ''' <summary>
        '''   Id SalesRepresentative
        ''' </summary>
        Protected Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) _
      = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)

        ''' <summary>
        '''   Code SalesRepresentative
        ''' </summary>
        Protected Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.SalesRepresentativeCode)

        ''' <summary>
        '''   Name SalesRepresentative
        ''' </summary>
        Protected Shared ReadOnly _SalesRepresentativeNameProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.SalesRepresentativeName)

        ''' <summary>
        '''   TransactionType.
        ''' </summary>
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) _
      = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)

        ''' <summary>
        '''   Party Code
        ''' </summary>
        Protected Shared _PartyCodeProperty As PropertyInfo(Of String) =
                RegisterProperty(Of String)(Function(c) c.PartyCode)
        ''' <summary>
        '''   Party Name
        ''' </summary>
        Protected Shared ReadOnly _PartyNameProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.PartyName)

        ''' <summary>
        '''   Party Id
        ''' </summary>
        Protected Shared ReadOnly _PartyIdProperty As PropertyInfo(Of Integer) =
            RegisterProperty(Of Integer)(Function(c) c.PartyId)

        ''' <summary>
        '''   Party Type
        ''' </summary>
        Protected Shared ReadOnly _PartyTypeProperty As PropertyInfo(Of PartyType) =
            RegisterProperty(Of PartyType)(Function(c) c.PartyType)


        ''' <summary>
        '''   TransactionUsedorComplete
        ''' </summary>
        Protected Shared ReadOnly _TransactionUsedorCompleteProperty _
            As PropertyInfo(Of Boolean) = _
                RegisterProperty(Of Boolean)(Function(c) c.TransactionUsedorComplete)

        ''' <summary>
        '''   Audit Number
        ''' </summary>
        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.AuditNo)

        ''' <summary>
        '''   Has Document.
        ''' </summary>
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) =
            RegisterProperty(Of Boolean)(Function(c) c.HasDocument)

        ''' <summary>
        '''   CurrencyId
        ''' </summary>
        Protected Shared _CurrencyProperty As PropertyInfo(Of Integer) =
                RegisterProperty(Of Integer)(Function(c) c.Currency)

        ''' <summary>
        '''   CurrencyCode
        ''' </summary>
        Protected Shared _CurrencyCodeProperty As PropertyInfo(Of String) =
                RegisterProperty(Of String)(Function(c) c.CurrencyCode)

        ''' <summary>
        '''   CurrencyDescription
        ''' </summary>
        Protected Shared _CurrencyDescriptionProperty As PropertyInfo(Of String) =
                RegisterProperty(Of String)(Function(c) c.CurrencyDescription)

        ''' <summary>
        '''   ProjectId
        ''' </summary>
        Protected Shared _ProjectProperty As PropertyInfo(Of Integer) =
                RegisterProperty(Of Integer)(Function(c) c.Project)

        ''' <summary>
        '''   ProjectCode
        ''' </summary>
        Protected Shared _ProjectCodeProperty As PropertyInfo(Of String) =
                RegisterProperty(Of String)(Function(c) c.ProjectCode)

        ''' <summary>
        '''   ProjectDescription
        ''' </summary>
        Protected Shared _ProjectDescriptionProperty As PropertyInfo(Of String) =
                RegisterProperty(Of String)(Function(c) c.ProjectDescription)


        ''' <summary>
        '''   LocationCode
        ''' </summary>
        Protected Shared _LocationCodeProperty As PropertyInfo(Of String) =
                RegisterProperty(Of String)(Function(c) c.LocationCode)

        ''' <summary>
        '''   LocationDescription
        ''' </summary>
        Protected Shared _LocationDescriptionProperty As PropertyInfo(Of String) =
                RegisterProperty(Of String)(Function(c) c.LocationDescription)

#End Region

#Region "Interface Properties"

        ''' <summary>
        ''' Registered against the IEnquiryDetail ObjectId member; that member's getter returns
        ''' PartyId directly rather than reading this property.
        ''' </summary>
        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) =
            RegisterProperty(Of Integer)(Function(c) c.ObjectId)


#End Region

#Region "Public Property Getters"

        ''' <summary>
        ''' Overrides the base Id with the TransactionId column loaded in Child_Fetch; the
        ''' IEnquiryDetail TransactionId member returns this same value.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


        ''' <summary>
        ''' Read straight from the TransactionNumber column; GetString on the project's reader
        ''' wrapper supplies the value stored at fetch time.
        ''' </summary>
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property


        ''' <summary>
        ''' Loaded with GetDateTime from the CreatedOn column; like every getter here it only
        ''' returns what Child_Fetch stored.
        ''' </summary>
        Public ReadOnly Property CreatedOn() As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property


        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property


        Public ReadOnly Property LastModifiedOn() As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property


        ''' <summary>
        ''' The audit pair CreatedOn/CreatedBy and LastModifiedOn/LastModifiedBy come from four
        ''' separate columns and are not checked against each other.
        ''' </summary>
        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property


        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property


        ''' <summary>
        ''' TransactionDate comes from its own column and is separate from CreatedOn; the history's
        ''' date range is passed to the stored procedure, which chooses the rows.
        ''' </summary>
        Public ReadOnly Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property


        ''' <summary>
        ''' Total, InvoiceTotal, RetentionAmount and DiscountPercentage are each loaded as stored
        ''' Decimal columns; this class does no arithmetic between them.
        ''' </summary>
        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        Public ReadOnly Property InvoiceTotal() As Decimal
            Get
                Return GetProperty(_InvoiceTotalProperty)
            End Get
        End Property

        Public ReadOnly Property RetentionAmount() As Decimal
            Get
                Return GetProperty(_RetentionAmountProperty)
            End Get
        End Property

        Public ReadOnly Property DiscountPercentage() As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
        End Property

        ''' <summary>
        ''' Backed by the DeliveryInstructions column, not a column named Instructions, so a rename
        ''' in the stored procedure must be matched in Child_Fetch.
        ''' </summary>
        Public ReadOnly Property Instructions() As String
            Get
                Return GetProperty(_InstructionsProperty)
            End Get
        End Property

        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the AnalysisCodeId column; AnalysisCode and AnalysisDescription are the matching
        ''' code and text from the same row, so all three stay consistent for one header.
        ''' </summary>
        Public ReadOnly Property Analysis() As Integer
            Get
                Return GetProperty(_AnalysisProperty)
            End Get
        End Property


        Public ReadOnly Property AnalysisCode() As String
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property


        Public ReadOnly Property AnalysisDescription() As String
            Get
                Return GetProperty(_AnalysisDescriptionProperty)
            End Get
        End Property


        ''' <summary>
        ''' Holds the SalesRepresentativeId column; the code and name below come from the same row.
        ''' </summary>
        Public ReadOnly Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property


        Public ReadOnly Property SalesRepresentativeCode() As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property


        Public ReadOnly Property SalesRepresentativeName() As String
            Get
                Return GetProperty(_SalesRepresentativeNameProperty)
            End Get
        End Property


        ''' <summary>
        ''' Loaded from the same TransactionType column that Child_Fetch validates first, so for a
        ''' fetched object it is always one of the seven accepted types.
        ''' </summary>
        Public ReadOnly Property TransactionType() As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property


        ''' <summary>
        ''' Computed on each read from the enum's name through the ToFriendlyName extension, so it
        ''' always follows TransactionType and needs no stored field.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' PartyCode, PartyName and PartyId describe the customer or supplier, with PartyType
        ''' telling which kind it is.
        ''' </summary>
        Public ReadOnly Property PartyCode() As String
            Get
                Return GetProperty(_PartyCodeProperty)
            End Get
        End Property


        Public ReadOnly Property PartyName() As String
            Get
                Return GetProperty(_PartyNameProperty)
            End Get
        End Property


        ''' <summary>
        ''' Also exposed through IEnquiryDetail.ObjectId, so enquiry screens can use it to open the
        ''' party record.
        ''' </summary>
        Public ReadOnly Property PartyId() As Integer
            Get
                Return GetProperty(_PartyIdProperty)
            End Get
        End Property


        ''' <summary>
        ''' Drives the IEnquiryDetail ObjectType mapping below.
        ''' </summary>
        Public ReadOnly Property PartyType() As PartyType
            Get
                Return GetProperty(_PartyTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Like TransactionTypeName, derived on each read from the enum name, so it needs no
        ''' separate column.
        ''' </summary>
        Public ReadOnly Property PartyTypeName() As String
            Get
                Return PartyType.ToString.ToFriendlyName
            End Get
        End Property

        Public ReadOnly Property TransactionUsedorComplete() As Boolean
            Get
                Return GetProperty(_TransactionUsedorCompleteProperty)
            End Get
        End Property


        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property


        ''' <summary>
        ''' Loaded from the HasDocument column as a Boolean flag.
        ''' </summary>
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ''' <summary>
        ''' The currency, project and location groups each pair an id (where present) with a code
        ''' and description taken from the same row.
        ''' </summary>
        Public ReadOnly Property Currency() As Integer
            Get
                Return GetProperty(_CurrencyProperty)
            End Get
        End Property

        Public ReadOnly Property CurrencyCode() As String
            Get
                Return GetProperty(_CurrencyCodeProperty)
            End Get
        End Property
        Public ReadOnly Property CurrencyDescription() As String
            Get
                Return GetProperty(_CurrencyDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        Public ReadOnly Property ProjectCode() As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property
        Public ReadOnly Property ProjectDescription() As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property LocationCode() As String
            Get
                Return GetProperty(_LocationCodeProperty)
            End Get
        End Property
        Public ReadOnly Property LocationDescription() As String
            Get
                Return GetProperty(_LocationDescriptionProperty)
            End Get
        End Property


#End Region

#Region "Interface Properties"


        ''' <summary>
        ''' A header stands for a whole transaction rather than one of its lines, so the line number
        ''' it reports is always zero.
        ''' </summary>
        Private ReadOnly Property LineNumber() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Named with a 1 suffix because the public TransactionType property already uses that
        ''' name; it wraps the enum in a Nullable so the interface always gets a value here.
        ''' </summary>
        Private ReadOnly Property TransactionType1() As Nullable(Of TransactionType) _
            Implements IEnquiryDetail.TransactionType
            Get
                Return CType(Me.TransactionType, TransactionType?)
            End Get
        End Property

        ''' <summary>
        ''' For a header the enquiry transaction id is the header's own Id, which comes from the
        ''' TransactionId column.
        ''' </summary>
        Private ReadOnly Property TransactionId() As Integer _
        Implements IEnquiryDetail.TransactionId
            Get
                Return Me.Id
            End Get
        End Property

        ''' <summary>
        ''' A header has no alternate transaction, so the alternate type is Nothing and the
        ''' alternate id below is zero.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType() As Nullable(Of TransactionType) _
            Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId() As Integer _
        Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The enquiry object is the party, so its id is PartyId rather than the transaction Id.
        ''' </summary>
        Private ReadOnly Property ObjectId() As Integer _
        Implements IEnquiryDetail.ObjectId
            Get
                Return Me.PartyId
            End Get
        End Property

        Private ReadOnly Property ObjectType() As ObjectType _
        Implements IEnquiryDetail.ObjectType
            Get
                ' Maps only Customer and Supplier; for any other PartyType no Case matches and the
                ' getter reaches End Get without a Return, so Visual Basic returns the default
                ' (zero) value of ObjectType.
                Select Case GetProperty(_PartyTypeProperty)
                    Case PartyType.Customer : Return Core.Enumerations.ObjectType.Customer
                    Case PartyType.Supplier : Return Core.Enumerations.ObjectType.Supplier
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Has its own name because the public AuditNo property already exists; it just forwards
        ''' that value.
        ''' </summary>
        Private ReadOnly Property AuditNoInterFace() As String _
        Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

        ''' <summary>
        ''' A header is not linked to a source order here, so both the source order id and the
        ''' source order line id report zero.
        ''' </summary>
        Private ReadOnly Property SourceOrderId() As Integer _
        Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId() As Integer _
        Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property


#End Region

#End Region

        ''' <summary>
        '''   An Empty Constructor for CSLA.
        ''' </summary>
        Private Sub New()
            ' Blocks Direct Instantiation.
        End Sub
#End Region

#Region "Data Access"


        ''' <summary>
        ''' Friend, so only code in this assembly such as JobInvoiceHeaderInfoList can create
        ''' headers. The reader must already sit on a row, and the caller keeps ownership of the
        ''' reader and moves it on.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) _
         As JobInvoiceHeaderInfo


            ' FetchChild makes CSLA create the object, call Child_Fetch with edr, and mark the
            ' result as a child, which suits an item held in a parent list.
            Return DataPortal.FetchChild(Of JobInvoiceHeaderInfo)(edr)
        End Function


        ''' <summary>
        ''' Reads only the current row. It never calls Read, so one call loads exactly one header,
        ''' and an exception here ends the caller's loop.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                ' Checks the TransactionType column before any property is loaded; the same column
                ' is read again later to store the value.
                Select Case .GetEnum(Of TransactionType)("TransactionType")
                    ' The accepted types share an empty Case body, so they fall through to the
                    ' loading steps below; for example a SalesCredit row passes and a row of any
                    ' unlisted type does not.
                    Case TransactionType.SalesInvoice,
                         TransactionType.SalesCredit,
                         TransactionType.PurchaseCredit,
                         TransactionType.PurchaseInvoice,
                         TransactionType.JobCostedInvoice,
                         TransactionType.JobPreInvoice,
                         TransactionType.JobCredit

                    ' Every other transaction type lands here and throws
                    ' InvalidOperationException, so the whole list fetch fails rather than showing
                    ' a row that is not an invoice or credit.
                    Case Else
                        Throw New InvalidOperationException("Transaction Type must be a sales or purchase invoice, " &
                                                            "sales or purchase credit, costed invoice or preinvoice.")
                End Select


                ' The key column is TransactionId, not Id; it becomes the object's Id and its
                ' IEnquiryDetail transaction id.
                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_TotalProperty, .GetDecimal("Total"))
                LoadProperty(_InvoiceTotalProperty, .GetDecimal("InvoiceTotal"))
                LoadProperty(_RetentionAmountProperty, .GetDecimal("RetentionAmount"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                ' The column name differs from the property name: DeliveryInstructions feeds
                ' Instructions.
                LoadProperty(_InstructionsProperty, .GetString("DeliveryInstructions"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                ' The Analysis, SalesRepresentative, Project and Currency ids are read with
                ' GetInteger from columns with an Id suffix, while their codes and descriptions
                ' come in as strings.
                LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
                LoadProperty(_CurrencyDescriptionProperty, .GetString("CurrencyDescription"))
                LoadProperty(_LocationCodeProperty, .GetString("LocationCode"))
                LoadProperty(_LocationDescriptionProperty, .GetString("LocationDescription"))
                ' Stores the type validated at the top of the method, re-read from the same
                ' column.
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionType"))
                ' PartyType decides what IEnquiryDetail.ObjectType reports, so values outside
                ' Customer and Supplier reach the default branch of that getter.
                LoadProperty(_PartyTypeProperty, .GetEnum(Of PartyType)("PartyType"))
                ' Calls edr explicitly instead of the With shorthand; this is the same reader, so
                ' the effect is identical.
                LoadProperty(_PartyCodeProperty, edr.GetString("PartyCode"))
                LoadProperty(_PartyNameProperty, .GetString("PartyName"))
                ' PartyId is also what IEnquiryDetail.ObjectId returns.
                LoadProperty(_PartyIdProperty, .GetInteger("PartyId"))
            End With
        End Sub
#End Region

    End Class
End Namespace
