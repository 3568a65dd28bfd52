' A read-only CSLA child object holds one meter's service and billing settings within a service
' model, filled from a single data-reader row. Child_Fetch copies scalar columns into registered
' managed properties and keeps foreign keys in plain integer fields. Related objects such as the
' meter, template, request type, priority, status, area, department and sales control account are
' looked up in DetailInfoCache by those ids on every read. Schedules and the two enforcement flags
' are not stored here but come through the Meter object. Charge breaks are fetched lazily, by this
' object's Id, the first time they are read.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.GeneralLedger

Namespace Service

    ''' <summary>
    ''' Serializable so the object can be copied across the CSLA data portal. NotInheritable with a
    ''' private constructor, so instances come from the data portal through GetObject.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelMeterDetailInfo
        Inherits CalvefenReadOnlyBase(Of ServiceModelMeterDetailInfo)

#Region " Properties "
        ' Generic Info
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Overrides the base Id and is filled from the ServiceModelMeterId column. ChargeBreaks
        ''' uses it as the key for its lazy fetch, so it must be loaded before that property is
        ''' read.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Private, so callers cannot read it. It holds the owning service model id exactly as read
        ''' from the row.
        ''' </summary>
        Private Shared ReadOnly _ServiceModelIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceModelId)
        Private ReadOnly Property ServiceModelId As Integer
            Get
                Return GetProperty(_ServiceModelIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Plain field rather than a registered property: it is set once in Child_Fetch and only
        ''' used as the cache key for Meter.
        ''' </summary>
        Private _MeterId As Integer
        Public ReadOnly Property Meter() As MeterDetailInfo
            Get
                ' No reference is kept, so each read is a fresh cache lookup. Repeated reads
                ' return whatever the cache currently holds for this id.
                Return DetailInfoCache.GetCache.GetObject(Of MeterDetailInfo)(_MeterId)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        ' Service Info
        Public ReadOnly Property ServiceSchedule As ScheduleDetailInfo
            Get
                ' Comes from the meter, not from this row, and does a cache lookup each time. If
                ' the cache returns Nothing for _MeterId, the member access throws a
                ' NullReferenceException.
                Return Meter.ServiceSchedule
            End Get
        End Property

        ''' <summary>
        ''' Nullable: GetNullableEnum leaves it Nothing when ServiceExpiryMethodId is DB null, so
        ''' callers must check HasValue.
        ''' </summary>
        Private Shared ReadOnly _ServiceExpiryMethodProperty As PropertyInfo(Of ExpiryMethod?) = RegisterProperty(Of ExpiryMethod?)(Function(c) c.ServiceExpiryMethod)
        Public ReadOnly Property ServiceExpiryMethod As ExpiryMethod?
            Get
                Return GetProperty(_ServiceExpiryMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nothing when the ServiceMonths column is null, as opposed to zero.
        ''' </summary>
        Private Shared ReadOnly _ServiceMonthsProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(c) c.ServiceMonths)
        Public ReadOnly Property ServiceMonths As Integer?
            Get
                Return GetProperty(_ServiceMonthsProperty)
            End Get
        End Property

        ''' <summary>
        ''' The property spelling differs from its source column ServiceOccurrences, so renaming one
        ''' must not change the string in Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _ServiceOccurencesProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(c) c.ServiceOccurences)
        Public ReadOnly Property ServiceOccurences As Integer?
            Get
                Return GetProperty(_ServiceOccurencesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from the meter, like ServiceSchedule, so it depends on the same cache lookup
        ''' succeeding.
        ''' </summary>
        Public ReadOnly Property ServiceSettingsEnforced As Boolean
            Get
                Return Meter.ServiceSettingsEnforced
            End Get
        End Property

        Private Shared ReadOnly _UseTemplateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseTemplate)
        Public ReadOnly Property UseTemplate As Boolean
            Get
                Return GetProperty(_UseTemplateProperty)
            End Get
        End Property

        ''' <summary>
        ''' Each Id field below is a raw foreign key read with GetInteger. Its matching property
        ''' resolves the full object from DetailInfoCache on every access instead of storing it.
        ''' </summary>
        Private _TemplateId As Integer
        Public ReadOnly Property Template() As RequestTemplateDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of RequestTemplateDetailInfo)(_TemplateId)
            End Get
        End Property

        Private _RequestTypeId As Integer
        Public ReadOnly Property RequestType() As RequestTypeDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of RequestTypeDetailInfo)(_RequestTypeId)
            End Get
        End Property

        Private _PriorityId As Integer
        Public ReadOnly Property Priority() As PriorityDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of PriorityDetailInfo)(_PriorityId)
            End Get
        End Property

        Private _StatusId As Integer
        Public ReadOnly Property Status() As StatusDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of StatusDetailInfo)(_StatusId)
            End Get
        End Property

        Private _AreaId As Integer
        Public ReadOnly Property Area() As AreaDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AreaDetailInfo)(_AreaId)
            End Get
        End Property

        Private _DepartmentId As Integer
        Public ReadOnly Property Department() As DepartmentDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of DepartmentDetailInfo)(_DepartmentId)
            End Get
        End Property

        Private Shared ReadOnly _IssueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Issue)
        Public ReadOnly Property Issue As String
            Get
                Return GetProperty(_IssueProperty)
            End Get
        End Property

        ''' <summary>
        ''' Flag only. The level and message that go with it are separate and may be null
        ''' independently.
        ''' </summary>
        Private Shared ReadOnly _ServiceWarningProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceWarning)
        Public ReadOnly Property ServiceWarning As Boolean
            Get
                Return GetProperty(_ServiceWarningProperty)
            End Get
        End Property

        ''' <summary>
        ''' Nullable decimal from GetNullableDecimal: Nothing when ServiceWarningLevel is DB null.
        ''' </summary>
        Private Shared ReadOnly _ServiceWarningLevelProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.ServiceWarningLevel)
        Public ReadOnly Property ServiceWarningLevel As Decimal?
            Get
                Return GetProperty(_ServiceWarningLevelProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceWarningMessageProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceWarningMessage)
        Public ReadOnly Property ServiceWarningMessage As String
            Get
                Return GetProperty(_ServiceWarningMessageProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceOrderReference)
        Public ReadOnly Property ServiceOrderReference As String
            Get
                Return GetProperty(_ServiceOrderReferenceProperty)
            End Get
        End Property

        ' Billing Info
        Public ReadOnly Property BillingSchedule As ScheduleDetailInfo
            Get
                ' Billing schedule also belongs to the meter, so it changes with the meter's own
                ' settings rather than this row.
                Return Meter.BillingSchedule
            End Get
        End Property

        ''' <summary>
        ''' Loaded from BillingExpiryMethodId the same way as the service expiry method. It is
        ''' Nothing when that column is null.
        ''' </summary>
        Private Shared ReadOnly _BillingExpiryMethodProperty As PropertyInfo(Of ExpiryMethod?) = RegisterProperty(Of ExpiryMethod?)(Function(c) c.BillingExpiryMethod)
        Public ReadOnly Property BillingExpiryMethod As ExpiryMethod?
            Get
                Return GetProperty(_BillingExpiryMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _BillingMonthsProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(c) c.BillingMonths)
        Public ReadOnly Property BillingMonths As Integer?
            Get
                Return GetProperty(_BillingMonthsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Like ServiceOccurences, the property name differs from the BillingOccurrences column it
        ''' is read from.
        ''' </summary>
        Private Shared ReadOnly _BillingOccurencesProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(c) c.BillingOccurences)
        Public ReadOnly Property BillingOccurences As Integer?
            Get
                Return GetProperty(_BillingOccurencesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Taken from the meter on each read, again through the DetailInfoCache lookup behind
        ''' Meter.
        ''' </summary>
        Public ReadOnly Property BillingSettingsEnforced As Boolean
            Get
                Return Meter.BillingSettingsEnforced
            End Get
        End Property

        ''' <summary>
        ''' Non-nullable: GetDecimal is used, so this always holds a Decimal value rather than
        ''' Nothing.
        ''' </summary>
        Private Shared ReadOnly _MinimumChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MinimumCharge)
        Public ReadOnly Property MinimumCharge As Decimal
            Get
                Return GetProperty(_MinimumChargeProperty)
            End Get
        End Property

        Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
        Public ReadOnly Property Charge As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the BillingReportingUnitCost column, not from a column named UnitCost.
        ''' </summary>
        Private Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCost)
        Public ReadOnly Property UnitCost As Decimal
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
        End Property

        Private Shared ReadOnly _ChargeBreaksProperty As PropertyInfo(Of ServiceModelMeterChargeBreakDetailInfoList) = RegisterProperty(Of ServiceModelMeterChargeBreakDetailInfoList)(Function(c) c.ChargeBreaks)
        Public ReadOnly Property ChargeBreaks As ServiceModelMeterChargeBreakDetailInfoList
            Get
                ' FieldExists is False until the first read, so the list is fetched once per
                ' instance by Id. LoadProperty then stores it, and later reads return the same
                ' list without another fetch.
                If Not FieldManager.FieldExists(_ChargeBreaksProperty) Then
                    ' LoadProperty sets the value without running rules or change notification,
                    ' which fits a read-only object.
                    LoadProperty(_ChargeBreaksProperty, ServiceModelMeterChargeBreakDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_ChargeBreaksProperty)
            End Get
        End Property

        Private _SalesControlId As Integer
        ''' <summary>
        ''' Resolves a general-ledger account from the BillingSalesControlId column through the same
        ''' cache pattern as the service lookups.
        ''' </summary>
        Public ReadOnly Property SalesControl() As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AccountDetailInfo)(_SalesControlId)
            End Get
        End Property

        ''' <summary>
        ''' Stored as read from the row. The charge-break list itself comes from ChargeBreaks, which
        ''' does not consult this flag.
        ''' </summary>
        Private Shared ReadOnly _UseMeterChargeBreaksProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMeterChargeBreaks)
        Public ReadOnly Property UseMeterChargeBreaks As Boolean
            Get
                Return GetProperty(_UseMeterChargeBreaksProperty)
            End Get
        End Property

        Private Shared ReadOnly _BillingWarningProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BillingWarning)
        Public ReadOnly Property BillingWarning As Boolean
            Get
                Return GetProperty(_BillingWarningProperty)
            End Get
        End Property

        Private Shared ReadOnly _BillingWarningLevelProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.BillingWarningLevel)
        Public ReadOnly Property BillingWarningLevel As Decimal?
            Get
                Return GetProperty(_BillingWarningLevelProperty)
            End Get
        End Property

        Private Shared ReadOnly _BillingWarningMessageProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BillingWarningMessage)
        Public ReadOnly Property BillingWarningMessage As String
            Get
                Return GetProperty(_BillingWarningMessageProperty)
            End Get
        End Property

        Private Shared ReadOnly _BillingOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BillingOrderReference)
        Public ReadOnly Property BillingOrderReference As String
            Get
                Return GetProperty(_BillingOrderReferenceProperty)
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Private so code outside the class cannot call New, and objects go through the data
        ''' portal factory instead.
        ''' </summary>
        Private Sub New()
            ' Require factory
        End Sub

        ''' <summary>
        ''' Friend, so only code in the same assembly can call it. The reader must already be
        ''' positioned on a row. DataPortal.FetchChild creates the instance in process and calls
        ''' Child_Fetch with dr.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceModelMeterDetailInfo
            Return DataPortal.FetchChild(Of ServiceModelMeterDetailInfo)(dr)
        End Function

        ''' <summary>
        ''' Called by CSLA through reflection when FetchChild runs. It reads every column by name,
        ''' so each column named here must exist in the reader's result set.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                ' The row key column ServiceModelMeterId becomes this object's Id.
                LoadProperty(_IdProperty, .GetInteger("ServiceModelMeterId"))
                LoadProperty(_ServiceModelIdProperty, .GetInteger("ServiceModelId"))
                ' Only the id is kept. The meter object is fetched later through DetailInfoCache
                ' when Meter or a meter-backed property is read.
                _MeterId = .GetInteger("MeterId")
                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                ' Read as a nullable enum, so a null ServiceExpiryMethodId column gives Nothing
                ' instead of a default member.
                LoadProperty(_ServiceExpiryMethodProperty, .GetNullableEnum(Of ExpiryMethod)("ServiceExpiryMethodId"))
                LoadProperty(_ServiceMonthsProperty, .GetNullableInteger("ServiceMonths"))
                LoadProperty(_ServiceOccurencesProperty, .GetNullableInteger("ServiceOccurrences"))

                LoadProperty(_UseTemplateProperty, .GetBoolean("ServiceUseTemplate"))
                ' These ids are read with GetInteger and kept as raw keys for the cache-backed
                ' properties above.
                _TemplateId = .GetInteger("ServiceRequestTemplateId")
                _RequestTypeId = .GetInteger("ServiceRequestTypeId")
                _PriorityId = .GetInteger("ServicePriorityId")
                _StatusId = .GetInteger("ServiceStatusId")
                _AreaId = .GetInteger("ServiceAreaId")
                _DepartmentId = .GetInteger("ServiceDepartmentId")
                LoadProperty(_IssueProperty, .GetString("ServiceIssue"))

                LoadProperty(_ServiceWarningProperty, .GetBoolean("ServiceWarning"))
                LoadProperty(_ServiceWarningLevelProperty, .GetNullableDecimal("ServiceWarningLevel"))
                LoadProperty(_ServiceWarningMessageProperty, .GetString("ServiceWarningMessage"))
                LoadProperty(_ServiceOrderReferenceProperty, .GetString("ServiceOrderReference"))

                LoadProperty(_BillingExpiryMethodProperty, .GetNullableEnum(Of ExpiryMethod)("BillingExpiryMethodId"))
                LoadProperty(_BillingMonthsProperty, .GetNullableInteger("BillingMonths"))
                LoadProperty(_BillingOccurencesProperty, .GetNullableInteger("BillingOccurrences"))

                ' ChargeBreaks is not loaded here. It stays absent until its property is first
                ' read.
                LoadProperty(_MinimumChargeProperty, .GetDecimal("BillingMinimumCharge"))
                ' The reporting unit cost column feeds UnitCost.
                LoadProperty(_UnitCostProperty, .GetDecimal("BillingReportingUnitCost"))
                LoadProperty(_ChargeProperty, .GetDecimal("BillingCharge"))
                ' Kept as a raw key for the SalesControl account lookup.
                _SalesControlId = .GetInteger("BillingSalesControlId")
                LoadProperty(_UseMeterChargeBreaksProperty, .GetBoolean("BillingUseMeterChargeBreaks"))
                LoadProperty(_BillingOrderReferenceProperty, .GetString("BillingOrderReference"))

                LoadProperty(_BillingWarningProperty, .GetBoolean("BillingWarning"))
                ' Null-aware like ServiceWarningLevel: a DB null BillingWarningLevel gives
                ' Nothing.
                LoadProperty(_BillingWarningLevelProperty, .GetNullableDecimal("BillingWarningLevel"))
                LoadProperty(_BillingWarningMessageProperty, .GetString("BillingWarningMessage"))
            End With
        End Sub

#End Region

    End Class
End Namespace
