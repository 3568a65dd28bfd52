Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data.Constants
Imports Calvefen.Vision.Platform.Core.Enumerations.Service
Imports Calvefen.Vision.Platform.Validation

Namespace Service

    ''' <summary>
    ''' A meter (counter or periodic) read on service items, with its service and billing settings
    ''' and the charge breaks its billing steps through. References to other records are kept as ids.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class Meter
        Inherits CalvefenBusinessBase(Of Meter)

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        <Required(), StringLength(25)>
        Public Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Required(), StringLength(50)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _MeterTypeProperty As PropertyInfo(Of MeterType) = RegisterProperty(Of MeterType)(Function(c) c.MeterType)
        Public Property MeterType As MeterType
            Get
                Return GetProperty(_MeterTypeProperty)
            End Get
            Set(ByVal value As MeterType)
                SetProperty(_MeterTypeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DirectionProperty As PropertyInfo(Of MeterDirection) = RegisterProperty(Of MeterDirection)(Function(c) c.Direction)
        Public Property Direction As MeterDirection
            Get
                Return GetProperty(_DirectionProperty)
            End Get
            Set(ByVal value As MeterDirection)
                SetProperty(_DirectionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _UsageProperty As PropertyInfo(Of MeterUsage) = RegisterProperty(Of MeterUsage)(Function(c) c.Usage)
        Public Property Usage As MeterUsage
            Get
                Return GetProperty(_UsageProperty)
            End Get
            Set(ByVal value As MeterUsage)
                SetProperty(_UsageProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _QuantityMeasureProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QuantityMeasure)
        Public Property QuantityMeasure As String
            Get
                Return GetProperty(_QuantityMeasureProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_QuantityMeasureProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _QuantityPrecisionProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.QuantityPrecision)
        Public Property QuantityPrecision As Integer
            Get
                Return GetProperty(_QuantityPrecisionProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_QuantityPrecisionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ServiceScheduleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceSchedule)
        Public Property ServiceSchedule As Integer
            Get
                Return GetProperty(_ServiceScheduleProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ServiceScheduleProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ServiceSettingsEnforcedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceSettingsEnforced)
        Public Property ServiceSettingsEnforced As Boolean
            Get
                Return GetProperty(_ServiceSettingsEnforcedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ServiceSettingsEnforcedProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _UseTemplateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseTemplate)
        Public Property UseTemplate As Boolean
            Get
                Return GetProperty(_UseTemplateProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_UseTemplateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TemplateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Template)
        Public Property Template As Integer
            Get
                Return GetProperty(_TemplateProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TemplateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _RequestTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RequestType)
        Public Property RequestType As Integer
            Get
                Return GetProperty(_RequestTypeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_RequestTypeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)
        Public Property Priority As Integer
            Get
                Return GetProperty(_PriorityProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PriorityProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Status)
        Public Property Status As Integer
            Get
                Return GetProperty(_StatusProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_StatusProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AreaProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Area)
        Public Property Area As Integer
            Get
                Return GetProperty(_AreaProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AreaProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DepartmentProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Department)
        Public Property Department As Integer
            Get
                Return GetProperty(_DepartmentProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_DepartmentProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IssueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Issue)
        Public Property Issue As String
            Get
                Return GetProperty(_IssueProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_IssueProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BillingScheduleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BillingSchedule)
        Public Property BillingSchedule As Integer
            Get
                Return GetProperty(_BillingScheduleProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_BillingScheduleProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BillingSettingsEnforcedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BillingSettingsEnforced)
        Public Property BillingSettingsEnforced As Boolean
            Get
                Return GetProperty(_BillingSettingsEnforcedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_BillingSettingsEnforcedProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _MinimumChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MinimumCharge)
        Public Property MinimumCharge As Decimal
            Get
                Return GetProperty(_MinimumChargeProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_MinimumChargeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCost)
        Public Property UnitCost As Decimal
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_UnitCostProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
        Public Property Charge As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_ChargeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SalesControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesControl)
        Public Property SalesControl As Integer
            Get
                Return GetProperty(_SalesControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SalesControlProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ChargeBreaksProperty As PropertyInfo(Of MeterChargeBreakList) = RegisterProperty(Of MeterChargeBreakList)(Function(c) c.ChargeBreaks, RelationshipTypes.Child)
        Public ReadOnly Property ChargeBreaks As MeterChargeBreakList
            Get
                Return GetProperty(_ChargeBreaksProperty)
            End Get
        End Property

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs( _
                                                                               _CodeProperty, SV.TABLES.METER.TABLE_NAME, _
                                                                               SV.TABLES.METER.FIELDS.CODE, _
                                                                               SV.TABLES.METER.FIELDS.METER_ID, Nothing), 0)
        End Sub

#End Region

#Region " Data Access "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ActiveProperty, True)
            LoadProperty(_MeterTypeProperty, MeterType.Counter)
            LoadProperty(_DirectionProperty, MeterDirection.Ascending)
            LoadProperty(_UsageProperty, MeterUsage.ServiceAndBilling)
            LoadProperty(_ChargeBreaksProperty, MeterChargeBreakList.NewList())
            MyBase.DataPortal_Create()
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Meter, Integer))
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Id", SV.TABLES.METER.TABLE_NAME, SV.TABLES.METER.FIELDS.METER_ID)
                    cmd.Parameters.AddWithValue("@Id", criteria.Value)
                    Using dr = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not dr.Read Then Throw New Core.Exception.DoesNotExistException(GetType(Meter))
                        LoadProperty(_IdProperty, dr.GetInteger(SV.TABLES.METER.FIELDS.METER_ID))
                        LoadProperty(_CodeProperty, dr.GetString(SV.TABLES.METER.FIELDS.CODE))
                        LoadProperty(_DescriptionProperty, dr.GetString(SV.TABLES.METER.FIELDS.DESCRIPTION))
                        LoadProperty(_MeterTypeProperty, dr.GetEnum(Of MeterType)(SV.TABLES.METER.FIELDS.METER_TYPE_ID))
                        LoadProperty(_DirectionProperty, dr.GetEnum(Of MeterDirection)(SV.TABLES.METER.FIELDS.METER_DIRECTION_ID))
                        LoadProperty(_UsageProperty, dr.GetEnum(Of MeterUsage)(SV.TABLES.METER.FIELDS.METER_USAGE_ID))
                        LoadProperty(_QuantityMeasureProperty, dr.GetString(SV.TABLES.METER.FIELDS.QUANTITY_MEASURE))
                        LoadProperty(_QuantityPrecisionProperty, dr.GetInteger(SV.TABLES.METER.FIELDS.QUANTITY_PRECISION))
                        LoadProperty(_ActiveProperty, dr.GetBoolean(SV.TABLES.METER.FIELDS.IS_ACTIVE))
                        LoadProperty(_ServiceScheduleProperty, dr.GetInteger(SV.TABLES.METER.FIELDS.SERVICE_SCHEDULE_ID))
                        LoadProperty(_ServiceSettingsEnforcedProperty, dr.GetBoolean(SV.TABLES.METER.FIELDS.SERVICE_SETTINGS_ENFORCED))
                        LoadProperty(_UseTemplateProperty, dr.GetBoolean(SV.TABLES.METER.FIELDS.SERVICE_USE_TEMPLATE))
                        LoadProperty(_TemplateProperty, dr.GetInteger(SV.TABLES.METER.FIELDS.SERVICE_REQUEST_TEMPLATE_ID))
                        LoadProperty(_RequestTypeProperty, dr.GetInteger(SV.TABLES.METER.FIELDS.SERVICE_REQUEST_TYPE_ID))
                        LoadProperty(_PriorityProperty, dr.GetInteger(SV.TABLES.METER.FIELDS.SERVICE_PRIORITY_ID))
                        LoadProperty(_StatusProperty, dr.GetInteger(SV.TABLES.METER.FIELDS.SERVICE_STATUS_ID))
                        LoadProperty(_AreaProperty, dr.GetInteger(SV.TABLES.METER.FIELDS.SERVICE_AREA_ID))
                        LoadProperty(_DepartmentProperty, dr.GetInteger(SV.TABLES.METER.FIELDS.SERVICE_DEPARTMENT_ID))
                        LoadProperty(_IssueProperty, dr.GetString(SV.TABLES.METER.FIELDS.SERVICE_ISSUE))
                        LoadProperty(_BillingScheduleProperty, dr.GetInteger(SV.TABLES.METER.FIELDS.BILLING_SCHEDULE_ID))
                        LoadProperty(_BillingSettingsEnforcedProperty, dr.GetBoolean(SV.TABLES.METER.FIELDS.BILLING_SETTINGS_ENFORCED))
                        LoadProperty(_MinimumChargeProperty, dr.GetDecimal(SV.TABLES.METER.FIELDS.BILLING_MINIMUM_CHARGE))
                        LoadProperty(_UnitCostProperty, dr.GetDecimal(SV.TABLES.METER.FIELDS.BILLING_REPORTING_UNIT_COST))
                        LoadProperty(_ChargeProperty, dr.GetDecimal(SV.TABLES.METER.FIELDS.BILLING_CHARGE))
                        LoadProperty(_SalesControlProperty, dr.GetInteger(SV.TABLES.METER.FIELDS.BILLING_SALES_CONTROL_ID))
                        _CreatedBy = dr.GetString(SV.TABLES.METER.FIELDS.CREATED_BY)
                        _CreationDateTime = dr.GetDateTime(SV.TABLES.METER.FIELDS.CREATED_ON)
                        _LastModifiedBy = dr.GetString(SV.TABLES.METER.FIELDS.LAST_MODIFIED_BY)
                        _LastModifiedDateTime = dr.GetDateTime(SV.TABLES.METER.FIELDS.LAST_MODIFIED_ON)
                    End Using
                End Using
            End Using
            LoadProperty(_ChargeBreaksProperty, MeterChargeBreakList.GetList(Id))
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Meter, Integer))
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Core.Enumerations.ApplicationLogAction.Delete)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = SV.STORED_PROCS.DELETE_METER.ROUTINE_NAME
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.DELETE_METER.PARAMETERS.METER_ID, criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The merge procedure adds or changes the row and hands back its id and modification time;
        ''' the charge breaks are saved after it, under the meter's id.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                If Not Me.IsNew AndAlso Not Active Then
                    Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(Meter), Me.Id, True)
                End If

                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = SV.STORED_PROCS.MERGE_METER.ROUTINE_NAME
                    Dim parId = cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.METER_ID, Id)
                    parId.Direction = ParameterDirection.InputOutput
                    Dim parLastModifiedOn = cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.LAST_MODIFIED_ON, Now)
                    parLastModifiedOn.Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.CODE, Code)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.DESCRIPTION, Description)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.METER_TYPE_ID, MeterType)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.METER_DIRECTION_ID, Direction)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.METER_USAGE_ID, Usage)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.QUANTITY_MEASURE, QuantityMeasure)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.QUANTITY_PRECISION, QuantityPrecision)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.IS_ACTIVE, Active)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.SERVICE_SCHEDULE_ID, ServiceSchedule)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.SERVICE_SETTINGS_ENFORCED, ServiceSettingsEnforced)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.SERVICE_USE_TEMPLATE, UseTemplate)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.SERVICE_REQUEST_TEMPLATE_ID, Template)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.SERVICE_REQUEST_TYPE_ID, RequestType)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.SERVICE_PRIORITY_ID, Priority)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.SERVICE_STATUS_ID, Status)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.SERVICE_AREA_ID, Area)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.SERVICE_DEPARTMENT_ID, Department)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.SERVICE_ISSUE, Issue)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.BILLING_SCHEDULE_ID, BillingSchedule)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.BILLING_SETTINGS_ENFORCED, BillingSettingsEnforced)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.BILLING_MINIMUM_CHARGE, MinimumCharge)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.BILLING_REPORTING_UNIT_COST, UnitCost)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.BILLING_CHARGE, Charge)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.BILLING_SALES_CONTROL_ID, SalesControl)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.LAST_MODIFIED_BY, Security.Principal.CurrentPrincipal.UserName)
                    cmd.Parameters.AddWithValue(SV.STORED_PROCS.MERGE_METER.PARAMETERS.APPLICATION_KEY, Core.Data.Database.APPLICATION_KEY)
                    cmd.ExecuteNonQuery()

                    LoadProperty(_IdProperty, CInt(parId.Value))
                    _LastModifiedDateTime = CDate(parLastModifiedOn.Value)
                    _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If
                End Using

                FieldManager.UpdateChildren(Me)
                Admin.ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, Core.Enumerations.ApplicationLogAction.Add, Core.Enumerations.ApplicationLogAction.Edit))
            End Using
        End Sub

#End Region

    End Class

End Namespace
