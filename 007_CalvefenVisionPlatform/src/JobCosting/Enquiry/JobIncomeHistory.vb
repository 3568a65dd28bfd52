' Holds one job's income enquiry: a job id, a date window and a list of income lines for that
' window. The window is picked through DateRange, and a rule copies the matching Start and End
' dates from the system date. JobIncomeLineInfoList runs the income stored procedure for the job
' and window, and builds one JobIncomeLineInfo from each row it returns. The line list is loaded
' lazily on first read and then cached. Changing the dates does not refresh that cache, so callers
' must call InvalidateData so the next read fetches again with the current dates.
Imports System.ComponentModel
Imports Csla.Validation
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports System.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Extensions
Namespace JobCosting.Enquiry
''' <summary> Composite of job income lines </summary>
<Serializable()> _
Public Class JobIncomeHistory
    Inherits CalvefenBusinessBase(Of JobIncomeHistory)
    Implements IInvalidateViewData

#Region " Properties "
    'Primary Key
    Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    ''' <summary> Gets the job's unique identifier </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            ' The id is set only from the fetch criteria, and the property has no setter.
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' While DateRange is anything other than Custom, CanWriteProperty refuses writes here.
    ''' SetStartEndDate still sets it through LoadProperty, which skips that check.
    ''' </summary>
    Private Shared ReadOnly _StartDateProperty As Csla.PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
    ''' <summary> Start date. </summary>
    Public Property StartDate() As DateTime
        Get
            Return GetProperty(_StartDateProperty)
        End Get
        Set(ByVal value As DateTime)
            SetProperty(_StartDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Governed by the same Custom-only write rule as StartDate. A change here also reruns the
    ''' StartDate rules, through the dependency added in AddBusinessRules.
    ''' </summary>
    Private Shared ReadOnly _EndDateProperty As Csla.PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
    ''' <summary> End Date </summary>
    Public Property EndDate() As DateTime
        Get
            Return GetProperty(_EndDateProperty)
        End Get
        Set(ByVal value As DateTime)
            SetProperty(_EndDateProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Picking a value here is what drives the Start and End dates, through the SetStartEndDate
    ''' rule.
    ''' </summary>
    Private Shared ReadOnly _DateRangeProperty As Csla.PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
    ''' <summary> Date range </summary>
    Public Property DateRange() As DateChoice
        Get
            Return GetProperty(_DateRangeProperty)
        End Get
        Set(ByVal value As DateChoice)
            SetProperty(_DateRangeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Registered with an explicit PropertyInfo named "LineList". The field is filled by the
    ''' getter, not by the fetch.
    ''' </summary>
    Private Shared ReadOnly _LineListProperty As Csla.PropertyInfo(Of JobIncomeLineInfoList) = RegisterProperty(Of JobIncomeLineInfoList)(GetType(JobIncomeHistory), New PropertyInfo(Of JobIncomeLineInfoList)("LineList"))
    ''' <summary> Job income lines </summary>
    Public ReadOnly Property LineList() As JobIncomeLineInfoList
        Get
            ' Reloads when the field has never been created or when InvalidateData has set it to
            ' Nothing. Otherwise the cached list is returned, even if the dates have changed since
            ' it was loaded.
            If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
                ' Uses the Id and dates as they are at this moment. LoadProperty stores the list
                ' without running rules or marking the object dirty.
                LoadProperty(_LineListProperty, JobIncomeLineInfoList.GetList(Id, StartDate, EndDate))
            End If
            Return GetProperty(_LineListProperty)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Instances are built by the data portal, which then calls DataPortal_Fetch.
    ''' </summary>
    Private Sub New()
    End Sub

#Region " Validation Methods "
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' The start/end check is hung on StartDate. The dependency makes a change to EndDate
        ' recheck StartDate, so the broken rule always shows against StartDate.
        ValidationRules.AddRule(Of JobIncomeHistory)(AddressOf ValidateStartEnd, _StartDateProperty)
        ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

        ' Used as a change hook rather than a real check: it fills in the dates whenever the
        ' DateRange rules run.
        ValidationRules.AddRule(Of JobIncomeHistory)(AddressOf SetStartEndDate, _DateRangeProperty)
    End Sub

    ''' <summary>
    ''' Equal start and end dates pass. For example, a start of 10 March and an end of 9 March
    ''' breaks the rule.
    ''' </summary>
    Private Shared Function ValidateStartEnd(ByVal target As JobIncomeHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Dim result As Boolean = True

        If target.StartDate > target.EndDate Then
            e.Description = "Start date cannot be greater than the end date"
            result = False
        End If

        Return result
    End Function
    ''' <summary>
    ''' Each preset ends on the system date and counts back from it. For example, a system date of
    ''' 15 March gives LastMonth 15 February to 15 March, and LastQuarter 15 December to 15 March.
    ''' AddMonths clamps to the month end, so 31 March minus one month gives the last day of
    ''' February.
    ''' </summary>
    Private Shared Function SetStartEndDate(ByVal target As JobIncomeHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
        Select Case target.DateRange
            Case DateChoice.LastMonth
                target.LoadProperty(_StartDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-1))
                target.LoadProperty(_EndDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate)
            Case DateChoice.LastQuarter
                target.LoadProperty(_StartDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-3))
                target.LoadProperty(_EndDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate)
            Case DateChoice.LastYear
                target.LoadProperty(_StartDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate.AddYears(-1))
                target.LoadProperty(_EndDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate)
            Case DateChoice.LastThreeYears
                target.LoadProperty(_StartDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate.AddYears(-3))
                target.LoadProperty(_EndDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate)
            ' Custom and any other value leave the current dates untouched, so the user's own
            ' dates are kept.
            Case Else
                'Do nothing
        End Select

        ' LoadProperty runs no rules, so the start/end check is rerun here by hand against the
        ' newly loaded dates.
        target.ValidationRules.CheckRules(_StartDateProperty.Name)
        ' Always passes, so DateRange itself never shows as broken.
        Return True

    End Function
#End Region

#Region " Overrides "
    ''' <summary>
    ''' Makes the two dates read-only unless DateRange is Custom. For example, under LastQuarter a
    ''' SetProperty call on StartDate is refused.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
            If Me.DateRange <> DateChoice.Custom Then
                Return False
            End If
        End If

        ' All other properties, and the dates under Custom, fall through to the base
        ' authorization.
        Return MyBase.CanWriteProperty(propertyName)
    End Function
#End Region

#Region " Data Access "
    ''' <summary>
    ''' Touches no database. It only records the job id and picks a default window. The lines load
    ''' later, on the first read of LineList.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JobIncomeHistory, Integer))
        LoadProperty(_IdProperty, criteria.Value)
        ' Defaults the window to the last month.
        LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
        ' Running the DateRange rules fires SetStartEndDate, which fills in StartDate and EndDate.
        ' Without this call both dates would stay at their DateTime default.
        ValidationRules.CheckRules(_DateRangeProperty)
    End Sub
#End Region

    ''' <summary>
    ''' Clearing the field makes the next LineList read fetch again with the current Id, StartDate
    ''' and EndDate.
    ''' </summary>
    Public Sub InvalidateData() Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData.InvalidateData
        LoadProperty(_LineListProperty, Nothing)
    End Sub


End Class

''' <summary> Job Income historical line </summary>
<Global.System.Serializable()> _
Public Class JobIncomeLineInfo
    Inherits CalvefenReadOnlyBase(Of JobIncomeLineInfo)

    Implements ITransactionLineViewerInfo, IEnquiryDetail

    ''' <summary>
    ''' One registration per column read in Child_Fetch. These fields are loaded only by that
    ''' method.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
    Private Shared ReadOnly _JobIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.JobId)
    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
    Private Shared ReadOnly _InvoicedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Invoiced)
    Protected Shared ReadOnly _RetentionAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.RetentionAmount)
    Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionType)
    Private Shared ReadOnly _BatchNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BatchNo)
    Private Shared ReadOnly _SequenceNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SequenceNo)
    Private Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AuditNo)
    Private Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CustomerId)
    Private Shared ReadOnly _CustomerCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerCode)
    Private Shared ReadOnly _CustomerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerName)
    Private Shared ReadOnly _CostOffsetProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CostOffset)
    Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)
    Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)
    Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ObjectId)

    ''' <summary>
    ''' The line id also serves as the transaction line id for the transaction viewer.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Loaded from the same SourceId column as Id, so the two always hold the same value.
    ''' </summary>
    Public ReadOnly Property TransactionId() As Integer Implements ITransactionLineViewerInfo.TransactionId
        Get
            Return GetProperty(_TransactionIdProperty)
        End Get
    End Property

    Public ReadOnly Property TransactionDate() As Date
        Get
            Return GetProperty(_TransactionDateProperty)
        End Get
    End Property

    Public ReadOnly Property JobId() As Integer
        Get
            Return GetProperty(_JobIdProperty)
        End Get
    End Property

    Public ReadOnly Property Reference() As String
        Get
            Return GetProperty(_ReferenceProperty)
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
    End Property

    Public ReadOnly Property TransactionNumber() As String
        Get
            Return GetProperty(_TransactionNumberProperty)
        End Get
    End Property

    ''' <summary>
    ''' Loaded from the Invoiced column.
    ''' </summary>
    Public ReadOnly Property Invoiced() As Decimal
        Get
            Return GetProperty(_InvoicedProperty)
        End Get
    End Property

    Public ReadOnly Property RetentionAmount() As Decimal
        Get
            Return GetProperty(_RetentionAmountProperty)
        End Get
    End Property

    Public ReadOnly Property TransactionType() As Enumerations.TransactionType Implements ITransactionLineViewerInfo.TransactionType
        Get
            Return GetProperty(_TransactionTypeProperty)
        End Get
    End Property

    Public ReadOnly Property BatchNo() As Integer
        Get
            Return GetProperty(_BatchNoProperty)
        End Get
    End Property


    Public ReadOnly Property SequenceNo() As Integer
        Get
            Return GetProperty(_SequenceNoProperty)
        End Get
    End Property


    Public ReadOnly Property AuditNo() As String
        Get
            Return GetProperty(_AuditNoProperty)
        End Get
    End Property
    Public ReadOnly Property CustomerId() As Integer
        Get
            Return GetProperty(_CustomerIdProperty)
        End Get
    End Property

    Public ReadOnly Property CustomerCode() As String
        Get
            Return GetProperty(_CustomerCodeProperty)
        End Get
    End Property

    Public ReadOnly Property CustomerName() As String
        Get
            Return GetProperty(_CustomerNameProperty)
        End Get
    End Property

    ''' <summary>
    ''' Loaded from the Cost column, not from a column with this property's name.
    ''' </summary>
    Public ReadOnly Property CostOffset() As Decimal
        Get
            Return GetProperty(_CostOffsetProperty)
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

    ''' <summary>
    ''' Turns the enum member name into display text through the ToFriendlyName extension.
    ''' </summary>
    Public ReadOnly Property TransactionTypeName() As String Implements Platform.Common.Enquiry.ITransactionLineViewerInfo.TransactionTypeName
        Get
            Return Me.TransactionType.ToString.ToFriendlyName
        End Get
    End Property

    ''' <summary>
    ''' These lines carry no line number, alternate transaction or source order. Those
    ''' IEnquiryDetail members return 0 or Nothing.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_LineNumber() As Integer Implements IEnquiryDetail.LineNumber
        Get
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Wraps the non-nullable transaction type into the nullable type that the interface asks for.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_TransactionType() As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
        Get
            Return Me.TransactionType
        End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_TransactionId() As Integer Implements IEnquiryDetail.TransactionId
        Get
            Return Me.TransactionId
        End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_AlternateTransactionId() As Integer Implements IEnquiryDetail.AlternateTransactionId
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_AlternateTransactionType() As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The enquiry detail points at the line's customer. This returns CustomerId, and the object
    ''' type below is fixed as Customer.
    ''' </summary>
    Private ReadOnly Property ObjectId() As Integer Implements IEnquiryDetail.ObjectId
        Get
            Return Me.CustomerId
        End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_ObjectType() As ObjectType Implements IEnquiryDetail.ObjectType
        Get
            Return ObjectType.Customer
        End Get
    End Property

    ''' <summary>
    ''' Passes the audit number read from the row straight through.
    ''' </summary>
    Private ReadOnly Property IEnquiryDetail_AuditNo() As String Implements IEnquiryDetail.AuditNo
        Get
            Return Me.AuditNo
        End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_SourceOrderId() As Integer Implements IEnquiryDetail.SourceOrderId
        Get
            Return 0
        End Get
    End Property

    Private ReadOnly Property IEnquiryDetail_SourceOrderLineId() As Integer Implements IEnquiryDetail.SourceOrderLineId
        Get
            Return 0
        End Get
    End Property

    Protected Sub New()
    End Sub

#Region " Data Access "
    'Builds the object from the current row of the data reader.
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As JobIncomeLineInfo
        ' FetchChild calls Child_Fetch on the row the reader is currently on, so the caller must
        ' already have called Read.
        Return DataPortal.FetchChild(Of JobIncomeLineInfo)(edr)
    End Function

    'Build Object from an extended data reader with values ready to load.
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            ' Both Id and TransactionId take SourceId.
            LoadProperty(_IdProperty, .GetInteger("SourceId"))
            LoadProperty(_TransactionIdProperty, .GetInteger("SourceId"))
            LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
            LoadProperty(_JobIdProperty, .GetInteger("JobId"))
            ' The names cross over here: TransactionNumber comes from the Reference column, while
            ' Reference comes from ExternalReference.
            LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
            LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
            LoadProperty(_DescriptionProperty, .GetString("Description"))
            LoadProperty(_InvoicedProperty, .GetDecimal("Invoiced"))
            LoadProperty(_RetentionAmountProperty, .GetDecimal("RetentionAmount"))
            ' GetEnum converts the numeric TransactionTypeId column into the TransactionType enum.
            LoadProperty(_TransactionTypeProperty, .GetEnum(Of Enumerations.TransactionType)("TransactionTypeId"))
            LoadProperty(_CustomerIdProperty, .GetInteger("CustomerId"))
            LoadProperty(_CustomerCodeProperty, .GetString("CustomerCode"))
            LoadProperty(_CustomerNameProperty, .GetString("CustomerName"))
            LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
            LoadProperty(_BatchNoProperty, .GetInteger("BatchNo"))
            LoadProperty(_SequenceNoProperty, .GetInteger("SequenceNo"))
            LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
            ' CostOffset is filled from the Cost column.
            LoadProperty(_CostOffsetProperty, .GetDecimal("Cost"))
        End With
    End Sub
#End Region
End Class
''' <summary>
''' A read-only list of a job's income lines, filled in one pass from the stored procedure.
''' </summary>
<Serializable()> _
Public Class JobIncomeLineInfoList
    Inherits CalvefenReadOnlyListBase(Of JobIncomeLineInfoList, JobIncomeLineInfo)

    ''' <summary>
    ''' The list is created only through the data portal, via GetList.
    ''' </summary>
    Private Sub New()
        ' Require use of factory methods
    End Sub

#Region " Data Access "
    'Populates a Job's line collection  from the database.
    Friend Shared Function GetList(ByVal JobId As Integer, ByVal StartDate As DateTime, ByVal EndDate As DateTime) As JobIncomeLineInfoList
        ' Bundles the job id and date window into a criteria object, which the data portal hands
        ' to DataPortal_Fetch.
        Return DataPortal.Fetch(Of JobIncomeLineInfoList)(New JobTransactionViewCriteria(JobId, StartDate, EndDate))
    End Function
    Private Sub DataPortal_Fetch(ByVal criteria As JobTransactionViewCriteria)
        ' The list is unlocked so Add works, and change events are muted so no event fires for
        ' each row while loading.
        IsReadOnly = False
        RaiseListChangedEvents = False
        ' The Using blocks dispose the connection context, the command and the reader in reverse
        ' order once loading ends.
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                ' Uses the extended timeout, since the procedure may scan a long date range.
                cmd.CommandTimeout = Database.DefaultExtendedCommandTimeOut
                cmd.CommandText = "[jc].[getJobIncomeTransactions]"
                ' The criteria values are passed as parameters to the stored procedure.
                cmd.Parameters.AddWithValue("@JobId", criteria.JobId)
                cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                ' Each row read adds one line. A job with no income in the window gives an empty
                ' list.
                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    While edr.Read
                        Me.Add(JobIncomeLineInfo.GetObject(edr))
                    End While
                End Using
            End Using
        End Using
        ' Locks the list again and turns change events back on once every row is in.
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub
#End Region

End Class
End Namespace
