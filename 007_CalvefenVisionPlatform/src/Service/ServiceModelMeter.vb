' Represents one meter attached to a service model as a CSLA child object, holding per-meter
' service settings (request defaults, expiry, warnings) and billing settings (charges, sales
' control account, charge breaks). Most descriptive values come from MeterDetails, a cache lookup
' keyed by the Meter id. CanWriteProperty and the rule handlers use that meter's usage, type and
' schedules to decide which fields are editable, required or checked. When Meter changes,
' UpdateMeterRelatedProperties reloads the dependent fields from the meter's defaults and rebuilds
' the meter-level charge break list. Objects come from the data portal through Child_Create or
' Child_Fetch, and insert and update share one merge stored procedure that sends only the
' parameters that apply to the meter's usage.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Enumerations.Service
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports RuleArgs = Csla.Validation.RuleArgs

Namespace Service

    ''' <summary>
    ''' Marked Serializable so the data portal can move instances between tiers. CloneAsNew,
    ''' implemented privately below, is reachable only through the ICloneAsNew interface.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelMeter : Inherits CalvefenGeneralBusinessBase(Of ServiceModelMeter) : Implements ICloneAsNew

#Region " Business Methods "

#Region "Properties"

        ''' <summary>
        ''' Only LoadProperty ever sets this value: GetNextId on create and clone, the
        ''' ServiceModelMeterId column on fetch, and the merge procedure's output after a save.
        ''' NoDuplicatesMetersAllowed relies on it to tell sibling rows apart.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The meter id is the key for every MeterDetails lookup. Setting it fires the three Meter
        ''' rules, and UpdateMeterRelatedProperties overwrites most other fields with the new
        ''' meter's defaults.
        ''' </summary>
        Private Shared ReadOnly _MeterProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Meter)
        <Required()> _
        Public Property Meter() As Integer
            Get
                Return GetProperty(_MeterProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_MeterProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Only counter meters keep a value here. UpdateMeterRelatedProperties sets it to Nothing
        ''' for other meter types and to 0 for counters that have none, and ValidateInitialReading
        ''' rounds it to the meter's quantity precision.
        ''' </summary>
        Private Shared ReadOnly _InitialReadingProperty As PropertyInfo(Of Nullable(Of Decimal)) = _
            RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.InitialReading)
        Public Property InitialReading() As Nullable(Of Decimal)
            Get
                Return GetProperty(_InitialReadingProperty)
            End Get
            Set(ByVal value As Nullable(Of Decimal))
                SetProperty(_InitialReadingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' New and cloned objects start with this set to True.
        ''' </summary>
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Each access does a fresh DetailInfoCache lookup with the current Meter value, so the
        ''' result follows Meter changes immediately. Its IsValid flag is what CanWriteProperty and
        ''' most rules check before they rely on any other detail.
        ''' </summary>
        Public ReadOnly Property MeterDetails() As MeterDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of MeterDetailInfo)(Meter)
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string while the details are invalid. Otherwise the enum member name,
        ''' formatted with "g", is passed through ToFriendlyName for display. Type and Direction
        ''' below use the same pattern on other enums.
        ''' </summary>
        Public ReadOnly Property Usage() As String
            Get
                If Not MeterDetails.IsValid Then
                    Return ""
                End If

                Dim info As MeterDetailInfo = Me.MeterDetails
                Return info.Usage.ToString("g").ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Same invalid-details guard and formatting as Usage, applied to the meter type.
        ''' </summary>
        Public ReadOnly Property Type() As String
            Get
                If Not MeterDetails.IsValid Then
                    Return ""
                End If

                Dim info As MeterDetailInfo = Me.MeterDetails
                Return info.MeterType.ToString("g").ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' Same invalid-details guard and formatting as Usage, applied to the meter direction.
        ''' </summary>
        Public ReadOnly Property Direction() As String
            Get
                If Not MeterDetails.IsValid Then
                    Return ""
                End If

                Dim info As MeterDetailInfo = Me.MeterDetails
                Return info.Direction.ToString("g").ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' This and the following pass-throughs read the cached details without checking IsValid,
        ''' so they return whatever the cache gives for the current Meter value.
        ''' </summary>
        Public ReadOnly Property QuantityMeasure() As String
            Get
                Dim info As MeterDetailInfo = Me.MeterDetails
                Return info.QuantityMeasure
            End Get
        End Property

        Public ReadOnly Property MeterCode() As String
            Get
                Dim info As MeterDetailInfo = Me.MeterDetails
                Return info.Code
            End Get
        End Property

        Public ReadOnly Property MeterDescription() As String
            Get
                Dim info As MeterDetailInfo = Me.MeterDetails
                Return info.Description
            End Get
        End Property

        Public ReadOnly Property MeterActive() As Boolean
            Get
                Dim info As MeterDetailInfo = Me.MeterDetails
                Return info.Active
            End Get
        End Property

        ''' <summary>
        ''' Returns only the id of the meter's service schedule. Throughout the class a value above
        ''' zero means the meter has a schedule: that enables the expiry fields and disables the
        ''' service warning fields.
        ''' </summary>
        Public ReadOnly Property ServiceSchedule() As Integer
            Get
                Dim info As MeterDetailInfo = Me.MeterDetails
                Return info.ServiceSchedule.Id
            End Get
        End Property

        ''' <summary>
        ''' Nothing is treated as Never by CanWriteProperty. When a service schedule is present and
        ''' no method is set, UpdateMeterRelatedProperties defaults this to Never, with months and
        ''' occurrences set to 0.
        ''' </summary>
        Private Shared ReadOnly _ServiceExpiryMethodProperty As PropertyInfo(Of Nullable(Of ExpiryMethod)) = _
            RegisterProperty(Of Nullable(Of ExpiryMethod))(Function(c) c.ServiceExpiryMethod)
        Public Property ServiceExpiryMethod() As Nullable(Of ExpiryMethod)
            Get
                Return GetProperty(_ServiceExpiryMethodProperty)
            End Get
            Set(ByVal value As Nullable(Of ExpiryMethod))
                SetProperty(_ServiceExpiryMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writable only while the service expiry method is ExpiryDate. ValidMonths checks it
        ''' whenever the meter has a service schedule and its usage is not Billing.
        ''' </summary>
        Private Shared ReadOnly _ServiceMonthsProperty As PropertyInfo(Of Nullable(Of Integer)) = _
            RegisterProperty(Of Nullable(Of Integer))(Function(c) c.ServiceMonths)
        Public Property ServiceMonths() As Nullable(Of Integer)
            Get
                Return GetProperty(_ServiceMonthsProperty)
            End Get
            Set(ByVal value As Nullable(Of Integer))
                SetProperty(_ServiceMonthsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writable only while the service expiry method is Occurrences, which is also the only
        ''' case where ValidateOccurences applies the 0 to 100,000 range.
        ''' </summary>
        Private Shared ReadOnly _ServiceOccurencesProperty As PropertyInfo(Of Nullable(Of Integer)) = _
            RegisterProperty(Of Nullable(Of Integer))(Function(c) c.ServiceOccurences)
        Public Property ServiceOccurences() As Nullable(Of Integer)
            Get
                Return GetProperty(_ServiceOccurencesProperty)
            End Get
            Set(ByVal value As Nullable(Of Integer))
                SetProperty(_ServiceOccurencesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' When True, UseTemplate, Template and the six request fields are read-only, skipped by
        ''' their rules and left out of the save parameters.
        ''' </summary>
        Public ReadOnly Property ServiceSettingsEnforced() As Boolean
            Get
                Dim info As MeterDetailInfo = Me.MeterDetails
                Return info.ServiceSettingsEnforced
            End Get
        End Property

        ''' <summary>
        ''' Chooses between two mutually exclusive sets of fields. When True, only Template is used.
        ''' When False, request type, priority, status, area, department and issue are used instead.
        ''' CanWriteProperty, the rules and DoInsertUpdate all branch on this flag.
        ''' </summary>
        Private Shared ReadOnly _UseTemplateProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.UseTemplate)
        Public Property UseTemplate() As Boolean
            Get
                Return GetProperty(_UseTemplateProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_UseTemplateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Zero means no template. ValidateRequestTemplate rejects zero while a template is in use.
        ''' </summary>
        Private Shared ReadOnly _TemplateProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Template)
        Public Property Template() As Integer
            Get
                Return GetProperty(_TemplateProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_TemplateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' RequestType, Priority, Status, Area and Department are ids resolved through
        ''' DetailInfoCache by the matching Details properties. A zero id fails the required check
        ''' for every one of them except Area.
        ''' </summary>
        Private Shared ReadOnly _RequestTypeProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.RequestType)
        Public Property RequestType() As Integer
            Get
                Return GetProperty(_RequestTypeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_RequestTypeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Priority)
        Public Property Priority() As Integer
            Get
                Return GetProperty(_PriorityProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PriorityProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StatusProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Status)
        Public Property Status() As Integer
            Get
                Return GetProperty(_StatusProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_StatusProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AreaProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Area)
        Public Property Area() As Integer
            Get
                Return GetProperty(_AreaProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AreaProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DepartmentProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Department)
        Public Property Department() As Integer
            Get
                Return GetProperty(_DepartmentProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_DepartmentProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Copied from the meter's default on each Meter change. It is saved only when request
        ''' fields are in use rather than a template.
        ''' </summary>
        Private Shared ReadOnly _IssueProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Issue)
        Public Property Issue() As String
            Get
                Return GetProperty(_IssueProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_IssueProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Applies only to counter meters with no service schedule whose usage is not Billing. In
        ''' every other case UpdateMeterRelatedProperties resets it to False, with the level set to
        ''' Nothing and the message emptied.
        ''' </summary>
        Private Shared ReadOnly _ServiceWarningProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.ServiceWarning)
        Public Property ServiceWarning() As Boolean
            Get
                Return GetProperty(_ServiceWarningProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ServiceWarningProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' ValidateWarningLevel rejects a negative level. Nothing passes, because the lifted
        ''' comparisons yield Nothing.
        ''' </summary>
        Private Shared ReadOnly _ServiceWarningLevelProperty As PropertyInfo(Of Nullable(Of Decimal)) = _
            RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.ServiceWarningLevel)
        Public Property ServiceWarningLevel() As Nullable(Of Decimal)
            Get
                Return GetProperty(_ServiceWarningLevelProperty)
            End Get
            Set(ByVal value As Nullable(Of Decimal))
                SetProperty(_ServiceWarningLevelProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ServiceWarningMessageProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.ServiceWarningMessage)
        ''' <summary>
        ''' The StringLength attribute limits the message to 100 characters.
        ''' </summary>
        <StringLength(100)> _
        Public Property ServiceWarningMessage() As String
            Get
                Return GetProperty(_ServiceWarningMessageProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ServiceWarningMessageProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ServiceOrderReferenceProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.ServiceOrderReference)
        ''' <summary>
        ''' Limited to 25 characters. It is cleared whenever the meter's usage is Billing.
        ''' </summary>
        <StringLength(25)> _
        Public Property ServiceOrderReference() As String
            Get
                Return GetProperty(_ServiceOrderReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ServiceOrderReferenceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Returns the full schedule object, whereas ServiceSchedule exposes only its id.
        ''' </summary>
        Public ReadOnly Property ServiceScheduleDetails() As Platform.Common.ScheduleDetailInfo
            Get
                Dim info As MeterDetailInfo = Me.MeterDetails
                Return info.ServiceSchedule
            End Get
        End Property

        ''' <summary>
        ''' Each of these Details properties resolves its id through DetailInfoCache on every
        ''' access, so a changed id is reflected immediately.
        ''' </summary>
        Public ReadOnly Property TemplateDetails() As RequestTemplateDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of RequestTemplateDetailInfo)(Template)
            End Get
        End Property

        Public ReadOnly Property DepartmentDetails() As DepartmentDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of DepartmentDetailInfo)(Department)
            End Get
        End Property

        Public ReadOnly Property RequestTypeDetails() As RequestTypeDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of RequestTypeDetailInfo)(RequestType)
            End Get
        End Property

        Public ReadOnly Property AreaDetails() As AreaDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AreaDetailInfo)(Area)
            End Get
        End Property

        Public ReadOnly Property PriorityDetails() As Platform.Common.PriorityDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Platform.Common.PriorityDetailInfo)(Priority)
            End Get
        End Property

        Public ReadOnly Property StatusDetails() As Platform.Common.StatusDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Platform.Common.StatusDetailInfo)(Status)
            End Get
        End Property

        ''' <summary>
        ''' The billing counterpart of ServiceSchedule: a value above zero enables the billing
        ''' expiry fields and disables the billing warning fields.
        ''' </summary>
        Public ReadOnly Property BillingSchedule() As Integer
            Get
                Dim info As MeterDetailInfo = Me.MeterDetails
                Return info.BillingSchedule.Id
            End Get
        End Property

        ''' <summary>
        ''' Follows the same Nothing-as-Never and defaulting rules as ServiceExpiryMethod, but is
        ''' driven by BillingSchedule and a usage other than Service.
        ''' </summary>
        Private Shared ReadOnly _BillingExpiryMethodProperty As PropertyInfo(Of Nullable(Of ExpiryMethod)) = _
            RegisterProperty(Of Nullable(Of ExpiryMethod))(Function(c) c.BillingExpiryMethod)
        Public Property BillingExpiryMethod() As Nullable(Of ExpiryMethod)
            Get
                Return GetProperty(_BillingExpiryMethodProperty)
            End Get
            Set(ByVal value As Nullable(Of ExpiryMethod))
                SetProperty(_BillingExpiryMethodProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BillingMonthsProperty As PropertyInfo(Of Nullable(Of Integer)) = _
            RegisterProperty(Of Nullable(Of Integer))(Function(c) c.BillingMonths)
        Public Property BillingMonths() As Nullable(Of Integer)
            Get
                Return GetProperty(_BillingMonthsProperty)
            End Get
            Set(ByVal value As Nullable(Of Integer))
                SetProperty(_BillingMonthsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BillingOccurencesProperty As PropertyInfo(Of Nullable(Of Integer)) = _
            RegisterProperty(Of Nullable(Of Integer))(Function(c) c.BillingOccurences)
        Public Property BillingOccurences() As Nullable(Of Integer)
            Get
                Return GetProperty(_BillingOccurencesProperty)
            End Get
            Set(ByVal value As Nullable(Of Integer))
                SetProperty(_BillingOccurencesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' When True, the charge fields, sales control and UseMeterChargeBreaks are read-only,
        ''' skipped by the cost and account rules and omitted on save. ChargeBreaks then returns the
        ''' meter's own list.
        ''' </summary>
        Public ReadOnly Property BillingSettingsEnforced() As Boolean
            Get
                Dim info As MeterDetailInfo = Me.MeterDetails
                Return info.BillingSettingsEnforced
            End Get
        End Property

        ''' <summary>
        ''' Writable only for counter meters whose billing settings are not enforced.
        ''' </summary>
        Private Shared ReadOnly _MinimumChargeProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.MinimumCharge)
        Public Property MinimumCharge() As Decimal
            Get
                Return GetProperty(_MinimumChargeProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounds to the currency's decimal places, with midpoints rounded away from zero.
                ' For example, with 2 decimals 10.125 becomes 10.13 and -10.125 becomes -10.13.
                ' Values loaded through LoadProperty in fetch and in UpdateMeterRelatedProperties
                ' skip this rounding.
                SetProperty(_MinimumChargeProperty, Decimal.Round(value, Platform.Common.UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.Charge)
        ''' <summary>
        ''' Uses the same currency rounding as MinimumCharge. Unlike MinimumCharge and UnitCost, it
        ''' is writable for any meter type.
        ''' </summary>
        Public Property Charge() As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_ChargeProperty, Decimal.Round(value, Platform.Common.UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(Function(c) c.UnitCost)
        Public Property UnitCost() As Decimal
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounds to a fixed 4 decimal places rather than the currency's setting. For
                ' example, 1.23455 becomes 1.2346.
                SetProperty(_UnitCostProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' A plain field, not a managed property, holding the charge breaks built from the meter's
        ''' details. It is rebuilt at fetch and on every Meter change. FieldManager.UpdateChildren
        ''' saves only the managed list, so this list is not written by this object.
        ''' </summary>
        Private meterChargeBreaks As ServiceModelMeterChargeBreakList = ServiceModelMeterChargeBreakList.NewList(True)
        Private Shared ReadOnly _ChargeBreaksProperty As PropertyInfo(Of ServiceModelMeterChargeBreakList) = _
            RegisterProperty(Of ServiceModelMeterChargeBreakList)(Function(c) c.ChargeBreaks)
        ''' <summary>
        ''' Picks the list to show. The meter's list is returned when billing settings are enforced
        ''' or UseMeterChargeBreaks is on; otherwise the model's own list is returned. For example,
        ''' with enforcement off and UseMeterChargeBreaks True, callers see the meter's breaks while
        ''' the model's list is cleared on save.
        ''' </summary>
        Public ReadOnly Property ChargeBreaks() As ServiceModelMeterChargeBreakList
            Get
                If BillingSettingsEnforced OrElse UseMeterChargeBreaks Then
                    Return Me.meterChargeBreaks
                End If

                Return GetProperty(_ChargeBreaksProperty)
            End Get
        End Property

        ''' <summary>
        ''' A general ledger account id, checked by ValidateGeneralLedgerAccount and, when nonzero,
        ''' by ValidateIsProfitAndLossAccountWarning.
        ''' </summary>
        Private Shared ReadOnly _SalesControlProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.SalesControl)
        Public Property SalesControl() As Integer
            Get
                Return GetProperty(_SalesControlProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SalesControlProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _UseMeterChargeBreaksProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.UseMeterChargeBreaks)
        ''' <summary>
        ''' Writable only when the meter uses charge breaks and its billing settings are not
        ''' enforced. UpdateMeterRelatedProperties resets it from the meter's UsesChargeBreaks on
        ''' each Meter change.
        ''' </summary>
        Public Property UseMeterChargeBreaks() As Boolean
            Get
                Return GetProperty(_UseMeterChargeBreaksProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_UseMeterChargeBreaksProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BillingWarningProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.BillingWarning)
        ''' <summary>
        ''' Applies only to counter meters with no billing schedule whose usage is not Service.
        ''' Otherwise it is reset to False, with the level set to Nothing and the message emptied.
        ''' </summary>
        Public Property BillingWarning() As Boolean
            Get
                Return GetProperty(_BillingWarningProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_BillingWarningProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BillingWarningLevelProperty As PropertyInfo(Of Nullable(Of Decimal)) = _
            RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.BillingWarningLevel)
        Public Property BillingWarningLevel() As Nullable(Of Decimal)
            Get
                Return GetProperty(_BillingWarningLevelProperty)
            End Get
            Set(ByVal value As Nullable(Of Decimal))
                SetProperty(_BillingWarningLevelProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BillingWarningMessageProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.BillingWarningMessage)
        <StringLength(100)> _
        Public Property BillingWarningMessage() As String
            Get
                Return GetProperty(_BillingWarningMessageProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BillingWarningMessageProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _BillingOrderReferenceProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.BillingOrderReference)
        ''' <summary>
        ''' Limited to 25 characters. It is cleared whenever the meter's usage is Service.
        ''' </summary>
        <StringLength(25)> _
        Public Property BillingOrderReference() As String
            Get
                Return GetProperty(_BillingOrderReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_BillingOrderReferenceProperty, value)
            End Set
        End Property

        Public ReadOnly Property BillingScheduleDetails() As Platform.Common.ScheduleDetailInfo
            Get
                Dim info As MeterDetailInfo = Me.MeterDetails
                Return info.BillingSchedule
            End Get
        End Property

        Public ReadOnly Property SalesControlAccountDetails() As GeneralLedger.AccountDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(SalesControl)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Marking the object new sends its next save through Child_Insert. The fresh GetNextId
        ''' value keeps it from matching its source in the duplicate check, and the copy is
        ''' reactivated. All other values, including both charge break lists, are kept as they are.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            Me.MarkNew()
            Me.LoadProperty(_IdProperty, GetNextId())
            Me.LoadProperty(_ActiveProperty, True)
        End Sub

#Region "Child Object Event Handlers"
        ''' <summary>
        ''' The base handler runs first. An edit to the charge break list or to one of its items
        ''' then raises a change notice for ChargeBreaks, so listeners bound to this object see it.
        ''' Other children get only the base handling.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If (TypeOf (e.ChildObject) Is ServiceModelMeterChargeBreakList OrElse TypeOf (e.ChildObject) Is ServiceModelMeterChargeBreak) Then
                Me.PropertyHasChanged(_ChargeBreaksProperty.Name)
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Every listed property first requires valid meter details; unlisted ones defer to the
        ''' base class. Service fields also need a usage other than Billing, and billing fields a
        ''' usage other than Service. For example, on a counter meter with Service usage and no
        ''' service schedule, ServiceWarning is writable but ServiceExpiryMethod and Charge are not.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            Select Case propertyName
                Case _InitialReadingProperty.Name
                    ' An initial reading exists only for counter meters.
                    Return (Me.MeterDetails.IsValid AndAlso Me.MeterDetails.MeterType = MeterType.Counter)
                Case _ServiceExpiryMethodProperty.Name
                    Return (Me.MeterDetails.IsValid AndAlso Me.MeterDetails.Usage <> MeterUsage.Billing AndAlso Me.ServiceSchedule > 0)
                Case _ServiceMonthsProperty.Name
                    ' Months needs the ExpiryDate method. A missing method counts as Never, so
                    ' months and occurrences stay locked until a method is chosen.
                    Return (Me.MeterDetails.IsValid AndAlso Me.MeterDetails.Usage <> MeterUsage.Billing AndAlso Me.ServiceSchedule > 0 AndAlso Me.ServiceExpiryMethod.GetValueOrDefault(ExpiryMethod.Never) = ExpiryMethod.ExpiryDate)
                Case _ServiceOccurencesProperty.Name
                    Return (Me.MeterDetails.IsValid AndAlso Me.MeterDetails.Usage <> MeterUsage.Billing AndAlso Me.ServiceSchedule > 0 AndAlso Me.ServiceExpiryMethod.GetValueOrDefault(ExpiryMethod.Never) = ExpiryMethod.Occurrences)
                Case _UseTemplateProperty.Name
                    Return (Me.MeterDetails.IsValid AndAlso Me.MeterDetails.Usage <> MeterUsage.Billing AndAlso Not Me.ServiceSettingsEnforced)
                Case _TemplateProperty.Name
                    ' Template needs UseTemplate, while the next group needs it off, so only one
                    ' of the two sets is ever editable.
                    Return (Me.MeterDetails.IsValid AndAlso Me.MeterDetails.Usage <> MeterUsage.Billing AndAlso Not Me.ServiceSettingsEnforced AndAlso Me.UseTemplate)
                Case _RequestTypeProperty.Name, _PriorityProperty.Name, _DepartmentProperty.Name, _AreaProperty.Name, _IssueProperty.Name, _StatusProperty.Name
                    Return (Me.MeterDetails.IsValid AndAlso Me.MeterDetails.Usage <> MeterUsage.Billing AndAlso Not Me.ServiceSettingsEnforced AndAlso Not Me.UseTemplate)
                Case _ServiceWarningProperty.Name
                    ' Service warnings are offered only to counters without a service schedule.
                    ' The level and message additionally need ServiceWarning switched on.
                    Return (Me.MeterDetails.IsValid AndAlso Me.MeterDetails.Usage <> MeterUsage.Billing AndAlso Me.MeterDetails.MeterType = MeterType.Counter AndAlso Not Me.ServiceSchedule > 0)
                Case _ServiceWarningLevelProperty.Name, _ServiceWarningMessageProperty.Name
                    Return (Me.MeterDetails.IsValid AndAlso Me.MeterDetails.Usage <> MeterUsage.Billing AndAlso Me.MeterDetails.MeterType = MeterType.Counter AndAlso Me.ServiceWarning AndAlso Not Me.ServiceSchedule > 0)
                Case _ServiceOrderReferenceProperty.Name
                    Return (Me.MeterDetails.IsValid AndAlso Not Me.MeterDetails.Usage = MeterUsage.Billing)
                Case _BillingExpiryMethodProperty.Name
                    Return (Me.MeterDetails.IsValid AndAlso Me.MeterDetails.Usage <> MeterUsage.Service AndAlso Me.BillingSchedule > 0)
                Case _BillingMonthsProperty.Name
                    Return (Me.MeterDetails.IsValid AndAlso Me.MeterDetails.Usage <> MeterUsage.Service AndAlso Me.BillingSchedule > 0 AndAlso Me.BillingExpiryMethod.GetValueOrDefault(ExpiryMethod.Never) = ExpiryMethod.ExpiryDate)
                Case _BillingOccurencesProperty.Name
                    Return (Me.MeterDetails.IsValid AndAlso Me.MeterDetails.Usage <> MeterUsage.Service AndAlso Me.BillingSchedule > 0 AndAlso Me.BillingExpiryMethod.GetValueOrDefault(ExpiryMethod.Never) = ExpiryMethod.Occurrences)
                Case _ChargeProperty.Name, _SalesControlProperty.Name
                    ' Charge and SalesControl are open for any meter type. MinimumCharge and
                    ' UnitCost below also require a counter meter.
                    Return (Me.MeterDetails.IsValid AndAlso Not Me.BillingSettingsEnforced AndAlso Me.MeterDetails.Usage <> MeterUsage.Service)
                Case _MinimumChargeProperty.Name, _UnitCostProperty.Name
                    Return (Me.MeterDetails.IsValid AndAlso Not Me.BillingSettingsEnforced AndAlso Me.MeterDetails.Usage <> MeterUsage.Service AndAlso Me.MeterDetails.MeterType = MeterType.Counter)
                Case _BillingWarningProperty.Name
                    Return (Me.MeterDetails.IsValid AndAlso Me.MeterDetails.Usage <> MeterUsage.Service AndAlso Me.MeterDetails.MeterType = MeterType.Counter AndAlso Not Me.BillingSchedule > 0)
                Case _BillingWarningLevelProperty.Name, _BillingWarningMessageProperty.Name
                    Return (Me.MeterDetails.IsValid AndAlso Me.MeterDetails.Usage <> MeterUsage.Service AndAlso Me.MeterDetails.MeterType = MeterType.Counter AndAlso Me.BillingWarning AndAlso Not Me.BillingSchedule > 0)
                Case _BillingOrderReferenceProperty.Name
                    Return (Me.MeterDetails.IsValid AndAlso Not Me.MeterDetails.Usage = MeterUsage.Service)
                Case _UseMeterChargeBreaksProperty.Name
                    ' Depends on the meter itself supporting charge breaks, as well as on its
                    ' billing settings not being enforced.
                    Return (Me.MeterDetails.IsValid AndAlso Not Me.BillingSettingsEnforced AndAlso Me.MeterDetails.UsesChargeBreaks)
                Case Else
                    Return MyBase.CanWriteProperty(propertyName)
            End Select

        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' CSLA runs lower priority values first, so UpdateMeterRelatedProperties at -1
            ' refreshes the dependent fields before ValidMeter at 0 and the duplicate check at 1.
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf CommonRules.ValidMeter, _MeterProperty, 0)
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf NoDuplicatesMetersAllowed, _MeterProperty, 1)
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf UpdateMeterRelatedProperties, _MeterProperty, -1)

            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidateInitialReading, _InitialReadingProperty)

            ' ValidMonths and ValidateOccurences are registered for both the service and billing
            ' properties. Each handler uses e.PropertyName to tell which side it is checking.
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidMonths, _ServiceMonthsProperty)
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidateOccurences, _ServiceOccurencesProperty)
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidateRequestTemplate, _
                                                            _TemplateProperty)
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidatePriority, _
                                                            _PriorityProperty)
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidateRequestType, _
                                                            _RequestTypeProperty)
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidateArea, _
                                                            _AreaProperty)
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidateDepartment, _
                                                            _DepartmentProperty)
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidateStatus, _
                                                            _StatusProperty)

            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidateWarningLevel, _ServiceWarningLevelProperty)

            ' Changing an expiry method re-runs the rules on occurrences and months. For example,
            ' switching to Occurrences validates a count that was entered earlier.
            ValidationRules.AddDependentProperty(_ServiceExpiryMethodProperty, _ServiceOccurencesProperty)
            ValidationRules.AddDependentProperty(_ServiceExpiryMethodProperty, _ServiceMonthsProperty)

            ' UseTemplate decides which set of fields is required, so toggling it re-checks all
            ' six dependents and keeps their broken rules in step.
            ValidationRules.AddDependentProperty(_UseTemplateProperty, _TemplateProperty)
            ValidationRules.AddDependentProperty(_UseTemplateProperty, _PriorityProperty)
            ValidationRules.AddDependentProperty(_UseTemplateProperty, _RequestTypeProperty)
            ValidationRules.AddDependentProperty(_UseTemplateProperty, _AreaProperty)
            ValidationRules.AddDependentProperty(_UseTemplateProperty, _DepartmentProperty)
            ValidationRules.AddDependentProperty(_UseTemplateProperty, _StatusProperty)

            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidMonths, _BillingMonthsProperty)
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidateOccurences, _BillingOccurencesProperty)

            ' SalesControl gets two rules: the account check, and a warning rule that only runs
            ' for a nonzero account.
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidateGeneralLedgerAccount, _SalesControlProperty)
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidateIsProfitAndLossAccountWarning, _SalesControlProperty)
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidateWarningLevel, _BillingWarningLevelProperty)
            ' One handler covers all three money fields and picks its message by property name.
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidateCostCharge, _MinimumChargeProperty)
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidateCostCharge, _UnitCostProperty)
            ValidationRules.AddRule(Of ServiceModelMeter)(AddressOf ValidateCostCharge, _ChargeProperty)

            ValidationRules.AddDependentProperty(_BillingExpiryMethodProperty, _BillingOccurencesProperty)
            ValidationRules.AddDependentProperty(_BillingExpiryMethodProperty, _BillingMonthsProperty)

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The private constructor forces creation through the GetObject factories and the data
        ''' portal.
        ''' </summary>
        Private Sub New()
            MyBase.DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' FetchChild passes the reader, positioned on the current row, to Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceModelMeter
            Return DataPortal.FetchChild(Of ServiceModelMeter)(dr)
        End Function

        ''' <summary>
        ''' CreateChild leads to Child_Create, which assigns a new id.
        ''' </summary>
        Friend Shared Function GetObject() As ServiceModelMeter
            Return DataPortal.CreateChild(Of ServiceModelMeter)()
        End Function

        ''' <summary>
        ''' Defaults are loaded before the base Child_Create runs. The model's own charge break list
        ''' starts empty, and meterChargeBreaks keeps its field initializer until Meter is set.
        ''' </summary>
        Private Sub Child_Create()
            Me.LoadProperty(_IdProperty, GetNextId())
            Me.LoadProperty(_ActiveProperty, True)
            Me.LoadProperty(_ChargeBreaksProperty, ServiceModelMeterChargeBreakList.NewList(False))

            MyBase.Child_Create()

        End Sub
        ''' <summary>
        ''' Field order matters here. Id must be loaded before GetList(Me.Id), and Meter before
        ''' GetMeterList reads MeterDetails. LoadProperty sets each value without running its rules;
        ''' CheckRules at the end validates everything at once.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                Me.LoadProperty(_IdProperty, .GetInteger("ServiceModelMeterId"))
                Me.LoadProperty(_MeterProperty, .GetInteger("MeterId"))
                Me.LoadProperty(_InitialReadingProperty, .GetNullableDecimal("InitialReading"))
                Me.LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                ' A null column gives a Nothing expiry method, which the rest of the class treats
                ' as Never.
                Me.LoadProperty(_ServiceExpiryMethodProperty, .GetNullableEnum(Of ExpiryMethod)("ServiceExpiryMethodId"))
                Me.LoadProperty(_ServiceOccurencesProperty, .GetNullableInteger("ServiceOccurrences"))
                Me.LoadProperty(_ServiceMonthsProperty, .GetNullableInteger("ServiceMonths"))
                Me.LoadProperty(_UseTemplateProperty, .GetBoolean("ServiceUseTemplate"))
                Me.LoadProperty(_TemplateProperty, .GetInteger("ServiceRequestTemplateId"))
                Me.LoadProperty(_RequestTypeProperty, .GetInteger("ServiceRequestTypeId"))
                Me.LoadProperty(_PriorityProperty, .GetInteger("ServicePriorityId"))
                Me.LoadProperty(_StatusProperty, .GetInteger("ServiceStatusId"))
                Me.LoadProperty(_AreaProperty, .GetInteger("ServiceAreaId"))
                Me.LoadProperty(_DepartmentProperty, .GetInteger("ServiceDepartmentId"))
                Me.LoadProperty(_IssueProperty, .GetString("ServiceIssue"))
                Me.LoadProperty(_ServiceWarningProperty, .GetBoolean("ServiceWarning"))
                Me.LoadProperty(_ServiceWarningLevelProperty, .GetNullableDecimal("ServiceWarningLevel"))
                Me.LoadProperty(_ServiceWarningMessageProperty, .GetString("ServiceWarningMessage"))
                Me.LoadProperty(_ServiceOrderReferenceProperty, .GetString("ServiceOrderReference"))
                Me.LoadProperty(_BillingExpiryMethodProperty, .GetNullableEnum(Of ExpiryMethod)("BillingExpiryMethodId"))
                Me.LoadProperty(_BillingOccurencesProperty, .GetNullableInteger("BillingOccurrences"))
                Me.LoadProperty(_BillingMonthsProperty, .GetNullableInteger("BillingMonths"))
                Me.LoadProperty(_MinimumChargeProperty, .GetDecimal("BillingMinimumCharge"))
                Me.LoadProperty(_UnitCostProperty, .GetDecimal("BillingReportingUnitCost"))
                Me.LoadProperty(_ChargeProperty, .GetDecimal("BillingCharge"))
                Me.LoadProperty(_SalesControlProperty, .GetInteger("BillingSalesControlId"))
                Me.LoadProperty(_UseMeterChargeBreaksProperty, .GetBoolean("BillingUseMeterChargeBreaks"))
                Me.LoadProperty(_BillingOrderReferenceProperty, .GetString("BillingOrderReference"))
                Me.LoadProperty(_BillingWarningProperty, .GetBoolean("BillingWarning"))
                Me.LoadProperty(_BillingWarningLevelProperty, .GetNullableDecimal("BillingWarningLevel"))
                Me.LoadProperty(_BillingWarningMessageProperty, .GetString("BillingWarningMessage"))
                ' The model's own charge breaks are looked up by this row's id.
                Me.LoadProperty(_ChargeBreaksProperty, ServiceModelMeterChargeBreakList.GetList(Me.Id))

                Me.meterChargeBreaks = ServiceModelMeterChargeBreakList.GetMeterList(Me.MeterDetails)
                ' Runs the rules with the OnFetch state. NoDuplicatesMetersAllowed and
                ' UpdateMeterRelatedProperties act only under DoNotValidate, so this call does not
                ' overwrite the fetched values with meter defaults.
                Me.CheckRules(ValidationRuleState.OnFetch)
            End With
        End Sub

        ''' <summary>
        ''' Insert and update share one path because the merge procedure takes the current id in and
        ''' returns the stored one.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parentId As Integer)

            DoInsertUpdate(parentId)

        End Sub

        Private Overloads Sub Child_Update(ByVal parentId As Integer)

            DoInsertUpdate(parentId)

        End Sub

        ''' <summary>
        ''' Deletes the row by this object's Id through a stored procedure on a Platform connection
        ''' from the company connection manager.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(ByVal ParentId As Integer)

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[deleteServiceModelMeter]"
                    cmd.Parameters.AddWithValue("@ServiceModelMeterId", Me.ReadProperty(_IdProperty))

                    cmd.ExecuteNonQuery()
                End Using
            End Using

        End Sub

        Private Sub DoInsertUpdate(ByVal ParentId As Integer)

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[mergeServiceModelMeter]"

                    ' The id goes in as the current value and is read back after execution, so a
                    ' new row receives its database id.
                    Dim param = New SqlParameter("@ServiceModelMeterId", SqlDbType.Int)
                    param.Direction = ParameterDirection.InputOutput
                    param.Value = Me.Id

                    ' BypassPropertyChecks lets the getters below return values without CSLA's
                    ' per-property checks while the parameters are built.
                    Using BypassPropertyChecks
                        With cmd
                            .Parameters.Add(param)
                            .Parameters.AddWithValue("@ServiceModelId", ParentId)
                            .Parameters.AddWithValue("@MeterId", Me.Meter)
                            ' Only counters send an initial reading, with Nothing sent as 0.
                            If Me.MeterDetails.MeterType = MeterType.Counter Then
                                .Parameters.AddWithValue("@InitialReading", Me.InitialReading.GetValueOrDefault(0))
                            End If
                            .Parameters.AddWithValue("@IsActive", Me.Active)

                            ' The service block runs only when usage is not Billing. Inside it,
                            ' each field that CanWriteProperty would lock is simply not added as a
                            ' parameter.
                            If Me.MeterDetails.Usage <> MeterUsage.Billing Then
                                If (Me.ServiceSchedule > 0) Then
                                    .Parameters.AddWithValue("@ServiceExpiryMethodId", Me.ServiceExpiryMethod)
                                    .Parameters.AddWithValue("@ServiceMonths", Me.ServiceMonths)
                                    .Parameters.AddWithValue("@ServiceOccurrences", Me.ServiceOccurences)
                                End If

                                ' With enforced settings no request fields are sent. With a
                                ' template, only its id is sent; without one, the six individual
                                ' fields are sent instead.
                                If Not Me.ServiceSettingsEnforced Then
                                    .Parameters.AddWithValue("@ServiceUseTemplate", Me.UseTemplate)
                                    If Me.UseTemplate Then
                                        .Parameters.AddWithValue("@ServiceRequestTemplateId", Me.Template)
                                    Else
                                        .Parameters.AddWithValue("@ServiceRequestTypeId", Me.RequestType)
                                        .Parameters.AddWithValue("@ServicePriorityId", Me.Priority)
                                        .Parameters.AddWithValue("@ServiceStatusId", Me.Status)
                                        .Parameters.AddWithValue("@ServiceAreaId", Me.Area)
                                        .Parameters.AddWithValue("@ServiceDepartmentId", Me.Department)
                                        .Parameters.AddWithValue("@ServiceIssue", Me.Issue)
                                    End If
                                End If

                                ' The warning fields are sent only for counters with no service
                                ' schedule, matching when they can be edited.
                                If Me.MeterDetails.MeterType = MeterType.Counter _
                                    AndAlso Not (Me.ServiceSchedule > 0) Then
                                    .Parameters.AddWithValue("@ServiceWarning", Me.ServiceWarning)
                                    .Parameters.AddWithValue("@ServiceWarningLevel", Me.ServiceWarningLevel)
                                    .Parameters.AddWithValue("@ServiceWarningMessage", Me.ServiceWarningMessage)
                                End If

                                .Parameters.AddWithValue("@ServiceOrderReference", Me.ServiceOrderReference)
                            End If

                            ' The billing block mirrors the service block, but runs for any usage
                            ' other than Service.
                            If Not Me.MeterDetails.Usage = MeterUsage.Service Then
                                If (Me.BillingSchedule > 0) Then
                                    .Parameters.AddWithValue("@BillingExpiryMethodId", Me.BillingExpiryMethod)
                                    .Parameters.AddWithValue("@BillingMonths", Me.BillingMonths)
                                    .Parameters.AddWithValue("@BillingOccurrences", Me.BillingOccurences)
                                End If

                                If Not Me.BillingSettingsEnforced Then
                                    .Parameters.AddWithValue("@BillingMinimumCharge", Me.MinimumCharge)
                                    .Parameters.AddWithValue("@BillingReportingUnitCost", Me.UnitCost)
                                    .Parameters.AddWithValue("@BillingCharge", Me.Charge)
                                    .Parameters.AddWithValue("@BillingUseMeterChargeBreaks", Me.UseMeterChargeBreaks)
                                    .Parameters.AddWithValue("@BillingSalesControlId", Me.SalesControl)

                                    ' When the meter's breaks are used, the model's own list is
                                    ' emptied so that the UpdateChildren call below saves it
                                    ' without them.
                                    If Me.UseMeterChargeBreaks Then
                                        Me.GetProperty(_ChargeBreaksProperty).Clear()
                                    End If
                                End If

                                If Me.MeterDetails.MeterType = MeterType.Counter _
                                    AndAlso Not (Me.BillingSchedule > 0) Then
                                    .Parameters.AddWithValue("@BillingWarning", Me.BillingWarning)
                                    .Parameters.AddWithValue("@BillingWarningLevel", Me.BillingWarningLevel)
                                    .Parameters.AddWithValue("@BillingWarningMessage", Me.BillingWarningMessage)
                                End If

                                .Parameters.AddWithValue("@BillingOrderReference", Me.BillingOrderReference)
                            End If

                            .ExecuteNonQuery()

                            ' The returned id is loaded before UpdateChildren, so children saved
                            ' next see the stored id rather than the value held before the save.
                            Me.LoadProperty(_IdProperty, Convert.ToInt32(param.Value))

                            FieldManager.UpdateChildren(Me)

                        End With
                    End Using
                End Using
            End Using

        End Sub

#End Region

#Region "Rule Handlers"

        ''' <summary>
        ''' Acts only while RuleState is DoNotValidate. It compares Meter against every row in the
        ''' parent list, and the object finds itself there but is skipped by its own Id. For
        ''' example, rows with Id 5 and Id 6 both on Meter 7 each fail. With no parent the rule
        ''' passes; the parent must be a ServiceModelMeterList, or CType throws.
        ''' </summary>
        Private Shared Function NoDuplicatesMetersAllowed(ByVal target As ServiceModelMeter, ByVal e As RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.DoNotValidate Then Return True

            If Not target.Parent Is Nothing Then

                Dim siblings = CType(target.Parent, ServiceModelMeterList)
                For Each item In siblings

                    If target.Meter = item.Meter AndAlso target.Id <> item.Id Then
                        e.Description = "Duplicate meters are not allowed"
                        Return False
                    End If

                Next

            End If

            Return True

        End Function

        ''' <summary>
        ''' Always returns True. Its job is to reset dependent fields for the new meter through
        ''' LoadProperty, which changes them without triggering their own rules. Like the duplicate
        ''' check, it acts only under DoNotValidate.
        ''' </summary>
        Private Shared Function UpdateMeterRelatedProperties(ByVal target As ServiceModelMeter, ByVal e As RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.DoNotValidate Then Return True

            ' Non-counters lose their reading; counters keep an existing reading or get 0.
            If (target.MeterDetails.MeterType <> MeterType.Counter) Then
                target.LoadProperty(_InitialReadingProperty, Nothing)
            ElseIf (target.MeterDetails.MeterType = MeterType.Counter) Then
                If Not target.InitialReading.HasValue Then
                    target.LoadProperty(_InitialReadingProperty, 0D)
                End If
            End If

            ' For example, with service schedule 0 and method Never, all three expiry fields are
            ' cleared. With schedule 12, no method and Service usage, they become Never, 0 and 0.
            ' With schedule 12 and an existing ExpiryDate method, the values are kept. Billing
            ' usage always clears them.
            If (target.ServiceSchedule <= 0 AndAlso target.ServiceExpiryMethod IsNot Nothing) _
                 OrElse target.MeterDetails.Usage = MeterUsage.Billing Then
                target.LoadProperty(_ServiceExpiryMethodProperty, Nothing)
                target.LoadProperty(_ServiceMonthsProperty, Nothing)
                target.LoadProperty(_ServiceOccurencesProperty, Nothing)
            Else
                If (target.ServiceSchedule > 0 AndAlso target.ServiceExpiryMethod Is Nothing AndAlso target.MeterDetails.Usage <> MeterUsage.Billing) Then
                    target.LoadProperty(_ServiceExpiryMethodProperty, ExpiryMethod.Never)
                    target.LoadProperty(_ServiceMonthsProperty, 0)
                    target.LoadProperty(_ServiceOccurencesProperty, 0)
                End If
            End If

            ' Request settings are always copied from the meter's defaults, replacing any earlier
            ' values.
            target.LoadProperty(_UseTemplateProperty, target.MeterDetails.UseTemplate)
            target.LoadProperty(_TemplateProperty, target.MeterDetails.Template.Id)
            target.LoadProperty(_RequestTypeProperty, target.MeterDetails.RequestType.Id)
            target.LoadProperty(_PriorityProperty, target.MeterDetails.Priority.Id)
            target.LoadProperty(_StatusProperty, target.MeterDetails.Status.Id)
            target.LoadProperty(_AreaProperty, target.MeterDetails.Area.Id)
            target.LoadProperty(_DepartmentProperty, target.MeterDetails.Department.Id)
            target.LoadProperty(_IssueProperty, target.MeterDetails.Issue)

            ' Clears the service warning in every case where CanWriteProperty would lock it.
            If target.MeterDetails.MeterType <> MeterType.Counter _
            OrElse target.MeterDetails.Usage = MeterUsage.Billing _
            OrElse target.ServiceSchedule > 0 Then
                target.LoadProperty(_ServiceWarningProperty, False)
                target.LoadProperty(_ServiceWarningLevelProperty, Nothing)
                target.LoadProperty(_ServiceWarningMessageProperty, String.Empty)
            End If

            If target.MeterDetails.Usage = MeterUsage.Billing Then
                target.LoadProperty(_ServiceOrderReferenceProperty, String.Empty)
            End If

            ' The same clearing and defaulting as the service expiry fields, driven by
            ' BillingSchedule and Service usage.
            If (target.BillingSchedule <= 0 AndAlso target.BillingExpiryMethod IsNot Nothing) _
                 OrElse target.MeterDetails.Usage = MeterUsage.Service Then
                target.LoadProperty(_BillingExpiryMethodProperty, Nothing)
                target.LoadProperty(_BillingMonthsProperty, Nothing)
                target.LoadProperty(_BillingOccurencesProperty, Nothing)
            Else
                If (target.BillingSchedule > 0 AndAlso target.BillingExpiryMethod Is Nothing AndAlso target.MeterDetails.Usage <> MeterUsage.Service) Then
                    target.LoadProperty(_BillingExpiryMethodProperty, ExpiryMethod.Never)
                    target.LoadProperty(_BillingMonthsProperty, 0)
                    target.LoadProperty(_BillingOccurencesProperty, 0)
                End If
            End If

            ' Charges are copied straight from the meter, so the currency and 4-place rounding in
            ' the setters is not applied here.
            target.LoadProperty(_MinimumChargeProperty, target.MeterDetails.MinimumCharge)
            target.LoadProperty(_UnitCostProperty, target.MeterDetails.UnitCost)
            target.LoadProperty(_ChargeProperty, target.MeterDetails.Charge)
            target.LoadProperty(_SalesControlProperty, target.MeterDetails.SalesControl.Id)
            target.LoadProperty(_UseMeterChargeBreaksProperty, target.MeterDetails.UsesChargeBreaks())

            ' The model's own breaks are dropped on every Meter change, whatever the new meter is.
            target.GetProperty(_ChargeBreaksProperty).Clear()
            If target.MeterDetails.MeterType <> MeterType.Counter _
            OrElse target.MeterDetails.Usage = MeterUsage.Service _
            OrElse target.BillingSchedule > 0 Then
                target.LoadProperty(_BillingWarningProperty, False)
                target.LoadProperty(_BillingWarningLevelProperty, Nothing)
                target.LoadProperty(_BillingWarningMessageProperty, String.Empty)
            End If

            If target.MeterDetails.Usage = MeterUsage.Service Then
                target.LoadProperty(_BillingOrderReferenceProperty, String.Empty)
            End If

            ' Rebuilds the meter-level breaks for the new meter, then re-validates the refreshed
            ' values with the OnFetch state.
            target.meterChargeBreaks = ServiceModelMeterChargeBreakList.GetMeterList(target.MeterDetails)

            target.CheckRules(ValidationRuleState.OnFetch)
            Return True

        End Function

        ''' <summary>
        ''' Acts only under OnFetch or DoNotValidate, and only for the side named in e.PropertyName.
        ''' While a schedule applies and the months value is Nothing, the value read back through
        ''' CallByName cannot be parsed, so the rule fails with the Invalid Argument message.
        ''' </summary>
        Private Shared Function ValidMonths(ByVal target As ServiceModelMeter, ByVal e As RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.OnFetch AndAlso _
                target.RuleState <> ValidationRuleState.DoNotValidate Then Return True

            If (e.PropertyName.Equals(_ServiceMonthsProperty.Name) AndAlso target.MeterDetails.Usage <> MeterUsage.Billing AndAlso target.ServiceSchedule > 0 AndAlso target.ServiceMonths Is Nothing) OrElse _
               (e.PropertyName.Equals(_BillingMonthsProperty.Name) AndAlso target.MeterDetails.Usage <> MeterUsage.Service AndAlso target.BillingSchedule > 0 AndAlso target.BillingMonths Is Nothing) Then
                Dim months As Decimal
                If Not Decimal.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), months) Then
                    e.Description = $"Invalid Argument {e.PropertyName.ToFriendlyName()}"
                    Return False
                End If
                If months < 0 OrElse months > 100000 Then
                    e.Description = "Value must be between 0 and 100,000"
                    Return False
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Valid meter details are needed before this check applies. For a non-Billing meter using
        ''' a template without enforced settings, Template 0 fails as required; any other id is
        ''' passed to CommonRules.ValidServiceRequestTemplate.
        ''' </summary>
        Private Shared Function ValidateRequestTemplate(ByVal target As ServiceModelMeter, ByVal e As RuleArgs) As Boolean

            If (target.RuleState = ValidationRuleState.OnFetch OrElse target.RuleState = ValidationRuleState.DoNotValidate) Then
                If Not target.MeterDetails.IsValid Then Return True

                If target.MeterDetails.Usage <> MeterUsage.Billing AndAlso Not target.ServiceSettingsEnforced AndAlso target.UseTemplate Then
                    If target.Template = 0 Then
                        e.Description = "Request Template is required"
                        Return False
                    End If

                    Return CommonRules.ValidServiceRequestTemplate(target, e)
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' The request field rules share one shape: they apply only under OnFetch or DoNotValidate,
        ''' for valid non-Billing details without enforced settings or a template. Zero fails as
        ''' required, and other ids go to the matching CommonRules check.
        ''' </summary>
        Private Shared Function ValidateRequestType(ByVal target As ServiceModelMeter, ByVal e As RuleArgs) As Boolean

            If (target.RuleState = ValidationRuleState.OnFetch OrElse target.RuleState = ValidationRuleState.DoNotValidate) Then
                If Not target.MeterDetails.IsValid Then Return True

                If target.MeterDetails.Usage <> MeterUsage.Billing AndAlso Not target.ServiceSettingsEnforced AndAlso Not target.UseTemplate Then
                    If target.RequestType = 0 Then
                        e.Description = "Request Type is required"
                        Return False
                    End If

                    Return CommonRules.ValidServiceRequestType(target, e)
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Same shape as ValidateRequestType, applied to the priority id.
        ''' </summary>
        Private Shared Function ValidatePriority(ByVal target As ServiceModelMeter, ByVal e As RuleArgs) As Boolean

            If (target.RuleState = ValidationRuleState.OnFetch OrElse target.RuleState = ValidationRuleState.DoNotValidate) Then
                If Not target.MeterDetails.IsValid Then Return True

                If target.MeterDetails.Usage <> MeterUsage.Billing AndAlso Not target.ServiceSettingsEnforced AndAlso Not target.UseTemplate Then
                    If target.Priority = 0 Then
                        e.Description = "Priority is required"
                        Return False
                    End If

                    Return CommonRules.ValidServicePriority(target, e)
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Same shape as ValidateRequestType, applied to the status id.
        ''' </summary>
        Private Shared Function ValidateStatus(ByVal target As ServiceModelMeter, ByVal e As RuleArgs) As Boolean

            If (target.RuleState = ValidationRuleState.OnFetch OrElse target.RuleState = ValidationRuleState.DoNotValidate) Then
                If Not target.MeterDetails.IsValid Then Return True

                If target.MeterDetails.Usage <> MeterUsage.Billing AndAlso Not target.ServiceSettingsEnforced AndAlso Not target.UseTemplate Then
                    If target.Status = 0 Then
                        e.Description = "Status is required"
                        Return False
                    End If

                    Return CommonRules.ValidServiceStatus(target, e)
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' There is no zero check for Area; any result comes from CommonRules.ValidServiceArea.
        ''' </summary>
        Private Shared Function ValidateArea(ByVal target As ServiceModelMeter, ByVal e As RuleArgs) As Boolean

            If (target.RuleState = ValidationRuleState.OnFetch OrElse target.RuleState = ValidationRuleState.DoNotValidate) Then
                If Not target.MeterDetails.IsValid Then Return True

                If target.MeterDetails.Usage <> MeterUsage.Billing AndAlso Not target.ServiceSettingsEnforced AndAlso Not target.UseTemplate Then
                    Return CommonRules.ValidServiceArea(target, e)
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Same shape as ValidateRequestType, applied to the department id.
        ''' </summary>
        Private Shared Function ValidateDepartment(ByVal target As ServiceModelMeter, ByVal e As RuleArgs) As Boolean

            If (target.RuleState = ValidationRuleState.OnFetch OrElse target.RuleState = ValidationRuleState.DoNotValidate) Then
                If Not target.MeterDetails.IsValid Then Return True

                If target.MeterDetails.Usage <> MeterUsage.Billing AndAlso Not target.ServiceSettingsEnforced AndAlso Not target.UseTemplate Then
                    If target.Department = 0 Then
                        e.Description = "Department is required"
                        Return False
                    End If

                    Return CommonRules.ValidServiceDepartment(target, e)
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Applies only to counter meters, and checks the service or billing level named in
        ''' e.PropertyName. For example, -0.5 fails and 0 passes. A Nothing level makes the lifted
        ''' comparisons yield Nothing, which If treats as False, so it passes.
        ''' </summary>
        Private Shared Function ValidateWarningLevel(ByVal target As ServiceModelMeter, ByVal e As RuleArgs) As Boolean

            If (target.RuleState = ValidationRuleState.OnFetch OrElse target.RuleState = ValidationRuleState.DoNotValidate) Then
                If Not target.MeterDetails.IsValid Then Return True

                If target.MeterDetails.MeterType = MeterType.Counter AndAlso
                ((e.PropertyName.Equals(_ServiceWarningLevelProperty.Name) AndAlso
                 target.MeterDetails.Usage <> MeterUsage.Billing AndAlso
                 (target.ServiceWarningLevel < 0 OrElse target.ServiceWarningLevel > Decimal.MaxValue)) OrElse
                (e.PropertyName.Equals(_BillingWarningLevelProperty.Name) AndAlso
                 target.MeterDetails.Usage <> MeterUsage.Service AndAlso
                 (target.BillingWarningLevel < 0 OrElse target.BillingWarningLevel > Decimal.MaxValue))) Then
                    e.Description = "Warning level must be positive or equal to zero"
                    Return False
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' A Nothing expiry method compares to Nothing, which skips the check. Under Occurrences,
        ''' 250 passes while -1 and 100001 fail, and a Nothing count cannot be parsed, so it fails
        ''' with the Invalid Argument message.
        ''' </summary>
        Private Shared Function ValidateOccurences(ByVal target As ServiceModelMeter, ByVal e As RuleArgs) As Boolean

            If (target.RuleState = ValidationRuleState.OnFetch OrElse target.RuleState = ValidationRuleState.DoNotValidate) Then
                ' Checked only when the expiry method is Occurrences, which uses the same
                ' test for service and billing.
                If (e.PropertyName.Equals(_ServiceOccurencesProperty.Name) AndAlso target.MeterDetails.Usage <> MeterUsage.Billing AndAlso target.ServiceSchedule > 0 AndAlso target.ServiceExpiryMethod = ExpiryMethod.Occurrences) OrElse _
                   (e.PropertyName.Equals(_BillingOccurencesProperty.Name) AndAlso target.MeterDetails.Usage <> MeterUsage.Service AndAlso target.BillingSchedule > 0 AndAlso target.BillingExpiryMethod = ExpiryMethod.Occurrences) Then
                    Dim months As Decimal
                    If Not Decimal.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), months) Then
                        e.Description = $"Invalid Argument {e.PropertyName.ToFriendlyName()}"
                        Return False
                    End If
                    If months < 0 OrElse months > 100000 Then
                        e.Description = "Value must be between 0 and 100,000"
                        Return False
                    End If
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Rounds any present reading to the meter's quantity precision, with midpoints away from
        ''' zero, even for non-counters. For example, precision 2 turns 12.345 into 12.35. The value
        ''' is stored with LoadProperty, so no change notice is raised. Only counters are then
        ''' range-checked, where a negative fails and Nothing passes.
        ''' </summary>
        Private Shared Function ValidateInitialReading(ByVal target As ServiceModelMeter, ByVal e As RuleArgs) As Boolean

            If (target.RuleState = ValidationRuleState.OnFetch OrElse target.RuleState = ValidationRuleState.DoNotValidate) Then
                If Not target.MeterDetails.IsValid Then Return True

                If target.InitialReading.HasValue Then target.LoadProperty(_InitialReadingProperty, Decimal.Round(target.InitialReading.Value, target.MeterDetails.QuantityPrecision, MidpointRounding.AwayFromZero))

                If target.MeterDetails.MeterType = MeterType.Counter Then
                    If target.InitialReading < 0 OrElse target.InitialReading > Decimal.MaxValue Then
                        e.Description = "Initial reading must be positive or equal to zero"
                        Return False
                    End If

                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Unlike the other rules, this does not check IsValid first. Whenever billing applies and
        ''' its settings are not enforced, the account is handed to
        ''' CommonRules.ValidGeneralLedgerAutomaticPostingAccount.
        ''' </summary>
        Private Shared Function ValidateGeneralLedgerAccount(ByVal target As ServiceModelMeter, ByVal e As RuleArgs) As Boolean

            If (target.RuleState = ValidationRuleState.OnFetch OrElse target.RuleState = ValidationRuleState.DoNotValidate) Then
                If target.MeterDetails.Usage <> MeterUsage.Service AndAlso Not target.BillingSettingsEnforced Then
                    Return CommonRules.ValidGeneralLedgerAutomaticPostingAccount(target, e)
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' An unset SalesControl of 0 gets no warning from this rule.
        ''' </summary>
        Private Shared Function ValidateIsProfitAndLossAccountWarning(ByVal target As ServiceModelMeter, ByVal e As RuleArgs) As Boolean

            If (target.RuleState = ValidationRuleState.OnFetch OrElse target.RuleState = ValidationRuleState.DoNotValidate) Then
                If target.MeterDetails.Usage <> MeterUsage.Service AndAlso Not target.BillingSettingsEnforced AndAlso target.SalesControl <> 0 Then
                    Return CommonRules.ProfitAndLossAccountWarning(target, e)
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' The description is set before the comparison is returned, and CSLA uses it only when the
        ''' result is False. For example, Charge -1 fails and 0 passes. Meter type is not checked
        ''' here, even though MinimumCharge and UnitCost are editable only on counters.
        ''' </summary>
        Private Shared Function ValidateCostCharge(ByVal target As ServiceModelMeter, ByVal e As RuleArgs) As Boolean

            If (target.RuleState = ValidationRuleState.OnFetch OrElse target.RuleState = ValidationRuleState.DoNotValidate) Then
                If target.MeterDetails.Usage <> MeterUsage.Service AndAlso Not target.BillingSettingsEnforced Then
                    If e.PropertyName.Equals(_MinimumChargeProperty.Name) Then
                        e.Description = "Minimum charge must be a positive value or equal to zero"
                        Return (target.MinimumCharge >= 0)
                    ElseIf e.PropertyName.Equals(_ChargeProperty.Name) Then
                        e.Description = "Charge must be a positive value or equal to zero"
                        Return (target.Charge >= 0)
                    ElseIf e.PropertyName.Equals(_UnitCostProperty.Name) Then
                        e.Description = "Charge must be a positive value or equal to zero"
                        Return (target.UnitCost >= 0)
                    End If
                End If
            End If

            Return True

        End Function

#End Region

    End Class

End Namespace
