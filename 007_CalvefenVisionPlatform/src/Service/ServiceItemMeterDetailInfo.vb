' Read-only CSLA object for one link between a service item and a meter: its service and billing
' schedule settings, its meter readings, and a charge calculation built on them. Child_Fetch fills
' it either from a data reader already on a row or, given an id, by querying the expanded view and
' passing that row to the reader overload. Lookups such as the meter, template, priority and sales
' account keep only an integer id and resolve it through DetailInfoCache on each property read.
' CalculateCharge uses the meter's type and direction, the last billing reading and charge breaks
' to price a new reading. The charge breaks come either from the meter or from this object's own
' ChargeBreaks list, which loads on first use.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations.Service
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.GeneralLedger

Namespace Service

    ''' <summary>
    ''' Provides detail about a linked item and its associated Service schedule.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceItemMeterDetailInfo
        Inherits CalvefenReadOnlyBase(Of ServiceItemMeterDetailInfo)

#Region " Property Definitions "

        ''' <summary>
        ''' Holds the ServiceItemMeterId column. It is also the key that ChargeBreaks uses for its
        ''' lazy load, so it must be loaded before that list is read.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Holds the ServiceItemId column for the owning service item. It is private, so callers
        ''' cannot read it through this object.
        ''' </summary>
        Private ReadOnly Property ServiceItemId As Integer
            Get
                Return GetProperty(_ServiceItemIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceItemIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceItemId)

        ''' <summary>
        ''' Code and Description have no stored value of their own; each read goes through Meter,
        ''' and so through a cache lookup on _MeterId.
        ''' </summary>
        Public ReadOnly Property Code As String
            Get
                Return Meter.Code
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return Meter.Description
            End Get
        End Property

        ''' <summary>
        ''' Both flags must be true, so a link marked active on a meter that is itself inactive
        ''' reports False. ServiceItemMeterActive gives the link's own flag alone.
        ''' </summary>
        Public ReadOnly Property Active As Boolean
            Get
                Return ServiceItemMeterActive AndAlso Meter.Active
            End Get
        End Property

        ''' <summary>
        ''' A plain field rather than a registered property, set only by Child_Fetch. Meter looks it
        ''' up in DetailInfoCache on every get, so the object is not held here and each read returns
        ''' whatever the cache holds at that moment.
        ''' </summary>
        Private _MeterId As Integer
        Public ReadOnly Property Meter As MeterDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of MeterDetailInfo)(_MeterId)
            End Get
        End Property

        ''' <summary>
        ''' The link's own IsActive column. Unlike Active, it ignores the meter's state.
        ''' </summary>
        Public ReadOnly Property ServiceItemMeterActive As Boolean
            Get
                Return GetProperty(_ServiceItemMeterActiveProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceItemMeterActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceItemMeterActive)

        ''' <summary>
        ''' The fallback baseline for consumption when LastBillingReading is null. If both are null,
        ''' the baseline becomes 0 through GetValueOrDefault.
        ''' </summary>
        Public ReadOnly Property InitialReading As Nullable(Of Decimal)
            Get
                Return GetProperty(_InitialReadingProperty)
            End Get
        End Property
        Private Shared ReadOnly _InitialReadingProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.InitialReading)

        Public ReadOnly Property InitialReadingDate As Nullable(Of Date)
            Get
                Return GetProperty(_InitialReadingDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _InitialReadingDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.InitialReadingDate)

        ''' <summary>
        ''' The most recent reading of any kind, loaded straight from the row. The charge methods do
        ''' not use it; they measure from LastBillingReading instead.
        ''' </summary>
        Public ReadOnly Property LastReading As Nullable(Of Decimal)
            Get
                Return GetProperty(_LastReadingProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastReadingProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.LastReading)

        Public ReadOnly Property LastReadingDate As Nullable(Of Date)
            Get
                Return GetProperty(_LastReadingDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastReadingDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.LastReadingDate)

        ''' <summary>
        ''' The baseline that charge calculations subtract from or into, so consumption is measured
        ''' since the last billed reading, not since the last reading of any kind.
        ''' </summary>
        Public ReadOnly Property LastBillingReading As Nullable(Of Decimal)
            Get
                Return GetProperty(_LastBillingReadingProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastBillingReadingProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.LastBillingReading)

        Public ReadOnly Property LastBillingReadingDate As Nullable(Of Date)
            Get
                Return GetProperty(_LastBillingReadingDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastBillingReadingDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.LastBillingReadingDate)

        Public ReadOnly Property LastServiceReading As Nullable(Of Decimal)
            Get
                Return GetProperty(_LastServiceReadingProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastServiceReadingProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.LastServiceReading)

        Public ReadOnly Property LastServiceReadingDate As Nullable(Of Date)
            Get
                Return GetProperty(_LastServiceReadingDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastServiceReadingDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.LastServiceReadingDate)

        ''' <summary>
        ''' Taken from the meter, not from this row. Only the start, due, expiry and occurrence
        ''' values below are held per link.
        ''' </summary>
        Public ReadOnly Property ServiceSchedule As ScheduleDetailInfo
            Get
                Return Meter.ServiceSchedule
            End Get
        End Property

        ''' <summary>
        ''' The per-link values for the meter's service schedule, loaded from the ServiceStartDate,
        ''' ServiceNextDueDate, ServiceExpiry* and Service*Occurrences columns.
        ''' </summary>
        Public ReadOnly Property ServiceStartDate As Nullable(Of Date)
            Get
                Return GetProperty(_ServiceStartDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceStartDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.ServiceStartDate)

        ''' <summary>
        ''' Gets a value indicating when the meter is to next be processed.
        ''' </summary>
        Public ReadOnly Property ServiceNextDueOn As Nullable(Of Date)
            Get
                Return GetProperty(_ServiceNextDueOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceNextDueOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.ServiceNextDueOn)

        ''' <summary>
        ''' Gets a value indicating the last date for which work can be scheduled.
        ''' </summary>
        Public ReadOnly Property ServiceExpiryDate As Nullable(Of Date)
            Get
                Return GetProperty(_ServiceExpiryDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceExpiryDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.ServiceExpiryDate)

        Public ReadOnly Property ServiceExpiryMethod As Nullable(Of ExpiryMethod)
            Get
                Return GetProperty(_ServiceExpiryMethodProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceExpiryMethodProperty As PropertyInfo(Of Nullable(Of ExpiryMethod)) = RegisterProperty(Of Nullable(Of ExpiryMethod))(Function(c) c.ServiceExpiryMethod)

        ''' <summary>
        ''' Gets a value indicating the number of work items that will be scheduled.
        ''' </summary>
        Public ReadOnly Property ServiceOccurences As Nullable(Of Integer)
            Get
                Return GetProperty(_ServiceOccurencesProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceOccurencesProperty As PropertyInfo(Of Nullable(Of Integer)) = RegisterProperty(Of Nullable(Of Integer))(Function(c) c.ServiceOccurences)

        ''' <summary>
        ''' Gets a value indicating the remaining number of work items that will be scheduled.
        ''' </summary>
        Public ReadOnly Property ServiceRemainingOccurences As Nullable(Of Integer)
            Get
                Return GetProperty(_ServiceRemainingOccurencesProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceRemainingOccurencesProperty As PropertyInfo(Of Nullable(Of Integer)) = RegisterProperty(Of Nullable(Of Integer))(Function(c) c.ServiceRemainingOccurences)

        ''' <summary>
        ''' Gets a value indicating whether the service setting of the linked meter is configured
        ''' to load/process specific work templates. Applies to periodic, incremental and accumulated meters.
        ''' </summary>
        Public ReadOnly Property ServiceSettingsEnforced As Boolean
            Get
                Return Meter.ServiceSettingsEnforced
            End Get
        End Property

        ''' <summary>
        ''' Gets a value indicating whether this Serice Item Meter should use a Request Template
        ''' when processing for Service. (By default, the associated Meter will use a template,
        ''' but can selectively be disabled for each Site/Item)
        ''' </summary>
        ''' <remarks>
        ''' A check constraint exists against the underlying table to ensure that if Use Template
        ''' is correctly set there will exist a Template Reference. 
        ''' </remarks>
        Public ReadOnly Property UseTemplate As Boolean
            Get
                Return GetProperty(_UseTemplateProperty)
            End Get
        End Property
        Private Shared ReadOnly _UseTemplateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseTemplate)

        ''' <summary>
        ''' Each lookup here is stored only as an integer id from the row, and its property resolves
        ''' that id through DetailInfoCache on every read. The property gets no cached reference of
        ''' its own.
        ''' </summary>
        Private _TemplateId As Integer
        Public ReadOnly Property Template As RequestTemplateDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of RequestTemplateDetailInfo)(_TemplateId)
            End Get
        End Property

        Private _RequestTypeId As Integer
        Public ReadOnly Property RequestType As RequestTypeDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of RequestTypeDetailInfo)(_RequestTypeId)
            End Get
        End Property

        Private _PriorityId As Integer
        Public ReadOnly Property Priority As PriorityDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of PriorityDetailInfo)(_PriorityId)
            End Get
        End Property

        Private _StatusId As Integer
        Public ReadOnly Property Status As StatusDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of StatusDetailInfo)(_StatusId)
            End Get
        End Property

        Private _AreaId As Integer
        Public ReadOnly Property Area As AreaDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of AreaDetailInfo)(_AreaId)
            End Get
        End Property

        Private _DepartmentId As Integer
        Public ReadOnly Property Department As DepartmentDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of DepartmentDetailInfo)(_DepartmentId)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the ServiceIssue column, alongside the request lookups above.
        ''' </summary>
        Public ReadOnly Property Issue As String
            Get
                Return GetProperty(_IssueProperty)
            End Get
        End Property
        Private Shared ReadOnly _IssueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Issue)

        ''' <summary>
        ''' Service warning flag, level and message, loaded as stored. Nothing in this object
        ''' compares the level against a reading.
        ''' </summary>
        Public ReadOnly Property ServiceWarning As Boolean
            Get
                Return GetProperty(_ServiceWarningProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceWarningProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceWarning)

        Public ReadOnly Property ServiceWarningLevel As Nullable(Of Decimal)
            Get
                Return GetProperty(_ServiceWarningLevelProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceWarningLevelProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.ServiceWarningLevel)

        Public ReadOnly Property ServiceWarningMessage As String
            Get
                Return GetProperty(_ServiceWarningMessageProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceWarningMessageProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceWarningMessage)

        ''' <summary>
        ''' Loaded from the ServiceOrderReference column. Its billing counterpart is
        ''' BillingOrderReference further down.
        ''' </summary>
        Public ReadOnly Property ServiceOrderReference As String
            Get
                Return GetProperty(_ServiceOrderReferenceProperty)
            End Get
        End Property
        Private Shared ReadOnly _ServiceOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceOrderReference)

#Region "Billing"

        ''' <summary>
        ''' Gets the billing schedule of the linked meter.
        ''' </summary>
        Public ReadOnly Property BillingSchedule As ScheduleDetailInfo
            Get
                Return Meter.BillingSchedule
            End Get
        End Property

        ''' <summary>
        ''' The per-link billing schedule values, each nullable and loaded from the Billing*
        ''' columns. They mirror the service values above.
        ''' </summary>
        Public ReadOnly Property BillingStartDate As Nullable(Of Date)
            Get
                Return GetProperty(_BillingStartDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _BillingStartDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.BillingStartDate)

        Public ReadOnly Property BillingNextDueOn As Nullable(Of Date)
            Get
                Return GetProperty(_BillingNextDueOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _BillingNextDueOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.BillingNextDueOn)

        Public ReadOnly Property BillingExpiryDate As Nullable(Of Date)
            Get
                Return GetProperty(_BillingExpiryDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _BillingExpiryDateProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.BillingExpiryDate)

        Public ReadOnly Property BillingExpiryMethod As Nullable(Of ExpiryMethod)
            Get
                Return GetProperty(_BillingExpiryMethodProperty)
            End Get
        End Property
        Private Shared ReadOnly _BillingExpiryMethodProperty As PropertyInfo(Of Nullable(Of ExpiryMethod)) = RegisterProperty(Of Nullable(Of ExpiryMethod))(Function(c) c.BillingExpiryMethod)

        Public ReadOnly Property BillingOccurences As Nullable(Of Integer)
            Get
                Return GetProperty(_BillingOccurencesProperty)
            End Get
        End Property
        Private Shared ReadOnly _BillingOccurencesProperty As PropertyInfo(Of Nullable(Of Integer)) = RegisterProperty(Of Nullable(Of Integer))(Function(c) c.BillingOccurences)

        Public ReadOnly Property BillingRemainingOccurences As Nullable(Of Integer)
            Get
                Return GetProperty(_BillingRemainingOccurencesProperty)
            End Get
        End Property
        Private Shared ReadOnly _BillingRemainingOccurencesProperty As PropertyInfo(Of Nullable(Of Integer)) = RegisterProperty(Of Nullable(Of Integer))(Function(c) c.BillingRemainingOccurences)

        ''' <summary>
        ''' Read from the meter. CalculateChargeBreak uses this same meter flag to choose the
        ''' meter's charge breaks over this object's own list.
        ''' </summary>
        Public ReadOnly Property BillingSettingsEnforced As Boolean
            Get
                Return Meter.BillingSettingsEnforced
            End Get
        End Property

        ''' <summary>
        ''' In CalculateCharge this is a floor on the consumption part only; Charge is then added on
        ''' top of whichever is larger.
        ''' </summary>
        Public ReadOnly Property MinimumCharge As Decimal
            Get
                Return GetProperty(_MinimumChargeProperty)
            End Get
        End Property
        Private Shared ReadOnly _MinimumChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MinimumCharge)

        ''' <summary>
        ''' For periodic meters this is the whole charge. For other meters it is a fixed amount
        ''' added to the consumption charge or the minimum.
        ''' </summary>
        Public ReadOnly Property Charge As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)

        ''' <summary>
        ''' Loaded from the BillingReportingUnitCost column. The charge methods here do not read it.
        ''' </summary>
        Public ReadOnly Property UnitCost As Nullable(Of Decimal)
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
        End Property
        Private Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.UnitCost)

        Public ReadOnly Property ChargeBreaks As ServiceItemMeterChargeBreakDetailInfoList
            Get
                ' The first read fetches the list for this Id and stores it with LoadProperty, so
                ' FieldExists is true afterwards and later reads do not query again.
                If Not FieldManager.FieldExists(_ChargeBreaksProperty) Then
                    LoadProperty(_ChargeBreaksProperty, ServiceItemMeterChargeBreakDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_ChargeBreaksProperty)
            End Get
        End Property
        Private Shared ReadOnly _ChargeBreaksProperty As PropertyInfo(Of ServiceItemMeterChargeBreakDetailInfoList) = RegisterProperty(Of ServiceItemMeterChargeBreakDetailInfoList)(Function(c) c.ChargeBreaks)

        ''' <summary>
        ''' Id of the sales control account, resolved as an AccountDetailInfo through the cache on
        ''' each read.
        ''' </summary>
        Private _SalesControlId As Integer
        Public ReadOnly Property SalesControl As AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of AccountDetailInfo)(_SalesControlId)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the BillingUseMeterChargeBreaks column.
        ''' </summary>
        Public ReadOnly Property UseMeterChargeBreaks As Boolean
            Get
                Return GetProperty(_UseMeterChargeBreaksProperty)
            End Get
        End Property
        Private Shared ReadOnly _UseMeterChargeBreaksProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMeterChargeBreaks)

        ''' <summary>
        ''' Billing warning flag, level and message, loaded as stored, like their service
        ''' counterparts.
        ''' </summary>
        Public ReadOnly Property BillingWarning As Boolean
            Get
                Return GetProperty(_BillingWarningProperty)
            End Get
        End Property
        Private Shared ReadOnly _BillingWarningProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BillingWarning)

        Public ReadOnly Property BillingWarningLevel As Nullable(Of Decimal)
            Get
                Return GetProperty(_BillingWarningLevelProperty)
            End Get
        End Property
        Private Shared ReadOnly _BillingWarningLevelProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.BillingWarningLevel)

        Public ReadOnly Property BillingWarningMessage As String
            Get
                Return GetProperty(_BillingWarningMessageProperty)
            End Get
        End Property
        Private Shared ReadOnly _BillingWarningMessageProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BillingWarningMessage)

        Public ReadOnly Property BillingOrderReference As String
            Get
                Return GetProperty(_BillingOrderReferenceProperty)
            End Get
        End Property
        Private Shared ReadOnly _BillingOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BillingOrderReference)
#End Region

#End Region

#Region " Methods "

#Region " Calculation "

        ''' <summary>
        ''' Returns a value indicating the charge should Billing for a given reading.
        ''' </summary>
        ''' <param name="Reading">Provides the new meter reading.</param>
        ''' <returns>A value indicating the charge.</returns>
        Public Function CalculateCharge(Optional Reading As Decimal? = Nothing) As Decimal

            ' Initialise the charge.
            Dim charge As Decimal

            ' Periodic meters charge a flat Charge whatever the reading. For other meters, suppose
            ' the breaks price the consumption at 12.50, MinimumCharge is 20 and Charge is 5; the
            ' result is 20 + 5 = 25. If the breaks give 30, the result is 30 + 5 = 35. The result
            ' is then rounded to the currency's decimals with AwayFromZero, so 2.345 at two places
            ' gives 2.35.
            If Meter.MeterType = MeterType.Periodic Then
                ' For periodic, we simply take the charge value.
                charge = Me.Charge
            Else
                ' Defer to the charge break (for consumption base charges).
                charge = Me.CalculateChargeBreak(Reading)
                ' Process Minimum Charge
                If charge < MinimumCharge Then
                    ' The minimum replaces the consumption amount; it is not added to it. The
                    ' fixed Charge is still added.
                    charge = MinimumCharge + Me.Charge
                Else
                    ' Consumption met the minimum, so the fixed Charge is added to it.
                    charge += Me.Charge
                End If
            End If

            ' Round the charge to the system centric currency decimal places.
            Return Decimal.Round(charge, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero)

        End Function

        ''' <summary>
        ''' Consumption is measured from a baseline, which is LastBillingReading, else
        ''' InitialReading, else 0. Ascending meters use reading minus baseline; others use baseline
        ''' minus reading. For example, an ascending meter with no billing reading, InitialReading
        ''' 1000 and Reading 1250 gives 250. A descending meter with LastBillingReading 500 and
        ''' Reading 420 gives 80.
        ''' </summary>
        Private Function CalculateChargeBreak(Reading As Decimal?) As Decimal
            ' When the meter enforces its billing settings, the meter's charge breaks price the
            ' consumption. Otherwise this object's own ChargeBreaks does, which triggers its lazy
            ' load on first use.
            If Reading IsNot Nothing AndAlso Meter.BillingSettingsEnforced Then
                ' Utilise meters charege breaks
                Return Meter.ChargeBreaks.CalculateCharge(If(Meter.Direction = MeterDirection.Ascending, Reading.Value - If(LastBillingReading, InitialReading.GetValueOrDefault), If(LastBillingReading, InitialReading.GetValueOrDefault) - Reading.Value))
            ElseIf Reading IsNot Nothing Then
                ' Use individual service item meter charge breaks
                Return Me.ChargeBreaks.CalculateCharge(If(Meter.Direction = MeterDirection.Ascending, Reading.Value - If(LastBillingReading, InitialReading.GetValueOrDefault), If(LastBillingReading, InitialReading.GetValueOrDefault) - Reading.Value))
            Else
                ' With no reading there is no consumption. CalculateCharge then raises this 0 to
                ' MinimumCharge whenever the minimum is positive, and adds Charge.
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Returns the per unit charge for a given reading.
        ''' </summary>
        Public Function GetChargeBreakUnitCharge(Reading As Decimal?) As Decimal?
            ' Periodic meters have no per-unit rate, so the result is Nothing rather than 0.
            If Meter.MeterType = Enumerations.Service.MeterType.Periodic Then
                Return Nothing
            Else
                ' Uses the same baseline and direction rule as CalculateChargeBreak, but always
                ' reads this object's own ChargeBreaks list. Reading must have a value here:
                ' calling .Value on an empty Nullable throws InvalidOperationException.
                Return ChargeBreaks.GetChargeBreakUnitCharge(If(Meter.Direction = Enumerations.Service.MeterDirection.Ascending, Reading.Value - If(LastBillingReading, InitialReading.GetValueOrDefault), If(LastBillingReading, InitialReading.GetValueOrDefault) - Reading.Value))
            End If
        End Function

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances come only from the DataPortal factory methods below.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Used when a caller already has a reader on a row. FetchChild passes the reader to the
        ''' Child_Fetch overload that takes an ExtendedSafeDataReader.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As ServiceItemMeterDetailInfo
            Return DataPortal.FetchChild(Of ServiceItemMeterDetailInfo)(edr)
        End Function

        ''' <summary>
        ''' Loads a single link by its id. FetchChild passes the Integer to the Child_Fetch overload
        ''' that runs its own query.
        ''' </summary>
        Friend Shared Function GetObject(serviceItemMeterId As Integer) As ServiceItemMeterDetailInfo
            Return DataPortal.FetchChild(Of ServiceItemMeterDetailInfo)(serviceItemMeterId)
        End Function

        ''' <summary>
        ''' Maps one row to the fields. Column names do not always match the property names:
        ''' ServiceNextDueDate fills ServiceNextDueOn, and ServiceOccurrences fills
        ''' ServiceOccurences. Lookup ids go into plain fields instead of registered properties.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("ServiceItemMeterId"))
                LoadProperty(_ServiceItemIdProperty, .GetInteger("ServiceItemId"))
                ' The meter id must be set, because Code, Description, Active, both schedules and
                ' the charge methods all go through Meter.
                _MeterId = .GetInteger("MeterId")
                LoadProperty(_ServiceItemMeterActiveProperty, .GetBoolean("IsActive"))
                LoadProperty(_ServiceStartDateProperty, .GetNullableDateTime("ServiceStartDate"))
                LoadProperty(_ServiceNextDueOnProperty, .GetNullableDateTime("ServiceNextDueDate"))
                ' The expiry method column holds an id, which is read as a nullable ExpiryMethod
                ' enum value.
                LoadProperty(_ServiceExpiryMethodProperty, .GetNullableEnum(Of Enumerations.ExpiryMethod)("ServiceExpiryMethodId"))
                LoadProperty(_ServiceExpiryDateProperty, .GetNullableDateTime("ServiceExpiryDate"))
                LoadProperty(_ServiceOccurencesProperty, .GetNullableInteger("ServiceOccurrences"))
                LoadProperty(_ServiceRemainingOccurencesProperty, .GetNullableInteger("ServiceRemainingOccurrences"))
                LoadProperty(_UseTemplateProperty, .GetBoolean("ServiceUseTemplate"))
                ' These ids are stored as plain integers and resolved only when their properties
                ' are read.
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

                ' Billing
                LoadProperty(_BillingStartDateProperty, .GetNullableDateTime("BillingStartDate"))
                ' The billing block mirrors the service block above, with separate columns for
                ' each schedule.
                LoadProperty(_BillingNextDueOnProperty, .GetNullableDateTime("BillingNextDueDate"))
                LoadProperty(_BillingExpiryMethodProperty, .GetNullableEnum(Of ExpiryMethod)("BillingExpiryMethodId"))
                LoadProperty(_BillingExpiryDateProperty, .GetNullableDateTime("BillingExpiryDate"))
                LoadProperty(_BillingOccurencesProperty, .GetNullableInteger("BillingOccurrences"))
                LoadProperty(_BillingRemainingOccurencesProperty, .GetNullableInteger("BillingRemainingOccurrences"))
                ' MinimumCharge and Charge are read as non-nullable decimals, which
                ' CalculateCharge compares and adds directly.
                LoadProperty(_MinimumChargeProperty, .GetDecimal("BillingMinimumCharge"))
                LoadProperty(_ChargeProperty, .GetDecimal("BillingCharge"))
                LoadProperty(_UnitCostProperty, .GetNullableDecimal("BillingReportingUnitCost"))
                _SalesControlId = .GetInteger("BillingSalesControlId")
                LoadProperty(_UseMeterChargeBreaksProperty, .GetBoolean("BillingUseMeterChargeBreaks"))
                LoadProperty(_BillingOrderReferenceProperty, .GetString("BillingOrderReference"))
                LoadProperty(_BillingWarningProperty, .GetBoolean("BillingWarning"))
                LoadProperty(_BillingWarningLevelProperty, .GetNullableDecimal("BillingWarningLevel"))
                LoadProperty(_BillingWarningMessageProperty, .GetString("BillingWarningMessage"))

                ' Readings
                LoadProperty(_InitialReadingProperty, .GetNullableDecimal("InitialReading"))
                LoadProperty(_InitialReadingDateProperty, .GetNullableDateTime("InitialReadingDate"))
                LoadProperty(_LastReadingProperty, .GetNullableDecimal("LastReading"))
                LoadProperty(_LastReadingDateProperty, .GetNullableDateTime("LastReadingDate"))
                ' LastBillingReading, with InitialReading above as its fallback, supplies the
                ' baseline for both charge-break calculations.
                LoadProperty(_LastBillingReadingProperty, .GetNullableDecimal("LastBillingReading"))
                LoadProperty(_LastBillingReadingDateProperty, .GetNullableDateTime("LastBillingReadingDate"))
                LoadProperty(_LastServiceReadingProperty, .GetNullableDecimal("LastServiceReading"))
                LoadProperty(_LastServiceReadingDateProperty, .GetNullableDateTime("LastServiceReadingDate"))

            End With
        End Sub

        ''' <summary>
        ''' Runs a query against the platform connection for one row of the expanded view. If no row
        ''' matches, Child_Fetch(edr) is never called, and the object keeps its default values,
        ''' including Id 0.
        ''' </summary>
        Private Sub Child_Fetch(ByVal serviceItemMeterId As Integer)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand()
                    ' The view and column names are fixed strings formatted into the text; only
                    ' the id travels as a parameter.
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * 
                                FROM {0} 
                                WHERE {1} = @ServiceItemMeterId", "[sv].[ServiceItemMeterExpanded]", "ServiceItemMeterId")
                    ' The id is sent as a SQL parameter, not spliced into the command text.
                    cmd.Parameters.AddWithValue("@ServiceItemMeterId", serviceItemMeterId)

                    ' The nested Using blocks dispose the reader, then the command, then the
                    ' connection manager, even if mapping throws.
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Only the first row is read. Because the filter is on ServiceItemMeterId,
                        ' any further rows are ignored.
                        If edr.Read() Then
                            Child_Fetch(edr)
                        End If
                    End Using
                End Using
            End Using
        End Sub

#End Region


    End Class

End Namespace
