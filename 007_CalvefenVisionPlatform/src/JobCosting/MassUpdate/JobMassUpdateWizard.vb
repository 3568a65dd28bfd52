' Adapts a generic mass-update wizard base to jobs. It names the [jc].[Job] table with its key and
' audit columns, and it holds seven filter strings that all start as "-2". It also registers
' validation rules for the chosen property, the new value and the filters. Choosing a different
' property resets the value, to 0 for the five markups and to Nothing otherwise. Every change
' except to SourceList itself clears SourceList, so BuildSourceList must be called again after
' filters or values change. Both ILockableObject members return constants, so each instance
' reports the same lock description and Id of 1.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Csla
Imports Csla.Validation
Namespace JobCosting.MassUpdate

    <Serializable()>
    Partial Public Class JobMassUpdateWizard
        Inherits Core.MassUpdate.MassUpdateWizardBase(Of JobMassUpdateWizard)
        Implements ILockableObject

        ''' <summary>
        ''' Each filter is a CSLA-registered property. ValidFilter reads and writes it by name
        ''' through e.PropertyName, so the name must stay in step with the public property.
        ''' </summary>
        Private Shared ReadOnly _JobGroupsFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobGroupsFilter)
        Public Property JobGroupsFilter() As String
            Get
                Return GetProperty(_JobGroupsFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_JobGroupsFilterProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodesFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodesFilter)
        Public Property SortCodesFilter() As String
            Get
                Return GetProperty(_SortCodesFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesFilterProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PrioritiesFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PrioritiesFilter)
        Public Property PrioritiesFilter() As String
            Get
                Return GetProperty(_PrioritiesFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_PrioritiesFilterProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StatusesFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StatusesFilter)
        Public Property StatusesFilter() As String
            Get
                Return GetProperty(_StatusesFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_StatusesFilterProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TaxCodesFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TaxCodesFilter)
        Public Property TaxCodesFilter() As String
            Get
                Return GetProperty(_TaxCodesFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TaxCodesFilterProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProjectFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectFilter)
        Public Property ProjectFilter() As String
            Get
                Return GetProperty(_ProjectFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ProjectFilterProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomerFilterProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerFilter)
        Public Property CustomerFilter() As String
            Get
                Return GetProperty(_CustomerFilterProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CustomerFilterProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' These four overrides give the base class the job table, its key column and its audit
        ''' column names.
        ''' </summary>
        Public Overrides ReadOnly Property IdFieldName As String
            Get
                Return "JobId"
            End Get
        End Property

        Public Overrides ReadOnly Property TableName As String
            Get
                Return "[jc].[Job]"
            End Get
        End Property

        Public Overrides ReadOnly Property LastModifiedOnFieldName As String
            Get
                Return "LastModifiedOn"
            End Get
        End Property

        Public Overrides ReadOnly Property LastModifiedByFieldName As String
            Get
                Return "LastModifiedBy"
            End Get
        End Property

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Required, ConvertZeroToNull and CheckMarkupRange all check ValueToChange. Each one
            ' decides, from PropertyToChange, whether it applies.
            ValidationRules.AddRule(Of JobMassUpdateWizard)(AddressOf Required, _ValueToChangeProperty, 10)

            ValidationRules.AddRule(Of JobMassUpdateWizard)(AddressOf ConvertZeroToNull, _ValueToChangeProperty, 10)

            ValidationRules.AddRule(Of JobMassUpdateWizard)(AddressOf CheckMarkupRange, _ValueToChangeProperty, 10)

            ' Changing PropertyToChange re-runs ValueToChange's rules, so a value that fit the old
            ' property is checked again against the new one.
            ValidationRules.AddDependentProperty(_PropertyToChangeProperty, _ValueToChangeProperty)

            'Filter Validation
            ValidationRules.AddRule(Of JobMassUpdateWizard)(AddressOf ValidFilter, _JobGroupsFilterProperty, 10)
            ' CustomerFilter and ProjectFilter get no ValidFilter rule here. They may be left
            ' empty, and BuildSourceList substitutes "-2" for them.
            ValidationRules.AddRule(Of JobMassUpdateWizard)(AddressOf ValidFilter, _PrioritiesFilterProperty, 10)
            ValidationRules.AddRule(Of JobMassUpdateWizard)(AddressOf ValidFilter, _SortCodesFilterProperty, 10)
            ValidationRules.AddRule(Of JobMassUpdateWizard)(AddressOf ValidFilter, _StatusesFilterProperty, 10)
            ValidationRules.AddRule(Of JobMassUpdateWizard)(AddressOf ValidFilter, _TaxCodesFilterProperty, 10)
            ValidationRules.AddRule(Of JobMassUpdateWizard)(AddressOf ValidSourceList, _SourceListProperty, 10)
        End Sub


        ''' <summary>
        ''' This rule applies only to the id-style lookup properties listed. A value that prints as
        ''' "0" is replaced with Nothing, so PropertyToChange "StatusId" with 0 becomes Nothing.
        ''' Other properties, and a value already Nothing, pass untouched. The rule always returns
        ''' True, so it never breaks.
        ''' </summary>
        Private Shared Function ConvertZeroToNull(ByVal target As JobMassUpdateWizard, e As Csla.Validation.RuleArgs) As Boolean
            If (Not target.PropertyToChange.Equals("AnalysisCodeId") AndAlso
                    Not target.PropertyToChange.Equals("SortCodeId") AndAlso
                    Not target.PropertyToChange.Equals("CustomerId") AndAlso
                    Not target.PropertyToChange.Equals("StatusId") AndAlso
                    Not target.PropertyToChange.Equals("ProjectId") AndAlso
                    Not target.PropertyToChange.Equals("TaxCodeId") AndAlso
                    Not target.PropertyToChange.Equals("JobInvoicingMethodId") AndAlso
                    Not target.PropertyToChange.Equals("RetentionPolicyId") AndAlso
                    Not target.PropertyToChange.Equals("SalesRepresentativeId") AndAlso
                    Not target.PropertyToChange.Equals("RetentionPolicyId") AndAlso
                    Not target.PropertyToChange.Equals("PriorityId")) OrElse
                    target.ValueToChange Is Nothing Then Return True

            If target.ValueToChange.ToString().Equals("0") Then target.ValueToChange = Nothing
            Return True

        End Function

        ''' <summary>
        ''' A value fails when it is Nothing, empty, or prints as "0". The markups take "0":
        ''' OnPropertyChanged loads 0 for them and their range check accepts it.
        ''' </summary>
        Private Shared Function Required(ByVal target As JobMassUpdateWizard, e As Csla.Validation.RuleArgs) As Boolean
            ' The lookup ids are exempt, so for them Nothing passes. This matches
            ' ConvertZeroToNull, which turns their 0 into Nothing.
            If target.PropertyToChange.Equals("AnalysisCodeId") OrElse
                    target.PropertyToChange.Equals("SortCodeId") OrElse
                    target.PropertyToChange.Equals("CustomerId") OrElse
                    target.PropertyToChange.Equals("StatusId") OrElse
                    target.PropertyToChange.Equals("ProjectId") OrElse
                    target.PropertyToChange.Equals("TaxCodeId") OrElse
                    target.PropertyToChange.Equals("JobInvoicingMethodId") OrElse
                    target.PropertyToChange.Equals("RetentionPolicyId") OrElse
                    target.PropertyToChange.Equals("SalesRepresentativeId") OrElse
                    target.PropertyToChange.Equals("RetentionPolicyId") OrElse
                    target.PropertyToChange.Equals("PriorityId") Then Return True

            ' For example, "Description" with an empty string fails, and any non-markup property
            ' holding 0 fails. "LabourMarkUp" with 0 passes here because of the EndsWith("MarkUp")
            ' test.
            If target.ValueToChange Is Nothing OrElse
        String.IsNullOrEmpty(target.ValueToChange.ToString()) OrElse
        (target.ValueToChange.ToString.Equals("0") AndAlso Not target.PropertyToChange.EndsWith("MarkUp")) Then
                e.Description = String.Format("The {0} field is required.", target.PropertyToChange.ToFriendlyName)
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Only the five markup properties are range-checked, and every other property passes.
        ''' </summary>
        Private Shared Function CheckMarkupRange(ByVal target As JobMassUpdateWizard, e As Csla.Validation.RuleArgs) As Boolean

            If target.PropertyToChange.Equals("LabourMarkUp") OrElse
                target.PropertyToChange.Equals("MaterialMarkUp") OrElse
                target.PropertyToChange.Equals("PurchaseMarkUp") OrElse
                target.PropertyToChange.Equals("SubContractMarkUp") OrElse
                target.PropertyToChange.Equals("EquipmentMarkUp") Then
                Dim markUpRange = New PositiveRangeAttribute()
                ' The message is set before the check runs, so it is already in place if IsValid
                ' returns False.
                e.Description = markUpRange.ErrorMessage
                Return markUpRange.IsValid(target.ValueToChange)
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' Reads the property named by the rule through CallByName, so one function serves every
        ''' filter it is registered on. An empty string fails with the selection message.
        ''' </summary>
        Private Shared Function ValidFilter(ByVal target As JobMassUpdateWizard, e As Csla.Validation.RuleArgs) As Boolean
            Dim input = Csla.Utilities.CallByName(target, e.PropertyName, Csla.CallType.Get, Nothing).ToString()

            ' An empty ProjectFilter is reset to "-2" and accepted rather than reported as broken.
            If e.PropertyName = _ProjectFilterProperty.Name AndAlso String.IsNullOrEmpty(input) Then
                Csla.Utilities.CallByName(target, e.PropertyName, Csla.CallType.Set, "-2")
                Return True
            End If

            If String.IsNullOrEmpty(input) Then
                e.Description = "At least 1 item must be selected."
                Return False
            End If

            Return True
        End Function

#Region "Constructor"

        Private Sub New()
            ' Require use of factory methods
        End Sub

#End Region

#Region "Data Access"

        ''' <summary>
        ''' LoadProperty sets the defaults without raising OnPropertyChanged, so these loads do not
        ''' clear SourceList or reset ValueToChange. The base create runs last.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()

            Dim documentList = JobPropertyDetailList.GetList()

            MyBase.LoadPropertyConvert(Of Csla.Core.IExtendedBindingList, JobPropertyDetailList)(_PropertyToChangeListProperty, documentList)
            ' The first property in JobPropertyDetailList becomes the default choice, so that list
            ' must not be empty here.
            MyBase.LoadProperty(Of String)(_PropertyToChangeProperty, documentList(0).FieldName)
            MyBase.LoadProperty(Of Object)(_ValueToChangeProperty, Nothing)
            MyBase.LoadProperty(Of Csla.Core.IExtendedBindingList)(_FilterListProperty, JobFilterDetailList.GetList())
            MyBase.LoadProperty(Of Csla.Core.IExtendedBindingList)(_SourceListProperty, Nothing)
            ' Each filter starts at "-2", the same value BuildSourceList uses for an empty Project
            ' or Customer filter.
            MyBase.LoadProperty(Of String)(_JobGroupsFilterProperty, "-2")
            MyBase.LoadProperty(Of String)(_PrioritiesFilterProperty, "-2")
            MyBase.LoadProperty(Of String)(_SortCodesFilterProperty, "-2")
            MyBase.LoadProperty(Of String)(_StatusesFilterProperty, "-2")
            MyBase.LoadProperty(Of String)(_TaxCodesFilterProperty, "-2")
            MyBase.LoadProperty(Of String)(_ProjectFilterProperty, "-2")
            MyBase.LoadProperty(Of String)(_CustomerFilterProperty, "-2")

            MyBase.DataPortal_Create()

        End Sub

#End Region

        Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)
            MyBase.OnPropertyChanged(propertyName)

            ' Only a change of PropertyToChange resets the value, so editing ValueToChange itself
            ' keeps what the user typed.
            If propertyName = _PropertyToChangeProperty.Name Then

                If ReadProperty(_PropertyToChangeProperty).Equals("LabourMarkUp") OrElse
                ReadProperty(_PropertyToChangeProperty).Equals("MaterialMarkUp") OrElse
                ReadProperty(_PropertyToChangeProperty).Equals("PurchaseMarkUp") OrElse
                ReadProperty(_PropertyToChangeProperty).Equals("SubContractMarkUp") OrElse
                ReadProperty(_PropertyToChangeProperty).Equals("EquipmentMarkUp") Then
                    ' SetProperty is used here so rules and notifications run. For example,
                    ' switching to "MaterialMarkUp" gives 0, and switching to "StatusId" gives
                    ' Nothing.
                    SetProperty(_ValueToChangeProperty, 0)
                Else
                    SetProperty(_ValueToChangeProperty, Nothing)
                End If
            End If

            ' SetProperty re-enters this method. Skipping SourceList stops the clear from
            ' recursing, while any other change discards a list built from old settings.
            If Not propertyName.Equals(_SourceListProperty.Name) Then
                SetProperty(_SourceListProperty, Nothing)
            End If

        End Sub


        ''' <summary>
        ''' Edits inside the source list or its items are raised as a SourceList change. Its rules
        ''' and bindings see the edit, and OnPropertyChanged leaves the list in place.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If TypeOf (e.ChildObject) Is JobSourceDetailList OrElse
                    TypeOf (e.ChildObject) Is JobSourceDetail Then
                PropertyHasChanged(_SourceListProperty.Name)
            End If
        End Sub

        Public Overrides Sub BuildSourceList()
            ' The five validated filters are passed as they are. An empty Project or Customer
            ' filter is replaced with "-2" before the list is fetched.
            SetProperty(_SourceListProperty, JobSourceDetailList.GetList(JobGroupsFilter, SortCodesFilter, PrioritiesFilter, StatusesFilter, TaxCodesFilter,
                                            If(String.IsNullOrEmpty(ProjectFilter), "-2", ProjectFilter),
                                            If(String.IsNullOrEmpty(CustomerFilter), "-2", CustomerFilter)))
        End Sub

        ''' <summary>
        ''' This is a fixed text, so every wizard instance gives the same lock description.
        ''' </summary>
        Private ReadOnly Property DescriptionImpl As String Implements ILockableObject.Description
            Get
                Return "Job Mass Update Wizard"
            End Get
        End Property

        ''' <summary>
        ''' Every instance reports Id 1, so all job mass-update wizards share one lock identity.
        ''' </summary>
        Private ReadOnly Property IdImpl As Integer Implements ILockableObject.Id
            Get
                Return 1
            End Get
        End Property
    End Class
End Namespace
