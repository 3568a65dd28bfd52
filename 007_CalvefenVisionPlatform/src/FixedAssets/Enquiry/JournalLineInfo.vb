' Loads read-only journal lines for a fixed asset enquiry. JournalLineInfoList.GetList packs the
' asset id and date range into a criteria object and passes it to the data portal.
' DataPortal_Fetch then runs one SQL query over posted fixed asset journal lines, joined to their
' headers and to a document flag. Each result row goes through JournalLineInfo.GetObject to
' Child_Fetch, which copies the columns into registered properties. The line then exposes those
' values as plain properties and through two enquiry interfaces, presenting its journal header as
' the transaction and its account as the drill-down object.
Imports Csla
Imports Calvefen.Vision.Platform.Common.Contracts
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions

Namespace FixedAssets.Enquiry

  ''' <summary>
  ''' Read-only view of one posted fixed asset journal line, with its header, account, project and
  ''' analysis code details. Every value is loaded once in Child_Fetch, and all public properties
  ''' are ReadOnly.
  ''' </summary>
  <Serializable()> _
  Public Class JournalLineInfo
    Inherits CalvefenReadOnlyBase(Of JournalLineInfo)
    Implements Common.Enquiry.ITransactionLineViewerInfo
    Implements IEnquiryDetail

#Region " Fields "

    ''' <summary>
    ''' Each registration binds a managed-property key to the property that the lambda selects.
    ''' Child_Fetch writes through these keys with LoadProperty, and the getters read them back with
    ''' GetProperty.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
    Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.TransactionId)
    Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AccountId)
    ''' <summary>
    ''' This value is not read from the data row; Child_Fetch sets it to FixedAssetJournal for every
    ''' line.
    ''' </summary>
    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(p) p.TransactionType)
    Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.TransactionNumber)
    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.TransactionDate)
    Private Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AccountType)
    Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.LineNumber)
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)
    Private Shared ReadOnly _JournalDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.JournalDescription)
    Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.CreatedBy)
    Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.CreatedOn)
    Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.LastModifiedBy)
    Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(p) p.LastModifiedOn)
    Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Project)
    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Reference)
    Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AuditNo)
    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AnalysisCode)
    Private Shared ReadOnly _AnalysisCodeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AnalysisCodeCode)
    Private Shared ReadOnly _AnalysisCodeDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AnalysisCodeDescription)
    Private Shared ReadOnly _AccountCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AccountCode)
    Private Shared ReadOnly _AccountDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.AccountDescription)
    Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ProjectCode)
    Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.ProjectDescription)
    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Notes)
    ''' <summary>
    ''' Child_Fetch sets this to Account for every line; it backs the private ObjectType property.
    ''' </summary>
    Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = _
            RegisterProperty(Of ObjectType)(Function(p) p.ObjectType)
    Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Debit)
    Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Credit)
    Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(p) p.HasDocument)
    Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = _
                            RegisterProperty(Of Integer)(Function(p) p.Id)

#End Region

#Region " Properties "

#Region "  Public Properties  "

    ''' <summary>
    ''' The line's own key, loaded from FixedAssetJournalLineId. It also answers TransactionLineId
    ''' for the transaction line viewer, while TransactionId identifies the parent journal.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionLineId
      Get
        Return GetProperty(Of Integer)(_IdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Loaded from the header key FixedAssetJournalId, so all lines of one journal share this
    ''' value.
    ''' </summary>
    Public ReadOnly Property TransactionId As Integer Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionId
      Get
        Return GetProperty(_TransactionIdProperty)
      End Get
    End Property

    Public ReadOnly Property AccountId As Integer
      Get
        Return GetProperty(_AccountIdProperty)
      End Get
    End Property

    Public ReadOnly Property TransactionType As TransactionType Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionType
      Get
        Return GetProperty(_TransactionTypeProperty)
      End Get
    End Property

    Public ReadOnly Property TransactionNumber As String
      Get
        Return GetProperty(_TransactionNumberProperty)
      End Get
    End Property

    Public ReadOnly Property TransactionDate As Date
      Get
        Return GetProperty(_TransactionDateProperty)
      End Get
    End Property

    Public ReadOnly Property AccountType As String
      Get
        Return GetProperty(_AccountTypeProperty)
      End Get
    End Property

    Public ReadOnly Property LineNumber As Integer
      Get
        Return GetProperty(_LineNumberProperty)
      End Get
    End Property

    Public ReadOnly Property Description As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property

    Public ReadOnly Property JournalDescription As String
      Get
        Return GetProperty(_JournalDescriptionProperty)
      End Get
    End Property

    Public ReadOnly Property CreatedBy As String
      Get
        Return GetProperty(_CreatedByProperty)
      End Get
    End Property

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

    Public ReadOnly Property Project As Integer
      Get
        Return GetProperty(_ProjectProperty)
      End Get
    End Property

    Public ReadOnly Property Reference As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
    End Property

    ''' <summary>
    ''' Computed on each read rather than stored. The enum member name of TransactionType is passed
    ''' through the ToFriendlyName extension, so renaming that enum member changes the displayed
    ''' text.
    ''' </summary>
    Public ReadOnly Property TransactionTypeName As String Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionTypeName
      Get
        Return TransactionType.ToString.ToFriendlyName
      End Get
    End Property

    Public ReadOnly Property AuditNo As String
      Get
        Return GetProperty(_AuditNoProperty)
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

    Public ReadOnly Property AccountCode As String
      Get
        Return GetProperty(_AccountCodeProperty)
      End Get
    End Property

    Public ReadOnly Property AccountDescription As String
      Get
        Return GetProperty(_AccountDescriptionProperty)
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

    Public ReadOnly Property Notes As String
      Get
        Return GetProperty(_NotesProperty)
      End Get
    End Property

    Private ReadOnly Property ObjectType As ObjectType
      Get
        Return GetProperty(_ObjectTypeProperty)
      End Get
    End Property

    ''' <summary>
    ''' Debit and Credit are loaded from separate columns and are not netted against each other
    ''' here.
    ''' </summary>
    Public ReadOnly Property Debit As Decimal
      Get
        Return GetProperty(_DebitProperty)
      End Get
    End Property

    Public ReadOnly Property Credit As Decimal
      Get
        Return GetProperty(_CreditProperty)
      End Get
    End Property

    ''' <summary>
    ''' True when at least one document row with ParentType FixedAssetJournal points at this line's
    ''' journal header, as computed by the list query. It is a header-level flag, so every line of
    ''' one journal carries the same value.
    ''' </summary>
    Public ReadOnly Property HasDocument As Boolean
      Get
        Return GetProperty(_HasDocumentProperty)
      End Get
    End Property

#End Region

#End Region

#Region " Enquiry interface properties "


    ''' <summary>
    ''' The IEnquiryDetail members below are private explicit implementations. They are reachable
    ''' only through the interface, and each either forwards a public property or returns a fixed
    ''' value.
    ''' </summary>
    Private ReadOnly Property ILineNumber As Integer Implements IEnquiryDetail.LineNumber
      Get
        Return LineNumber
      End Get
    End Property

    ''' <summary>
    ''' Widens the non-nullable TransactionType into the interface's nullable type; for this class
    ''' it always has a value.
    ''' </summary>
    Private ReadOnly Property ITransactionType As TransactionType? Implements IEnquiryDetail.TransactionType
      Get
        Return TransactionType
      End Get
    End Property

    Private ReadOnly Property ITransactionId As Integer Implements IEnquiryDetail.TransactionId
      Get
        Return TransactionId
      End Get
    End Property

    ''' <summary>
    ''' Journal lines report no alternate transaction: Nothing for the type here and 0 for the id
    ''' below.
    ''' </summary>
    Private ReadOnly Property IAlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
      Get
        Return Nothing
      End Get
    End Property

    Private ReadOnly Property IAlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
      Get
        Return 0
      End Get
    End Property

    ''' <summary>
    ''' The drill-down target is the line's ledger account rather than the journal, pairing
    ''' AccountId with ObjectType.Account below.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
      Get
        Return AccountId
      End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
      Get
        Return ObjectType.Account
      End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
      Get
        Return AuditNo
      End Get
    End Property

    ''' <summary>
    ''' No source order columns are read for journal lines, so both source order ids are reported as
    ''' 0.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
      Get
        Return 0
      End Get
    End Property

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Non-public so that instances are created only through the data portal in GetObject, which
    ''' CSLA can still construct.
    ''' </summary>
    Protected Sub New()

    End Sub

#End Region

#Region " Child Data Access "

#Region "  Retrieval  "

    ''' <summary>
    ''' Wraps the current reader row in a new child object. The caller must already have advanced
    ''' the reader with Read, as DataPortal_Fetch does, because Child_Fetch reads that row without
    ''' moving the reader.
    ''' </summary>
    Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As JournalLineInfo
      Return DataPortal.FetchChild(Of JournalLineInfo)(edr)
    End Function

    ''' <summary>
    ''' Copies one row of the list query into the managed properties with LoadProperty, which
    ''' bypasses the authorization checks a setter would run. Column names must match what the query
    ''' returns: line columns from FixedAssetJournalLineExpanded, header columns from
    ''' FixedAssetJournal, plus the computed JournalDescription and HasDocument.
    ''' </summary>
    Private Shadows Sub Child_Fetch(edr As ExtendedSafeDataReader)
      ' Set before the row is read because the query returns no type column; every line from this
      ' fetch is a fixed asset journal line.
      LoadProperty(_TransactionTypeProperty, TransactionType.FixedAssetJournal)

      With edr
        ' Id comes from the line key, while TransactionId further down comes from the header key
        ' FixedAssetJournalId.
        LoadProperty(_IdProperty, .GetInteger("FixedAssetJournalLineId"))
        LoadProperty(_AccountIdProperty, .GetInteger("AccountId"))
        LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        ' The integer ids go into AnalysisCode and Project, with their code and description text
        ' loaded alongside for display.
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
        LoadProperty(_DebitProperty, .GetDecimal("Debit"))
        LoadProperty(_CreditProperty, .GetDecimal("Credit"))

        LoadProperty(_NotesProperty, .GetString("Notes"))
        ' JournalDescription is the alias the query gives the header's Description, which keeps it
        ' apart from the line's own Description read above.
        LoadProperty(_JournalDescriptionProperty, .GetString("JournalDescription"))
        LoadProperty(_TransactionIdProperty, .GetInteger("FixedAssetJournalId"))
        LoadProperty(_TransactionNumberProperty, .GetString("FixedAssetJournalNumber"))
        LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
        LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
        LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
        LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
        LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
        ' Hard-coded like the transaction type, because ObjectType is not a query column.
        LoadProperty(_ObjectTypeProperty, ObjectType.Account)
        LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
      End With

    End Sub


#End Region

#End Region

  End Class

  ''' <summary>
  ''' Read-only list of JournalLineInfo children, filled only by DataPortal_Fetch through GetList.
  ''' </summary>
  <Serializable()> _
  Public Class JournalLineInfoList
    Inherits CalvefenReadOnlyListBase(Of JournalLineInfoList, JournalLineInfo)

#Region " Constructor "

    Private Sub New()
      'Prevent direct creation
    End Sub

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Criteria used to search for Journal Transaction views.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Private Class JournalTransactionViewCriteria
      Inherits CriteriaBase

      ''' <summary>
      ''' Criteria values are set once in the constructor and exposed read-only, so the object
      ''' cannot change after it crosses the data portal.
      ''' </summary>
      Private _startDate As DateTime
      Public ReadOnly Property StartDate() As DateTime
        Get
          Return _startDate
        End Get
      End Property

      Private _endDate As DateTime
      Public ReadOnly Property EndDate() As Date
        Get
          Return _endDate
        End Get
      End Property

      Private _accountId As Integer
      Public ReadOnly Property AccountId() As Integer
        Get
          Return _accountId
        End Get
      End Property

      ''' <summary>
      ''' Creates a criteria object to search for Journal views.
      ''' </summary>
      ''' <param name="startDate"></param>
      ''' <param name="endDate"></param>
      ''' <param name="accountId"></param>
      ''' <remarks></remarks>
      Public Sub New(startDate As Date, endDate As Date, accountId As Integer)
        _startDate = startDate
        _endDate = endDate
        _accountId = accountId
      End Sub

    End Class

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' This factory takes accountId, startDate, endDate, while the criteria constructor takes
    ''' startDate, endDate, accountId, so the call reorders them. Callers must keep startDate before
    ''' endDate: both are Date, and a swap would compile but reverse the range.
    ''' </summary>
    Friend Shared Function GetList(accountId As Integer, startDate As Date, endDate As Date) As JournalLineInfoList
      Return DataPortal.Fetch(Of JournalLineInfoList)(New JournalTransactionViewCriteria(startDate, endDate, accountId))
    End Function

#End Region

#Region " Data Access "

#Region " Retrieval "

    ''' <summary>
    ''' Opens a platform company connection, runs one text query and adds a JournalLineInfo for each
    ''' row. During the load the list is made writable and change events are switched off, so Add
    ''' works on the read-only list and bound consumers see no per-row events. Both settings are
    ''' restored at the end.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(criteria As JournalTransactionViewCriteria)
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand()

          cmd.CommandType = CommandType.Text
          ' String.Format splices only fixed table and column names into the SQL; the asset id and
          ' dates go in as parameters below. The derived table groups documents by ParentId, so
          ' several documents on one journal still join as one row and lines are not duplicated.
          ' The CASE then turns a match into bit 1 and no match into bit 0. Only posted journals
          ' (IsPosted = 1) are returned, and only lines whose TransactionDate lies in the range,
          ' inclusive at both ends.
          cmd.CommandText = String.Format("SELECT L.*, H.*, H.{0} AS JournalDescription,
                               CASE WHEN D.{1} IS NULL THEN CAST(0 AS BIT) ELSE CAST(1 AS BIT) END AS HasDocument
                                FROM {2} L 
                               INNER JOIN {3} H 
                                  ON L.{4} = H.{5} 
                               LEFT OUTER JOIN
                                (
                                  SELECT [DOC].{6}
                                  FROM {7} DOC
                                  WHERE {8} = N'FixedAssetJournal'
                                  GROUP BY {9}
                                  ) D ON D.{10} = H.{11}
                               Where L.{12} = @FixedAssetId 
                                 AND L.{13} >= @StartDate 
                                 AND L.{14} <= @EndDate 
                                 AND H.{15} = 1", "Description", "ParentId", "[fa].[FixedAssetJournalLineExpanded]", "[fa].[FixedAssetJournal]", "FixedAssetJournalId", "FixedAssetJournalId", "ParentId", "[cm].[Document]", "ParentType", "ParentId", "ParentId", "FixedAssetJournalId", "FixedAssetId", "TransactionDate", "TransactionDate", "IsPosted")

          ' The criteria's AccountId fills @FixedAssetId, which the query compares with the line's
          ' FixedAssetId column.
          cmd.Parameters.AddWithValue("@FixedAssetId", criteria.AccountId)
          cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
          cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

          Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
            While edr.Read
              Me.Add(JournalLineInfo.GetObject(edr))
            End While
          End Using
        End Using
      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

#End Region

  End Class


End Namespace
