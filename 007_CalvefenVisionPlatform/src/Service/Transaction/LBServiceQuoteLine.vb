' Represents a labour (LB) line on a service quote. It marks itself as a labour line when created,
' limits which properties can be written based on the root quote and the labour rate's flags, and
' recalculates cost and charge when the labour rate or labour type changes. Priority-0 validation
' rules check required and valid values. Priority-1 rules then fill the description and rate from
' staff details and recompute amounts. Data portal child methods hand fetch, insert/update and
' delete to the inherited OnFetch, OnInsertUpdate and OnDeleteSelf helpers.
Imports System.Transactions
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.JobCosting

Namespace Service.Transaction

<Serializable()> _
Public NotInheritable Class LBServiceQuoteLine
    Inherits ServiceQuoteLine
    Implements Calvefen.Vision.Platform.JobCosting.Transaction.IStaffDetail

#Region " Business Properties & Methods "

    Public Shadows ReadOnly Property StaffDetails() As StaffDetailInfo _
        Implements Calvefen.Vision.Platform.JobCosting.Transaction.IStaffDetail.StaffDetails
        Get
            ' Staff details are read from the shared cache keyed by the line's Account, so they
            ' follow whichever staff account is currently selected.
            Return DetailInfoCache.GetCache.GetObject(Of StaffDetailInfo)(Me.Account)
        End Get
    End Property

    Public Overrides ReadOnly Property AllowEditCost() As Boolean
        Get
            ' Cost is editable only when the labour rate details are valid and the rate is flagged
            ' as cost-variable.
            Return Me.LabourRateDetails.IsValid AndAlso Me.LabourRateDetails.CostVariable
        End Get
    End Property

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        Select Case propertyName
            ' Labour rate and type need only root write access. Charge fields also need a valid
            ' staff account and a charge-variable rate.
            Case ServiceQuoteLine._LabourRateProperty.Name, ServiceQuoteLine._LabourTypeProperty.Name
                Return Me.RootParent.AllowWrite
            Case ServiceQuoteLine._ChargeProperty.Name, ServiceQuoteLine._UnitChargeProperty.Name
                Return (Me.RootParent.AllowWrite AndAlso Me.StaffDetails.IsValid AndAlso Me.LabourRateDetails.ChargeVariable)
            Case Else
                ' All other properties fall back to the base class's write rules.
                Return MyBase.CanWriteProperty(propertyName)
        End Select
    End Function

    ''' <summary>
    ''' Adds any validation rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ValidationRules.AddRule(Of LBServiceQuoteLine)(AddressOf ServiceQuoteLine.ValueRequired, ServiceQuoteLine._LabourTypeProperty)
        ValidationRules.AddRule(Of LBServiceQuoteLine)(AddressOf ServiceQuoteLine.ValueRequired, ServiceQuoteLine._LabourRateProperty)
        ' The trailing 0 is the rule priority, so these validity checks run before the priority-1
        ' recalculation rules below.
        ValidationRules.AddRule(Of LBServiceQuoteLine)(AddressOf CommonRules.ValidServiceStaff, ServiceQuoteLine._AccountProperty, 0)
        ValidationRules.AddRule(Of LBServiceQuoteLine)(AddressOf CommonRules.ValidLabourType, ServiceQuoteLine._LabourTypeProperty, 0)
        ValidationRules.AddRule(Of LBServiceQuoteLine)(AddressOf CommonRules.ValidServiceLabourRate, ServiceQuoteLine._LabourRateProperty, 0)

        ValidationRules.AddRule(Of LBServiceQuoteLine)(AddressOf LabourRateOrTypeChanged, ServiceQuoteLine._LabourTypeProperty, 1)
        ValidationRules.AddRule(Of LBServiceQuoteLine)(AddressOf LabourRateOrTypeChanged, ServiceQuoteLine._LabourRateProperty, 1)

        ' When the account changes, the line takes its description and labour rate from the
        ' selected staff member.
        ValidationRules.AddRule(Of LBServiceQuoteLine)(AddressOf UpdateStaffRelatedProperties, ServiceQuoteLine._AccountProperty, 1)
    End Sub


    Private Shared Function UpdateStaffRelatedProperties(ByVal target As LBServiceQuoteLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' The rule only acts when RuleState is Normal. In any other state the dependent properties
        ' are left untouched.
        If target.RuleState <> ValidationRuleState.Normal Then
            Return True
        End If

        target.Description = String.Format("{0} {1}", target.StaffDetails.FirstName, target.StaffDetails.LastName)
        target.LabourRate = target.StaffDetails.LabourRate.Id
        ' Signalling the change on LabourRate runs that property's rules, including
        ' LabourRateOrTypeChanged, so choosing staff also recomputes cost and charge.
        target.PropertyHasChanged(ServiceQuoteLine._LabourRateProperty.Name)

        Return True
    End Function


    ''' <summary>
    ''' Recalculates the cost and charge when the labour rate or labour type changes.
    ''' </summary>
    ''' <param name="target">The target to validate.</param>
    ''' <param name="e">The rule handler arguments.</param>
    ''' <returns>If the rule completes successfully or not.</returns>
    Private Shared Function LabourRateOrTypeChanged( _
        ByVal target As LBServiceQuoteLine, _
        ByVal e As Csla.Validation.RuleArgs) _
        As Boolean
        ' Without a root quote, the item, customer, date and priority needed for the charge rate
        ' are unavailable, so nothing is recalculated.
        If target.RuleState <> ValidationRuleState.Normal OrElse target.RootParent Is Nothing Then
            Return True
        End If

        If target.LineType = ServiceLineType.LB Then
            Dim coefficient As Decimal = 1
            ' The labour type's coefficient scales both the cost rate and the charge rate.
            coefficient = target.LabourTypeDetails.Coefficient

            ' Cost is rebuilt from the rate unless the rule was raised for unit cost or cost
            ' itself. For example, cost rate 40, coefficient 1.5 and quantity 2 give unit cost 60
            ' and cost 120.
            If Not e.PropertyName.Equals(ServiceQuoteLine._UnitCostProperty.Name) AndAlso Not e.PropertyName.Equals(ServiceQuoteLine._CostProperty.Name) Then
                ' LoadProperty sets values without raising change rules, which avoids re-entering
                ' this rule.
                target.LoadProperty(ServiceQuoteLine._UnitCostProperty, (target.LabourRateDetails.CostRate * coefficient))
                target.LoadProperty(ServiceQuoteLine._CostProperty, (target.UnitCost * target.Quantity))
            End If

            ' Unit charge is rounded to 4 places, away from zero, so 33.33335 becomes 33.3334.
            ' Charge then rounds to the base currency's decimals: with 2 decimals and quantity 3,
            ' 100.0002 becomes 100.00.
            target.LoadProperty(ServiceQuoteLine._UnitChargeProperty, Math.Round((target.LabourRateDetails.CalculateUnitChargeRate(target.RootParent.ServiceItemDetails, target.RootParent.CustomerDetails, target.RootParent.TransactionDate, target.RootParent.ServiceRequestDetails.Priority) * coefficient), 4, MidpointRounding.AwayFromZero))
            target.LoadProperty(ServiceQuoteLine._ChargeProperty, Math.Round((target.UnitCharge * target.Quantity), target.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

        End If
        ' Returns True in every path, so this rule never marks the line invalid.
        Return True
    End Function

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Kept private so instances come only through the data portal factory methods.
    ''' </summary>
    Private Sub New()
        ' require use of factory methods
    End Sub

    Protected Friend Shared Function NewObject() As LBServiceQuoteLine
        Return DataPortal.CreateChild(Of LBServiceQuoteLine)()
    End Function

    Protected Friend Shared Function GetObject( _
        ByVal edr As ExtendedSafeDataReader, ByVal IsPosted As Boolean) As LBServiceQuoteLine
        Return DataPortal.FetchChild(Of LBServiceQuoteLine)(edr, IsPosted)
    End Function

    Protected Friend Shared Function GetObject(ByVal source As IServiceQuoteLine) As LBServiceQuoteLine
        ' A null source yields a blank new line. Otherwise the line is created from the given
        ' source.
        If source Is Nothing Then
            Return DataPortal.CreateChild(Of LBServiceQuoteLine)()
        Else
            Return DataPortal.CreateChild(Of LBServiceQuoteLine)(source)
        End If
    End Function

    Protected Overloads Sub Child_Create()
        Me.LoadProperty(ServiceQuoteLine._LineTypeProperty, ServiceLineType.LB)
        ' The default labour type is the first active lookup entry's Id, or 0 when no entry is
        ' active. It is set before the base creation logic runs.
        Me.LoadProperty(ServiceQuoteLine._LabourTypeProperty, If(CalvefenReadOnlyListBase(Of LabourTypeLookupInfoList, LabourTypeLookupInfo).GetList().FirstOrDefault(Function(o) o.Active)?.Id, 0))
        MyBase.Child_Create()
    End Sub

    Protected Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal IsPosted As Boolean)
        OnFetch(edr, IsPosted)
    End Sub

    Protected Overloads Sub Child_Create(ByVal source As ServiceQuoteLine)
        Child_Create()
        ' The labour defaults are applied first, then the base copy from the source runs.
        MyBase.Child_Create(source)
    End Sub

    Public Overloads Sub Child_Insert(ByVal Parent As ServiceQuote, ByVal IsPosted As Boolean)
        ' Insert and update share one persistence path.
        OnInsertUpdate(Parent, IsPosted)
    End Sub

    Public Overloads Sub Child_Update(ByVal Parent As ServiceQuote, ByVal IsPosted As Boolean)
        OnInsertUpdate(Parent, IsPosted)
    End Sub

    Public Overloads Sub Child_DeleteSelf(ByVal Parent As ServiceQuote, ByVal IsPosted As Boolean)
        ' IsPosted is accepted but not passed on to the delete.
        OnDeleteSelf(Parent)
    End Sub

#End Region

End Class

End Namespace
