' Provides a meter billing history enquiry that is limited to a date range. A generic base object
' holds an owner Id, a DateRange choice and start and end dates. The first read of LineList loads
' the history lines lazily through a stored procedure. Picking a preset DateRange rewrites both
' dates relative to the system date, and the dates can be edited directly only when the range is
' Custom. Each result row becomes a MeterBillingLineInfo through the child data portal, and that
' class also exposes the row through the enquiry detail and transaction viewer interfaces.
' InvalidateData drops the cached list, so the next LineList read fetches again with the dates
' current at that time.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Control
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Service.Enquiry

Namespace Service.Enquiry

#Region " Meter Billing History "

  <Serializable()> _
      Public MustInherit Class MeterBillingHistory(Of T As MeterBillingHistory(Of T))
    Inherits CalvefenBusinessBase(Of T)
    Implements IInvalidateViewData

#Region "Business Properties"

    ''' <summary>
    ''' Passed into GetList and stored on every fetched line as its EnquiryObjectTypeId. There it
    ''' decides which related object a line points to in ObjectId and IEnquiryDetail_ObjectType.
    ''' </summary>
    Public MustOverride Property ObjectTypeId() As ObjectType

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return MyBase.GetProperty(Of Integer)(_IdProperty)
      End Get
    End Property
    ''' <summary>
    ''' No setter exists, so the Id is set only by LoadProperty in DataPortal_Fetch, from the fetch
    ''' criteria.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    ''' <summary>
    ''' CanWriteProperty refuses writes to this property unless DateRange is Custom. Preset ranges
    ''' fill it through LoadProperty, which skips that check.
    ''' </summary>
    Public Property StartDate As Date
      Get
        Return GetProperty(_StartDateProperty)
      End Get
      Set(value As Date)
        SetProperty(_StartDateProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)

    Public Property EndDate As Date
      Get
        Return GetProperty(_EndDateProperty)
      End Get
      Set(value As Date)
        SetProperty(_EndDateProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)

    ''' <summary>
    ''' Setting this runs the SetStartEndDate rule, which recomputes StartDate and EndDate for every
    ''' choice except Custom.
    ''' </summary>
    Public Property DateRange() As DateChoice
      Get
        Return GetProperty(_DateRangeProperty)
      End Get
      Set(ByVal value As DateChoice)
        SetProperty(_DateRangeProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)

    Public ReadOnly Property LineList() As MeterBillingLineInfoList
      Get
        ' The list is fetched only while the cached value is Nothing. It uses the Id, StartDate,
        ' EndDate and ObjectTypeId current at the first read. Later changes to the dates have no
        ' effect until InvalidateData clears the cache.
        If ReadProperty(_LineListProperty) Is Nothing Then
          LoadProperty(_LineListProperty, MeterBillingLineInfoList.GetList(Id, StartDate, EndDate, ObjectTypeId))
        End If
        Return GetProperty(_LineListProperty)
      End Get
    End Property
    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of MeterBillingLineInfoList) = RegisterProperty(Of MeterBillingLineInfoList)(Function(c) c.LineList)

#End Region


#Region "Business Rules"

    ''' <summary>
    ''' ValidateStartEnd is attached to StartDate, so any broken date order is reported on StartDate
    ''' only.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ValidationRules.AddRule(AddressOf ValidateStartEnd, _StartDateProperty)
      ' Makes a check of EndDate also recheck StartDate, so editing either date revalidates the
      ' ordering.
      ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
      ValidationRules.AddRule(AddressOf SetStartEndDate, _DateRangeProperty)
    End Sub

    ''' <summary>
    ''' Equal dates pass. For example, a start of 1 March and an end of 1 March is valid, while a
    ''' start of 2 March with an end of 1 March fails.
    ''' </summary>
    Private Shared Function ValidateStartEnd(ByVal target As T, ByVal e As RuleArgs) As Boolean
      If target.StartDate > target.EndDate Then
        e.Description = "Start date cannot be greater than the end date"
        Return False
      End If
      Return True
    End Function


    ''' <summary>
    ''' Fixes both dates from the system date. For example, a system date of 15 May with LastQuarter
    ''' gives a start of 15 February and an end of 15 May. AddMonths clamps the day, so 31 May with
    ''' LastMonth gives 30 April. Custom leaves the dates untouched. The rule always returns True,
    ''' so it never reports a broken rule itself.
    ''' </summary>
    Private Shared Function SetStartEndDate(ByVal target As T, ByVal e As RuleArgs) As Boolean
      Select Case target.DateRange
        Case DateChoice.LastMonth
          target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-1))
          target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
        Case DateChoice.LastQuarter
          target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-3))
          target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
        Case DateChoice.LastYear
          target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(-1))
          target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
        Case DateChoice.LastThreeYears
          target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(-3))
          target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
      End Select
      ' LoadProperty does not run rules, so the start/end check is run explicitly here. This
      ' clears or raises the ordering error for the new dates.
      target.ValidationRules.CheckRules(_StartDateProperty.Name)
      Return True
    End Function

#End Region

#Region "Authorisation Rules"

    ''' <summary>
    ''' Locks the dates while a preset range is active. For example, with DateRange = LastYear a
    ''' write to StartDate is refused, while with Custom the base class decides.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
        If Me.DateRange <> DateChoice.Custom Then
          Return False
        End If
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region "Child Data Access"

    ''' <summary>
    ''' Clearing the cached list forces LineList to call GetList again on its next read.
    ''' </summary>
    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
      LoadProperty(_LineListProperty, DirectCast(Nothing, MeterBillingLineInfoList))
    End Sub

#End Region

#Region "Data Access"

    ''' <summary>
    ''' The order matters. The Id must be loaded before anything can read LineList. LastMonth is
    ''' loaded without running rules, so CheckRules is called next to run SetStartEndDate and fill
    ''' the dates. The list is then cleared so nothing fetched earlier survives.
    ''' </summary>
    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of T, Integer))

      LoadProperty(_IdProperty, criteria.Value)
      LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
      ValidationRules.CheckRules(_DateRangeProperty.Name)
      InvalidateData()

    End Sub

#End Region

  End Class

#End Region

#Region "Meter Billing Line Info"

  ''' <summary>
  ''' Read-only snapshot of one meter billing line. It is filled once from a data reader row and
  ''' also maps the line for generic transaction and enquiry viewers.
  ''' </summary>
  <Serializable()> _
    Public Class MeterBillingLineInfo
    Inherits CalvefenReadOnlyBase(Of MeterBillingLineInfo)
    Implements ITransactionLineViewerInfo
    Implements IEnquiryDetail

#Region "Business Properties"

    ''' <summary>
    ''' Read-only auto-property. Child_Fetch sets it through its implicit backing field
    ''' _TransactionId, reading the MeterBillingId column.
    ''' </summary>
    Public ReadOnly Property TransactionId As Integer Implements ITransactionLineViewerInfo.TransactionId

    ''' <summary>
    ''' Constant, because every line in this list belongs to a meter billing transaction.
    ''' </summary>
    Public ReadOnly Property TransactionType As TransactionType Implements ITransactionLineViewerInfo.TransactionType
      Get
        Return TransactionType.MeterBilling
      End Get
    End Property

    ''' <summary>
    ''' Built from the enum member's name text, converted by ToFriendlyName.
    ''' </summary>
    Public ReadOnly Property TransactionTypeName() As String Implements ITransactionLineViewerInfo.TransactionTypeName
      Get
        Return Me.TransactionType.ToString.ToFriendlyName()
      End Get
    End Property

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property
    Private _Id As Integer

    Public ReadOnly Property TransactionNumber() As String
      Get
        Return _TransactionNumber
      End Get
    End Property
    Private _TransactionNumber As String

    Public ReadOnly Property AuditNo() As String
      Get
        Return _AuditNo
      End Get
    End Property
    Private _AuditNo As String

    Public ReadOnly Property LineNo As Integer
      Get
        Return _LineNo
      End Get
    End Property
    Private _LineNo As Integer

    Public ReadOnly Property MeterBillingTo As Date
      Get
        Return _MeterBillingTo
      End Get
    End Property
    Private _MeterBillingTo As Date

    Public ReadOnly Property Description As String
      Get
        Return _Description
      End Get
    End Property
    Private _Description As String

    Public ReadOnly Property Reading As Decimal
      Get
        Return _Reading
      End Get
    End Property
    Private _Reading As Decimal

    Public ReadOnly Property ReadingDate As Date?
      Get
        Return _ReadingDate
      End Get
    End Property
    Private _ReadingDate As Date?

    Public ReadOnly Property Notes() As String
      Get
        Return _Notes
      End Get
    End Property
    Private _Notes As String

    Public ReadOnly Property EstimatedReading As Boolean
      Get
        Return _EstimatedReading
      End Get
    End Property
    Private _EstimatedReading As Boolean

    Public ReadOnly Property Invoice As Boolean
      Get
        Return _Invoice
      End Get
    End Property
    Private _Invoice As Boolean

    Public ReadOnly Property LastBillingReading As Decimal?
      Get
        Return _LastBillingReading
      End Get
    End Property
    Private _LastBillingReading As Decimal?

    Public ReadOnly Property LastBillingReadingDate As Date?
      Get
        Return _LastBillingReadingDate
      End Get
    End Property
    Private _LastBillingReadingDate As Date?

    Public ReadOnly Property ActualCharge As Decimal
      Get
        Return _ActualCharge
      End Get
    End Property
    Private _ActualCharge As Decimal

    Public ReadOnly Property DueCharge As Decimal
      Get
        Return _DueCharge
      End Get
    End Property
    Private _DueCharge As Decimal

    Public ReadOnly Property DueDate As Date?
      Get
        Return _DueDate
      End Get
    End Property
    Private _DueDate As Date?

    Public ReadOnly Property SalesInvoiceId As Integer
      Get
        Return _SalesInvoiceId
      End Get
    End Property
    Private _SalesInvoiceId As Integer

    Public ReadOnly Property SalesInvoiceNumber As String
      Get
        Return _SalesInvoiceNumber
      End Get
    End Property
    Private _SalesInvoiceNumber As String

    Public ReadOnly Property CustomerId() As Integer
      Get
        Return _CustomerId
      End Get
    End Property
    Private _CustomerId As Integer

    Public ReadOnly Property CustomerCode() As String
      Get
        Return _CustomerCode
      End Get
    End Property
    Private _CustomerCode As String

    Public ReadOnly Property CustomerName() As String
      Get
        Return _CustomerName
      End Get
    End Property
    Private _CustomerName As String

    Public ReadOnly Property MeterCode As String
      Get
        Return _MeterCode
      End Get
    End Property
    Private _MeterCode As String

    Public ReadOnly Property MeterDescription As String
      Get
        Return _MeterDescription
      End Get
    End Property
    Private _MeterDescription As String


    Public ReadOnly Property ServiceItemId() As Integer
      Get
        Return _ServiceItemId
      End Get
    End Property
    Private _ServiceItemId As Integer

    Public ReadOnly Property ServiceItemCode() As String
      Get
        Return _ServiceItemCode
      End Get
    End Property
    Private _ServiceItemCode As String

    Public ReadOnly Property ServiceItemDescription() As String
      Get
        Return _ServiceItemDescription
      End Get
    End Property
    Private _ServiceItemDescription As String

    Public ReadOnly Property LastModifiedBy() As String
      Get
        Return _LastModifiedBy
      End Get
    End Property
    Private _LastModifiedBy As String

    Public ReadOnly Property LastModifiedOn() As DateTime
      Get
        Return _LastModifiedOn
      End Get
    End Property
    Private _LastModifiedOn As DateTime

    Public ReadOnly Property CreatedBy() As String
      Get
        Return _CreatedBy
      End Get
    End Property
    Private _CreatedBy As String

    Public ReadOnly Property CreatedOn() As DateTime
      Get
        Return _CreatedOn
      End Get
    End Property
    Private _CreatedOn As DateTime

    Public ReadOnly Property QuantityPrecision() As Integer
      Get
        Return _QuantityPrecision
      End Get
    End Property
    Private _QuantityPrecision As Integer

    Public ReadOnly Property HasDocument() As Boolean
      Get
        Return _HasDocument
      End Get
    End Property
    Private _HasDocument As Boolean

    ''' <summary>
    ''' Holds the object type of the enquiry that fetched this line, not a type read from the row.
    ''' It controls the drill-down mapping below.
    ''' </summary>
    Private ReadOnly Property EnquiryObjectTypeId() As ObjectType
      Get
        Return _EnquiryObjectTypeId
      End Get
    End Property
    Private _EnquiryObjectTypeId As ObjectType

    ''' <summary>
    ''' The IEnquiryDetail members are private explicit implementations, so they are reachable only
    ''' through the interface.
    ''' </summary>
    Private ReadOnly Property LineNumber() As Integer Implements IEnquiryDetail.LineNumber
      Get
        Return Me.LineNo
      End Get
    End Property
    Private ReadOnly Property IEnquiryDetail_TransactionType() As TransactionType? Implements IEnquiryDetail.TransactionType
      Get
        Return Me.TransactionType
      End Get
    End Property
    Private ReadOnly Property IEnquiryDetail_TransactionId() As Integer Implements IEnquiryDetail.TransactionId
      Get
        Return Me.TransactionId
      End Get
    End Property
    ''' <summary>
    ''' Lets an enquiry viewer open the related sales invoice as a second link, using SalesInvoiceId
    ''' below.
    ''' </summary>
    Private ReadOnly Property AlternateTransactionType() As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
      Get
        Return TransactionType.SalesInvoice
      End Get
    End Property
    Private ReadOnly Property AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
      Get
        Return Me.SalesInvoiceId
      End Get
    End Property
    ''' <summary>
    ''' Points one level below the enquiry owner. A ServiceModel enquiry links to the line's service
    ''' item, and a ServiceItem enquiry links to the customer. Any other enquiry type returns 1, and
    ''' IEnquiryDetail_ObjectType pairs with this mapping.
    ''' </summary>
    Private ReadOnly Property ObjectId() As Integer Implements IEnquiryDetail.ObjectId
      Get
        Select Case EnquiryObjectTypeId
          Case ObjectType.ServiceModel
            Return Me.ServiceItemId
          Case ObjectType.ServiceItem
            Return Me.CustomerId
          Case Else
            Return 1
        End Select
      End Get
    End Property
    ''' <summary>
    ''' Mirrors ObjectId. For other enquiry types, Nothing gives the enum's default value.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_ObjectType() As ObjectType Implements IEnquiryDetail.ObjectType
      Get
        Select Case EnquiryObjectTypeId
          Case ObjectType.ServiceModel
            Return ObjectType.ServiceItem
          Case ObjectType.ServiceItem
            Return ObjectType.Customer
          Case Else
            Return Nothing
        End Select
      End Get
    End Property
    ''' <summary>
    ''' The interface sees an empty audit number, even though the public AuditNo property holds the
    ''' value fetched from the row.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_AuditNo() As String Implements IEnquiryDetail.AuditNo
      Get
        Return String.Empty
      End Get
    End Property

    ''' <summary>
    ''' Meter billing lines have no source order, so both source order members report 0.
    ''' </summary>
    Private ReadOnly Property SourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
      Get
        Return 0
      End Get
    End Property


    ''' <summary>
    ''' Same value as Id, the MeterBillingLineId column.
    ''' </summary>
    Public ReadOnly Property TransactionLineId As Integer Implements ITransactionLineViewerInfo.TransactionLineId
      Get
        Return _Id
      End Get
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Protected, so instances normally come from GetObject through the data portal.
    ''' </summary>
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' FetchChild creates the object and passes the reader and enquiry type on to Child_Fetch. The
    ''' reader must already sit on the row to read.
    ''' </summary>
    Friend Shared Function GetObject(edr As ExtendedSafeDataReader, EnquiryObjectTypeId As ObjectType) As MeterBillingLineInfo

      Return DataPortal.FetchChild(Of MeterBillingLineInfo)(edr, EnquiryObjectTypeId)

    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Copies the current reader row into the fields by column name. The nullable getters give
    ''' Nothing for database nulls in the optional dates and the previous reading.
    ''' </summary>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader, EnquiryObjectTypeId As ObjectType)

      With edr
        ' Stored first, because ObjectId and IEnquiryDetail_ObjectType depend on it after the
        ' fetch.
        Me._EnquiryObjectTypeId = EnquiryObjectTypeId
        Me._Id = .GetInteger("MeterBillingLineId")
        Me._TransactionId = .GetInteger("MeterBillingId")
        Me._TransactionNumber = .GetString("MeterBillingNumber")
        Me._MeterBillingTo = .GetDateTime("MeterBillingTo")
        Me._AuditNo = .GetString("AuditNo")
        Me._LineNo = .GetInteger("LineNo")
        Me._Description = .GetString("Description")
        Me._Reading = .GetDecimal("Reading")
        Me._ReadingDate = .GetNullableDateTime("ReadingDate")
        Me._Notes = .GetString("Notes")
        Me._EstimatedReading = .GetBoolean("EstimatedReading")
        Me._Invoice = .GetBoolean("Invoice")
        Me._LastBillingReading = .GetNullableDecimal("LastBillingReading")
        Me._LastBillingReadingDate = .GetNullableDateTime("LastBillingReadingDate")
        Me._ActualCharge = .GetDecimal("ActualCharge")
        Me._DueCharge = .GetDecimal("DueCharge")
        Me._DueDate = .GetNullableDateTime("DueDate")
        Me._Notes = .GetString("Notes")
        Me._SalesInvoiceId = .GetInteger("SalesInvoiceId")
        Me._SalesInvoiceNumber = .GetString("SalesInvoiceNumber")
        Me._CustomerId = .GetInteger("CustomerId")
        Me._CustomerCode = .GetString("CustomerCode")
        Me._CustomerName = .GetString("CustomerName")
        Me._MeterCode = .GetString("MeterCode")
        Me._MeterDescription = .GetString("MeterDescription")
        Me._ServiceItemId = .GetInteger("ServiceItemId")
        Me._ServiceItemCode = .GetString("ServiceItemCode")
        Me._ServiceItemDescription = .GetString("ServiceItemDescription")
        Me._QuantityPrecision = .GetInteger("QuantityPrecision")
        Me._HasDocument = .GetBoolean("HasDocument")
        Me._LastModifiedBy = .GetString("LastModifiedBy")
        Me._LastModifiedOn = .GetDateTime("LastModifiedOn")
        Me._CreatedBy = .GetString("CreatedBy")
        Me._CreatedOn = .GetDateTime("CreatedOn")
      End With

    End Sub

#End Region

  End Class

#End Region

#Region "Meter Billing Line Info List"

  ''' <summary>
  ''' Read-only collection of billing lines for one owner and date range. It is created only through
  ''' GetList.
  ''' </summary>
  <Serializable()> _
  Public Class MeterBillingLineInfoList
    Inherits CalvefenReadOnlyListBase(Of MeterBillingLineInfoList, MeterBillingLineInfo)

#Region " Factory Methods "

    ''' <summary>
    ''' Private, so the list can be obtained only through GetList and the data portal.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' The argument order differs from the criteria constructor, which takes the dates first.
    ''' accountId is the owner's Id from MeterBillingHistory.
    ''' </summary>
    Friend Shared Function GetList(accountId As Integer, startDate As Date, endDate As Date, ObjectTypeId As ObjectType) As MeterBillingLineInfoList
      Return DataPortal.Fetch(Of MeterBillingLineInfoList)(New ServiceTransactionViewCriteria(startDate, endDate, accountId, ObjectTypeId))
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Carries the four fetch parameters through the data portal. It is Serializable so it can
    ''' cross to wherever the portal runs the fetch.
    ''' </summary>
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
          Return _EndDate
        End Get
      End Property
      Private _EndDate As Date

      Public ReadOnly Property AccountId() As Integer
        Get
          Return Me._accountId
        End Get
      End Property
      Private _accountId As Integer

      Public ReadOnly Property ObjectTypeId() As ObjectType
        Get
          Return _ObjectTypeId
        End Get
      End Property
      Private _ObjectTypeId As ObjectType

      Public Sub New(startDate As Date, endDate As Date, accountId As Integer, ObjectTypeId As ObjectType)
        _startDate = startDate
        _EndDate = endDate
        _accountId = accountId
        _ObjectTypeId = ObjectTypeId
      End Sub

    End Class

    ''' <summary>
    ''' Temporarily unlocks the list so Add works, and turns off list-changed events so no
    ''' notification fires for each row.
    ''' </summary>
    Private Sub DataPortal_Fetch(criteria As ServiceTransactionViewCriteria)

      Me.IsReadOnly = False
      Me.RaiseListChangedEvents = False

      ' The Using blocks close the command and connection when the fetch ends, including on an
      ' exception.
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd As SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[sv].[getMeterBillingHistoryLines]"
          ' @Id receives AccountId, the owner Id, and @ObjectType tells the procedure what kind of
          ' owner that Id identifies.
          cmd.Parameters.AddWithValue("@Id", criteria.AccountId)
          cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
          cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
          cmd.Parameters.AddWithValue("@ObjectType", criteria.ObjectTypeId)

          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

            ' Adds one line per returned row, in the order the procedure returns them.
            While edr.Read
              Me.Add(MeterBillingLineInfo.GetObject(edr, criteria.ObjectTypeId))
            End While

          End Using

        End Using
      End Using


      ' Locks the list again and turns events back on once all rows are loaded.
      Me.IsReadOnly = True
      Me.RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

#End Region

End Namespace
