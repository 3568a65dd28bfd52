' Holds one labour entry on a timesheet and keeps its figures consistent with one another: hours,
' units, the "H:MM" text, start/end times, unit cost and charge, totals, and markup. The entry can
' be a job costing line or a service line. CSLA business rules carry one edit through the others,
' ordered by rule priority, and read rates and coefficients from cached detail records looked up
' by id. Most recalculation rules act only when the rule state is OnChange, so rechecks under
' OnFetch revalidate values without recomputing them. New lines take defaults from the owning
' timesheet or a previous line, and persistence goes through merge and delete stored procedures.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Service.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace JobCosting.Transaction
    ''' <summary>
    ''' Abstract base for timesheet lines. AccountCode and the pricing rules cast the instance to
    ''' IJobDetail for JC lines and to IServiceRequestDetail for SV lines, so each concrete line
    ''' type must implement the interface for the ledger it posts to.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class TimesheetLine
        Inherits CalvefenGeneralBusinessBase(Of TimesheetLine)
        Implements ITransactionLine
        Implements Core.ICloneAsNew

        Private UseCalculateCostAndChargeRule As Boolean = True

#Region "Properties"

        ''' <summary>
        ''' The id is only loaded: by Child_Create from GetNextId, by OnFetch from the row, and
        ''' after the first save from the procedure's output parameter.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property LineNo As Integer
            Get
                If Parent Is Nothing Then Return Integer.MaxValue
                Return DirectCast(Parent, IList).IndexOf(Me) + 1
            End Get
        End Property

        Protected Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of TimesheetLineType) = RegisterProperty(Of TimesheetLineType)(Function(c) c.AccountType)
        <Required()>
        Public Property AccountType As TimesheetLineType
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
            Set(ByVal value As TimesheetLineType)
                SetProperty(_AccountTypeProperty, value)
            End Set
        End Property
        Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Account)
        <Required()>
        Public Property Account As Integer
            Get
                Return GetProperty(_AccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AccountProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        <Required>
        Public Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        <StringLength(25)>
        Public Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Required>
        <StringLength(100)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Friend Shared _StaffProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Staff)
        <Required>
        Public Property Staff As Integer
            Get
                Return GetProperty(_StaffProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_StaffProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _LabourRateProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourRate)
        <Required()>
        Public Property LabourRate As Integer
            Get
                Return GetProperty(_LabourRateProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_LabourRateProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _LabourTypeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LabourType)
        <Required()>
        Public Property LabourType As Integer
            Get
                Return GetProperty(_LabourTypeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_LabourTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Signed hour count. Its magnitude sets the gap between StartDateTime and EndDateTime, and
        ''' its sign alone marks a negative entry.
        ''' </summary>
        Protected Shared ReadOnly _QtyHoursProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QtyHours)
        Public Property QtyHours As Decimal
            Get
                Return GetProperty(_QtyHoursProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_QtyHoursProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _QtyHoursMinutesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.QtyHoursMinutes)
        ''' <summary>
        ''' Accepts text such as "1:30", "-12:05" or ":45". The minutes must be 00 to 59 and the
        ''' hours may be empty, which QtyHoursMinutesChanged reads as zero.
        ''' </summary>
        <RegularExpression("\-?\d*:[0-5]\d")>
        Public Property QtyHoursMinutes As String
            Get
                Return GetProperty(_QtyHoursMinutesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_QtyHoursMinutesProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _QtyUnitsProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QtyUnits)
        Public Property QtyUnits As Decimal
            Get
                Return GetProperty(_QtyUnitsProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_QtyUnitsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The setter rounds 12.34565 to 12.3457. The rules write this field with LoadProperty,
        ''' which skips the setter, so each rule does its own rounding.
        ''' </summary>
        Protected Shared ReadOnly _UnitChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCharge)
        ''' <summary>
        ''' The Unit Charge, always calculated by the system, always 4 dec places
        ''' </summary>
        Public Property UnitCharge As Decimal
            Get
                Return GetProperty(_UnitChargeProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_UnitChargeProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Protected Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCost)
        ''' <summary>
        ''' The Unit Cost, always calculated by the system, always 4 dec places
        ''' </summary>
        Public Property UnitCost As Decimal
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_UnitCostProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _StartDateTimeProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDateTime)
        Public Property StartDateTime As Date
            Get
                Return GetProperty(_StartDateTimeProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateTimeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateTimeProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDateTime)
        Public Property EndDateTime As Date
            Get
                Return GetProperty(_EndDateTimeProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateTimeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Rounded to the base currency's decimal places. With 2 decimals, 10.125 becomes 10.13
        ''' because midpoints round away from zero.
        ''' </summary>
        Protected Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)
        Public Property Charge As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_ChargeProperty, Decimal.Round(value, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Protected Shared ReadOnly _CostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Cost)
        Public Property Cost As Decimal
            Get
                Return GetProperty(_CostProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_CostProperty, Decimal.Round(value, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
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

        Protected Shared ReadOnly _CostCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCategory)
        Public Property CostCategory As Integer
            Get
                Return GetProperty(_CostCategoryProperty)
            End Get
            Set(value As Integer)
                SetProperty(_CostCategoryProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Read from the user default manager on every access rather than stored on the line.
        ''' </summary>
        Public ReadOnly Property BaseCurrencyDetails As CurrencyDetailInfo
            Get
                Return UserDefaultManager.GetManager.CM.Currency
            End Get
        End Property

        ''' <summary>
        ''' Labour is the only base category accepted. SetDefaultCostCategory and Child_Create use
        ''' it to filter which cost categories a line may take.
        ''' </summary>
        Public ReadOnly Property AllowedBaseCostCategories As IEnumerable(Of BaseCostCategory)
            Get
                Return New List(Of BaseCostCategory) From {BaseCostCategory.Labour}
            End Get
        End Property

        ''' <summary>
        ''' Each detail property looks up the cache by the current id on every read, so changing
        ''' Staff, LabourRate, LabourType or CostCategory changes what these return at once.
        ''' </summary>
        Public ReadOnly Property StaffDetails As StaffDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of StaffDetailInfo)(Staff)
            End Get
        End Property

        Public ReadOnly Property LabourRateDetails As LabourRateDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LabourRateDetailInfo)(LabourRate)
            End Get
        End Property

        Public ReadOnly Property LabourTypeDetails As LabourTypeDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LabourTypeDetailInfo)(LabourType)
            End Get
        End Property

        Public ReadOnly Property CostCategoryDetails As CostCategoryDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of CostCategoryDetailInfo)(CostCategory)
            End Get
        End Property

        Protected Shared ReadOnly _CostCentreProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.CostCentre)
        Public Property CostCentre() As Integer
            Get
                Return GetProperty(_CostCentreProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CostCentreProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _StageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Stage)
        Public Property Stage() As Integer
            Get
                Return GetProperty(_StageProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_StageProperty, value)
            End Set
        End Property

        Protected ReadOnly Property LabourTypeFactor As Decimal
            Get
                Return LabourTypeDetails.Coefficient
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing when the line is not inside an ITimesheetLineList. Several rules test
        ''' for that case, and the date checks use ?. so they pass when there is no timesheet.
        ''' </summary>
        Protected ReadOnly Property RootParent As ITimesheetTransaction
            Get
                If Not TypeOf Me.Parent Is ITimesheetLineList Then
                    Return Nothing
                End If
                Return DirectCast(Me.Parent, ITimesheetLineList).RootParent
            End Get
        End Property

        Protected Shared ReadOnly _MarkupProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Markup)
        ''' <summary>
        ''' Percentage uplift of charge over cost, at least -100. The setter rounds to 2 places, but
        ''' rules load values computed to 4 places directly.
        ''' </summary>
        <Range(-100, Decimal.MaxValue)>
        Public Property Markup As Decimal
            Get
                Return GetProperty(_MarkupProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_MarkupProperty, Decimal.Round(value, 2, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public Overridable ReadOnly Property AccountCustomer As Integer
            Get
                ' Returns 0 for an Integer property unless a derived class overrides it.
                Return Nothing 'to be overriden on derived classes
            End Get
        End Property

        ''' <summary>
        ''' Formats the linked job or service request as "code (description)", for example "J100
        ''' (Fitout)". It is empty when the record is not found or the line type is neither JC nor
        ''' SV.
        ''' </summary>
        Public ReadOnly Property AccountCode As String
            Get
                Select Case AccountType
                    Case TimesheetLineType.JC
                        Dim job = CType(Me, IJobDetail).JobDetails
                        Return If(job Is Nothing, String.Empty, String.Format("{0} ({1})", job.Code, job.Description))

                    Case TimesheetLineType.SV
                        Dim serviceRequest = CType(Me, IServiceRequestDetail).ServiceRequestDetails
                        Return If(serviceRequest Is Nothing, String.Empty, String.Format("{0} ({1})", serviceRequest.ServiceRequestNumber, serviceRequest.Description))

                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property

#Region "Obsolete Properties"

        ''' <summary>
        ''' These aliases forward to the current properties, so writing through them still goes
        ''' through SetProperty and fires the same rules.
        ''' </summary>
        <Obsolete("Use Staff Instead", False)>
        Public Property StaffId As Integer
            Get
                Return Staff
            End Get
            Set(value As Integer)
                Staff = value
            End Set
        End Property

        <Obsolete("Use LabourRate Instead", False)>
        Public Property LabourRateId As Integer
            Get
                Return LabourRate
            End Get
            Set(value As Integer)
                LabourRate = value
            End Set
        End Property

        <Obsolete("Use LabourType Instead", False)>
        Public Property LabourTypeId As Integer
            Get
                Return LabourType
            End Get
            Set(value As Integer)
                LabourType = value
            End Set
        End Property

        <Obsolete("Use AccountCustomer Instead", False)>
        Public ReadOnly Property JobCustomerId As Integer
            Get
                Return AccountCustomer
            End Get
        End Property
#End Region

#End Region

        ''' <summary>
        ''' Empty hooks that derived line types override to add their ledger postings.
        ''' </summary>
        Friend Overridable Sub AddGeneralLedgerPostings(AutoPostings As AutoPostingList, Postings As List(Of IPostGLTransactionLine))
        End Sub

        Friend Overridable Sub AddJobLedgerPostings(Postings As List(Of IPostJCTransactionLine))
        End Sub

        Friend Overridable Sub AddServiceLedgerPostings(Postings As List(Of IPostSVTransactionLine))
        End Sub

        ''' <summary>
        ''' Rechecks every rule under the OnFetch state. Recalculation rules exit early outside
        ''' OnChange, so the line is revalidated while its stored figures stay as they are.
        ''' </summary>
        Friend Sub RunLineValidationRefreshRules()
            Me.CheckRules(ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' Dereferences RootParent directly, so it expects the line to already sit in a timesheet's
        ''' line list. When the timesheet copies the previous line's technician, the Staff rules are
        ''' run again under the PropertyHasChanged state.
        ''' </summary>
        Public Sub ValidateNewLine()
            CheckRules(ValidationRuleState.OnFetch)
            If Me.RootParent.CopyPreviousLinesTechnician Then
                CheckRules(ValidationRuleState.PropertyHasChanged, _StaffProperty)
            End If
        End Sub

        ''' <summary>
        ''' Stage, cost centre and cost category are never writable through this check. The cost
        ''' fields are editable only when the staff record is valid and the labour rate allows a
        ''' variable cost, and the charge fields only when it allows a variable charge.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_StageProperty.Name) OrElse
                propertyName.Equals(_CostCentreProperty.Name) OrElse
                propertyName.Equals(_CostCategoryProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_CostProperty.Name) OrElse propertyName.Equals(_UnitCostProperty.Name) Then
                Return Me.StaffDetails.IsValid AndAlso Me.LabourRateDetails.CostVariable
            ElseIf propertyName.Equals(_ChargeProperty.Name) OrElse propertyName.Equals(_UnitChargeProperty.Name) Then
                Return Me.StaffDetails.IsValid AndAlso Me.LabourRateDetails.ChargeVariable
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#Region "Validation Rules.."

        ''' <summary>
        ''' Rules for a property run in ascending priority, and rules added without a priority use
        ''' the default. The -5 guard on every registered property runs first and can stop the rest.
        ''' Then come the default-priority rules, the sign checks at 10, rate/type and date
        ''' propagation at 20, and quantity propagation at 25. ValidDates runs last at 30 so it sees
        ''' the dates after propagation.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            For Each field In FieldManager.GetRegisteredProperties
                ValidationRules.AddRule(Of TimesheetLine)(AddressOf PreventValidationRulesWhenProcessed, field, -5)
            Next
            ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf HasLicenseValidated, _AccountTypeProperty)

            ValidationRules.AddRule(Of TimesheetLine)(AddressOf ValueMustBeNegative, _CostProperty, 10)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf ValueMustBeNegative, _ChargeProperty, 10)

            ValidationRules.AddRule(Of TimesheetLine)(AddressOf LabourRateOrTypeChanged, _LabourTypeProperty, 20)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf LabourRateOrTypeChanged, _LabourRateProperty, 20)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf LabourRateOrTypeChanged, _CostCategoryProperty, 20)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf ValidateLabourType, _LabourTypeProperty)

            ValidationRules.AddRule(Of TimesheetLine)(AddressOf UnitCostUpdated, _UnitCostProperty)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf UnitChargeUpdated, _UnitChargeProperty)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf UnitChargeUpdated, _QtyHoursProperty)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf UnitCostUpdated, _QtyHoursProperty, 5)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf CostUpdated, _CostProperty)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf ChargeUpdated, _ChargeProperty)

            ValidationRules.AddRule(Of TimesheetLine)(AddressOf UpdateStaffRelatedProperties, _StaffProperty)

            ValidationRules.AddRule(Of TimesheetLine)(AddressOf MarkupUpdated, _MarkupProperty, 5)

            ValidationRules.AddRule(Of TimesheetLine)(AddressOf DatesChanged, _StartDateTimeProperty, 20)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf DatesChanged, _EndDateTimeProperty, 20)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf QtyHoursChanged, _QtyHoursProperty, 25)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf QtyHoursMinutesChanged, _QtyHoursMinutesProperty, 25)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf QtyUnitsChanged, _QtyUnitsProperty, 25)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf ValidDates, _StartDateTimeProperty, 30)
            ValidationRules.AddRule(Of TimesheetLine)(AddressOf ValidDates, _EndDateTimeProperty, 30)

        End Sub

        ''' <summary>
        ''' On a processed timesheet that does not allow writes after processing, StopProcessing
        ''' skips every later rule for the property. With no RootParent the ?. comparisons yield
        ''' Nothing, which If treats as False, so rules carry on. This rule itself never breaks.
        ''' </summary>
        Private Shared Function PreventValidationRulesWhenProcessed(target As TimesheetLine, e As RuleArgs) As Boolean

            If target.RootParent?.IsProcessed = True AndAlso Not target.RootParent?.AllowWriteAfterProcess Then
                e.StopProcessing = True
            End If
            Return True
        End Function

        ''' <summary>
        ''' Only acts when the AccountType property is being checked. JC needs job ledger
        ''' maintenance rights and SV needs the service module, and any other line type always
        ''' fails.
        ''' </summary>
        Private Shared Function HasLicenseValidated(target As TimesheetLine, e As RuleArgs) As Boolean
            If e.PropertyName = _AccountTypeProperty.Name Then
                Select Case target.AccountType
                    Case TimesheetLineType.JC
                        If LicenseRights.ModuleRights.HasJobLedgerMaintenance = False Then
                            e.Description = "An job costing ledger line cannot be used as you do not have license rights to do so"
                            Return False
                        End If
                    Case TimesheetLineType.SV
                        If LicenseRights.ModuleRights.HasServiceModule = False Then
                            e.Description = "A service line cannot be used as you do not have license rights to do so"
                            Return False
                        End If
                    Case Else
                        e.Description = "An unknown ledger line cannot be used as you do not have license rights to do so"
                        Return False
                End Select
            End If

            Return True
        End Function

        ''' <summary>
        ''' Reads Cost or Charge by name through late binding. It fails only when hours are negative
        ''' and that value is positive: QtyHours -2 with Cost 50 breaks, Cost -50 passes, and
        ''' positive hours always pass. Breaking it also stops CostUpdated or ChargeUpdated for that
        ''' property.
        ''' </summary>
        Private Shared Function ValueMustBeNegative(target As TimesheetLine, e As RuleArgs) As Boolean

            e.Description = "Value must be negative"

            If target.QtyHours < 0 AndAlso Convert.ToDecimal(CallByName(target, e.PropertyName, CallType.Get)) > 0 Then
                'this this prevent the rule from firing automatically
                e.StopProcessing = True
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Reprices the line after the labour rate, labour type or cost category changes. It does
        ''' nothing outside OnChange or when the line has no timesheet. Unit cost becomes the cost
        ''' rate times the labour type coefficient: a rate of 40 with coefficient 1.5 and 2 hours
        ''' gives UnitCost 60 and Cost 120.
        ''' </summary>
        Private Shared Function LabourRateOrTypeChanged(target As TimesheetLine, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnChange OrElse target.RootParent Is Nothing Then Return True

            Dim LabourCoefficient As Decimal = 1
            Dim IsContractPrice = False

            ' The coefficient is read before any branch because it scales both the cost rate and
            ' the charge rate below.
            LabourCoefficient = target.LabourTypeDetails.Coefficient
            If Not e.PropertyName.Equals(_UnitCostProperty.Name) _
                        AndAlso Not e.PropertyName.Equals(_CostProperty.Name) _
                        AndAlso Not e.PropertyFriendlyName.Equals(_CostCategoryProperty.Name) Then
                target.LoadProperty(_UnitCostProperty, target.LabourRateDetails.CostRate * LabourCoefficient)
                target.LoadProperty(_CostProperty, Decimal.Round(target.UnitCost * target.QtyHours, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End If

            ' For job lines, the job's charge calculation is given the unit charge with the
            ' coefficient divided back out, and its result is multiplied by the coefficient again.
            ' Markup then comes from the job's margin for the cost category.
            If target.AccountType = TimesheetLineType.JC Then
                Dim job = CType(target, IJobDetail).JobDetails

                target.LoadProperty(_UnitChargeProperty, Decimal.Round(target.LabourRateDetails.ChargeRate * LabourCoefficient, 4, MidpointRounding.AwayFromZero))
                target.LoadProperty(_ChargeProperty, JobDetailInfo.CalculateChargeAmount(target.CostCategoryDetails, job, target.LabourRateDetails, target.BaseCurrencyDetails,
                                         target.TransactionDate, target.QtyHours, Decimal.Round(target.UnitCharge.SafeDivide(LabourCoefficient), 4, MidpointRounding.AwayFromZero), target.Cost,
                                         Nothing, Math.Abs(target.QtyHours), IsContractPrice) * LabourCoefficient)
                target.LoadProperty(_MarkupProperty, JobDetailInfo.CalculateChargeMargin(target.CostCategoryDetails, job))
            Else
                ' For service lines, the unit charge comes from the labour rate for the request's
                ' service item, customer, transaction date and priority, scaled by the
                ' coefficient. Charge is that unit charge times the hours.
                Dim ServiceRequest = CType(target, IServiceRequestDetail).ServiceRequestDetails
                Dim ServiceItem = ServiceRequest.ServiceItem
                target.LoadProperty(_UnitChargeProperty, Decimal.Round(target.LabourRateDetails.CalculateUnitChargeRate(ServiceItem, ServiceRequest.Customer, target.TransactionDate, ServiceRequest.Priority) * LabourCoefficient, 4, MidpointRounding.AwayFromZero))
                target.LoadProperty(_ChargeProperty, Decimal.Round(target.UnitCharge * target.QtyHours, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End If
            ' refreshOnly is True, so markup may be re-derived from charge and cost, but charge is
            ' never rebuilt from the old markup here.
            RefreshOrMarkupUpdated(target, e, True, IsContractPrice)
            ' Keeps unit charge consistent with the total. UnitCharge 33.3333 over 3 hours rounds
            ' to 100.00, so a Charge of 100.00 is left alone. A Charge of 105.00 resets UnitCharge
            ' to 35.0000. RootParent cannot be Nothing here because of the guard at the top.
            If Decimal.Round(target.UnitCharge * target.QtyHours, target.RootParent.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero) <> target.Charge Then target.LoadProperty(_UnitChargeProperty, Decimal.Round(target.Charge.SafeDivide(target.QtyHours), 4, MidpointRounding.AwayFromZero))
            Return True
        End Function

        ''' <summary>
        ''' Cost is unit cost times hours: 50 over 4 hours gives 200. Only when UnitCost itself
        ''' changed may the markup drive the charge, for example markup 25 giving 250. When the
        ''' trigger is QtyHours, markup is only refreshed.
        ''' </summary>
        Private Shared Function UnitCostUpdated(target As TimesheetLine, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnChange Then Return True

            target.LoadProperty(_CostProperty, Decimal.Round(target.UnitCost * target.QtyHours, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            RefreshOrMarkupUpdated(target, e, Not e.PropertyName.Equals(_UnitCostProperty.Name), False)
            Return True
        End Function

        ''' <summary>
        ''' Charge is unit charge times hours. Only an edit to UnitCharge itself re-derives markup
        ''' as (Charge / Cost - 1) * 100, so cost 200 and charge 250 give 25.0000, and zero cost
        ''' gives 0.
        ''' </summary>
        Private Shared Function UnitChargeUpdated(target As TimesheetLine, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnChange Then Return True

            target.LoadProperty(_ChargeProperty, Decimal.Round(target.UnitCharge * target.QtyHours, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            If e.PropertyName.Equals(_UnitChargeProperty.Name) Then
                target.LoadProperty(_MarkupProperty, Decimal.Round(If(target.Cost = 0, 0, ((target.Charge / target.Cost) - 1) * 100), 4, MidpointRounding.AwayFromZero))
            End If
            Return True
        End Function

        ''' <summary>
        ''' Unit cost is the new total spread over the hours, rounded to 4 places: 200 over 3 hours
        ''' gives 66.6667. Passing refreshOnly False lets a set markup rebuild the charge from the
        ''' new cost.
        ''' </summary>
        Private Shared Function CostUpdated(target As TimesheetLine, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnChange Then Return True

            target.LoadProperty(_UnitCostProperty, Decimal.Round(target.Cost.SafeDivide(target.QtyHours), 4, MidpointRounding.AwayFromZero))
            RefreshOrMarkupUpdated(target, e, False, False)

            Return True
        End Function

        ''' <summary>
        ''' Editing the total charge back-fills unit charge and markup from it, leaving cost
        ''' untouched.
        ''' </summary>
        Private Shared Function ChargeUpdated(target As TimesheetLine, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnChange Then Return True

            target.LoadProperty(_UnitChargeProperty, Decimal.Round(target.Charge.SafeDivide(target.QtyHours), 4, MidpointRounding.AwayFromZero))
            target.LoadProperty(_MarkupProperty, Decimal.Round(If(target.Cost = 0, 0, ((target.Charge / target.Cost) - 1) * 100), 4, MidpointRounding.AwayFromZero))

            Return True
        End Function

        ''' <summary>
        ''' Acts only on an unprocessed timesheet, in OnChange, and when Staff is dirty. Description
        ''' becomes "First Last" and unit cost and charge come from the staff member's labour rate.
        ''' PropertyHasChanged then runs their rules, so Cost and Charge follow the hours. Setting
        ''' LabourRate last lets LabourRateOrTypeChanged apply the labour type coefficient.
        ''' </summary>
        Friend Shared Function UpdateStaffRelatedProperties(target As TimesheetLine, e As RuleArgs) As Boolean
            If target.RootParent Is Nothing OrElse target.RootParent.IsProcessed = True Then Return True
            If target.RuleState <> ValidationRuleState.OnChange Then Return True
            If target.FieldManager.IsFieldDirty(_StaffProperty) Then
                target.Description = String.Format("{0} {1}", target.StaffDetails.FirstName, target.StaffDetails.LastName)
                target.LoadProperty(_UnitCostProperty, target.StaffDetails.LabourRate.CostRate)
                target.PropertyHasChanged(_UnitCostProperty.Name)
                target.LoadProperty(_UnitChargeProperty, target.StaffDetails.LabourRate.ChargeRate)
                target.PropertyHasChanged(_UnitChargeProperty.Name)
                target.LabourRate = target.StaffDetails.LabourRate.Id
                target.PropertyHasChanged(_LabourRateProperty.Name)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Markup is re-derived from the totals whenever it cannot drive the charge: a fixed-charge
        ''' rate, zero markup, a category that enforces a zero markup, or a contract price. Cost 200
        ''' with charge 230 gives 15.0000. Otherwise, unless refreshOnly is set, MarkupUpdated
        ''' rebuilds the charge from the markup.
        ''' </summary>
        Friend Shared Sub RefreshOrMarkupUpdated(target As TimesheetLine, e As RuleArgs, refreshOnly As Boolean, IsContractPrice As Boolean)
            If Not target.LabourRateDetails.ChargeVariable OrElse target.Markup = 0 OrElse
                (target.CostCategoryDetails.EnforceMarkUp AndAlso target.CostCategoryDetails.MarkUp = 0) OrElse IsContractPrice Then
                target.LoadProperty(_MarkupProperty, Decimal.Round(If(target.Cost = 0, 0, ((target.Charge / target.Cost) - 1) * 100), 4, MidpointRounding.AwayFromZero))
            Else
                If Not refreshOnly Then
                    MarkupUpdated(target, e)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Charge is cost plus markup: cost 120 with markup 25 gives 150.00 at 2 decimals. When the
        ''' trigger is not QtyHours, unit charge is realigned if unit charge times hours no longer
        ''' rounds to the new total.
        ''' </summary>
        Private Shared Function MarkupUpdated(target As TimesheetLine, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnChange Then Return True

            target.LoadProperty(_ChargeProperty, Decimal.Round(target.Cost * (1 + target.Markup / 100), target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            If Not e.PropertyName.Equals(_QtyHoursProperty.Name) Then
                If Decimal.Round(target.UnitCharge * target.QtyHours, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero) <> target.Charge Then target.LoadProperty(_UnitChargeProperty, Decimal.Round(target.Charge.SafeDivide(target.QtyHours), 4, MidpointRounding.AwayFromZero))
            End If

            Return True
        End Function

        ''' <summary>
        ''' Keeps units, end time and the "H:MM" text in step with the hours: -1.5 hours from 08:00
        ''' gives QtyUnits -1.5, an end of 09:30 and "-1:30". The end time always lies after the
        ''' start, and the sign lives only in QtyHours and the text.
        ''' </summary>
        Private Shared Function QtyHoursChanged(target As TimesheetLine, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnChange Then Return True

            target.LoadProperty(_QtyUnitsProperty, target.QtyHours)
            target.LoadProperty(_EndDateTimeProperty, target.StartDateTime.AddHours(Math.Abs(target.QtyHours)))
            Dim span As TimeSpan = target.EndDateTime.Subtract(target.StartDateTime)
            Dim negativeSign As String = If(target.QtyHours < 0, "-", "")
            ' Days * 24 + Hours lets totals past a day show in full: 26.5 hours shows as "26:30"
            ' rather than "2:30".
            target.LoadProperty(_QtyHoursMinutesProperty, String.Format("{0}{1:0}:{2:00}", negativeSign, span.Days * 24 + span.Hours, span.Minutes))

            ' Runs under OnFetch so ValidDates checks the new end time while DatesChanged, which
            ' acts only in OnChange, does not feed it back into the hours.
            target.CheckRules(ValidationRuleState.OnFetch, _EndDateTimeProperty)

            Return True
        End Function

        ''' <summary>
        ''' Turns "H:MM" into an end time and ignores text without a colon. "-2:15" strips the sign
        ''' and adds 2.25 hours to the start. Setting EndDateTime through its setter then lets
        ''' DatesChanged rebuild QtyHours, taking the sign from the leading "-" in this text.
        ''' </summary>
        Private Shared Function QtyHoursMinutesChanged(target As TimesheetLine, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnChange Then Return True

            Dim parts() As String = target.QtyHoursMinutes.Split(CChar(":"))
            If parts.Length < 2 Then Return True
            Dim hoursPart As String = parts(0).TrimStart(CChar("-"))
            If hoursPart = "" Then hoursPart = "0"
            target.EndDateTime = target.StartDateTime.AddHours(CDec(Math.Abs(Convert.ToDecimal(hoursPart)) + (Math.Abs(Convert.ToDecimal(parts(1))) / 60)))
            Return True
        End Function

        ''' <summary>
        ''' Units and hours are kept equal. Copying units into hours and checking the hours rules
        ''' moves cost, charge, end time and text along with them.
        ''' </summary>
        Private Shared Function QtyUnitsChanged(target As TimesheetLine, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnChange Then Return True

            target.LoadProperty(_QtyHoursProperty, target.QtyUnits)
            target.CheckRules(_QtyHoursProperty)
            Return True
        End Function

        ''' <summary>
        ''' A new start keeps the duration by moving the end. A new end derives signed hours from
        ''' the span: 08:00 to 10:45 gives 2.75 hours, or -2.75 when the text starts with "-", and
        ''' the text becomes "2:45" or "-2:45". The hours rules then run under PropertyHasChanged
        ''' and the text rules under OnFetch.
        ''' </summary>
        Private Shared Function DatesChanged(target As TimesheetLine, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnChange Then Return True

            If e.PropertyName.Equals(_StartDateTimeProperty.Name) Then target.EndDateTime = target.StartDateTime.AddHours(Math.Abs(target.QtyHours))
            If e.PropertyName.Equals(_EndDateTimeProperty.Name) Then
                Dim negativeSign As String = If(target.QtyHoursMinutes.StartsWith("-"), "-", "")
                target.LoadProperty(_QtyHoursProperty, CDec(target.EndDateTime.Subtract(target.StartDateTime).TotalHours) * If(negativeSign = "-", -1, 1))
                Dim span As TimeSpan = target.EndDateTime.Subtract(target.StartDateTime)
                target.LoadProperty(_QtyHoursMinutesProperty, String.Format("{0}{1:0}:{2:00}", negativeSign, span.Days * 24 + span.Hours, span.Minutes))

                target.CheckRules(ValidationRuleState.PropertyHasChanged, _QtyHoursProperty)
                target.CheckRules(ValidationRuleState.OnFetch, _QtyHoursMinutesProperty)
            End If

            Return True
        End Function

        ''' <summary>
        ''' A default DateTime means no value was entered. The end may not precede the start, and
        ''' each date must lie inside the timesheet's range. With no timesheet, the ?. comparison
        ''' yields Nothing and the range checks pass.
        ''' </summary>
        Private Shared Function ValidDates(target As TimesheetLine, e As RuleArgs) As Boolean
            If e.PropertyName.Equals(_StartDateTimeProperty.Name) AndAlso target.StartDateTime = New DateTime() Then
                e.Description = "Start date requires a value"
                Return False
            End If

            If e.PropertyName.Equals(_EndDateTimeProperty.Name) AndAlso target.EndDateTime = New DateTime() Then
                e.Description = "End date requires a value"
                Return False
            End If

            If e.PropertyName.Equals(_EndDateTimeProperty.Name) AndAlso target.StartDateTime > target.EndDateTime Then
                e.Description = "Start date must be before end date"
                Return False
            End If

            Dim [date] As Date
            If e.PropertyName.Equals(_StartDateTimeProperty.Name) Then
                [date] = target.StartDateTime
                If [date] < target.RootParent?.StartDate Then
                    e.Description = "Start date must be within the timesheet date range specified."
                    Return False
                End If
            End If

            If e.PropertyName.Equals(_EndDateTimeProperty.Name) Then
                [date] = target.EndDateTime
                If [date] > target.RootParent?.EndDate Then
                    e.Description = "End date must be within the timesheet date range specified."
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Skipped for lines outside a timesheet or on processed timesheets. The labour type must
        ''' be valid and active, and its ExternalId must be filled exactly when the timesheet's job
        ''' costing defaults use external labour types.
        ''' </summary>
        Private Shared Function ValidateLabourType(target As TimesheetLine, e As RuleArgs) As Boolean
            If target.RootParent Is Nothing OrElse target.RootParent.IsProcessed = True Then Return True
            If Not target.LabourTypeDetails.Active OrElse Not target.LabourTypeDetails.IsValid Then
                e.Description = String.Format("{0} {1}", If(Not target.LabourTypeDetails.IsValid, "Invalid", "Inactive"), e.PropertyName.ToFriendlyName)
                Return False
            End If

            If target.RootParent.Defaults.JC.UsingExternalLabourTypes AndAlso String.IsNullOrEmpty(target.LabourTypeDetails.ExternalId) Then
                e.Description = "A valid external labour type must be selected."
                Return False
            End If

            If Not target.RootParent.Defaults.JC.UsingExternalLabourTypes AndAlso Not String.IsNullOrEmpty(target.LabourTypeDetails.ExternalId) Then
                e.Description = "A valid internal labour type must be selected."
                Return False
            End If

            Return True
        End Function

#End Region

#Region "Maintenance..."

        ''' <summary>
        ''' Constructor is protected, so lines are built through the data portal child methods.
        ''' </summary>
        Protected Sub New()
            DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Gives the line a new id and, for job lines, a default cost category. Values are set with
        ''' LoadProperty, so no rules fire while the defaults are put in place.
        ''' </summary>
        Protected Overloads Sub Child_Create(source As TimesheetLine, parent As ITimesheetTransaction)
            LoadProperty(_IdProperty, GetNextId)
            Dim LabourTypeId = 0
            Dim costCategoryId = 0
            If Me.AccountType = TimesheetLineType.JC Then
                SetDefaultCostCategory() 'need this for a TimeSheetLine to have default Cost Category.
            End If
            ' With no previous line, the transaction date is the system date and the labour type
            ' is the first active one whose external/internal kind matches the timesheet setting.
            If source Is Nothing Then
                LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Dim LabourTypes = CalvefenReadOnlyListBase(Of LabourTypeLookupInfoList, LabourTypeLookupInfo).GetList
                ' The comparison is True when ExternalId is filled and external types are used, or
                ' empty and they are not.
                Dim defaultType = From o In LabourTypes Where o.Active AndAlso (String.IsNullOrEmpty(o.ExternalId) <> parent.Defaults.JC.UsingExternalLabourTypes)
                ' The query is never Nothing, so the Count test is what keeps FirstOrDefault from
                ' returning Nothing.
                If defaultType IsNot Nothing AndAlso defaultType.Count > 0 Then
                    LabourTypeId = defaultType.FirstOrDefault.Id
                End If
            Else
                LoadProperty(_TransactionDateProperty, source.TransactionDate)
                ' Cost centre and stage are copied only between job lines and only when the
                ' timesheet asks to copy the previous line's account.
                If Me.AccountType = TimesheetLineType.JC AndAlso source.AccountType = TimesheetLineType.JC AndAlso parent.CopyPreviousLinesAccount Then
                    LoadProperty(_CostCentreProperty, source.CostCentre)
                    LoadProperty(_StageProperty, source.Stage)
                End If

                LabourTypeId = source.LabourType
                costCategoryId = source.CostCategory
            End If

            If LabourTypeId <> 0 Then
                LoadProperty(_LabourTypeProperty, LabourTypeId)
            End If

            ' A copied cost category is kept only if its base category is Labour. Otherwise the
            ' default set earlier stays.
            If AccountType = TimesheetLineType.JC AndAlso costCategoryId <> 0 Then
                Dim category = DetailInfoCache.GetCache.GetObject(Of CostCategoryDetailInfo)(costCategoryId)
                If AllowedBaseCostCategories.Contains(category.BaseCategory) Then
                    LoadProperty(_CostCategoryProperty, costCategoryId)
                End If
            End If

            ' Every new line starts as one hour from the timesheet's start date, with hours, units
            ' and text set to match.
            LoadProperty(_StartDateTimeProperty, parent.StartDate)
            LoadProperty(_EndDateTimeProperty, parent.StartDate.AddHours(1))
            LoadProperty(_QtyHoursProperty, 1D)
            LoadProperty(_QtyUnitsProperty, 1D)
            LoadProperty(_QtyHoursMinutesProperty, "1:00")

        End Sub

        ''' <summary>
        ''' Job lines read job, cost centre, stage and category columns, while service lines read
        ''' only the service request. Other line types leave Account at 0.
        ''' </summary>
        Protected Sub OnFetch(edr As ExtendedSafeDataReader, AccountType As TimesheetLineType)

            LoadProperty(_IdProperty, edr.GetInteger("TimeSheetLineId"))
            LoadProperty(_AccountTypeProperty, AccountType)
            Select Case AccountType
                Case TimesheetLineType.JC
                    LoadProperty(_AccountProperty, edr.GetInteger("JobId"))
                    LoadProperty(_CostCentreProperty, edr.GetInteger("CostCentreId"))
                    LoadProperty(_StageProperty, edr.GetInteger("StageId"))
                    LoadProperty(_CostCategoryProperty, edr.GetInteger("CostCategoryId"))
                Case TimesheetLineType.SV
                    LoadProperty(_AccountProperty, edr.GetInteger("ServiceRequestId"))
            End Select
            LoadProperty(_StaffProperty, edr.GetInteger("StaffId"))
            LoadProperty(_LabourRateProperty, edr.GetInteger("LabourRateId"))
            LoadProperty(_LabourTypeProperty, edr.GetInteger("LabourTypeId"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_QtyHoursProperty, edr.GetDecimal("QtyHours"))
            LoadProperty(_QtyUnitsProperty, edr.GetDecimal("QtyUnits"))
            LoadProperty(_CostProperty, edr.GetDecimal("Cost"))
            LoadProperty(_ChargeProperty, edr.GetDecimal("Charge"))
            LoadProperty(_UnitCostProperty, edr.GetDecimal("UnitCost"))
            LoadProperty(_UnitChargeProperty, edr.GetDecimal("UnitCharge"))
            LoadProperty(_StartDateTimeProperty, edr.GetDateTime("StartDateTime"))
            LoadProperty(_EndDateTimeProperty, edr.GetDateTime("EndDateTime"))

            ' The "H:MM" text is not read from the row. It is rebuilt from the stored times and
            ' the sign of QtyHours before the rules are checked under OnFetch.
            Dim span As TimeSpan = EndDateTime.Subtract(StartDateTime)
            Dim negativeSign As String = If(QtyHours < 0, "-", "")
            LoadProperty(_QtyHoursMinutesProperty, String.Format("{0}{1:0}:{2:00}", negativeSign, span.Days * 24 + span.Hours, span.Minutes))

            CheckRules(ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' Inserts or updates through one merge procedure. The id goes in as an input/output
        ''' parameter.
        ''' </summary>
        Protected Sub OnInsertUpdate(parent As Timesheet)
            ' Account is an Integer, so this skips lines whose account is 0. Those lines are
            ' neither inserted nor updated.
            If Account = Nothing Then Exit Sub

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[mergeTimeSheetLine]"
                    Dim idParam = cmd.Parameters.AddWithValue("@TimeSheetLineId", Me.Id)
                    idParam.Direction = ParameterDirection.InputOutput
                    Select Case AccountType
                        Case TimesheetLineType.JC
                            cmd.Parameters.AddWithValue("@JobId", Account)
                            cmd.Parameters.AddWithValue("@StageId", Stage)
                            cmd.Parameters.AddWithValue("@CostCentreId", CostCentre)
                            cmd.Parameters.AddWithValue("@CostCategoryId", CostCategory)
                        Case TimesheetLineType.SV
                            cmd.Parameters.AddWithValue("@ServiceRequestId", Account)
                    End Select
                    cmd.Parameters.AddWithValue("@LineNo", LineNo)
                    cmd.Parameters.AddWithValue("@TimeSheetId", parent.Id)
                    cmd.Parameters.AddWithValue("@TimeSheetLineTypeId", AccountType)
                    cmd.Parameters.AddWithValue("@StaffId", Staff)
                    cmd.Parameters.AddWithValue("@LabourTypeId", LabourType)
                    cmd.Parameters.AddWithValue("@LabourRateId", LabourRate)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@Reference", Reference)
                    cmd.Parameters.AddWithValue("@TransactionDate", TransactionDate)
                    cmd.Parameters.AddWithValue("@Notes", Notes)
                    cmd.Parameters.AddWithValue("@QtyHours", QtyHours)
                    cmd.Parameters.AddWithValue("@QtyUnits", QtyUnits)
                    cmd.Parameters.AddWithValue("@Cost", Cost)
                    cmd.Parameters.AddWithValue("@Charge", Charge)
                    cmd.Parameters.AddWithValue("@UnitCost", UnitCost)
                    cmd.Parameters.AddWithValue("@UnitCharge", UnitCharge)
                    cmd.Parameters.AddWithValue("@StartDateTime", StartDateTime)
                    cmd.Parameters.AddWithValue("@EndDateTime", EndDateTime)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    cmd.ExecuteNonQuery()

                    ' Only a new line takes the id the procedure returns, replacing the id that
                    ' GetNextId handed out.
                    If Me.IsNew Then LoadProperty(_IdProperty, Convert.ToInt32(idParam.Value))
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update share OnInsertUpdate because the stored procedure merges on the line
        ''' id.
        ''' </summary>
        Protected Overloads Sub Child_Insert(parent As Timesheet)

            OnInsertUpdate(parent)

        End Sub

        Protected Overloads Sub Child_Update(parent As Timesheet)

            OnInsertUpdate(parent)

        End Sub

        ''' <summary>
        ''' Deletes the stored row by its id.
        ''' </summary>
        Protected Overrides Sub Child_DeleteSelf()
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[jc].[deleteTimeSheetLine]"
                    cmd.Parameters.AddWithValue("@TimeSheetLineId", Me.Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

        ''' <summary>
        ''' Picks the active Labour-based cost category with the lowest code, or 0 when there is
        ''' none. It then runs the CostCategory rules, whose pricing rule acts only in the OnChange
        ''' state.
        ''' </summary>
        Protected Sub SetDefaultCostCategory()
            If AccountType = TimesheetLineType.SV Then
                'Do not default cost category for service lines.
                Exit Sub
            End If
            Dim costCategories = CalvefenReadOnlyListBase(Of CostCategoryLookupInfoList, CostCategoryLookupInfo).GetList()
            Dim costCategory = (From o In costCategories Where AllowedBaseCostCategories.Contains(o.BaseCategoryType) AndAlso o.Active = True Order By o.Code).FirstOrDefault
            If costCategory IsNot Nothing Then
                LoadProperty(_CostCategoryProperty, costCategory.Id)
            Else
                LoadProperty(_CostCategoryProperty, Nothing)
            End If

            CheckRules(_CostCategoryProperty)
        End Sub

        ''' <summary>
        ''' Clones the line, gives it a fresh id and marks it new, so saving inserts a row. The
        ''' refresh runs under OnFetch, so the copied figures are revalidated but not recomputed.
        ''' </summary>
        Public Function Copy() As ITransactionLine Implements ITransactionLine.Copy

            Dim line = Me.Clone

            line.LoadProperty(_IdProperty, GetNextId)
            line.MarkNew()

            line.RunLineValidationRefreshRules()

            Return line

        End Function

        ''' <summary>
        ''' Maps the interface call onto CSLA's MarkDirty so the timesheet can force the line to be
        ''' saved.
        ''' </summary>
        Private Sub ITransactionLine_MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            Me.MarkDirty()
        End Sub

        Public Sub DoProcess() Implements ITransactionLine.DoProcess
            'NOthing required at this point...
        End Sub

        ''' <summary>
        ''' Marks the clone new with a fresh id and today's system date as its transaction date.
        ''' Start and end move forward by whole days so each lands on the system date while keeping
        ''' its time of day: a 09:00 start two days earlier becomes 09:00 today. The OnFetch check
        ''' then revalidates the result.
        ''' </summary>
        Private Sub ICloneAsNew_CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew
            MarkNew()
            SetProperty(_IdProperty, GetNextId)
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

            LoadProperty(_StartDateTimeProperty, ReadProperty(_StartDateTimeProperty).AddDays(UserDefaultManager.GetManager.CM.SystemDate.Date.Subtract(ReadProperty(_StartDateTimeProperty).Date).Days))
            LoadProperty(_EndDateTimeProperty, ReadProperty(_EndDateTimeProperty).AddDays(UserDefaultManager.GetManager.CM.SystemDate.Date.Subtract(ReadProperty(_EndDateTimeProperty).Date).Days))
            CheckRules(ValidationRuleState.OnFetch)
        End Sub
    End Class

End Namespace
