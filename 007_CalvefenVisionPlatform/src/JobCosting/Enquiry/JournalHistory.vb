' Provides an enquiry over posted job journal lines for one job within a date window.
' JournalHistory holds the job id, a preset or custom date range and the derived start and end
' dates; choosing a preset fills both dates from the system date through a validation rule.
' LineList lazily fetches a JournalLineInfoList for the current Id and dates and keeps it until
' InvalidateData clears it, so the next read queries again. JournalLineInfoList runs one SQL query
' joining lines to posted journal headers and flagging attached documents, turning each row into a
' read-only JournalLineInfo through a child fetch.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Audit
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Extensions


Namespace JobCosting.Enquiry

  ''' <summary>
  ''' Editable enquiry object: the user picks a date range and reads LineList; it is never saved,
  ''' only fetched or created through GetObject.
  ''' </summary>
  <Serializable()> _
  Public Class JournalHistory
    Inherits CalvefenBusinessBase(Of JournalHistory)
    Implements IInvalidateViewData

#Region "Business Methods"

#Region "Field Properties"

    ''' <summary>
    ''' Job id whose journal lines are listed; it is only loaded in DataPortal_Fetch and passed on
    ''' to JournalLineInfoList.GetList.
    ''' </summary>
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    ''' <summary>
    ''' Writable only when DateRange is Custom (see CanWriteProperty); otherwise it is filled by
    ''' SetStartEndDate.
    ''' </summary>
    Public Property StartDate As Date
      Get
        Return GetProperty(_StartDateProperty)
      End Get
      Set(ByVal value As Date)
        SetProperty(_StartDateProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)

    Public Property EndDate As Date
      Get
        Return GetProperty(_EndDateProperty)
      End Get
      Set(ByVal value As Date)
        SetProperty(_EndDateProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)

    ''' <summary>
    ''' Setting this runs SetStartEndDate, which derives StartDate and EndDate for every preset
    ''' except Custom.
    ''' </summary>
    Public Property DateRange As DateChoice
      Get
        Return GetProperty(_DateRangeProperty)
      End Get
      Set(ByVal value As DateChoice)
        SetProperty(_DateRangeProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)

#End Region

#Region "ChildCollections"

    ''' <summary>
    ''' Lazily loaded cache of lines for the current Id, StartDate and EndDate; the dates are read
    ''' at the moment of the first access after a reset.
    ''' </summary>
    Public ReadOnly Property LineList As JournalLineInfoList
      Get
        ' ReadProperty checks the stored value without running read authorization, so the null
        ' test cannot be denied; once loaded, the list stays until InvalidateData puts Nothing
        ' back.
        If ReadProperty(_LineListProperty) Is Nothing Then
          LoadProperty(_LineListProperty, JournalLineInfoList.GetList(Id, StartDate, EndDate))
        End If
        Return GetProperty(_LineListProperty)
      End Get
    End Property
    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of JournalLineInfoList) = RegisterProperty(Of JournalLineInfoList)(Function(c) c.LineList)

#End Region

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Wires three rules: the start/end ordering check, re-checking it when either date changes,
    ''' and deriving dates from DateRange.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ValidationRules.AddRule(AddressOf ValidateStartEnd, New RuleArgs(_StartDateProperty))
      ' Bidirectional dependency, so changing EndDate re-runs the StartDate rules and changing
      ' StartDate re-runs those of EndDate; ValidateStartEnd therefore reacts to edits of either
      ' date.
      ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty, True)
      ' Attached as a rule rather than in the setter so it also runs when rules are checked
      ' explicitly, as DataPortal_Fetch does for DateRange.
      ValidationRules.AddRule(AddressOf SetStartEndDate, New RuleArgs(_DateRangeProperty))
    End Sub

    ''' <summary>
    ''' Broken when StartDate is later than EndDate; equal dates pass, giving a one-day window.
    ''' </summary>
    Private Shared Function ValidateStartEnd(ByVal target As JournalHistory, ByVal e As RuleArgs) As Boolean
      If target.StartDate > target.EndDate Then
        e.Description = "Start date cannot be greater than the end date"
        Return False
      End If
      Return True
    End Function

    ''' <summary>
    ''' Always returns True, so it never breaks; it exists to turn a preset into concrete dates.
    ''' Custom and any other unlisted choice leave both dates untouched.
    ''' </summary>
    Private Shared Function SetStartEndDate(ByVal target As JournalHistory, ByVal e As RuleArgs) As Boolean
      Select Case target.DateRange
        Case DateChoice.LastMonth
          ' LoadProperty bypasses CanWriteProperty, which would refuse the dates for any
          ' non-Custom range, and it does not trigger rules. AddMonths clamps to the month end: a
          ' system date of 31 March gives a start of 28 or 29 February and an end of 31 March.
          target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
          target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
        Case DateChoice.LastQuarter
          ' Three months back: a system date of 31 May gives 28 or 29 February to 31 May.
          target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
          target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
        Case DateChoice.LastYear
          target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
          target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
        Case DateChoice.LastThreeYears
          target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
          target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
      End Select
      ' Needed because LoadProperty above runs no rules; this re-validates the new start against
      ' the new end.
      target.ValidationRules.CheckRules(_StartDateProperty.Name)
      Return True
    End Function

    ''' <summary>
    ''' Locks both dates for editing unless the user chose Custom, so preset ranges cannot be
    ''' altered by hand; other properties fall through to the base check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
        If DateRange <> DateChoice.Custom Then
          Return False
        End If
      End If
      Return MyBase.CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' Fetch sets up the enquiry only; no data is read here, as the lines load later through
    ''' LineList.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JournalHistory, Integer))
      LoadProperty(_IdProperty, criteria.Value)
      ' Defaults every fetched enquiry to the last month.
      LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
      ' Explicit check because LoadProperty does not run rules; this invokes SetStartEndDate to
      ' fill the dates for LastMonth.
      ValidationRules.CheckRules(_DateRangeProperty.Name)
      ' Clears any list so the first LineList read uses the dates just derived.
      InvalidateData()
    End Sub

    ''' <summary>
    ''' Ids of zero or less create a new instance and need add permission; positive ids fetch and
    ''' need edit or access permission. Either refusal throws SecurityException before the data
    ''' portal is called.
    ''' </summary>
    Public Shared Function GetObject(ByVal id As Integer, ByVal StructuredProduct As Boolean) As JournalHistory
      If id <= 0 Then
        If Not CanAdd() Then
          Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(JournalHistory).Name))
        End If
        Return DataPortal.Create(Of JournalHistory)()
      Else
        If Not (CanEdit() OrElse CanAccess()) Then
          Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(JournalHistory).Name))
        End If
        Return DataPortal.Fetch(Of JournalHistory)(New SingleCriteria(Of JournalHistory, Integer)(id))
      End If
    End Function

#End Region

#Region "IInvalidateViewData"

    ''' <summary>
    ''' Drops the cached lines; callers invoke this after changing dates or range so the next
    ''' LineList read re-queries.
    ''' </summary>
    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
      LoadProperty(_LineListProperty, DirectCast(Nothing, JournalLineInfoList))
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Read-only row for one job journal line, exposed to transaction line viewers and enquiry grids
  ''' through two interfaces.
  ''' </summary>
  <Serializable()> _
  Public Class JournalLineInfo
    Inherits CalvefenReadOnlyBase(Of JournalLineInfo)
    Implements Common.Enquiry.ITransactionLineViewerInfo
    Implements IEnquiryDetail

#Region "Business Methods"

#Region "Field Properties"

    Public Overrides ReadOnly Property Id As Integer Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionLineId
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public Shadows ReadOnly Property TransactionId As Integer Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionId
      Get
        Return GetProperty(_TransactionIdProperty)
      End Get
    End Property
    Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)

    Public Shadows ReadOnly Property TransactionType As TransactionType Implements Common.Enquiry.ITransactionLineViewerInfo.TransactionType
      Get
        Return GetProperty(_TransactionTypeProperty)
      End Get
    End Property
    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)

    Public ReadOnly Property TransactionNumber As String
      Get
        Return GetProperty(_TransactionNumberProperty)
      End Get
    End Property
    Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)

    Public ReadOnly Property TransactionDate As Date
      Get
        Return GetProperty(_TransactionDateProperty)
      End Get
    End Property
    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)

    Public ReadOnly Property LineNumber As Integer
      Get
        Return GetProperty(_LineNumberProperty)
      End Get
    End Property
    Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNumber)

    Public ReadOnly Property Description As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    Public ReadOnly Property JournalDescription As String
      Get
        Return GetProperty(_JournalDescriptionProperty)
      End Get
    End Property
    Private Shared ReadOnly _JournalDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JournalDescription)

    Public ReadOnly Property CreatedBy As String
      Get
        Return GetProperty(_CreatedByProperty)
      End Get
    End Property
    Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)

    Public ReadOnly Property CreatedOn As Date
      Get
        Return GetProperty(_CreatedOnProperty)
      End Get
    End Property
    Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)

    Public ReadOnly Property LastModifiedBy As String
      Get
        Return GetProperty(_LastModifiedByProperty)
      End Get
    End Property
    Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)

    Public ReadOnly Property LastModifiedOn As Date
      Get
        Return GetProperty(_LastModifiedOnProperty)
      End Get
    End Property
    Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)

    Public ReadOnly Property Reference As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
    End Property
    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

    ''' <summary>
    ''' Built from the enum name through the ToFriendlyName extension; it reads TransactionType,
    ''' which Child_Fetch always sets to JobJournal.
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
    Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)

    Public ReadOnly Property Debit As Decimal
      Get
        Return GetProperty(_DebitProperty)
      End Get
    End Property
    Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)

    Public ReadOnly Property Credit As Decimal
      Get
        Return GetProperty(_CreditProperty)
      End Get
    End Property
    Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)

    Public ReadOnly Property Notes As String
      Get
        Return GetProperty(_NotesProperty)
      End Get
    End Property
    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

    Public ReadOnly Property HasDocument As Boolean
      Get
        Return GetProperty(_HasDocumentProperty)
      End Get
    End Property
    Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)

#Region "Ienquiry Properties"
    Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("ObjectId"))

    Private ReadOnly Property IEnquiryDetailLineNumber As Integer Implements IEnquiryDetail.LineNumber
      Get
        Return Me.LineNumber
      End Get
    End Property

    ''' <summary>
    ''' Widens the stored TransactionType to a nullable value for the interface; it always has a
    ''' value here.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetailTransactionType As Nullable(Of core.Enumerations.TransactionType) Implements IEnquiryDetail.TransactionType
      Get
        Return Me.TransactionType
      End Get
    End Property

    Private ReadOnly Property IEnquiryDetailTransactionId As Integer Implements IEnquiryDetail.TransactionId
      Get
        Return Me.TransactionId
      End Get
    End Property

    ''' <summary>
    ''' Job journal lines have no alternate transaction, so the nullable comes back with no value.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetailAlternateTransactionType As Nullable(Of core.Enumerations.TransactionType) Implements IEnquiryDetail.AlternateTransactionType
      Get
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Nothing in an Integer property returns 0, which is what callers receive for the alternate,
    ''' object and source order ids.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetailAlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
      Get
        Return Nothing
      End Get
    End Property
    Private ReadOnly Property IEnquiryDetailObjectId As Integer Implements IEnquiryDetail.ObjectId
      Get
        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' No linked object type for journal lines, matching the zero ObjectId.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetailObjectType As ObjectType Implements IEnquiryDetail.ObjectType
      Get
        Return ObjectType.None
      End Get
    End Property

    Private ReadOnly Property IEnquiryDetailAuditNo As String Implements IEnquiryDetail.AuditNo
      Get
        Return Me.AuditNo
      End Get
    End Property

    Private ReadOnly Property IEnquiryDetailSourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
      Get
        Return Nothing
      End Get
    End Property

    Private ReadOnly Property IEnquiryDetailSourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
      Get
        Return Nothing
      End Get
    End Property
#End Region

#End Region

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Instances come only from the data portal through GetObject and Child_Fetch.
    ''' </summary>
    Protected Sub New()
      ' Prevent direct Creation
    End Sub

#End Region

#Region "Data Access Portal"

    ''' <summary>
    ''' Called once per reader row by JournalLineInfoList; the reader must already be positioned on
    ''' that row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As JournalLineInfo
      Return DataPortal.FetchChild(Of JournalLineInfo)(edr)
    End Function

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      ' The query returns no type column, so every row is marked as a job journal transaction.
      LoadProperty(_TransactionTypeProperty, TransactionType.JobJournal)
      With edr
        LoadProperty(_IdProperty, .GetInteger("JobJournalLineId"))
        LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
        ' Line description; the header's description is reached separately through the
        ' JournalDescription alias in the query.
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
        LoadProperty(_ReferenceProperty, .GetString("Reference"))
        LoadProperty(_DebitProperty, .GetDecimal("Debit"))
        LoadProperty(_CreditProperty, .GetDecimal("Credit"))
        LoadProperty(_NotesProperty, .GetString("Notes"))
        LoadProperty(_JournalDescriptionProperty, .GetString("JournalDescription"))
        ' The journal header id, used as TransactionId so viewers can open the whole journal.
        LoadProperty(_TransactionIdProperty, .GetInteger("JobJournalId"))
        LoadProperty(_TransactionNumberProperty, .GetString("JobJournalNumber"))
        LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
        LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
        LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
        LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
        LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
        ' HasDocument is computed in the query from the grouped document join, not stored on the
        ' line.
        LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
      End With
    End Sub

#End Region

  End Class

  ''' <summary>
  ''' Read-only list of journal lines, filled in one query and locked against edits afterwards.
  ''' </summary>
  <Serializable()> _
  Public Class JournalLineInfoList
    Inherits CalvefenReadOnlyListBase(Of JournalLineInfoList, JournalLineInfo)

#Region "Factory Methods"

    Private Sub New()
      ' Prevent direct creation
    End Sub

    Friend Shared Function GetList(ByVal accountId As Integer, ByVal startDate As Date, ByVal endDate As Date) As JournalLineInfoList
      Return DataPortal.Fetch(Of JournalLineInfoList)(New JournalTransactionViewCriteria(startDate, endDate, accountId))
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Carries the filter values through the data portal; it is serializable so it can cross to the
    ''' server.
    ''' </summary>
    <Serializable()> _
    Private Class JournalTransactionViewCriteria
      Inherits CriteriaBase

      Private _startDate As Date
      Private _endDate As Date
      Private _accountId As Integer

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

      Public ReadOnly Property AccountId As Integer
        Get
          Return _accountId
        End Get
      End Property

      Public Sub New(ByVal startDate As Date, ByVal endDate As Date, ByVal accountId As Integer)
        _startDate = startDate
        _endDate = endDate
        _accountId = accountId
      End Sub

    End Class

    ''' <summary>
    ''' Loads every matching row in reader order; an empty result leaves an empty list.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As JournalTransactionViewCriteria)
      ' The list is read-only outside loading, so it is opened for Add and list change events are
      ' muted to avoid one event per row.
      MyBase.IsReadOnly = False
      RaiseListChangedEvents = False
      With criteria
        Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
          Using cmd = Ctx.Connection.CreateCommand
            cmd.CommandType = CommandType.Text
            ' String.Format only inserts fixed table and column names from the array below; user
            ' values go through the parameters. The document subquery is grouped by ParentId, so a
            ' journal with three documents still joins to one row and its lines are not repeated;
            ' HasDocument is 1 when that row exists. Only lines of posted headers (IsPosted = 1)
            ' are returned.
            cmd.CommandText = String.Format("SELECT L.*, H.*, H.Description AS JournalDescription,
                              CASE WHEN D.{0} IS NULL THEN CAST(0 AS BIT) ELSE CAST(1 AS BIT) END AS HasDocument
                                FROM {1} L 
                               INNER JOIN {2} H 
                                  ON L.{3} = H.{4} 
                               LEFT OUTER JOIN
                                (
                                  SELECT [DOC].{5}
                                  FROM {6} DOC
                                  WHERE {7} = N'JobJournal'
                                  GROUP BY {8}
                                  ) D ON D.{9} = H.{10}
                               Where L.{11} = @JobId 
                                 AND L.{12} >= @StartDate 
                                 AND L.{13} <= @EndDate 
                                 AND H.{14} = 1",
                                New Object() {"ParentId", "[jc].[JobJournalLine]", "[jc].[JobJournal]", "JobJournalId", "JobJournalId", "ParentId",
                                              "[cm].[Document]", "ParentType", "ParentId", "ParentId", "JobJournalId", "JobId",
                                              "TransactionDate", "TransactionDate", "IsPosted"})
            ' Parameter values bind the job and both inclusive date limits.
            cmd.Parameters.AddWithValue("@JobId", .AccountId)
            cmd.Parameters.AddWithValue("@StartDate", .StartDate)
            cmd.Parameters.AddWithValue("@EndDate", .EndDate)

            ' Each row becomes a child JournalLineInfo; the reader and both Using blocks close the
            ' connection after the last row.
            Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
              While edr.Read
                Add(JournalLineInfo.GetObject(edr))
              End While
            End Using
          End Using
        End Using
      End With
      ' Relocks the list and turns events back on once loading is done.
      MyBase.IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
