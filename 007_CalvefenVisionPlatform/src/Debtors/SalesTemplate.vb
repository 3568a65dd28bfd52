' Holds a reusable sales template: a header with customer, reference, discount, header-level
' analysis code, project and sales representative, plus a child list of template lines and
' extended properties, all saved through stored procedures in the dr schema. Changing a property
' fires registered validation rules, and several of them push the header value down to every line
' or clear it, depending on whether the debtor defaults keep that field by header or by line.
' Objects come from the DataPortal as a blank template, a copy of a sales transaction's header and
' eligible lines, or a fetch by id or template number. Inserts and updates share one merge
' procedure, which also draws an automatic number for a new template on its first save.
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Debtors.Transaction
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.ExtendedProperties

Namespace Debtors
    ''' <summary>
    '''  The Sales Template Class
    ''' </summary>
    <Serializable()> _
    Public Class SalesTemplate
        Inherits CalvefenBusinessBase(Of SalesTemplate)
        Implements ILockableObject
        Implements ICloneAsNew
        Implements IAutoNoOverride
        Implements IExtendedProperty

#Region "Property Definitions"

        ''' <summary>
        ''' Each registered PropertyInfo is the key the CSLA field manager uses for GetProperty,
        ''' SetProperty and LoadProperty, and its name is what broken rules are attached to; the
        ''' protected ones can also be used by derived classes.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _TemplateNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TemplateNumber)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountPercentage)
        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.AnalysisCode)
        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Protected Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        Protected Shared ReadOnly _InstructionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Instructions)
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        ''' <summary>
        ''' The line list has no public setter; it is filled only through LoadProperty during create
        ''' and fetch, and FieldManager.UpdateChildren saves it after the header.
        ''' </summary>
        Protected Shared ReadOnly _LinesProperty As PropertyInfo(Of SalesTemplateLineList) = RegisterProperty(Of SalesTemplateLineList)(Function(c) c.Lines)
        Protected Shared ReadOnly _DeliveryAddressIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DeliveryAddressId)
        ''' <summary>
        ''' DeliveryAddress, CustomerDetails and LinesExtendedProperties are not loaded up front;
        ''' their getters load them the first time the field manager has no value for them.
        ''' </summary>
        Private Shared ReadOnly _DeliveryAddressProperty As PropertyInfo(Of DeliveryAddressDetailInfoList) = RegisterProperty(Of DeliveryAddressDetailInfoList)(Function(c) c.DeliveryAddress)
        Protected Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Customer)
        Private Shared ReadOnly _CustomerDetailsProperty As PropertyInfo(Of CustomerDetailInfo) = RegisterProperty(Of CustomerDetailInfo)(Function(c) c.CustomerDetails)
        Private Shared ReadOnly _PriceEntryModeProperty As PropertyInfo(Of TransactionPriceMode) = RegisterProperty(Of TransactionPriceMode)(Function(c) c.PriceEntryMode)
        Private Shared ReadOnly _FixedPriceTemplateProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.FixedPriceTemplate)
        Private Shared ReadOnly _IsAutomaticProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsAutomatic)
        Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties)
        Protected Shared ReadOnly _LinesExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyTemplateItemInfoList) = RegisterProperty(Of ExtendedPropertyTemplateItemInfoList)(Function(c) c.LinesExtendedProperties)

#End Region

#Region "Business Rule Functions"

        ''' <summary>
        ''' Acts only on a real edit of IsAutomatic on a new template. Switching it on puts the auto
        ''' number placeholder text into TemplateNumber. Switching it off while that placeholder is
        ''' still showing empties the number, so the Required rule makes the user type one. A saved
        ''' template keeps its number either way.
        ''' </summary>
        Private Shared Function IsAutomaticUpdated(ByVal target As SalesTemplate, ByVal e As RuleArgs) As Boolean


            ' Rules also run with the OnFetch state during create and fetch, so returning True
            ' here makes the rule pass silently unless the user actually changed the value.
            If target.RuleState <> ValidationRuleState.PropertyHasChanged Then
                Return True
            End If

            If target.IsNew Then

                'If Is Automatic and new then set to default text
                If target.IsAutomatic Then
                    target.LoadProperty(_TemplateNumberProperty, TransactionAutoNumber.GetDefaultText)
                ElseIf target.TemplateNumber.Equals(TransactionAutoNumber.GetDefaultText) Then
                    target.LoadProperty(_TemplateNumberProperty, String.Empty)
                End If

                ' TemplateNumber was changed with LoadProperty, which does not run rules, so its
                ' Required and duplicate rules are rerun here. Example: a new template with
                ' automatic off still shows the placeholder, the number is emptied, and the
                ' Required rule then breaks until a number is entered.
                target.CheckRules(ValidationRuleState.PropertyHasChanged, _TemplateNumberProperty)

            End If


            Return True
        End Function
        ''' <summary>
        ''' A change of price entry mode makes every line recalculate its tax. The Nothing check
        ''' covers rule runs that happen before the line list has been loaded.
        ''' </summary>
        Private Shared Function PriceEntryModeChanged(ByVal target As SalesTemplate, ByVal e As RuleArgs) As Boolean

            If target.Lines Is Nothing OrElse target.RuleState <> ValidationRuleState.PropertyHasChanged Then
                Return True
            End If

            ' ToList takes a snapshot, so the loop walks a copy of the lines rather than the bound
            ' list itself.
            Call target.Lines.ToList.ForEach(Sub(obj As SalesTemplateLine)
                                                 obj.RecalculateTax()
                                             End Sub)

            Return True

        End Function
        ''' <summary>
        ''' Applies only when the defaults force a project and keep it at header level. The rule is
        ''' broken with Information severity, so it warns that applying the template will need a
        ''' project without stopping the template from being saved. A value of 0 counts as no
        ''' project.
        ''' </summary>
        Private Shared Function ProjectRequired(ByVal target As SalesTemplate, ByVal e As RuleArgs) As Boolean

            If target.Defaults.DR.ForceProject AndAlso target.Defaults.DR.ProjectLevel = TransactionLevelMethod.ByHeader Then
                e.Severity = RuleSeverity.Information
                e.Description = "A project will be required when applying template to a sales transaction"
                Return target.Project <> 0
            End If

            Return True

        End Function
        ''' <summary>
        ''' Keeps the header project and the lines consistent after a real edit, according to the
        ''' project level in the debtor defaults.
        ''' </summary>
        Private Shared Function ProjectValueUpdated(ByVal target As SalesTemplate, ByVal e As RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.PropertyHasChanged Then
                Return True
            End If

            ' List change notifications are switched off while the line values are overwritten, so
            ' bound views are not told once per line; they are switched back on afterwards.
            target.Lines.RaiseListChangedEvents = False

            ' When the project is kept per line, a header project has no meaning and is reset to
            ' 0. That assignment runs this rule again, and it then does nothing because the
            ' project is 0 and the level is not ByHeader. Example: level ByLine, Project set to
            ' 12, reset to 0, second run passes.
            If (target.Defaults.DR.ProjectLevel <> TransactionLevelMethod.ByHeader) AndAlso target.Project <> 0 Then
                target.Project = 0
            ElseIf target.Defaults.DR.ProjectLevel = TransactionLevelMethod.ByHeader Then
                ' At header level every line takes the header project, so the lines always match
                ' the header after each change.
                For Each objLine As SalesTemplateLine In target.Lines
                    objLine.Project = target.Project
                Next
            End If

            target.Lines.RaiseListChangedEvents = True

            Return True

        End Function
        ''' <summary>
        ''' Same pattern as the project rule: only an Information-level reminder, and only when the
        ''' analysis code is forced and kept by header.
        ''' </summary>
        Private Shared Function AnalysisCodeRequired(ByVal target As SalesTemplate, ByVal e As RuleArgs) As Boolean

            If target.Defaults.DR.ForceAnalysisCode AndAlso target.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                e.Severity = RuleSeverity.Information
                e.Description = "An analysis code will be required when applying template to a sales transaction"
                Return target.AnalysisCode <> 0
            End If

            Return True

        End Function
        ''' <summary>
        ''' Mirrors ProjectValueUpdated for the analysis code: it is cleared when kept per line and
        ''' copied onto every line when kept by header.
        ''' </summary>
        Private Shared Function AnalysisCodeValueUpdated(ByVal target As SalesTemplate, ByVal e As RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.PropertyHasChanged Then
                Return True
            End If

            target.Lines.RaiseListChangedEvents = False

            If (target.Defaults.DR.AnalysisCodeLevel <> TransactionLevelMethod.ByHeader) AndAlso target.AnalysisCode <> 0 Then
                target.AnalysisCode = 0
            ElseIf target.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                For Each objLine As SalesTemplateLine In target.Lines
                    objLine.AnalysisCode = target.AnalysisCode
                Next
            End If

            target.Lines.RaiseListChangedEvents = True

            Return True

        End Function
        ''' <summary>
        ''' Information-level reminder that a sales representative will be needed, only when one is
        ''' forced and kept by header.
        ''' </summary>
        Private Shared Function SalesRepresentativeRequired(ByVal target As SalesTemplate, ByVal e As RuleArgs) As Boolean

            If target.Defaults.DR.ForceSalesRep AndAlso target.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader Then
                e.Severity = RuleSeverity.Information
                e.Description = "A sales representative will be required when applying template to a sales transaction"
                Return target.SalesRepresentative <> 0
            End If

            Return True

        End Function
        ''' <summary>
        ''' Mirrors ProjectValueUpdated for the sales representative, including the notification
        ''' switch-off around the line loop.
        ''' </summary>
        Private Shared Function SalesRepresentativeValueUpdated(ByVal target As SalesTemplate, ByVal e As RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.PropertyHasChanged Then
                Return True
            End If

            target.Lines.RaiseListChangedEvents = False

            If (target.Defaults.DR.SalesRepLevel <> TransactionLevelMethod.ByHeader) AndAlso target.SalesRepresentative <> 0 Then
                target.SalesRepresentative = 0
            ElseIf target.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader Then
                For Each objLine As SalesTemplateLine In target.Lines
                    objLine.SalesRepresentative = target.SalesRepresentative
                Next
            End If

            target.Lines.RaiseListChangedEvents = True

            Return True

        End Function
        ''' <summary>
        ''' Warns only when the customer details are valid and that customer requires a reference
        ''' that is still blank or whitespace. Because Reference depends on Customer, this rule is
        ''' rerun whenever the customer changes.
        ''' </summary>
        Private Shared Function ReferenceRequired(ByVal target As SalesTemplate, ByVal e As RuleArgs) As Boolean

            If target.CustomerDetails.IsValid AndAlso target.CustomerDetails.ReferenceRequired AndAlso String.IsNullOrWhiteSpace(target.Reference) Then
                e.Severity = RuleSeverity.Information
                e.Description = "Reference will be required when applying template to a sales transaction"
                Return False
            End If

            Return True

        End Function
        ''' <summary>
        ''' Passes whenever the line list has at least one line; line quantities are not examined.
        ''' </summary>
        Protected Shared Function MustHaveAtLeastOneItem(ByVal target As SalesTemplate, ByVal e As RuleArgs) As Boolean

            e.Description = "At least one line must have a positive quantity"
            Return target.Lines.Any

        End Function

#Region "Customer Related"

        ''' <summary>
        ''' Registered with priority 1, so it runs after CustomerValueUpdated (priority 0) has
        ''' reloaded CustomerDetails for the new customer. It first reruns the OnFetch rules of
        ''' every JC line, then accepts no customer (0) and rejects a prospective or inactive one.
        ''' </summary>
        Private Shared Function CustomerValidated(ByVal target As SalesTemplate, ByVal e As RuleArgs) As Boolean

            'Call neccessary rules to customer amount lines.
            Call target.Lines.ToList.ForEach(Sub(o)
                                                 If o.AccountType = SalesLineType.JC Then
                                                     o.CheckRules(ValidationRuleState.OnFetch)
                                                 End If
                                             End Sub)

            If target.Customer = 0 Then
                Return True
            ElseIf target.CustomerDetails.IsProspective Then
                e.Description = "Templates with prospective customer are not valid"
                Return False
            ElseIf Not target.CustomerDetails.Active Then
                e.Description = "Customer is not active"
                Return False
            End If

            Return True

        End Function
        ''' <summary>
        ''' True when no broken rule of any severity is attached to the Customer property, which
        ''' covers the prospective and inactive checks in CustomerValidated.
        ''' </summary>
        Public Function IsCustomerValid() As Boolean

            Return Not Me.BrokenRulesCollection.Any(Function(obj As BrokenRule) _
                                                        obj.Property = _CustomerProperty.Name)

        End Function
        ''' <summary>
        ''' On a real change it reloads CustomerDetails at once instead of waiting for the lazy
        ''' getter. It then copies the customer's sales representative and analysis code onto the
        ''' header where those fields are kept by header. Those assignments fire their own
        ''' ValueUpdated rules, which push the values onto the lines.
        ''' </summary>
        Private Shared Function CustomerValueUpdated(ByVal target As SalesTemplate, ByVal e As RuleArgs) As Boolean

            'Only refresh data if the rule state is property changed
            If target.RuleState <> ValidationRuleState.PropertyHasChanged Then
                Return True
            End If

            target.LoadProperty(_CustomerDetailsProperty, CustomerDetailInfo.GetObject(target.Customer))

            If target.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader Then
                target.SalesRepresentative = target.CustomerDetails.SalesRepresentative
            End If

            If target.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                target.AnalysisCode = target.CustomerDetails.AnalysisCode
            End If

            Return True

        End Function

#End Region

#End Region

#Region "Org Structure Properties"

#Region "Common"

        ''' <summary>
        ''' Id, the lock id and the extended property parent id all read the same backing field.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private ReadOnly Property LockableId() As Integer Implements ILockableObject.Id, IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' The lock description is the template number, not the free-text Description.
        ''' </summary>
        Private ReadOnly Property LockableDescription() As String Implements ILockableObject.Description
            Get
                Return GetProperty(_TemplateNumberProperty)
            End Get
        End Property
        ''' <summary>
        ''' The number is mandatory and limited to 25 characters. While IsAutomatic is set,
        ''' CanWriteProperty makes it read-only.
        ''' </summary>
        <Validation.Required()> _
        <Validation.StringLength(25)> _
        Public Property TemplateNumber() As String
            Get
                Return GetProperty(_TemplateNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TemplateNumberProperty, value)
            End Set
        End Property
        <Validation.StringLength(100)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property
        <Validation.StringLength(25)> _
        Public Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property
        Public Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsActiveProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Writes are allowed only when automatic numbering is configured for this type, as
        ''' enforced in CanWriteProperty.
        ''' </summary>
        Public Property IsAutomatic() As Boolean Implements IAutoNoOverride.IsAutomatic
            Get
                Return GetProperty(_IsAutomaticProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsAutomaticProperty, value)
            End Set
        End Property
        <Validation.PositiveRange(100)> _
        Public Property DiscountPercentage() As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_DiscountPercentageProperty, value)
            End Set
        End Property

#End Region

#Region "As User Defined"

        Public Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property
        Public Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property
        Public Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SalesRepresentativeProperty, value)
            End Set
        End Property

#End Region

#Region "Customer Defaults"

        <Validation.StringLength(255)> _
        Public Property Instructions() As String
            Get
                Return GetProperty(_InstructionsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_InstructionsProperty, value)
            End Set
        End Property
        Public Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

#End Region

#End Region

#Region "Lines Collection"

        ''' <summary>
        ''' ReadProperty skips the authorization check that GetProperty makes, so the lines are
        ''' always readable.
        ''' </summary>
        Public ReadOnly Property Lines() As SalesTemplateLineList
            Get
                Return ReadProperty(_LinesProperty)
            End Get
        End Property

        ''' <summary>
        ''' A newly added line starts with the header discount percentage.
        ''' </summary>
        Friend Sub UpdateNewLineValues(ByVal NewLine As SalesTemplateLine)

            Me.Lines.LastOrDefault()

            NewLine.DiscountPercentage = Me.DiscountPercentage

        End Sub

        ''' <summary>
        ''' No rule in this class copies a header discount change onto existing lines, so callers
        ''' use this method to overwrite every line's discount with the header value.
        ''' </summary>
        Public Sub UpdateLineDiscountValues()

            For Each objLine As SalesTemplateLine In Me.Lines
                objLine.DiscountPercentage = Me.DiscountPercentage
            Next

        End Sub

#End Region

#Region "Delivery Manangement"

        ''' <summary>
        ''' Holds ID of sales order delivery address
        ''' </summary>
        Public ReadOnly Property DeliveryAddressId() As Integer
            Get
                Return GetProperty(_DeliveryAddressIdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Loaded once by template id and the stored delivery address id, then cached for the
        ''' object's lifetime.
        ''' </summary>
        Public ReadOnly Property DeliveryAddress() As DeliveryAddressDetailInfoList
            Get
                If FieldManager.FieldExists(_DeliveryAddressProperty) = False Then
                    LoadProperty(_DeliveryAddressProperty, DeliveryAddressDetailInfoList.GetList(Me.Id, Me.DeliveryAddressId))
                End If
                Return GetProperty(_DeliveryAddressProperty)
            End Get
        End Property
        ''' <summary>
        ''' Unlike DeliveryAddress, this reads the current customer's addresses, so it follows any
        ''' change of customer.
        ''' </summary>
        Public ReadOnly Property DeliveryAddressList() As DeliveryAddressDetailInfoList
            Get
                Return Me.CustomerDetails.DeliveryAddress
            End Get
        End Property

#End Region

#Region "Customer Management"

        ''' <summary>
        ''' SetProperty is skipped when the value is unchanged, so the customer rules (reloading
        ''' details and overwriting header rep and analysis code) run only on a real change.
        ''' </summary>
        Public Property Customer() As Integer
            Get
                Return GetProperty(_CustomerProperty)
            End Get
            Set(ByVal value As Integer)
                If Not value = Me.Customer Then
                    SetProperty(_CustomerProperty, value)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Loaded lazily for the current customer. CustomerValueUpdated replaces it whenever the
        ''' customer changes, so the cached value follows the customer.
        ''' </summary>
        Public ReadOnly Property CustomerDetails() As CustomerDetailInfo
            Get
                If FieldManager.FieldExists(_CustomerDetailsProperty) = False Then
                    LoadProperty(_CustomerDetailsProperty, CustomerDetailInfo.GetObject(Me.Customer))
                End If
                Return GetProperty(_CustomerDetailsProperty)
            End Get
        End Property
        ''' <summary>
        ''' Uses the currency of the customer's group when the customer details are valid, and
        ''' otherwise the currency from the user default manager. Fetch passes it to the line list,
        ''' and save sends its id.
        ''' </summary>
        Public ReadOnly Property CurrencyDetails() As Common.CurrencyDetailInfo
            Get
                Return If(CustomerDetails.IsValid, CustomerDetails.Group.Currency, UserDefaultManager.GetManager().CM.Currency)
            End Get
        End Property

#End Region

#Region "Pricing Detail"

        Public Property PriceEntryMode() As TransactionPriceMode
            Get
                Return GetProperty(_PriceEntryModeProperty)
            End Get
            Set(ByVal value As TransactionPriceMode)
                SetProperty(_PriceEntryModeProperty, value)
            End Set
        End Property
        Public Property FixedPriceTemplate() As Boolean
            Get
                Return GetProperty(_FixedPriceTemplateProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_FixedPriceTemplateProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Reports whether an auto number generator is configured for this type. It is private, but
        ''' callers can still reach it through IAutoNoOverride.
        ''' </summary>
        Private ReadOnly Property UseAutomaticNumbering() As Boolean Implements IAutoNoOverride.UseAutomaticNumbering
            Get
                Return TransactionAutoNumber.UseAutoGenerator(Me.GetType)
            End Get
        End Property

#End Region

#Region "Extended Properties"

        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property
        ''' <summary>
        ''' The object type name is built from the enum: ObjectType.SalesTemplate gives
        ''' "SalesTemplate", and appending "Line" gives "SalesTemplateLine". The list is requested
        ''' with id 0 and cached after the first read.
        ''' </summary>
        Public ReadOnly Property LinesExtendedProperties() As ExtendedPropertyTemplateItemInfoList
            Get
                If FieldManager.FieldExists(_LinesExtendedPropertiesProperty) = False Then
                    LoadProperty(_LinesExtendedPropertiesProperty, ExtendedPropertyTemplateItemInfoList.GetList(String.Format("{0}Line", System.Enum.GetName(GetType(ObjectType), ObjectType.SalesTemplate)), 0))
                End If
                Return GetProperty(_LinesExtendedPropertiesProperty)
            End Get
        End Property

#End Region

#Region " Shared Properties"

        ''' <summary>
        ''' Properties are matched by their string names, so renaming TemplateNumber or IsAutomatic
        ''' means updating these literals. Every other property goes straight to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName.Equals("TemplateNumber") Then

                If Me.IsAutomatic Then
                    Return False
                End If

            ElseIf propertyName.Equals("IsAutomatic") Then

                If Not Me.UseAutomaticNumbering Then
                    Return False
                End If

            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region "Business Object Management"

        ''' <summary>
        ''' Rules with a lower priority number run first. That is how CustomerValueUpdated (0)
        ''' refreshes the customer details before CustomerValidated (1) checks them.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Rejects a template number that already exists in the SalesTemplateNumber column of
            ' [dr].[SalesTemplate], using the SalesTemplateId column to tell this record apart
            ' from others.
            ValidationRules.AddRule(Of SalesTemplate, Validation.CommonRules.NoDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicatesAllowed, New Validation.CommonRules.NoDuplicatesAllowedArgs(_TemplateNumberProperty, "[dr].[SalesTemplate]", "SalesTemplateNumber", "SalesTemplateId", Nothing))

            ValidationRules.AddRule(Of SalesTemplate)(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)

            ValidationRules.AddRule(Of SalesTemplate)(AddressOf ProjectValueUpdated, _ProjectProperty, 0)
            ValidationRules.AddRule(Of SalesTemplate)(AddressOf ProjectRequired, _ProjectProperty)

            ValidationRules.AddRule(Of SalesTemplate)(AddressOf AnalysisCodeValueUpdated, _AnalysisCodeProperty, 0)
            ValidationRules.AddRule(Of SalesTemplate)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)

            ValidationRules.AddRule(Of SalesTemplate)(AddressOf SalesRepresentativeValueUpdated, _SalesRepresentativeProperty, 0)
            ValidationRules.AddRule(Of SalesTemplate)(AddressOf SalesRepresentativeRequired, _SalesRepresentativeProperty)

            ValidationRules.AddRule(Of SalesTemplate)(AddressOf CustomerValidated, _CustomerProperty, 1)
            ValidationRules.AddRule(Of SalesTemplate)(AddressOf CustomerValueUpdated, _CustomerProperty, 0)

            ValidationRules.AddRule(Of SalesTemplate)(AddressOf ReferenceRequired, _ReferenceProperty)

            ValidationRules.AddRule(Of SalesTemplate)(AddressOf PriceEntryModeChanged, _PriceEntryModeProperty, 0)


            ' Changing Customer also reruns the Reference rules, so ReferenceRequired reflects the
            ' new customer's requirement.
            ValidationRules.AddDependentProperty(_CustomerProperty, _ReferenceProperty)

        End Sub

        ''' <summary>
        ''' Turns a loaded template into an unsaved copy. It marks the object new, gives it a fresh
        ''' temporary id, resets the number according to the numbering setup, forces it active and
        ''' reruns all rules. The lines are left as they are.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew

            MarkNew()
            SetProperty(_IdProperty, GetNextId())

            If UseAutomaticNumbering Then
                LoadProperty(_TemplateNumberProperty, TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)
            Else
                LoadProperty(_TemplateNumberProperty, String.Empty)
            End If

            SetProperty(_IsActiveProperty, True)

            CheckRules(ValidationRuleState.OnFetch)

        End Sub

#End Region

#Region "Factory Methods"

        Private Sub New()
            'Prevent Direct Creation
        End Sub

        ''' <summary>
        ''' Goes through the parameterless DataPortal_Create, which runs locally.
        ''' </summary>
        Public Shared Function NewObject() As SalesTemplate
            Return DataPortal.Create(Of SalesTemplate)()
        End Function

        ''' <summary>
        ''' The DataPortal picks the create overload by argument type, so the order reaches
        ''' DataPortal_Create through its ISalesTransaction interface.
        ''' </summary>
        Public Shared Function NewObject(ByVal sourceTransaction As SalesOrder) As SalesTemplate
            Return DataPortal.Create(Of SalesTemplate)(sourceTransaction)
        End Function

        ''' <summary>
        ''' Looks up the id with a parameterised scalar query on the template number. No match
        ''' throws DoesNotExistException; a match is loaded through the id-based GetObject.
        ''' </summary>
        Public Overloads Shared Function GetObject(ByVal templateNumber As String) As SalesTemplate

            Dim objId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1} WHERE {2} = @TemplateNumber", _
                                        "SalesTemplateId", _
                                        "[dr].[SalesTemplate]", _
                                        "SalesTemplateNumber"), _
                                    "@TemplateNumber", templateNumber)

            If objId.HasValue Then
                Return GetObject(objId.Value)
            Else
                Throw New DoesNotExistException(GetType(SalesTemplate))
            End If

        End Function

#End Region

#Region "Data Access Methods"

        ''' <summary>
        ''' RunLocal keeps creation on the client. The id from GetNextId is only temporary;
        ''' DoInsertUpdate replaces it with the database id on the first save.
        ''' </summary>
        <RunLocal()> _
        Private Overloads Sub DataPortal_Create()

            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_IsActiveProperty, True)
            LoadProperty(_LinesProperty, SalesTemplateLineList.NewList())

            If UseAutomaticNumbering Then
                LoadProperty(_TemplateNumberProperty, TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)
            End If

            ' The extended properties are loaded for this type with id 0, since the template has
            ' no database id yet.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesTemplate).Name, 0))

            ' With the OnFetch state, every ValueUpdated rule returns early, so only the
            ' validation rules can produce broken rules here.
            CheckRules(ValidationRuleState.OnFetch)

            MyBase.DataPortal_Create()

        End Sub
        ''' <summary>
        ''' Fetching by a plain id forwards to the ReadObjectViewCriteria overload.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesTemplate, Integer))

            DataPortal_Fetch(New ReadObjectViewCriteria(criteria.Value))

        End Sub
        ''' <summary>
        ''' Load from primary data store
        ''' </summary>
        ''' <param name="criteria">Identifier value</param>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ReadObjectViewCriteria)

            ' The procedure returns the header in the first result set and the lines in the next
            ' one.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cm = ctx.Connection.CreateCommand()

                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[dr].[getSalesTemplate]"
                    cm.Parameters.AddWithValue("@SalesTemplateId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)

                        If dr.Read() = False Then
                            Throw New DoesNotExistException(GetType(SalesTemplate))
                        End If

                        'Populate Header details

                        LoadProperty(_IdProperty, dr.GetInteger("SalesTemplateId"))
                        ' Customer is loaded before the lines because CurrencyDetails, used when
                        ' the lines are read, lazily loads CustomerDetails from it.
                        LoadProperty(_CustomerProperty, dr.GetInteger("CustomerId"))
                        LoadProperty(_TemplateNumberProperty, dr.GetString("SalesTemplateNumber"))
                        LoadProperty(_ReferenceProperty, dr.GetString("Reference"))
                        LoadProperty(_DescriptionProperty, dr.GetString("Description"))
                        LoadProperty(_IsActiveProperty, dr.GetBoolean("IsActive"))
                        LoadProperty(_FixedPriceTemplateProperty, dr.GetBoolean("IsFixedPrice"))
                        LoadProperty(_DiscountPercentageProperty, dr.GetDecimal("DiscountPercentage"))
                        LoadProperty(_AnalysisCodeProperty, dr.GetInteger("AnalysisCodeId"))
                        LoadProperty(_ProjectProperty, dr.GetInteger("ProjectId"))
                        LoadProperty(_SalesRepresentativeProperty, dr.GetInteger("SalesRepresentativeId"))
                        LoadProperty(_DeliveryAddressIdProperty, dr.GetInteger("DeliveryAddressId"))
                        LoadProperty(_InstructionsProperty, dr.GetString("DeliveryInstructions"))
                        LoadProperty(_NotesProperty, dr.GetString("Notes"))
                        LoadProperty(_DeliveryAddressIdProperty, dr.GetInteger("DeliveryAddressId"))
                        ' IsAutomatic is not stored; it follows the current numbering setup. With
                        ' auto numbering on, a fetched template's number is read-only, yet save
                        ' draws a new number only for new templates.
                        LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)

                        _CreatedBy = dr.GetString("CreatedBy")
                        _CreationDateTime = dr.GetDateTime("CreatedOn")
                        _LastModifiedBy = dr.GetString("LastModifiedBy")
                        _LastModifiedDateTime = dr.GetDateTime("LastModifiedOn")

                        'Get First resultset of sales transaction lines
                        dr.NextResult()
                        LoadProperty(_LinesProperty, SalesTemplateLineList.GetList(dr, Me.CurrencyDetails))

                        'Get Extended Properties data
                        LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesTemplate).Name, Me.Id))

                        ' Read-only fetches skip rule checking on both the header and the lines.
                        If criteria.ReadObjectMode = False Then
                            CheckRules(ValidationRuleState.OnFetch)
                            Lines.ToList.ForEach(Sub(o) o.CheckRules(ValidationRuleState.OnFetch))
                        End If

                    End Using

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Runs the plain create first for defaults, then copies through public setters so that
        ''' rules fire. The customer is set before the header UD fields, so the customer's default
        ''' rep and analysis code are then overwritten by the transaction's own values.
        ''' </summary>
        Private Overloads Sub DataPortal_Create(ByVal sourceTransaction As Transaction.ISalesTransaction)

            DataPortal_Create()

            'Populate Header details

            Me.Customer = sourceTransaction.Customer
            DiscountPercentage = sourceTransaction.DiscountPercentage
            Reference = sourceTransaction.Reference

            'Populate Customer Default values
            Notes = sourceTransaction.Notes
            Instructions = sourceTransaction.Instructions

            'Populate header level UD fields
            If Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then AnalysisCode = sourceTransaction.AnalysisCode
            If Defaults.DR.ProjectLevel = TransactionLevelMethod.ByHeader Then Project = sourceTransaction.Project
            If Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByHeader Then SalesRepresentative = sourceTransaction.SalesRepresentative

            For Each objSOL As ISalesTransactionLine In sourceTransaction.Lines

                ' Lines of type SV, SB and DP are left out of the template; every other line type
                ' is copied.
                If objSOL.AccountType <> SalesLineType.SV AndAlso _
                    objSOL.AccountType <> SalesLineType.SB AndAlso _
                    objSOL.AccountType <> SalesLineType.DP Then

                    ' AddNew with the account type creates a line of that type. Account2, Location
                    ' and UnitOfMeasure are copied only when that line type allows writing them.
                    Dim templateLine As SalesTemplateLine = Lines.AddNew(objSOL.AccountType)

                    templateLine.Account = objSOL.Account

                    If templateLine.CanWriteProperty("Account2") Then
                        templateLine.Account2 = objSOL.Account2
                    End If

                    templateLine.Description = objSOL.Description
                    templateLine.Notes = objSOL.Notes

                    ' Line-level UD fields are copied only when the defaults keep them per line;
                    ' header-level ones were already set on the header above.
                    If Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then templateLine.AnalysisCode = objSOL.AnalysisCode
                    If Defaults.DR.ProjectLevel = TransactionLevelMethod.ByLine Then templateLine.Project = objSOL.Project
                    If Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByLine Then templateLine.SalesRepresentative = objSOL.SalesRepresentative

                    If templateLine.CanWriteProperty("Location") Then
                        templateLine.Location = objSOL.Location
                    End If

                    If templateLine.CanWriteProperty("UnitOfMeasure") Then
                        templateLine.UnitOfMeasure = objSOL.UnitOfMeasure
                    End If

                    templateLine.Quantity = objSOL.Quantity
                    templateLine.TaxCode = objSOL.TaxCode
                    templateLine.UnitChargeExclusive = objSOL.UnitChargeExclusive
                    templateLine.UnitChargeInclusive = objSOL.UnitChargeInclusive
                    templateLine.DiscountPercentage = objSOL.DiscountPercentage
                    templateLine.ExtendedProperties.CopyExtendedProperties(objSOL)

                End If

            Next

            'Get Extended Properties data
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesTemplate).Name, 0))
            Me.ExtendedProperties.CopyExtendedProperties(sourceTransaction)

            MyBase.DataPortal_Create()

        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate inside a TransactionScope, so the header merge,
        ''' log entry and child saves commit or roll back together.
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
        ''' The application log entry is written before the delete procedure runs, inside the same
        ''' transaction, so a failed delete rolls back the log entry as well.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of SalesTemplate, Integer))

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ApplicationLog.WriteEntry(Convert.ToInt32(criteria.Value), Me.GetType, ApplicationLogAction.Delete)

                Using cm = ctx.Connection.CreateCommand()

                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[dr].[deleteSalesTemplate]"
                    cm.Parameters.AddWithValue("@SalesTemplateId", criteria.Value)
                    cm.ExecuteNonQuery()

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' The merge procedure both inserts and updates. The id and the timestamp are InputOutput
        ''' parameters, so the procedure hands back the stored id and the time it recorded.
        ''' </summary>
        Private Sub DoInsertUpdate()

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cm = ctx.Connection.CreateCommand()

                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[dr].[mergeSalesTemplate]"

                    'Id
                    Dim pId = cm.Parameters.AddWithValue("@SalesTemplateId", Me.Id)
                    pId.Direction = ParameterDirection.InputOutput

                    'Timestamp
                    Dim pTimeStamp = cm.Parameters.AddWithValue("@LastModifiedOn", Date.Now)
                    pTimeStamp.Direction = ParameterDirection.InputOutput

                    'Update the values if they are new and are set to automatic
                    If Me.IsAutomatic AndAlso IsNew Then
                        LoadProperty(_TemplateNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))
                    End If

                    cm.Parameters.AddWithValue("@CustomerId", Me.Customer)
                    cm.Parameters.AddWithValue("@SalesTemplateNumber", TemplateNumber)
                    cm.Parameters.AddWithValue("@Description", Description)
                    cm.Parameters.AddWithValue("@Reference", Reference)
                    cm.Parameters.AddWithValue("@DiscountPercentage", DiscountPercentage)
                    ' The foreign total is worked out at save time from the current lines, for
                    ' example lines totalling 100 and 50 send 150. It is not kept on the object.
                    cm.Parameters.AddWithValue("@ForeignTotal", Me.Lines.Sum(Function(obj) obj.Total))
                    cm.Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
                    cm.Parameters.AddWithValue("@SalesRepresentativeId", SalesRepresentative)
                    cm.Parameters.AddWithValue("@ProjectId", Project)
                    cm.Parameters.AddWithValue("@DeliveryInstructions", Instructions)
                    cm.Parameters.AddWithValue("@DeliveryAddressId", DBNull.Value)
                    cm.Parameters.AddWithValue("@Notes", Notes)
                    cm.Parameters.AddWithValue("@CurrencyId", CurrencyDetails.Id)
                    cm.Parameters.AddWithValue("@IsFixedPrice", FixedPriceTemplate)
                    cm.Parameters.AddWithValue("@IsActive", IsActive)
                    ' The current principal's user name is saved as the modifier and copied into
                    ' the audit field after the call.
                    cm.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                    cm.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    cm.ExecuteNonQuery()
                    _LastModifiedBy = Principal.CurrentPrincipal().UserName
                    _LastModifiedDateTime = Convert.ToDateTime(pTimeStamp.Value)

                    ' IsNew is still true during DataPortal_Insert. For a new template, the
                    ' temporary id is replaced with the database id and the creation audit takes
                    ' the modification values.
                    If IsNew Then
                        LoadProperty(_IdProperty, Convert.ToInt32(pId.Value))
                        _CreatedBy = _LastModifiedBy
                        _CreationDateTime = _LastModifiedDateTime
                    End If

                    ' The log action is Create or Update depending on whether the object was new
                    ' when saved.
                    ApplicationLog.WriteEntry(Convert.ToInt32(pId.Value), Me.GetType, If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))

                    ' Children are saved after the header, so they run after the new header id has
                    ' been loaded.
                    FieldManager.UpdateChildren(Me)

                End Using

            End Using

        End Sub

#End Region

    End Class

End Namespace
