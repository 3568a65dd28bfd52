' Builds a read-only history of a supplier's purchase invoices and credits for a date range.
' PurchaseInvoiceHistory is fetched with a supplier id and a default date range, and loads its
' header and line lists only when they are first read. The header list runs an invoice stored
' procedure and then a credit stored procedure on one command, turning each row into a
' PurchaseInvoiceHeaderInfo through GetObject, the child data portal and Child_Fetch. The
' transaction type passed down that chain decides which id and number columns are read and whether
' the total is negated. InvalidateData drops both cached lists so the next read queries the
' database again.
Imports System.Text
Imports Csla.Data
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.Enquiry

    ''' <summary>
    ''' Generic read-only base for purchase transaction headers; the constraint makes T its own
    ''' subclass, so the shared GetObject can return the concrete type, and it exposes each header
    ''' as an IEnquiryDetail.
    ''' </summary>
    <Serializable()>
    Public Class PurchaseTransactionHeaderInfo(Of T _
        As {PurchaseTransactionHeaderInfo(Of T)})
        Inherits CalvefenReadOnlyBase(Of T)
        Implements IEnquiryDetail

#Region " BUSINESS PROPERTIES & METHODS "

#Region " PROPERTY DECLARATIONS "

        ''' <summary>
        ''' Shared property registrations; each lambda names the property whose field a Child_Fetch
        ''' fills with LoadProperty and whose getter reads it back with GetProperty.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(Entity) Entity.Id)
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(Entity) Entity.TransactionNumber)
        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(Entity) Entity.CreatedOn)
        Protected Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(Entity) Entity.CreatedBy)
        Protected Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(Entity) Entity.LastModifiedOn)
        Protected Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(Entity) Entity.LastModifiedBy)
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(Entity) Entity.Reference)
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(Entity) Entity.TransactionDate)
        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(Entity) Entity.Total)
        Protected Shared ReadOnly _NoteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(Entity) Entity.Note)
        Protected Shared ReadOnly _AnalysisProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(Entity) Entity.Analysis)
        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(Entity) Entity.AnalysisCode)
        Protected Shared ReadOnly _AnalysisDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(Entity) Entity.AnalysisDescription)
        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(Entity) Entity.Project)
        Protected Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(Entity) Entity.ProjectCode)
        Protected Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(Entity) Entity.ProjectDescription)
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(Entity) Entity.TransactionType)
        Protected Shared ReadOnly _TransactionUsedorCompleteProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(Entity) Entity.TransactionUsedorComplete)
        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(Entity) Entity.AuditNo)
        Protected Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(Entity) Entity.Currency)
        Protected Shared ReadOnly _CurrencyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(Entity) Entity.CurrencyCode)
        Protected Shared ReadOnly _CurrencyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(Entity) Entity.CurrencyDescription)
        Protected Shared ReadOnly _BlockInvoicePaymentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(Entity) Entity.BlockInvoicePayment)
        Protected Shared ReadOnly _SalesOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(Entity) Entity.SalesOrderId)
        Protected Shared ReadOnly _SalesOrderNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(Entity) Entity.SalesOrderNumber)
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(Entity) Entity.HasDocument)
        Protected Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(Entity) Entity.SourceOrderId)
        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(Entity) Entity.ObjectId)
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(Entity) Entity.ObjectType)

#End Region

#Region " PROPERTY DEFINITIONS "

        ''' <summary>
        ''' Overrides the base Id so it reads this class's registered field; the IEnquiryDetail
        ''' TransactionId returns this value too.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property
        Public ReadOnly Property LastModifiedOn() As DateTime
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property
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
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property
        ''' <summary>
        ''' Signed total taken from the ForeignTotal column; for credits Child_Fetch stores it
        ''' negated, so a credit of 250.00 reads as -250.00.
        ''' </summary>
        Public ReadOnly Property Total() As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property
        Public ReadOnly Property Note() As String
            Get
                Return GetProperty(_NoteProperty)
            End Get
        End Property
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
        Public ReadOnly Property TransactionType() As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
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
        Public ReadOnly Property BlockInvoicePayment() As Boolean
            Get
                Return GetProperty(_BlockInvoicePaymentProperty)
            End Get
        End Property
        Public ReadOnly Property SalesOrderId As Integer
            Get
                Return GetProperty(_SalesOrderIdProperty)
            End Get
        End Property
        Public ReadOnly Property SalesOrderNumber As String
            Get
                Return GetProperty(_SalesOrderNumberProperty)
            End Get
        End Property
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property
        Public ReadOnly Property SourceOrderId() As Integer
            Get
                Return GetProperty(_SourceOrderIdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Display form of the type, made by passing the enum's name string through the
        ''' ToFriendlyName extension.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName() As String
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property

#End Region

#Region " IEnquiry PROPERTY DEFINITIONS "

        ''' <summary>
        ''' A header stands for a whole transaction, not one of its lines, so the line number is
        ''' fixed at 0.
        ''' </summary>
        Private ReadOnly Property LineNumber() As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property
        ''' <summary>
        ''' Widens the non-null enum value into the Nullable the interface asks for; a header always
        ''' has a type.
        ''' </summary>
        Private ReadOnly Property TransactionType1() As Nullable(Of TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return TransactionType
            End Get
        End Property
        ''' <summary>
        ''' The enquiry transaction id is the invoice or credit id loaded by Child_Fetch.
        ''' </summary>
        Private ReadOnly Property TransactionId() As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Me.Id
            End Get
        End Property

        ''' <summary>
        ''' Headers carry no alternate transaction, so the nullable type is Nothing and the id below
        ''' is 0.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType() As Nullable(Of TransactionType) Implements IEnquiryDetail.AlternateTransactionType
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
        ''' The enquiry object is the header's project, so ObjectId returns the ProjectId column and
        ''' ObjectType is always Project, even when that id is 0.
        ''' </summary>
        Private ReadOnly Property ObjectId() As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Me.Project
            End Get
        End Property

        Private ReadOnly Property ObjectType() As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Enumerations.ObjectType.Project
            End Get
        End Property

        ''' <summary>
        ''' Named with a 1 suffix so it can forward to the public AuditNo without clashing with that
        ''' property's name.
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
        ''' There is no order line at header level, so this is always 0 while SourceOrderId is
        ''' passed through.
        ''' </summary>
        Private ReadOnly Property SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#End Region

#Region " FACTORY METHODS "

        ''' <summary>
        ''' Protected so only subclasses create instances, through the data portal.
        ''' </summary>
        Protected Sub New()
            ' Prevent direct creation
        End Sub

        ''' <summary>
        ''' The child data portal creates a T and calls its Child_Fetch with the same reader and
        ''' type, so the reader must already sit on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader, PurchaseTransactionType As TransactionType) As T
            Return DataPortal.FetchChild(Of T)(dr, PurchaseTransactionType)
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Closes the generic base over itself and supplies the row mapping for both invoices and
    ''' credits.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class PurchaseInvoiceHeaderInfo
        Inherits PurchaseTransactionHeaderInfo(Of PurchaseInvoiceHeaderInfo)

#Region "Constructors"

        ''' <summary>
        ''' Private so instances come only from GetObject.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation
        End Sub

        ''' <summary>
        ''' Maps the current reader row into fields; the two result sets name their id and number
        ''' columns differently, so the transaction type picks the column set.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, PurchaseTransactionType As TransactionType)
            ' The type comes from the argument, not from a column, so the caller decides which
            ' result set the row belongs to.
            LoadProperty(_TransactionTypeProperty, PurchaseTransactionType)
            With edr

                ' Invoice rows: the id and number come from the PurchaseInvoice columns and the
                ' total keeps its sign.
                If PurchaseTransactionType = TransactionType.PurchaseInvoice Then
                    LoadProperty(_IdProperty, .GetInteger("PurchaseInvoiceId"))
                    LoadProperty(_TransactionNumberProperty, .GetString("PurchaseInvoiceNumber"))
                    LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                    LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                    LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                    LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                    LoadProperty(_ReferenceProperty, .GetString("Reference"))
                    LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                    LoadProperty(_TotalProperty, .GetDecimal("ForeignTotal"))
                    LoadProperty(_NoteProperty, .GetString("Notes"))
                    LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                    LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                    LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))
                    LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                    LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                    LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                    LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                    LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
                    LoadProperty(_CurrencyDescriptionProperty, .GetString("CurrencyDescription"))
                    LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                    LoadProperty(_BlockInvoicePaymentProperty, .GetBoolean("BlockInvoicePayment"))
                    LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
                    LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                ElseIf PurchaseTransactionType = TransactionType.PurchaseCredit Then
                    ' Credit rows use the PurchaseCredit columns; the other columns have the same
                    ' names as in the invoice result set.
                    LoadProperty(_IdProperty, .GetInteger("PurchaseCreditId"))
                    LoadProperty(_TransactionNumberProperty, .GetString("PurchaseCreditNumber"))
                    LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                    LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                    LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                    LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                    LoadProperty(_ReferenceProperty, .GetString("Reference"))
                    LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                    ' Negated so credits count against invoices when totals are summed; for
                    ' example a ForeignTotal of 120 becomes -120.
                    LoadProperty(_TotalProperty, .GetDecimal("ForeignTotal") * -1)
                    LoadProperty(_NoteProperty, .GetString("Notes"))
                    LoadProperty(_AnalysisProperty, .GetInteger("AnalysisCodeId"))
                    LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCodeCode"))
                    LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))
                    LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                    LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                    LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                    LoadProperty(_CurrencyProperty, .GetInteger("CurrencyId"))
                    LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
                    LoadProperty(_CurrencyDescriptionProperty, .GetString("CurrencyDescription"))
                    LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                    LoadProperty(_CurrencyCodeProperty, .GetString("CurrencyCode"))
                    LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
                    LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                Else
                    ' Any other type is rejected before a field is loaded apart from the type
                    ' itself, so no half-filled header can be returned.
                    Throw (New InvalidOperationException("PurchaseTransactionType must be a invoice or credit"))
                End If

            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only list of invoice and credit headers for one supplier and date range.
    ''' </summary>
    <Serializable()>
    Public Class PurchaseInvoiceHeaderInfoList
        Inherits CalvefenReadOnlyListBase(Of PurchaseInvoiceHeaderInfoList, PurchaseInvoiceHeaderInfo)

#Region "Constructors"
        Private Sub New()

        End Sub

        ''' <summary>
        ''' The criteria constructor takes start date, end date, then supplier id, an order unlike
        ''' this method's parameters.
        ''' </summary>
        Friend Shared Function GetList(SupplierId As Integer, StartDate As DateTime, EndDate As DateTime) As PurchaseInvoiceHeaderInfoList
            Return DataPortal.Fetch(Of PurchaseInvoiceHeaderInfoList)(New SupplierTransactionViewCriteria(StartDate, EndDate, SupplierId))
        End Function

#End Region

        ''' <summary>
        ''' Fills the list from two stored procedures on one connection: all invoice rows first,
        ''' then all credit rows, each in the order its procedure returns them.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SupplierTransactionViewCriteria)

            ' The list is unlocked so Add works and change events are held back while loading;
            ' both are set back after the last row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' Opens a connection to the platform company database; the Using blocks close the
            ' command and connection after both result sets.
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = mgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    ' Invoice headers for the supplier between the two dates, read as
                    ' PurchaseInvoice rows.
                    cmd.CommandText = "[cr].[getSupplierInvoiceHistoryHeader]"
                    cmd.Parameters.AddWithValue("@SupplierId", criteria.SupplierId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' Each Read moves to the next row before GetObject maps it; an empty
                        ' result adds nothing.
                        While dr.Read
                            Add(PurchaseInvoiceHeaderInfo.GetObject(dr, TransactionType.PurchaseInvoice))
                        End While

                    End Using

                    ' Only the command text changes; the three parameters added above stay on the
                    ' command, so the credit procedure gets the same supplier and dates.
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getSupplierCreditHistoryHeader]"

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While dr.Read
                            ' Rows from this result set are tagged as credits, so Child_Fetch
                            ' reads the credit columns and negates the total.
                            Add(PurchaseInvoiceHeaderInfo.GetObject(dr, TransactionType.PurchaseCredit))
                        End While

                    End Using

                End Using

            End Using

            ' Locks the list again and restores change notifications now that loading is done.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

    End Class

    ''' <summary>
    ''' Per-supplier invoice history; Id, StartDate, EndDate and the date range property come from
    ''' the PurchaseTransactionHistory base.
    ''' </summary>
    <Serializable()>
    Public Class PurchaseInvoiceHistory
        Inherits PurchaseTransactionHistory(Of PurchaseInvoiceHistory)

#Region "InterFace"

        ''' <summary>
        ''' Registered with an explicit owner type and property name; these fields are cache slots
        ''' filled on first read, not loaded in DataPortal_Fetch.
        ''' </summary>
        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of PurchaseInvoiceHeaderInfoList) = Csla.Core.BusinessBase.RegisterProperty(Of PurchaseInvoiceHeaderInfoList)(GetType(PurchaseInvoiceHistory), New PropertyInfo(Of PurchaseInvoiceHeaderInfoList)("HeaderList"))
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of PurchaseInvoiceLineInfoList) = Csla.Core.BusinessBase.RegisterProperty(Of PurchaseInvoiceLineInfoList)(GetType(PurchaseInvoiceHistory), New PropertyInfo(Of PurchaseInvoiceLineInfoList)("LineList"))
        Public ReadOnly Property HeaderList As PurchaseInvoiceHeaderInfoList
            Get
                ' Loads on first read, or after InvalidateData has set the field to Nothing, using
                ' the current Id and date bounds; later reads return the cached list without a
                ' query.
                If Not FieldManager.FieldExists(_HeaderListProperty) OrElse ReadProperty(_HeaderListProperty) Is Nothing Then
                    LoadProperty(_HeaderListProperty, PurchaseInvoiceHeaderInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_HeaderListProperty)
            End Get
        End Property

        ''' <summary>
        ''' Line-level counterpart of HeaderList, cached and cleared the same way.
        ''' </summary>
        Public ReadOnly Property LineList As PurchaseInvoiceLineInfoList
            Get
                If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, PurchaseInvoiceLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region "Constructors"

        Private Sub New()

        End Sub


#End Region

#Region "Entity Factory"

        ''' <summary>
        ''' Sets only the supplier id and a default range of last month; neither list is queried
        ''' until it is first read.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of PurchaseInvoiceHistory, Integer))

            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ' Runs the validation rules for the date range right after it is set.
            ValidationRules.CheckRules(_DateRangeProperty)

        End Sub

#End Region

#Region "Data Binding Overrides"

        ''' <summary>
        ''' Clears both cached lists so the next read of HeaderList or LineList queries again, for
        ''' example after the dates change.
        ''' </summary>
        Public Overrides Sub InvalidateData()
            LoadProperty(_HeaderListProperty, Nothing)
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region

    End Class

End Namespace
