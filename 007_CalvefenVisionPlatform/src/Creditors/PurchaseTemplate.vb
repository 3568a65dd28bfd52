' Defines the purchase template, a reusable header-and-lines record that holds a supplier,
' reference, analysis code, project, discount and template lines to be applied later to purchase
' transactions. New templates come from DataPortal_Create, either blank or copied from a source
' purchase transaction. Existing ones come from DataPortal_Fetch, which reads a header result set
' and then a lines result set. DoInsertUpdate saves both inserts and updates through one merge
' procedure and then saves the child lines. Validation rules keep the header's project and
' analysis code in step with the lines according to the CR defaults, and keep the template number
' in step with automatic numbering.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.ExtendedProperties

Namespace Creditors

    ''' <summary>
    ''' Besides CSLA property storage, the type exposes lock data (ILockableObject), clone-as-new
    ''' support and the automatic-number switch through the interfaces it implements.
    ''' </summary>
    <Serializable()> Public Class PurchaseTemplate
        Inherits CalvefenBusinessBase(Of PurchaseTemplate)
        Implements ILockableObject, ICloneAsNew, IAutoNoOverride, IExtendedProperty

        ''' <summary>
        ''' Holds a value from GetNextId while the template is new, and the database id returned by
        ''' the merge procedure once it is saved.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Description"))
        Protected Shared ReadOnly _TemplateNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("TemplateNumber"))

        Protected Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Supplier"))
        ''' <summary>
        ''' Cached supplier lookup. It is filled lazily by the SupplierDetails getter and reloaded
        ''' by SupplierValueUpdated whenever Supplier changes.
        ''' </summary>
        Private Shared ReadOnly _SupplierDetailsProperty As PropertyInfo(Of SupplierDetailInfo) = RegisterProperty(Of SupplierDetailInfo)(New PropertyInfo(Of SupplierDetailInfo)("SupplierDetails"))

        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Reference"))
        Protected Shared ReadOnly _DeliveryInstructionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("DeliveryInstructions"))
        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("IsActive"))
        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("AnalysisCode"))
        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Project"))
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Notes"))
        ''' <summary>
        ''' Set from ForeignTotal on fetch; on save the total sent to the database is recomputed
        ''' from the line totals rather than read from this field.
        ''' </summary>
        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("Total"))
        Protected Shared ReadOnly _CurrencyIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("CurrencyId"))
        Protected Shared ReadOnly _IsFixedPriceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("IsFixedPrice"))
        Private Shared ReadOnly _PriceEntryModeProperty As PropertyInfo(Of TransactionPriceMode) = RegisterProperty(Of TransactionPriceMode)(New PropertyInfo(Of TransactionPriceMode)("PriceEntryMode"))
        Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("DiscountPercentage"))
        Private Shared ReadOnly _IsAutomaticProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("IsAutomatic"))

        Protected Shared ReadOnly _LinesProperty As PropertyInfo(Of PurchaseTemplateLineList) = RegisterProperty(Of PurchaseTemplateLineList)(New PropertyInfo(Of PurchaseTemplateLineList)("Lines"))
        Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(New PropertyInfo(Of ExtendedPropertyList)("ExtendedProperties"))
        ''' <summary>
        ''' Registered through a lambda instead of a name string; the list itself is loaded on first
        ''' access by the LinesExtendedProperties getter.
        ''' </summary>
        Protected Shared ReadOnly _LinesExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyTemplateItemInfoList) = RegisterProperty(Of ExtendedPropertyTemplateItemInfoList)(Function(p) p.LinesExtendedProperties)

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Also serves as the parent id for extended properties, so a new template's extended
        ''' properties are loaded with parent id 0 until it is saved.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        <StringLength(100)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The Required and length rules, plus the duplicate check added in AddBusinessRules, all
        ''' apply to this number. When automatic numbering is on it holds the generator's default
        ''' text until the save.
        ''' </summary>
        <Required, StringLength(25)>
        Public Property TemplateNumber As String
            Get
                Return GetProperty(_TemplateNumberProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TemplateNumberProperty, value)
            End Set
        End Property

        Public Property Supplier As Integer
            Get
                Return GetProperty(_SupplierProperty)
            End Get
            Set(ByVal value As Integer)
                ' Assigning the same supplier again skips SetProperty, so no rules run;
                ' SupplierValueUpdated then does not reload the details or overwrite the header
                ' analysis code.
                If value <> Supplier Then
                    SetProperty(_SupplierProperty, value)
                End If
            End Set
        End Property

        Public ReadOnly Property SupplierDetails As SupplierDetailInfo
            Get
                ' Loads the supplier details once per object and reuses them afterwards. Supplier
                ' must already be set, because the lookup uses its current value.
                If Not FieldManager.FieldExists(_SupplierDetailsProperty) Then
                    LoadProperty(_SupplierDetailsProperty, SupplierDetailInfo.GetObject(Supplier))
                End If
                Return GetProperty(_SupplierDetailsProperty)
            End Get
        End Property

        Public ReadOnly Property PostalAddress As String
            Get
                ' Address, currency and reference checks all go through SupplierDetails, so
                ' reading any of them may trigger the supplier lookup.
                Return SupplierDetails.PostalAddress.ToString
            End Get
        End Property

        Public ReadOnly Property PhysicalAddress As String
            Get
                Return SupplierDetails.PhysicalAddress.ToString
            End Get
        End Property

        <StringLength(25)>
        Public Property Reference As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        <StringLength(255)>
        Public Property DeliveryInstructions As String
            Get
                Return GetProperty(_DeliveryInstructionsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DeliveryInstructionsProperty, value)
            End Set
        End Property

        Public Property IsActive As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IsActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Returns the same value as TemplateNumber.
        ''' </summary>
        Protected ReadOnly Property TemplateReference As String
            Get
                Return TemplateNumber
            End Get
        End Property

        Public Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        Public Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        Public Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        Public Property Total As Decimal
            Get
                Return GetProperty(_TotalProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_TotalProperty, value)
            End Set
        End Property

        Public Property CurrencyId As Integer
            Get
                Return GetProperty(_CurrencyIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_CurrencyIdProperty, value)
            End Set
        End Property

        Public Property IsFixedPrice As Boolean
            Get
                Return GetProperty(_IsFixedPriceProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IsFixedPriceProperty, value)
            End Set
        End Property

        Protected ReadOnly Property LockDescription As String
            Get
                ' Builds a readable lock label from the friendly type name and the number, for
                ' example the type name followed by a template number such as PT001.
                Return String.Format("{0} {1}", Me.GetType.Name.ToFriendlyName, TemplateNumber)
            End Get
        End Property

        Public Property PriceEntryMode As TransactionPriceMode
            Get
                Return GetProperty(_PriceEntryModeProperty)
            End Get
            Set(value As TransactionPriceMode)
                SetProperty(_PriceEntryModeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Limited to a positive range up to 100. UpdateLineDiscountValues pushes this header value
        ''' onto every line.
        ''' </summary>
        <PositiveRange(100)>
        Public Property DiscountPercentage As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_DiscountPercentageProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Reports whether the auto-number generator is configured for this type. IsAutomatic is
        ''' only the per-object switch, and CanWriteProperty locks that switch when this returns
        ''' False.
        ''' </summary>
        Private ReadOnly Property UseAutomaticNumbering As Boolean Implements IAutoNoOverride.UseAutomaticNumbering
            Get
                Return TransactionAutoNumber.UseAutoGenerator(Me.GetType)
            End Get
        End Property

        Public Property IsAutomatic As Boolean Implements IAutoNoOverride.IsAutomatic
            Get
                Return GetProperty(_IsAutomaticProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IsAutomaticProperty, value)
            End Set
        End Property

        Public ReadOnly Property Lines As PurchaseTemplateLineList
            Get
                ' Uses ReadProperty, so reading the lines skips the authorization check that
                ' GetProperty applies.
                Return ReadProperty(_LinesProperty)
            End Get
        End Property

        Public ReadOnly Property CurrencyDetails As CurrencyDetailInfo
            Get
                ' The currency comes from the supplier's group, not from CurrencyId;
                ' DoInsertUpdate also saves this currency's id.
                Return SupplierDetails.Group.Currency
            End Get
        End Property

        Public ReadOnly Property ExtendedProperties As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        Public ReadOnly Property LinesExtendedProperties As ExtendedPropertyTemplateItemInfoList
            Get
                If Not FieldManager.FieldExists(_LinesExtendedPropertiesProperty) Then
                    ' The template name is the enum name plus "Line", which gives
                    ' "PurchaseTemplateLine". It is loaded with parent id 0, so the list is the
                    ' same for every template.
                    LoadProperty(_LinesExtendedPropertiesProperty, ExtendedPropertyTemplateItemInfoList.GetList(String.Format("{0}Line", [Enum].GetName(GetType(ObjectType), ObjectType.PurchaseTemplate)), 0))
                End If
                Return GetProperty(_LinesExtendedPropertiesProperty)
            End Get
        End Property

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' This is a specialised rule where we will be listening for a change on the IsAutomatic
        ''' property and setting or clearing the TemplateNumber based on its value (True/False)
        ''' </summary>
        Private Shared Function IsAutomaticUpdated(target As PurchaseTemplate, e As RuleArgs) As Boolean
            ' Rules also run on fetch and on clone. Only a real property change should move the
            ' template number.
            If target.RuleState <> ValidationRuleState.PropertyHasChanged Then
                Return True
            End If

            ' Only new templates are touched, so switching the flag on a saved template never
            ' changes its stored number.
            If target.IsNew Then
                If target.IsAutomatic Then
                    target.LoadProperty(_TemplateNumberProperty, TransactionAutoNumber.GetDefaultText)
                ElseIf target.TemplateNumber.Equals(TransactionAutoNumber.GetDefaultText) Then
                    target.LoadProperty(_TemplateNumberProperty, String.Empty)
                End If

                ' LoadProperty does not run rules, so the template number's rules (required,
                ' length, duplicate) are re-checked here by hand.
                target.CheckRules(ValidationRuleState.PropertyHasChanged, _TemplateNumberProperty)
            End If

            Return True
        End Function

        Private Shared Function ReferenceRequired(target As PurchaseTemplate, e As RuleArgs) As Boolean
            ' The rule passes when the supplier details are not valid, when the supplier does not
            ' require a reference, or when a reference is present. Only a valid supplier that
            ' needs a reference and a blank reference reach the message.
            If Not target.SupplierDetails.IsValid OrElse Not target.SupplierDetails.ReferenceRequired OrElse Not String.IsNullOrWhiteSpace(target.Reference) Then
                Return True
            End If

            ' Information severity reports the message without making the template invalid; the
            ' reference is enforced only when the template is applied.
            e.Severity = RuleSeverity.Information
            e.Description = "Reference will be required when applying template to a purchase transaction"
            Return False
        End Function

        Private Shared Function ProjectRequired(target As PurchaseTemplate, e As RuleArgs) As Boolean
            ' Applies only when the CR defaults force a project and keep projects at header level.
            ' A project of 0 then shows the message.
            If Not target.Defaults.CR.ForceProject OrElse Not target.Defaults.CR.ProjectLevel = TransactionLevelMethod.ByHeader Then
                Return True
            End If

            e.Severity = RuleSeverity.Information
            e.Description = "A project will be required when applying template to a purchase transaction"
            Return target.Project <> 0
        End Function

        Private Shared Function ProjectValueUpdated(target As PurchaseTemplate, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.PropertyHasChanged Then
                Return True
            End If

            ' List-changed events are turned off while the lines are updated in bulk, so bound
            ' views are not refreshed once per line. They are turned back on afterwards.
            target.Lines.RaiseListChangedEvents = False
            ' When projects are kept per line, a header project is reset to 0. That assignment
            ' goes through the setter again, but the Project <> 0 test stops a second reset.
            If target.Defaults.CR.ProjectLevel <> TransactionLevelMethod.ByHeader AndAlso target.Project <> 0 Then
                target.Project = 0
            ElseIf target.Defaults.CR.ProjectLevel = TransactionLevelMethod.ByHeader Then
                ' At header level, every line gets the header's project, so a header project of 12
                ' gives 12 on all lines.
                For Each line As PurchaseTemplateLine In target.Lines
                    line.Project = target.Project
                Next
            End If
            target.Lines.RaiseListChangedEvents = True

            Return True
        End Function

        Private Shared Function AnalysisCodeRequired(target As PurchaseTemplate, e As RuleArgs) As Boolean
            If Not target.Defaults.CR.ForceAnalysisCode OrElse Not target.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                Return True
            End If

            e.Severity = RuleSeverity.Information
            e.Description = "An analysis code will be required when applying template to a purchase transaction"
            Return target.AnalysisCode <> 0
        End Function

        Private Shared Function AnalysisCodeValueUpdated(target As PurchaseTemplate, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.PropertyHasChanged Then
                Return True
            End If

            target.Lines.RaiseListChangedEvents = False
            ' Mirrors ProjectValueUpdated: a header code is cleared when codes are kept per line,
            ' and pushed to all lines when they are kept at header level.
            If target.Defaults.CR.AnalysisCodeLevel <> TransactionLevelMethod.ByHeader AndAlso target.AnalysisCode <> 0 Then
                target.AnalysisCode = 0
            ElseIf target.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                For Each line As PurchaseTemplateLine In target.Lines
                    line.AnalysisCode = target.AnalysisCode
                Next
            End If
            target.Lines.RaiseListChangedEvents = True

            Return True
        End Function

#End Region

#Region " Add Business Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The duplicate check looks up the template number in the PurchaseTemplateNumber
            ' column of [cr].[PurchaseTemplate], keyed by PurchaseTemplateId.
            ValidationRules.AddRule(Of PurchaseTemplate, NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_TemplateNumberProperty, "[cr].[PurchaseTemplate]", "PurchaseTemplateNumber", "PurchaseTemplateId", Nothing))
            ValidationRules.AddRule(Of PurchaseTemplate)(AddressOf IsAutomaticUpdated, _IsAutomaticProperty)

            ' Priority 0 runs the value-updated rule, which syncs the lines, before the priority-1
            ' default rule that reports a missing project.
            ValidationRules.AddRule(Of PurchaseTemplate)(AddressOf ProjectValueUpdated, _ProjectProperty, 0)
            ValidationRules.AddRule(Of PurchaseTemplate)(AddressOf ProjectRequired, _ProjectProperty)

            ValidationRules.AddRule(Of PurchaseTemplate)(AddressOf AnalysisCodeValueUpdated, _AnalysisCodeProperty, 0)
            ValidationRules.AddRule(Of PurchaseTemplate)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)

            ' SupplierValueUpdated runs at priority 0, before this priority-1 rule, so the Active
            ' check sees the details reloaded for the new supplier.
            ValidationRules.AddRule(Of PurchaseTemplate)(AddressOf SupplierValidated, _SupplierProperty, 1)
            ValidationRules.AddRule(Of PurchaseTemplate)(AddressOf SupplierValueUpdated, _SupplierProperty, 0)

            ValidationRules.AddRule(Of PurchaseTemplate)(AddressOf ReferenceRequired, _ReferenceProperty)
            ' Changing the supplier re-runs the Reference rules, so the reference message appears
            ' or disappears for the new supplier's setting.
            ValidationRules.AddDependentProperty(_SupplierProperty, _ReferenceProperty)
        End Sub

#End Region

        Private Shared Function SupplierValidated(target As PurchaseTemplate, e As RuleArgs) As Boolean
            ' No supplier chosen yet (0) is not reported here.
            If target.Supplier = 0 Then Return True

            If Not target.SupplierDetails.Active Then
                e.Description = "Supplier is not active"
                Return False
            End If

            Return True
        End Function

        Private Shared Function SupplierValueUpdated(target As PurchaseTemplate, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.PropertyHasChanged Then
                Return True
            End If

            ' Reloads the details explicitly, because the lazy getter would keep returning the
            ' cached details of the previous supplier.
            target.LoadProperty(_SupplierDetailsProperty, SupplierDetailInfo.GetObject(target.Supplier))
            ' At header level, the supplier's analysis code replaces the header code. The setter
            ' then runs AnalysisCodeValueUpdated, which copies the code to the lines.
            If target.Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then
                target.AnalysisCode = target.SupplierDetails.AnalysisCode
            End If

            Return True
        End Function

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Public Shared Function NewObject() As PurchaseTemplate
            Return DataPortal.Create(Of PurchaseTemplate)()
        End Function

        Public Shared Function NewObject(ByVal sourceTransaction As PurchaseOrder) As PurchaseTemplate
            Return DataPortal.Create(Of PurchaseTemplate)(sourceTransaction)
        End Function

        Public Overloads Shared Function GetObject(ByVal templateNumber As String) As PurchaseTemplate
            ' Looks up the id by template number with a parameterised scalar query, then loads the
            ' full object through the id overload. If no row matches, DoesNotExistException is
            ' thrown.
            Dim purchaseTemplateId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1} WHERE {2} = @TemplateNumber", "PurchaseTemplateId", "[cr].[PurchaseTemplate]", "PurchaseTemplateNumber"), "@TemplateNumber", templateNumber)
            If purchaseTemplateId.HasValue Then Return GetObject(purchaseTemplateId.Value)

            Throw New DoesNotExistException(GetType(PurchaseTemplate))
        End Function

#End Region

#Region " Data Access "

#Region " Fetch "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of PurchaseTemplate, Integer))
            ' Fetching by plain id is forwarded to the view-criteria overload built from the same
            ' id value.
            DataPortal_Fetch(New ReadObjectViewCriteria(criteria.Value))
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As ReadObjectViewCriteria)
            Using Mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Cmd As SqlClient.SqlCommand = Mgr.Connection.CreateCommand
                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.CommandText = "[cr].[getPurchaseTemplate]"
                    ' The stored procedure returns two result sets: the header row first and the
                    ' line rows second.
                    Cmd.Parameters.AddWithValue("@PurchaseTemplateId", criteria.Value)

                    Using Dr As New ExtendedSafeDataReader(Cmd.ExecuteReader)
                        If Not Dr.Read Then
                            Throw New DoesNotExistException(GetType(PurchaseTemplate))
                        End If

                        LoadProperty(_IdProperty, Dr.GetInteger("PurchaseTemplateId"))
                        LoadProperty(_TemplateNumberProperty, Dr.GetString("PurchaseTemplateNumber"))
                        LoadProperty(_SupplierProperty, Dr.GetInteger("SupplierId"))
                        LoadProperty(_IsActiveProperty, Dr.GetBoolean("IsActive"))
                        LoadProperty(_DescriptionProperty, Dr.GetString("Description"))
                        LoadProperty(_ReferenceProperty, Dr.GetString("Reference"))
                        LoadProperty(_DeliveryInstructionsProperty, Dr.GetString("DeliveryInstructions"))
                        LoadProperty(_AnalysisCodeProperty, Dr.GetInteger("AnalysisCodeId"))
                        LoadProperty(_ProjectProperty, Dr.GetInteger("ProjectId"))
                        LoadProperty(_NotesProperty, Dr.GetString("Notes"))
                        LoadProperty(_CurrencyIdProperty, Dr.GetInteger("CurrencyId"))
                        LoadProperty(_IsFixedPriceProperty, Dr.GetBoolean("IsFixedPrice"))
                        LoadProperty(_TotalProperty, Dr.GetDecimal("ForeignTotal"))
                        LoadProperty(_DiscountPercentageProperty, Dr.GetDecimal("DiscountPercentage"))
                        ' IsAutomatic is not read from the database; it reflects the current
                        ' generator setting for this type.
                        LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)

                        _CreatedBy = Dr.GetString("CreatedBy")
                        _CreationDateTime = Dr.GetDateTime("CreatedOn")
                        _LastModifiedBy = Dr.GetString("LastModifiedBy")
                        _LastModifiedDateTime = Dr.GetDateTime("LastModifiedOn")

                        ' Moves the reader to the lines result set. Supplier was loaded above, so
                        ' CurrencyDetails can resolve the supplier's currency for the lines.
                        Dr.NextResult()
                        LoadProperty(_LinesProperty, PurchaseTemplateLineList.GetList(Dr, CurrencyDetails))
                        LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseTemplate).Name, Id))

                        ' In read-object mode rule checking is skipped; otherwise the header and
                        ' each line are validated with the OnFetch state, so the
                        ' PropertyHasChanged rules return early.
                        If Not criteria.ReadObjectMode Then
                            CheckRules(ValidationRuleState.OnFetch)
                            Lines.ToList.ForEach(Sub(o As PurchaseTemplateLine) o.CheckRules(ValidationRuleState.OnFetch))
                        End If
                    End Using
                End Using
            End Using
        End Sub

#End Region

#Region " Create "

        Private Sub DataPortal_Create(ByVal sourceTransaction As IPurchaseTransaction)
            ' Starts from a blank template, with id, lines, active flag and numbering set up,
            ' before values are copied from the source transaction.
            DataPortal_Create()

            ' These assignments go through the property setters, so the change rules run. Setting
            ' Supplier reloads the details and may set the header analysis code before the
            ' source's own code is copied below.
            Supplier = sourceTransaction.Supplier
            Reference = sourceTransaction.Reference
            Notes = sourceTransaction.Notes
            DeliveryInstructions = sourceTransaction.DeliveryInstructions

            ' When the generator is in use, the number starts as the generator's placeholder text;
            ' the real number is assigned at the first save.
            If TransactionAutoNumber.UseAutoGenerator(Me.GetType) Then LoadProperty(_TemplateNumberProperty, TransactionAutoNumber.GetDefaultText)

            ' The header analysis code and project are copied only at header level; setting them
            ' pushes the values onto the lines through the value-updated rules.
            If Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then AnalysisCode = sourceTransaction.AnalysisCode
            If Defaults.CR.ProjectLevel = TransactionLevelMethod.ByHeader Then Project = sourceTransaction.Project

            For Each line As IPurchaseTransactionLine In sourceTransaction.Lines
                ' Source lines whose account type is JC, JS, FA or SV are not copied to the
                ' template.
                If line.AccountType <> PurchaseLineType.JC AndAlso line.AccountType <> PurchaseLineType.JS AndAlso line.AccountType <> PurchaseLineType.FA AndAlso line.AccountType <> PurchaseLineType.SV Then
                    ' criteria is set to not copy from a job creditor template
                    ' hence the lines do not need to be copied as well
                    Dim templateLine As PurchaseTemplateLine = Me.Lines.AddNew(line.AccountType)
                    templateLine.Account = line.Account
                    templateLine.Description = line.Description
                    templateLine.Notes = line.Notes

                    ' Analysis code and project are copied per line only when the CR defaults keep
                    ' them at line level. At header level they were set on the header above.
                    If Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then templateLine.AnalysisCode = line.AnalysisCode
                    If Defaults.CR.ProjectLevel = TransactionLevelMethod.ByLine Then templateLine.Project = line.Project

                    ' Location and unit of measure are copied only for IC lines.
                    If templateLine.AccountType = PurchaseLineType.IC Then
                        templateLine.Location = line.Location
                        templateLine.UnitOfMeasure = line.UnitOfMeasure
                    End If

                    templateLine.Quantity = line.Quantity
                    templateLine.TaxCode = line.TaxCode

                    ' Both the exclusive and the inclusive unit cost are copied, along with the
                    ' line's discount percentage.
                    templateLine.UnitCostExclusive = line.UnitCostExclusive
                    templateLine.UnitCostInclusive = line.UnitCostInclusive
                    templateLine.DiscountPercentage = line.DiscountPercentage

                    ' Copy extended properties
                    templateLine.ExtendedProperties.CopyExtendedProperties(CType(line, IExtendedProperty))
                End If
            Next
            ' The header's extended properties are reloaded for parent id 0 and then filled from
            ' the source transaction's values.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseTemplate).Name, 0))

            ExtendedProperties.CopyExtendedProperties(CType(sourceTransaction, IExtendedProperty))
            MyBase.DataPortal_Create()
        End Sub

        <RunLocal()> _
        Private Sub DataPortal_Create()
            ' Numbering starts in automatic mode when the generator is configured; the placeholder
            ' text is replaced by TransactionAutoNumber.GetNext during the first insert.
            If UseAutomaticNumbering Then
                LoadProperty(_TemplateNumberProperty, TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)
            End If

            ' New templates start active, with an empty line list and extended properties loaded
            ' for parent id 0.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_IsActiveProperty, True)
            LoadProperty(_LinesProperty, PurchaseTemplateLineList.NewList)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseTemplate).Name, 0))
            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region " Insert / Update "

        ''' <summary>
        ''' Insert and update share DoInsertUpdate and run inside a transaction scope, so the header
        ''' and child saves commit or roll back together.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

#End Region

#Region " Delete "

        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of PurchaseTemplate, Integer))
            Using Mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' Writes the delete log entry before the stored procedure runs, inside the same
                ' transaction scope.
                ApplicationLog.WriteEntry(CInt(criteria.Value), Me.GetType, ApplicationLogAction.Delete)

                Using Cmd As SqlClient.SqlCommand = Mgr.Connection.CreateCommand
                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.CommandText = "[cr].[deletePurchaseTemplate]"
                    Cmd.Parameters.AddWithValue("@PurchaseTemplateId", CInt(criteria.Value))
                    Cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

#Region " Common Insert Update "

        Private Sub DoInsertUpdate()
            Using Mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Cmd As SqlClient.SqlCommand = Mgr.Connection.CreateCommand
                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.CommandText = "[cr].[mergePurchaseTemplate]"

                    ' The id is passed in and also read back, so a new row's database id replaces
                    ' the value from GetNextId.
                    Dim idParam As System.Data.SqlClient.SqlParameter = Cmd.Parameters.AddWithValue("@PurchaseTemplateId", Id)
                    idParam.Direction = ParameterDirection.InputOutput
                    ' Sends the current local time and receives the stored modification timestamp,
                    ' which then becomes the object's last-modified time.
                    Dim lastModifiedOnParam As System.Data.SqlClient.SqlParameter = Cmd.Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
                    lastModifiedOnParam.Direction = ParameterDirection.InputOutput

                    ' The real auto number is taken only on the first save and just before the
                    ' number parameter is added, so the database stores the generated value and
                    ' not the placeholder.
                    If IsAutomatic AndAlso IsNew Then LoadProperty(_TemplateNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))

                    Cmd.Parameters.AddWithValue("@PurchaseTemplateNumber", TemplateNumber)
                    Cmd.Parameters.AddWithValue("@SupplierId", Supplier)
                    Cmd.Parameters.AddWithValue("@IsActive", IsActive)
                    Cmd.Parameters.AddWithValue("@Description", Description)
                    Cmd.Parameters.AddWithValue("@Reference", Reference)
                    Cmd.Parameters.AddWithValue("@DeliveryInstructions", DeliveryInstructions)
                    Cmd.Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
                    Cmd.Parameters.AddWithValue("@ProjectId", Project)
                    Cmd.Parameters.AddWithValue("@Notes", Notes)
                    Cmd.Parameters.AddWithValue("@CurrencyId", CurrencyDetails.Id)
                    Cmd.Parameters.AddWithValue("@IsFixedPrice", IsFixedPrice)
                    ' ForeignTotal is the sum of the line totals at save time; lines totalling
                    ' 100.00 and 25.50 store 125.50.
                    Cmd.Parameters.AddWithValue("@ForeignTotal", Lines.Sum(Function(obj) obj.Total))
                    Cmd.Parameters.AddWithValue("@DiscountPercentage", DiscountPercentage)
                    Cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                    Cmd.Parameters.AddWithValue("@ApplicationKey", "Vision453609U")
                    Cmd.ExecuteNonQuery()

                    _LastModifiedBy = Principal.CurrentPrincipal.UserName
                    _LastModifiedDateTime = CDate(lastModifiedOnParam.Value)

                    ' IsNew still reflects the state before this save, which is how the log picks
                    ' Insert or Update.
                    ApplicationLog.WriteEntry(CInt(idParam.Value), Me.GetType, If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))

                    ' For a new row the returned id is stored, and the creation stamps are copied
                    ' from the modification stamps just written.
                    If IsNew Then
                        LoadProperty(_IdProperty, CInt(idParam.Value))

                        _CreatedBy = _LastModifiedBy
                        _CreationDateTime = _LastModifiedDateTime
                    End If

                    ' Children are saved after the header, so the lines see the header's final id.
                    FieldManager.UpdateChildren(Me)
                End Using
            End Using
        End Sub

#End Region

#End Region

        Private ReadOnly Property DescriptionInterface As String Implements ILockableObject.Description
            Get
                ' The lock description is the bare template number, not the LockDescription text.
                Return GetProperty(_TemplateNumberProperty)
            End Get
        End Property

        Private ReadOnly Property IdInterface As Integer Implements ILockableObject.Id
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            ' Turns the copy into an unsaved object: it gets a fresh id, and its number is reset
            ' to the placeholder or to empty.
            MarkNew()

            SetProperty(_IdProperty, GetNextId)
            If UseAutomaticNumbering Then
                LoadProperty(_TemplateNumberProperty, TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)
            Else
                LoadProperty(_TemplateNumberProperty, String.Empty)
            End If
            SetProperty(_IsActiveProperty, True)

            ' Re-validates with the OnFetch state, so the PropertyHasChanged rules leave the lines
            ' and numbers as they are.
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

        Friend Sub UpdateNewLineValues(ByVal NewLine As PurchaseTemplateLine)
            ' The new line takes the header's discount percentage whether or not it is the first
            ' line.
            If Me.Lines.LastOrDefault Is Nothing Then
                ' case its the first line on Transaction
                NewLine.DiscountPercentage = Me.DiscountPercentage
            Else
                NewLine.DiscountPercentage = Me.DiscountPercentage
            End If
        End Sub

        Public Sub UpdateLineDiscountValues()
            For Each line As PurchaseTemplateLine In Lines
                line.DiscountPercentage = DiscountPercentage
            Next
        End Sub

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' TemplateNumber cannot be edited while automatic numbering is on, and IsAutomatic
            ' cannot be edited when no generator is configured for this type. Every other property
            ' falls back to the base check.
            If propertyName.Equals("TemplateNumber") AndAlso IsAutomatic Then Return False
            If propertyName.Equals("IsAutomatic") AndAlso Not UseAutomaticNumbering Then Return False

            Return MyBase.CanWriteProperty(propertyName)
        End Function

    End Class

End Namespace
