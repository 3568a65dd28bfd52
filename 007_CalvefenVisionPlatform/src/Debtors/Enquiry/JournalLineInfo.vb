' Read-only enquiry model for the customer journal lines on one account within a date range.
' JournalLineInfoList.GetList puts the account and dates into a private criteria object and hands
' it to the CSLA data portal. The data portal's DataPortal_Fetch runs the
' [dr].[getCustomerJournalLines] stored procedure and, for each row, calls
' JournalLineInfo.GetObject, which builds a child through Child_Fetch from the same reader. Each
' line copies its columns into CSLA managed properties once, at load time, and then exposes them
' only through read-only getters. The line also implements ITransactionLineViewerInfo and
' IEnquiryDetail, mapping their members onto its own values or onto fixed values such as the
' customer journal transaction type and the account object type.
Imports System.Linq.Expressions
Imports Csla
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Enquiry

    ''' <summary>
    ''' One customer journal line built from a single result row. Values exist only after
    ''' Child_Fetch has loaded them, because the class has no setters and no public constructor.
    ''' </summary>
    <Serializable()> _
    Public Class JournalLineInfo
        Inherits CalvefenReadOnlyBase(Of JournalLineInfo)
        Implements ITransactionLineViewerInfo, Core.IEnquiryDetail

#Region " Properties "

        ''' <summary>
        ''' Each PropertyInfo field registers a managed property with CSLA under the property name
        ''' taken from the lambda. GetProperty and LoadProperty then read and write the value held
        ''' under that registration.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)

        ''' <summary>
        ''' This serves both the base Id and the viewer interface's TransactionLineId, so both
        ''' report the value of the CustomerJournalLineId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Int32 Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.TransactionId)
        ''' <summary>
        ''' Loaded from the CustomerJournalId column, so it identifies the parent journal, while Id
        ''' holds the line's own key.
        ''' </summary>
        Public ReadOnly Property TransactionId() As Int32 Implements ITransactionLineViewerInfo.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.AccountId)
        Public ReadOnly Property AccountId() As Int32
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Never read from the row. Child_Fetch always loads CustomerJournal, so every instance
        ''' reports that type.
        ''' </summary>
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As Enumerations.TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the CustomerJournalNumber column.
        ''' </summary>
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountType)
        Public ReadOnly Property AccountType() As String
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
        End Property

        Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.LineNumber)
        Public ReadOnly Property LineNumber() As Int32
            Get
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Comes from the JournalDescription column and is kept separate from Description, which
        ''' holds the line's own Description column.
        ''' </summary>
        Private Shared ReadOnly _JournalDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JournalDescription)
        Public ReadOnly Property JournalDescription() As String
            Get
                Return GetProperty(_JournalDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)
        ''' <summary>
        ''' Identifies the resource that created the object
        ''' </summary>
        Public ReadOnly Property CreatedBy() As String
            Get
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        ''' <summary>
        ''' Identifies the date the object was created
        ''' </summary>
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)
        ''' <summary>
        ''' Identifies the resource that last modified the object
        ''' </summary>
        Public ReadOnly Property LastModifiedBy() As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.LastModifiedOn)
        ''' <summary>
        ''' Identifies the date the object was last modified
        ''' </summary>
        Public ReadOnly Property LastModifiedOn() As DateTime
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the numeric ProjectId. ProjectCode and ProjectDescription carry the matching text
        ''' from their own columns.
        ''' </summary>
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Project)
        Public ReadOnly Property Project() As Int32
            Get
                Return GetProperty(_ProjectProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Computed on each read rather than stored. The enum member's name, for example
        ''' CustomerJournal, is passed through the ToFriendlyName extension, so renaming an enum
        ''' member changes this text.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                Return TransactionType.ToString().ToFriendlyName()
            End Get
        End Property

        Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
        ''' <summary>
        ''' Identifies the audit no linked to the object
        ''' </summary>
        Public ReadOnly Property AuditNo() As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the AnalysisCodeId column. AnalysisCodeCode and AnalysisCodeDescription are the
        ''' text columns loaded beside it.
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.AnalysisCode)
        Public ReadOnly Property AnalysisCode() As Int32
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeCode)
        Public ReadOnly Property AnalysisCodeCode() As String
            Get
                Return GetProperty(_AnalysisCodeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodeDescription)
        Public ReadOnly Property AnalysisCodeDescription() As String
            Get
                Return GetProperty(_AnalysisCodeDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _AccountCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountCode)
        Public ReadOnly Property AccountCode() As String
            Get
                Return GetProperty(_AccountCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccountDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountDescription)
        Public ReadOnly Property AccountDescription() As String
            Get
                Return GetProperty(_AccountDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
        Public ReadOnly Property ProjectCode() As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
        Public ReadOnly Property ProjectDescription() As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public ReadOnly Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Declared Protected so derived types can reach the registration. The private getter
        ''' returns Account after load, which matches what IEnquiryDetail.ObjectType reports.
        ''' </summary>
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of Enumerations.ObjectType) = RegisterProperty(Of Enumerations.ObjectType)(Function(c) c.ObjectType)
        Private ReadOnly Property ObjectType() As Enumerations.ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Debit and Credit are loaded from the ForeignDebit and ForeignCredit columns, not from
        ''' columns named Debit or Credit.
        ''' </summary>
        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)
        Public ReadOnly Property Debit() As Decimal
            Get
                Return GetProperty(_DebitProperty)
            End Get
        End Property

        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)
        Public ReadOnly Property Credit() As Decimal
            Get
                Return GetProperty(_CreditProperty)
            End Get
        End Property

        Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Int32) = RegisterProperty(New PropertyInfo(Of Int32)("ObjectId"))

        ''' <summary>
        ''' The IEnquiryDetail members are private, so they can be reached only through the
        ''' interface. Each one forwards to a public property or returns a fixed value.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return Me.LineNumber
            End Get
        End Property

        ''' <summary>
        ''' The enum widens to the nullable type, so this value is always present for a journal
        ''' line.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Me.TransactionId
            End Get
        End Property

        ''' <summary>
        ''' Returning Nothing as a nullable enum gives an empty value, meaning no alternate
        ''' transaction type.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Nothing converted to Integer is 0, so this member reports 0, as do the source order
        ''' members below.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Works together with ObjectType Account: the enquiry detail points at the line's account
        ''' through AccountId.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return AccountId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_ObjectType As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Enumerations.ObjectType.Account
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return AuditNo
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property

#End Region

#Region " Business Methods "

#End Region

#Region " Common Factory Methods "


#End Region

#Region "Child Factory Methods"

        ''' <summary>
        ''' Non-public so that instances come only through the CSLA data portal, which creates them
        ''' by reflection.
        ''' </summary>
        Protected Sub New()
            ' Preventing public scope
        End Sub

        ''' <summary>
        ''' Called once per row by JournalLineInfoList.DataPortal_Fetch. FetchChild creates the
        ''' object and passes the reader, already positioned on the current row, to Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As JournalLineInfo
            Return DataPortal.FetchChild(Of JournalLineInfo)(edr)
        End Function

        ''' <summary>
        ''' Reads only the current row and never advances the reader, so the caller's Read loop
        ''' controls the position. The column names must match the result set of the stored
        ''' procedure. LoadProperty sets values directly, without the authorization or rule checks
        ''' that a setter would run.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' Set from a constant before any column is read, so the transaction type never depends
            ' on the row.
            LoadProperty(_TransactionTypeProperty, Enumerations.TransactionType.CustomerJournal)

            With edr
                ' The CustomerJournalLineId column becomes Id and therefore also
                ' TransactionLineId.
                LoadProperty(_IdProperty, .GetInteger("CustomerJournalLineId"))
                LoadProperty(_AccountIdProperty, .GetInteger("AccountId"))
                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_DebitProperty, .GetDecimal("ForeignDebit"))
                LoadProperty(_CreditProperty, .GetDecimal("ForeignCredit"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_JournalDescriptionProperty, .GetString("JournalDescription"))
                LoadProperty(_TransactionIdProperty, .GetInteger("CustomerJournalId"))
                LoadProperty(_TransactionNumberProperty, .GetString("CustomerJournalNumber"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                ' The object type is fixed rather than read from a column.
                LoadProperty(_ObjectTypeProperty, Enumerations.ObjectType.Account)
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            End With

        End Sub

#End Region

    End Class

    ' Collection of JournalLineInfo
    <Serializable()> _
    Public Class JournalLineInfoList
        Inherits CalvefenReadOnlyListBase(Of JournalLineInfoList, JournalLineInfo)

#Region " Business Methods "

#End Region

#Region " Common Factory Methods "

        Private Sub New()
        End Sub

#End Region

#Region " Child Data Access "

#End Region

#Region " Root Data Access "

        ''' <summary>
        ''' The method takes account, start and end, but the criteria constructor takes start, end
        ''' and account, so keep both orders aligned when changing either signature.
        ''' DataPortal.Fetch routes the criteria to DataPortal_Fetch, which it selects by parameter
        ''' type.
        ''' </summary>
        Friend Shared Function GetList(ByVal accountId As Integer, ByVal startDate As DateTime, ByVal endDate As DateTime) As JournalLineInfoList
            Return DataPortal.Fetch(Of JournalLineInfoList)(New JournalTransactionViewCriteria(startDate, endDate, accountId))
        End Function

        ''' <summary>
        ''' Appends one JournalLineInfo per returned row, in reader order. Nothing is filtered or
        ''' sorted here, so the date bounds and the order both come from the stored procedure.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As JournalTransactionViewCriteria)

            ' Add only works while IsReadOnly is False, because the list is read-only to callers.
            ' List-changed events are muted so bound views do not react to every added row.
            IsReadOnly = False
            RaiseListChangedEvents = False

            ' The Using blocks dispose the reader, the command and the connection context in
            ' reverse order once all rows are read.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[getCustomerJournalLines]"
                    ' The account id is passed under the procedure's @CustomerId parameter name.
                    cmd.Parameters.AddWithValue("@CustomerId", criteria.AccountId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    ' Each row is read through the ExtendedSafeDataReader wrapper, which is the
                    ' type that GetObject and Child_Fetch expect.
                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read()
                            Me.Add(JournalLineInfo.GetObject(edr))
                        End While
                    End Using

                End Using
            End Using

            ' Restored after the loop, so callers cannot change the list and bound views receive
            ' change notifications again.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' Private and serializable so it can travel through the data portal. It carries the three
        ''' filter values, which cannot change after construction.
        ''' </summary>
        <Serializable()> _
        Private Class JournalTransactionViewCriteria
            Inherits CriteriaBase

            Private _startDate As DateTime
            Private _endDate As DateTime
            Private _accountId As Integer

            Public ReadOnly Property StartDate() As DateTime
                Get
                    Return _startDate
                End Get
            End Property
            Public ReadOnly Property EndDate() As DateTime
                Get
                    Return _endDate
                End Get
            End Property
            Public ReadOnly Property AccountId() As Integer
                Get
                    Return _accountId
                End Get
            End Property


            ''' <summary>
            ''' The parameter order here is start, end, account, which differs from the order in
            ''' GetList.
            ''' </summary>
            Public Sub New(ByVal startDate As DateTime, ByVal endDate As DateTime, ByVal accountId As Integer)
                _startDate = startDate
                _endDate = endDate
                _accountId = accountId
            End Sub

        End Class
#End Region

    End Class
End Namespace
