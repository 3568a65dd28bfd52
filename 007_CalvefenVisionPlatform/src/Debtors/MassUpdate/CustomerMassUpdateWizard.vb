' Defines a CSLA business object that drives a bulk change of one customer field across the
' customers matched by ten string filters. It gives the base wizard the customer table and its key
' and audit column names, and it validates the new value with rules that branch on the field
' currently chosen. DataPortal_Create loads the list of changeable fields and the filter list,
' selects the first field and starts every filter at "-2". Any property change other than to the
' source list clears the source list, so BuildSourceList must run again after edits before the
' source list holds data. Changing the chosen field also resets the value to a default that suits
' that field.
Imports System.ComponentModel.DataAnnotations
Imports System.Globalization
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.MassUpdate
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.MassUpdate

    <Serializable>
    Public Class CustomerMassUpdateWizard
        Inherits MassUpdateWizardBase(Of CustomerMassUpdateWizard)
        Implements ILockableObject

        ' filters by debtors
        Private Shared ReadOnly _CustomerGroupsFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerGroupsFilter)

        ''' <summary>
        ''' This field and the filter fields that follow are plain strings. ValidFilter rejects an
        ''' empty value for each of them, and BuildSourceList passes all ten of them through
        ''' unchanged.
        ''' </summary>
        Private Shared ReadOnly _IndustriesFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.IndustriesFilter)

        Private Shared ReadOnly _TerritoriesFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TerritoriesFilter)

        Private Shared ReadOnly _SortCodesFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodesFilter)

        Private Shared ReadOnly _PriceScalesFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriceScalesFilter)

        Private Shared ReadOnly _AccountingMethodsFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountingMethodsFilter)

        Private Shared ReadOnly _TradingTermsFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingTermsFilter)

        Private Shared ReadOnly _TaxStatusFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxStatusFilter)

        Private Shared ReadOnly _AnalysisCodesFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodesFilter)

        Private Shared ReadOnly _SalesRepresentativesFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativesFilter)

        Public Property CustomerGroupsFilter() As String
            Get
                Return GetProperty(_CustomerGroupsFilterProperty)
            End Get
            Set(ByVal value As String)
                ' SetProperty goes through CSLA's change handling, so setting any filter runs its
                ' ValidFilter rule and reaches OnPropertyChanged, which discards any source list
                ' already built.
                SetProperty(_CustomerGroupsFilterProperty, value)
            End Set
        End Property

        Public Property IndustriesFilter() As String
            Get
                Return GetProperty(_IndustriesFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_IndustriesFilterProperty, value)
            End Set
        End Property

        Public Property TerritoriesFilter() As String
            Get
                Return GetProperty(_TerritoriesFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TerritoriesFilterProperty, value)
            End Set
        End Property

        Public Property SortCodesFilter() As String
            Get
                Return GetProperty(_SortCodesFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesFilterProperty, value)
            End Set
        End Property

        Public Property PriceScalesFilter() As String
            Get
                Return GetProperty(_PriceScalesFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PriceScalesFilterProperty, value)
            End Set
        End Property

        Public Property AccountingMethodsFilter() As String
            Get
                Return GetProperty(_AccountingMethodsFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountingMethodsFilterProperty, value)
            End Set
        End Property

        Public Property TradingTermsFilter() As String
            Get
                Return GetProperty(_TradingTermsFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TradingTermsFilterProperty, value)
            End Set
        End Property

        Public Property TaxStatusFilter() As String
            Get
                Return GetProperty(_TaxStatusFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TaxStatusFilterProperty, value)
            End Set
        End Property

        Public Property AnalysisCodesFilter() As String
            Get
                Return GetProperty(_AnalysisCodesFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AnalysisCodesFilterProperty, value)
            End Set
        End Property

        Public Property SalesRepresentativesFilter() As String
            Get
                Return GetProperty(_SalesRepresentativesFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SalesRepresentativesFilterProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' These overrides hand fixed SQL identifiers to the base wizard. The table name already
        ''' carries its schema and brackets, so it must not be quoted again.
        ''' </summary>
        Public Overrides ReadOnly Property IdFieldName() As String
            Get
                Return "CustomerId"
            End Get
        End Property

        Public Overrides ReadOnly Property TableName() As String
            Get
                Return "[dr].[Customer]"
            End Get
        End Property

        Public Overrides ReadOnly Property LastModifiedOnFieldName() As String
            Get
                Return "LastModifiedOn"
            End Get
        End Property

        Public Overrides ReadOnly Property LastModifiedByFieldName() As String
            Get
                Return "LastModifiedBy"
            End Get
        End Property

#Region "business rules"


        ''' <summary>
        ''' Every rule here uses priority 10. The first five rules attach to ValueToChange, but each
        ''' one checks PropertyToChange first, so only the rules that match the chosen field can
        ''' fail.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf CheckCreditLimit, _ValueToChangeProperty, 10)

            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf CheckPercentageRange, _ValueToChangeProperty, 10)

            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf Required, _ValueToChangeProperty, 10)

            ' This rule can change ValueToChange while validation runs, rather than only reporting
            ' on it.
            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf ConvertZeroToNull, _ValueToChangeProperty, 10)

            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf CheckStringLength, _ValueToChangeProperty, 10)

            ' Makes a change to PropertyToChange rerun the ValueToChange rules, because their
            ' outcome depends on which field is chosen.
            ValidationRules.AddDependentProperty(_PropertyToChangeProperty, _ValueToChangeProperty)

            ' One shared ValidFilter function serves all ten filters; it finds the property to
            ' read from the rule's property name.
            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf ValidFilter, _AccountingMethodsFilterProperty, 10)

            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf ValidFilter, _TaxStatusFilterProperty, 10)

            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf ValidFilter, _CustomerGroupsFilterProperty, 10)

            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf ValidFilter, _IndustriesFilterProperty, 10)

            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf ValidFilter, _PriceScalesFilterProperty, 10)

            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf ValidFilter, _SortCodesFilterProperty, 10)

            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf ValidFilter, _TerritoriesFilterProperty, 10)

            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf ValidFilter, _TradingTermsFilterProperty, 10)

            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf ValidFilter, _AnalysisCodesFilterProperty, 10)

            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf ValidFilter, _SalesRepresentativesFilterProperty, 10)

            ValidationRules.AddRule(Of CustomerMassUpdateWizard)(AddressOf ValidSourceList, _SourceListProperty, 10)


        End Sub

        ''' <summary>
        ''' Applies only to CreditLimit. The value goes through Convert.ToString and then
        ''' Double.TryParse with the current culture, so a null or non-numeric value fails. The
        ''' limits are inclusive: "100000000" passes, while "100000000.01" and "-1" fail.
        ''' </summary>
        Private Shared Function CheckCreditLimit(ByVal target As CustomerMassUpdateWizard, ByVal e As RuleArgs) As Boolean
            Dim result As Boolean = True
            If (target.PropertyToChange.Equals("CreditLimit")) Then
                Dim input As Double
                If Not Double.TryParse(Convert.ToString(target.ValueToChange), input) OrElse input < 0 OrElse input > 100000000 Then
                    e.Description = String.Format("The field {0} must be between {1} and {2}.", target.PropertyToChange.ToFriendlyName(), "0", "100000000")
                    Return False
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Applies only to InterestRate and PromptPaymentDiscount. The value is parsed as a Decimal
        ''' in the current culture, with exponent notation allowed, and must lie between 0 and 100
        ''' inclusive. For example, "1E2" is 100 and passes, and "1.5E2" is 150 and fails.
        ''' </summary>
        Private Shared Function CheckPercentageRange(ByVal target As CustomerMassUpdateWizard, ByVal e As RuleArgs) As Boolean
            Dim result As Boolean = True
            If (target.PropertyToChange.Equals("InterestRate") OrElse target.PropertyToChange.Equals("PromptPaymentDiscount")) Then
                Dim input As Decimal
                If Not Decimal.TryParse(Convert.ToString(target.ValueToChange), NumberStyles.Number Or NumberStyles.AllowExponent, CultureInfo.CurrentCulture, input) OrElse input < 0 OrElse input > 100 Then
                    e.Description = String.Format("The field {0} must be between {1} and {2}.", target.PropertyToChange.ToFriendlyName(), "0", "100")
                    Return False
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' For the seven id fields listed, a value whose text is "0" is replaced with Nothing, so a
        ''' zero selection stores as null. The rule always returns True, so it never reports a
        ''' broken rule.
        ''' </summary>
        Private Shared Function ConvertZeroToNull(ByVal target As CustomerMassUpdateWizard, ByVal e As RuleArgs) As Boolean
            If (target.PropertyToChange.Equals("SortCodeId") OrElse target.PropertyToChange.Equals("AnalysisCodeId") OrElse target.PropertyToChange.Equals("TerritoryId") OrElse target.PropertyToChange.Equals("SalesRepresentativeId") OrElse target.PropertyToChange.Equals("SalesLocationId") OrElse target.PropertyToChange.Equals("HeadOfficeId") OrElse target.PropertyToChange.Equals("IndustryId")) AndAlso target.ValueToChange IsNot Nothing Then
                If (target.ValueToChange.ToString().Equals("0")) Then
                    target.ValueToChange = Nothing
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' PromptPaymentText and the seven nullable id fields are exempt, so Nothing, an empty
        ''' string or a zero is accepted for them. Any other field fails on Nothing or an empty
        ''' string. It also fails on "0", except for the three numeric fields, where 0 is a real
        ''' value that OnPropertyChanged sets as their default.
        ''' </summary>
        Private Shared Function Required(ByVal target As CustomerMassUpdateWizard, ByVal e As RuleArgs) As Boolean
            If (target.PropertyToChange.Equals("PromptPaymentText") OrElse target.PropertyToChange.Equals("SortCodeId") OrElse target.PropertyToChange.Equals("AnalysisCodeId") OrElse target.PropertyToChange.Equals("TerritoryId") OrElse target.PropertyToChange.Equals("SalesRepresentativeId") OrElse target.PropertyToChange.Equals("SalesLocationId") OrElse target.PropertyToChange.Equals("HeadOfficeId") OrElse target.PropertyToChange.Equals("IndustryId")) Then
                Return True
            ElseIf target.ValueToChange Is Nothing OrElse String.IsNullOrEmpty(target.ValueToChange.ToString()) OrElse (target.ValueToChange.ToString().Equals("0") AndAlso Not (target.PropertyToChange.Equals("CreditLimit") OrElse target.PropertyToChange.Equals("InterestRate") OrElse target.PropertyToChange.Equals("PromptPaymentDiscount"))) Then
                e.Description = String.Format("The {0} field is required.", target.PropertyToChange.ToFriendlyName())
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Applies only to PromptPaymentText: 50 characters pass and 51 fail. A null value passes
        ''' here, and Required also exempts this field, so the text can be cleared.
        ''' </summary>
        Private Shared Function CheckStringLength(ByVal target As CustomerMassUpdateWizard, ByVal e As RuleArgs) As Boolean
            If (target.PropertyToChange.Equals("PromptPaymentText") AndAlso target.ValueToChange IsNot Nothing AndAlso target.ValueToChange.ToString().Length > 50) Then
                e.Description = String.Format("The field {0} cannot exceed 50 characters", target.PropertyToChange.ToFriendlyName())
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Reads the filter named by e.PropertyName through CSLA's late-bound call, then fails only
        ''' when its text is empty.
        ''' </summary>
        Private Shared Function ValidFilter(ByVal target As CustomerMassUpdateWizard, ByVal e As RuleArgs) As Boolean
            Dim filterValue As String = Csla.Utilities.CallByName(target, e.PropertyName, Csla.CallType.Get, Nothing).ToString()
            If String.IsNullOrEmpty(filterValue) Then
                e.Description = "At least 1 item must be selected."
                Return False
            End If
            Return True
        End Function

#End Region

        ''' <summary>
        ''' Initializes a new instance of the <see cref="CustomerMassUpdateWizard"/> class.
        ''' </summary>
        Private Sub New()
            ' prevents direct creation
        End Sub

        ''' <summary>
        ''' LoadProperty sets each value directly, without running rules or raising change events.
        ''' This lets the defaults go in without OnPropertyChanged clearing the source list or
        ''' resetting the value. The first entry of the field list becomes the default field, so
        ''' that list must contain at least one item.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()

            ' set property to change list
            Dim _propertyToChangeList As CustomerPropertyDetailList = CustomerPropertyDetailList.GetList()
            ' Stores the typed field list under the interface type that the shared property is
            ' declared with.
            LoadPropertyConvert(Of Csla.Core.IExtendedBindingList, CustomerPropertyDetailList)(_PropertyToChangeListProperty, _propertyToChangeList)

            ' set property to change
            LoadProperty(Of String)(_PropertyToChangeProperty, _propertyToChangeList(0).FieldName)

            ' set value to change
            LoadProperty(Of Object)(_ValueToChangeProperty, Nothing)

            ' set filter list
            Dim _filterList As CustomerFilterDetailList = CustomerFilterDetailList.GetList()
            LoadProperty(Of Csla.Core.IExtendedBindingList)(_FilterListProperty, _filterList)

            ' set source list
            LoadProperty(Of Csla.Core.IExtendedBindingList)(_SourceListProperty, Nothing)

            ' set default filters to all
            LoadProperty(_CustomerGroupsFilterProperty, "-2")
            ' These and the neighbouring filters all start at "-2".
            LoadProperty(_IndustriesFilterProperty, "-2")
            LoadProperty(_TerritoriesFilterProperty, "-2")
            LoadProperty(_SortCodesFilterProperty, "-2")
            LoadProperty(_PriceScalesFilterProperty, "-2")
            LoadProperty(_AccountingMethodsFilterProperty, "-2")
            LoadProperty(_TradingTermsFilterProperty, "-2")
            LoadProperty(_TaxStatusFilterProperty, "-2")
            LoadProperty(_AnalysisCodesFilterProperty, "-2")
            LoadProperty(_SalesRepresentativesFilterProperty, "-2")

            ' The base create runs last, after every property already holds its initial value.
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' When the chosen field changes, the value is reset to a default of that field's type. The
        ''' numeric fields get the integer 0, PromptPaymentText gets an empty string, and the rest
        ''' get Nothing. That reset raises another change for ValueToChange, which only reaches the
        ''' source-list clearing below.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)
            MyBase.OnPropertyChanged(propertyName)
            If propertyName = _PropertyToChangeProperty.Name Then
                If (ReadProperty(_PropertyToChangeProperty).Equals("CreditLimit") OrElse ReadProperty(_PropertyToChangeProperty).Equals("InterestRate") OrElse ReadProperty(_PropertyToChangeProperty).Equals("PromptPaymentDiscount")) Then
                    SetProperty(_ValueToChangeProperty, 0)
                ElseIf (ReadProperty(_PropertyToChangeProperty).Equals("PromptPaymentText")) Then
                    SetProperty(_ValueToChangeProperty, String.Empty)
                Else
                    SetProperty(Of Object)(_ValueToChangeProperty, Nothing)
                End If
            End If

            ' Any change except to the source list makes a list built earlier stale, so the list
            ' is dropped. Excluding the source list's own name stops the clearing SetProperty from
            ' re-entering this branch.
            If Not propertyName.Equals(_SourceListProperty.Name) Then
                SetProperty(Of Csla.Core.IExtendedBindingList)(_SourceListProperty, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Edits made inside the source list or one of its items report a change on the source list
        ''' property itself. That runs its rules and marks the object changed, but OnPropertyChanged
        ''' does not clear the list for this property name.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If TypeOf e.ChildObject Is CustomerSourceDetailList OrElse TypeOf e.ChildObject Is CustomerSourceDetail Then
                PropertyHasChanged(_SourceListProperty.Name)
            End If
        End Sub

#Region "CTS"

        ''' <summary>
        ''' A currency id goes into the source query only when GroupId is being changed. In that
        ''' case the value, which must be a boxed Integer for DirectCast, is looked up as a customer
        ''' group, and the group's currency id is used. For every other field the query receives 0.
        ''' </summary>
        Public Overrides Sub BuildSourceList()
            Dim currencyId As Integer = 0
            If PropertyToChange.Equals("GroupId") Then
                currencyId = DirectCast(GetProperty(Of Object)(_ValueToChangeProperty), Integer)
                Dim currencyDetailInfo As CustomerGroupDetailInfo = CustomerGroupDetailInfo.GetObject(currencyId)
                currencyId = currencyDetailInfo.Currency.Id
            End If
            ' Setting the list through SetProperty uses the source list's own name, so
            ' OnPropertyChanged keeps the new list instead of clearing it.
            SetProperty(Of Csla.Core.IExtendedBindingList)(_SourceListProperty, CustomerSourceDetailList.GetList(PropertyToChange, CustomerGroupsFilter, IndustriesFilter, TerritoriesFilter, SortCodesFilter, PriceScalesFilter, AccountingMethodsFilter, TradingTermsFilter, TaxStatusFilter, AnalysisCodesFilter, SalesRepresentativesFilter, currencyId))
        End Sub


#End Region

        Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
            Get
                Return "Customer Mass Update Wizard"
            End Get
        End Property

        ''' <summary>
        ''' Every instance returns the same Id of 1, so instances of this wizard cannot be told
        ''' apart through this interface.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
            Get
                Return 1
            End Get
        End Property

    End Class

End Namespace
