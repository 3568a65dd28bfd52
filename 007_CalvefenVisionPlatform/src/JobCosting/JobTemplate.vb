' Holds one job costing template: code, description, active flag, five markups, quote validity
' days, job group, post-by method, invoicing method, retention policy and ceiling, plus child
' lists of cost centres and stages. A new template gets its defaults from licensing and the
' job-cost defaults. A saved one is loaded from a stored procedure that returns a header row and
' then the cost centre and stage result sets, and every save goes through a single merge procedure
' inside a transaction. The retention policy and job group are stored only as integer ids; their
' detail objects are loaded on demand and reloaded whenever the id no longer matches. The ceiling
' is kept in step with the chosen policy in three places: the validation rules, the fetch and the
' save. CanWriteProperty and the business rules together decide which fields can be edited, based
' on automatic numbering, licensing, the AdvancedJob flag and the policy's ceiling type.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace JobCosting
''' <summary>
''' Serializable so the CSLA data portal can move the object between client and server.
''' NotInheritable, and the private constructor means instances come only through the data portal.
''' </summary>
<Serializable()> _
Public NotInheritable Class JobTemplate
    Inherits Core.CalvefenBusinessBase(Of JobTemplate)
    Implements Core.ILockableObject
    Implements Core.IAutoNoOverride
    Implements Core.ExtendedProperties.IExtendedProperty

#Region " Business Properties "

    ''' <summary>
    ''' Id has no setter. It gets its value only from LoadProperty: GetNextId on create, the fetched
    ''' row, or the merge procedure's output parameter. It also serves as
    ''' IExtendedProperty.ParentID, so the extended property list is keyed by it.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer Implements Core.ExtendedProperties.IExtendedProperty.ParentID
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    ''' <summary>
    ''' Besides being required and at most 25 characters, Code must be unique in the table (see
    ''' AddBusinessRules). It cannot be written while IsAutomatic is True.
    ''' </summary>
    <Required(), StringLength(25)> _
    Public Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_CodeProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    <Required(), StringLength(50)> _
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_DescriptionProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(_ActiveProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' The five markups all carry PositiveRange and are saved and loaded straight through with no
    ''' further rules. The purchases markup maps to a column named PurchaseMarkUp.
    ''' </summary>
    Private Shared ReadOnly _LabourMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LabourMarkUp)
    <PositiveRange()> _
    Public Property LabourMarkUp() As Decimal
        Get
            Return GetProperty(_LabourMarkUpProperty)
        End Get
        Set(ByVal Value As Decimal)
            SetProperty(_LabourMarkUpProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _MaterialMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MaterialMarkUp)
    <PositiveRange()> _
    Public Property MaterialMarkUp() As Decimal
        Get
            Return GetProperty(_MaterialMarkUpProperty)
        End Get
        Set(ByVal Value As Decimal)
            SetProperty(_MaterialMarkUpProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _PurchasesMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PurchasesMarkUp)
    <PositiveRange()> _
    Public Property PurchasesMarkUp() As Decimal
        Get
            Return GetProperty(_PurchasesMarkUpProperty)
        End Get
        Set(ByVal Value As Decimal)
            SetProperty(_PurchasesMarkUpProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _SubContractMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SubContractMarkUp)
    <PositiveRange()> _
    Public Property SubContractMarkUp() As Decimal
        Get
            Return GetProperty(_SubContractMarkUpProperty)
        End Get
        Set(ByVal Value As Decimal)
            SetProperty(_SubContractMarkUpProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _EquipmentMarkUpProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.EquipmentMarkUp)
    <PositiveRange()> _
    Public Property EquipmentMarkUp() As Decimal
        Get
            Return GetProperty(_EquipmentMarkUpProperty)
        End Get
        Set(ByVal Value As Decimal)
            SetProperty(_EquipmentMarkUpProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _DaysQuoteAppliesForProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DaysQuoteAppliesFor)
    ''' <summary>
    ''' Zero is allowed and negative day counts break the rule.
    ''' </summary>
    <Range(0, Integer.MaxValue)> _
    Public Property DaysQuoteAppliesFor() As Integer
        Get
            Return GetProperty(_DaysQuoteAppliesForProperty)
        End Get
        Set(ByVal Value As Integer)
            SetProperty(_DaysQuoteAppliesForProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _AdvancedJobProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AdvancedJob)
    Public Property AdvancedJob() As Boolean
        Get
            Return GetProperty(_AdvancedJobProperty)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(_AdvancedJobProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Zero means no job group. ValidJobGroup accepts zero, and a fetch leaves the value at zero
    ''' when the JobGroupId column is NULL.
    ''' </summary>
    Private Shared ReadOnly _GroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Group)
    Public Property Group() As Integer
        Get
            Return GetProperty(_GroupProperty)
        End Get
        Set(ByVal Value As Integer)
            SetProperty(_GroupProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Required. The starting value on create depends on licensing and on how many post-by methods
    ''' the job-cost defaults make available.
    ''' </summary>
    Private Shared ReadOnly _JobPostByMethodProperty As PropertyInfo(Of Platform.Core.Enumerations.JobPostByMethod) = RegisterProperty(Of Platform.Core.Enumerations.JobPostByMethod)(Function(c) c.JobPostByMethod)
    <Required()> _
    Public Property JobPostByMethod() As Platform.Core.Enumerations.JobPostByMethod
        Get
            Return GetProperty(_JobPostByMethodProperty)
        End Get
        Set(value As Platform.Core.Enumerations.JobPostByMethod)
            SetProperty(_JobPostByMethodProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Read-only reference to the child list. It is created empty on create, filled from the second
    ''' result set on fetch, and saved by FieldManager.UpdateChildren during DoInsertUpdate.
    ''' </summary>
    Private Shared ReadOnly _CostCentresProperty As PropertyInfo(Of JobTemplateCostCentreList) = RegisterProperty(Of JobTemplateCostCentreList)(Function(c) c.CostCentres)
    Public ReadOnly Property CostCentres() As JobTemplateCostCentreList
        Get
            Return GetProperty(_CostCentresProperty)
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as CostCentres, but filled from the third result set of the fetch procedure.
    ''' </summary>
    Private Shared ReadOnly _StagesProperty As PropertyInfo(Of JobTemplateStageList) = RegisterProperty(Of JobTemplateStageList)(Function(c) c.Stages)
    Public ReadOnly Property Stages() As JobTemplateStageList
        Get
            Return GetProperty(_StagesProperty)
        End Get
    End Property

    ''' <summary>
    ''' Retention policy id, where zero means none. CanWriteProperty blocks edits unless AdvancedJob
    ''' is True. Changing it makes RetentionPolicyDetails reload and runs RetentionPolicyChanged.
    ''' </summary>
    Private Shared ReadOnly _RetentionPolicyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RetentionPolicy)
    Public Property RetentionPolicy() As Integer
        Get
            Return GetProperty(_RetentionPolicyProperty)
        End Get
        Set(value As Integer)
            SetProperty(_RetentionPolicyProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The value is either user-entered or copied from the policy. It can be edited only for an
    ''' advanced job whose policy is valid and has a variable ceiling; in every other case the rules
    ''' and the save overwrite it.
    ''' </summary>
    Private Shared ReadOnly _CeilingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Ceiling)
    Public Property Ceiling() As Decimal
        Get
            Return GetProperty(_CeilingProperty)
        End Get
        Set(value As Decimal)
            SetProperty(_CeilingProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' New templates start as CostPlus. A fetched row with a NULL JobInvoicingMethodId becomes
    ''' NotApplicable.
    ''' </summary>
    Private Shared ReadOnly _InvoicingMethodProperty As PropertyInfo(Of Platform.Core.Enumerations.JobInvoicingMethod) = RegisterProperty(Of Platform.Core.Enumerations.JobInvoicingMethod)(Function(c) c.InvoicingMethod)
    Public Property InvoicingMethod() As Platform.Core.Enumerations.JobInvoicingMethod
        Get
            Return GetProperty(_InvoicingMethodProperty)
        End Get
        Set(value As Platform.Core.Enumerations.JobInvoicingMethod)
            SetProperty(_InvoicingMethodProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _RetentionPolicyDetailsProperty As PropertyInfo(Of RetentionPolicyDetailInfo) = RegisterProperty(Of RetentionPolicyDetailInfo)(Function(c) c.RetentionPolicyDetails)
    Public ReadOnly Property RetentionPolicyDetails() As RetentionPolicyDetailInfo
        Get
            ' Acts as a cache keyed by RetentionPolicy. If the field has never been loaded, or the
            ' cached details carry a different Id, it fetches again. For example, if
            ' RetentionPolicy changes from 3 to 7, the cached Id 3 no longer matches 7, so
            ' GetObject(7) replaces it before the value is returned.
            If Not FieldManager.FieldExists(_RetentionPolicyDetailsProperty) OrElse ReadProperty(_RetentionPolicyDetailsProperty).Id <> Me.RetentionPolicy Then
                LoadProperty(_RetentionPolicyDetailsProperty, RetentionPolicyDetailInfo.GetObject(Me.RetentionPolicy))
            End If
            Return GetProperty(_RetentionPolicyDetailsProperty)
        End Get
    End Property

    Private Shared ReadOnly _GroupDetails As PropertyInfo(Of JobGroupDetailInfo) = RegisterProperty(Of JobGroupDetailInfo)(Function(c As JobTemplate) c.GroupDetails)
    Private ReadOnly Property GroupDetails As JobGroupDetailInfo
        Get
            ' Same id-checked cache as RetentionPolicyDetails, keyed by Group. It is private and
            ' read only by ValidJobGroup.
            If Not FieldManager.FieldExists(_GroupDetails) OrElse ReadProperty(_GroupDetails).Id <> Me.Group Then
                LoadProperty(_GroupDetails, JobGroupDetailInfo.GetObject(Me.Group))
            End If
            Return GetProperty(_GroupDetails)
        End Get
    End Property

    ''' <summary>
    ''' Not stored on the object. Each read asks the auto-number component whether this type uses
    ''' automatic numbering, so a change in that setting is seen on the next read.
    ''' </summary>
    Private ReadOnly Property UseAutomaticNumbering() As Boolean Implements Core.IAutoNoOverride.UseAutomaticNumbering
        Get
            Return Common.TransactionAutoNumber.UseAutoGenerator(Me.GetType())
        End Get
    End Property

    Private Shared ReadOnly _IsAutomaticProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsAutomatic)
    ''' <summary>
    ''' Set to True on create when automatic numbering is on, and reset on every fetch to the
    ''' current setting rather than a stored value. CanWriteProperty blocks edits when automatic
    ''' numbering is off.
    ''' </summary>
    Public Property IsAutomatic() As Boolean Implements Core.IAutoNoOverride.IsAutomatic
        Get
            Return GetProperty(_IsAutomaticProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IsAutomaticProperty, value)
        End Set
    End Property

    Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of Core.ExtendedProperties.ExtendedPropertyList) = RegisterProperty(Of Core.ExtendedProperties.ExtendedPropertyList)(Function(c) c.ExtendedProperties)
    Public ReadOnly Property ExtendedProperties() As Core.ExtendedProperties.ExtendedPropertyList Implements Core.ExtendedProperties.IExtendedProperty.ExtendedProperties
        Get
            Return GetProperty(_ExtendedPropertiesProperty)
        End Get
    End Property

    Protected Shared ReadOnly _LinesExtendedPropertiesProperty As PropertyInfo(Of Core.ExtendedProperties.ExtendedPropertyTemplateItemInfoList) = RegisterProperty(Of Core.ExtendedProperties.ExtendedPropertyTemplateItemInfoList)(Function(c) c.LinesExtendedProperties)
    Public ReadOnly Property LinesExtendedProperties() As Core.ExtendedProperties.ExtendedPropertyTemplateItemInfoList
        Get
            If Not FieldManager.FieldExists(_LinesExtendedPropertiesProperty) Then
                ' Loaded once and never refreshed, unlike the id-checked caches above. The list
                ' key is the name of the TransactionType member whose numeric value equals
                ' ObjectType.JobTemplate, followed by "Line", and 0 is passed as the second
                ' argument.
                LoadProperty(_LinesExtendedPropertiesProperty, Core.ExtendedProperties.ExtendedPropertyTemplateItemInfoList.GetList(String.Format("{0}Line", System.Enum.GetName(GetType(Core.Enumerations.TransactionType), Core.Enumerations.ObjectType.JobTemplate)), 0))
            End If
            Return GetProperty(_LinesExtendedPropertiesProperty)
        End Get
    End Property

    ''' <summary>
    ''' The branches are tested in order and the first match decides, so the AdvancedJob test at 257
    ''' is reached before the ceiling-specific test. Anything not refused here falls through to the
    ''' base check. For example, with AdvancedJob False, both "RetentionPolicy" and "Ceiling" return
    ''' False before the policy is even read.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        ' Code is matched against a literal name, while the later branches compare against the
        ' registered property names.
        If propertyName.Equals("Code") AndAlso Me.IsAutomatic Then
            Return False
        ElseIf propertyName.Equals("IsAutomatic") AndAlso Not CType(Me, Core.IAutoNoOverride).UseAutomaticNumbering Then
            Return False
        ElseIf _AdvancedJobProperty.Name.Equals(propertyName) Then
            ' Editing AdvancedJob depends only on the advanced jobs license; the base check is not
            ' consulted for this property.
            Return Licensing.LicenseRights.ModuleRights.HasAdvancedJobs
        ElseIf Not Me.AdvancedJob AndAlso (_RetentionPolicyProperty.Name.Equals(propertyName) OrElse _
                _CeilingProperty.Name.Equals(propertyName)) Then
            Return False
        ElseIf _CeilingProperty.Name.Equals(propertyName) Then
            ' For an advanced job, Ceiling stays locked unless the policy loads as valid and its
            ' ceiling is variable. If both hold, control falls through to the base check.
            If Not Me.RetentionPolicyDetails.IsValid OrElse Me.RetentionPolicyDetails.IsVariableCeiling = False Then
                Return False
            End If
        End If
        Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Validation Rules "
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Checks that no other row in the JobTemplate table has the same Code, with JobTemplateId
        ' identifying the current record. The final argument 5 is the rule priority, so this check
        ' runs after the rules registered at the default priority.
        ValidationRules.AddRule(Of Object, Validation.CommonRules.NoDuplicatesAllowedArgs)( _
            AddressOf Validation.CommonRules.NoDuplicatesAllowed, _
            New Validation.CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, _
                "[jc].[JobTemplate]", "Code", "JobTemplateId", Nothing), _
                5)

        ' IsAutomaticUpdated is registered on IsAutomatic here and again at the end of the method.
        ' Its RuleState guard means only a top-level check does any work.
        ValidationRules.AddRule(Of JobTemplate)(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)
        ValidationRules.AddRule(Of JobTemplate)(AddressOf AdvancedJobValid, _AdvancedJobProperty)
        ValidationRules.AddRule(Of JobTemplate)(AddressOf PostByMethodValid, _JobPostByMethodProperty)

        ValidationRules.AddRule(Of JobTemplate)(AddressOf ValidateInvoicingMethod, _InvoicingMethodProperty)

        ValidationRules.AddRule(Of JobTemplate)(AddressOf ValidateCeiling, _CeilingProperty)

        ValidationRules.AddRule(Of JobTemplate)(AddressOf RetentionPolicyChanged, _RetentionPolicyProperty)
        ValidationRules.AddRule(Of JobTemplate)(AddressOf ValidJobGroup, _GroupProperty)

        'Must be executed last after all properties rules have been processed
        ValidationRules.AddRule(Of JobTemplate)(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)

        ' A change to RetentionPolicy also re-runs the InvoicingMethod rules, because
        ' ValidateInvoicingMethod reads the policy's ceiling type. A change to InvoicingMethod
        ' re-runs the AdvancedJob rules, which reject advanced jobs with Fixed invoicing.
        ValidationRules.AddDependentProperty(_RetentionPolicyProperty, _InvoicingMethodProperty)
        ValidationRules.AddDependentProperty(_InvoicingMethodProperty, _AdvancedJobProperty)
    End Sub

    ''' <summary>
    ''' Acts only on new templates. Turning IsAutomatic on puts the auto-number placeholder text
    ''' into Code. Turning it off clears Code only if it still holds that placeholder, so anything
    ''' the user typed is kept. Existing codes are never touched. It always returns True, so it
    ''' never breaks a rule itself.
    ''' </summary>
    Private Shared Function IsAutomaticUpdated(target As JobTemplate, e As RuleArgs) As Boolean
        ' CheckRules at 307 runs with the PropertyHasChanged state. This guard stops the rule from
        ' acting again while that nested check is in progress.
        If Not target.RuleState = Validation.ValidationRuleState.None Then Return True

        If target.IsNew Then
            If target.IsAutomatic Then
                target.LoadProperty(_CodeProperty, Common.TransactionAutoNumber.GetDefaultText)
            ElseIf target.Code.Equals(Common.TransactionAutoNumber.GetDefaultText) Then
                target.LoadProperty(_CodeProperty, String.Empty)
            End If
            ' LoadProperty does not trigger validation, so the Code rules (required, length,
            ' uniqueness) are re-run explicitly against the new value.
            target.CheckRules(Validation.ValidationRuleState.PropertyHasChanged, _CodeProperty)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Zero passes as "no group". A non-zero id must resolve to a valid group and that group must
    ''' be active; these two failures give different messages.
    ''' </summary>
    Public Shared Function ValidJobGroup(target As JobTemplate, e As RuleArgs) As Boolean
        If target.Group = 0 Then
            Return True
        ElseIf Not target.GroupDetails.IsValid Then
            e.Description = "Job group does not exist"
            Return False
        ElseIf Not target.GroupDetails.Active Then
            e.Description = "Job group must be active"
            Return False
        End If
        Return True
    End Function

    Private Shared Function ValidateInvoicingMethod(target As JobTemplate, e As RuleArgs) As Boolean
        ' Applies only when a real policy is chosen (Id above zero) with a percentage ceiling. For
        ' example, CostPlus with policy 4 of type Percentage fails. The same policy with Fixed
        ' invoicing, or CostPlus with policy 0, passes.
        If target.InvoicingMethod = Core.Enumerations.JobInvoicingMethod.CostPlus AndAlso target.RetentionPolicyDetails.Id > 0 AndAlso target.RetentionPolicyDetails.CeilingType = Core.Enumerations.CeilingType.Percentage Then
            e.Description = String.Format("Percentage based retention policies can not be assigned to {0} invoicing method jobs.", Core.Enumerations.JobInvoicingMethod.CostPlus.ToString.ToFriendlyName)
            e.Severity = RuleSeverity.Error
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Whenever the policy changes, Ceiling is reset from it: zero when no policy is chosen,
    ''' otherwise the policy's own ceiling, even when that ceiling is variable. BypassPropertyChecks
    ''' lets these assignments skip the CanWriteProperty gate, which would otherwise refuse Ceiling
    ''' on non-variable policies.
    ''' </summary>
    Private Shared Function RetentionPolicyChanged(target As JobTemplate, e As RuleArgs) As Boolean
        If Not target.RuleState = Validation.ValidationRuleState.None Then Return True
        If target.RetentionPolicyDetails.Id = 0 Then
            Using target.BypassPropertyChecks
                target.Ceiling = Decimal.Zero
            End Using
        Else
            ' A non-zero id that does not load as a valid policy is reported as an error, and
            ' Ceiling keeps its previous value.
            If Not target.RetentionPolicyDetails.IsValid Then
                e.Description = "Retention policy is not valid"
                e.Severity = RuleSeverity.Error
                Return False
            End If
            If target.RetentionPolicyDetails.IsValid Then
                Using target.BypassPropertyChecks
                    target.Ceiling = target.RetentionPolicyDetails.Ceiling
                End Using
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Behaviour depends on the policy's ceiling type. None forces zero. A fixed Percentage or
    ''' Value ceiling is overwritten with the policy's ceiling. A variable ceiling is range-checked
    ''' instead. Ceiling types not listed here pass unchanged.
    ''' </summary>
    Private Shared Function ValidateCeiling(target As JobTemplate, e As RuleArgs) As Boolean
        Select Case target.RetentionPolicyDetails.CeilingType
            Case Core.Enumerations.CeilingType.None
                Using target.BypassPropertyChecks
                    target.Ceiling = Decimal.Zero
                End Using
            Case Core.Enumerations.CeilingType.Percentage
                If target.RetentionPolicyDetails.IsVariableCeiling Then
                    ' Both ends are inclusive, so 0 and 100 pass while -1 and 100.5 fail.
                    If (target.Ceiling >= 0 And target.Ceiling <= 100) = False Then
                        e.Description = "Ceiling must be a percentage between 0 and 100 inclusive."
                        e.Severity = RuleSeverity.Error
                        Return False
                    End If
                Else
                    Using target.BypassPropertyChecks
                        target.Ceiling = target.RetentionPolicyDetails.Ceiling
                    End Using
                End If
            Case Core.Enumerations.CeilingType.Value
                If target.RetentionPolicyDetails.IsVariableCeiling Then
                    ' A variable value ceiling has no upper bound; only negative values fail.
                    If target.Ceiling < 0 Then
                        e.Description = "Ceiling must be positive."
                        e.Severity = RuleSeverity.Error
                        Return False
                    End If
                Else
                    Using target.BypassPropertyChecks
                        target.Ceiling = target.RetentionPolicyDetails.Ceiling
                    End Using
                End If
        End Select
        Return True
    End Function

    Private Shared Function AdvancedJobValid(target As JobTemplate, e As RuleArgs) As Boolean
        ' Two separate reasons reject AdvancedJob = True: no advanced jobs license, or Fixed
        ' invoicing. The license test comes first, so its message wins when both apply.
        If Not Licensing.LicenseRights.ModuleRights.HasAdvancedJobs AndAlso target.AdvancedJob Then
            e.Description = "Cannot have a job template flagged for advanced jobs when you are not licensed to use advanced jobs"
            Return False
        ElseIf target.InvoicingMethod = Platform.Core.Enumerations.JobInvoicingMethod.Fixed AndAlso target.AdvancedJob Then
            e.Description = "Cannot have a job template flagged for advanced jobs when invoicing method is Fixed"
            Return False
        End If
        Return True
    End Function

    Private Shared Function PostByMethodValid(target As JobTemplate, e As RuleArgs) As Boolean
        ' Without the advanced jobs license, JobGroup is the only method accepted. With the
        ' license, the method must be in the job-cost defaults' list of available methods, and
        ' that second test is reached only when the first passes.
        If Not Licensing.LicenseRights.ModuleRights.HasAdvancedJobs AndAlso target.JobPostByMethod <> Core.Enumerations.JobPostByMethod.JobGroup Then
            e.Description = String.Format("Cannot have a job template flagged for posting by {0} when you are not licensed to use advanced jobs. Post by Job Group is the only option.", target.JobPostByMethod.ToString("g").ToFriendlyName)
            Return False
        ElseIf Not target.Defaults.JC.AvailablePostByMethods.Contains(target.JobPostByMethod) Then
            e.Description = String.Format("Cannot have a job flagged for posting by {0} when job defaults does not allow this method.", target.JobPostByMethod.ToString("g").ToFriendlyName)
            Return False
        End If
        Return True
    End Function


#End Region


#Region " Constructors "


    ''' <summary>
    ''' Private so that instances are built only by the data portal through the factory and
    ''' DataPortal_ methods.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Resolves a code to its id with a scalar query, then loads the template through the general
    ''' GetObject by id. A code with no matching row yields no value and raises
    ''' DoesNotExistException.
    ''' </summary>
    Public Overloads Shared Function GetObject(code As String) As JobTemplate
        Dim templateId As Integer? = Core.Data.ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1} WHERE {2} = @Code", _
                                                "JobTemplateId", _
                                                "[jc].[JobTemplate]", _
                                                "Code"),
                                                "@Code", code)
        If templateId.HasValue Then
            Return Core.CalvefenGeneralBusinessBase(Of JobTemplate).GetObject(templateId.Value)
        Else
            Throw New Core.Exception.DoesNotExistException(GetType(JobTemplate))
        End If
    End Function

    Protected Overrides Sub DataPortal_Create()
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_ActiveProperty, True)
        If CType(Me, Core.IAutoNoOverride).UseAutomaticNumbering Then
            LoadProperty(_CodeProperty, Common.TransactionAutoNumber.GetDefaultText)
            LoadProperty(_IsAutomaticProperty, True)
        End If

        ' Unlicensed: the template is forced to non-advanced with post by JobGroup. Licensed with
        ' exactly one available method: that method is chosen, and AdvancedJob is set unless the
        ' method is JobGroup. Licensed with several methods: JobGroup is the default and
        ' AdvancedJob keeps its initial value.
        If Not Licensing.LicenseRights.ModuleRights.HasAdvancedJobs Then
            LoadProperty(_AdvancedJobProperty, False)
            LoadProperty(_JobPostByMethodProperty, Core.Enumerations.JobPostByMethod.JobGroup)
        Else
            If Defaults.JC.AvailablePostByMethods.Count = 1 Then
                If Not Defaults.JC.AvailablePostByMethods(0) = Core.Enumerations.JobPostByMethod.JobGroup Then
                    LoadProperty(_AdvancedJobProperty, True)
                End If
                LoadProperty(_JobPostByMethodProperty, Defaults.JC.AvailablePostByMethods.First)
            Else
                LoadProperty(_JobPostByMethodProperty, Core.Enumerations.JobPostByMethod.JobGroup)
            End If
        End If

        LoadProperty(_InvoicingMethodProperty, Core.Enumerations.JobInvoicingMethod.CostPlus)
        LoadProperty(_CostCentresProperty, JobTemplateCostCentreList.NewList)
        LoadProperty(_StagesProperty, JobTemplateStageList.NewList)
        LoadProperty(_ExtendedPropertiesProperty, Core.ExtendedProperties.ExtendedPropertyList.GetList(GetType(JobTemplate).Name, Id))
        MyBase.DataPortal_Create()
    End Sub

    ''' <summary>
    ''' The procedure must return the header row first, then the cost centre rows, then the stage
    ''' rows. The two NextResult calls at 514 and 516 depend on that order.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of JobTemplate, Integer))
        Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[jc].[getJobTemplate]"
                cmd.Parameters.AddWithValue("@JobTemplateId", criteria.Value)
                Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                    If dr.Read Then
                        LoadProperty(_IdProperty, dr.GetInteger("JobTemplateId"))
                        LoadProperty(_CodeProperty, dr.GetString("Code"))
                        LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                        LoadProperty(_ActiveProperty, dr.GetBoolean("IsActive"))
                        LoadProperty(_AdvancedJobProperty, dr.GetBoolean("AdvancedJob"))
                        LoadProperty(_JobPostByMethodProperty, dr.GetEnum(Of Platform.Core.Enumerations.JobPostByMethod)("JobPostByMethodId"))
                        LoadProperty(_LabourMarkUpProperty, dr.GetDecimal("LabourMarkUp"))
                        LoadProperty(_MaterialMarkUpProperty, dr.GetDecimal("MaterialMarkUp"))
                        LoadProperty(_PurchasesMarkUpProperty, dr.GetDecimal("PurchaseMarkUp"))
                        LoadProperty(_SubContractMarkUpProperty, dr.GetDecimal("SubContractMarkUp"))
                        LoadProperty(_EquipmentMarkUpProperty, dr.GetDecimal("EquipmentMarkUp"))
                        LoadProperty(_DaysQuoteAppliesForProperty, dr.GetInteger("DaysQuoteAppliesFor"))
                        LoadProperty(_RetentionPolicyProperty, dr.GetInteger("RetentionPolicyId"))
                        If Not dr.IsDBNull("JobGroupId") Then
                            LoadProperty(_GroupProperty, dr.GetInteger("JobGroupId"))
                        End If

                        If dr.IsDBNull("JobInvoicingMethodId") Then
                            'default to not applicable
                            LoadProperty(_InvoicingMethodProperty, Core.Enumerations.JobInvoicingMethod.NotApplicable)
                        Else
                            LoadProperty(_InvoicingMethodProperty, dr.GetEnum(Of Platform.Core.Enumerations.JobInvoicingMethod)("JobInvoicingMethodId"))
                        End If

                        'The following can't be clean code, its the only way to deal with the magical cleverness of CSLA. 
                        If Not Me.RetentionPolicyDetails.IsValid Then
                            LoadProperty(_CeilingProperty, Decimal.Zero)
                        Else
                            If Me.RetentionPolicyDetails.IsVariableCeiling Then
                                LoadProperty(_CeilingProperty, dr.GetDecimal("Ceiling"))
                            Else
                                LoadProperty(_CeilingProperty, Me.RetentionPolicyDetails.Ceiling)
                            End If
                        End If

                        ' Reflects the current automatic numbering setting rather than anything
                        ' stored with the row, so on an existing record Code stays locked while
                        ' that setting is on.
                        LoadProperty(_IsAutomaticProperty, CType(Me, Core.IAutoNoOverride).UseAutomaticNumbering)
                        ' Audit fields are written to base class fields directly, not through
                        ' registered properties.
                        _CreatedBy = dr.GetString("CreatedBy")
                        _CreationDateTime = dr.GetDateTime("CreatedOn")
                        _LastModifiedBy = dr.GetString("LastModifiedBy")
                        _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")
                        dr.NextResult()
                        LoadProperty(_CostCentresProperty, JobTemplateCostCentreList.GetList(dr))
                        dr.NextResult()
                        LoadProperty(_StagesProperty, JobTemplateStageList.GetList(dr))
                        LoadProperty(_ExtendedPropertiesProperty, Core.ExtendedProperties.ExtendedPropertyList.GetList(GetType(JobTemplate).Name, Id))
                    Else
                        Throw New Core.Exception.DoesNotExistException(GetType(JobTemplate))
                    End If
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Insert and update share DoInsertUpdate. The TransactionScope covers the merge, the child
    ''' list saves and the log entry.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()
        DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()
        DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' The delete log entry is written before the delete procedure runs. Both are inside the same
    ''' transaction scope.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Overloads Sub DataPortal_Delete(criteria As SingleCriteria(Of JobTemplate, Integer))

        Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Core.Enumerations.ApplicationLogAction.Delete)
            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[jc].[deleteJobTemplate]"
                cmd.Parameters.AddWithValue("@JobTemplateId", criteria.Value)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Sub DoInsertUpdate()
        ' The policy details are reloaded directly rather than taken from the id-checked cache, so
        ' the ceiling is set from the policy as it is in the database at save time.
        LoadProperty(_RetentionPolicyDetailsProperty, RetentionPolicyDetailInfo.GetObject(Me.RetentionPolicy))

        ' Same ceiling rule as the fetch: zero for an invalid or absent policy, the policy's own
        ' value for a fixed ceiling, and the user's value left in place only for a variable
        ' ceiling.
        If Not Me.RetentionPolicyDetails.IsValid Then
            LoadProperty(_CeilingProperty, Decimal.Zero)
        Else
            If Not Me.RetentionPolicyDetails.IsVariableCeiling Then
                LoadProperty(_CeilingProperty, Me.RetentionPolicyDetails.Ceiling)
            End If
        End If

        Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            ' The inactive check runs only when an existing record is being saved as inactive. New
            ' records and active ones skip it.
            If Not IsNew AndAlso Not Active Then Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(JobTemplate), Id, True)

            Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[jc].[mergeJobTemplate]"
                ' Both parameters are input/output. The procedure returns the stored id, which is
                ' needed for a new record, and the last-modified timestamp it recorded; both are
                ' read back after execution.
                Dim pId = cmd.Parameters.AddWithValue("@JobTemplateId", Id)
                pId.Direction = ParameterDirection.InputOutput
                Dim pLastModified = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                pLastModified.Direction = ParameterDirection.InputOutput
                ' For a new automatic template, the placeholder text in Code is replaced by the
                ' next real number here, at save time, just before Code is passed to the
                ' procedure.
                If Me.IsAutomatic AndAlso IsNew Then LoadProperty(_CodeProperty, Common.TransactionAutoNumber.GetNext(Me.GetType()))
                cmd.Parameters.AddWithValue("@Code", Code)
                cmd.Parameters.AddWithValue("@Description", Description)
                cmd.Parameters.AddWithValue("@IsActive", Active)
                cmd.Parameters.AddWithValue("@AdvancedJob", AdvancedJob)
                cmd.Parameters.AddWithValue("@JobPostByMethodId", JobPostByMethod)
                cmd.Parameters.AddWithValue("@LabourMarkUp", LabourMarkUp)
                cmd.Parameters.AddWithValue("@MaterialMarkUp", MaterialMarkUp)
                cmd.Parameters.AddWithValue("@PurchaseMarkUp", PurchasesMarkUp)
                cmd.Parameters.AddWithValue("@SubContractMarkUp", SubContractMarkUp)
                cmd.Parameters.AddWithValue("@EquipmentMarkUp", EquipmentMarkUp)
                cmd.Parameters.AddWithValue("@DaysQuoteAppliesFor", DaysQuoteAppliesFor)
                cmd.Parameters.AddWithValue("@RetentionPolicyId", Me.RetentionPolicy)
                cmd.Parameters.AddWithValue("@Ceiling", Ceiling)
                cmd.Parameters.AddWithValue("@JobInvoicingMethodId", Me.InvoicingMethod)
                ' Zero is passed when no job group is set.
                cmd.Parameters.AddWithValue("@JobGroupId", Me.Group)
                cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                cmd.Parameters.AddWithValue("@ApplicationKey", "Vision453609U")
                cmd.ExecuteNonQuery()
                ' The id and timestamp come from the procedure's output values rather than the
                ' values sent in.
                LoadProperty(_IdProperty, CInt(pId.Value))
                _LastModifiedDateTime = CDate(pLastModified.Value)
                _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                ' Children are saved after Id holds the value returned by the merge.
                FieldManager.UpdateChildren(Me)
                ' IsNew still reflects the state before the save at this point. That lets the same
                ' method set the creation audit fields and pick Create or Update for the log
                ' entry.
                If IsNew Then
                    _CreationDateTime = _LastModifiedDateTime
                    _CreatedBy = _LastModifiedBy
                End If
                Admin.ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, Core.Enumerations.ApplicationLogAction.Create, Core.Enumerations.ApplicationLogAction.Update))
            End Using
        End Using
    End Sub

#End Region

#Region " Interface Implementations "

    ''' <summary>
    ''' Private members that satisfy ILockableObject by returning the public Description and Id.
    ''' </summary>
    Private ReadOnly Property Description1 As String Implements Core.ILockableObject.Description
        Get
            Return Me.Description
        End Get
    End Property

    Private ReadOnly Property Id1 As Integer Implements Core.ILockableObject.Id
        Get
            Return Me.Id
        End Get
    End Property

#End Region

End Class
End Namespace
