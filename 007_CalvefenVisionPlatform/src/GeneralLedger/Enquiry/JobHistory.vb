' Implements an enquiry of a job's transaction lines over a chosen date window. JobHistory is
' fetched by id, defaults its window to the last month, and lets a preset DateRange fill StartDate
' and EndDate; only the Custom range leaves the two dates open to writes. Reading LineList for the
' first time asks JobLineInfoList.GetList for the lines, which runs a stored procedure with the id
' and both dates and turns each returned row into a JobLineInfo. The fetched list is cached until
' InvalidateData clears it, so the next read queries again with the current id and dates.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Enquiry

Namespace GeneralLedger.Enquiry

    ''' <summary>
    ''' Editable object that holds the enquiry criteria and caches the result list. It can only be
    ''' built through the data portal, because the constructor is private.
    ''' </summary>
    <Serializable()> _
    Public Class JobHistory
        Inherits CalvefenBusinessBase(Of JobHistory)
        Implements IInvalidateViewData

#Region "Properties"

#Region "Declarations"

        ''' <summary>
        ''' Read-only, and set only in DataPortal_Fetch from the criteria value. LineList passes it
        ''' to GetList as the ProjectId.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Property StartDate As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)

        Public Property EndDate As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)

        Public Property DateRange As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)

        Public ReadOnly Property LineList As JobLineInfoList
            Get
                ' ReadProperty checks the raw backing field, so the list is fetched only when
                ' nothing is cached. Changing StartDate, EndDate or DateRange does not clear the
                ' cache on its own, so the old list stays until InvalidateData is called.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    ' The fetch uses whatever Id, StartDate and EndDate hold at this moment.
                    ' LoadProperty stores the list without going through property rules.
                    LoadProperty(_LineListProperty, JobLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of JobLineInfoList) = RegisterProperty(Of JobLineInfoList)(Function(c) c.LineList)

#End Region

#End Region

#Region "Validation"

        ''' <summary>
        ''' Three hooks are registered here. ValidateStartEnd is attached to StartDate. The
        ''' dependency makes a change to EndDate re-run StartDate's rules, so the broken rule
        ''' follows either edit and is always reported against StartDate. SetStartEndDate is a rule
        ''' on DateRange that exists for its side effect of filling the dates.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of JobHistory)(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
            ValidationRules.AddRule(Of JobHistory)(AddressOf SetStartEndDate, _DateRangeProperty)

        End Sub

        ''' <summary>
        ''' Compares the full DateTime values, time of day included. A start one day after the end
        ''' fails with the message below, while equal values pass.
        ''' </summary>
        Private Shared Function ValidateStartEnd(target As JobHistory, e As Csla.Validation.RuleArgs) As Boolean
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Always returns True, because it never reports a break. It runs whenever DateRange is
        ''' checked and rewrites the two dates from the system date. LoadProperty bypasses
        ''' CanWriteProperty, which would otherwise refuse these writes for every range except
        ''' Custom, and it also skips the date rules. Custom, and any value without a Case, leaves
        ''' both dates as they were.
        ''' </summary>
        Private Shared Function SetStartEndDate(target As JobHistory, e As Csla.Validation.RuleArgs) As Boolean

            Select Case target.DateRange
                Case DateChoice.LastMonth
                    ' AddMonths clamps to the last valid day. A system date on the 31st gives a
                    ' start on the 30th when the previous month has only 30 days.
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

                Case DateChoice.LastQuarter
                    ' Quarter means three calendar months back from the system date, with the same
                    ' day clamping as for the month case.
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

                Case DateChoice.LastYear
                    ' AddYears moves a 29 February system date to 28 February in the previous
                    ' year.
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

                Case DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            End Select

            ' LoadProperty above did not run the StartDate rule, so it is checked explicitly. This
            ' clears any broken start-after-end rule left over from an earlier custom pair, since
            ' every preset puts the start before the end.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True
        End Function

#End Region

#Region "Authorisation"

        ''' <summary>
        ''' Preset ranges own the dates, so StartDate and EndDate are writable only while DateRange
        ''' is Custom. Any other property falls through to the base authorisation.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                ' The check reads the current DateRange. A caller that wants to type its own dates
                ' must first set DateRange to Custom, and only then set the dates.
                If DateRange <> DateChoice.Custom Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' The order matters here. Id must be loaded before anything reads LineList. LoadProperty
        ''' for DateRange does not trigger rules, so CheckRules is needed to run SetStartEndDate.
        ''' Without it both dates would stay at their default DateTime value.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of JobHistory, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            ' Makes sure no list is cached when the object leaves the portal. The first LineList
            ' read then fetches using the dates that were just set.
            InvalidateData()
        End Sub

#End Region

#Region "Construstors"

        Private Sub New()
            'Prevent direct usage
        End Sub

#End Region

        ''' <summary>
        ''' Clears the cache by loading Nothing. The next LineList read rebuilds the list from the
        ''' current Id and dates. The DirectCast gives the untyped Nothing the property's type, so
        ''' the typed LoadProperty overload is chosen.
        ''' </summary>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, DirectCast(Nothing, JobLineInfoList))
        End Sub
    End Class

    ''' <summary>
    ''' Read-only row built only through GetObject and Child_Fetch from one reader row. It exposes
    ''' the row both as named properties and through the IEnquiryDetail interface.
    ''' </summary>
    <Serializable()> _
    Public Class JobLineInfo
        Inherits CalvefenReadOnlyBase(Of JobLineInfo)
        Implements IEnquiryDetail

#Region "Properties"

        ''' <summary>
        ''' Holds the TransactionId column, not the job. The job's key is in JobId.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterCalvefenProperty(Of Integer)(Function(c) c.Id, "Id")

        ''' <summary>
        ''' The enum value comes from the TransactionTypeId column through GetEnum.
        ''' </summary>
        Public ReadOnly Property TransactionType As TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterCalvefenProperty(Of TransactionType)(Function(c) c.TransactionType, "Transaction Type")

        Public ReadOnly Property AccountType As JobLineType
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of JobLineType) = RegisterCalvefenProperty(Of JobLineType)(Function(c) c.AccountType, "Account Type")

        Public ReadOnly Property JobId As Integer
            Get
                Return GetProperty(_JobIdProperty)
            End Get
        End Property
        Protected Shared ReadOnly _JobIdProperty As PropertyInfo(Of Integer) = RegisterCalvefenProperty(Of Integer)(Function(c) c.JobId, "Job Id")

        Public ReadOnly Property TransactionDate As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterCalvefenProperty(Of DateTime)(Function(c) c.TransactionDate, "Transaction Date")

        Public ReadOnly Property BatchNo As Integer
            Get
                Return GetProperty(_BatchNoProperty)
            End Get
        End Property
        Protected Shared ReadOnly _BatchNoProperty As PropertyInfo(Of Integer) = RegisterCalvefenProperty(Of Integer)(Function(c) c.BatchNo, "Batch No")

        ''' <summary>
        ''' Loaded from the Reference column. The Reference property below comes from
        ''' ExternalReference instead.
        ''' </summary>
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterCalvefenProperty(Of String)(Function(c) c.TransactionNumber, "Number")


        Public ReadOnly Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterCalvefenProperty(Of String)(Function(c) c.Reference, "Reference")

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterCalvefenProperty(Of String)(Function(c) c.Description, "Description")

        Public ReadOnly Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
        End Property
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterCalvefenProperty(Of Decimal)(Function(c) c.Quantity, "Quantity")

        Public ReadOnly Property Outstanding As Decimal
            Get
                Return GetProperty(_OutstandingProperty)
            End Get
        End Property
        Protected Shared ReadOnly _OutstandingProperty As PropertyInfo(Of Decimal) = RegisterCalvefenProperty(Of Decimal)(Function(c) c.Outstanding, "Outstanding")

        Public ReadOnly Property EstimatedCharge As Decimal
            Get
                Return GetProperty(_EstimatedChargeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _EstimatedChargeProperty As PropertyInfo(Of Decimal) = RegisterCalvefenProperty(Of Decimal)(Function(c) c.EstimatedCharge, "Est. Charge")

        Public ReadOnly Property Invoiced As Decimal
            Get
                Return GetProperty(_InvoicedProperty)
            End Get
        End Property
        Protected Shared ReadOnly _InvoicedProperty As PropertyInfo(Of Decimal) = RegisterCalvefenProperty(Of Decimal)(Function(c) c.Invoiced, "Invoiced")


        Public ReadOnly Property Cost As Decimal
            Get
                Return GetProperty(_CostProperty)
            End Get
        End Property
        Protected Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterCalvefenProperty(Of Decimal)(Function(c) c.Cost, "Cost")

        Public ReadOnly Property CostCentreCode As String
            Get
                Return GetProperty(_CostCentreCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _CostCentreCodeProperty As PropertyInfo(Of String) = RegisterCalvefenProperty(Of String)(Function(c) c.CostCentreCode, "Cost Centre")

        Public ReadOnly Property CostCentreDescription As String
            Get
                Return GetProperty(_CostCentreDescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _CostCentreDescriptionProperty As PropertyInfo(Of String) = RegisterCalvefenProperty(Of String)(Function(c) c.CostCentreDescription, "Cost Centre Description")


        Public ReadOnly Property JobCode As String
            Get
                Return GetProperty(_JobCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _JobCodeProperty As PropertyInfo(Of String) = RegisterCalvefenProperty(Of String)(Function(c) c.JobCode, "Job Code")

        Public ReadOnly Property JobDescription As String
            Get
                Return GetProperty(_JobDescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _JobDescriptionProperty As PropertyInfo(Of String) = RegisterCalvefenProperty(Of String)(Function(c) c.JobDescription, "Job Description")


        Public ReadOnly Property StageCode As String
            Get
                Return GetProperty(_StageCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _StageCodeProperty As PropertyInfo(Of String) = RegisterCalvefenProperty(Of String)(Function(c) c.StageCode, "Stage")

        Public ReadOnly Property StageDescription As String
            Get
                Return GetProperty(_StageDescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _StageDescriptionProperty As PropertyInfo(Of String) = RegisterCalvefenProperty(Of String)(Function(c) c.StageDescription, "Stage Description")

        Public ReadOnly Property CostCategoryCode As String
            Get
                Return GetProperty(_CostCategoryCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _CostCategoryCodeProperty As PropertyInfo(Of String) = RegisterCalvefenProperty(Of String)(Function(c) c.CostCategoryCode, "Category")

        Public ReadOnly Property CostCategoryDescription As String
            Get
                Return GetProperty(_CostCategoryDescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _CostCategoryDescriptionProperty As PropertyInfo(Of String) = RegisterCalvefenProperty(Of String)(Function(c) c.CostCategoryDescription, "Category Description")

        Public ReadOnly Property SequenceNo As Integer
            Get
                Return GetProperty(_SequenceNoProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SequenceNoProperty As PropertyInfo(Of Integer) = RegisterCalvefenProperty(Of Integer)(Function(c) c.SequenceNo, "No")

        Public ReadOnly Property AuditNo As String
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AuditNoProperty As PropertyInfo(Of String) = RegisterCalvefenProperty(Of String)(Function(c) c.AuditNo, "Audit No")

        Public ReadOnly Property AccountId As Integer
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AccountIdProperty As PropertyInfo(Of Integer) = RegisterCalvefenProperty(Of Integer)(Function(c) c.AccountId, "Account Id")

        Public ReadOnly Property AccountCode As String
            Get
                Return GetProperty(_AccountCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AccountCodeProperty As PropertyInfo(Of String) = RegisterCalvefenProperty(Of String)(Function(c) c.AccountCode, "Account")

        Public ReadOnly Property AccountDescription As String
            Get
                Return GetProperty(_AccountDescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AccountDescriptionProperty As PropertyInfo(Of String) = RegisterCalvefenProperty(Of String)(Function(c) c.AccountDescription, "Account Description")

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType)

        ''' <summary>
        ''' Built from the enum member's name, so it changes if the TransactionType member names
        ''' change.
        ''' </summary>
        Public ReadOnly Property TransactionTypeName As String
            Get
                Return Me.TransactionType.ToString.ToFriendlyName
            End Get
        End Property

#End Region

#Region "For IEnquiryDetail"

        ''' <summary>
        ''' The IEnquiryDetail members are private explicit implementations, so they can only be
        ''' reached by casting to the interface. The ones returning 0 or Nothing supply no data for
        ''' this row type.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Wraps the loaded TransactionType in a Nullable. That Nullable always has a value, unlike
        ''' AlternateTransactionType.
        ''' </summary>
        Private ReadOnly Property TransactionType1 As System.Nullable(Of TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionType As System.Nullable(Of TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Interface consumers are pointed at the job rather than the transaction. ObjectId is the
        ''' row's JobId, and ObjectType below is fixed to Job.
        ''' </summary>
        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return GetProperty(_JobIdProperty)
            End Get
        End Property

        Private ReadOnly Property ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Global.Calvefen.Vision.Platform.Core.Enumerations.ObjectType.Job
            End Get
        End Property

        ''' <summary>
        ''' Returns the same AuditNo value as the public property.
        ''' </summary>
        Private ReadOnly Property AuditNo1 As String Implements IEnquiryDetail.AuditNo
            Get
                Return GetProperty(_AuditNoProperty)
            End Get
        End Property

        Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#Region "Constructor"

        Protected Sub New()
            'Prevent Direct Creation
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' FetchChild creates the instance and calls Child_Fetch with this reader. The caller must
        ''' already have advanced the reader to the row with Read.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As JobLineInfo
            Return DataPortal.FetchChild(Of JobLineInfo)(edr)
        End Function

        ''' <summary>
        ''' Each name passed to the reader must match a column in the stored procedure's result set
        ''' exactly, or the read fails for that column. Only the current row is read, and the reader
        ''' is never advanced here.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                ' The row's key comes from TransactionId, which feeds Id and therefore the
                ' IEnquiryDetail identity of the line.
                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                LoadProperty(_JobIdProperty, .GetInteger("JobId"))
                LoadProperty(_AccountTypeProperty, .GetEnum(Of JobLineType)("JobLineTypeId"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_BatchNoProperty, .GetInteger("BatchNo"))
                ' This swap is easy to undo by accident. TransactionNumber is read from the
                ' Reference column, while the Reference property is read from ExternalReference.
                LoadProperty(_TransactionNumberProperty, .GetString("Reference"))
                LoadProperty(_ReferenceProperty, .GetString("ExternalReference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_OutstandingProperty, .GetDecimal("Outstanding"))
                LoadProperty(_EstimatedChargeProperty, .GetDecimal("EstimatedCharge"))
                LoadProperty(_InvoicedProperty, .GetDecimal("Invoiced"))
                LoadProperty(_CostProperty, .GetDecimal("Cost"))
                LoadProperty(_CostCentreCodeProperty, .GetString("CostCentreCode"))
                LoadProperty(_CostCentreDescriptionProperty, .GetString("CostCentreDescription"))
                LoadProperty(_JobCodeProperty, .GetString("JobCode"))
                LoadProperty(_JobDescriptionProperty, .GetString("JobDescrition"))
                LoadProperty(_StageCodeProperty, .GetString("StageCode"))
                LoadProperty(_StageDescriptionProperty, .GetString("StageDescription"))
                LoadProperty(_CostCategoryCodeProperty, .GetString("CostCategoryCode"))
                LoadProperty(_CostCategoryDescriptionProperty, .GetString("CostCategoryDescription"))
                LoadProperty(_SequenceNoProperty, .GetInteger("SequenceNo"))
                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
                LoadProperty(_AccountIdProperty, .GetInteger("AccountId"))
                LoadProperty(_AccountCodeProperty, .GetString("AccountCode"))
                LoadProperty(_AccountDescriptionProperty, .GetString("AccountDescription"))
            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only list of JobLineInfo rows for one job and date window. It is filled only by
    ''' DataPortal_Fetch, which GetList reaches through the data portal.
    ''' </summary>
    <Serializable()> _
    Public Class JobLineInfoList
        Inherits CalvefenReadOnlyListBase(Of JobLineInfoList, JobLineInfo)

#Region "Constructors"

        Private Sub New()
            'Prevent Direct Creation
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' The first argument is the JobHistory Id. The criteria constructor takes the dates first
        ''' and the id last, so the argument order differs from this method's.
        ''' </summary>
        Friend Shared Function GetList(ProjectId As Integer, StartDate As Date, EndDate As Date) As JobLineInfoList
            Return DataPortal.Fetch(Of JobLineInfoList)(New ProjectTransactionViewCriteria(StartDate, EndDate, ProjectId))
        End Function

        ''' <summary>
        ''' Shadows hides any base DataPortal_Fetch of the same name. The data portal selects this
        ''' overload by the ProjectTransactionViewCriteria argument type.
        ''' </summary>
        Private Shadows Sub DataPortal_Fetch(criteria As ProjectTransactionViewCriteria)
            ' The list has to be unlocked for Add to succeed. It is locked again at the end, so
            ' callers only ever see a read-only list.
            Me.IsReadOnly = False
            ' Suppresses a ListChanged event for each added row during the load. Events are
            ' switched back on after the last row.
            Me.RaiseListChangedEvents = False

            ' The Using blocks dispose of the reader, the command and the connection manager in
            ' reverse order, even if the query throws.
            Using CM = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = CM.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    ' The stored procedure receives the id and both dates as given. Which rows
                    ' count as inside the window is decided by the procedure.
                    cmd.CommandText = "[gl].[getProjectJobHistoryLines]"
                    With cmd.Parameters
                        .AddWithValue("@ProjectId", criteria.ProjectId)
                        .AddWithValue("@StartDate", criteria.StartDate)
                        .AddWithValue("@EndDate", criteria.EndDate)
                    End With
                    ' One JobLineInfo is added per result row, in the order the procedure returns
                    ' them. No rows leaves an empty list rather than Nothing.
                    Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While edr.Read
                            Me.Add(JobLineInfo.GetObject(edr))
                        Loop
                    End Using
                End Using
            End Using

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
