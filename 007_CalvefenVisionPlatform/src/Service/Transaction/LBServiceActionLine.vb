' Represents one labour line on a service action: time spent by a staff member, priced from a
' labour rate and a labour type, and posted as a staff cost against the service request. The
' validation rules keep four values in step: start time, end time, decimal quantity of hours, and
' the "h:mm" quantity text. Changing any one of them recomputes the others, mostly through
' LoadProperty, which sets a value without rerunning its rules and so stops the rules from chasing
' each other. Choosing a staff member fills in the description and labour rate, and changing the
' rate or type reprices the line. Once the parent action is processed, these fields are locked and
' the validity checks are skipped.
Imports Csla
Imports RuleArgs = Csla.Validation.RuleArgs
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Service.Transaction

    <Serializable()> _
    Public NotInheritable Class LBServiceActionLine
        Inherits ServiceActionLine
        Implements JobCosting.Transaction.IStaffDetail

        ' A staff and labour rate are required.

#Region " Business methods "

#Region " Properties "

        ''' <summary>
        ''' Account holds the staff key, so the staff record is read from the shared detail cache on
        ''' every access rather than kept in a field.
        ''' </summary>
        Public ReadOnly Property StaffDetails() As JobCosting.StaffDetailInfo Implements JobCosting.Transaction.IStaffDetail.StaffDetails
            Get
                Return Core.DetailInfoCache.GetCache.GetObject(Of JobCosting.StaffDetailInfo)(Account)
            End Get
        End Property

        ''' <summary>
        ''' Cost can be overridden by hand only when the line's labour rate resolves to a valid rate
        ''' and that rate allows its cost to vary.
        ''' </summary>
        Public Overrides ReadOnly Property AllowEditCost() As Boolean
            Get
                Return LabourRateDetails.IsValid AndAlso LabourRateDetails.CostVariable
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Adds exactly one staff-cost posting per labour line, taking the number, reference, date
        ''' and id from the owning service action and the quantity, cost, charge, labour type and
        ''' rate from this line.
        ''' </summary>
        Protected Friend Overrides Sub AddServiceLedgerPostings(ByVal postings As List(Of Core.Transaction.IPostSVTransactionLine))

            ' The root parent of a labour line is expected to be a ServiceAction; its fields are
            ' used throughout the posting.
            Dim transaction As ServiceAction = Me.RootParent

            postings.Add(SVPosting.NewStaffCost(transaction.ServiceRequest, Me.Account, Me.Id, Me.Quantity, Me.BaseCost, Decimal.Zero, _
                                                            Me.Charge, _
                                                            Me.Description, _
                                                            transaction.TransactionNumber, _
                                                            transaction.Reference, _
                                                            transaction.TransactionDate, _
                                                            Enumerations.TransactionType.ServiceAction, _
                                                            Me.LabourType, Me.LabourRate, transaction.Id, _
                                                            Enumerations.TransactionType.ServiceAction))

        End Sub

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Every rule here first requires the parent to be unprocessed. The charge fields also need
        ''' a valid staff member and a rate whose charge may vary. Dates, h:mm text and reference
        ''' need only a valid staff member. Labour rate and type stay editable without a staff
        ''' member.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Select Case propertyName
                Case ServiceActionLine._LabourRateProperty.Name, ServiceActionLine._LabourTypeProperty.Name
                    Return Not Me.RootParent.IsProcessed
                Case ServiceActionLine._ChargeProperty.Name, _
                     ServiceActionLine._UnitChargeProperty.Name
                    Return Not Me.RootParent.IsProcessed AndAlso StaffDetails.IsValid AndAlso LabourRateDetails.ChargeVariable
                Case ServiceActionLine._StartDateTimeProperty.Name, _
                     ServiceActionLine._EndDateTimeProperty.Name, _
                     ServiceActionLine._QuantityHoursMinutesProperty.Name
                    Return Not Me.RootParent.IsProcessed AndAlso StaffDetails.IsValid
                Case ServiceActionLine._ReferenceProperty.Name
                    Return Not Me.RootParent.IsProcessed AndAlso StaffDetails.IsValid
                Case Else
                    Return MyBase.CanWriteProperty(propertyName)
            End Select
        End Function

        ''' <summary>
        ''' Lower priorities run first. The priority 0 checks validate the keys, the priority 1
        ''' rules update dependent values and check dates, and the priority 5 rules keep dates,
        ''' quantity and h:mm text in step.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            'Account
            ValidationRules.AddRule(AddressOf IsValidAccount, ServiceActionLine._AccountProperty, 0)
            ValidationRules.AddRule(AddressOf IsValidLabourType, ServiceActionLine._LabourTypeProperty, 0)
            ValidationRules.AddRule(AddressOf IsValidLabourRate, ServiceActionLine._LabourRateProperty, 0)

            ValidationRules.AddRule(AddressOf UpdateStaffRelatedProperties, ServiceActionLine._AccountProperty, 1)
            ValidationRules.AddRule(AddressOf ServiceActionLine.ValueRequired, ServiceActionLine._LabourTypeProperty)
            ValidationRules.AddRule(AddressOf ServiceActionLine.ValueRequired, ServiceActionLine._LabourRateProperty)

            ValidationRules.AddRule(AddressOf LabourRateOrTypeChanged, ServiceActionLine._LabourTypeProperty, 1)
            ValidationRules.AddRule(AddressOf LabourRateOrTypeChanged, ServiceActionLine._LabourRateProperty, 1)

            ValidationRules.AddRule(AddressOf ValidDates, ServiceActionLine._StartDateTimeProperty, 1)
            ValidationRules.AddRule(AddressOf ValidDates, ServiceActionLine._EndDateTimeProperty, 1)
            ValidationRules.AddRule(AddressOf DatesChanged, ServiceActionLine._StartDateTimeProperty, 5)
            ValidationRules.AddRule(AddressOf DatesChanged, ServiceActionLine._EndDateTimeProperty, 5)

            ValidationRules.AddRule(AddressOf QuantityChanged, ServiceActionLine._QuantityProperty, 5)
            ValidationRules.AddRule(AddressOf QuantityHoursMinutesChanged, ServiceActionLine._QuantityHoursMinutesProperty, 5)

        End Sub

        ''' <summary>
        ''' Once the parent is processed, the stored staff, type and rate are accepted without
        ''' checking. A saved line therefore never fails because a staff member, type or rate has
        ''' since changed.
        ''' </summary>
        Private Shared Function IsValidAccount(ByVal target As LBServiceActionLine, ByVal e As RuleArgs) As Boolean
            ' may need to check for staff approval.
            If target.ParentProcessed Then Return True Else Return CommonRules.ValidServiceStaff(target, e)
        End Function

        Private Shared Function IsValidLabourType(ByVal target As LBServiceActionLine, ByVal e As RuleArgs) As Boolean
            ' may need to check for staff approval.
            If target.ParentProcessed Then Return True Else Return CommonRules.ValidLabourType(target, e)
        End Function

        Private Shared Function IsValidLabourRate(ByVal target As LBServiceActionLine, ByVal e As RuleArgs) As Boolean
            ' may need to check for staff approval.
            If target.ParentProcessed Then Return True Else Return CommonRules.ValidServiceLabourRate(target, e)
        End Function

        ''' <summary>
        ''' Runs only on a real edit of Account, not on fetch. It sets the description to "First
        ''' Last" and the rate to the staff member's default rate. It then raises a change on
        ''' LabourRate so the rate's rules, including repricing, run for the new staff member.
        ''' </summary>
        Private Shared Function UpdateStaffRelatedProperties(ByVal target As LBServiceActionLine, ByVal e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True
            target.Description = String.Format("{0} {1}", target.StaffDetails.FirstName, target.StaffDetails.LastName)
            target.LabourRate = target.StaffDetails.LabourRate.Id
            target.PropertyHasChanged(ServiceActionLine._LabourRateProperty.Name)
            Return True
        End Function

        ''' <summary>
        ''' Pricing needs the parent's service item, customer, date and request priority, so the
        ''' rule does nothing while the line has no root parent.
        ''' </summary>
        Private Shared Function LabourRateOrTypeChanged(ByVal target As LBServiceActionLine, ByVal e As RuleArgs) As Boolean
            ' Reset the rate and charge based on the new type and rate.
            If target.RuleState <> ValidationRuleState.PropertyHasChanged OrElse target.RootParent Is Nothing Then Return True

            If target.LineType = Enumerations.ServiceLineType.LB Then
                ' apply the new type rate for the new time
                Dim coefficient As Decimal = 1

                ' The labour type's coefficient scales both cost and charge. For example, a cost
                ' rate of 40 with a coefficient of 1.5 gives a unit cost of 60, and with a
                ' quantity of 2 the cost is 120.
                coefficient = target.LabourTypeDetails.Coefficient

                ' adjust the unit cost only if not already done for a source line.
                If Not e.PropertyName.Equals(ServiceActionLine._UnitCostProperty.Name) AndAlso Not e.PropertyName.Equals(ServiceActionLine._CostProperty.Name) Then
                    target.LoadProperty(ServiceActionLine._UnitCostProperty, target.LabourRateDetails.CostRate * coefficient)
                    target.LoadProperty(ServiceActionLine._CostProperty, target.UnitCost * target.Quantity)
                End If

                ' The unit charge is rounded to 4 places with midpoint away from zero. For
                ' example, 33.3333 × 1.5 = 49.99995 rounds to 50.0000, and a quantity of 1.25 then
                ' gives a charge of 62.50 when the base currency uses 2 decimals.
                target.LoadProperty(ServiceActionLine._UnitChargeProperty, Decimal.Round(target.LabourRateDetails.CalculateUnitChargeRate(target.RootParent.ServiceItemDetails, target.RootParent.CustomerDetails, target.RootParent.TransactionDate, target.RootParent.ServiceRequestDetails.Priority) * coefficient, 4, MidpointRounding.AwayFromZero))
                target.LoadProperty(ServiceActionLine._ChargeProperty, Decimal.Round(target.UnitCharge * target.Quantity, target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

            End If

            Return True
        End Function

        ''' <summary>
        ''' Each message is raised only on the property being checked. A missing start is reported
        ''' on start; a missing end, or a start later than the end, is reported on end. Equal start
        ''' and end times pass.
        ''' </summary>
        Private Shared Function ValidDates(ByVal target As LBServiceActionLine, ByVal e As RuleArgs) As Boolean
            ' ensure dates are within correct ranges
            If e.PropertyName.Equals(ServiceActionLine._StartDateTimeProperty.Name) AndAlso Not target.StartDateTime.HasValue Then
                e.Description = "Start date requires a value"
                Return False
            End If

            If e.PropertyName.Equals(ServiceActionLine._EndDateTimeProperty.Name) AndAlso Not target.EndDateTime.HasValue Then
                e.Description = "End date requires a value"
                Return False
            End If

            If e.PropertyName.Equals(ServiceActionLine._EndDateTimeProperty.Name) AndAlso (target.StartDateTime > target.EndDateTime) Then
                e.Description = "Start date must be before end date"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Runs at priority 5, after ValidDates has passed. A new start moves the end through the
        ''' property setter, which fires this rule again for the end. That second run recomputes the
        ''' quantity, so the duration and |Quantity| stay equal.
        ''' </summary>
        Private Shared Function DatesChanged(ByVal target As LBServiceActionLine, ByVal e As RuleArgs) As Boolean
            ' Check that the hours have not been flagged as an error when blank if there are
            ' no time period entries for a given line
            If target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True

            If e.PropertyName.Equals(ServiceActionLine._StartDateTimeProperty.Name) Then
                target.EndDateTime = target.StartDateTime.Value.AddHours(Math.Abs(target.Quantity))
            End If

            If e.PropertyName.Equals(ServiceActionLine._EndDateTimeProperty.Name) Then

                ' The sign is not carried by the dates, so it is kept from the current h:mm text.
                ' A negative line stays negative when its end time is edited.
                Dim sign As String = If(target.QuantityHoursMinutes.StartsWith("-"), "-", "")

                ' For example, a start of 09:00, an end of 11:30 and text "-1:00" give a quantity
                ' of -2.5 and text "-2:30". A span of 1 day 2h15 is shown as "26:15".
                target.LoadProperty(ServiceActionLine._QuantityProperty, Convert.ToDecimal(target.EndDateTime.Value.Subtract(target.StartDateTime.Value).TotalHours) * CDec(If(sign = "-", -1, 1)))

                Dim duration As TimeSpan = target.EndDateTime.Value.Subtract(target.StartDateTime.Value)
                target.LoadProperty(ServiceActionLine._QuantityHoursMinutesProperty, String.Format("{0}{1:0}:{2:00}", sign, duration.Days * 24 + duration.Hours, duration.Minutes))

                ' ensure we check the quantity validations
                target.CheckRules(ValidationRuleState.PropertyHasChanged, ServiceActionLine._QuantityProperty)
                ' Checking with OnFetch runs the validations on the text but makes
                ' QuantityHoursMinutesChanged return early, so it does not move the end time
                ' again.
                target.CheckRules(ValidationRuleState.OnFetch, ServiceActionLine._QuantityHoursMinutesProperty)
            End If

            Return True
        End Function

        ''' <summary>
        ''' The end time always lies |Quantity| hours after the start, and the sign is shown only in
        ''' the text. For example, a quantity of -1.75 puts the end 1h45 after the start and sets
        ''' the text to "-1:45".
        ''' </summary>
        Private Shared Function QuantityChanged(ByVal target As LBServiceActionLine, ByVal e As RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True

            target.LoadProperty(ServiceActionLine._EndDateTimeProperty, target.StartDateTime.Value.AddHours(Math.Abs(target.Quantity)))

            'Update the hours:minutes
            Dim duration As TimeSpan = target.EndDateTime.Value.Subtract(target.StartDateTime.Value)
            Dim sign As String = If(target.Quantity < 0D, "-", "")
            target.LoadProperty(ServiceActionLine._QuantityHoursMinutesProperty, String.Format("{0}{1:0}:{2:00}", sign, duration.Days * 24 + duration.Hours, duration.Minutes))
            ' Checking with OnFetch still validates the new end against the start, while
            ' DatesChanged returns early instead of recomputing the quantity.
            target.CheckRules(ValidationRuleState.OnFetch, ServiceActionLine._EndDateTimeProperty)
            Return True

        End Function

        ''' <summary>
        ''' The text is split at the colon and both parts are taken as absolute values. "-2:15"
        ''' gives 2 + 15/60 = 2.25 hours. Because the end is set through the property setter,
        ''' DatesChanged then rebuilds the quantity as -2.25, using the sign from the text.
        ''' </summary>
        Private Shared Function QuantityHoursMinutesChanged(ByVal target As LBServiceActionLine, ByVal e As RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True

            ' the hours go into quantity and the minutes are
            ' divided by 60 to get the correct decimal representation.
            Dim qty As String() = target.QuantityHoursMinutes.Split(":"c)
            target.EndDateTime = target.StartDateTime.Value.AddHours(Math.Abs(Convert.ToDecimal(qty(0))) + Math.Abs(Convert.ToDecimal(qty(1))) / 60D)
            Return True

        End Function

#End Region

#Region " Factory methods "

        ''' <summary>
        ''' The constructor is private, so lines are created only through the DataPortal factory
        ''' methods below.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        Protected Friend Shared Function NewObject() As LBServiceActionLine
            Return DataPortal.CreateChild(Of LBServiceActionLine)()
        End Function

        Protected Friend Overloads Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal IsPosted As Boolean) As LBServiceActionLine
            Return DataPortal.FetchChild(Of LBServiceActionLine)(edr, IsPosted)
        End Function

        ''' <summary>
        ''' A missing source gives a blank new line with the defaults from Child_Create.
        ''' </summary>
        Protected Friend Overloads Shared Function GetObject(ByVal source As IServiceActionLine) As LBServiceActionLine
            If source Is Nothing Then
                Return DataPortal.CreateChild(Of LBServiceActionLine)()
            Else
                Return DataPortal.CreateChild(Of LBServiceActionLine)(source)
            End If
        End Function

        Protected Overloads Sub Child_Create()
            LoadProperty(ServiceActionLine._LineTypeProperty, Enumerations.ServiceLineType.LB)
            ' The default labour type is the first active type in the lookup list; if there is
            ' none, it falls back to the default value of the Id type.
            LoadProperty(ServiceActionLine._LabourTypeProperty, (JobCosting.LabourTypeLookupInfoList.GetList.FirstOrDefault(Function(o) o.Active)?.Id).GetValueOrDefault())
            ' The line starts at the user's system date, runs for one hour and shows "1:00". These
            ' values are loaded directly, so no rules fire during creation.
            LoadProperty(ServiceActionLine._StartDateTimeProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(ServiceActionLine._EndDateTimeProperty, StartDateTime.Value.AddHours(1))
            LoadProperty(ServiceActionLine._QuantityHoursMinutesProperty, "1:00")
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' The h:mm text is rebuilt from the fetched start and end times, taking its sign from the
        ''' fetched quantity, so it agrees with the same formatting the rules use.
        ''' </summary>
        Protected Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal IsPosted As Boolean)
            OnFetch(edr, IsPosted)
            ' load the qty hours minutes
            Dim duration As TimeSpan = EndDateTime.Value.Subtract(StartDateTime.Value)
            Dim sign As String = If(Quantity < 0D, "-", "")
            LoadProperty(ServiceActionLine._QuantityHoursMinutesProperty, String.Format("{0}{1:0}:{2:00}", sign, duration.Days * 24 + duration.Hours, duration.Minutes))
        End Sub

        ''' <summary>
        ''' The defaults are loaded first so that the base copy from the source can overwrite them
        ''' with the source line's values.
        ''' </summary>
        Protected Overloads Sub Child_Create(ByVal source As ServiceActionLine)
            Child_Create()
            MyBase.Child_Create(source)
        End Sub

        ''' <summary>
        ''' Insert and update share a single save path in OnInsertUpdate.
        ''' </summary>
        Public Overloads Sub Child_Insert(ByVal Parent As ServiceAction, IsPosted As Boolean)
            OnInsertUpdate(Parent, IsPosted)
        End Sub

        Public Overloads Sub Child_Update(ByVal Parent As ServiceAction, IsPosted As Boolean)
            OnInsertUpdate(Parent, IsPosted)
        End Sub

        ''' <summary>
        ''' Deletion passes only the parent; the posted flag is not used.
        ''' </summary>
        Public Overloads Sub Child_DeleteSelf(ByVal Parent As ServiceAction, IsPosted As Boolean)
            OnDeleteSelf(Parent)
        End Sub

#End Region

    End Class

End Namespace
