' Holds the editable settings of one meter attached to a service item, split into a service side
' (schedule dates, expiry, request defaults, warnings, order reference) and a billing side
' (schedule dates, expiry, charges, sales control account, charge breaks, warnings, order
' reference). Most behaviour depends on MeterDetails, the cached definition of the selected meter:
' its Usage decides which side applies, its MeterType decides whether readings and warnings apply,
' and its enforced flags lock fields. Changing Meter fires a rule that reloads defaults from the
' new definition, CanWriteProperty decides which fields can be edited, and the validators run only
' in the None or OnFetch rule states. The object is a CSLA child: the parent list creates or
' fetches it through the data portal and later calls the insert, update or delete handlers, which
' call stored procedures and then save the owned charge breaks.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Extensions

Namespace Service
''' <summary>
''' A child business object kept in a ServiceItemMeterList, since the duplicate-meter rule casts
''' Parent to that type. It implements ICloneAsNew so a copied item can be turned into a fresh
''' unsaved record.
''' </summary>
<Serializable()> _
Public NotInheritable Class ServiceItemMeter
    Inherits CalvefenGeneralBusinessBase(Of ServiceItemMeter)
    Implements ICloneAsNew

#Region " Business Properties & Methods "

#Region " Main properties "

    ''' <summary>
    ''' Key of the stored row. It is assigned by GetNextId on create and clone, and replaced by the
    ''' value the merge procedure hands back after each save. The duplicate check also uses it to
    ''' tell this item apart from its siblings.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Identifier of the meter definition; every MeterDetails lookup is keyed on it. Setting it
    ''' runs UpdateMeterRelatedProperties first, which overwrites most other fields with that
    ''' meter's defaults, so a change here discards earlier edits to those fields.
    ''' </summary>
    Private Shared ReadOnly _MeterProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Meter)
    <Required()> Public Property Meter As Integer
        Get
            Return GetProperty(_MeterProperty)
        End Get
        Set(value As Integer)
            SetProperty(_MeterProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Only meaningful for Counter meters: the meter-change rule clears it for other types and sets
    ''' zero for a counter that has none, and the save sends it only for counters. It is editable
    ''' only while the item is new or has no recorded transactions.
    ''' </summary>
    Private Shared ReadOnly _InitialReadingProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.InitialReading)
    Public Property InitialReading As Decimal?
        Get
            Return GetProperty(_InitialReadingProperty)
        End Get
        Set(value As Decimal?)
            SetProperty(_InitialReadingProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Paired with InitialReading: cleared together for non-counter meters, defaulted together to
    ''' the system date, and locked together once transactions exist.
    ''' </summary>
    Private Shared ReadOnly _InitialReadingDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.InitialReadingDate)
    Public Property InitialReadingDate As Date?
        Get
            Return GetProperty(_InitialReadingDateProperty)
        End Get
        Set(value As Date?)
            SetProperty(_InitialReadingDateProperty, value)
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

    ''' <summary>
    ''' Not stored on the item: each access asks the shared DetailInfoCache for the definition keyed
    ''' by Meter, so it follows a new Meter value immediately. Most properties and every rule read
    ''' it, often several times per call.
    ''' </summary>
    Public ReadOnly Property MeterDetails As MeterDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of MeterDetailInfo)(Meter)
        End Get
    End Property

    ''' <summary>
    ''' Gives the enum member name of the meter's usage passed through ToFriendlyName, or an empty
    ''' string when the definition is not valid. Type and Direction below follow the same pattern.
    ''' </summary>
    Public ReadOnly Property Usage As String
        Get
            If Not Me.MeterDetails.IsValid Then Return ""
            Return Me.MeterDetails.Usage.ToString("g").ToFriendlyName
        End Get
    End Property
    Public ReadOnly Property Type As String
        Get
            If Not Me.MeterDetails.IsValid Then Return ""
            Return Me.MeterDetails.MeterType.ToString("g").ToFriendlyName
        End Get
    End Property
    Public ReadOnly Property Direction As String
        Get
            If Not Me.MeterDetails.IsValid Then Return ""
            Return Me.MeterDetails.Direction.ToString("g").ToFriendlyName
        End Get
    End Property
    ''' <summary>
    ''' Unlike Usage, Type and Direction, this and the following pass-through properties read the
    ''' definition without first checking IsValid.
    ''' </summary>
    Public ReadOnly Property QuantityMeasure As String
        Get
            Return Me.MeterDetails.QuantityMeasure
        End Get
    End Property
    Public ReadOnly Property MeterCode As String
        Get
            Return MeterDetails.Code
        End Get
    End Property
    Public ReadOnly Property MeterDescription As String
        Get
            Return MeterDetails.Description
        End Get
    End Property
    Public ReadOnly Property MeterActive As Boolean
        Get
            Return MeterDetails.Active
        End Get
    End Property

    ''' <summary>
    ''' The schedule id comes from the meter definition, not from this item. A value above zero is
    ''' what opens the service start, next due and expiry fields in CanWriteProperty, in the rules
    ''' and in the save.
    ''' </summary>
    Public ReadOnly Property ServiceSchedule As Integer
        Get
            Return Me.MeterDetails.ServiceSchedule.Id
        End Get
    End Property

    ''' <summary>
    ''' Starting point of the service schedule; when it is edited, UpdateNextDueDate recomputes
    ''' ServiceNextDueOn from it through the schedule.
    ''' </summary>
    Private Shared ReadOnly _ServiceStartDateProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(c) c.ServiceStartDate)
    Public Property ServiceStartDate As Date?
        Get
            Return GetProperty(_ServiceStartDateProperty)
        End Get
        Set(value As Date?)
            SetProperty(_ServiceStartDateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ServiceNextDueOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.ServiceNextDueOn)
    Public Property ServiceNextDueOn As Date?
        Get
            Return GetProperty(_ServiceNextDueOnProperty)
        End Get
        Set(value As Date?)
            SetProperty(_ServiceNextDueOnProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ServiceExpiryDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.ServiceExpiryDate)
    Public Property ServiceExpiryDate As Date?
        Get
            Return GetProperty(_ServiceExpiryDateProperty)
        End Get
        Set(value As Date?)
            SetProperty(_ServiceExpiryDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Chooses which ending field is used: ExpiryDate opens ServiceExpiryDate, Occurrences opens
    ''' ServiceOccurences, and Never, the default seeded for a newly scheduled meter, opens neither.
    ''' </summary>
    Private Shared ReadOnly _ServiceExpiryMethodProperty As PropertyInfo(Of Nullable(Of Enumerations.ExpiryMethod)) = RegisterProperty(Of Nullable(Of Enumerations.ExpiryMethod))(Function(c) c.ServiceExpiryMethod)
    Public Property ServiceExpiryMethod As Enumerations.ExpiryMethod?
        Get
            Return GetProperty(_ServiceExpiryMethodProperty)
        End Get
        Set(value As Enumerations.ExpiryMethod?)
            SetProperty(_ServiceExpiryMethodProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Number of service runs allowed when the expiry method is Occurrences; ValidateOccurences
    ''' keeps it between 0 and 100,000.
    ''' </summary>
    Private Shared ReadOnly _ServiceOccurencesProperty As PropertyInfo(Of Nullable(Of Integer)) = RegisterProperty(Of Nullable(Of Integer))(Function(c) c.ServiceOccurences)
    Public Property ServiceOccurences As Integer?
        Get
            Return GetProperty(_ServiceOccurencesProperty)
        End Get
        Set(value As Integer?)
            SetProperty(_ServiceOccurencesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Read-only here. It is loaded from storage, reset to zero or Nothing by the meter-change
    ''' rule, or copied from ServiceOccurences by ValidateOccurences when the count is edited.
    ''' </summary>
    Private Shared ReadOnly _ServiceRemainingOccurencesProperty As PropertyInfo(Of Nullable(Of Integer)) = RegisterProperty(Of Nullable(Of Integer))(Function(c) c.ServiceRemainingOccurences)
    Public ReadOnly Property ServiceRemainingOccurences As Integer?
        Get
            Return GetProperty(_ServiceRemainingOccurencesProperty)
        End Get
    End Property


    ''' <summary>
    ''' When the meter definition enforces its service settings, the template and request fields
    ''' cannot be edited, their required checks are skipped, and the save does not send them.
    ''' </summary>
    Public ReadOnly Property ServiceSettingsEnforced As Boolean
        Get
            Return Me.MeterDetails.ServiceSettingsEnforced
        End Get
    End Property

    ''' <summary>
    ''' Switches between two ways of describing the service request: a request template, or the
    ''' individual type, priority, status, area, department and issue fields. CanWriteProperty, the
    ''' validators and the save each use exactly one of the two sets.
    ''' </summary>
    Private Shared ReadOnly _UseTemplateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseTemplate)
    Public Property UseTemplate As Boolean
        Get
            Return GetProperty(_UseTemplateProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_UseTemplateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Template id, used only while UseTemplate is on; zero means none chosen and fails
    ''' ValidateRequestTemplate.
    ''' </summary>
    Private Shared ReadOnly _TemplateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Template)
    Public Property Template As Integer
        Get
            Return GetProperty(_TemplateProperty)
        End Get
        Set(value As Integer)
            SetProperty(_TemplateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Request type, priority, status, area and department hold ids of lookup records, resolved by
    ''' the Details properties further down. Zero means none selected, which the validators reject
    ''' for all but area while the individual fields are in use.
    ''' </summary>
    Private Shared ReadOnly _RequestTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RequestType)
    Public Property RequestType As Integer
        Get
            Return GetProperty(_RequestTypeProperty)
        End Get
        Set(value As Integer)
            SetProperty(_RequestTypeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)
    Public Property Priority As Integer
        Get
            Return GetProperty(_PriorityProperty)
        End Get
        Set(value As Integer)
            SetProperty(_PriorityProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StatusProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Status)
    Public Property Status As Integer
        Get
            Return GetProperty(_StatusProperty)
        End Get
        Set(value As Integer)
            SetProperty(_StatusProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _AreaProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Area)
    Public Property Area As Integer
        Get
            Return GetProperty(_AreaProperty)
        End Get
        Set(value As Integer)
            SetProperty(_AreaProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DepartmentProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Department)
    Public Property Department As Integer
        Get
            Return GetProperty(_DepartmentProperty)
        End Get
        Set(value As Integer)
            SetProperty(_DepartmentProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Free text copied from the meter definition on a meter change and sent only when the
    ''' individual request fields are used.
    ''' </summary>
    Private Shared ReadOnly _IssueProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Issue)
    Public Property Issue As String
        Get
            Return GetProperty(_IssueProperty)
        End Get
        Set(value As String)
            SetProperty(_IssueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The service warning group (flag, level and message) applies only to Counter meters with no
    ''' service schedule; otherwise the meter-change rule resets it and the save leaves it out.
    ''' </summary>
    Private Shared ReadOnly _ServiceWarningProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ServiceWarning)
    Public Property ServiceWarning As Boolean
        Get
            Return GetProperty(_ServiceWarningProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_ServiceWarningProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ServiceWarningLevelProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.ServiceWarningLevel)
    Public Property ServiceWarningLevel As Decimal?
        Get
            Return GetProperty(_ServiceWarningLevelProperty)
        End Get
        Set(value As Decimal?)
            SetProperty(_ServiceWarningLevelProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ServiceWarningMessageProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceWarningMessage)
    <StringLength(100)> Public Property ServiceWarningMessage As String
        Get
            Return GetProperty(_ServiceWarningMessageProperty)
        End Get
        Set(value As String)
            SetProperty(_ServiceWarningMessageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Sent for any meter whose usage is not Billing, and emptied by the meter-change rule for
    ''' billing-only meters.
    ''' </summary>
    Private Shared ReadOnly _ServiceOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceOrderReference)
    <StringLength(25)> Public Property ServiceOrderReference As String
        Get
            Return GetProperty(_ServiceOrderReferenceProperty)
        End Get
        Set(value As String)
            SetProperty(_ServiceOrderReferenceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Full schedule definition used to compute next due dates. It comes from the meter definition,
    ''' so it changes whenever Meter changes.
    ''' </summary>
    Public ReadOnly Property ServiceScheduleDetails As ScheduleDetailInfo
        Get
            Return Me.MeterDetails.ServiceSchedule
        End Get
    End Property

    ''' <summary>
    ''' Resolves the selected template from the shared cache, keyed by Template; the remaining
    ''' Details properties resolve their ids the same way.
    ''' </summary>
    Public ReadOnly Property TemplateDetails As RequestTemplateDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of RequestTemplateDetailInfo)(Me.Template)
        End Get
    End Property

    Public ReadOnly Property DepartmentDetails As DepartmentDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of DepartmentDetailInfo)(Me.Department)
        End Get
    End Property

    Public ReadOnly Property RequestTypeDetails As RequestTypeDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of RequestTypeDetailInfo)(Me.RequestType)
        End Get
    End Property

    Public ReadOnly Property AreaDetails As AreaDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of AreaDetailInfo)(Me.Area)
        End Get
    End Property

    Public ReadOnly Property PriorityDetails As PriorityDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of PriorityDetailInfo)(Priority)
        End Get
    End Property

    Public ReadOnly Property StatusDetails As StatusDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of StatusDetailInfo)(Status)
        End Get
    End Property
#End Region

#Region " Billing properties "
    ''' <summary>
    ''' Billing counterpart of ServiceSchedule: a billing schedule id above zero on the meter
    ''' definition opens the billing start, next due, expiry and occurrence fields.
    ''' </summary>
    Public ReadOnly Property BillingSchedule As Integer
        Get
            Return Me.MeterDetails.BillingSchedule.Id
        End Get
    End Property

    ''' <summary>
    ''' Starting point of the billing schedule; editing it recomputes BillingNextDueOn in
    ''' UpdateNextDueDate.
    ''' </summary>
    Private Shared ReadOnly _BillingStartDateProperty As PropertyInfo(Of Nullable(Of Date)) = RegisterProperty(Of Nullable(Of Date))(Function(c) c.BillingStartDate)
    Public Property BillingStartDate As Date?
        Get
            Return GetProperty(_BillingStartDateProperty)
        End Get
        Set(value As Date?)
            SetProperty(_BillingStartDateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BillingNextDueOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.BillingNextDueOn)
    Public Property BillingNextDueOn As Date?
        Get
            Return GetProperty(_BillingNextDueOnProperty)
        End Get
        Set(value As Date?)
            SetProperty(_BillingNextDueOnProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BillingExpiryDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.BillingExpiryDate)
    Public Property BillingExpiryDate As Date?
        Get
            Return GetProperty(_BillingExpiryDateProperty)
        End Get
        Set(value As Date?)
            SetProperty(_BillingExpiryDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Same choice as the service expiry method, applied to the billing date and occurrence fields.
    ''' </summary>
    Private Shared ReadOnly _BillingExpiryMethodProperty As PropertyInfo(Of Nullable(Of Enumerations.ExpiryMethod)) = RegisterProperty(Of Nullable(Of Enumerations.ExpiryMethod))(Function(c) c.BillingExpiryMethod)
    Public Property BillingExpiryMethod As Enumerations.ExpiryMethod?
        Get
            Return GetProperty(_BillingExpiryMethodProperty)
        End Get
        Set(value As Enumerations.ExpiryMethod?)
            SetProperty(_BillingExpiryMethodProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BillingOccurencesProperty As PropertyInfo(Of Nullable(Of Integer)) = RegisterProperty(Of Nullable(Of Integer))(Function(c) c.BillingOccurences)
    Public Property BillingOccurences As Integer?
        Get
            Return GetProperty(_BillingOccurencesProperty)
        End Get
        Set(value As Integer?)
            SetProperty(_BillingOccurencesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Loaded from storage, reset by the meter-change rule, or copied from BillingOccurences when
    ''' that count is edited.
    ''' </summary>
    Private Shared ReadOnly _BillingRemainingOccurencesProperty As PropertyInfo(Of Nullable(Of Integer)) = RegisterProperty(Of Nullable(Of Integer))(Function(c) c.BillingRemainingOccurences)
    Public ReadOnly Property BillingRemainingOccurences As Integer?
        Get
            Return GetProperty(_BillingRemainingOccurencesProperty)
        End Get
    End Property

    ''' <summary>
    ''' When the definition enforces its billing settings, the charges, sales control account and
    ''' charge-break choice are locked, their checks are skipped, ChargeBreaks returns the meter's
    ''' breaks and the save does not send them.
    ''' </summary>
    Public ReadOnly Property BillingSettingsEnforced As Boolean
        Get
            Return Me.MeterDetails.BillingSettingsEnforced
        End Get
    End Property

    Private Shared ReadOnly _MinimumChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MinimumCharge)
    Public Property MinimumCharge As Decimal
        Get
            Return GetProperty(_MinimumChargeProperty)
        End Get
        Set(value As Decimal)
            ' Rounded to the company currency's decimal places, half away from zero, before
            ' storing; with two decimals 12.345 becomes 12.35. Values loaded through LoadProperty,
            ' from storage or the meter definition, skip this rounding.
            SetProperty(_MinimumChargeProperty, Decimal.Round(value, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
        End Set
    End Property

    Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
    Public Property Charge As Decimal
        Get
            Return GetProperty(_ChargeProperty)
        End Get
        Set(value As Decimal)
            ' Same currency rounding as MinimumCharge; with two decimals 7.005 becomes 7.01.
            SetProperty(_ChargeProperty, Decimal.Round(value, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
        End Set
    End Property

    Private Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCost)
    Public Property UnitCost As Decimal
        Get
            Return GetProperty(_UnitCostProperty)
        End Get
        Set(value As Decimal)
            ' Unit cost keeps four decimal places rather than the currency precision; 1.23455
            ' becomes 1.2346.
            SetProperty(_UnitCostProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
        End Set
    End Property

    ''' <summary>
    ''' Charge breaks of the meter definition, reloaded whenever the item is fetched or its meter
    ''' changes. It is a plain field rather than a registered property, so only the item's own list
    ''' is a managed child.
    ''' </summary>
    Private meterChargeBreaks As ServiceItemMeterChargeBreakList = ServiceItemMeterChargeBreakList.NewList(True)

    Private Shared ReadOnly _ChargeBreaksProperty As PropertyInfo(Of ServiceItemMeterChargeBreakList) = RegisterProperty(Of ServiceItemMeterChargeBreakList)(Function(c) c.ChargeBreaks)
    Public ReadOnly Property ChargeBreaks As ServiceItemMeterChargeBreakList
        Get
            ' Chooses which list callers see: the meter definition's breaks when billing settings
            ' are enforced or the item is set to use the meter's breaks, otherwise the item's own
            ' list fetched by its Id.
            If Me.BillingSettingsEnforced OrElse Me.UseMeterChargeBreaks Then
                Return meterChargeBreaks
            Else
                Return GetProperty(_ChargeBreaksProperty)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Id of the general ledger account used as the sales control account; checked as a posting
    ''' account and, when nonzero, for a profit-and-loss warning.
    ''' </summary>
    Private Shared ReadOnly _SalesControlProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesControl)
    Public Property SalesControl As Integer
        Get
            Return GetProperty(_SalesControlProperty)
        End Get
        Set(value As Integer)
            SetProperty(_SalesControlProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' When true, the item follows the meter definition's charge breaks instead of its own, and
    ''' saving in that state empties the item's own list. Editable only when the definition uses
    ''' charge breaks and billing settings are not enforced.
    ''' </summary>
    Private Shared ReadOnly _UseMeterChargeBreaksProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMeterChargeBreaks)
    Public Property UseMeterChargeBreaks As Boolean
        Get
            Return GetProperty(_UseMeterChargeBreaksProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_UseMeterChargeBreaksProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Billing warning group: used only for Counter meters with no billing schedule, mirroring the
    ''' service warning.
    ''' </summary>
    Private Shared ReadOnly _BillingWarningProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.BillingWarning)
    Public Property BillingWarning As Boolean
        Get
            Return GetProperty(_BillingWarningProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_BillingWarningProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BillingWarningLevelProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.BillingWarningLevel)
    Public Property BillingWarningLevel As Decimal?
        Get
            Return GetProperty(_BillingWarningLevelProperty)
        End Get
        Set(value As Decimal?)
            SetProperty(_BillingWarningLevelProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BillingWarningMessageProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BillingWarningMessage)
    <StringLength(100)> Public Property BillingWarningMessage As String
        Get
            Return GetProperty(_BillingWarningMessageProperty)
        End Get
        Set(value As String)
            SetProperty(_BillingWarningMessageProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BillingOrderReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BillingOrderReference)
    <StringLength(25)> Public Property BillingOrderReference As String
        Get
            Return GetProperty(_BillingOrderReferenceProperty)
        End Get
        Set(value As String)
            SetProperty(_BillingOrderReferenceProperty, value)
        End Set
    End Property

    Public ReadOnly Property BillingScheduleDetails As ScheduleDetailInfo
        Get
            Return Me.MeterDetails.BillingSchedule
        End Get
    End Property

    ''' <summary>
    ''' Resolves the account chosen as the sales control account from the shared cache.
    ''' </summary>
    Public ReadOnly Property SalesControlAccountDetails As AccountDetailInfo
        Get
            Return DetailInfoCache.GetCache().GetObject(Of AccountDetailInfo)(SalesControl)
        End Get
    End Property

    ''' <summary>
    ''' Turns a copied item into an unsaved one with a fresh Id and Active set to true; all other
    ''' copied settings stay as they are.
    ''' </summary>
    Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
        MarkNew()
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_ActiveProperty, True)
    End Sub

#End Region
    ''' <summary>
    ''' Reports whether stored records already refer to this item, which locks the initial reading
    ''' and date. Four tables are checked in turn and checking stops at the first hit.
    ''' </summary>
    Public Function TransactionExists() As Boolean
        ' A Static local in an instance method keeps its value per object, so once a transaction
        ' is found no further queries run for this item; while none is found, every call queries
        ' again.
        Static transactionFound As Boolean = False

        If Not transactionFound Then
            ' Readings flagged as the initial reading do not count; only other readings of this
            ' item do. The Id travels as the @Id parameter, while table and column names are fixed
            ' text formatted into the query.
            transactionFound = Calvefen.Vision.Platform.Core.Data.ScalarCommand.RecordExists(String.Format("SELECT NULL 
                                              FROM {0} 
                                              WHERE {1} = @Id AND 
                                                    {2} = 0", "[sv].[ServiceItemMeterReading]", "ServiceItemMeterId", "IsInitialReading"), "@Id", Me.Id)
        End If

        If Not transactionFound Then
            ' Reached only when no non-initial reading was found.
            transactionFound = Calvefen.Vision.Platform.Core.Data.ScalarCommand.RecordExists(String.Format("SELECT NULL 
                                              FROM {0} 
                                              WHERE {1} = @Id", "[sv].[MeterReadingLine]", "ServiceItemMeterId"), "@Id", Me.Id)
        End If

        If Not transactionFound Then
            transactionFound = Calvefen.Vision.Platform.Core.Data.ScalarCommand.RecordExists(String.Format("SELECT NULL 
                                              FROM {0} 
                                              WHERE {1} = @Id", "[sv].[MeterBillingLine]", "ServiceItemMeterId"), "@Id", Me.Id)
        End If
        If Not transactionFound Then
            transactionFound = Calvefen.Vision.Platform.Core.Data.ScalarCommand.RecordExists(String.Format("SELECT NULL 
                                              FROM {0} 
                                              WHERE {1} = @Id", "[sv].[ServiceActionLine]", "ServiceItemMeterId"), "@Id", Me.Id)
        End If
        ' True as soon as any of the four queries found a row; false only when all four ran and
        ' found nothing.
        Return transactionFound
    End Function

    ''' <summary>
    ''' Changes inside the charge-break list, or to a single break, are reported as a change of
    ''' ChargeBreaks, so this item is marked changed and listeners to that property are told.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
        MyBase.OnChildChanged(e)
        If TypeOf e.ChildObject Is ServiceItemMeterChargeBreakList OrElse _
            TypeOf e.ChildObject Is ServiceItemMeterChargeBreak Then
            PropertyHasChanged(_ChargeBreaksProperty.Name)
        End If
    End Sub

    ''' <summary>
    ''' Per-field edit permission driven by the meter definition. Every case first requires a valid
    ''' definition; service fields then require a usage other than Billing, billing fields a usage
    ''' other than Service. Example: a valid Counter meter with Usage Service, service schedule 3
    ''' and expiry method Occurrences can edit ServiceOccurences but not ServiceExpiryDate, and no
    ''' billing field. Fields not listed fall back to the base class.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        Select Case propertyName
            ' Initial values can change only on Counter meters, and only while the item is new or
            ' TransactionExists finds nothing; for a saved item that check may query the database
            ' each time it is asked.
            Case _InitialReadingProperty.Name,
                 _InitialReadingDateProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                Me.MeterDetails.MeterType = Enumerations.Service.MeterType.Counter AndAlso
                (Me.IsNew OrElse Not TransactionExists())

            ' Start, next due and expiry method need a service schedule on the meter; the expiry
            ' date and occurrence cases add a check on the chosen method.
            Case _ServiceStartDateProperty.Name,
                  _ServiceNextDueOnProperty.Name,
                 _ServiceExpiryMethodProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                 Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
                Me.ServiceSchedule > 0

            ' A missing expiry method counts as Never, so neither the date nor the occurrence
            ' count can be edited until a method is chosen.
            Case _ServiceExpiryDateProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                 Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
                Me.ServiceSchedule > 0 AndAlso
                Me.ServiceExpiryMethod.GetValueOrDefault(Enumerations.ExpiryMethod.Never) = Enumerations.ExpiryMethod.ExpiryDate

            Case _ServiceOccurencesProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                 Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
                Me.ServiceSchedule > 0 AndAlso
                Me.ServiceExpiryMethod.GetValueOrDefault(Enumerations.ExpiryMethod.Never) = Enumerations.ExpiryMethod.Occurrences

            ' The template switch is open only when the definition does not enforce service
            ' settings; the template id also needs UseTemplate on, and the individual request
            ' fields need it off.
            Case _UseTemplateProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                   Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
                    Not Me.ServiceSettingsEnforced

            Case _TemplateProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                 Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
                    Not Me.ServiceSettingsEnforced AndAlso
                     Me.UseTemplate

            Case _RequestTypeProperty.Name,
                _PriorityProperty.Name,
                _DepartmentProperty.Name,
                 _AreaProperty.Name,
                _IssueProperty.Name,
                _StatusProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                 Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
                    Not Me.ServiceSettingsEnforced AndAlso
                    Not Me.UseTemplate

            ' Warnings are editable only for Counter meters without a service schedule, matching
            ' the reset in UpdateMeterRelatedProperties and the conditions under which
            ' DoInsertUpdate sends them.
            Case _ServiceWarningProperty.Name,
                _ServiceWarningLevelProperty.Name,
                _ServiceWarningMessageProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                 Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
                    Me.MeterDetails.MeterType = Enumerations.Service.MeterType.Counter AndAlso
                    Not Me.ServiceSchedule > 0

            ' The order reference needs only the service side to apply; the billing order
            ' reference further down mirrors it.
            Case _ServiceOrderReferenceProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                  Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing

            ' Billing schedule fields mirror the service cases, with Service usage as the excluded
            ' case.
            Case _BillingStartDateProperty.Name,
                 _BillingNextDueOnProperty.Name,
                 _BillingExpiryMethodProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                       Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
                        Me.BillingSchedule > 0

            Case _BillingExpiryDateProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                       Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
                       Me.BillingSchedule > 0 AndAlso
                       Me.BillingExpiryMethod.GetValueOrDefault(Enumerations.ExpiryMethod.Never) = Enumerations.ExpiryMethod.ExpiryDate

            Case _BillingOccurencesProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                       Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
                       Me.BillingSchedule > 0 AndAlso
                       Me.BillingExpiryMethod.GetValueOrDefault(Enumerations.ExpiryMethod.Never) = Enumerations.ExpiryMethod.Occurrences

            ' Charge and sales control account are open for any meter type on the billing side
            ' unless billing settings are enforced; minimum charge and unit cost also need a
            ' Counter meter.
            Case _ChargeProperty.Name,
                _SalesControlProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                    Not Me.BillingSettingsEnforced AndAlso
                       Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service

            Case _MinimumChargeProperty.Name,
                 _UnitCostProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                  Not Me.BillingSettingsEnforced AndAlso
                    Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
                       Me.MeterDetails.MeterType = Enumerations.Service.MeterType.Counter

            ' Billing warnings mirror the service case: Counter meters on the billing side with no
            ' billing schedule.
            Case _BillingWarningProperty.Name,
                _BillingWarningLevelProperty.Name,
                _BillingWarningMessageProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                       Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
                       Me.MeterDetails.MeterType = Enumerations.Service.MeterType.Counter AndAlso
                       Not Me.BillingSchedule > 0

            Case _BillingOrderReferenceProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                    Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service

            ' Choosing the meter's charge breaks is possible only when the definition uses charge
            ' breaks and does not enforce billing settings; usage is not checked here.
            Case _UseMeterChargeBreaksProperty.Name
                Return Me.MeterDetails.IsValid AndAlso
                    Not Me.BillingSettingsEnforced AndAlso
                    Me.MeterDetails.UsesChargeBreaks

            Case Else
                Return MyBase.CanWriteProperty(propertyName)
        End Select
    End Function

    ''' <summary>
    ''' Registers the rules per property. In CSLA lower priority numbers run first, so on a Meter
    ''' change the priority -1 rule loads the new defaults before ValidMeter (0) and the duplicate
    ''' check (1) run. The service and billing sides share rule methods, which tell the sides apart
    ''' by e.PropertyName.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf CommonRules.ValidMeter, _MeterProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf NoDuplicatesMetersAllowed, _MeterProperty, 1)

        ' Runs first and has side effects: it reloads this item's fields from the chosen meter and
        ' ends by rechecking all rules.
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf UpdateMeterRelatedProperties, _MeterProperty, -1)

        ' Initial reading rules both run even for non-counter meters, but each returns early or
        ' passes unless the definition is a valid Counter.
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateInitialReading, _InitialReadingProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateInitialReadingDate, _InitialReadingDateProperty)

        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidNextDueDate, _ServiceNextDueOnProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidExpiryDate, _ServiceExpiryDateProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidStartDate, _ServiceStartDateProperty)
        ' Priority 1 on the start date places the next-due recalculation after ValidStartDate.
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf UpdateNextDueDate, _ServiceStartDateProperty, 1)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidExpiryMethod, _ServiceExpiryMethodProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateOccurences, _ServiceOccurencesProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateRequestTemplate, _TemplateProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidatePriority, _PriorityProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateRequestType, _RequestTypeProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateArea, _AreaProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateDepartment, _DepartmentProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateStatus, _StatusProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateWarningLevel, _ServiceWarningLevelProperty)
        ' The third argument makes the link two-way, so editing the start date rechecks the next
        ' due or expiry date and editing either of those rechecks the start date. The expiry
        ' method link below is one-way and rechecks occurrences when the method changes.
        ValidationRules.AddDependentProperty(_ServiceStartDateProperty, _ServiceNextDueOnProperty, True)
        ValidationRules.AddDependentProperty(_ServiceStartDateProperty, _ServiceExpiryDateProperty, True)
        ValidationRules.AddDependentProperty(_ServiceExpiryMethodProperty, _ServiceOccurencesProperty)
        ' Switching UseTemplate rechecks the template and every request field, since the
        ' validators decide from UseTemplate which of them are required.
        ValidationRules.AddDependentProperty(_UseTemplateProperty, _TemplateProperty)
        ValidationRules.AddDependentProperty(_UseTemplateProperty, _PriorityProperty)
        ValidationRules.AddDependentProperty(_UseTemplateProperty, _RequestTypeProperty)
        ValidationRules.AddDependentProperty(_UseTemplateProperty, _AreaProperty)
        ValidationRules.AddDependentProperty(_UseTemplateProperty, _DepartmentProperty)
        ValidationRules.AddDependentProperty(_UseTemplateProperty, _StatusProperty)

        ' Billing dates reuse the service date methods; each method picks its side from the
        ' property name.
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidNextDueDate, _BillingNextDueOnProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidExpiryDate, _BillingExpiryDateProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidStartDate, _BillingStartDateProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf UpdateNextDueDate, _BillingStartDateProperty, 1)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidExpiryMethod, _BillingExpiryMethodProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateOccurences, _BillingOccurencesProperty)
        ' The sales control account goes through two rules: the posting-account check and a
        ' warning about profit-and-loss accounts.
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateGeneralLedgerAccount, _SalesControlProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateIsProfitAndLossAccountWarning, _SalesControlProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateWarningLevel, _BillingWarningLevelProperty)

        ' One method checks minimum charge, unit cost and charge, each for a value not below zero.
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateCostCharge, _MinimumChargeProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateCostCharge, _UnitCostProperty)
        ValidationRules.AddRule(Of ServiceItemMeter)(AddressOf ValidateCostCharge, _ChargeProperty)

        ValidationRules.AddDependentProperty(_BillingStartDateProperty, _BillingNextDueOnProperty, True)
        ValidationRules.AddDependentProperty(_BillingStartDateProperty, _BillingExpiryDateProperty, True)
        ValidationRules.AddDependentProperty(_BillingExpiryMethodProperty, _BillingOccurencesProperty)
    End Sub

    ''' <summary>
    ''' Fails when another item in the parent list has the same Meter and a different Id. With no
    ''' parent, or outside the None rule state such as during a fetch, the check passes.
    ''' </summary>
    Private Shared Function NoDuplicatesMetersAllowed(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> Validation.ValidationRuleState.None Then Return True
        If Not target.Parent Is Nothing Then
            ' Assumes Parent is a ServiceItemMeterList; the DirectCast throws for any other parent
            ' type.
            For Each existing As ServiceItemMeter In DirectCast(target.Parent, ServiceItemMeterList)
                If target.Meter = existing.Meter AndAlso
                    target.Id <> existing.Id Then
                    e.Description = "Duplicate meters are not allowed"
                    Return False
                End If
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reloads settings after the meter changes: clears or defaults the initial reading, clears or
    ''' seeds each side's schedule fields, copies the definition's request defaults, charges and
    ''' account, resets warnings and order references that no longer apply, empties the own charge
    ''' breaks and reloads the meter's breaks. It always returns true and works through
    ''' LoadProperty, so setter rounding and edit checks do not apply.
    ''' </summary>
    Private Shared Function UpdateMeterRelatedProperties(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        ' Only runs in the None state, so fetches and the OnFetch recheck at the end do not
        ' overwrite stored values with meter defaults.
        If target.RuleState <> Validation.ValidationRuleState.None Then Return True
        ' Non-counter meters carry no initial reading; a counter with no reading gets zero dated
        ' on the system date, while an existing reading is kept.
        If target.MeterDetails.MeterType <> Enumerations.Service.MeterType.Counter Then
            target.LoadProperty(_InitialReadingProperty, Nothing)
            target.LoadProperty(_InitialReadingDateProperty, Nothing)
        ElseIf target.MeterDetails.MeterType = Enumerations.Service.MeterType.Counter Then
            If Not target.InitialReading.HasValue Then
                target.LoadProperty(_InitialReadingProperty, Decimal.Zero)
                target.LoadProperty(_InitialReadingDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            End If
        End If
        ' The service schedule fields are cleared when the meter has no service schedule but the
        ' item still holds a start date, or when the meter is billing-only.
        If (target.ServiceSchedule <= 0 AndAlso
                target.ServiceStartDate.HasValue) OrElse
                target.MeterDetails.Usage = Enumerations.Service.MeterUsage.Billing Then

            target.LoadProperty(_ServiceStartDateProperty, Nothing)
            target.LoadProperty(_ServiceNextDueOnProperty, Nothing)
            target.LoadProperty(_ServiceExpiryMethodProperty, Nothing)
            target.LoadProperty(_ServiceExpiryDateProperty, Nothing)
            target.LoadProperty(_ServiceOccurencesProperty, Nothing)
            target.LoadProperty(_ServiceRemainingOccurencesProperty, Nothing)
        Else
            ' Seeds a newly scheduled service side: expiry Never, start on the system date, next
            ' due from the schedule, occurrence counts zero. If a start date already exists and
            ' the meter has a schedule, the stored dates are kept.
            If target.ServiceSchedule > 0 AndAlso
                Not target.ServiceStartDate.HasValue AndAlso
                target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing Then

                target.LoadProperty(_ServiceExpiryMethodProperty, Enumerations.ExpiryMethod.Never)
                target.LoadProperty(_ServiceStartDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                ' The start date is loaded before this call because the next due date is computed
                ' from ServiceStartDate.Value.
                target.LoadProperty(_ServiceNextDueOnProperty, target.ServiceScheduleDetails.GetNextDueDate(target.ServiceStartDate.Value, True))
                target.LoadProperty(_ServiceExpiryDateProperty, Nothing)
                target.LoadProperty(_ServiceOccurencesProperty, 0)
                target.LoadProperty(_ServiceRemainingOccurencesProperty, 0)
            End If
        End If
        ' Request fields always take the meter definition's values, replacing whatever the item
        ' held.
        target.LoadProperty(_UseTemplateProperty, target.MeterDetails.UseTemplate)
        target.LoadProperty(_TemplateProperty, target.MeterDetails.Template.Id)
        target.LoadProperty(_RequestTypeProperty, target.MeterDetails.RequestType.Id)
        target.LoadProperty(_PriorityProperty, target.MeterDetails.Priority.Id)
        target.LoadProperty(_StatusProperty, target.MeterDetails.Status.Id)
        target.LoadProperty(_AreaProperty, target.MeterDetails.Area.Id)
        target.LoadProperty(_DepartmentProperty, target.MeterDetails.Department.Id)
        target.LoadProperty(_IssueProperty, target.MeterDetails.Issue)
        ' Service warnings are reset unless the meter is a Counter, not billing-only, and has no
        ' service schedule; a Counter meter with service schedule 4, for example, loses its
        ' warning settings.
        If target.MeterDetails.MeterType <> Enumerations.Service.MeterType.Counter OrElse
            target.MeterDetails.Usage = Enumerations.Service.MeterUsage.Billing OrElse
            target.ServiceSchedule > 0 Then
            target.LoadProperty(_ServiceWarningProperty, False)
            target.LoadProperty(_ServiceWarningLevelProperty, Nothing)
            target.LoadProperty(_ServiceWarningMessageProperty, String.Empty)
        End If
        ' A billing-only meter has no service side, so its service order reference is emptied.
        If target.MeterDetails.Usage = Enumerations.Service.MeterUsage.Billing Then
            target.LoadProperty(_ServiceOrderReferenceProperty, String.Empty)
        End If

        ' Billing mirror of the service schedule handling, with Service usage as the excluded
        ' case.
        If (target.BillingSchedule <= 0 AndAlso
             target.BillingStartDate.HasValue) OrElse
             target.MeterDetails.Usage = Enumerations.Service.MeterUsage.Service Then

            target.LoadProperty(_BillingStartDateProperty, Nothing)
            target.LoadProperty(_BillingNextDueOnProperty, Nothing)
            target.LoadProperty(_BillingExpiryMethodProperty, Nothing)
            target.LoadProperty(_BillingExpiryDateProperty, Nothing)
            target.LoadProperty(_BillingOccurencesProperty, Nothing)
            target.LoadProperty(_BillingRemainingOccurencesProperty, Nothing)
        Else
            ' Seeds a newly scheduled billing side the same way: expiry Never, start on the system
            ' date, next due from the billing schedule, occurrence counts zero.
            If target.BillingSchedule > 0 AndAlso
               Not target.BillingStartDate.HasValue AndAlso
               target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service Then

                target.LoadProperty(_BillingExpiryMethodProperty, Enumerations.ExpiryMethod.Never)
                target.LoadProperty(_BillingStartDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                target.LoadProperty(_BillingNextDueOnProperty, target.BillingScheduleDetails.GetNextDueDate(target.BillingStartDate.Value, True))
                target.LoadProperty(_BillingExpiryDateProperty, Nothing)
                target.LoadProperty(_BillingOccurencesProperty, 0)
                target.LoadProperty(_BillingRemainingOccurencesProperty, 0)
            End If
        End If
        ' Charges and the sales control account come straight from the definition, bypassing the
        ' rounding in the public setters.
        target.LoadProperty(_MinimumChargeProperty, target.MeterDetails.MinimumCharge)
        target.LoadProperty(_UnitCostProperty, target.MeterDetails.UnitCost)
        target.LoadProperty(_ChargeProperty, target.MeterDetails.Charge)
        target.LoadProperty(_SalesControlProperty, target.MeterDetails.SalesControl.Id)
        target.LoadProperty(_UseMeterChargeBreaksProperty, target.MeterDetails.UsesChargeBreaks)
        ' Empties the item's own charge breaks, since they were set up under the previous meter.
        target.GetProperty(_ChargeBreaksProperty).Clear()
        ' Billing warnings are reset unless the meter is a Counter, not service-only, and has no
        ' billing schedule.
        If target.MeterDetails.MeterType <> Enumerations.Service.MeterType.Counter OrElse
            target.MeterDetails.Usage = Enumerations.Service.MeterUsage.Service OrElse
            target.BillingSchedule > 0 Then
            target.LoadProperty(_BillingWarningProperty, False)
            target.LoadProperty(_BillingWarningLevelProperty, Nothing)
            target.LoadProperty(_BillingWarningMessageProperty, String.Empty)
        End If
        If target.MeterDetails.Usage = Enumerations.Service.MeterUsage.Service Then
            target.LoadProperty(_BillingOrderReferenceProperty, String.Empty)
        End If

        ' Reloads the definition's breaks for the new meter; ChargeBreaks returns them when
        ' billing settings are enforced or meter breaks are used.
        target.meterChargeBreaks = ServiceItemMeterChargeBreakList.GetMeterList(target.MeterDetails)

        ' Rechecks all rules in the OnFetch state: the validators accept it, while this rule and
        ' the other None-only rules return at once, which keeps the pass from loading defaults
        ' again.
        target.CheckRules(ValidationRuleState.OnFetch)

        Return True
    End Function

    ''' <summary>
    ''' Requires a start date on each side that applies and has a schedule. Like the other
    ''' validators it is skipped in any rule state other than None and OnFetch.
    ''' </summary>
    Private Shared Function ValidStartDate(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If (e.PropertyName.Equals(_ServiceStartDateProperty.Name) AndAlso
                target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
                target.ServiceSchedule > 0 AndAlso
                Not target.ServiceStartDate.HasValue) OrElse
            (e.PropertyName.Equals(_BillingStartDateProperty.Name) AndAlso
                target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
                target.BillingSchedule > 0 AndAlso
                Not target.BillingStartDate.HasValue) Then

            e.Description = "Start date is required"
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Recomputes the next due date from a new start date through that side's schedule; clearing
    ''' the start date leaves the next due date as it was. Runs only in the None state, so fetched
    ''' dates are not recomputed.
    ''' </summary>
    Private Shared Function UpdateNextDueDate(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> Validation.ValidationRuleState.None Then Return True
        If e.PropertyName.Equals(_ServiceStartDateProperty.Name) AndAlso
           target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
           target.ServiceSchedule > 0 Then

            If target.ServiceStartDate.HasValue Then
                target.LoadProperty(_ServiceNextDueOnProperty, target.ServiceScheduleDetails.GetNextDueDate(target.ServiceStartDate.Value, True))
            End If
        ElseIf e.PropertyName.Equals(_BillingStartDateProperty.Name) AndAlso
               target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
               target.BillingSchedule > 0 Then

            If target.BillingStartDate.HasValue Then

                target.LoadProperty(_BillingNextDueOnProperty, target.BillingScheduleDetails.GetNextDueDate(target.BillingStartDate.Value, True))
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Two checks: a next due date is required when the side has a schedule and its expiry method
    ''' is ExpiryDate, and a next due date earlier than the start date fails. A missing expiry
    ''' method compares as Nothing, which the If treats as false, so the required check does not
    ''' fire then.
    ''' </summary>
    Private Shared Function ValidNextDueDate(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If (e.PropertyName.Equals(_ServiceNextDueOnProperty.Name) AndAlso
                target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
                target.ServiceSchedule > 0 AndAlso
                Not target.ServiceNextDueOn.HasValue AndAlso
                target.ServiceExpiryMethod = Enumerations.ExpiryMethod.ExpiryDate) OrElse
            (e.PropertyName.Equals(_BillingNextDueOnProperty.Name) AndAlso
                target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
                target.BillingSchedule > 0 AndAlso
                Not target.BillingNextDueOn.HasValue AndAlso
                target.BillingExpiryMethod = Enumerations.ExpiryMethod.ExpiryDate) Then

            e.Description = "Next due date is required"
            Return False
        End If

        ' Both dates must be present for the ordering test; a next due date equal to the start
        ' date passes.
        If (e.PropertyName.Equals(_ServiceNextDueOnProperty.Name) AndAlso
                    target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
                    target.ServiceSchedule > 0 AndAlso
                    target.ServiceNextDueOn.HasValue AndAlso
                    target.ServiceStartDate.HasValue AndAlso
                    target.ServiceNextDueOn.Value < target.ServiceStartDate.Value) OrElse
                (e.PropertyName.Equals(_BillingNextDueOnProperty.Name) AndAlso
                    target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
                    target.BillingSchedule > 0 AndAlso
                    target.BillingNextDueOn.HasValue AndAlso
                    target.BillingStartDate.HasValue AndAlso
                    target.BillingNextDueOn.Value < target.BillingStartDate.Value) Then

            e.Description = "Next due on cannot be before start date"
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' An expiry date is required when the method is ExpiryDate on a scheduled side, and it must
    ''' not fall before the start date.
    ''' </summary>
    Private Shared Function ValidExpiryDate(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If (e.PropertyName.Equals(_ServiceExpiryDateProperty.Name) AndAlso
               target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
               target.ServiceSchedule > 0 AndAlso
               target.ServiceExpiryMethod = Enumerations.ExpiryMethod.ExpiryDate AndAlso
               Not target.ServiceExpiryDate.HasValue) OrElse
               (e.PropertyName.Equals(_BillingExpiryDateProperty.Name) AndAlso
               target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
               target.BillingSchedule > 0 AndAlso
               target.BillingExpiryMethod = Enumerations.ExpiryMethod.ExpiryDate AndAlso
               Not target.BillingExpiryDate.HasValue) Then

            e.Description = "Expiry date is required"
            Return False
        End If

        ' The ordering test applies only when both dates are set and the method is still
        ' ExpiryDate.
        If (e.PropertyName.Equals(_ServiceExpiryDateProperty.Name) AndAlso
                    target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
                    target.ServiceSchedule > 0 AndAlso
                    target.ServiceExpiryDate.HasValue AndAlso
                    target.ServiceStartDate.HasValue AndAlso
                    target.ServiceExpiryDate.Value < target.ServiceStartDate.Value AndAlso
                    target.ServiceExpiryMethod = Enumerations.ExpiryMethod.ExpiryDate) OrElse
               (e.PropertyName.Equals(_BillingExpiryDateProperty.Name) AndAlso
                    target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
                    target.BillingSchedule > 0 AndAlso
                    target.BillingExpiryDate.HasValue AndAlso
                    target.BillingStartDate.HasValue AndAlso
                    target.BillingExpiryDate.Value < target.BillingStartDate.Value AndAlso
                    target.BillingExpiryMethod = Enumerations.ExpiryMethod.ExpiryDate) Then

            e.Description = "Expiry date cannot be before or the same as the start date"
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' An expiry method is required on each side that applies and has a schedule.
    ''' </summary>
    Private Shared Function ValidExpiryMethod(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If (e.PropertyName.Equals(_ServiceExpiryMethodProperty.Name) AndAlso
                target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
                target.ServiceSchedule > 0 AndAlso
                Not target.ServiceExpiryMethod.HasValue) OrElse
           (e.PropertyName.Equals(_BillingExpiryMethodProperty.Name) AndAlso
                target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
                target.BillingSchedule > 0 AndAlso
                Not target.BillingExpiryMethod.HasValue) Then

            e.Description = "Expiry method is required"
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Template checks apply only when service settings are not enforced and UseTemplate is on; an
    ''' invalid meter definition skips the check.
    ''' </summary>
    Private Shared Function ValidateRequestTemplate(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If Not target.MeterDetails.IsValid Then
            Return True
        End If

        If target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
            Not target.ServiceSettingsEnforced AndAlso
            target.UseTemplate Then

            ' Zero means no template chosen and fails with its own message before the shared
            ' CommonRules check runs.
            If target.Template = 0 Then
                e.Description = "Request Template is required"
                Return False
            End If
            Return CommonRules.ValidServiceRequestTemplate(target, e)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Request type, priority, status and department share this shape: required and checked through
    ''' CommonRules only while the individual request fields are in use, that is when UseTemplate is
    ''' off and service settings are not enforced.
    ''' </summary>
    Private Shared Function ValidateRequestType(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If Not target.MeterDetails.IsValid Then
            Return True
        End If

        If target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
            Not target.ServiceSettingsEnforced AndAlso
            Not target.UseTemplate Then

            If target.RequestType = 0 Then
                e.Description = "Request Type is required"
                Return False
            End If
            Return CommonRules.ValidServiceRequestType(target, e)
        End If
        Return True
    End Function
    Private Shared Function ValidatePriority(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If Not target.MeterDetails.IsValid Then
            Return True
        End If

        If target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
            Not target.ServiceSettingsEnforced AndAlso
            Not target.UseTemplate Then

            If target.Priority = 0 Then
                e.Description = "Priority is required"
                Return False
            End If
            Return CommonRules.ValidServicePriority(target, e)
        End If
        Return True
    End Function
    Private Shared Function ValidateStatus(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If Not target.MeterDetails.IsValid Then
            Return True
        End If

        If target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
            Not target.ServiceSettingsEnforced AndAlso
            Not target.UseTemplate Then

            If target.Status = 0 Then
                e.Description = "Status is required"
                Return False
            End If
            Return CommonRules.ValidServiceStatus(target, e)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Area has no zero check here; it goes straight to CommonRules.ValidServiceArea.
    ''' </summary>
    Private Shared Function ValidateArea(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If Not target.MeterDetails.IsValid Then
            Return True
        End If

        If target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
            Not target.ServiceSettingsEnforced AndAlso
            Not target.UseTemplate Then

            Return CommonRules.ValidServiceArea(target, e)
        End If
        Return True
    End Function
    Private Shared Function ValidateDepartment(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If Not target.MeterDetails.IsValid Then
            Return True
        End If

        If target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
            Not target.ServiceSettingsEnforced AndAlso
            Not target.UseTemplate Then

            If target.Department = 0 Then
                e.Description = "Department is required"
                Return False
            End If
            Return CommonRules.ValidServiceDepartment(target, e)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Warning levels must not be negative, and only Counter meters are checked. A level of Nothing
    ''' compares as Nothing, which the If treats as false, so an empty level passes.
    ''' </summary>
    Private Shared Function ValidateWarningLevel(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If Not target.MeterDetails.IsValid Then
            Return True
        End If

        If target.MeterDetails.MeterType = Enumerations.Service.MeterType.Counter AndAlso
            ((e.PropertyName.Equals(_ServiceWarningLevelProperty.Name) AndAlso
                    target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
                    (target.ServiceWarningLevel < Decimal.Zero OrElse
                    target.ServiceWarningLevel > New Decimal(-1, -1, -1, False, 0))) OrElse
            (e.PropertyName.Equals(_BillingWarningLevelProperty.Name) AndAlso
                    target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
                    (target.BillingWarningLevel < Decimal.Zero OrElse
                    target.BillingWarningLevel > New Decimal(-1, -1, -1, False, 0)))) Then

            e.Description = "Warning level must be positive or equal to zero"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Checks an occurrence count and reports the remaining count. The value is read by property
    ''' name, converted to text and parsed; a Nothing count converts to an empty string, fails the
    ''' parse and reports an invalid argument.
    ''' </summary>
    Private Shared Function ValidateOccurences(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If (e.PropertyName.Equals(_ServiceOccurencesProperty.Name) AndAlso
                target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing AndAlso
                target.ServiceSchedule > 0 AndAlso
                target.ServiceExpiryMethod = Enumerations.ExpiryMethod.Occurrences) OrElse
            (e.PropertyName.Equals(_BillingOccurencesProperty.Name) AndAlso
                target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
                target.BillingSchedule > 0 AndAlso
                target.BillingExpiryMethod = Enumerations.ExpiryMethod.Occurrences) Then

            Dim value As Decimal
            If Decimal.TryParse(Convert.ToString(CallByName(target, e.PropertyName, CallType.Get)), value) Then
                ' Range is 0 to 100,000 inclusive; -1 or 100,001 fails.
                If value < Decimal.Zero OrElse value > 100000 Then
                    e.Description = "Value must be between 0 and 100,000"
                    Return False
                End If
                ' Only a user edit in the None state resets the remaining count to the full count;
                ' after a fetch the stored remaining count is kept. Entering 12, for example, sets
                ' remaining to 12 and shows "Remaining occurences: 12".
                If target.RuleState = ValidationRuleState.None Then
                    If e.PropertyName.Equals("ServiceOccurences") Then
                        target.LoadProperty(_ServiceRemainingOccurencesProperty, target.ServiceOccurences)
                    ElseIf e.PropertyName.Equals("BillingOccurences") Then
                        target.LoadProperty(_BillingRemainingOccurencesProperty, target.BillingOccurences)
                    End If
                End If
                ' Returning false with Information severity makes CSLA show the remaining count as
                ' an informational message without making the object invalid.
                e.Severity = Csla.Validation.RuleSeverity.Information
                If e.PropertyName.Equals("ServiceOccurences") Then
                    e.Description = String.Format("Remaining occurences: {0}", target.ServiceRemainingOccurences)
                ElseIf e.PropertyName.Equals("BillingOccurences") Then
                    e.Description = String.Format("Remaining occurences: {0}", target.BillingRemainingOccurences)
                End If
                Return False
            Else
                e.Description = String.Format("Invalid Argument {0}", e.PropertyName.ToFriendlyName)
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Rounds the initial reading to the meter's quantity precision, half away from zero (with
    ''' precision 2, 10.125 becomes 10.13), storing it through LoadProperty so no new rule run
    ''' starts, then rejects negative readings on Counter meters. An empty reading compares as
    ''' Nothing and passes.
    ''' </summary>
    Private Shared Function ValidateInitialReading(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If Not target.MeterDetails.IsValid Then
            Return True
        End If

        If target.InitialReading.HasValue Then
            target.LoadProperty(_InitialReadingProperty, Decimal.Round(target.InitialReading.Value, target.MeterDetails.QuantityPrecision, MidpointRounding.AwayFromZero))
        End If

        If target.MeterDetails.MeterType = Enumerations.Service.MeterType.Counter Then
            If target.InitialReading < Decimal.Zero OrElse
                target.InitialReading > New Decimal(-1, -1, -1, False, 0) Then

                e.Description = "Initial reading must be positive or equal to zero"
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Counter meters must have an initial reading date; other types skip the check.
    ''' </summary>
    Private Shared Function ValidateInitialReadingDate(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If Not target.MeterDetails.IsValid Then
            Return True
        End If

        If target.MeterDetails.MeterType = Enumerations.Service.MeterType.Counter Then
            If Not target.InitialReadingDate.HasValue Then
                e.Description = "An initial reading date is required"
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' The account check applies only when the billing side is in use and billing settings are not
    ''' enforced; the test itself is in CommonRules.
    ''' </summary>
    Private Shared Function ValidateGeneralLedgerAccount(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
                Not target.BillingSettingsEnforced Then

            Return CommonRules.ValidGeneralLedgerAutomaticPostingAccount(target, e)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same conditions plus an account must be selected, so an empty sales control account raises
    ''' no warning.
    ''' </summary>
    Private Shared Function ValidateIsProfitAndLossAccountWarning(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
            Not target.BillingSettingsEnforced AndAlso
            target.SalesControl <> 0 Then

            Return CommonRules.ProfitAndLossAccountWarning(target, e)
        End If
        Return True
    End Function

    ''' <summary>
    ''' The description is set before the comparison is returned, so it is shown only when the
    ''' result is false, as CSLA uses it for failed rules.
    ''' </summary>
    Private Shared Function ValidateCostCharge(target As ServiceItemMeter, e As Csla.Validation.RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.None Then Return True
        If target.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service AndAlso
            Not target.BillingSettingsEnforced Then

            If e.PropertyName.Equals(_MinimumChargeProperty.Name) Then
                e.Description = "Minimum charge must be a positive value or equal to zero"
                Return target.MinimumCharge >= Decimal.Zero
            ElseIf e.PropertyName.Equals(_ChargeProperty.Name) Then
                e.Description = "Charge must be a positive value or equal to zero"
                Return target.Charge >= Decimal.Zero
            ElseIf e.PropertyName.Equals(_UnitCostProperty.Name) Then
                e.Description = "Charge must be a positive value or equal to zero"
                Return target.UnitCost >= Decimal.Zero
            End If
        End If
        Return True
    End Function
#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Private so instances come only from the data portal factories below.
    ''' </summary>
    Private Sub New()
        MyBase.New()
        ' Turns off the IEditableObject begin, cancel and end handling CSLA would otherwise give
        ' data binding for this object.
        DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' Builds an item from the current reader row through the data portal, which runs Child_Fetch.
    ''' </summary>
    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As ServiceItemMeter
        Return DataPortal.FetchChild(Of ServiceItemMeter)(dr)
    End Function
    ''' <summary>
    ''' Creates a new item through the data portal, which runs Child_Create.
    ''' </summary>
    Friend Shared Function GetObject() As ServiceItemMeter
        Return DataPortal.CreateChild(Of ServiceItemMeter)()
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Defaults for a new item: a fresh Id from GetNextId, active, and an empty own charge-break
    ''' list; the base Child_Create runs after these are in place.
    ''' </summary>
    Private Sub Child_Create()

        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_ActiveProperty, True)
        LoadProperty(_ChargeBreaksProperty, ServiceItemMeterChargeBreakList.NewList(False))
        MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Copies one reader row into the fields without setters or rules, then loads both charge-break
    ''' lists and rechecks rules in the OnFetch state, so stored values are validated but not
    ''' replaced by meter defaults.
    ''' </summary>
    Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
        With edr
            LoadProperty(_IdProperty, .GetInteger("ServiceItemMeterId"))
            LoadProperty(_MeterProperty, .GetInteger("MeterId"))
            LoadProperty(_InitialReadingProperty, .GetNullableDecimal("InitialReading"))
            LoadProperty(_InitialReadingDateProperty, .GetNullableDateTime("InitialReadingDate"))
            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

            LoadProperty(_ServiceStartDateProperty, .GetNullableDateTime("ServiceStartDate"))
            LoadProperty(_ServiceNextDueOnProperty, .GetNullableDateTime("ServiceNextDueDate"))
            LoadProperty(_ServiceExpiryMethodProperty, .GetNullableEnum(Of Enumerations.ExpiryMethod)("ServiceExpiryMethodId"))
            LoadProperty(_ServiceExpiryDateProperty, .GetNullableDateTime("ServiceExpiryDate"))
            LoadProperty(_ServiceOccurencesProperty, .GetNullableInteger("ServiceOccurrences"))
            LoadProperty(_ServiceRemainingOccurencesProperty, .GetNullableInteger("ServiceRemainingOccurrences"))
            LoadProperty(_UseTemplateProperty, .GetBoolean("ServiceUseTemplate"))
            LoadProperty(_TemplateProperty, .GetInteger("ServiceRequestTemplateId"))
            LoadProperty(_RequestTypeProperty, .GetInteger("ServiceRequestTypeId"))
            LoadProperty(_PriorityProperty, .GetInteger("ServicePriorityId"))
            LoadProperty(_StatusProperty, .GetInteger("ServiceStatusId"))
            LoadProperty(_AreaProperty, .GetInteger("ServiceAreaId"))
            LoadProperty(_DepartmentProperty, .GetInteger("ServiceDepartmentId"))
            LoadProperty(_IssueProperty, .GetString("ServiceIssue"))
            LoadProperty(_ServiceWarningProperty, .GetBoolean("ServiceWarning"))
            LoadProperty(_ServiceWarningLevelProperty, .GetNullableDecimal("ServiceWarningLevel"))
            LoadProperty(_ServiceWarningMessageProperty, .GetString("ServiceWarningMessage"))
            LoadProperty(_ServiceOrderReferenceProperty, .GetString("ServiceOrderReference"))

            LoadProperty(_BillingStartDateProperty, .GetNullableDateTime("BillingStartDate"))
            LoadProperty(_BillingNextDueOnProperty, .GetNullableDateTime("BillingNextDueDate"))
            LoadProperty(_BillingExpiryMethodProperty, .GetNullableEnum(Of Enumerations.ExpiryMethod)("BillingExpiryMethodId"))
            LoadProperty(_BillingExpiryDateProperty, .GetNullableDateTime("BillingExpiryDate"))
            LoadProperty(_BillingOccurencesProperty, .GetNullableInteger("BillingOccurrences"))
            LoadProperty(_BillingRemainingOccurencesProperty, .GetNullableInteger("BillingRemainingOccurrences"))
            LoadProperty(_MinimumChargeProperty, .GetDecimal("BillingMinimumCharge"))
            LoadProperty(_UnitCostProperty, .GetDecimal("BillingReportingUnitCost"))
            LoadProperty(_ChargeProperty, .GetDecimal("BillingCharge"))
            LoadProperty(_SalesControlProperty, .GetInteger("BillingSalesControlId"))
            LoadProperty(_UseMeterChargeBreaksProperty, .GetBoolean("BillingUseMeterChargeBreaks"))
            LoadProperty(_BillingOrderReferenceProperty, .GetString("BillingOrderReference"))
            LoadProperty(_BillingWarningProperty, .GetBoolean("BillingWarning"))
            LoadProperty(_BillingWarningLevelProperty, .GetNullableDecimal("BillingWarningLevel"))
            LoadProperty(_BillingWarningMessageProperty, .GetString("BillingWarningMessage"))

            ' The item's own charge breaks are fetched by Id, which is loaded first from the
            ' ServiceItemMeterId column.
            LoadProperty(_ChargeBreaksProperty, ServiceItemMeterChargeBreakList.GetList(Me.Id))
            ' MeterDetails depends on Meter having been loaded from the MeterId column above.
            meterChargeBreaks = ServiceItemMeterChargeBreakList.GetMeterList(MeterDetails)

            ' The OnFetch state lets the validators run while the setter rules, guarded on None,
            ' stay idle.
            CheckRules(ValidationRuleState.OnFetch)
        End With
    End Sub

    ''' <summary>
    ''' Insert and update both call DoInsertUpdate; the same merge procedure serves both cases.
    ''' </summary>
    Private Sub Child_Insert(parentId As Integer)
        DoInsertUpdate(parentId)
    End Sub

    Private Sub Child_Update(parentId As Integer)
        DoInsertUpdate(parentId)
    End Sub

    ''' <summary>
    ''' Deletes the row by this item's Id through the delete procedure; ParentId is not sent.
    ''' </summary>
    Private Sub Child_DeleteSelf(ParentId As Integer)
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[deleteServiceItemMeter]"
                'parameters
                cmd.Parameters.AddWithValue("@ServiceItemMeterId", ReadProperty(_IdProperty))
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Saves this item through the merge procedure: which parameters are sent depends on the meter
    ''' definition, the Id comes back in an input-output parameter, and the owned children are then
    ''' saved through the field manager.
    ''' </summary>
    Private Sub DoInsertUpdate(ParentId As Integer)
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[mergeServiceItemMeter]"
                'parameters
                Dim _p_Id As New SqlClient.SqlParameter("@ServiceItemMeterId", SqlDbType.Int)
                _p_Id.Direction = ParameterDirection.InputOutput
                _p_Id.Value = Me.Id

                ' Lets the getters run without CSLA authorization checks while the parameters are
                ' read.
                Using Me.BypassPropertyChecks
                    With cmd
                        .Parameters.Add(_p_Id)
                        .Parameters.AddWithValue("@ServiceItemId", ParentId)
                        .Parameters.AddWithValue("@MeterId", Me.Meter)

                        ' Counter meters always send an initial reading and date, substituting
                        ' zero and the system date for empty values; other types send neither.
                        If Me.MeterDetails.MeterType = Enumerations.Service.MeterType.Counter Then
                            .Parameters.AddWithValue("@InitialReading", Me.InitialReading.GetValueOrDefault(Decimal.Zero))
                            .Parameters.AddWithValue("@InitialReadingDate", Me.InitialReadingDate.GetValueOrDefault(UserDefaultManager.GetManager.CM.SystemDate))
                        End If

                        .Parameters.AddWithValue("@IsActive", Me.Active)

                        ' Records the current user's name with the row.
                        .Parameters.AddWithValue("@UserName", Security.Principal.CurrentPrincipal().UserName)

                        ' Service parameters are sent only for a usage other than Billing; within
                        ' that block schedule fields need a service schedule, request fields need
                        ' settings not enforced, and either the template id or the individual
                        ' request fields go, depending on UseTemplate.
                        If Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Billing Then
                            If Me.ServiceSchedule > 0 Then
                                .Parameters.AddWithValue("@ServiceStartDate", Me.ServiceStartDate)
                                .Parameters.AddWithValue("@ServiceNextDueDate", Me.ServiceNextDueOn)
                                .Parameters.AddWithValue("@ServiceExpiryMethodId", Me.ServiceExpiryMethod)
                                ' The expiry date parameter is added only when a date is set.
                                If Me.ServiceExpiryDate.HasValue Then
                                    .Parameters.AddWithValue("@ServiceExpiryDate", Me.ServiceExpiryDate)
                                End If
                                .Parameters.AddWithValue("@ServiceOccurrences", Me.ServiceOccurences)
                                .Parameters.AddWithValue("@ServiceRemainingOccurrences", Me.ServiceRemainingOccurences)
                            End If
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
                            ' Warnings are sent under the same condition that makes them editable:
                            ' a Counter meter without a service schedule.
                            If Me.MeterDetails.MeterType = Enumerations.Service.MeterType.Counter AndAlso
                                Me.ServiceSchedule <= 0 Then

                                .Parameters.AddWithValue("@ServiceWarning", Me.ServiceWarning)
                                .Parameters.AddWithValue("@ServiceWarningLevel", Me.ServiceWarningLevel)
                                .Parameters.AddWithValue("@ServiceWarningMessage", Me.ServiceWarningMessage)
                            End If
                            .Parameters.AddWithValue("@ServiceOrderReference", Me.ServiceOrderReference)
                        End If
                        ' Billing parameters mirror the service block, with Service usage as the
                        ' excluded case.
                        If Me.MeterDetails.Usage <> Enumerations.Service.MeterUsage.Service Then
                            If Me.BillingSchedule > 0 Then
                                .Parameters.AddWithValue("@BillingStartDate", Me.BillingStartDate)
                                .Parameters.AddWithValue("@BillingNextDueDate", Me.BillingNextDueOn)
                                .Parameters.AddWithValue("@BillingExpiryMethodId", Me.BillingExpiryMethod)
                                If Me.BillingExpiryDate.HasValue Then
                                    .Parameters.AddWithValue("@BillingExpiryDate", Me.BillingExpiryDate)
                                End If
                                .Parameters.AddWithValue("@BillingOccurrences", Me.BillingOccurences)
                                .Parameters.AddWithValue("@BillingRemainingOccurrences", Me.BillingRemainingOccurences)
                            End If
                            ' Charges, account and the charge-break choice are sent only when the
                            ' definition does not enforce billing settings.
                            If Not Me.BillingSettingsEnforced Then
                                .Parameters.AddWithValue("@BillingMinimumCharge", Me.MinimumCharge)
                                .Parameters.AddWithValue("@BillingReportingUnitCost", Me.UnitCost)
                                .Parameters.AddWithValue("@BillingCharge", Me.Charge)
                                .Parameters.AddWithValue("@BillingUseMeterChargeBreaks", Me.UseMeterChargeBreaks)
                                .Parameters.AddWithValue("@BillingSalesControlId", Me.SalesControl)
                                ' Using the meter's charge breaks empties the item's own list
                                ' before the children are saved below, so its stored breaks are
                                ' removed in this save.
                                If Me.UseMeterChargeBreaks Then Me.GetProperty(_ChargeBreaksProperty).Clear()
                            End If

                            If Me.MeterDetails.MeterType = Enumerations.Service.MeterType.Counter AndAlso
                                Me.BillingSchedule <= 0 Then

                                .Parameters.AddWithValue("@BillingWarning", Me.BillingWarning)
                                .Parameters.AddWithValue("@BillingWarningLevel", Me.BillingWarningLevel)
                                .Parameters.AddWithValue("@BillingWarningMessage", Me.BillingWarningMessage)
                            End If
                            .Parameters.AddWithValue("@BillingOrderReference", Me.BillingOrderReference)
                        End If

                        .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                        .ExecuteNonQuery()

                        ' The returned key replaces the Id before the children are saved, so
                        ' children given this object see the stored key.
                        LoadProperty(_IdProperty, Convert.ToInt32(_p_Id.Value))
                        ' Saves the registered child objects, such as the item's own charge-break
                        ' list, passing this item to their data methods.
                        FieldManager.UpdateChildren(Me)
                    End With
                End Using
            End Using
        End Using
    End Sub
#End Region

End Class
End Namespace
