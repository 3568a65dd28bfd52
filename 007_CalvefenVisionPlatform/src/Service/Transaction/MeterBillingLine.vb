' Represents one meter's billing line on a service item, held in a MeterBillingLineList under a
' MeterBilling root. A line is either built from a calculated row by OnCreate, which proposes a
' reading, date and charge from the service item meter, or loaded from a saved row by OnFetch. It
' is then edited and validated, and saved through a merge stored procedure that receives the
' parent's id. Most display values are not stored: they are read on each call from DetailInfoCache
' using the stored ServiceItemId and MeterId. Once the root reports IsProcessed, CanWriteProperty
' refuses every property, the last-reading properties stop using live values, and a priority -5
' rule halts the other validation rules.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations.Service
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation

Namespace Service.Transaction

''' <summary>
''' Serializable is required because Copy duplicates the line with MyBase.Clone, which CSLA performs
''' by serialization, and because the data portal moves child objects between tiers.
''' </summary>
<Serializable()>
Public NotInheritable Class MeterBillingLine
    Inherits CalvefenBusinessBase(Of MeterBillingLine)
    Implements ITransactionLine

#Region " Properties "
    ''' <summary>
    ''' Lines built by OnCreate or Copy get their Id from GetNextId. For a new line, DoInsertUpdate
    ''' replaces it with the id returned through the InputOutput parameter.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(
        Function(c As MeterBillingLine) c.Id)
    Public Overrides ReadOnly Property Id() As Int32
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _ServiceItemIdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(
        Function(c As MeterBillingLine) c.ServiceItemId)
    Public ReadOnly Property ServiceItemId() As Int32
        Get
            Return GetProperty(_ServiceItemIdProperty)
        End Get
    End Property

    ''' <summary>
    ''' This value, and the other service item text below, is read from the cached
    ''' ServiceItemDetails on every call, so it follows the cache entry rather than a saved copy.
    ''' </summary>
    Public ReadOnly Property ServiceItemCode As String
        Get
            Return Me.ServiceItemDetails.Code
        End Get
    End Property

    Public ReadOnly Property ServiceItemDescription As String
        Get
            Return Me.ServiceItemDetails.Description
        End Get
    End Property

    ''' <summary>
    ''' Joins code and description, so code "A1" with description "Pump" gives "A1 (Pump)".
    ''' </summary>
    Public ReadOnly Property ServiceItem As String
        Get
            Return $"{Me.ServiceItemCode} ({Me.ServiceItemDescription})"
        End Get
    End Property

    Public ReadOnly Property ServiceItemUniqueIdentifier As String
        Get
            Return Me.ServiceItemDetails.UniqueIdentifier
        End Get
    End Property

    Private Shared ReadOnly _ServiceItemMeterIdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(
        Function(c As MeterBillingLine) c.ServiceItemMeterId)
    Public ReadOnly Property ServiceItemMeterId() As Int32
        Get
            Return GetProperty(_ServiceItemMeterIdProperty)
        End Get
    End Property

    Private Shared ReadOnly _MeterIdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(
        Function(c As MeterBillingLine) c.MeterId)
    Public ReadOnly Property MeterId() As Int32
        Get
            Return GetProperty(_MeterIdProperty)
        End Get

    End Property

    Public ReadOnly Property MeterCode As String
        Get
            Return Me.MeterDetails.Code
        End Get
    End Property

    Public ReadOnly Property MeterDescription As String
        Get
            Return Me.MeterDetails.Description
        End Get
    End Property

    Public ReadOnly Property Meter As String
        Get
            Return $"{Me.MeterCode} ({Me.MeterDescription})"
        End Get
    End Property

    ''' <summary>
    ''' The "g" format gives the enum member's name for a defined value, and its number otherwise.
    ''' </summary>
    Public ReadOnly Property MeterDirection As String
        Get
            Return Me.MeterDetails.Direction.ToString("g")
        End Get
    End Property

    Public ReadOnly Property MeterType As String
        Get
            Return Me.MeterDetails.MeterType.ToString("g")
        End Get
    End Property

    Public ReadOnly Property CustomerCode As String
        Get
            Return Me.ServiceItemDetails.InvoiceCustomer.Code
        End Get
    End Property

    Public ReadOnly Property CustomerName As String
        Get
            Return Me.ServiceItemDetails.InvoiceCustomer.Name
        End Get
    End Property

    Public ReadOnly Property Customer As String
        Get
            Return $"{Me.CustomerCode} ({Me.CustomerName})"
        End Get
    End Property

    ''' <summary>
    ''' Has no setter. Only OnCreate (from BillingNextDueDate) and OnFetch (from DueDate) assign it.
    ''' </summary>
    Private Shared ReadOnly _DueDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(
    Function(c As MeterBillingLine) c.DueDate)
    Public ReadOnly Property DueDate As Date?
        Get
            Return GetProperty(_DueDateProperty)
        End Get
    End Property

    ''' <summary>
    ''' OnCreate forces this to False whenever WarningFromLevel is True, so a new line has at most
    ''' one of the two warning flags set.
    ''' </summary>
    Private Shared ReadOnly _WarningProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(
        Function(c As MeterBillingLine) c.Warning)
    Public ReadOnly Property Warning As Boolean
        Get
            Return GetProperty(_WarningProperty)
        End Get
    End Property

    Private Shared ReadOnly _WarningFromLevelProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(
        Function(c As MeterBillingLine) c.WarningFromLevel)
    Public ReadOnly Property WarningFromLevel As Boolean
        Get
            Return GetProperty(_WarningFromLevelProperty)
        End Get
    End Property

    Public ReadOnly Property LineNo As Int32
        Get
            If Me.Parent Is Nothing Then Return Int32.MaxValue
            Return DirectCast(Me.Parent, IList).IndexOf(Me) + 1
        End Get
    End Property

    ''' <summary>
    ''' The Date that the reading was taken
    ''' </summary>
    Private Shared ReadOnly _ReadingDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(
        Function(c As MeterBillingLine) c.ReadingDate)
    Public Property ReadingDate As Date?
        Get
            Return GetProperty(_ReadingDateProperty)
        End Get
        Set(ByVal value As Date?)
            SetProperty(_ReadingDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The reading for this meter billing
    ''' </summary>
    Private Shared ReadOnly _ReadingProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(
        Function(c As MeterBillingLine) c.Reading)

    ''' <summary>
    ''' The upper bound is the largest Decimal value, so in practice this rule only rejects negative
    ''' readings.
    ''' </summary>
    <Validation.Range(0, 7.922816251426434E+28)>
    Public Property Reading As Decimal?
        Get
            Return GetProperty(_ReadingProperty)
        End Get
        Set(ByVal value As Decimal?)
            ' Nothing is stored unchanged. Other values are rounded to the meter's
            ' QuantityPrecision with midpoint away from zero: with precision 2, 12.345 becomes
            ' 12.35. SetProperty then runs the Reading rules, ValidReading first and then
            ' UpdateCharge.
            If value.HasValue Then
                value = Decimal.Round(value.Value, Me.MeterDetails.QuantityPrecision, MidpointRounding.AwayFromZero)
            End If
            SetProperty(_ReadingProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The meter is an estimated one or not
    ''' </summary>
    Private Shared ReadOnly _EstimatedReadingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(
        Function(c As MeterBillingLine) c.EstimatedReading)
    Public Property EstimatedReading As Boolean
        Get
            Return GetProperty(_EstimatedReadingProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_EstimatedReadingProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _InvoiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(
        Function(c As MeterBillingLine) c.Invoice)
    Public Property Invoice As Boolean
        Get
            Return GetProperty(_InvoiceProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_InvoiceProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The actual charge used for this meter billing
    ''' </summary>
    Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(
        Function(c As MeterBillingLine) c.Charge)

    <Validation.PositiveRange>
    Public Property Charge As Decimal
        Get
            Return GetProperty(_ChargeProperty)
        End Get
        Set(ByVal value As Decimal)
            ' Rounds to the user's currency decimals, so with 2 decimals 10.005 becomes 10.01.
            ' OnCreate and OnFetch call LoadProperty directly and skip this rounding.
            SetProperty(_ChargeProperty, Decimal.Round(value, UserDefaultManager.GetManager.CM.Currency.Decimals,
                                                       MidpointRounding.AwayFromZero))
        End Set
    End Property

    ''' <summary>
    ''' The warning level for this meter billing
    ''' </summary>
    Private Shared ReadOnly _WarningLevelProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(
        Function(c As MeterBillingLine) c.WarningLevel)

    <Validation.PositiveRange>
    Public Property WarningLevel As Decimal
        Get
            Return GetProperty(_WarningLevelProperty)
        End Get
        Set(ByVal value As Decimal)
            ' Uses the same rounding as Reading: the meter's QuantityPrecision with midpoint away
            ' from zero.
            SetProperty(_WarningLevelProperty, Decimal.Round(value, MeterDetails.QuantityPrecision,
                                                   MidpointRounding.AwayFromZero))
        End Set
    End Property

    ''' <summary>
    ''' The Warning message of the meter billing transaction
    ''' </summary>
    Private Shared ReadOnly _WarningMessageProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
        Function(c As MeterBillingLine) c.WarningMessage)
    <Validation.StringLength(100)>
    Public Property WarningMessage() As String
        Get
            Return GetProperty(_WarningMessageProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_WarningMessageProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Required and limited to 50 characters. OnCreate fills it as "Billing for meter: " followed
    ''' by the meter code.
    ''' </summary>
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
        Function(c As MeterBillingLine) c.Description)
    <Validation.Required>
    <Validation.StringLength(50)>
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
        Function(c As MeterBillingLine) c.Notes)
    Public Property Notes() As String Implements ITransactionLine.Notes
        Get
            Return GetProperty(_NotesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_NotesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Resolved through the cache by ServiceItemId on every call, with no field holding it, so a
    ''' changed cache entry shows up immediately.
    ''' </summary>
    Public ReadOnly Property ServiceItemDetails As ServiceItemDetailInfo
        Get
            Return DetailInfoCache.GetCache.GetObject(Of ServiceItemDetailInfo)(Me.ServiceItemId)
        End Get
    End Property

    Public ReadOnly Property ServiceItemMeterDetails() As ServiceItemMeterDetailInfo
        Get
            ' Returns Nothing when none of the service item's meters has this ServiceItemMeterId,
            ' and ValidServiceItemMeter reports that case. QuantityUnitCharge, DueCharge,
            ' UpdateCharge, OnCreate and DoInsertUpdate call into the result directly, so they
            ' need a match.
            Return Me.ServiceItemDetails.Meters.FirstOrDefault(Function(obj)
                                                                   Return obj.Id = Me.ServiceItemMeterId
                                                               End Function)
        End Get
    End Property

    Public ReadOnly Property MeterDetails() As MeterDetailInfo
        Get
            Return DetailInfoCache.GetCache.GetObject(Of MeterDetailInfo)(Me.MeterId)
        End Get
    End Property


    ''' <summary>
    ''' The last reading of this meter
    ''' </summary>
    Public ReadOnly Property LastReading() As Decimal?
        Get
            ' A detached line has a Nothing RootParent, and If treats the resulting Nothing as
            ' False, so it falls through to the live value. A processed root gives Nothing.
            ' ValidReading then compares against 0.
            If Me.RootParent?.IsProcessed Then Return Nothing
            Return Me.ServiceItemMeterDetails?.LastReading
        End Get
    End Property


    ''' <summary>
    ''' The last reading date of this meter
    ''' </summary>
    Public ReadOnly Property LastReadingDate() As Date?
        Get
            If Me.RootParent?.IsProcessed Then Return Nothing
            Return Me.ServiceItemMeterDetails?.LastReadingDate
        End Get
    End Property

    Private Shared ReadOnly _LastBillingReading As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(
        Function(c As MeterBillingLine) c.LastBillingReading)
    Public ReadOnly Property LastBillingReading() As Decimal?
        Get
            ' For a processed root this returns the stored value that only OnFetch loads.
            ' Otherwise it reads the live value from the service item meter. DoInsertUpdate sends
            ' whichever of the two applies.
            If Me.RootParent?.IsProcessed Then Return GetProperty(_LastBillingReading)
            Return Me.ServiceItemMeterDetails?.LastBillingReading
        End Get
    End Property

    Private Shared ReadOnly _LastBillingReadingDate As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(
        Function(c As MeterBillingLine) c.LastBillingReadingDate)
    Public ReadOnly Property LastBillingReadingDate() As Date?
        Get
            ' Uses the same processed-versus-live switch as LastBillingReading, with the stored
            ' date loaded in OnFetch.
            If Me.RootParent?.IsProcessed Then Return GetProperty(_LastBillingReadingDate)
            Return Me.ServiceItemMeterDetails?.LastBillingReadingDate
        End Get
    End Property

    ''' <summary>
    ''' Last reading used for meter service
    ''' </summary>
    Public ReadOnly Property LastServiceReading() As Decimal?
        Get
            If Me.RootParent?.IsProcessed Then Return Nothing
            Return Me.ServiceItemMeterDetails?.LastServiceReading
        End Get
    End Property


    ''' <summary>
    ''' Last reading date of this meter for service
    ''' </summary>
    Public ReadOnly Property LastServiceReadingDate() As Date?
        Get
            If Me.RootParent?.IsProcessed Then Return Nothing
            Return Me.ServiceItemMeterDetails?.LastServiceReadingDate
        End Get
    End Property
#End Region

    Public ReadOnly Property QuantityMeasure As String
        Get
            Return Me.MeterDetails.QuantityMeasure
        End Get
    End Property

    Public ReadOnly Property QuantityUnitCharge As Decimal?
        Get
            Return Me.ServiceItemMeterDetails.GetChargeBreakUnitCharge(Me.Reading)
        End Get
    End Property

    Public ReadOnly Property DueCharge As Decimal
        Get
            Return Me.ServiceItemMeterDetails.CalculateCharge(Me.Reading)
        End Get
    End Property

#Region " Business Rules "

    ''' <summary>
    ''' Reaches the MeterBilling root through the parent list. Returns Nothing for a detached line,
    ''' and every caller allows for that.
    ''' </summary>
    Private ReadOnly Property RootParent() As MeterBilling
        Get
            Return CType(Me.Parent, MeterBillingLineList)?.RootParent
        End Get
    End Property

    ''' <summary>
    ''' Runs all rules with the OnFetch state. UpdateCharge does nothing unless RuleState is
    ''' Original, so this pass refreshes broken rules without recalculating Charge.
    ''' </summary>
    Friend Sub RunLineValidationRefreshRules()
        Me.CheckRules(ValidationRuleState.OnFetch)
    End Sub

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        ' A processed root makes every property read-only, before any of the per-property cases
        ' below are checked.
        If Me.RootParent IsNot Nothing AndAlso Me.RootParent.IsProcessed Then Return False

        Select Case propertyName

            ' WarningLevel is editable only for level-based warnings. WarningMessage is editable
            ' when either warning flag is set.
            Case _WarningLevelProperty.Name
                Return Me.WarningFromLevel

            Case _WarningMessageProperty.Name
                Return Me.Warning OrElse Me.WarningFromLevel

            ' The reading fields are editable only for Counter meters, which matches OnCreate
            ' leaving ReadingDate empty for other meter types.
            Case _ReadingDateProperty.Name, _ReadingProperty.Name, _EstimatedReadingProperty.Name
                Return Me.MeterDetails.MeterType = Core.Enumerations.Service.MeterType.Counter

            Case Else
                Return MyBase.CanWriteProperty(propertyName)

        End Select

    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Attaches the processed-state guard to every registered property at priority -5, so it
        ' runs before the priority 0 and 1 rules. Setting StopProcessing skips the remaining rules
        ' for that property.
        For Each Prop As Csla.Core.IPropertyInfo In MyBase.FieldManager.GetRegisteredProperties
            MyBase.ValidationRules.AddRule(Of MeterBillingLine)(AddressOf PreventValidationRulesWhenProcessed, Prop, -5)
        Next

        MyBase.ValidationRules.AddRule(Of MeterBillingLine)(AddressOf CommonRules.ValidServiceItem,
        _ServiceItemIdProperty, 0)

        MyBase.ValidationRules.AddRule(Of MeterBillingLine)(AddressOf CommonRules.ValidMeter,
        _MeterIdProperty, 0)

        MyBase.ValidationRules.AddRule(Of MeterBillingLine)(AddressOf ValidServiceItemMeter,
        _ServiceItemMeterIdProperty, 0)

        ' On Reading, ValidReading runs at priority 0, before UpdateCharge at priority 1, so the
        ' warning is set before the charge is recalculated.
        MyBase.ValidationRules.AddRule(Of MeterBillingLine)(AddressOf ValidReading,
        _ReadingProperty, 0)

        MyBase.ValidationRules.AddRule(Of MeterBillingLine)(AddressOf UpdateCharge,
        _ReadingProperty, 1)

        MyBase.ValidationRules.AddRule(Of MeterBillingLine)(AddressOf ValidReadingDate,
        _ReadingDateProperty, 0)

        MyBase.ValidationRules.AddRule(Of MeterBillingLine)(AddressOf ValidDueDate,
       _DueDateProperty, 0)
    End Sub

    ''' <summary>
    ''' Always returns True, so the guard never breaks a rule itself; its only effect is to stop the
    ''' rules that follow.
    ''' </summary>
    Private Shared Function PreventValidationRulesWhenProcessed(target As MeterBillingLine, e As Csla.Validation.RuleArgs) As Boolean
        If target.RootParent?.IsProcessed Then e.StopProcessing = True
        Return True
    End Function

    ''' <summary>
    ''' Both failures keep the default rule severity: the line has no matching service item meter,
    ''' or that meter is not ServiceItemMeterActive.
    ''' </summary>
    Private Shared Function ValidServiceItemMeter(target As MeterBillingLine, e As Csla.Validation.RuleArgs) As Boolean
        Dim lobjServiceItemMeter As ServiceItemMeterDetailInfo = target.ServiceItemMeterDetails
        If lobjServiceItemMeter Is Nothing Then
            e.Description = "The meter must be assigned to the service item"
            Return False
        End If

        If Not lobjServiceItemMeter.ServiceItemMeterActive Then
            e.Description = "A service item meter must be active"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Applies only to active Counter meters and only ever raises warnings. A Nothing Reading makes
    ''' the comparison Nothing, which If treats as False, so an empty reading passes.
    ''' </summary>
    Private Shared Function ValidReading(target As MeterBillingLine, e As Csla.Validation.RuleArgs) As Boolean
        Dim lobjServiceItemMeter As ServiceItemMeterDetailInfo = target.ServiceItemMeterDetails
        If lobjServiceItemMeter Is Nothing Then Return True

        If Not lobjServiceItemMeter.Active OrElse
            lobjServiceItemMeter.Meter.MeterType <> Core.Enumerations.Service.MeterType.Counter Then Return True
        e.Severity = Csla.Validation.RuleSeverity.Warning

        ' Example for an ascending meter with last reading 100: a reading of 100 warns and 101
        ' passes. A missing last reading compares against 0.
        If lobjServiceItemMeter.Meter.Direction = Core.Enumerations.Service.MeterDirection.Ascending AndAlso
            (target.Reading <= target.LastReading.GetValueOrDefault()) Then
            e.Description = "The meter is an ascending counter and the reading is less than or equal to the last reading."
            Return False
        End If

        If lobjServiceItemMeter.Meter.Direction = Core.Enumerations.Service.MeterDirection.Descending AndAlso
            (target.Reading >= target.LastReading.GetValueOrDefault()) Then
            e.Description = "The meter is a descending counter and the reading is greater than or equal to the last reading."
            Return False
        End If

        Return True

    End Function

    Private Shared Function UpdateCharge(target As MeterBillingLine, e As Csla.Validation.RuleArgs) As Boolean

        ' Recalculates Charge only in the Original rule state, so any edit to Reading replaces a
        ' manually entered Charge. Refresh passes that use OnFetch leave it alone.
        If target.RuleState <> ValidationRuleState.Original Then Return True
        target.Charge = target.ServiceItemMeterDetails.CalculateCharge(target.Reading)
        Return True

    End Function

    Private Shared Function ValidReadingDate(target As MeterBillingLine, e As Csla.Validation.RuleArgs) As Boolean
        Dim lobjServiceItemMeter As ServiceItemMeterDetailInfo = target.ServiceItemMeterDetails
        If lobjServiceItemMeter Is Nothing Then Return True

        If Not lobjServiceItemMeter.Active OrElse
            lobjServiceItemMeter.Meter.MeterType <> Core.Enumerations.Service.MeterType.Counter Then Return True

        ' An empty date on an active Counter meter is an error. A date on or before the last
        ' reading date is only a warning, and a missing last date compares against Date's default,
        ' the earliest value.
        If target.ReadingDate Is Nothing Then
            e.Severity = Csla.Validation.RuleSeverity.Error
            e.Description = "The reading date cannot be empty."
            Return False
        ElseIf target.ReadingDate <= target.LastReadingDate.GetValueOrDefault() Then
            e.Severity = Csla.Validation.RuleSeverity.Warning
            e.Description = "The reading date is less than or equal to the last reading date."
            Return False
        End If

        Return True

    End Function

    Private Shared Function ValidDueDate(target As MeterBillingLine, e As Csla.Validation.RuleArgs) As Boolean

        ' No service item meter is reported by ValidServiceItemMeter.
        If target.ServiceItemMeterDetails Is Nothing Then Return True

        ' Fails when this line carries a warning but the service item meter no longer has
        ' BillingWarning set.
        If target.Warning AndAlso
            Not target.ServiceItemMeterDetails.BillingWarning Then
            e.Description = "The meter billing has been done already, suggest to delete saved meter billing and calculate again"
            Return False
        End If

        ' An empty DueDate becomes Date.MaxValue, so it never counts as earlier than
        ' BillingNextDueOn. The check applies only when the meter's BillingSchedule is valid.
        If target.DueDate.GetValueOrDefault(Date.MaxValue) <
            target.ServiceItemMeterDetails.BillingNextDueOn AndAlso
            target.MeterDetails.BillingSchedule.IsValid Then
            e.Description = "The meter billing due date is less than the current due date. The meter billing has" +
                            " been done already, suggest to delete saved meter billing and calculate again"
            Return False
        End If

        ' The shared transaction-date rule runs only when a due date exists. Its result decides
        ' the outcome directly.
        If target.DueDate IsNot Nothing AndAlso
            Not CommonRules.ValidTransactionDate(target, e) Then Return False

        ' For Counter meters with a valid schedule and a root, the next due date after this line's
        ' DueDate is computed. If MeterBillingTo is on or after that date, at least one more bill
        ' falls inside the run's range, and a warning is raised.
        If target.MeterDetails.MeterType = Core.Enumerations.Service.MeterType.Counter AndAlso
            target.MeterDetails.BillingSchedule.IsValid AndAlso
            target.RootParent IsNot Nothing Then
            If target.RootParent.MeterBillingTo >=
                target.MeterDetails.BillingSchedule.GetNextDueDate(target.DueDate.GetValueOrDefault(Date.MaxValue), False) Then
                e.Severity = Csla.Validation.RuleSeverity.Warning
                e.Description = "You will need to run meter billing run again for this date after process as there are multiple bills needed for this meter."
                Return False
            End If
        End If

        Return True

    End Function

#End Region

#Region " Common "

    Friend Sub MarkAsDirty() Implements ITransactionLine.MarkAsDirty
        ' Passes True to MarkDirty, which in CSLA suppresses the property-changed notification.
        MyBase.MarkDirty(True)
    End Sub

    Private Sub DoProcess() Implements ITransactionLine.DoProcess
        ' do nothing
    End Sub

    ''' <summary>
    ''' The clone gets a fresh Id and MarkNew, so saving it inserts a new row instead of updating
    ''' the source. Rules then rerun in OnFetch state, which keeps the copied Charge.
    ''' </summary>
    Private Function Copy() As ITransactionLine Implements ITransactionLine.Copy

        Dim lobjCopy As MeterBillingLine = MyBase.Clone

        lobjCopy.LoadProperty(_IdProperty, GetNextId)
        lobjCopy.MarkNew()
        lobjCopy.RunLineValidationRefreshRules()

        Return lobjCopy

    End Function

#End Region

#Region " Construction "

    Private Sub New() 'Require use of factory methods
        ' Turns off CSLA's IEditableObject handling, so data binding's BeginEdit and CancelEdit do
        ' not snapshot or roll back this child.
        MyBase.DisableIEditableObject = True
    End Sub

    ''' <summary>
    ''' Both factories go through FetchChild. The Calculated flag chooses the branch in Child_Fetch:
    ''' False loads a saved row, True builds a proposed line.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As MeterBillingLine
        Return DataPortal.FetchChild(Of MeterBillingLine)(edr, False)
    End Function

    Friend Shared Function NewObject(ByVal edr As ExtendedSafeDataReader) As MeterBillingLine
        Return DataPortal.FetchChild(Of MeterBillingLine)(edr, True)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' With Calculated set, the reader holds a calculated row, and OnCreate reads billing-schedule
    ''' columns from it instead of saved line columns.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal Calculated As Boolean)
        If Calculated Then
            Me.OnCreate(edr)
            Exit Sub
        End If
        Me.OnFetch(edr)
    End Sub

    Private Sub Child_Create(ByVal edr As ExtendedSafeDataReader)
        Me.OnCreate(edr)
    End Sub

    ''' <summary>
    ''' Insert and update share DoInsertUpdate because the merge procedure handles both cases.
    ''' </summary>
    Private Overloads Sub Child_Insert(ByVal parent As MeterBilling)
        Me.DoInsertUpdate(parent)
    End Sub

    Private Overloads Sub Child_Update(ByVal parent As MeterBilling)
        Me.DoInsertUpdate(parent)
    End Sub

    ''' <summary>
    ''' The order matters. The three ids must be loaded first, because MeterDetails,
    ''' ServiceItemMeterDetails and LastReading resolve from them. WarningFromLevel must come before
    ''' Warning, and Reading before Charge.
    ''' </summary>
    Private Sub OnCreate(ByVal edr As ExtendedSafeDataReader)

        MyBase.LoadProperty(_IdProperty, GetNextId)
        MyBase.LoadProperty(_ServiceItemIdProperty, edr.GetInteger("ServiceItemId"))
        MyBase.LoadProperty(_ServiceItemMeterIdProperty, edr.GetInteger("ServiceItemMeterId"))
        MyBase.LoadProperty(_MeterIdProperty, edr.GetInteger("MeterId"))

        MyBase.LoadProperty(_DueDateProperty, edr.GetNullableDateTime("BillingNextDueDate"))
        MyBase.LoadProperty(_WarningFromLevelProperty, edr.GetBoolean("BillingWarningFromLevel"))
        ' Example: BillingWarningFromLevel True with BillingWarning True still loads Warning as
        ' False, which leaves only the level-based warning.
        If Me.WarningFromLevel Then
            MyBase.LoadProperty(_WarningProperty, False)
        Else
            MyBase.LoadProperty(_WarningProperty, edr.GetBoolean("BillingWarning"))
        End If
        MyBase.LoadProperty(_WarningLevelProperty, edr.GetDecimal("BillingWarningLevel"))
        MyBase.LoadProperty(_WarningMessageProperty, edr.GetString("BillingWarningMessage"))
        MyBase.LoadProperty(_DescriptionProperty, String.Format("Billing for meter: {0}", Me.MeterDetails.Code))
        ' The proposed reading starts at the last reading, so ValidReading warns until the user
        ' enters a value beyond it.
        MyBase.LoadProperty(_ReadingProperty, Me.LastReading)
        ' Counter meters default the reading date to the user's system date. Other meter types get
        ' no date.
        MyBase.LoadProperty(_ReadingDateProperty, If(Me.MeterDetails.MeterType <> Core.Enumerations.Service.MeterType.Counter, Nothing, New Date?(UserDefaultManager.GetManager.CM.SystemDate)))
        MyBase.LoadProperty(_EstimatedReadingProperty, False)
        MyBase.LoadProperty(_InvoiceProperty, True)
        ' The charge is calculated directly from the proposed reading. LoadProperty bypasses the
        ' Charge setter's rounding and does not run the rules.
        MyBase.LoadProperty(_ChargeProperty, Me.ServiceItemMeterDetails.CalculateCharge(Me.Reading))
        MyBase.LoadProperty(_NotesProperty, String.Empty)
        MyBase.MarkNew()

    End Sub

    ''' <summary>
    ''' Loads every stored column, including the saved last-billing reading and date, which
    ''' LastBillingReading and LastBillingReadingDate return once the root is processed.
    ''' </summary>
    Private Sub OnFetch(ByVal edr As ExtendedSafeDataReader)

        MyBase.LoadProperty(_IdProperty, edr.GetInteger("MeterBillingLineId"))
        MyBase.LoadProperty(_ServiceItemIdProperty, edr.GetInteger("ServiceItemId"))
        MyBase.LoadProperty(_ServiceItemMeterIdProperty, edr.GetInteger("ServiceItemMeterId"))
        MyBase.LoadProperty(_MeterIdProperty, edr.GetInteger("MeterId"))
        MyBase.LoadProperty(_DueDateProperty, edr.GetNullableDateTime("DueDate"))
        MyBase.LoadProperty(_WarningFromLevelProperty, edr.GetBoolean("IsWarningFromLevel"))
        MyBase.LoadProperty(_WarningProperty, edr.GetBoolean("IsWarning"))

        MyBase.LoadProperty(_WarningLevelProperty, edr.GetDecimal("WarningLevel"))
        MyBase.LoadProperty(_WarningMessageProperty, edr.GetString("WarningMessage"))
        MyBase.LoadProperty(_DescriptionProperty, edr.GetString("Description"))

        MyBase.LoadProperty(_ReadingProperty, edr.GetNullableDecimal("Reading"))
        MyBase.LoadProperty(_ReadingDateProperty, edr.GetNullableDateTime("ReadingDate"))
        MyBase.LoadProperty(_EstimatedReadingProperty, edr.GetBoolean("EstimatedReading"))
        MyBase.LoadProperty(_InvoiceProperty, edr.GetBoolean("Invoice"))

        MyBase.LoadProperty(_ChargeProperty, edr.GetDecimal("ActualCharge"))
        MyBase.LoadProperty(_NotesProperty, edr.GetString("Notes"))
        MyBase.LoadProperty(_LastBillingReading, edr.GetNullableDecimal("LastBillingReading"))
        MyBase.LoadProperty(_LastBillingReadingDate, edr.GetNullableDateTime("LastBillingReadingDate"))

    End Sub

    ''' <summary>
    ''' Removes the saved row by Id through the delete stored procedure, using the platform company
    ''' connection.
    ''' </summary>
    Protected Overrides Sub Child_DeleteSelf()

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[deleteMeterBillingLine]"
                cmd.Parameters.AddWithValue("@MeterBillingLineId", Me.Id)
                cmd.ExecuteNonQuery()
            End Using
        End Using

    End Sub

    Private Sub DoInsertUpdate(ByVal parent As MeterBilling)

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[sv].[mergeMeterBillingLine]"

                ' The id is passed in both directions: the current Id goes in, and for a new line
                ' the procedure's id comes back.
                Dim Result = cmd.Parameters.AddWithValue("@MeterBillingLineId", Me.Id)
                Result.Direction = ParameterDirection.InputOutput
                cmd.Parameters.AddWithValue("@MeterBillingId", parent.Id)
                cmd.Parameters.AddWithValue("@ServiceItemId", Me.ServiceItemId)
                cmd.Parameters.AddWithValue("@ServiceItemMeterId", Me.ServiceItemMeterId)
                cmd.Parameters.AddWithValue("@LineNo", Me.LineNo)

                ' Reading, cost and charge-per-quantity values are sent only for Counter meters.
                ' For other meter types these parameters are omitted.
                If Me.MeterDetails.MeterType = Core.Enumerations.Service.MeterType.Counter Then
                    cmd.Parameters.AddWithValue("@Reading", Me.Reading)
                    cmd.Parameters.AddWithValue("@ReadingDate", Me.ReadingDate)
                    cmd.Parameters.AddWithValue("@EstimatedReading", Me.EstimatedReading)
                    cmd.Parameters.AddWithValue("@CostPerQuantity", Me.ServiceItemMeterDetails.UnitCost.GetValueOrDefault())
                    cmd.Parameters.AddWithValue("@ChargePerQuantity", Me.QuantityUnitCharge.GetValueOrDefault())
                    cmd.Parameters.AddWithValue("@MinimumCharge", Me.ServiceItemMeterDetails.MinimumCharge)
                    ' The last-billing parameters are added only when they have a value. Before
                    ' processing they come from the live service item meter; after processing they
                    ' come from the stored columns.
                    If Me.LastBillingReading.HasValue Then
                        cmd.Parameters.AddWithValue("@LastBillingReading", Me.LastBillingReading.Value)
                    End If
                    If Me.LastBillingReadingDate.HasValue Then
                        cmd.Parameters.AddWithValue("@LastBillingReadingDate", Me.LastBillingReadingDate.Value)
                    End If
                End If

                cmd.Parameters.AddWithValue("@IsWarningFromLevel", Me.WarningFromLevel)
                cmd.Parameters.AddWithValue("@IsWarning", Me.Warning)
                cmd.Parameters.AddWithValue("@WarningLevel", Me.WarningLevel)
                cmd.Parameters.AddWithValue("@WarningMessage", Me.WarningMessage)

                cmd.Parameters.AddWithValue("@CustomerId", Me.ServiceItemDetails.InvoiceCustomer.Id)
                ' @Charge is the service item meter's configured charge. @ActualCharge is this
                ' line's possibly edited Charge, and @DueCharge is recalculated from Reading.
                cmd.Parameters.AddWithValue("@Charge", Me.ServiceItemMeterDetails.Charge)
                cmd.Parameters.AddWithValue("@Invoice", Me.Invoice)
                cmd.Parameters.AddWithValue("@ActualCharge", Me.Charge)
                cmd.Parameters.AddWithValue("@DueCharge", Me.DueCharge)
                ' IIf evaluates both branches and returns Object, so an empty DueDate is sent as
                ' DBNull.Value.
                cmd.Parameters.AddWithValue("@DueDate", IIf(Me.DueDate.HasValue, Me.DueDate.GetValueOrDefault(), DBNull.Value))
                cmd.Parameters.AddWithValue("@Description", Me.Description)
                cmd.Parameters.AddWithValue("@Notes", Me.Notes)

                ' The current principal's user name goes with every save.
                cmd.Parameters.AddWithValue("@UserName", Principal.CurrentPrincipal.UserName)
                cmd.Parameters.AddWithValue("@ApplicationKey", "Vision453609U")
                cmd.ExecuteNonQuery()
                ' Only new lines take the id returned by the procedure. Existing lines keep their
                ' Id.
                If MyBase.IsNew Then
                    MyBase.LoadProperty(_IdProperty, Convert.ToInt32(Result.Value))
                End If
            End Using
        End Using

    End Sub

#End Region

End Class

End Namespace
