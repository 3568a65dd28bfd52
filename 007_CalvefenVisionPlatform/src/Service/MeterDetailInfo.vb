' Loads one meter row from the [sv].[Meter] table into a read-only CSLA object, reached by id
' through DataPortal_Fetch or by code through a scalar lookup that first turns the code into an
' id. Plain values go into registered managed properties. Related records (schedules, template,
' request type, priority, status, area, department, sales account) are kept only as integer ids
' and looked up in the shared DetailInfoCache each time their property is read. Charge breaks load
' lazily on the first read of ChargeBreaks, using the already loaded Id. IsValid reports whether
' the fetch found a row at all.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Enumerations.Service
Imports Calvefen.Vision.Platform.GeneralLedger

Namespace Service

    ''' <summary>
    ''' MeterDetailInfo Object Class
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class MeterDetailInfo
        Inherits CalvefenReadOnlyBase(Of MeterDetailInfo)

#Region " Properties "

        ''' <summary>
        ''' Filled from the MeterId column in DataPortal_Fetch. When no row matched, it keeps the
        ''' Integer default of 0, and that 0 is what ChargeBreaks later passes on.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the Meter Id
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Gets the Meter Code
        ''' </summary>
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Gets the Meter description
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _MeterTypeProperty As PropertyInfo(Of MeterType) = RegisterProperty(Of MeterType)(Function(c) c.MeterType)
        ''' <summary>
        ''' Gets the Meter Type
        ''' </summary>
        Public ReadOnly Property MeterType() As MeterType
            Get
                Return GetProperty(_MeterTypeProperty)
            End Get
        End Property


        Private Shared ReadOnly _DirectionProperty As PropertyInfo(Of MeterDirection) = RegisterProperty(Of MeterDirection)(Function(c) c.Direction)
        ''' <summary>
        ''' Gets the Meter Direction
        ''' </summary>
        Public ReadOnly Property Direction() As MeterDirection
            Get
                Return GetProperty(_DirectionProperty)
            End Get
        End Property

        Private Shared ReadOnly _UsageProperty As PropertyInfo(Of MeterUsage) = RegisterProperty(Of MeterUsage)(Function(c) c.Usage)
        ''' <summary>
        ''' Gets the Meter Usage
        ''' </summary>
        Public ReadOnly Property Usage() As MeterUsage
            Get
                Return GetProperty(_UsageProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuantityMeasureProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QuantityMeasure)
        ''' <summary>
        ''' Returns the raw text of the QuantityMeasure column, with no conversion or validation
        ''' applied.
        ''' </summary>
        Public ReadOnly Property QuantityMeasure() As String
            Get
                Return GetProperty(_QuantityMeasureProperty)
            End Get
        End Property

        Private Shared ReadOnly _QuantityPrecisionProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.QuantityPrecision)
        ''' <summary>
        ''' Returns the integer from the QuantityPrecision column exactly as stored; nothing here
        ''' checks its range.
        ''' </summary>
        Public ReadOnly Property QuantityPrecision() As Integer
            Get
                Return GetProperty(_QuantityPrecisionProperty)
            End Get
        End Property


        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        ''' <summary>
        ''' Gets is a meter is Active (available for use)
        ''' </summary>
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' A plain field rather than a managed property. It is set True only when the reader
        ''' returns a row. After a lookup by an unknown id or code it stays False, and every other
        ''' property keeps its default value.
        ''' </summary>
        Private _isValid As Boolean = False
        ''' <summary>
        ''' Gets if the meter exists and is valid or not
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

        ''' <summary>
        ''' Only the id is kept. ServiceSchedule asks DetailInfoCache for the ScheduleDetailInfo on
        ''' every read, so callers get whatever the cache holds at that moment, not a snapshot taken
        ''' at fetch time.
        ''' </summary>
        Private _ServiceScheduleId As Integer
        ''' <summary>
        ''' Gets the Service Schedule associated with a Meter
        ''' </summary>
        Public ReadOnly Property ServiceSchedule() As Common.ScheduleDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of Common.ScheduleDetailInfo)(_ServiceScheduleId)
            End Get
        End Property

        Private Shared ReadOnly _ServiceSettingsEnforcedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceSettingsEnforced)
        ''' <summary>
        ''' Gets if Service Settings are Enforced
        ''' </summary>
        Public ReadOnly Property ServiceSettingsEnforced() As Boolean
            Get
                Return GetProperty(_ServiceSettingsEnforcedProperty)
            End Get
        End Property


        Private Shared ReadOnly _UseTemplateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseTemplate)
        ''' <summary>
        ''' Gets if the Template should be used or the individual settings
        ''' </summary>
        Public ReadOnly Property UseTemplate() As Boolean
            Get
                Return GetProperty(_UseTemplateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Template, RequestType, Priority, Status, Area and Department all work the same way: the
        ''' fetch captures an id from a Service-prefixed column, and each getter resolves it through
        ''' the cache on every read.
        ''' </summary>
        Private _TemplateId As Integer
        ''' <summary>
        ''' Gets the Service Request Template associated with a Meter
        ''' </summary>
        Public ReadOnly Property Template() As Service.RequestTemplateDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of Service.RequestTemplateDetailInfo)(_TemplateId)
            End Get
        End Property

        Private _RequestTypeId As Integer
        ''' <summary>
        ''' Gets the RequestType associated with a Meter
        ''' </summary>
        Public ReadOnly Property RequestType() As Service.RequestTypeDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of Service.RequestTypeDetailInfo)(_RequestTypeId)
            End Get
        End Property

        Private _PriorityId As Integer
        ''' <summary>
        ''' Gets the Priority associated with a Meter
        ''' </summary>
        Public ReadOnly Property Priority() As Common.PriorityDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of Common.PriorityDetailInfo)(_PriorityId)
            End Get
        End Property

        Private _StatusId As Integer
        ''' <summary>
        ''' Gets the Status associated with a Meter
        ''' </summary>
        Public ReadOnly Property Status() As Common.StatusDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of Common.StatusDetailInfo)(_StatusId)
            End Get
        End Property

        Private _AreaId As Integer
        ''' <summary>
        ''' Gets the Area associated with a Meter
        ''' </summary>
        Public ReadOnly Property Area() As AreaDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of AreaDetailInfo)(_AreaId)
            End Get
        End Property

        Private _DepartmentId As Integer
        ''' <summary>
        ''' Gets the Department associated with a Meter
        ''' </summary>
        Public ReadOnly Property Department() As DepartmentDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of DepartmentDetailInfo)(_DepartmentId)
            End Get
        End Property

        Private Shared ReadOnly _IssueProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Issue)
        ''' <summary>
        ''' Gets the Issue associated with a Meter
        ''' </summary>
        Public ReadOnly Property Issue() As String
            Get
                Return GetProperty(_IssueProperty)
            End Get
        End Property

        ''' <summary>
        ''' Resolves to the same ScheduleDetailInfo type as ServiceSchedule. The two differ only in
        ''' the column their id came from: BillingScheduleId versus ServiceScheduleId.
        ''' </summary>
        Private _BillingScheduleId As Integer
        ''' <summary>
        ''' Gets the Billing Schedule associated with a Meter
        ''' </summary>
        Public ReadOnly Property BillingSchedule() As Common.ScheduleDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of Common.ScheduleDetailInfo)(_BillingScheduleId)
            End Get
        End Property

        Private Shared ReadOnly _BillingSettingsEnforcedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BillingSettingsEnforced)
        ''' <summary>
        ''' Gets if Billing Settings are Enforced
        ''' </summary>
        Public ReadOnly Property BillingSettingsEnforced() As Boolean
            Get
                Return GetProperty(_BillingSettingsEnforcedProperty)
            End Get
        End Property

        ''' <summary>
        ''' MinimumCharge, Charge and UnitCost are Decimal values read from BillingMinimumCharge,
        ''' BillingCharge and BillingReportingUnitCost respectively. UnitCost therefore carries the
        ''' reporting unit cost column, not a separate cost field.
        ''' </summary>
        Private Shared ReadOnly _MinimumChargeProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MinimumCharge)
        ''' <summary>
        ''' Gets the Minimum Charge for a Metered Item operation
        ''' </summary>
        Public ReadOnly Property MinimumCharge() As Decimal
            Get
                Return GetProperty(_MinimumChargeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ChargeProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
        ''' <summary>
        ''' Gets the Charge for a Metered Item operation
        ''' </summary>
        Public ReadOnly Property Charge() As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitCostProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCost)
        ''' <summary>
        ''' Gets the Unit Cost for a Metered Item operation
        ''' </summary>
        Public ReadOnly Property UnitCost() As Decimal
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unlike the other managed properties, this one is not filled in DataPortal_Fetch. Its
        ''' getter loads it on demand.
        ''' </summary>
        Private Shared ReadOnly _ChargeBreaksProperty As PropertyInfo(Of MeterChargeBreakDetailInfoList) = RegisterProperty(Of MeterChargeBreakDetailInfoList)(Function(c) c.ChargeBreaks)
        ''' <summary>
        ''' Gets the Charge Breaks for a Meter, if the Meter uses charge breaks.
        ''' </summary>
        Public ReadOnly Property ChargeBreaks() As MeterChargeBreakDetailInfoList
            Get
                ' The FieldExists check makes the load happen once. The first read fetches the
                ' list for Me.Id and stores it with LoadProperty, and later reads return that same
                ' instance. If the meter was not found, Id is 0 and the list is requested for
                ' meter 0.
                If Not FieldManager.FieldExists(_ChargeBreaksProperty) Then
                    LoadProperty(_ChargeBreaksProperty, MeterChargeBreakDetailInfoList.GetList(Me.Id))
                End If
                Return GetProperty(_ChargeBreaksProperty)
            End Get
        End Property

        ''' <summary>
        ''' Uses the id from BillingSalesControlId and looks up the AccountDetailInfo in the cache
        ''' on each read, like the other id-backed properties.
        ''' </summary>
        Private _SalesControlId As Integer
        ''' <summary>
        ''' Gets the Sales Controlling account for the Meter
        ''' </summary>
        Public ReadOnly Property SalesControl() As AccountDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_SalesControlId)
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' True only when Usage is not Service and MeterType is not Periodic. For example, a
        ''' Service-usage meter returns False whatever its type. The check looks only at these two
        ''' enums and never at whether ChargeBreaks actually holds any rows.
        ''' </summary>
        Public Function UsesChargeBreaks() As Boolean
            Return Me.Usage <> Core.Enumerations.Service.MeterUsage.Service AndAlso _
                   Me.MeterType <> Core.Enumerations.Service.MeterType.Periodic
        End Function

#End Region

#Region " Constructors / Factory Methods "

        ''' <summary>
        ''' Private constructor as we want this loaded through the factory method
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Factory Method to retrieve a MeterDetailInfo object based on its Id
        ''' </summary>
        ''' <returns>MeterDetailInfo</returns>
        Public Overloads Shared Function GetObject(ByVal Id As Integer) As MeterDetailInfo
            ' Wrapping the id in SingleCriteria(Of MeterDetailInfo, Integer) is what makes the
            ' data portal route the call to the DataPortal_Fetch overload that takes that criteria
            ' type.
            Return DataPortal.Fetch(Of MeterDetailInfo)(New SingleCriteria(Of MeterDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' Factory method to retrieve a MeterDetailInfo object Identified by Code
        ''' </summary>
        ''' <param name="code"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Shared Function GetObject(ByVal code As String) As MeterDetailInfo
            ' Resolves the code to a MeterId with a parameterised scalar query, then reuses the id
            ' overload. When the query yields no value, GetValueOrDefault turns it into 0, so the
            ' fetch runs for id 0 and normally returns an object whose IsValid is False.
            Return GetObject(Core.Data.ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}" & _
                                                                                    vbCrLf & "                                                    WHERE {2} = @Code", _
                                                                                    "MeterId", _
                                                                                    "[sv].[Meter]", _
                                                                                    "Code"), _
                                                                   "@Code", code) _
                                                                   .GetValueOrDefault(0))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads the Meter object
        ''' </summary>
        ''' <param name="criteria"></param>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of MeterDetailInfo, Integer))
            ' The platform connection comes from the company connection manager. The nested Using
            ' blocks dispose the reader, command and manager in reverse order, even if reading
            ' throws.
            Using pmg = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = pmg.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Table and column names are fixed literals formatted into the text. Only the
                    ' meter id travels as the @Id parameter.
                    cmd.CommandText = String.Format("SELECT * " & vbCrLf & _
                                                    "                              FROM {0} " & vbCrLf & _
                                                    "                              WHERE {1} = @Id", _
                                                    "[sv].[Meter]", _
                                                    "MeterId")
                    cmd.Parameters.AddWithValue("@Id", criteria.Value)

                    Using sdr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        With sdr
                            ' A single Read, so at most the first returned row is used. If none is
                            ' returned, nothing below runs and _isValid stays False.
                            If .Read Then
                                _isValid = True

                                LoadProperty(_IdProperty, .GetInteger("MeterId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                LoadProperty(_QuantityMeasureProperty, .GetString("QuantityMeasure"))
                                LoadProperty(_QuantityPrecisionProperty, .GetInteger("QuantityPrecision"))
                                ' These three columns hold numeric ids, and GetEnum converts them
                                ' to the MeterType, MeterDirection and MeterUsage enumerations
                                ' used by UsesChargeBreaks.
                                LoadProperty(_MeterTypeProperty, .GetEnum(Of MeterType)("MeterTypeId"))
                                LoadProperty(_DirectionProperty, .GetEnum(Of MeterDirection)("MeterDirectionId"))
                                LoadProperty(_UsageProperty, .GetEnum(Of MeterUsage)("MeterUsageId"))

                                ' The service-section ids go into plain fields instead of managed
                                ' properties, which is why their getters go through
                                ' DetailInfoCache rather than GetProperty.
                                _ServiceScheduleId = .GetInteger("ServiceScheduleId")
                                LoadProperty(_ServiceSettingsEnforcedProperty, .GetBoolean("ServiceSettingsEnforced"))
                                LoadProperty(_UseTemplateProperty, .GetBoolean("ServiceUseTemplate"))
                                _TemplateId = .GetInteger("ServiceRequestTemplateId")
                                _RequestTypeId = .GetInteger("ServiceRequestTypeId")
                                _PriorityId = .GetInteger("ServicePriorityId")
                                _StatusId = .GetInteger("ServiceStatusId")
                                _AreaId = .GetInteger("ServiceAreaId")
                                _DepartmentId = .GetInteger("ServiceDepartmentId")
                                LoadProperty(_IssueProperty, .GetString("ServiceIssue"))

                                ' The billing section follows the same split: schedule and
                                ' sales-control ids go into fields for cache lookup, while the
                                ' flag and the amounts go into managed properties.
                                _BillingScheduleId = .GetInteger("BillingScheduleId")
                                LoadProperty(_BillingSettingsEnforcedProperty, .GetBoolean("BillingSettingsEnforced"))
                                LoadProperty(_MinimumChargeProperty, .GetDecimal("BillingMinimumCharge"))
                                LoadProperty(_ChargeProperty, .GetDecimal("BillingCharge"))
                                LoadProperty(_UnitCostProperty, .GetDecimal("BillingReportingUnitCost"))
                                _SalesControlId = .GetInteger("BillingSalesControlId")
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
