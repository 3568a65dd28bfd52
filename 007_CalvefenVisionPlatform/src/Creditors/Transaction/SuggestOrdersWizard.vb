' Holds the settings for one run of a purchase-order suggestion wizard and produces the matching
' result list. The settings are dates, text filters, project and analysis codes, and option flags.
' GetObject goes through the CSLA data portal to DataPortal_Create, which seeds the defaults.
' After that, business rules keep the history window, its day count and the forward order-entry
' date in line with TransactionDate, and CanWriteProperty locks fields according to the option
' flags and the cached defaults. BuildSuggestOrdersWizardList passes the whole object to
' SuggestOrdersWizardInfoList.GetList and keeps the result in SourceList. Any later change to
' another property discards that result, so the list must be rebuilt after the last edit.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.General
Imports Calvefen.Vision.Platform.Extensions
Imports System.Security
Imports Csla

Namespace Creditors.Transaction
<Serializable()> _
Public Class SuggestOrdersWizard
    Inherits CalvefenGeneralBusinessBase(Of SuggestOrdersWizard)
    Implements ILockableObject


#Region " Properties "
    ''' <summary>
    ''' Id has only a getter, and no code in this class loads it. ILockableObject_Id hands it on
    ''' unchanged.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
   RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' TransactionDate is the anchor for the other dates. Changing it runs
    ''' UpdateTransactionDateRelatedProperties, which rewrites the history start and end dates, the
    ''' day count and the forward date. The dependent-property links in AddBusinessRules then
    ''' recheck each of those.
    ''' </summary>
    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = _
    RegisterProperty(Of Date)(Function(c) c.TransactionDate)
    <Required()> _
    Public Property TransactionDate() As Date
        Get
            Return GetProperty(_TransactionDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_TransactionDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' When purchase orders are auto-numbered, this property cannot be written. It then holds the
    ''' text set in DataPortal_Create, and ValidTransactionNumber skips it.
    ''' </summary>
    Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = _
    RegisterProperty(Of String)(Function(c) c.TransactionNumber)
    <Required()> _
    <StringLength(25)> _
    Public Property TransactionNumber() As String
        Get
            Return GetProperty(_TransactionNumberProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_TransactionNumberProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = _
    RegisterProperty(Of String)(Function(c) c.Reference)
    <StringLength(25)> _
    Public Property Reference() As String
        Get
            Return GetProperty(_ReferenceProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_ReferenceProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Date) = _
   RegisterProperty(Of Date)(Function(c) c.DeliveryDate)
    <Required()> _
    Public Property DeliveryDate() As Date
        Get
            Return GetProperty(_DeliveryDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_DeliveryDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Like the other filter strings below, this is seeded with "-2" in DataPortal_Create. It
    ''' reaches the result list only through the object passed to
    ''' SuggestOrdersWizardInfoList.GetList.
    ''' </summary>
    Private Shared ReadOnly _SuppliersProperty As PropertyInfo(Of String) = _
RegisterProperty(Of String)(Function(c) c.Suppliers)
    <Required()> _
    Public Property Suppliers() As String
        Get
            Return GetProperty(_SuppliersProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SuppliersProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SupplierGroupsProperty As PropertyInfo(Of String) = _
RegisterProperty(Of String)(Function(c) c.SupplierGroups)
    <Required()> _
    Public Property SupplierGroups() As String
        Get
            Return GetProperty(_SupplierGroupsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SupplierGroupsProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SupplierSortCodesProperty As PropertyInfo(Of String) = _
  RegisterProperty(Of String)(Function(c) c.SupplierSortCodes)
    <Required()> _
    Public Property SupplierSortCodes() As String
        Get
            Return GetProperty(_SupplierSortCodesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SupplierSortCodesProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of String) = _
  RegisterProperty(Of String)(Function(c) c.Products)
    <Required()> _
    Public Property Products() As String
        Get
            Return GetProperty(_ProductsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_ProductsProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ProductGroupsProperty As PropertyInfo(Of String) = _
  RegisterProperty(Of String)(Function(c) c.ProductGroups)
    <Required()> _
    Public Property ProductGroups() As String
        Get
            Return GetProperty(_ProductGroupsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_ProductGroupsProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ProductSortCodesProperty As PropertyInfo(Of String) = _
  RegisterProperty(Of String)(Function(c) c.ProductSortCodes)
    <Required()> _
    Public Property ProductSortCodes() As String
        Get
            Return GetProperty(_ProductSortCodesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_ProductSortCodesProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of String) = _
  RegisterProperty(Of String)(Function(c) c.Locations)
    <Required()> _
    Public Property Locations() As String
        Get
            Return GetProperty(_LocationsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_LocationsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Project can be written only when the cached default ProjectLevel is not None. It is made
    ''' mandatory by IsRequired when the creditor defaults force a project.
    ''' </summary>
    Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = _
     RegisterProperty(Of Integer)(Function(c) c.Project)
    Public Property Project() As Integer
        Get
            Return GetProperty(_ProjectProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_ProjectProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' AnalysisCode follows the same pattern as Project. It uses AnalysisCodeLevel for writability
    ''' and ForceAnalysisCode for the required check.
    ''' </summary>
    Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
    Public Property AnalysisCode() As Integer
        Get
            Return GetProperty(_AnalysisCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_AnalysisCodeProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _OneOrderPerLocationProperty As PropertyInfo(Of Boolean) = _
    RegisterProperty(Of Boolean)(Function(c) c.OneOrderPerLocation)
    Public Property OneOrderPerLocation() As Boolean
        Get
            Return GetProperty(_OneOrderPerLocationProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_OneOrderPerLocationProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' UseTransactionHistory switches the history rules on and off and, through CanWriteProperty,
    ''' makes the three history fields writable or locked. It is a dependency of all three fields,
    ''' so toggling it rechecks their rules.
    ''' </summary>
    Private Shared ReadOnly _UseTransactionHistoryProperty As PropertyInfo(Of Boolean) = _
    RegisterProperty(Of Boolean)(Function(c) c.UseTransactionHistory)
    Public Property UseTransactionHistory() As Boolean
        Get
            Return GetProperty(_UseTransactionHistoryProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_UseTransactionHistoryProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _TransactionHistoryStartDateProperty As PropertyInfo(Of Date) = _
    RegisterProperty(Of Date)(Function(c) c.TransactionHistoryStartDate)
    Public Property TransactionHistoryStartDate() As Date
        Get
            Return GetProperty(_TransactionHistoryStartDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_TransactionHistoryStartDateProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _TransactionHistoryEndDateProperty As PropertyInfo(Of Date) = _
    RegisterProperty(Of Date)(Function(c) c.TransactionHistoryEndDate)
    Public Property TransactionHistoryEndDate() As Date
        Get
            Return GetProperty(_TransactionHistoryEndDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_TransactionHistoryEndDateProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The day count is normally derived as the whole-day span between the history start and end
    ''' dates. Any change to either date recomputes it, which replaces a value typed in by hand.
    ''' </summary>
    Private Shared ReadOnly _TransactionHistoryFrequencyInDaysProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.TransactionHistoryFrequencyInDays)
    Public Property TransactionHistoryFrequencyInDays() As Integer
        Get
            Return GetProperty(_TransactionHistoryFrequencyInDaysProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TransactionHistoryFrequencyInDaysProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' UseOrderEntry controls whether OrderEntryForwardDate is writable and whether
    ''' ValidForwardOrderEntryDate reports an error.
    ''' </summary>
    Private Shared ReadOnly _UseOrderEntryProperty As PropertyInfo(Of Boolean) = _
   RegisterProperty(Of Boolean)(Function(c) c.UseOrderEntry)
    Public Property UseOrderEntry() As Boolean
        Get
            Return GetProperty(_UseOrderEntryProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_UseOrderEntryProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _OrderEntryForwardDateProperty As PropertyInfo(Of Date) = _
   RegisterProperty(Of Date)(Function(c) c.OrderEntryForwardDate)
    Public Property OrderEntryForwardDate() As Date
        Get
            Return GetProperty(_OrderEntryForwardDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_OrderEntryForwardDateProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _ShowAllSupplierProductsProperty As PropertyInfo(Of Boolean) = _
RegisterProperty(Of Boolean)(Function(c) c.ShowAllSupplierProducts)
    Public Property ShowAllSupplierProducts() As Boolean
        Get
            Return GetProperty(_ShowAllSupplierProductsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ShowAllSupplierProductsProperty, value)
        End Set
    End Property
    Private Shared ReadOnly _ShowHighestPrioritySuppliersProperty As PropertyInfo(Of Boolean) = _
RegisterProperty(Of Boolean)(Function(c) c.ShowHighestPrioritySuppliers)
    Public Property ShowHighestPrioritySuppliers() As Boolean
        Get
            Return GetProperty(_ShowHighestPrioritySuppliersProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ShowHighestPrioritySuppliersProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' SourceList holds the last built result. OnPropertyChanged sets it back to Nothing whenever
    ''' any other property changes, so a non-empty value always reflects the current settings.
    ''' </summary>
    Private Shared ReadOnly _SourceListProperty As PropertyInfo(Of SuggestOrdersWizardInfoList) = _
    RegisterProperty(Of SuggestOrdersWizardInfoList)(Function(c) c.SourceList)
    Public ReadOnly Property SourceList() As SuggestOrdersWizardInfoList
        Get
            Return GetProperty(_SourceListProperty)
        End Get
    End Property
#End Region



#Region "Factory Methods"
    ''' <summary>
    ''' Returning False here marks a property read-only before the base class gets its say. When
    ''' none of the conditions apply, the answer comes from MyBase.CanWriteProperty.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        If propertyName.Equals(_TransactionNumberProperty.Name) Then
            ' With auto-numbering for PurchaseOrder, the number is not entered by the user.
            ' Locking it here also makes ValidTransactionNumber skip its check.
            If TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseOrder)) Then
                Return False
            End If
        End If
        If propertyName.Equals(_AnalysisCodeProperty.Name) Then
            ' Analysis code and project are locked when the defaults set their level to none.
            If DefaultInfo.GetCachedObject.AnalysisCodeLevel = Core.Enumerations.TransactionLevelMethod.None Then
                Return False
            End If
        ElseIf propertyName.Equals(_ProjectProperty.Name) Then
            If DefaultInfo.GetCachedObject.ProjectLevel = Core.Enumerations.TransactionLevelMethod.None Then
                Return False
            End If
        End If

        ' Turning the option off only locks these fields. Their current values stay as they are.
        If Not UseTransactionHistory Then
            If propertyName.Equals(_TransactionHistoryStartDateProperty.Name) OrElse _
                        propertyName.Equals(_TransactionHistoryEndDateProperty.Name) OrElse _
                        propertyName.Equals(_TransactionHistoryFrequencyInDaysProperty.Name) Then
                Return False
            End If
        End If

        If Not UseOrderEntry Then
            If propertyName.Equals(_OrderEntryForwardDateProperty.Name) Then
                Return False
            End If
        End If

        Return MyBase.CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' Clearing SourceList through SetProperty raises this method again for SourceList itself. The
    ''' name check stops that second call from clearing the list once more, and it also lets
    ''' BuildSuggestOrdersWizardList store its result without having it wiped.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(propertyName As String)
        MyBase.OnPropertyChanged(propertyName)
        If Not propertyName.Equals(_SourceListProperty.Name) Then
            SetProperty(_SourceListProperty, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' An edit inside the list or one of its items becomes a change notification for SourceList.
    ''' Because of the name check in OnPropertyChanged, that notification marks the object changed
    ''' without discarding the list.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
        MyBase.OnChildChanged(e)
        If TypeOf e.ChildObject Is SuggestOrdersWizardInfoList OrElse TypeOf e.ChildObject Is SuggestOrdersWizardInfo Then
            PropertyHasChanged(_SourceListProperty.Name)
        End If
    End Sub

    ''' <summary>
    ''' The rules below come in two kinds. Some only validate. The Update rules always return True
    ''' and exist for their side effect of rewriting derived values. The dependent-property links
    ''' make the derived fields revalidate when the value they depend on changes.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ValidationRules.AddRule(Of SuggestOrdersWizard)(AddressOf CommonRules.ValidTransactionDate, _TransactionDateProperty)
        ValidationRules.AddRule(Of SuggestOrdersWizard)(AddressOf CommonRules.ValidTurnoverYear, _TransactionDateProperty)
        ValidationRules.AddRule(Of SuggestOrdersWizard)(AddressOf UpdateTransactionDateRelatedProperties, _TransactionDateProperty)
        ' The last argument gives this rule priority 1, so it runs after any priority-0 rules
        ' registered for TransactionNumber.
        ValidationRules.AddRule(Of SuggestOrdersWizard)(AddressOf ValidTransactionNumber, _TransactionNumberProperty, 1)
        ValidationRules.AddRule(Of SuggestOrdersWizard)(AddressOf IsRequired, _ProjectProperty)
        ValidationRules.AddRule(Of SuggestOrdersWizard)(AddressOf IsRequired, _AnalysisCodeProperty)
        ValidationRules.AddRule(Of SuggestOrdersWizard)(AddressOf ValidTransactionFrequency, _TransactionHistoryFrequencyInDaysProperty)
        ' Adding a dependency from UseTransactionHistory means that switching the flag reruns the
        ' frequency check. Turning history on with a zero day count therefore shows the error
        ' straight away.
        ValidationRules.AddDependentProperty(_UseTransactionHistoryProperty, _TransactionHistoryFrequencyInDaysProperty)

        '' Updates value for the transaction history frequency property every time either 
        '' the start or end history date changes.

        ValidationRules.AddRule(Of SuggestOrdersWizard)(AddressOf UpdateTransactionHistoryDateRelatedProperties, _TransactionHistoryStartDateProperty)
        '' These properties have to be defined separatedly (they can be easily bypassed) to 
        '' prevent this rule from firing an update of the properties.
        ValidationRules.AddRule(Of SuggestOrdersWizard)(AddressOf ValidTransactionHistoryDates, _TransactionHistoryStartDateProperty)
        ' For each history date, the Update rule is registered before the validity rule. The day
        ' count is therefore recomputed before the date itself is judged.
        ValidationRules.AddDependentProperty(_UseTransactionHistoryProperty, _TransactionHistoryStartDateProperty)

        ValidationRules.AddRule(Of SuggestOrdersWizard)(AddressOf UpdateTransactionHistoryDateRelatedProperties, _TransactionHistoryEndDateProperty)
        ValidationRules.AddRule(Of SuggestOrdersWizard)(AddressOf ValidTransactionHistoryDates, _TransactionHistoryEndDateProperty)
        ValidationRules.AddDependentProperty(_UseTransactionHistoryProperty, _TransactionHistoryEndDateProperty)

        ValidationRules.AddRule(Of SuggestOrdersWizard)(AddressOf ValidForwardOrderEntryDate, _OrderEntryForwardDateProperty)
        ValidationRules.AddDependentProperty(_UseOrderEntryProperty, _OrderEntryForwardDateProperty)

        ' UpdateTransactionDateRelatedProperties writes these four fields under
        ' BypassPropertyChecks, which skips their own rules. These links rerun them after a
        ' TransactionDate change, so their errors reflect the new window.
        ValidationRules.AddDependentProperty(_TransactionDateProperty, _TransactionHistoryStartDateProperty)
        ValidationRules.AddDependentProperty(_TransactionDateProperty, _TransactionHistoryEndDateProperty)
        ValidationRules.AddDependentProperty(_TransactionDateProperty, _TransactionHistoryFrequencyInDaysProperty)
        ValidationRules.AddDependentProperty(_TransactionDateProperty, _OrderEntryForwardDateProperty)
    End Sub


    ''' <summary>
    ''' The forward date must be strictly later than TransactionDate. The default of TransactionDate
    ''' plus one month and one day passes. A forward date equal to TransactionDate fails.
    ''' </summary>
    Private Shared Function ValidForwardOrderEntryDate(target As SuggestOrdersWizard, e As Csla.Validation.RuleArgs) As Boolean
        If target.UseOrderEntry AndAlso target.OrderEntryForwardDate <= target.TransactionDate Then
            e.Description = "The order entry forward date cannot be less than or equal to the transaction date."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The check applies only when history is used. If the start and end dates are the same, the
    ''' derived count is 0 and this rule fails.
    ''' </summary>
    Private Shared Function ValidTransactionFrequency(target As SuggestOrdersWizard, e As Csla.Validation.RuleArgs) As Boolean
        If target.UseTransactionHistory AndAlso target.TransactionHistoryFrequencyInDays <= 0 Then
            e.Description = "The order frequency must be greater than zero."
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only the date named in e.PropertyName is judged, and the first failing condition sets the
    ''' message. Both dates must be earlier than TransactionDate, with start on or before end. Equal
    ''' start and end dates pass here, but the zero day count then fails ValidTransactionFrequency.
    ''' </summary>
    Private Shared Function ValidTransactionHistoryDates(target As SuggestOrdersWizard, e As Csla.Validation.RuleArgs) As Boolean
        If target.UseTransactionHistory Then
            If e.PropertyName.Equals(_TransactionHistoryEndDateProperty.Name) Then
                If target.TransactionHistoryEndDate >= target.TransactionDate Then
                    e.Description = "The transaction history end date cannot be greater than or equal to the transaction date."
                    Return False
                End If
                If target.TransactionHistoryEndDate < target.TransactionHistoryStartDate Then
                    e.Description = "The transaction history end date cannot be less than the transaction history start date."
                    Return False
                End If
            End If

            If e.PropertyName.Equals(_TransactionHistoryStartDateProperty.Name) Then
                If target.TransactionHistoryStartDate >= target.TransactionDate Then
                    e.Description = "The transaction history start date cannot be greater than or equal to the transaction date."
                    Return False
                End If

                If target.TransactionHistoryStartDate > target.TransactionHistoryEndDate Then
                    e.Description = "The transaction history start date cannot be greater than the transaction history end date."
                    Return False
                End If

            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' The count is the difference between the two dates with their time parts removed, so it is a
    ''' whole number of days. It is negative when end is before start. Setting it under
    ''' BypassPropertyChecks does not start its own rules, which is why CheckRules is called
    ''' explicitly afterwards to revalidate the new value.
    ''' </summary>
    Private Shared Function UpdateTransactionHistoryDateRelatedProperties(target As SuggestOrdersWizard, e As Csla.Validation.RuleArgs) As Boolean
        Using target.BypassPropertyChecks
            With target
                .TransactionHistoryFrequencyInDays = Convert.ToInt32((.TransactionHistoryEndDate.Date - .TransactionHistoryStartDate.Date).TotalDays)
            End With
        End Using
        target.ValidationRules.CheckRules(_TransactionHistoryFrequencyInDaysProperty.Name)
        Return True
    End Function

    ''' <summary>
    ''' Updated the transaction history related properties.
    ''' </summary>
    ''' <param name="target"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function UpdateTransactionDateRelatedProperties(target As SuggestOrdersWizard, e As Csla.Validation.RuleArgs) As Boolean
        ''NOT well the start and end dates of the date range
        ''that we should base calculations on.
        Using target.BypassPropertyChecks
            With target
                ' The default window is the three months before TransactionDate, shifted back one
                ' day so that it ends the day before TransactionDate. For a window made of 31-,
                ' 30- and 31-day months, the count below works out as 92.
                .TransactionHistoryStartDate = .TransactionDate.AddMonths(-3).AddDays(-1)
                .TransactionHistoryEndDate = .TransactionDate.AddDays(-1)
                .TransactionHistoryFrequencyInDays = Convert.ToInt32((.TransactionHistoryEndDate.Date - .TransactionHistoryStartDate.Date).TotalDays)
                ' The forward date is one month and one day after TransactionDate, which keeps
                ' ValidForwardOrderEntryDate satisfied by default.
                .OrderEntryForwardDate = .TransactionDate.AddMonths(1).AddDays(1)
            End With
        End Using
        Return True
    End Function

    ''' <summary>
    ''' The check runs only when the number is writable. The auto-numbering placeholder set in
    ''' DataPortal_Create ends in a letter and would otherwise fail. Examples: "PO123" passes, while
    ''' "PO12A" and an empty or Nothing value fail.
    ''' </summary>
    Private Shared Function ValidTransactionNumber(target As SuggestOrdersWizard, e As Csla.Validation.RuleArgs) As Boolean
        If target.CanWriteProperty(e.PropertyName) Then
            If String.IsNullOrEmpty(target.TransactionNumber) OrElse _
                Not IsNumeric(target.TransactionNumber.Last.ToString) Then
                e.Description = "Last character must be numeric"
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' IsRequired reads the force flags from DefaultManager.GetManager.CR, while CanWriteProperty
    ''' reads levels from DefaultInfo.GetCachedObject. Properties other than Project and
    ''' AnalysisCode pass without a check.
    ''' </summary>
    Private Shared Function IsRequired(target As SuggestOrdersWizard, e As Csla.Validation.RuleArgs) As Boolean
        Dim defaultVal As DefaultInfo = DefaultManager.GetManager.CR

        Dim forceRequired As Boolean = False
        Dim propertyVal As Object = Nothing

        Select Case e.PropertyName
            Case _ProjectProperty.Name
                forceRequired = defaultVal.ForceProject
                propertyVal = target.Project
            Case _AnalysisCodeProperty.Name
                forceRequired = defaultVal.ForceAnalysisCode
                propertyVal = target.AnalysisCode
            Case Else
                Return True
        End Select

        ' The property's value is tested with RequiredAttribute only when the defaults force it.
        ' The message uses the friendly form of the property name.
        If forceRequired AndAlso Not (New RequiredAttribute).IsValid(propertyVal) Then
            e.Description = String.Format("{0} is required", e.PropertyName.ToFriendlyName)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' The private constructor means outside code can get an instance only through GetObject and
    ''' the data portal.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' GetObject checks access first. A user who fails CanAccess gets a SecurityException that
    ''' names the Edit action and this type.
    ''' </summary>
    Public Shared Function GetObject() As SuggestOrdersWizard
        If Not CanAccess() Then
            Throw New SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(SuggestOrdersWizard).Name))
        End If
        Return DataPortal.Create(Of SuggestOrdersWizard)()
    End Function

    Protected Overrides Sub DataPortal_Create()
        DefaultInfo.InvalidateCache(False)
        '' Set the date properties
        LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
        LoadProperty(_DeliveryDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
        ' When auto-numbering is on, the field shows placeholder text instead of a number.
        ' CanWriteProperty keeps it read-only in that case.
        LoadProperty(_TransactionNumberProperty, If(TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseOrder)), "Automatic Numbering", ""))
        LoadProperty(_SuppliersProperty, "-2")
        LoadProperty(_SupplierGroupsProperty, "-2")
        LoadProperty(_SupplierSortCodesProperty, "-2")
        LoadProperty(_ProductsProperty, "-2")
        LoadProperty(_ProductGroupsProperty, "-2")
        LoadProperty(_ProductSortCodesProperty, "-2")
        LoadProperty(_LocationsProperty, "-2")
        LoadProperty(_ReferenceProperty, String.Empty)
        LoadProperty(_OneOrderPerLocationProperty, False)
        ' Both options start switched on, so the history fields and the forward date are writable
        ' from the start.
        LoadProperty(_UseTransactionHistoryProperty, True)
        LoadProperty(_UseOrderEntryProperty, True)
        LoadProperty(_ShowAllSupplierProductsProperty, False)
        LoadProperty(_ShowHighestPrioritySuppliersProperty, False)
        ' The base create runs last, after every property has been loaded.
        MyBase.DataPortal_Create()
    End Sub

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' The list is built from the current state of this whole object. It is stored through
    ''' SetProperty, which OnPropertyChanged leaves alone, but any later edit to another property
    ''' clears it, so call this after the final change.
    ''' </summary>
    Public Sub BuildSuggestOrdersWizardList()
        SetProperty(_SourceListProperty, SuggestOrdersWizardInfoList.GetList(Me))
    End Sub
#End Region


#Region " ILockableObject "

    ''' <summary>
    ''' This fixed text is the description that ILockableObject exposes for this object.
    ''' </summary>
    Private ReadOnly Property ILockableObject_Description() As String Implements ILockableObject.Description
        Get
            Return "Suggest Orders Wizard"
        End Get
    End Property
    Private ReadOnly Property ILockableObject_Id() As Integer Implements ILockableObject.Id
        Get
            Return Id
        End Get
    End Property


#End Region

End Class
End Namespace
