' Defines an editable business object for a custom scheduler entry, holding its appointment type,
' resource type, display text, icon and sort order, plus three per-type record lists. Rules
' registered in AddBusinessRules keep the staff, job and service request types consistent with the
' resource and appointment types. When the base class reports the OnUpdate rule state, the update
' rules also derive dependent types and reload the matching record list. Data access goes through
' [admin] stored procedures on the platform connection. Insert and update share one merge call,
' which returns the key and then saves the child lists.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation

Namespace Admin.Customisation

    <Serializable()>
    Public Class CustomScheduler
        Inherits CalvefenBusinessBase(Of CustomScheduler)
        Implements ILockableObject

#Region " Properties "

        ''' <summary>
        ''' Read-only through this class. It is set only with LoadProperty: from GetNextId on
        ''' create, from the row on fetch, and from the merge procedure's output parameter on save.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Treated as a set of flags. ValidJobType, ValidServiceRequestType and CanWriteProperty
        ''' test it with HasFlag, so it decides whether JobType and ServiceRequestType may be edited
        ''' and whether they must be set or None.
        ''' </summary>
        Private Shared ReadOnly _AppointmentTypeProperty As PropertyInfo(Of Enumerations.SchedulerAppointmentType) = RegisterProperty(Of Enumerations.SchedulerAppointmentType)(Function(c) c.AppointmentType)
        <Required()>
        Public Property AppointmentType As Enumerations.SchedulerAppointmentType
            Get
                Return GetProperty(_AppointmentTypeProperty)
            End Get
            Set(value As Enumerations.SchedulerAppointmentType)
                SetProperty(_AppointmentTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Has a setter, but CanWriteProperty always refuses this property, so outside code cannot
        ''' change it. Its value comes only from DataPortal_Create, which sets Staff, or from the
        ''' fetched row.
        ''' </summary>
        Private Shared ReadOnly _ResourceTypeProperty As PropertyInfo(Of Enumerations.SchedulerResourceType) = RegisterProperty(Of Enumerations.SchedulerResourceType)(Function(c) c.ResourceType)
        <Required()>
        Public Property ResourceType As Enumerations.SchedulerResourceType
            Get
                Return GetProperty(_ResourceTypeProperty)
            End Get
            Set(value As Enumerations.SchedulerResourceType)
                SetProperty(_ResourceTypeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Required()>
        <StringLength(255)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CaptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Caption)
        <Required()>
        <StringLength(255)>
        Public Property Caption As String
            Get
                Return GetProperty(_CaptionProperty)
            End Get
            Set(value As String)
                SetProperty(_CaptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TooltipProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Tooltip)
        <StringLength(255)>
        Public Property Tooltip As String
            Get
                Return GetProperty(_TooltipProperty)
            End Get
            Set(value As String)
                SetProperty(_TooltipProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortOrder)
        ''' <summary>
        ''' DataPortal_Create starts this at 1 so that a new object meets the positive range rule.
        ''' </summary>
        <Required()>
        <PositiveRange()>
        Public Property SortOrder As Integer
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' May be Nothing when no icon is stored. On fetch, a non-binary column value becomes
        ''' Nothing, and on save Nothing is sent as DBNull.
        ''' </summary>
        Private Shared ReadOnly _IconProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.Icon)
        Public Property Icon As Byte()
            Get
                Return GetProperty(_IconProperty)
            End Get
            Set(value As Byte())
                SetProperty(_IconProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Must be None when ResourceType is None, and must not be None when ResourceType is Staff.
        ''' UpdateResourceType fills it in on update, and each change reloads StaffTypeRecords.
        ''' </summary>
        Private Shared ReadOnly _StaffTypeProperty As PropertyInfo(Of Enumerations.StaffResourceType) = RegisterProperty(Of Enumerations.StaffResourceType)(Function(c) c.StaffType)
        Public Property StaffType As Enumerations.StaffResourceType
            Get
                Return GetProperty(_StaffTypeProperty)
            End Get
            Set(value As Enumerations.StaffResourceType)
                SetProperty(_StaffTypeProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Has no setter. The list is replaced with LoadProperty in DataPortal_Create and
        ''' DataPortal_Fetch, and again in UpdateStaffRequestType whenever StaffType changes. It is
        ''' saved as a child by FieldManager.UpdateChildren in DoInsertUpdate.
        ''' </summary>
        Private Shared ReadOnly _StaffTypeRecordsProperty As PropertyInfo(Of CustomSchedulerStaffResourceTypeRecordList) = RegisterProperty(Of CustomSchedulerStaffResourceTypeRecordList)(Function(c) c.StaffTypeRecords)
        Public ReadOnly Property StaffTypeRecords As CustomSchedulerStaffResourceTypeRecordList
            Get
                Return GetProperty(_StaffTypeRecordsProperty)
            End Get
        End Property

        Private Shared ReadOnly _JobTypeProperty As PropertyInfo(Of Enumerations.JobAppointmentType) = RegisterProperty(Of Enumerations.JobAppointmentType)(Function(c) c.JobType)
        Public Property JobType As Enumerations.JobAppointmentType
            Get
                Return GetProperty(_JobTypeProperty)
            End Get
            Set(value As Enumerations.JobAppointmentType)
                SetProperty(_JobTypeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _JobTypeRecordsProperty As PropertyInfo(Of CustomSchedulerJobAppointmentTypeRecordList) = RegisterProperty(Of CustomSchedulerJobAppointmentTypeRecordList)(Function(c) c.JobTypeRecords)
        Public ReadOnly Property JobTypeRecords As CustomSchedulerJobAppointmentTypeRecordList
            Get
                Return GetProperty(_JobTypeRecordsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceRequestTypeProperty As PropertyInfo(Of Enumerations.ServiceRequestAppointmentType) = RegisterProperty(Of Enumerations.ServiceRequestAppointmentType)(Function(c) c.ServiceRequestType)
        Public Property ServiceRequestType As Enumerations.ServiceRequestAppointmentType
            Get
                Return GetProperty(_ServiceRequestTypeProperty)
            End Get
            Set(value As Enumerations.ServiceRequestAppointmentType)
                SetProperty(_ServiceRequestTypeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ServiceRequestTypeRecordsProperty As PropertyInfo(Of CustomSchedulerServiceRequestAppointmentTypeRecordList) = RegisterProperty(Of CustomSchedulerServiceRequestAppointmentTypeRecordList)(Function(c) c.ServiceRequestTypeRecords)
        Public ReadOnly Property ServiceRequestTypeRecords As CustomSchedulerServiceRequestAppointmentTypeRecordList
            Get
                Return GetProperty(_ServiceRequestTypeRecordsProperty)
            End Get
        End Property


#End Region

#Region " Field Manager "

        ''' <summary>
        ''' Limits edits through the public setters. ResourceType is never writable. JobType and
        ''' ServiceRequestType are writable only while AppointmentType carries the matching flag.
        ''' Rule methods that must clear these values therefore use LoadProperty, which skips this
        ''' check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If (propertyName.Equals(_ResourceTypeProperty.Name)) Then
                Return False
            End If

            If (propertyName.Equals(_JobTypeProperty.Name)) AndAlso Not (AppointmentType.HasFlag(Enumerations.SchedulerAppointmentType.Job)) Then
                Return False
            End If

            If (propertyName.Equals(_ServiceRequestTypeProperty.Name)) AndAlso Not (AppointmentType.HasFlag(Enumerations.SchedulerAppointmentType.ServiceRequest)) Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Lower priority numbers run first. ResourceType and AppointmentType run their update rule
        ''' (0) before their check (1), so derived values are filled in before validation. The three
        ''' dependent types run their check (0) before the list reload (1). Under CSLA's default
        ''' short-circuiting, a failed check then skips the reload.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of CustomScheduler)(AddressOf ValidResourceType, _ResourceTypeProperty, 1)
            ValidationRules.AddRule(Of CustomScheduler)(AddressOf UpdateResourceType, _ResourceTypeProperty, 0)

            ValidationRules.AddRule(Of CustomScheduler)(AddressOf ValidStaffRequestType, _StaffTypeProperty, 0)
            ValidationRules.AddRule(Of CustomScheduler)(AddressOf UpdateStaffRequestType, _StaffTypeProperty, 1)

            ValidationRules.AddRule(Of CustomScheduler)(AddressOf ValidAppointmentType, _AppointmentTypeProperty, 1)
            ValidationRules.AddRule(Of CustomScheduler)(AddressOf UpdateAppointmentType, _AppointmentTypeProperty, 0)

            ValidationRules.AddRule(Of CustomScheduler)(AddressOf ValidJobType, _JobTypeProperty, 0)
            ValidationRules.AddRule(Of CustomScheduler)(AddressOf UpdateJobType, _JobTypeProperty, 1)

            ValidationRules.AddRule(Of CustomScheduler)(AddressOf ValidServiceRequestType, _ServiceRequestTypeProperty, 0)
            ValidationRules.AddRule(Of CustomScheduler)(AddressOf UpdateServiceRequestType, _ServiceRequestTypeProperty, 1)

            ' Checks that no other row of [admin].[CustomScheduler] has the same Description,
            ' using CustomSchedulerId as the key column. Priority 5 places it after all the type
            ' rules.
            ValidationRules.AddRule(
                AddressOf CommonRules.NoDuplicatesAllowed,
                New CommonRules.NoDuplicatesAllowedArgs(_DescriptionProperty, "[admin].[CustomScheduler]", "Description", "CustomSchedulerId"), 5)
        End Sub

        ''' <summary>
        ''' Blocks saving while ResourceType is None. Because this runs at priority 1,
        ''' UpdateResourceType has already adjusted StaffType by the time it runs.
        ''' </summary>
        Private Shared Function ValidResourceType(target As CustomScheduler, e As Csla.Validation.RuleArgs) As Boolean
            If (target.ResourceType = Enumerations.SchedulerResourceType.None) Then
                e.Description = "A valid resource type must be selected"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Outside the OnUpdate state this rule does nothing. None forces StaffType to None. Staff
        ''' turns a StaffType of None into All and keeps any narrower choice, so a new object
        ''' created with Staff and None ends up with All. StaffType is set through its public
        ''' setter, which runs the StaffType rules.
        ''' </summary>
        Private Shared Function UpdateResourceType(target As CustomScheduler, e As Csla.Validation.RuleArgs) As Boolean
            If Not (target.RuleState = Validation.ValidationRuleState.OnUpdate) Then Return True

            If (target.ResourceType = Enumerations.SchedulerResourceType.None) Then
                target.StaffType = Enumerations.StaffResourceType.None
            ElseIf (target.ResourceType = Enumerations.SchedulerResourceType.Staff) Then
                If (target.StaffType = Enumerations.StaffResourceType.None) Then
                    target.StaffType = Enumerations.StaffResourceType.All
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Pairs StaffType with ResourceType: Staff requires a StaffType other than None, and None
        ''' requires None. Any other resource type accepts every StaffType.
        ''' </summary>
        Private Shared Function ValidStaffRequestType(target As CustomScheduler, e As Csla.Validation.RuleArgs) As Boolean
            If (target.ResourceType = Enumerations.SchedulerResourceType.Staff) Then
                If (target.StaffType = Enumerations.StaffResourceType.None) Then
                    e.Description = "A valid staff type must be selected"
                    Return False
                End If
            ElseIf (target.ResourceType = Enumerations.SchedulerResourceType.None) Then
                If (target.StaffType <> Enumerations.StaffResourceType.None) Then
                    e.Description = "Staff type must be none"
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Reloads the staff record list for the current Id and StaffType, but only in the OnUpdate
        ''' state. It then raises a change notification for the list, since LoadProperty does not
        ''' raise one.
        ''' </summary>
        Private Shared Function UpdateStaffRequestType(target As CustomScheduler, e As Csla.Validation.RuleArgs) As Boolean
            If Not (target.RuleState = Validation.ValidationRuleState.OnUpdate) Then Return True

            target.LoadProperty(_StaffTypeRecordsProperty, CustomSchedulerStaffResourceTypeRecordList.GetList(target.Id, target.StaffType))
            target.PropertyHasChanged(_StaffTypeRecordsProperty.Name)

            Return True
        End Function

        ''' <summary>
        ''' Rejects None. A newly created object starts with None, so it stays invalid until an
        ''' appointment type is chosen.
        ''' </summary>
        Private Shared Function ValidAppointmentType(target As CustomScheduler, e As Csla.Validation.RuleArgs) As Boolean
            If (target.AppointmentType = Enumerations.SchedulerAppointmentType.None) Then
                e.Description = "A valid appointment type must be selected"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' On save, derives JobType and ServiceRequestType from AppointmentType. For example, Job
        ''' gives JobType All when it is None and ServiceRequestType None, and All gives All to
        ''' either type that is None. A narrower type chosen earlier is kept. A value that matches
        ''' none of the four branches keeps both current values.
        ''' </summary>
        Private Shared Function UpdateAppointmentType(target As CustomScheduler, e As Csla.Validation.RuleArgs) As Boolean
            If Not (target.RuleState = Validation.ValidationRuleState.OnUpdate) Then Return True

            ' Starts from the current values so that a specific type chosen earlier survives when
            ' AppointmentType still allows it.
            Dim jobAppType As Enumerations.JobAppointmentType = target.JobType
            Dim servReqAppType As Enumerations.ServiceRequestAppointmentType = target.ServiceRequestType

            If (target.AppointmentType = Enumerations.SchedulerAppointmentType.None) Then
                jobAppType = Enumerations.JobAppointmentType.None
                servReqAppType = Enumerations.ServiceRequestAppointmentType.None
            ElseIf (target.AppointmentType = Enumerations.SchedulerAppointmentType.Job) Then
                If (jobAppType = Enumerations.JobAppointmentType.None) Then jobAppType = Enumerations.JobAppointmentType.All
                servReqAppType = Enumerations.ServiceRequestAppointmentType.None
            ElseIf (target.AppointmentType = Enumerations.SchedulerAppointmentType.ServiceRequest) Then
                jobAppType = Enumerations.JobAppointmentType.None
                If (servReqAppType = Enumerations.ServiceRequestAppointmentType.None) Then servReqAppType = Enumerations.ServiceRequestAppointmentType.All
            ElseIf (target.AppointmentType = Enumerations.SchedulerAppointmentType.All) Then
                If (jobAppType = Enumerations.JobAppointmentType.None) Then jobAppType = Enumerations.JobAppointmentType.All
                If (servReqAppType = Enumerations.ServiceRequestAppointmentType.None) Then servReqAppType = Enumerations.ServiceRequestAppointmentType.All
            End If

            ' The value is written only when it differs, which avoids extra rule runs.
            ' LoadProperty is used because the setter would be refused once AppointmentType loses
            ' the Job flag, for example when clearing JobType to None. PropertyHasChanged then
            ' runs ValidJobType and UpdateJobType.
            If (jobAppType <> target.JobType) Then
                target.LoadProperty(_JobTypeProperty, jobAppType)
                target.PropertyHasChanged(_JobTypeProperty.Name)
            End If

            If (servReqAppType <> target.ServiceRequestType) Then
                target.LoadProperty(_ServiceRequestTypeProperty, servReqAppType)
                target.PropertyHasChanged(_ServiceRequestTypeProperty.Name)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Mirrors ValidStaffRequestType for jobs. With the Job flag set, JobType must not be None.
        ''' Without it, JobType must be None. For example, an AppointmentType of ServiceRequest with
        ''' JobType All fails here with "Job type must be none".
        ''' </summary>
        Private Shared Function ValidJobType(target As CustomScheduler, e As Csla.Validation.RuleArgs) As Boolean
            If (target.AppointmentType.HasFlag(Enumerations.SchedulerAppointmentType.Job)) Then
                If (target.JobType = Enumerations.JobAppointmentType.None) Then
                    e.Description = "A valid job type must be selected"
                    Return False
                End If
            Else
                If (target.JobType <> Enumerations.JobAppointmentType.None) Then
                    e.Description = "Job type must be none"
                    Return False
                End If
            End If


            Return True
        End Function

        ''' <summary>
        ''' Replaces the job record list with the list for the current Id and JobType, in the
        ''' OnUpdate state only. It then notifies the change, as LoadProperty does not.
        ''' </summary>
        Private Shared Function UpdateJobType(target As CustomScheduler, e As Csla.Validation.RuleArgs) As Boolean
            If Not (target.RuleState = Validation.ValidationRuleState.OnUpdate) Then Return True

            target.LoadProperty(_JobTypeRecordsProperty, CustomSchedulerJobAppointmentTypeRecordList.GetList(target.Id, target.JobType))
            target.PropertyHasChanged(_JobTypeRecordsProperty.Name)

            Return True
        End Function

        ''' <summary>
        ''' Same rule as ValidJobType, applied to the ServiceRequest flag and ServiceRequestType.
        ''' </summary>
        Private Shared Function ValidServiceRequestType(target As CustomScheduler, e As Csla.Validation.RuleArgs) As Boolean
            If (target.AppointmentType.HasFlag(Enumerations.SchedulerAppointmentType.ServiceRequest)) Then
                If (target.ServiceRequestType = Enumerations.ServiceRequestAppointmentType.None) Then
                    e.Description = "A valid service request type must be selected"
                    Return False
                End If
            Else
                If (target.ServiceRequestType <> Enumerations.ServiceRequestAppointmentType.None) Then
                    e.Description = "Service request type must be none"
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Replaces the service request record list with the list for the current Id and
        ''' ServiceRequestType, in the OnUpdate state only. It then notifies the change.
        ''' </summary>
        Private Shared Function UpdateServiceRequestType(target As CustomScheduler, e As Csla.Validation.RuleArgs) As Boolean
            If Not (target.RuleState = Validation.ValidationRuleState.OnUpdate) Then Return True

            target.LoadProperty(_ServiceRequestTypeRecordsProperty, CustomSchedulerServiceRequestAppointmentTypeRecordList.GetList(target.Id, target.ServiceRequestType))
            target.PropertyHasChanged(_ServiceRequestTypeRecordsProperty.Name)

            Return True
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private constructor. Instances are built by the CSLA data portal, which then runs
        ''' DataPortal_Create or DataPortal_Fetch.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' Sets the defaults with LoadProperty, so no rules or write checks run during setup. The
        ''' Id and each type value are loaded before the record list that depends on them, because
        ''' GetList reads those properties.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_SortOrderProperty, 1)
            LoadProperty(_ActiveProperty, True)

            LoadProperty(_ResourceTypeProperty, Enumerations.SchedulerResourceType.Staff)

            LoadProperty(_StaffTypeProperty, Enumerations.StaffResourceType.None)
            ' Loads the record list for the new Id with StaffType None. Later StaffType changes
            ' replace it through UpdateStaffRequestType.
            LoadProperty(_StaffTypeRecordsProperty, CustomSchedulerStaffResourceTypeRecordList.GetList(Id, StaffType))

            LoadProperty(_AppointmentTypeProperty, Enumerations.SchedulerAppointmentType.None)

            LoadProperty(_JobTypeProperty, Enumerations.JobAppointmentType.None)
            LoadProperty(_JobTypeRecordsProperty, CustomSchedulerJobAppointmentTypeRecordList.GetList(Id, JobType))

            LoadProperty(_ServiceRequestTypeProperty, Enumerations.ServiceRequestAppointmentType.None)
            LoadProperty(_ServiceRequestTypeRecordsProperty, CustomSchedulerServiceRequestAppointmentTypeRecordList.GetList(Id, ServiceRequestType))

            ' The base call runs last, after every field holds a value.
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Reads a single row from [admin].[getCustomScheduler] by key. If the procedure returns no
        ''' row, this throws DoesNotExistException.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of CustomScheduler, Integer))
            Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = mgr.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[admin].[getCustomScheduler]"
                    command.Parameters.AddWithValue("@CustomSchedulerId", criteria.Value)

                    Using dr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)

                        If Not (dr.Read) Then Throw New Core.Exception.DoesNotExistException(GetType(CustomScheduler))

                        LoadProperty(_IdProperty, dr.GetInteger("CustomSchedulerId"))
                        LoadProperty(_AppointmentTypeProperty, dr.GetEnum(Of Enumerations.SchedulerAppointmentType)("AppointmentType"))
                        LoadProperty(_ResourceTypeProperty, dr.GetEnum(Of Enumerations.SchedulerResourceType)("ResourceType"))
                        LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                        LoadProperty(_CaptionProperty, dr.GetString("Caption"))
                        LoadProperty(_TooltipProperty, dr.GetString("Tooltip"))
                        LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
                        LoadProperty(_SortOrderProperty, dr.GetInteger("SortOrder"))
                        ' TryCast returns Nothing for a value that is not a byte array, such as a
                        ' database null, so a missing icon loads as Nothing instead of failing.
                        LoadProperty(_IconProperty, TryCast(dr.GetValue("Icon"), Byte()))

                        LoadProperty(_StaffTypeProperty, dr.GetEnum(Of Enumerations.StaffResourceType)("StaffType"))
                        LoadProperty(_JobTypeProperty, dr.GetEnum(Of Enumerations.JobAppointmentType)("JobType"))
                        LoadProperty(_ServiceRequestTypeProperty, dr.GetEnum(Of Enumerations.ServiceRequestAppointmentType)("ServiceRequestType"))

                        ' Runs after the three type columns are loaded, because each list is
                        ' fetched by Id and by the type just read.
                        LoadProperty(_StaffTypeRecordsProperty, CustomSchedulerStaffResourceTypeRecordList.GetList(Id, StaffType))
                        LoadProperty(_JobTypeRecordsProperty, CustomSchedulerJobAppointmentTypeRecordList.GetList(Id, JobType))
                        LoadProperty(_ServiceRequestTypeRecordsProperty, CustomSchedulerServiceRequestAppointmentTypeRecordList.GetList(Id, ServiceRequestType))
                    End Using

                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Inserts and updates share DoInsertUpdate, because the merge procedure handles both. The
        ''' TransactionScope attribute wraps the merge, the child saves and the log entry in one
        ''' transaction.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' The delete log entry is written before the delete procedure runs, in the same
        ''' transaction, so a failed delete also rolls back the log entry.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of CustomScheduler, Integer))
            Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Enumerations.ApplicationLogAction.Delete)
                Using command As SqlCommand = mgr.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[admin].[deleteCustomScheduler]"
                    command.Parameters.AddWithValue("@CustomSchedulerId", criteria.Value)

                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Sends every scalar field to [admin].[mergeCustomScheduler] and then saves the child
        ''' record lists. The children are saved only after the key comes back, so they receive the
        ''' final Id.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using mgr As Csla.Data.ConnectionManager(Of SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = mgr.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[admin].[mergeCustomScheduler]"

                    ' Input-output parameter. The current Id goes in, and the procedure's value is
                    ' read back after execution, which picks up the key the procedure assigns to a
                    ' new row.
                    Dim pId As SqlParameter = command.Parameters.AddWithValue("@CustomSchedulerId", Id)
                    pId.Direction = ParameterDirection.InputOutput
                    command.Parameters.AddWithValue("@AppointmentType", AppointmentType)
                    command.Parameters.AddWithValue("@ResourceType", ResourceType)
                    command.Parameters.AddWithValue("@Description", Description)
                    command.Parameters.AddWithValue("@Caption", Caption)
                    command.Parameters.AddWithValue("@Tooltip", Tooltip)
                    ' AddWithValue cannot infer a type from DBNull, so the type is set to
                    ' VarBinary explicitly. This lets a Nothing icon be stored as null.
                    command.Parameters.AddWithValue("@Icon", IIf(Icon Is Nothing, DBNull.Value, Icon)).SqlDbType = SqlDbType.VarBinary
                    command.Parameters.AddWithValue("@IsActive", Active)
                    command.Parameters.AddWithValue("@SortOrder", SortOrder)

                    command.Parameters.AddWithValue("@StaffType", StaffType)
                    command.Parameters.AddWithValue("@JobType", JobType)
                    command.Parameters.AddWithValue("@ServiceRequestType", ServiceRequestType)

                    command.ExecuteNonQuery()

                    ' Stores the key returned by the procedure before the children are updated and
                    ' before the log entry, because both of those use Id.
                    LoadProperty(_IdProperty, Convert.ToInt32(pId.Value))
                    ' Saves StaffTypeRecords, JobTypeRecords and ServiceRequestTypeRecords through
                    ' the field manager as children of this object.
                    FieldManager.UpdateChildren(Me)

                    ' IsNew is still true for an insert at this point, because the data portal
                    ' marks the object old only after DataPortal_Insert returns. So new rows log
                    ' Add and existing rows log Update.
                    ApplicationLog.WriteEntry(Id, Me.GetType, If(Me.IsNew, Enumerations.ApplicationLogAction.Add, Enumerations.ApplicationLogAction.Update))
                End Using
            End Using
        End Sub

#End Region

#Region " IlockableObject "

        ''' <summary>
        ''' Private explicit implementations of ILockableObject. They forward to the public
        ''' Description and Id, so the interface reads the same values.
        ''' </summary>
        Private ReadOnly Property Description1 As String Implements ILockableObject.Description
            Get
                Return Description
            End Get
        End Property

        Private ReadOnly Property Id1 As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

#End Region

    End Class

End Namespace
