' Supplier mass update wizard: the user picks one supplier field (PropertyToChange) and a new
' value (ValueToChange), narrows the suppliers with string filters, then builds a source list of
' the suppliers to update. DataPortal_Create loads the field list and the filter list from the two
' detail lists, picks the first field, and seeds the filters. Validation rules then guard the
' value and the filters. OnPropertyChanged resets the value whenever the field changes and clears
' the source list whenever any other property changes, so BuildSourceList must run again after
' each edit. The four name overrides point the base class at the supplier table and its key and
' audit columns.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.MassUpdate

Namespace Creditors.MassUpdate

  <Serializable()>
  Public Class SupplierMassUpdateWizard
    Inherits MassUpdateWizardBase(Of SupplierMassUpdateWizard)
    Implements ILockableObject

#Region " Business Methods "

    ''' <summary>
    ''' Each filter property holds, as a string, the selection from the editor named for it in
    ''' SupplierFilterDetailList. BuildSourceList passes all of them unchanged to
    ''' SupplierSourceDetailList.GetList.
    ''' </summary>
    Private Shared ReadOnly _SortCodeFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodeFilter)

    Public Property SortCodeFilter() As String
      Get
        Return GetProperty(_SortCodeFilterProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_SortCodeFilterProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _AccountingMethodsFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountingMethodsFilter)

    Public Property AccountingMethodsFilter() As String
      Get
        Return GetProperty(_AccountingMethodsFilterProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_AccountingMethodsFilterProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _TradingTermsFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingTermsFilter)

    Public Property TradingTermsFilter() As String
      Get
        Return GetProperty(_TradingTermsFilterProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_TradingTermsFilterProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _WithholdingTaxMethodsFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.WithholdingTaxMethodsFilter)

    Public Property WithholdingTaxMethodsFilter() As String
      Get
        Return GetProperty(_WithholdingTaxMethodsFilterProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_WithholdingTaxMethodsFilterProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _GroupIdFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.GroupIdFilter)
    Public Property GroupIdFilter() As String
      Get
        Return GetProperty(_GroupIdFilterProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_GroupIdFilterProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _AnalysisCodesFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodesFilter)
    Public Property AnalysisCodesFilter() As String
      Get
        Return GetProperty(_AnalysisCodesFilterProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_AnalysisCodesFilterProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _TaxStatusFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxStatusFilter)
    Public Property TaxStatusFilter() As String
      Get
        Return GetProperty(_TaxStatusFilterProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_TaxStatusFilterProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Key column of TableName; it must name a column of [cr].[Supplier].
    ''' </summary>
    Public Overrides ReadOnly Property IdFieldName() As String
      Get
        Return "SupplierId"
      End Get
    End Property

    Public Overrides ReadOnly Property LastModifiedByFieldName() As String
      Get
        Return "LastModifiedBy"
      End Get
    End Property

    Public Overrides ReadOnly Property LastModifiedOnFieldName() As String
      Get
        Return "LastModifiedOn"
      End Get
    End Property

    Public Overrides ReadOnly Property TableName() As String
      Get
        Return "[cr].[Supplier]"
      End Get
    End Property

    ''' <summary>
    ''' Every rule on ValueToChange reads PropertyToChange, and each rule acts only for the fields
    ''' it names.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

      MyBase.AddBusinessRules()

      ValidationRules.AddRule(AddressOf Required, _ValueToChangeProperty)
      ' For the three optional lookups, a "0" selection is turned into Nothing. Required already
      ' exempts those fields, so the empty value passes.
      ValidationRules.AddRule(AddressOf ConvertZeroToNull, _ValueToChangeProperty)
      ValidationRules.AddRule(AddressOf CheckCreditLimit, _ValueToChangeProperty)
      ValidationRules.AddRule(AddressOf CheckPercentageRange, _ValueToChangeProperty)
      ValidationRules.AddRule(AddressOf CheckStringLength, _ValueToChangeProperty)

      ' Choosing another field reruns the ValueToChange rules, because which checks apply depends
      ' on the field.
      ValidationRules.AddDependentProperty(_PropertyToChangeProperty, _ValueToChangeProperty)

      ' One shared rule serves all six filters; it reads the property by name from e.PropertyName.
      ValidationRules.AddRule(AddressOf ValidFilter, _SortCodeFilterProperty)
      ValidationRules.AddRule(AddressOf ValidFilter, _AccountingMethodsFilterProperty)
      ValidationRules.AddRule(AddressOf ValidFilter, _TradingTermsFilterProperty)
      ValidationRules.AddRule(AddressOf ValidFilter, _WithholdingTaxMethodsFilterProperty)
      ValidationRules.AddRule(AddressOf ValidFilter, _AnalysisCodesFilterProperty)
      ValidationRules.AddRule(AddressOf ValidFilter, _TaxStatusFilterProperty)

      ValidationRules.AddRule(AddressOf ValidSourceList, _SourceListProperty)

    End Sub

    Private Shared Function CheckCreditLimit(ByVal target As SupplierMassUpdateWizard, ByVal e As RuleArgs) As Boolean

      ' The bounds are inclusive and the value is parsed as text. For example, "250000" passes,
      ' while "-5" and "abc" fail. Nothing becomes "" through Convert.ToString, so it fails too.
      If target.PropertyToChange.Equals("CreditLimit") Then
        Dim value As Double
        If Not Double.TryParse(Convert.ToString(target.ValueToChange), value) OrElse value < 0 OrElse value > 100000000 Then
          e.Description = String.Format("The field {0} must be between {1} and {2}.", target.PropertyToChange.ToFriendlyName, "0", "100000000")
          Return False
        End If
      End If

      Return True

    End Function

    ''' <summary>
    ''' Always returns True, so this rule never blocks. It only normalizes the value. Because it
    ''' compares ToString against "0", a boxed Integer 0 matches as well as the string "0".
    ''' </summary>
    Private Shared Function ConvertZeroToNull(ByVal target As SupplierMassUpdateWizard, ByVal e As RuleArgs) As Boolean

      If (target.PropertyToChange.Equals("SortCodeId") OrElse target.PropertyToChange.Equals("AnalysisCodeId") OrElse target.PropertyToChange.Equals("PurchaseLocationId")) AndAlso Not target.ValueToChange Is Nothing Then
        If target.ValueToChange.ToString.Equals("0") Then
          target.ValueToChange = Nothing
        End If
      End If


      Return True

    End Function

    ''' <summary>
    ''' PromptPaymentText and the three optional lookups may be empty. Every other field fails on
    ''' Nothing or "", and on "0" unless it is one of the three numbers whose range checks accept 0.
    ''' A False check box gives "False" and passes.
    ''' </summary>
    Private Shared Function Required(ByVal target As SupplierMassUpdateWizard, ByVal e As RuleArgs) As Boolean

      If target.PropertyToChange.Equals("PromptPaymentText") OrElse target.PropertyToChange.Equals("SortCodeId") OrElse target.PropertyToChange.Equals("AnalysisCodeId") OrElse target.PropertyToChange.Equals("PurchaseLocationId") Then
        Return True
      End If

      ' After a switch to CreditLimit, OnPropertyChanged stores the Integer 0, whose ToString is
      ' "0". Without the exemption for the three range-checked numbers, that starting value would
      ' fail here.
      If target.ValueToChange Is Nothing OrElse String.IsNullOrEmpty(target.ValueToChange.ToString()) OrElse (target.ValueToChange.ToString.Equals("0") AndAlso Not (target.PropertyToChange.Equals("CreditLimit") OrElse target.PropertyToChange.Equals("PromptPaymentDiscount") OrElse target.PropertyToChange.Equals("WithholdingRate"))) Then
        e.Description = String.Format("The {0} field is required.", target.PropertyToChange.ToFriendlyName)
        Return False
      End If

      Return True

    End Function

    Private Shared Function CheckPercentageRange(ByVal target As SupplierMassUpdateWizard, ByVal e As RuleArgs) As Boolean

      ' The bounds are inclusive, 0 to 100, parsed as Decimal. For example, "12.5" passes and
      ' "100.01" fails. Nothing becomes "" and fails.
      If target.PropertyToChange.Equals("PromptPaymentDiscount") OrElse target.PropertyToChange.Equals("WithholdingRate") Then
        Dim value As Decimal
        If Not Decimal.TryParse(Convert.ToString(target.ValueToChange), value) OrElse Not (value >= 0 AndAlso value <= 100) Then
          e.Description = String.Format("The field {0} must be between {1} and {2}.", target.PropertyToChange.ToFriendlyName, "0", "100")
          Return False
        End If
      End If

      Return True

    End Function

    Private Shared Function CheckStringLength(ByVal target As SupplierMassUpdateWizard, ByVal e As RuleArgs) As Boolean

      ' Nothing is allowed, matching Required's exemption for this field. A 51-character value
      ' fails.
      If target.PropertyToChange.Equals("PromptPaymentText") Then
        If Not target.ValueToChange Is Nothing AndAlso target.ValueToChange.ToString.Length > 50 Then
          e.Description = String.Format("The field {0} cannot exceed 50 characters", target.PropertyToChange.ToFriendlyName)
          Return False
        End If
      End If

      Return True

    End Function

    Private Shared Function ValidFilter(ByVal target As SupplierMassUpdateWizard, ByVal e As RuleArgs) As Boolean
      ' CallByName reads whichever filter property triggered the rule, so an empty string fails
      ' any of the filters.
      If String.IsNullOrEmpty(Csla.Utilities.CallByName(target, e.PropertyName, Csla.CallType.Get, Nothing).ToString()) Then
        e.Description = "At least 1 item must be selected."
        Return False
      Else
        Return True
      End If
    End Function

    ''' <summary>
    ''' Private, so instances come only through the data portal's create path.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' LoadProperty sets the starting values directly, without the SetProperty path, so
    ''' OnPropertyChanged does not reset the value or clear the source list during setup.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()

      Dim propertyList As SupplierPropertyDetailList = SupplierPropertyDetailList.GetList
      LoadPropertyConvert(Of IExtendedBindingList, SupplierPropertyDetailList)(_PropertyToChangeListProperty, propertyList)
      ' Item 0 is "GroupId" in SupplierPropertyDetailList, so the wizard opens on Group with no
      ' value.
      LoadProperty(_PropertyToChangeProperty, propertyList.Item(0).FieldName)
      LoadProperty(_ValueToChangeProperty, Nothing)
      LoadProperty(Of IExtendedBindingList)(_FilterListProperty, SupplierFilterDetailList.GetList)
      LoadProperty(_SourceListProperty, DirectCast(Nothing, IExtendedBindingList))

      ' These six filters start as "-2". GroupIdFilter is not seeded here.
      LoadProperty(_SortCodeFilterProperty, "-2")
      LoadProperty(_AccountingMethodsFilterProperty, "-2")
      LoadProperty(_TradingTermsFilterProperty, "-2")
      LoadProperty(_WithholdingTaxMethodsFilterProperty, "-2")
      LoadProperty(_AnalysisCodesFilterProperty, "-2")
      LoadProperty(_TaxStatusFilterProperty, "-2")

      MyBase.DataPortal_Create()

    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)

      MyBase.OnPropertyChanged(propertyName)

      ' The three fields whose range checks accept 0 start at 0. Every other field starts empty,
      ' so Required flags it until the user enters a value.
      If propertyName = _PropertyToChangeProperty.Name Then
        If ReadProperty(_PropertyToChangeProperty).Equals("CreditLimit") OrElse ReadProperty(_PropertyToChangeProperty).Equals("PromptPaymentDiscount") OrElse ReadProperty(_PropertyToChangeProperty).Equals("WithholdingRate") Then
          SetProperty(_ValueToChangeProperty, 0)
        Else
          SetProperty(_ValueToChangeProperty, Nothing)
        End If
      End If

      ' Any edit other than to the source list itself drops the built list, so it cannot go stale.
      ' Skipping SourceList keeps the list BuildSourceList just stored, and stops the Nothing
      ' assignment below from running this handler again.
      If Not propertyName.Equals(_SourceListProperty.Name) Then
        SetProperty(Of IExtendedBindingList)(_SourceListProperty, Nothing)
      End If

    End Sub

    Protected Overrides Sub OnChildChanged(ByVal e As ChildChangedEventArgs)

      MyBase.OnChildChanged(e)

      ' Edits inside the source list or its items are raised as a SourceList change. Its rules
      ' rerun, and the check above stops the list from being cleared.
      If TypeOf e.ChildObject Is SupplierSourceDetailList OrElse TypeOf e.ChildObject Is SupplierSourceDetail Then
        PropertyHasChanged(_SourceListProperty.Name)
      End If

    End Sub

    Public Overrides Sub BuildSourceList()

      Dim criteria As Object = Nothing
      ' For GroupId, the criteria is the chosen group's currency id, not the group id. For
      ' example, group 7 whose currency has id 3 gives 3. DirectCast needs ValueToChange to hold a
      ' boxed Integer here, or a Boolean for IsActive, or it throws InvalidCastException. Every
      ' other field leaves criteria as Nothing.
      If PropertyToChange.Equals("GroupId") Then
        criteria = DirectCast(GetProperty(_ValueToChangeProperty), Integer)
        criteria = SupplierGroupDetailInfo.GetObject(Convert.ToInt32(criteria)).Currency.Id
      ElseIf PropertyToChange.Equals("IsActive") Then
        criteria = DirectCast(GetProperty(_ValueToChangeProperty), Boolean)
      End If

      ' SetProperty stores the new list. OnPropertyChanged then keeps it, because the change is to
      ' SourceList itself.
      SetProperty(_SourceListProperty, SupplierSourceDetailList.GetList(PropertyToChange, GroupIdFilter, SortCodeFilter, AccountingMethodsFilter, TradingTermsFilter, WithholdingTaxMethodsFilter, AnalysisCodesFilter, TaxStatusFilter, criteria))
    End Sub

#End Region

#Region " ILockableObject "

    Private ReadOnly Property LockableObjectDescription() As String Implements ILockableObject.Description
      Get
        Return "Supplier Mass Update Wizard"
      End Get
    End Property

    ''' <summary>
    ''' Every instance returns 1, so all wizard instances present the same identity through
    ''' ILockableObject.
    ''' </summary>
    Private ReadOnly Property LockableObjectId() As Integer Implements ILockableObject.Id
      Get
        Return 1
      End Get
    End Property

#End Region

  End Class

End Namespace
