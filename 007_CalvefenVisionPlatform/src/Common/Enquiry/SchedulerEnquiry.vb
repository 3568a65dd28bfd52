' Provides a date-bounded scheduler enquiry: an abstract CSLA editable object holds an Id, a date
' window and a DateRange choice, and lazily loads a read-only list of appointment rows for that
' window. Fetching the enquiry loads the Id and picks LastMonth. The DateRange rule then fills
' StartDate and EndDate before the cached line list is cleared. Reading LineList calls
' SchedulerEnquiryLineInfoList.GetList, which runs a stored procedure and turns each row into a
' SchedulerEnquiryLineInfo through a child fetch. The cached list stays until InvalidateData
' clears it, so the query runs again only on the next LineList read after that.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Text

Namespace Common.Enquiry

    ''' <summary>
    ''' The generic parameter refers back to the subclass so the shared rule methods can take the
    ''' concrete type as their target. Subclasses supply ObjectType, which is sent to the line query
    ''' together with Id.
    ''' </summary>
    <Serializable()> _
   Public MustInherit Class SchedulerEnquiry(Of T As SchedulerEnquiry(Of T))
        Inherits CalvefenBusinessBase(Of T)
        Implements IInvalidateViewData, ISchedulerEnquiry

#Region " Constructors "

        Protected Sub New()

        End Sub

#End Region

#Region " Business Methods "

#Region " Properties "

        Public MustOverride ReadOnly Property ObjectType() As ObjectType Implements ISchedulerEnquiry.ObjectType

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Set only through LoadProperty in DataPortal_Fetch from the criteria value; there is no
        ''' setter.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)

        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                ' SetProperty consults CanWriteProperty, so this assignment only takes effect
                ' while DateRange is Custom; EndDate behaves the same way.
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)

        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)

        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of SchedulerEnquiryLineInfoList) = RegisterProperty(Of SchedulerEnquiryLineInfoList)(Function(c) c.LineList)

        ''' <summary>
        ''' The getter loads lazily: when the backing field is Nothing it queries with the current
        ''' Id, StartDate, EndDate and ObjectType and caches the result with LoadProperty. Later
        ''' changes to the dates do not clear the cache, so the old rows stay until InvalidateData
        ''' is called.
        ''' </summary>
        Public ReadOnly Property LineList() As SchedulerEnquiryLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, SchedulerEnquiryLineInfoList.GetList(Id, Me.StartDate, Me.EndDate, Me.ObjectType))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' ValidateStartEnd is attached only to StartDate. The dependent-property link makes a
        ''' check of EndDate rerun StartDate's rules, so editing either end revalidates the pair.
        ''' SetStartEndDate runs whenever the rules for DateRange are checked.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            With ValidationRules

                .AddRule(AddressOf ValidateStartEnd, _StartDateProperty)
                .AddDependentProperty(_EndDateProperty, _StartDateProperty)
                .AddRule(AddressOf SetStartEndDate, _DateRangeProperty)
            End With
        End Sub

        Private Shared Function ValidateStartEnd(target As T, e As RuleArgs) As Boolean
            ' Equal dates pass. Only a start strictly after the end breaks the rule, for example a
            ' start on the 10th with an end on the 9th.
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Turns a preset DateRange into concrete dates measured back from SystemDate, reached
        ''' through UserDefaultManager. LoadProperty is used because SetProperty would be refused by
        ''' CanWriteProperty while the range is not Custom. LoadProperty also skips rule checks,
        ''' which is why the StartDate rules are run explicitly afterwards. The rule itself always
        ''' returns True.
        ''' </summary>
        Private Shared Function SetStartEndDate(target As T, e As RuleArgs) As Boolean
            ' Custom leaves the dates as the user set them. A preset not listed in the Select also
            ' leaves them unchanged, yet still gets the StartDate check below.
            If Not target.DateRange = DateChoice.Custom Then
                Dim defaults = UserDefaultManager.GetManager()
                Select Case target.DateRange
                    ' AddMonths clamps to the last valid day. For a SystemDate on the 31st of a
                    ' month, LastMonth starts on the 30th when the previous month has 30 days, and
                    ' ends on the 31st.
                    Case DateChoice.LastMonth
                        target.LoadProperty(_StartDateProperty, defaults.CM.SystemDate.AddMonths(-1))
                        target.LoadProperty(_EndDateProperty, defaults.CM.SystemDate)
                    Case DateChoice.LastQuarter
                        target.LoadProperty(_StartDateProperty, defaults.CM.SystemDate.AddMonths(-3))
                        target.LoadProperty(_EndDateProperty, defaults.CM.SystemDate)
                    Case DateChoice.LastYear
                        target.LoadProperty(_StartDateProperty, defaults.CM.SystemDate.AddYears(-1))
                        target.LoadProperty(_EndDateProperty, defaults.CM.SystemDate)
                    Case DateChoice.LastThreeYears
                        target.LoadProperty(_StartDateProperty, defaults.CM.SystemDate.AddYears(-3))
                        target.LoadProperty(_EndDateProperty, defaults.CM.SystemDate)
                End Select
                ' Needed because LoadProperty ran no rules. Rerunning ValidateStartEnd clears or
                ' raises the start/end broken rule for the new dates.
                target.ValidationRules.CheckRules(_StartDateProperty.Name)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Blocks writes to StartDate and EndDate through SetProperty unless DateRange is Custom.
        ''' Every other property defers to the base check. Code that uses LoadProperty, as
        ''' SetStartEndDate does, is not subject to this.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse
               propertyName = _EndDateProperty.Name Then
                If Not DateRange = DateChoice.Custom Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region


#End Region


#Region "Data Access"

        ''' <summary>
        ''' Drops the cached line list, so the next LineList read reloads it for the current Id,
        ''' dates and ObjectType. After changing the date window, callers call this for the new
        ''' window to show.
        ''' </summary>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            Me.LoadProperty(_LineListProperty, Nothing)
        End Sub


        ''' <summary>
        ''' Order matters. Id is loaded first so the later list query uses it. DateRange is loaded
        ''' without rule checks, so the CheckRules call is what runs SetStartEndDate and fills the
        ''' last-month window. InvalidateData then leaves LineList empty, to be fetched on first
        ''' read.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))
            Me.LoadProperty(_IdProperty, criteria.Value)
            Me.LoadProperty(_DateRangeProperty, DateChoice.LastMonth)

            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()
        End Sub

#End Region
    End Class

#Region "EnquiryViewModel"
    ''' <summary>
    ''' Holds one appointment row, read once from the data reader into plain fields and exposed
    ''' read-only.
    ''' </summary>
    <Serializable()>
    Public Class SchedulerEnquiryLineInfo
        Inherits CalvefenReadOnlyBase(Of SchedulerEnquiryLineInfo)
        Implements IEnquiryDetail

#Region "BusinessProperties"
        Private _Id As Integer
        Private _EnquiryType As ObjectType
        Private _AppointmentTypeId As Integer
        Private _AppointmentType As String
        Private _CustomerCode As String
        Private _CustomerName As String
        Private _CustomerId As Integer
        Private _StaffId As Integer
        Private _StaffName As String
        Private _Subject As String
        Private _Location As String
        ''' <summary>
        ''' The UTC pair is the stored value; the local and original pairs below are derived from it
        ''' during the fetch.
        ''' </summary>
        Private _UtcStartDate As Date
        Private _UtcEndDate As Date
        ''' <summary>
        ''' Expressed in the time zone of the machine that ran the fetch.
        ''' </summary>
        Private _LocalStartDate As Date
        Private _LocalEndDate As Date
        ''' <summary>
        ''' Expressed in the appointment's own time zone, named by TimeZoneId.
        ''' </summary>
        Private _OriginalStartDate As Date
        Private _OriginalEndDate As Date
        Private _AllDay As Boolean
        Private _LabelId As Integer
        Private _Notes As String
        Private _PriorityCode As String
        Private _PriorityDescription As String
        Private _PriorityId As Integer
        Private _StatusId As Integer
        Private _TimeZoneId As String
        Private _ServiceRequestId As Integer
        Private _ServiceRequestNumber As String
        Private _ServiceRequestDescription As String
        Private _ServiceRequestIssue As String
        Private _ServiceRequestTypeCode As String
        Private _ServiceRequestTypeDescription As String
        Private _ServiceRequestInvoiceCustomerCode As String
        Private _ServiceRequestInvoiceCustomerDescription As String
        Private _JobCode As String
        Private _JobDescription As String


        Public Overrides ReadOnly Property Id As Integer
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property EnquiryType As ObjectType
            Get
                Return Me._EnquiryType
            End Get
        End Property

        Public ReadOnly Property AppointmentTypeId As Integer
            Get
                Return _AppointmentTypeId
            End Get
        End Property

        Public ReadOnly Property AppointmentType As String
            Get
                Return _AppointmentType
            End Get
        End Property

        Public ReadOnly Property CustomerCode As String
            Get
                Return _CustomerCode
            End Get
        End Property

        Public ReadOnly Property CustomerName As String
            Get
                Return _CustomerName
            End Get
        End Property

        Public ReadOnly Property CustomerId As Integer
            Get
                Return _CustomerId
            End Get
        End Property

        Public ReadOnly Property StaffId As Integer
            Get
                Return _StaffId
            End Get
        End Property

        Public ReadOnly Property StaffName As String
            Get
                Return _StaffName
            End Get
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return _Subject
            End Get
        End Property

        Public ReadOnly Property Location As String
            Get
                Return _Location
            End Get
        End Property

        Public ReadOnly Property UtcStartDate As Date
            Get
                Return _UtcStartDate
            End Get
        End Property

        Public ReadOnly Property UtcEndDate As Date
            Get
                Return _UtcEndDate
            End Get
        End Property

        Public ReadOnly Property LocalStartDate As Date
            Get
                Return _LocalStartDate
            End Get
        End Property

        Public ReadOnly Property LocalEndDate As Date
            Get
                Return _LocalEndDate
            End Get
        End Property

        Public ReadOnly Property OriginalStartDate As Date
            Get
                Return _OriginalStartDate
            End Get
        End Property

        Public ReadOnly Property OriginalEndDate As Date
            Get
                Return _OriginalEndDate
            End Get
        End Property

        Public ReadOnly Property [AllDay] As Boolean
            Get
                Return _AllDay
            End Get
        End Property

        Public ReadOnly Property LabelId As Integer
            Get
                Return _LabelId
            End Get
        End Property

        Public ReadOnly Property Notes As String
            Get
                Return _Notes
            End Get
        End Property

        Public ReadOnly Property PriorityCode As String
            Get
                Return _PriorityCode
            End Get
        End Property

        Public ReadOnly Property PriorityDescription As String
            Get
                Return _PriorityDescription
            End Get
        End Property

        Public ReadOnly Property PriorityId As Integer
            Get
                Return _PriorityId
            End Get
        End Property

        Public ReadOnly Property StatusId As Integer
            Get
                Return _StatusId
            End Get
        End Property

        Public ReadOnly Property TimeZoneId As String
            Get
                Return Me._TimeZoneId
            End Get
        End Property

        Public ReadOnly Property ServiceRequestId As Integer
            Get
                Return _ServiceRequestId
            End Get
        End Property

        Public ReadOnly Property ServiceRequestNumber As String
            Get
                Return _ServiceRequestNumber
            End Get
        End Property

        Public ReadOnly Property ServiceRequestDescription As String
            Get
                Return _ServiceRequestDescription
            End Get
        End Property

        Public ReadOnly Property ServiceRequestIssue As String
            Get
                Return _ServiceRequestIssue
            End Get
        End Property

        Public ReadOnly Property ServiceRequestTypeCode As String
            Get
                Return _ServiceRequestTypeCode
            End Get
        End Property

        Public ReadOnly Property ServiceRequestTypeDescription As String
            Get
                Return _ServiceRequestTypeDescription
            End Get
        End Property

        Public ReadOnly Property ServiceRequestInvoiceCustomerCode As String
            Get
                Return _ServiceRequestInvoiceCustomerCode
            End Get
        End Property

        Public ReadOnly Property ServiceRequestInvoiceCustomerDescription As String
            Get
                Return _ServiceRequestInvoiceCustomerDescription
            End Get
        End Property

        Public ReadOnly Property ParentCode As String
            Get
                ' Picks the parent by AppointmentTypeId. The value 1 takes the job code; any other
                ' value takes the service request number, even when that field is empty.
                If Me.AppointmentTypeId = 1 Then
                    Return _JobCode
                Else
                    Return _ServiceRequestNumber
                End If
            End Get
        End Property

        Public ReadOnly Property ParentDescription As String
            Get
                ' Makes the same choice as ParentCode, but returns the matching description.
                If Me.AppointmentTypeId = 1 Then
                    Return _JobDescription
                Else
                    Return _ServiceRequestDescription
                End If
            End Get
        End Property

        Public ReadOnly Property JobCode As String
            Get
                Return _JobCode
            End Get
        End Property

        Public ReadOnly Property JobDescription As String
            Get
                Return _JobDescription
            End Get
        End Property

#End Region


#Region "IEnquiry Details"

        ''' <summary>
        ''' Only ObjectId and ObjectType carry data in this IEnquiryDetail mapping. Return Nothing
        ''' yields 0 for an Integer member and a null value for a nullable TransactionType. AuditNo
        ''' returns an empty string.
        ''' </summary>
        Private ReadOnly Property IEnquiryLineInfo_LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryLineInfo_TransactionType As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryLineInfo_TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Nothing
            End Get
        End Property


        Private ReadOnly Property IEnquiryLineInfo_AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryLineInfo_AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryLineInfo_ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property IEnquiryLineInfo_ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                ' Always returns SchedulerAppointment, whatever enquiry type the row was loaded
                ' for; _EnquiryType keeps that type separately.
                Return ObjectType.SchedulerAppointment
            End Get
        End Property


        Private ReadOnly Property IEnquiryLineInfo_AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property


        Private ReadOnly Property IEnquiryLineInfo_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryLineInfo_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property
#End Region


#Region " Factory Methods "

        Protected Shared ReadOnly _ObjectTypeProperty As ObjectType

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' DataPortal.FetchChild creates the child and calls Child_Fetch with the same reader and
        ''' type, so the reader must already be positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader, EnquiryObjectType As ObjectType) As SchedulerEnquiryLineInfo
            Return DataPortal.FetchChild(Of SchedulerEnquiryLineInfo)(edr, EnquiryObjectType)
        End Function

        ''' <summary>
        ''' Maps the current reader row into the fields. The time-zone conversions use the UTC
        ''' values and TimeZoneId loaded just before them, so those reads must stay ahead of the
        ''' conversions.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, EnquiryObjectType As ObjectType)
            With edr
                _Id = .GetInteger("AppointmentId")
                _EnquiryType = EnquiryObjectType

                _UtcStartDate = .GetDateTime("UtcStartDate")
                _UtcEndDate = .GetDateTime("UtcEndDate")

                _TimeZoneId = .GetString("TimeZoneId")

                ' ConvertTimeFromUtc treats the reader value as UTC. For example, 14:00 UTC
                ' becomes 15:00 on a server whose zone is one hour ahead at that moment.
                _LocalStartDate = TimeZoneInfo.ConvertTimeFromUtc(Me.UtcStartDate, TimeZoneInfo.Local)
                _LocalEndDate = TimeZoneInfo.ConvertTimeFromUtc(Me.UtcEndDate, TimeZoneInfo.Local)

                ' FindSystemTimeZoneById throws when the stored id names no zone known to the
                ' machine, and the exception ends the whole list fetch.
                _OriginalStartDate = TimeZoneInfo.ConvertTimeFromUtc(Me.UtcStartDate, TimeZoneInfo.FindSystemTimeZoneById(Me.TimeZoneId))
                _OriginalEndDate = TimeZoneInfo.ConvertTimeFromUtc(Me.UtcEndDate, TimeZoneInfo.FindSystemTimeZoneById(Me.TimeZoneId))

                _CustomerId = .GetInteger("CustomerId")
                _CustomerCode = .GetString("CustomerCode")
                _CustomerName = .GetString("CustomerName")

                _ServiceRequestInvoiceCustomerCode = .GetString("ServiceRequestInvoiceCustomerCode")
                _ServiceRequestInvoiceCustomerDescription = .GetString("ServiceRequestInvoiceCustomerDescription")

                _StaffId = .GetInteger("StaffId")

                _Subject = .GetString("Subject")
                _Location = .GetString("Location")

                _AllDay = .GetBoolean("AllDay")
                _LabelId = .GetInteger("LabelId")
                _PriorityId = .GetInteger("PriorityId")
                _PriorityCode = .GetString("PriorityCode")
                _PriorityDescription = .GetString("PriorityDescription")
                _StatusId = .GetInteger("StatusId")
                ' Notes is filled from the Description column, not from a Notes column.
                _Notes = .GetString("Description")
                _StaffName = .GetString("StaffName")
                _ServiceRequestId = .GetInteger("ServiceRequestId")
                _ServiceRequestNumber = .GetString("ServiceRequestNumber")
                _ServiceRequestDescription = .GetString("ServiceRequestDescription")
                ' The request-type fields read the RequestTypeCode and RequestTypeDescription
                ' columns.
                _ServiceRequestTypeCode = .GetString("RequestTypeCode")
                _ServiceRequestTypeDescription = .GetString("RequestTypeDescription")
                _ServiceRequestIssue = .GetString("ServiceRequestIssue")
                _AppointmentType = .GetString("AppointmentType")
                _AppointmentTypeId = .GetInteger("AppointmentTypeId")
                _JobCode = .GetString("JobCode")
                _JobDescription = .GetString("JobDescription")
            End With
        End Sub

#End Region

    End Class
    ''' <summary>
    ''' Read-only collection of appointment rows for one enquiry window, created through GetList.
    ''' </summary>
    <Serializable()>
    Public Class SchedulerEnquiryLineInfoList
        Inherits CalvefenReadOnlyListBase(Of SchedulerEnquiryLineInfoList, SchedulerEnquiryLineInfo)

#Region " Business Methods "


#End Region

#Region " Data Access "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The argument order differs from the criteria constructor, which takes the dates first
        ''' and then the object id and type.
        ''' </summary>
        Friend Shared Function GetList(objectId As Integer, startDate As Date, endDate As Date, ObjectTypeId As ObjectType) As SchedulerEnquiryLineInfoList
            Return DataPortal.Fetch(Of SchedulerEnquiryLineInfoList)(New ProductTransactionViewCriteria(startDate, endDate, objectId, ObjectTypeId))
        End Function

        ''' <summary>
        ''' The read-only flag is lifted so Add can append rows. List-changed events are muted so
        ''' bound views get no notice per row. Both flags are restored after the reader is drained.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As ProductTransactionViewCriteria)
            IsReadOnly = False
            RaiseListChangedEvents = False
            ' The connection manager, the command and the reader are disposed by nested Using
            ' blocks, innermost first.
            Using Mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = Mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[getSchedulerEnquiry]"
                    ' All four parameters are copied from the criteria; how the dates filter rows
                    ' is decided inside the procedure.
                    cmd.Parameters.AddWithValue("@ObjectId", criteria.ObjectId)
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    cmd.Parameters.AddWithValue("@ObjectType", criteria.ObjectTypeId)

                    Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Each row becomes one line in reader order; a result with no rows leaves
                        ' the list empty.
                        While edr.Read
                            Add(SchedulerEnquiryLineInfo.GetObject(edr, criteria.ObjectTypeId))
                        End While
                    End Using
                End Using
            End Using
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

#Region " Criteria "

        ''' <summary>
        ''' Marked Serializable so the data portal can carry it to DataPortal_Fetch; it holds the
        ''' four query values.
        ''' </summary>
        <Serializable()>
        Private Class ProductTransactionViewCriteria
            Inherits CriteriaBase

            Private _startDate As Date
            Private _endDate As Date
            Private _objectId As Integer
            Private _ObjectTypeId As ObjectType

            Public ReadOnly Property StartDate As Date
                Get
                    Return Me._startDate
                End Get
            End Property

            Public ReadOnly Property EndDate As Date
                Get
                    Return Me._endDate
                End Get
            End Property

            Public ReadOnly Property ObjectId As Integer
                Get
                    Return Me._objectId
                End Get
            End Property

            Public ReadOnly Property ObjectTypeId As ObjectType
                Get
                    Return Me._ObjectTypeId
                End Get
            End Property

            ''' <summary>
            ''' Stores the values as given; nothing here checks that the start date comes before the
            ''' end date.
            ''' </summary>
            Public Sub New(startDate As Date, endDate As Date, ObjectId As Integer, ObjectTypeId As ObjectType)
                Me._startDate = startDate
                Me._endDate = endDate
                Me._objectId = ObjectId
                Me._ObjectTypeId = ObjectTypeId
            End Sub

        End Class

#End Region

    End Class
#End Region

End Namespace
