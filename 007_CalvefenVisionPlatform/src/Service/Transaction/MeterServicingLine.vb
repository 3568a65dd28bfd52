' Represents one line of a meter servicing transaction as a serializable CSLA child object: one
' service item meter with its due date, warning settings and, for counter meters, a reading. Lines
' are built either from a calculated servicing row (OnCreate) or from a saved line row (OnFetch).
' Saving goes through a merge stored procedure, and a posted line can also create and save a
' ServiceRequest. Display values come from DetailInfoCache, looked up by id on every access. While
' the owning MeterServicing is processed, the object is locked: writes are refused, validation
' stops early, and the last-reading values switch from live details to stored snapshots or empty
' values.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations.Contacts
Imports Calvefen.Vision.Platform.Core.Enumerations.Service
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation


Namespace Service.Transaction

    <Serializable()> _
    Public NotInheritable Class MeterServicingLine

        Inherits CalvefenBusinessBase(Of MeterServicingLine)

        Implements ITransactionLine

#Region " Properties "

        ''' <summary>
        ''' Holds a temporary id from GetNextId until the first insert. After that it holds the id
        ''' the merge procedure returns in its InputOutput parameter.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _ServiceItemIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceItemId)
        Public ReadOnly Property ServiceItemId As Integer
            Get
                Return GetProperty(_ServiceItemIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Reads through ServiceItemDetails, so each access is a fresh cache lookup by
        ''' ServiceItemId and no copy is stored on the line.
        ''' </summary>
        Public ReadOnly Property ServiceItemCode As String
            Get
                Return ServiceItemDetails.Code
            End Get
        End Property

        Public ReadOnly Property ServiceItemDescription As String
            Get
                Return ServiceItemDetails.Description
            End Get
        End Property

        ''' <summary>
        ''' Combines the code and description, for example code "P100" and description "Main pump"
        ''' give "P100 (Main pump)".
        ''' </summary>
        Public ReadOnly Property ServiceItem As String
            Get
                Return String.Format("{0} ({1})", ServiceItemCode, ServiceItemDescription)
            End Get
        End Property

        Public ReadOnly Property ServiceItemUniqueIdentifier As String
            Get
                Return ServiceItemDetails.UniqueIdentifier
            End Get
        End Property

        Private Shared ReadOnly _ServiceItemMeterIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ServiceItemMeterId)
        Public ReadOnly Property ServiceItemMeterId As Integer
            Get
                Return GetProperty(_ServiceItemMeterIdProperty)
            End Get
        End Property

        Private Shared ReadOnly _MeterIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.MeterId)
        Public ReadOnly Property MeterId As Integer
            Get
                Return GetProperty(_MeterIdProperty)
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

        Public ReadOnly Property Meter As String
            Get
                Return String.Format("{0} ({1})", MeterCode, MeterDescription)
            End Get
        End Property

        ''' <summary>
        ''' The "g" format gives the enum member's name, or its numeric value when the value matches
        ''' no defined member.
        ''' </summary>
        Public ReadOnly Property MeterDirection As String
            Get
                Return MeterDetails.Direction.ToString("g")
            End Get
        End Property

        Public ReadOnly Property MeterType As String
            Get
                Return MeterDetails.MeterType.ToString("g")
            End Get
        End Property

        ''' <summary>
        ''' Customer data comes from the service item's cached details, not from anything stored on
        ''' the line.
        ''' </summary>
        Public ReadOnly Property CustomerCode As String
            Get
                Return ServiceItemDetails.Customer.Code
            End Get
        End Property

        Public ReadOnly Property CustomerName As String
            Get
                Return ServiceItemDetails.Customer.Name
            End Get
        End Property

        Public ReadOnly Property Customer As String
            Get
                Return String.Format("{0} ({1})", CustomerCode, CustomerName)
            End Get
        End Property

        Private Shared ReadOnly _DueDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.DueDate)
        Public ReadOnly Property DueDate As Date?
            Get
                Return GetProperty(_DueDateProperty)
            End Get
        End Property

        ''' <summary>
        ''' For calculated lines OnCreate forces this to False when WarningFromLevel is set, so a
        ''' new line never has both flags. CanWriteProperty uses the two flags to decide whether
        ''' WarningLevel and WarningMessage can be edited.
        ''' </summary>
        Private Shared ReadOnly _WarningProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Warning)
        Public ReadOnly Property Warning As Boolean
            Get
                Return GetProperty(_WarningProperty)
            End Get
        End Property

        Private Shared ReadOnly _WarningFromLevelProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.WarningFromLevel)
        Public ReadOnly Property WarningFromLevel As Boolean
            Get
                Return GetProperty(_WarningFromLevelProperty)
            End Get
        End Property

        Public ReadOnly Property LineNo As Integer
            Get
                Return If(Parent Is Nothing, Integer.MaxValue, CType(Parent, IList).IndexOf(Me) + 1)
            End Get
        End Property

        Private Shared ReadOnly _ReadingDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.ReadingDate)
        Public Property ReadingDate As Date?
            Get
                Return GetProperty(_ReadingDateProperty)
            End Get
            Set(ByVal value As Date?)
                SetProperty(_ReadingDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ReadingProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.Reading)
        <Range(0D, Decimal.MaxValue)>
        Public Property Reading As Decimal?
            Get
                Return GetProperty(_ReadingProperty)
            End Get
            Set(ByVal value As Decimal?)
                ' Rounds to the meter's QuantityPrecision with midpoint away from zero, for
                ' example 12.345 at precision 2 becomes 12.35. An empty value is stored unrounded.
                ' The meter must resolve through MeterDetails before a value is assigned.
                If value.HasValue Then value = Decimal.Round(value.Value, MeterDetails.QuantityPrecision, MidpointRounding.AwayFromZero)
                SetProperty(_ReadingProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EstimatedReadingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.EstimatedReading)
        Public Property EstimatedReading As Boolean
            Get
                Return GetProperty(_EstimatedReadingProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_EstimatedReadingProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CreateServiceRequestProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CreateServiceRequest)
        Public Property CreateServiceRequest As Boolean
            Get
                Return GetProperty(_CreateServiceRequestProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CreateServiceRequestProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _WarningLevelProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.WarningLevel)
        <PositiveRange()>
        Public Property WarningLevel As Decimal
            Get
                Return GetProperty(_WarningLevelProperty)
            End Get
            Set(value As Decimal)
                ' Rounds with the same meter precision as Reading, for example 7.5 at precision 0
                ' becomes 8. The value cannot be empty, so every assignment is rounded.
                SetProperty(_WarningLevelProperty, Decimal.Round(value, MeterDetails.QuantityPrecision, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _WarningMessageProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.WarningMessage)
        <StringLength(100)>
        Public Property WarningMessage As String
            Get
                Return GetProperty(_WarningMessageProperty)
            End Get
            Set(value As String)
                SetProperty(_WarningMessageProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Required()>
        <StringLength(50)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Public Property Notes As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Every call looks up the cache by the current ServiceItemId, and the related display and
        ''' validation properties depend on this result.
        ''' </summary>
        Public ReadOnly Property ServiceItemDetails() As ServiceItemDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of ServiceItemDetailInfo)(Me.ServiceItemId)
            End Get
        End Property

        ''' <summary>
        ''' Finds the service item's meter entry whose Id equals ServiceItemMeterId. Returns Nothing
        ''' when the meter is not assigned to the item, which ValidServiceItemMeter reports and the
        ''' other rules treat as a reason to skip.
        ''' </summary>
        Public ReadOnly Property ServiceItemMeterDetails As ServiceItemMeterDetailInfo
            Get
                Return ServiceItemDetails.Meters.FirstOrDefault(Function(obj) obj.Id = ServiceItemMeterId)
            End Get
        End Property

        Public ReadOnly Property MeterDetails() As MeterDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of MeterDetailInfo)(Me.MeterId)
            End Get
        End Property

        ''' <summary>
        ''' RootParent?.IsProcessed gives Nothing when there is no parent, and If treats that as
        ''' False. A detached or unprocessed line therefore shows the live last reading, and a
        ''' processed one shows an empty value.
        ''' </summary>
        Public ReadOnly Property LastReading As Decimal?
            Get
                Return If(RootParent?.IsProcessed, New Decimal?(), ServiceItemMeterDetails?.LastReading)
            End Get
        End Property

        Public ReadOnly Property LastReadingDate As Date?
            Get
                Return If(RootParent?.IsProcessed, New Date?(), ServiceItemMeterDetails?.LastReadingDate)
            End Get
        End Property

        Public ReadOnly Property LastBillingReading As Decimal?
            Get
                Return If(RootParent?.IsProcessed, New Decimal?(), ServiceItemMeterDetails?.LastBillingReading)
            End Get
        End Property

        Public ReadOnly Property LastBillingReadingDate As Date?
            Get
                Return If(RootParent?.IsProcessed, New Date?(), ServiceItemMeterDetails?.LastBillingReadingDate)
            End Get
        End Property

        ''' <summary>
        ''' Unlike the other last-reading values, this one has a stored snapshot. OnFetch loads it,
        ''' and it is returned once the root is processed. Before that the live service item meter
        ''' value is returned, and DoInsertUpdate saves that live value as the snapshot.
        ''' </summary>
        Private Shared ReadOnly _LastServiceReading As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.LastServiceReading)
        Public ReadOnly Property LastServiceReading As Decimal?
            Get
                Return If(RootParent?.IsProcessed, GetProperty(_LastServiceReading), ServiceItemMeterDetails?.LastServiceReading)
            End Get
        End Property

        Private Shared ReadOnly _LastServiceReadingDate As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.LastServiceReadingDate)
        Public ReadOnly Property LastServiceReadingDate As Date?
            Get
                Return If(RootParent?.IsProcessed, GetProperty(_LastServiceReadingDate), ServiceItemMeterDetails?.LastServiceReadingDate)
            End Get
        End Property

        ''' <summary>
        ''' Reaches the MeterServicing root through the owning MeterServicingLineList. Returns
        ''' Nothing for a detached line, which is why callers use ?. or check for Nothing first.
        ''' </summary>
        Private ReadOnly Property RootParent As MeterServicing
            Get
                Return If(Parent IsNot Nothing, CType(Parent, MeterServicingLineList).RootParent, Nothing)
            End Get
        End Property

#End Region

#Region " Business Methods / Validation"

        ''' <summary>
        ''' Runs the business rules again in the OnFetch rule state. Copy calls this so that a
        ''' cloned line has its broken rules worked out again.
        ''' </summary>
        Friend Sub RunLineValidationRefreshRules()
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' A processed root makes every property read-only. Otherwise WarningLevel can be edited
        ''' only for level-based warnings, and WarningMessage for either kind of warning. The
        ''' reading fields can be edited only when the meter is a Counter, and all other properties
        ''' fall through to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If RootParent IsNot Nothing AndAlso RootParent.IsProcessed() Then Return False

            Select Case propertyName
                Case _WarningLevelProperty.Name
                    Return WarningFromLevel

                Case _WarningMessageProperty.Name
                    Return Warning OrElse WarningFromLevel

                Case _ReadingDateProperty.Name, _ReadingProperty.Name, _EstimatedReadingProperty.Name
                    Return (MeterDetails.MeterType = Global.Calvefen.Vision.Platform.Core.Enumerations.Service.MeterType.Counter)

                Case Else
                    Return MyBase.CanWriteProperty(propertyName)
            End Select
        End Function

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Prevent rule violations when processed
            For Each pi As Csla.Core.IPropertyInfo In FieldManager.GetRegisteredProperties()
                ' Adds the guard to every registered property with priority -5, so it runs ahead
                ' of the rules added below, which use the default priority. When the root is
                ' processed it stops the remaining rules for that property.
                ValidationRules.AddRule(Of MeterServicingLine)(AddressOf PreventValidationRulesWhenProcessed, pi, -5)
            Next

            ValidationRules.AddRule(Of MeterServicingLine)(AddressOf CommonRules.ValidServiceItem, _ServiceItemIdProperty)
            ' Attached to ServiceItemId, and it reports on every line whenever Service Request
            ' auto-numbering is off, since DoInsertUpdate may create a ServiceRequest when
            ' posting.
            ValidationRules.AddRule(Of MeterServicingLine)(AddressOf ValidServiceRequest, _ServiceItemIdProperty)
            ValidationRules.AddRule(Of MeterServicingLine)(AddressOf CommonRules.ValidMeter, _MeterIdProperty)
            ValidationRules.AddRule(Of MeterServicingLine)(AddressOf ValidServiceItemMeter, _ServiceItemMeterIdProperty)
            ValidationRules.AddRule(Of MeterServicingLine)(AddressOf ValidReading, _ReadingProperty)
            ValidationRules.AddRule(Of MeterServicingLine)(AddressOf ValidReadingDate, _ReadingDateProperty)
            ValidationRules.AddRule(Of MeterServicingLine)(AddressOf ValidDueDate, _DueDateProperty)

        End Sub

        Private Shared Function ValidServiceRequest(target As MeterServicingLine, e As RuleArgs) As Boolean
            e.Description = "Automatic numbering for Service Requests is turned off."
            Return TransactionAutoNumber.UseAutoGenerator(GetType(ServiceRequest))
        End Function

        ''' <summary>
        ''' Always returns True, so it never breaks a rule itself; it only sets StopProcessing. A
        ''' missing root gives Nothing, which counts as not processed.
        ''' </summary>
        Private Shared Function PreventValidationRulesWhenProcessed(target As MeterServicingLine, ByVal e As RuleArgs) As Boolean
            If target.RootParent?.IsProcessed Then e.StopProcessing = True
            Return True
        End Function

        ''' <summary>
        ''' Reports two separate failures: the meter is not on the service item at all, or it is on
        ''' the item but its ServiceItemMeterActive flag is off.
        ''' </summary>
        Private Shared Function ValidServiceItemMeter(target As MeterServicingLine, e As RuleArgs) As Boolean

            Dim serviceItemMeter = target.ServiceItemMeterDetails

            If serviceItemMeter Is Nothing Then
                e.Description = "The meter must be assigned to the service item"
                Return False
            End If

            If Not serviceItemMeter.ServiceItemMeterActive Then
                e.Description = "A service item meter must be active"
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Runs only for active Counter meters and reports problems as warnings, not errors. A
        ''' missing last reading counts as 0. An empty Reading makes the nullable comparison
        ''' Nothing, which If treats as False, so an empty reading passes. For example, an ascending
        ''' meter with last reading 1500 and new reading 1450 gets the warning.
        ''' </summary>
        Private Shared Function ValidReading(target As MeterServicingLine, e As RuleArgs) As Boolean

            Dim serviceItemMeter = target.ServiceItemMeterDetails

            ' Abandon if the meter information doesn't exist or isn't active
            If serviceItemMeter Is Nothing OrElse Not serviceItemMeter.Active OrElse serviceItemMeter.Meter.MeterType <> Global.Calvefen.Vision.Platform.Core.Enumerations.Service.MeterType.Counter Then Return True

            e.Severity = RuleSeverity.Warning

            ' Ensure new meter reading is not less than the last meter reading
            ' where the meter is defined as ascending counter
            If serviceItemMeter.Meter.Direction = Global.Calvefen.Vision.Platform.Core.Enumerations.Service.MeterDirection.Ascending AndAlso target.Reading < target.LastReading.GetValueOrDefault() Then
                e.Description = "The meter is an ascending counter and the reading is less than the last reading."
                Return False
            End If

            ' Ensure new meter reading is not greater than the last meter reading
            ' where the meter is descending counter
            If serviceItemMeter.Meter.Direction = Global.Calvefen.Vision.Platform.Core.Enumerations.Service.MeterDirection.Descending AndAlso target.Reading > target.LastReading.GetValueOrDefault() Then
                e.Description = "The meter is a descending counter and the reading is greater than the last reading."
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Runs only for active Counter meters. A missing date is an error, while a date that is
        ''' not later than the last reading date is only a warning. With no last date the comparison
        ''' is against Date.MinValue, so any entered date passes.
        ''' </summary>
        Private Shared Function ValidReadingDate(target As MeterServicingLine, e As RuleArgs) As Boolean

            Dim serviceItemMeter = target.ServiceItemMeterDetails

            ' Abandon if the meter information doesn't exist or isn't active
            If serviceItemMeter Is Nothing OrElse Not serviceItemMeter.Active OrElse serviceItemMeter.Meter.MeterType <> Global.Calvefen.Vision.Platform.Core.Enumerations.Service.MeterType.Counter Then Return True

            If target.ReadingDate Is Nothing Then
                e.Severity = RuleSeverity.Error
                e.Description = "The reading date cannot be empty."
                Return False
            End If

            ' Ensure new reading date is later than the last reading date
            If target.ReadingDate <= target.LastReadingDate.GetValueOrDefault() Then
                e.Severity = RuleSeverity.Warning
                e.Description = "The reading date is less than or equal to the last reading date."
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Runs its checks in order and stops at the first failure; the first two fail with the
        ''' default severity. An empty DueDate becomes Date.MaxValue, so it never counts as earlier
        ''' than the schedule's next due date. ValidTransactionDate shares the same RuleArgs, so its
        ''' own description is the one reported.
        ''' </summary>
        Private Shared Function ValidDueDate(ByVal target As MeterServicingLine,
                                             ByVal e As RuleArgs) As Boolean

            ' Abandon if the meter information doesn't exist; ValidServiceItemMeter reports it
            If target.ServiceItemMeterDetails Is Nothing Then Return True

            ' A line marked as a warning whose meter no longer shows ServiceWarning means the
            ' warning has already been dealt with since the line was calculated.
            If target.Warning AndAlso Not target.ServiceItemMeterDetails.ServiceWarning Then
                e.Description = "The meter servicing has been done already, suggest to delete saved meter servicing and calculate again"
                Return False
            End If
            Dim lineDueDate = target.DueDate.GetValueOrDefault(Date.MaxValue)
            If lineDueDate < target.ServiceItemMeterDetails.ServiceNextDueOn AndAlso target.ServiceItemMeterDetails.ServiceSchedule.IsValid Then
                e.Description = "The meter servicing due date is less than the current due date. The meter servicing has been done already, suggest to delete saved meter servicing and calculate again"
                Return False

            End If

            If target.DueDate.HasValue AndAlso Not CommonRules.ValidTransactionDate(target, e) Then
                Return False
            End If
            ' For counter meters with a valid schedule, this checks whether the servicing run's
            ' end date also covers the next due date after this line's. For example, a due date of
            ' 1 March with the next one on 1 April and MeterServicingTo set to 30 April raises the
            ' warning. The check is skipped when the line has no root.
            If target.MeterDetails.MeterType = Global.Calvefen.Vision.Platform.Core.Enumerations.Service.MeterType.Counter AndAlso target.ServiceItemMeterDetails.ServiceSchedule.IsValid Then
                If target.RootParent IsNot Nothing AndAlso target.RootParent.MeterServicingTo >= target.ServiceItemMeterDetails.ServiceSchedule.GetNextDueDate(target.DueDate.GetValueOrDefault(Date.MaxValue), False) Then
                    e.Severity = RuleSeverity.Warning
                    e.Description = "You will need to run meter servicing run again for this date after process as there are multiple requests needed for this meter."
                    Return False

                End If

            End If

            Return True

        End Function

#End Region

#Region " Implementation "

        ' Implement(s) line related functions

        Private Sub DoProcess() Implements ITransactionLine.DoProcess

        End Sub

        ''' <summary>
        ''' MarkDirty(True) marks the line as changed without raising a property-changed
        ''' notification. The interface member below forwards here.
        ''' </summary>
        Friend Sub MarkAsDirty()
            Me.MarkDirty(True)
        End Sub

        Private Sub ITransactionLine_MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            Me.MarkAsDirty()
        End Sub

        ''' <summary>
        ''' Deep-clones the line, then gives the clone a fresh temporary id and marks it new, so
        ''' saving the clone inserts a second row instead of updating this one. The rules are rerun
        ''' so the clone's broken rules are worked out for its own state.
        ''' </summary>
        Private Function Copy() As ITransactionLine Implements ITransactionLine.Copy
            Dim result = Clone()
            result.LoadProperty(_IdProperty, GetNextId())
            result.MarkNew()
            result.RunLineValidationRefreshRules()
            Return result
        End Function

#End Region

#Region " Factory "

        ''' <summary>
        ''' Private so that lines come only from the factory methods and the data portal.
        ''' DisableIEditableObject stops the object from taking part in IEditableObject editing.
        ''' </summary>
        Private Sub New()

            DisableIEditableObject = True

        End Sub

        ''' <summary>
        ''' Loads a saved line: the False flag sends Child_Fetch to OnFetch, which reads the saved
        ''' line columns.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As MeterServicingLine
            Return DataPortal.FetchChild(Of MeterServicingLine)(edr, False)
        End Function

        ''' <summary>
        ''' Builds a new line from a calculated row: the True flag sends Child_Fetch to OnCreate,
        ''' which reads the Service* columns and marks the line new.
        ''' </summary>
        Friend Shared Function NewObject(edr As ExtendedSafeDataReader) As MeterServicingLine
            Return DataPortal.FetchChild(Of MeterServicingLine)(edr, True)
        End Function

        ''' <summary>
        ''' Both factory methods use FetchChild, and this flag picks which column set and which new
        ''' or existing state the line gets.
        ''' </summary>
        Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader, Calculated As Boolean)
            If Calculated Then
                OnCreate(edr)
            Else
                OnFetch(edr)
            End If
        End Sub

        Private Sub Child_Create(edr As ExtendedSafeDataReader)
            OnCreate(edr)
        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate because the merge procedure handles both cases,
        ''' and it decides using the id sent in.
        ''' </summary>
        Private Overloads Sub Child_Insert(parent As MeterServicing, isPosted As Boolean)
            DoInsertUpdate(parent, isPosted)
        End Sub

        Private Overloads Sub Child_Update(parent As MeterServicing, isPosted As Boolean)
            DoInsertUpdate(parent, isPosted)
        End Sub

        ''' <summary>
        ''' The ids must be loaded first, because ServiceItemMeterDetails, LastReading and
        ''' MeterDetails all depend on them. Reading starts as the last reading, loaded directly so
        ''' the setter's rounding is skipped. ReadingDate starts as the system date for counters and
        ''' is empty for other meter types. CreateServiceRequest starts as True, and MarkNew makes
        ''' the first save an insert.
        ''' </summary>
        Private Sub OnCreate(edr As ExtendedSafeDataReader)

            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ServiceItemIdProperty, edr.GetInteger("ServiceItemId"))
            LoadProperty(_ServiceItemMeterIdProperty, edr.GetInteger("ServiceItemMeterId"))
            LoadProperty(_MeterIdProperty, edr.GetInteger("MeterId"))
            LoadProperty(_DueDateProperty, edr.GetNullableDateTime("ServiceNextDueDate"))
            LoadProperty(_WarningFromLevelProperty, edr.GetBoolean("ServiceWarningFromLevel"))
            ' A level-based warning ignores the row's ServiceWarning flag, so a calculated line
            ' never has both flags set.
            If WarningFromLevel Then
                LoadProperty(_WarningProperty, False)
            Else
                LoadProperty(_WarningProperty, edr.GetBoolean("ServiceWarning"))
            End If

            LoadProperty(_WarningLevelProperty, edr.GetDecimal("ServiceWarningLevel"))
            LoadProperty(_WarningMessageProperty, edr.GetString("ServiceWarningMessage"))
            LoadProperty(_DescriptionProperty, String.Format("Service request for meter: {0}", ServiceItemMeterDetails.Code))
            LoadProperty(_ReadingProperty, LastReading)
            LoadProperty(_ReadingDateProperty, If(MeterDetails.MeterType <> Global.Calvefen.Vision.Platform.Core.Enumerations.Service.MeterType.Counter, New Date?, UserDefaultManager.GetManager().CM.SystemDate))
            LoadProperty(_EstimatedReadingProperty, False)
            LoadProperty(_CreateServiceRequestProperty, True)
            LoadProperty(_NotesProperty, String.Empty)
            MarkNew()
        End Sub

        ''' <summary>
        ''' Reads the saved line columns, including the LastServiceReading snapshots, which take
        ''' effect once the root is processed. There is no MarkNew here, so later saves go through
        ''' Child_Update.
        ''' </summary>
        Private Sub OnFetch(edr As ExtendedSafeDataReader)

            LoadProperty(_IdProperty, edr.GetInteger("MeterServicingLineId"))
            LoadProperty(_ServiceItemIdProperty, edr.GetInteger("ServiceItemId"))
            LoadProperty(_ServiceItemMeterIdProperty, edr.GetInteger("ServiceItemMeterId"))
            LoadProperty(_MeterIdProperty, edr.GetInteger("MeterId"))
            LoadProperty(_DueDateProperty, edr.GetNullableDateTime("DueDate"))
            LoadProperty(_WarningFromLevelProperty, edr.GetBoolean("IsWarningFromLevel"))
            LoadProperty(_WarningProperty, edr.GetBoolean("IsWarning"))
            LoadProperty(_WarningLevelProperty, edr.GetDecimal("WarningLevel"))
            LoadProperty(_WarningMessageProperty, edr.GetString("WarningMessage"))

            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_ReadingProperty, edr.GetNullableDecimal("Reading"))
            LoadProperty(_ReadingDateProperty, edr.GetNullableDateTime("ReadingDate"))
            LoadProperty(_EstimatedReadingProperty, edr.GetBoolean("EstimatedReading"))
            LoadProperty(_CreateServiceRequestProperty, edr.GetBoolean("CreateServiceRequest"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_LastServiceReading, edr.GetNullableDecimal("LastServiceReading"))
            LoadProperty(_LastServiceReadingDate, edr.GetNullableDateTime("LastServiceReadingDate"))

        End Sub

        ''' <summary>
        ''' Deletes the saved row by Id using the deleteMeterServicingLine stored procedure on the
        ''' Platform company connection.
        ''' </summary>
        Protected Overrides Sub Child_DeleteSelf()

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[deleteMeterServicingLine]"
                    cmd.Parameters.AddWithValue("@MeterServicingLineId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Saves the line with mergeMeterServicingLine. The reading parameters are sent only for
        ''' Counter meters, and the last-service snapshots only when they have a value. When the
        ''' line is posted and CreateServiceRequest is set, it then builds and saves a
        ''' ServiceRequest for the same service item meter.
        ''' </summary>
        Private Sub DoInsertUpdate(parent As MeterServicing, isPosted As Boolean)

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[mergeMeterServicingLine]"

                    Dim lineIdParameter As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@MeterServicingLineId", Id)
                    ' InputOutput lets the procedure return the id it assigns, and the line reads
                    ' that id back after the call.
                    lineIdParameter.Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@MeterServicingId", parent.Id)
                    cmd.Parameters.AddWithValue("@ServiceItemId", ServiceItemId)
                    cmd.Parameters.AddWithValue("@ServiceItemMeterId", ServiceItemMeterId)
                    cmd.Parameters.AddWithValue("@LineNo", LineNo)
                    If MeterDetails.MeterType = Global.Calvefen.Vision.Platform.Core.Enumerations.Service.MeterType.Counter Then
                        cmd.Parameters.AddWithValue("@Reading", Reading)
                        cmd.Parameters.AddWithValue("@ReadingDate", ReadingDate)
                        cmd.Parameters.AddWithValue("@EstimatedReading", EstimatedReading)
                        If LastServiceReading.HasValue Then cmd.Parameters.AddWithValue("@LastServiceReading", LastServiceReading.Value)
                        If LastServiceReadingDate.HasValue Then cmd.Parameters.AddWithValue("@LastServiceReadingDate", LastServiceReadingDate.Value)
                    End If
                    cmd.Parameters.AddWithValue("@IsWarningFromLevel", WarningFromLevel)
                    cmd.Parameters.AddWithValue("@IsWarning", Warning)
                    cmd.Parameters.AddWithValue("@WarningLevel", WarningLevel)
                    cmd.Parameters.AddWithValue("@WarningMessage", WarningMessage)
                    cmd.Parameters.AddWithValue("@CreateServiceRequest", CreateServiceRequest)
                    ' IIf evaluates both branches, and the chosen one sends DBNull when there is
                    ' no due date.
                    cmd.Parameters.AddWithValue("@DueDate", IIf(DueDate.HasValue, DueDate.GetValueOrDefault(), DBNull.Value))

                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@Notes", Notes)
                    cmd.Parameters.AddWithValue("@UserName", Principal.CurrentPrincipal().UserName)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    cmd.ExecuteNonQuery()

                    ' IsNew is still True inside Child_Insert, so only a first insert takes the id
                    ' the procedure returns, replacing the temporary GetNextId value.
                    If [IsNew] Then LoadProperty(_IdProperty, Convert.ToInt32(lineIdParameter.Value))

                    If CreateServiceRequest AndAlso isPosted Then

                        ' A new, empty request is created from id 0 and filled from this line and
                        ' its service item meter.
                        Dim newRequest As ServiceRequest = ServiceRequest.GetObject(0)

                        newRequest.ServiceItem = ServiceItemId
                        newRequest.ServiceItemMeter = ServiceItemMeterId
                        newRequest.Description = Description

                        ' When the meter uses a template, only the template is set. Otherwise
                        ' status, priority, area, type, department and issue are copied one by one
                        ' from the meter's settings.
                        If ServiceItemMeterDetails.UseTemplate Then
                            newRequest.RequestTemplate = ServiceItemMeterDetails.Template.Id
                        Else
                            newRequest.Status = ServiceItemMeterDetails.Status.Id
                            newRequest.Priority = ServiceItemMeterDetails.Priority.Id
                            newRequest.Area = ServiceItemMeterDetails.Area.Id
                            newRequest.RequestType = ServiceItemMeterDetails.RequestType.Id
                            newRequest.Department = ServiceItemMeterDetails.Department.Id
                            newRequest.Issue = ServiceItemMeterDetails.Issue
                        End If

                        ' An invalid request stops the save with an exception naming the line
                        ' number and the description of the first broken Error-severity rule.
                        If newRequest.IsValid Then
                            newRequest = newRequest.Save()
                        Else
                            Throw New InvalidOperationException(String.Format("Unable to create service request for line {0} due to {1}", LineNo, newRequest.GetAllBrokenRules.First(Function(obj) obj.Severity = RuleSeverity.Error).Description))
                        End If

                    End If

                End Using
            End Using
        End Sub

#End Region
    End Class


End Namespace
