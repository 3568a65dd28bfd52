' Implements the service journal history: a date-bounded list of journal lines for one record id
' and one object type. ServiceJournalHistory turns a DateRange choice into start and end dates
' through a business rule and keeps start no later than end. It loads ServiceJournalLineInfoList
' lazily on first read of LineList. The list runs the stored procedure
' [sv].[getServiceJournalLines] with the id, both dates and the subclass's ObjectTypeId, and
' builds one ServiceJournalLineInfo per returned row. DataPortal_Fetch sets the id and LastMonth,
' runs the DateRange rule to fill the dates, then clears the list so the first read uses them.
' Concrete subclasses only supply ObjectTypeId.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Reflection
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Extensions
Imports Csla

Namespace Service.Enquiry

  ''' <summary>
  ''' The self-referencing type parameter lets the shared rules and criteria be typed to the
  ''' concrete subclass T. Each subclass must pass itself as T.
  ''' </summary>
  <Serializable()>
  Public MustInherit Class ServiceJournalHistory(Of T As ServiceJournalHistory(Of T))
    Inherits CalvefenBusinessBase(Of T)
    Implements IInvalidateViewData


    Public MustOverride Property ObjectTypeId As Core.Enumerations.ObjectType

#Region " Business Methods "

#Region " Properties "

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)


    ''' <summary>
    ''' Writable through the UI only when DateRange is Custom. Otherwise SetStartEndDate fills it
    ''' from the system date.
    ''' </summary>
    Public Property StartDate() As Date
      Get
        Return GetProperty(_StartDateProperty)
      End Get
      Set(ByVal value As Date)
        SetProperty(_StartDateProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)


    Public Property EndDate() As Date
      Get
        Return GetProperty(_EndDateProperty)
      End Get
      Set(ByVal value As Date)
        SetProperty(_EndDateProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)


    ''' <summary>
    ''' Changing this runs SetStartEndDate, which overwrites both dates for the four preset ranges.
    ''' </summary>
    Public Property DateRange() As Core.Enumerations.DateChoice
      Get
        Return GetProperty(_DateRangeProperty)
      End Get
      Set(ByVal value As Core.Enumerations.DateChoice)
        SetProperty(_DateRangeProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of Core.Enumerations.DateChoice) = RegisterProperty(Of Core.Enumerations.DateChoice)(Function(c) c.DateRange)

    ''' <summary>
    ''' Cached after the first read. Later changes to Id, the dates or ObjectTypeId are not seen
    ''' until InvalidateData clears the cache.
    ''' </summary>
    Public ReadOnly Property LineList As ServiceJournalLineInfoList
      Get
        If ReadProperty(_LineListProperty) Is Nothing Then
          LoadProperty(_LineListProperty, ServiceJournalLineInfoList.GetList(Id, StartDate, EndDate, ObjectTypeId))
        End If
        Return GetProperty(_LineListProperty)
      End Get
    End Property
    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceJournalLineInfoList) = RegisterProperty(Of ServiceJournalLineInfoList)(Function(c) c.LineList)


#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' The start/end check is attached to StartDate, so a broken range is reported on that field.
      ValidationRules.AddRule(Of T)(AddressOf ValidateStartEnd, _StartDateProperty)
      ' Makes a change to EndDate also re-run StartDate's rules, so editing either date
      ' revalidates the range.
      ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
      ValidationRules.AddRule(Of T)(AddressOf SetStartEndDate, _DateRangeProperty)
    End Sub


    ''' <summary>
    ''' Fails only when start is strictly later than end; equal dates pass. For example, a start one
    ''' day after the end sets the description and returns False.
    ''' </summary>
    Private Shared Function ValidateStartEnd(target As T, e As Csla.Validation.RuleArgs) As Boolean
      If target.StartDate > target.EndDate Then
        e.Description = "Start date cannot be greater than the end date"
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' Recomputes the dates from the user-default system date for LastMonth, LastQuarter, LastYear
    ''' and LastThreeYears. Any other choice, including Custom, leaves them untouched. AddMonths
    ''' clamps to the month's end, so going back three months from the 31st into a 30-day month
    ''' lands on the 30th. The rule always returns True, so the range choice itself is never marked
    ''' broken.
    ''' </summary>
    Private Shared Function SetStartEndDate(target As T, e As Csla.Validation.RuleArgs) As Boolean
      Select Case target.DateRange
        Case Core.Enumerations.DateChoice.LastMonth
          ' LoadProperty is used because SetProperty would be refused by CanWriteProperty for a
          ' non-Custom range. It also raises no rules, which is why they are checked explicitly
          ' below.
          target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
          target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
        Case Core.Enumerations.DateChoice.LastQuarter
          target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
          target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
        Case Core.Enumerations.DateChoice.LastYear
          target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
          target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
        Case Core.Enumerations.DateChoice.LastThreeYears
          target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
          target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
      End Select
      ' Needed because LoadProperty skips rule checks. Without it, a range computed here would not
      ' clear an earlier start-after-end error.
      target.ValidationRules.CheckRules(_StartDateProperty.Name)

      Return True
    End Function


    ''' <summary>
    ''' Locks both dates unless DateRange is Custom. For example, with LastYear, a request for
    ''' EndDate returns False, while other properties defer to the base.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName = _StartDateProperty.Name _
      OrElse propertyName = _EndDateProperty.Name Then
        If DateRange <> DateChoice.Custom Then
          Return False
        End If
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

    ''' <summary>
    ''' Setting the cached list to Nothing makes the next LineList read re-query with the current
    ''' values.
    ''' </summary>
    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
      LoadProperty(_LineListProperty, DirectCast(Nothing, ServiceJournalLineInfoList))
    End Sub

#End Region

#Region " Data Access & Factory Methods "

    ''' <summary>
    ''' The order matters: the id is set, the default range is loaded without rules, the DateRange
    ''' rule is run to fill the dates, and only then is the list reset.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))
      LoadProperty(_IdProperty, criteria.Value)

      LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
      ValidationRules.CheckRules(_DateRangeProperty.Name)

      InvalidateData()
    End Sub

#End Region


  End Class


  ''' <summary>
  ''' A read-only journal line, exposed both to the transaction line viewer and to the generic
  ''' enquiry detail interface.
  ''' </summary>
  <Serializable()> _
Public NotInheritable Class ServiceJournalLineInfo
    Inherits CalvefenReadOnlyBase(Of ServiceJournalLineInfo)
    Implements ITransactionLineViewerInfo
    Implements IEnquiryDetail


#Region " Business Methods "

    ''' <summary>
    ''' Filled from ServiceJournalLineId, and it also answers the viewer's TransactionLineId.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    ''' <summary>
    ''' Holds the owning journal's id, from ServiceJournalId, and serves both interfaces.
    ''' </summary>
    Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
      Get
        Return GetProperty(_TransactionIdProperty)
      End Get
    End Property
    Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)

    ''' <summary>
    ''' Always ServiceJournal, because Child_Fetch loads this constant instead of reading a column.
    ''' </summary>
    Public ReadOnly Property TransactionType() As Core.Enumerations.TransactionType Implements ITransactionLineViewerInfo.TransactionType
      Get
        Return GetProperty(_TransactionTypeProperty)
      End Get
    End Property
    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Core.Enumerations.TransactionType) = RegisterProperty(Of Core.Enumerations.TransactionType)(Function(c) c.TransactionType)

    Public ReadOnly Property TransactionNumber() As String
      Get
        Return GetProperty(_TransactionNumberProperty)
      End Get
    End Property
    Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)

    Public ReadOnly Property TransactionDate() As Date
      Get
        Return GetProperty(_TransactionDateProperty)
      End Get
    End Property
    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)

    Public ReadOnly Property LineNumber() As Integer Implements IEnquiryDetail.LineNumber
      Get
        Return GetProperty(_LineNumberProperty)
      End Get
    End Property
    Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNumber)

    Public ReadOnly Property Description() As String
      Get
        Return GetProperty(_DescriptionProperty)
      End Get
    End Property
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

    Public ReadOnly Property JournalDescription() As String
      Get
        Return GetProperty(_JournalDescriptionProperty)
      End Get
    End Property
    Private Shared ReadOnly _JournalDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JournalDescription)

    Public ReadOnly Property CreatedBy() As String
      Get
        Return GetProperty(_CreatedByProperty)
      End Get
    End Property
    Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)

    Public ReadOnly Property CreatedOn() As DateTime
      Get
        Return GetProperty(_CreatedOnProperty)
      End Get
    End Property
    Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)

    Public ReadOnly Property LastModifiedBy() As String
      Get
        Return GetProperty(_LastModifiedByProperty)
      End Get
    End Property
    Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)

    Public ReadOnly Property LastModifiedOn() As Date
      Get
        Return GetProperty(_LastModifiedOnProperty)
      End Get
    End Property
    Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)

    Public ReadOnly Property Reference() As String
      Get
        Return GetProperty(_ReferenceProperty)
      End Get
    End Property
    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

    Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
      Get
        ' Built from the enum member's name, converted by the ToFriendlyName string extension.
        Return TransactionType.ToString.ToFriendlyName
      End Get
    End Property

    Public ReadOnly Property AuditNo() As String
      Get
        Return GetProperty(_AuditNoProperty)
      End Get
    End Property
    Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)

    Public ReadOnly Property Debit() As Decimal
      Get
        Return GetProperty(_DebitProperty)
      End Get
    End Property
    Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)

    Public ReadOnly Property Credit() As Decimal
      Get
        Return GetProperty(_CreditProperty)
      End Get
    End Property
    Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)

    Public ReadOnly Property Notes() As String
      Get
        Return GetProperty(_NotesProperty)
      End Get
    End Property
    Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

    Public ReadOnly Property HasDocument() As Boolean
      Get
        Return GetProperty(_HasDocumentProperty)
      End Get
    End Property
    Private Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)

    Public ReadOnly Property ServiceRequestNumber As String
      Get
        Return GetProperty(_ServiceRequestNumberProperty)
      End Get
    End Property
    Private Shared ReadOnly _ServiceRequestNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequestNumber)

    Public ReadOnly Property ServiceRequestDescription As String
      Get
        Return GetProperty(_ServiceRequestDescriptionProperty)
      End Get
    End Property
    Private Shared ReadOnly _ServiceRequestDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequestDescription)

    Public ReadOnly Property ServiceItemCode As String
      Get
        Return GetProperty(_ServiceItemCodeProperty)
      End Get
    End Property
    Private Shared ReadOnly _ServiceItemCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItemCode)

    Public ReadOnly Property ServiceItemDescription As String
      Get
        Return GetProperty(_ServiceItemDescriptionProperty)
      End Get
    End Property
    Private Shared ReadOnly _ServiceItemDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItemDescription)

    ''' <summary>
    ''' Widens the fixed ServiceJournal type to the nullable interface type, so it always has a
    ''' value.
    ''' </summary>
    Private ReadOnly Property TransactionType1 As Core.Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
      Get
        Return TransactionType
      End Get
    End Property

    Private ReadOnly Property TransactionId1 As Integer Implements IEnquiryDetail.TransactionId
      Get
        Return TransactionId
      End Get
    End Property

    ''' <summary>
    ''' Nothing here yields an empty nullable. In the Integer members below, the same Nothing
    ''' converts to 0.
    ''' </summary>
    Private ReadOnly Property AlternateTransactionType As Core.Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
      Get
        Return Nothing
      End Get
    End Property

    Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
      Get
        Return Nothing
      End Get
    End Property

    Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ObjectId)
    ''' <summary>
    ''' Returns 0. The registered _ObjectIdProperty above is never loaded by Child_Fetch.
    ''' </summary>
    Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
      Get
        Return Nothing
      End Get
    End Property

    Private ReadOnly Property ObjectType As Core.Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
      Get
        Return Core.Enumerations.ObjectType.None
      End Get
    End Property

    Private ReadOnly Property AuditNo1 As String Implements IEnquiryDetail.AuditNo
      Get
        Return AuditNo
      End Get
    End Property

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

#Region " Factory Methods "

    ''' <summary>
    ''' Protected so construction goes through GetObject and the data portal.
    ''' </summary>
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' FetchChild routes to Child_Fetch with the same reader, which must already be positioned on a
    ''' row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ServiceJournalLineInfo
      Return DataPortal.FetchChild(Of ServiceJournalLineInfo)(edr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' The type is set before any column is read because no column supplies it. The column names
    ''' below must match the procedure's result set.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      LoadProperty(_TransactionTypeProperty, Core.Enumerations.TransactionType.ServiceJournal)
      With edr
        LoadProperty(_IdProperty, .GetInteger("ServiceJournalLineId"))
        LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
        LoadProperty(_DescriptionProperty, .GetString("Description"))
        LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
        LoadProperty(_ReferenceProperty, .GetString("Reference"))
        LoadProperty(_DebitProperty, .GetDecimal("Debit"))
        LoadProperty(_CreditProperty, .GetDecimal("Credit"))
        LoadProperty(_NotesProperty, .GetString("Notes"))
        LoadProperty(_ServiceRequestNumberProperty, .GetString("ServiceRequestNumber"))
        LoadProperty(_ServiceRequestDescriptionProperty, .GetString("ServiceRequestDescription"))
        LoadProperty(_ServiceItemCodeProperty, .GetString("ServiceItemCode"))
        LoadProperty(_ServiceItemDescriptionProperty, .GetString("ServiceItemDescription"))
        LoadProperty(_JournalDescriptionProperty, .GetString("JournalDescription"))
        ' The journal header id and number fill TransactionId and TransactionNumber, while Id
        ' holds the line's own id.
        LoadProperty(_TransactionIdProperty, .GetInteger("ServiceJournalId"))
        LoadProperty(_TransactionNumberProperty, .GetString("ServiceJournalNumber"))
        LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
        LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
        LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
        LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))
        LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
        LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
      End With
    End Sub

#End Region


  End Class

  ''' <summary>
  ''' A read-only list of journal lines, filled once per fetch and reloaded only through a new
  ''' GetList call.
  ''' </summary>
  <Serializable()> _
Public NotInheritable Class ServiceJournalLineInfoList
    Inherits CalvefenReadOnlyListBase(Of ServiceJournalLineInfoList, ServiceJournalLineInfo)

#Region " Factory Methods "

    ''' <summary>
    ''' Private so that instances come only from GetList through the data portal.
    ''' </summary>
    Private Sub New()
      ' require use of factory methods
    End Sub

    Friend Shared Function GetList(ByVal accountId As Integer, ByVal startDate As Date, endDate As Date, ByVal ObjectTypeId As Core.Enumerations.ObjectType) As ServiceJournalLineInfoList
      Return DataPortal.Fetch(Of ServiceJournalLineInfoList)(New ServiceTransactionViewCriteria(startDate, endDate, accountId, ObjectTypeId))
    End Function


#End Region

#Region " Data Access "

    ' used to identify the parameters passed to the stored procedure
    <Serializable()> _
    Private Class ServiceTransactionViewCriteria
      Inherits CriteriaBase

      Public ReadOnly Property StartDate() As Date
        Get
          Return _startDate
        End Get
      End Property
      Private _startDate As Date

      Public ReadOnly Property EndDate() As Date
        Get
          Return _endDate
        End Get
      End Property
      Private _endDate As Date

      Public ReadOnly Property AccountId() As Integer
        Get
          Return _accountId
        End Get
      End Property
      Private _accountId As Integer

      Public ReadOnly Property ObjectTypeId As Core.Enumerations.ObjectType
        Get
          Return _ObjectTypeId
        End Get
      End Property
      Private _ObjectTypeId As Core.Enumerations.ObjectType

      ''' <summary>
      ''' Captures the four query values once. The class is serializable so the criteria can pass
      ''' through the data portal.
      ''' </summary>
      Public Sub New(ByVal startDate As Date, ByVal endDate As Date, ByVal accountId As Integer, ByVal ObjectTypeId As Core.Enumerations.ObjectType)
        _startDate = startDate
        _endDate = endDate
        _accountId = accountId
        _ObjectTypeId = ObjectTypeId
      End Sub

    End Class

    ' used to load the list from the database
    Private Sub DataPortal_Fetch(ByVal criteria As ServiceTransactionViewCriteria)
      ' The list is unlocked and change events are muted while rows are added, then relocked and
      ' re-enabled after the reader is exhausted.
      IsReadOnly = False
      RaiseListChangedEvents = False
      ' The connection comes from the company connection manager for the Platform connection type.
      ' Both Using blocks release the command and manager when loading ends.
      Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[getServiceJournalLines]"
          cmd.Parameters.AddWithValue("@Id", criteria.AccountId)
          cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
          cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
          ' Carries the subclass's ObjectTypeId, which is how item, model and request journal
          ' histories share this procedure.
          cmd.Parameters.AddWithValue("@ObjectType", criteria.ObjectTypeId)

          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())
            ' One ServiceJournalLineInfo is added per row, in the order the procedure returns
            ' them.
            While edr.Read()
              Me.Add(ServiceJournalLineInfo.GetObject(edr))
            End While
          End Using

        End Using
      End Using
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
