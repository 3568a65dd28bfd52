' Models one line of a debtor sales template as a CSLA child object. It holds the account,
' quantity, unit and total charges both exclusive and inclusive of tax, the discount and the tax,
' and reaches the owning SalesTemplate through its SalesTemplateLineList parent for customer
' currency, price entry mode and debtor defaults. Setting a price, quantity, discount or tax code
' triggers registered rules. Those rules use LoadProperty to fill the counterpart values and
' recompute tax, so they do not re-trigger one another. OnFetch loads a line from a data reader,
' OnInsertUpdate merges it through a stored procedure and OnDeleteSelf removes it. Several rules
' and the rounding setters need the parent chain, so a detached line skips those rules or falls
' back to defaults.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction.TaxEngine
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors

    ''' <summary>
    ''' Serializable is needed because CSLA's Clone, which Copy uses, copies the whole object graph
    ''' by serialization.
    ''' </summary>
    <Serializable()> _
    Public Class SalesTemplateLine
        Inherits CalvefenGeneralBusinessBase(Of SalesTemplateLine)
        Implements ICloneAsNew, IExtendedProperty

        ''' <summary>
        ''' Holds the full result of the last tax calculation made by CalculateTax; only its
        ''' TotalTax is exposed, through the Tax property.
        ''' </summary>
        Private vTaxResult As New TaxResult

        ''' <summary>
        ''' Transaction identifier
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
        ''' <see cref="Id"/>
        <System.ComponentModel.DataObjectField(True, True)> _
        Public Overrides ReadOnly Property Id() As Integer Implements IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property LineNo() As Integer
            Get
                ' A line that is not yet in a list reports Integer.MaxValue, which places it after
                ' any positioned line.
                If Parent Is Nothing Then Return Integer.MaxValue

                ' This is the one-based position in the owning list, so the first line (index 0)
                ' reports 1. It is sent as @LineNo on save, so reordering lines changes what is
                ' stored.
                Return DirectCast(Parent, IList).IndexOf(Me) + 1
            End Get
        End Property

        ''' <summary>
        ''' Account Type
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of Enumerations.SalesLineType) = RegisterProperty(Of Enumerations.SalesLineType)(Function(p) p.AccountType)
        ''' <see cref="AccountType"/>
        <Required()> _
        Public Property AccountType() As Enumerations.SalesLineType
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
            Set(ByVal value As Enumerations.SalesLineType)
                SetProperty(_AccountTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Account)
        ''' <see cref="Account"/>
        <Required()> _
        Public Property Account() As Integer
            Get
                Return GetProperty(_AccountProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AccountProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Account2
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _Account2Property As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Account2)
        ''' <see cref="Account2"/>
        Public Property Account2() As Integer
            Get
                Return GetProperty(_Account2Property)
            End Get
            Set(ByVal value As Integer)
                ' Skips SetProperty when the value is unchanged. CanWriteProperty denies writes to
                ' Account2 in any case, so values arrive through LoadProperty, as in OnFetch.
                If value = Account2 Then Return
                SetProperty(_Account2Property, value)
            End Set
        End Property

        ''' <summary>
        ''' Description
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Description)
        ''' <see cref="Description "/>
        <Required(), StringLength(100)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Project
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Project)
        ''' <see cref="Project"/>
        Public Overridable Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Analysis Code
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.AnalysisCode)
        ''' <see cref="AnalysisCode"/>
        Public Property AnalysisCode() As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Sales Representative
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.SalesRepresentative)
        ''' <see cref="SalesRepresentative"/>
        Public Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SalesRepresentativeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Quantity
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Quantity)
        ''' <see cref="Quantity"/>
        Public Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Quantity is held to four decimal places with midpoints rounded away from zero,
                ' so 1.23455 becomes 1.2346. Setting it fires QuantityChanged, then CalculateTax,
                ' then ValidateNegativeQuantity, in rule-priority order.
                SetProperty(_QuantityProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Unit charge exclusive of tax
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _UnitChargeExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.UnitChargeExclusive)
        ''' <see cref="UnitChargeExclusive"/>
        <PositiveRange()> _
        Public Property UnitChargeExclusive() As Decimal
            Get
                Return GetProperty(_UnitChargeExclusiveProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Setting the exclusive unit charge fires CalculateUnitCharge, which rebuilds
                ' ChargeExclusive from the quantity and then recalculates tax.
                SetProperty(_UnitChargeExclusiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Unit charge inclusive of tax
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _UnitChargeInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.UnitChargeInclusive)
        ''' <see cref="UnitChargeInclusive"/>
        <PositiveRange()> _
        Public Property UnitChargeInclusive() As Decimal
            Get
                Return GetProperty(_UnitChargeInclusiveProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Setting the inclusive unit charge fires CalculateUnitCharge, which rebuilds
                ' ChargeInclusive from the quantity and then recalculates tax.
                SetProperty(_UnitChargeInclusiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Total charge inclusive of tax
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared ReadOnly _ChargeInclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ChargeInclusive)
        ''' <see cref="ChargeInclusive"/>
        Public Property ChargeInclusive() As Decimal
            Get
                Return GetProperty(_ChargeInclusiveProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounds to the customer currency's decimals, so the line must sit in a list whose
                ' template has customer details; CustomerDetails is Nothing otherwise. With two
                ' decimals, 10.005 becomes 10.01. Setting it fires CalculateUnitCharge at priority
                ' -1 and then CalculateTax.
                SetProperty(_ChargeInclusiveProperty, Decimal.Round(value, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Total charge exclusive of tax
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared ReadOnly _ChargeExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.ChargeExclusive)
        ''' <see cref="ChargeExclusive"/>
        <Obsolete("Use ChargeExclusive instead")>
        Public Property Charge() As Decimal
            Get
                ' Forwards to ChargeExclusive, so reads and writes share its rounding and its
                ' rules.
                Return ChargeExclusive
            End Get
            Set(ByVal value As Decimal)
                ChargeExclusive = value
            End Set
        End Property
        ''' <see cref="ChargeExclusive"/>
        Public Property ChargeExclusive() As Decimal
            Get
                Return GetProperty(_ChargeExclusiveProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounds to the currency's decimals like ChargeInclusive. Setting it derives the
                ' unit charges and the inclusive charge in CalculateUnitCharge, then recalculates
                ' tax.
                SetProperty(_ChargeExclusiveProperty, Decimal.Round(value, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Discount percentage
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.DiscountPercentage)
        ''' <see cref="DiscountPercentage "/>
        <PositiveRange(100)> _
        Public Property DiscountPercentage() As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
            Set(ByVal value As Decimal)
                ' The percentage is held to two decimals, so 12.345 becomes 12.35. Setting it
                ' re-runs CalculateTax, because the taxed amount has Discount subtracted.
                SetProperty(_DiscountPercentageProperty, Decimal.Round(value, 2, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Discount Amount
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Discount As Decimal
            Get
                ' The discount is taken from the charge in the template's price entry mode. In
                ' exclusive mode it reduces the exclusive charge; in inclusive mode it reduces the
                ' inclusive one.
                Dim charge = If(PriceEntryMode = TransactionPriceMode.Exclusive, ChargeExclusive, ChargeInclusive)
                ' With two currency decimals, a charge of 200.00 at 12.5% gives 25.00. The
                ' rounding needs CustomerDetails, so a detached line cannot evaluate this.
                Return Decimal.Round(charge * DiscountPercentage / 100, CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Tax identifier
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.TaxCode)
        ''' <see cref="TaxCode"/>
        <Required()> _
        Public Property TaxCode() As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(ByVal value As Integer)
                ' Changing the tax code fires CalculateTax with the TaxCode property name, which
                ' rebuilds the counterpart unit charge and charge before computing tax, and then
                ' TaxCodeRequired.
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Tax 
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(p) p.Tax)
        ''' <see cref="Tax "/>
        Public ReadOnly Property Tax() As Decimal
            Get
                ' Read-only; only CalculateTax and OnFetch set it, both through LoadProperty.
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        ''' <summary>
        ''' Line notes 
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = _
                           RegisterProperty(Of String)(Function(p) p.Notes)
        ''' <see cref="Notes"/>
        Public Property Notes() As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Location
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Location)
        ''' <see cref="Location "/>
        Public Property Location() As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_LocationProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Unit of measure
        ''' </summary>
        ''' <remarks></remarks>
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.UnitOfMeasure)
        ''' <see cref="UnitOfMeasure"/>
        Public Property UnitOfMeasure() As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_UnitOfMeasureProperty, value)
            End Set
        End Property

        Public Overridable ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                ' The base factor is one; derived classes may override it to convert quantities
                ' into a base unit.
                Return Decimal.One
            End Get
        End Property

        Public ReadOnly Property BaseQuantity As Decimal
            Get
                ' Gives the quantity in base units, rounded to four places: 2.5 with a factor of
                ' 12 gives 30.0000.
                Return Decimal.Round(Quantity * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Protected ReadOnly Property CustomerDetails() As CustomerDetailInfo
            Get
                ' Walks from the line to its list and then to the template's customer. The result
                ' is Nothing when the line is detached, and the rules check for that before use.
                Return If(Parent Is Nothing, Nothing, DirectCast(Parent, SalesTemplateLineList).RootParent.CustomerDetails)
            End Get
        End Property

        Protected ReadOnly Property PriceEntryMode As TransactionPriceMode
            Get
                ' Detached lines default to exclusive pricing, which matches the default branch of
                ' Discount and CalculateTax.
                Return If(Parent Is Nothing, TransactionPriceMode.Exclusive, DirectCast(Parent, SalesTemplateLineList).RootParent.PriceEntryMode)
            End Get
        End Property

        Protected ReadOnly Property RootParent() As SalesTemplate
            Get
                Return If(Parent Is Nothing, Nothing, DirectCast(Parent, SalesTemplateLineList).RootParent)
            End Get
        End Property

        Public ReadOnly Property Total As Decimal
            Get
                ' Without a template the getter falls through, so it returns the Decimal default
                ' of zero.
                If RootParent IsNot Nothing Then
                    If RootParent.PriceEntryMode = TransactionPriceMode.Exclusive Then
                        ' Exclusive mode adds tax on top: a charge of 200.00, a discount of 25.00
                        ' and tax of 26.25 give 201.25.
                        Return ChargeExclusive - Discount + Tax
                    Else
                        ' In inclusive mode the charge already contains tax, so only the discount
                        ' is removed.
                        Return ChargeInclusive - Discount
                    End If
                End If
            End Get
        End Property

        Protected Overridable ReadOnly Property AllowNegativeLines() As Boolean
            Get
                ' By default only general ledger lines may have negative quantities.
                ' ValidateNegativeQuantity consults this, and derived classes may widen it.
                Return AccountType = SalesLineType.GL
            End Get
        End Property

        ''' <summary>
        ''' IExtendedProperty implementation.
        ''' </summary>
        Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(p) p.ExtendedProperties)
        <System.ComponentModel.DataObjectField(True, True)> Public ReadOnly Property ExtendedProperties As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                ' Loaded in Child_Create and OnFetch, and saved as a child by
                ' FieldManager.UpdateChildren in OnInsertUpdate.
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Used to display a concatenated string of the account details. Used in CommandTemplates
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property AccountCode As String
            Get
                ' Each branch casts this instance to a detail interface. If the instance does not
                ' implement it, or the detail is Nothing, the result is empty; otherwise it is
                ' formatted as "Code (Description)".
                Select Case AccountType
                    Case SalesLineType.GL
                        Dim l_Account = TryCast(Me, GeneralLedger.Transaction.IAccountDetail)?.AccountDetails
                        Return If(l_Account Is Nothing, String.Empty, $"{l_Account.Code} ({l_Account.Description})")
                    Case SalesLineType.IC, SalesLineType.IR
                        Dim l_Product = TryCast(Me, Inventory.Transaction.IProductDetail)?.ProductDetails
                        Return If(l_Product Is Nothing, String.Empty, $"{l_Product.Code} ({l_Product.Description})")
                    Case SalesLineType.SP
                        ' Structured product lines show the structured product here and the
                        ' component product in Account2Code.
                        Dim l_Product = TryCast(Me, Inventory.Transaction.IStructuredProductDetail)?.StructuredProductDetails
                        Return If(l_Product Is Nothing, String.Empty, $"{l_Product.Code} ({l_Product.Description})")
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Used to display a concatenated string of the account2 details. Used in CommandTemplates
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Account2Code As String
            Get
                ' Only structured product lines carry a second account to show; every other type
                ' yields an empty string.
                Select Case AccountType
                    Case SalesLineType.SP
                        Dim l_Product = TryCast(Me, Inventory.Transaction.IProductDetail)?.ProductDetails
                        Return If(l_Product Is Nothing, String.Empty, $"{l_Product.Code} ({l_Product.Description})")
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property

#Region "Business Methods"

        Friend Sub MarkAsDirty()
            ' Forces the dirty flag, with the change event suppressed, so the parent save includes
            ' this line even when no property changed.
            MarkDirty(True)
        End Sub

        ''' <summary>
        ''' Copies this instance
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>The copy instance is given a new identifier inorder to be considered a new business object</remarks>
        Public Function Copy() As SalesTemplateLine
            ' CSLA Clone makes a deep copy, including the extended properties and the private tax
            ' result.
            Dim l_copy = Clone()
            ' A fresh identifier and MarkNew make the copy insert as a new row on save rather than
            ' updating the source's row.
            l_copy.LoadProperty(_IdProperty, GetNextId)
            l_copy.MarkNew()
            ' Re-runs the fetch-state rules so the copy's broken rules and tax reflect its own
            ' values.
            l_copy.RunLineValidationRefreshRules()
            Return l_copy
        End Function

        ''' <summary>
        ''' Runs the fetch based validation rules limited to this instance
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub RunLineValidationRefreshRules()
            ' Runs in the OnFetch rule state. CalculateUnitCharge returns early in that state,
            ' while CalculateTax only skips OnUpdate, so tax is refreshed without rewriting unit
            ' charges.
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' Re-calculates this instance's tax
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub RecalculateTax()
            ' Passing TaxCode as the property name routes CalculateTax through its branch that
            ' rebuilds the counterpart unit charge and total before working out the tax.
            CalculateTax(Me, New Csla.Validation.RuleArgs(_TaxCodeProperty))
        End Sub

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' Account2 is never writable through the public setter; it is filled only by OnFetch
            ' for structured product lines.
            If propertyName.Equals(_Account2Property.Name) Then
                Return False
            End If

            ' All other properties follow the base class's authorization.
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()
            ' Base rules are added first. In CSLA, lower priority numbers run earlier, so priority
            ' -1 rules fill derived values before the default-priority CalculateTax, and the
            ' priority 1 negative-quantity check runs last.
            MyBase.AddBusinessRules()

            ' On a quantity change, QuantityChanged (-1) rebuilds both charges and the tax, and
            ' then CalculateTax (0) computes the tax again from the new quantity.
            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf CalculateTax, _QuantityProperty)
            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf QuantityChanged, _QuantityProperty, -1)
            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf CalculateTax, _ChargeInclusiveProperty)
            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf CalculateTax, _ChargeExclusiveProperty)

            ' Each price field drives CalculateUnitCharge first. It fills the other price fields
            ' with LoadProperty, so their own rules do not fire in turn.
            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf CalculateUnitCharge, _UnitChargeExclusiveProperty, -1)
            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf CalculateUnitCharge, _UnitChargeInclusiveProperty, -1)
            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf CalculateUnitCharge, _ChargeExclusiveProperty, -1)
            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf CalculateUnitCharge, _ChargeInclusiveProperty, -1)

            ' CalculateTax is registered at default priority and TaxCodeRequired at -1, so
            ' validity is judged before the prices and tax are rebuilt.
            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf CalculateTax, _TaxCodeProperty)
            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf TaxCodeRequired, _TaxCodeProperty, -1)

            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf CalculateTax, _DiscountPercentageProperty)

            ' These three rules report warnings, and whether each applies depends on the
            ' template's debtor defaults.
            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf ProjectRequired, _ProjectProperty)
            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)
            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf SalesRepresentativeRequired, _SalesRepresentativeProperty)

            ' The license and negative-quantity checks take effect only for detached lines, as
            ' their first statements show.
            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf HasLicenseValidated, _AccountTypeProperty)
            ValidationRules.AddRule(Of SalesTemplateLine)(AddressOf ValidateNegativeQuantity, _QuantityProperty, 1)

        End Sub

        Private Shared Function HasLicenseValidated(target As SalesTemplateLine, e As Csla.Validation.RuleArgs) As Boolean

            ' Lines inside a list are accepted without a license check; only a detached line's
            ' account type is examined.
            If target.Parent IsNot Nothing Then Return True
            ' Acts only when the rule was raised for AccountType, and passes for any other
            ' property name.
            If e.PropertyName = _AccountTypeProperty.Name Then

                Select Case target.AccountType
                    Case SalesLineType.GL
                        If Not LicenseRights.ModuleRights.HasGeneralLedgerMaintenance Then
                            e.Description = "A general ledger line cannot be used as you do not have license rights to do so"
                            Return False
                        End If

                    Case SalesLineType.IC, SalesLineType.IR
                        If Not LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                            e.Description = "An inventory ledger line cannot be used as you do not have license rights to do so"
                            Return False
                        End If

                    Case SalesLineType.SP
                        If Not LicenseRights.ModuleRights.HasStructuredStock Then
                            e.Description = "A structured stock ledger line cannot be used as you do not have license rights to do so"
                            Return False
                        End If

                    ' Account types without a branch here, JC included, are rejected with a
                    ' generic message.
                    Case Else
                        e.Description = "An unknown ledger line cannot be used as you do not have license rights to do so"
                        Return False
                End Select
            End If

            Return True

        End Function

        Private Shared Function TaxCodeRequired(target As SalesTemplateLine, e As Csla.Validation.RuleArgs) As Boolean
            ' Inside a list a zero tax code is accepted. Otherwise, or when the line is detached,
            ' CommonRules.ValidTaxCode decides.
            If target.Parent IsNot Nothing AndAlso target.TaxCode = 0 Then Return True
            Return CommonRules.ValidTaxCode(target, e)
        End Function

        Protected Shared Function ValidateNegativeQuantity(target As SalesTemplateLine, e As Csla.Validation.RuleArgs) As Boolean

            ' Lines inside a list skip this check. A detached line with a quantity below zero
            ' fails unless AllowNegativeLines is true.
            If target.Parent IsNot Nothing Then Return True
            If target.Quantity < 0 AndAlso Not target.AllowNegativeLines Then
                e.Description = "This line does not allow negative quantities"
                Return False
            End If

            Return True

        End Function

        Protected Shared Function QuantityChanged(target As SalesTemplateLine, e As Csla.Validation.RuleArgs) As Boolean

            ' Runs only in the Normal rule state and only when customer details exist, since the
            ' rounding needs the currency's decimals.
            If target.RuleState = ValidationRuleState.Normal Then
                If target.CustomerDetails IsNot Nothing Then
                    ' Both totals are rebuilt from the unit charges: a quantity of 3 at 3.335
                    ' gives 10.005, which rounds to 10.01 at two decimals.
                    target.LoadProperty(_ChargeExclusiveProperty, Decimal.Round(target.Quantity * target.UnitChargeExclusive, target.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
                    target.LoadProperty(_ChargeInclusiveProperty, Decimal.Round(target.Quantity * target.UnitChargeInclusive, target.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))

                    ' Tax is then recalculated through the TaxCode branch of CalculateTax, which
                    ' also re-derives the other mode's prices.
                    target.RecalculateTax()
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' Calculates tax
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Friend Shared Function CalculateTax(target As SalesTemplateLine, e As Csla.Validation.RuleArgs) As Boolean
            ' Skipped while saving, so the stored values are written exactly as they are.
            If target.RuleState = ValidationRuleState.OnUpdate Then Return True

            If target.CustomerDetails IsNot Nothing Then

                ' A tax code change, or a call to RecalculateTax, first rebuilds the price in the
                ' mode that was not entered, using the entered mode's unit charge.
                If e.PropertyName = _TaxCodeProperty.Name Then
                    If target.PriceEntryMode = TransactionPriceMode.Exclusive Then
                        ' Unit tax is computed with 28 decimal places instead of the currency's,
                        ' so the inclusive unit charge keeps full precision. Only the line total
                        ' is then rounded to the currency.
                        target.LoadProperty(_UnitChargeInclusiveProperty, target.UnitChargeExclusive + CalculateExclusiveTax(target.UnitChargeExclusive, target.TaxCode, 28).TotalTax)
                        target.LoadProperty(_ChargeInclusiveProperty, Decimal.Round(target.UnitChargeInclusive * target.Quantity, target.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))

                    Else
                        ' Mirrors the exclusive branch for inclusive entry: tax is extracted from
                        ' the inclusive unit charge to give the exclusive one, and the exclusive
                        ' total follows.
                        target.LoadProperty(_UnitChargeExclusiveProperty, target.UnitChargeInclusive - CalculateInclusiveTax(target.UnitChargeInclusive, target.TaxCode, 28).TotalTax)
                        target.LoadProperty(_ChargeExclusiveProperty, Decimal.Round(target.UnitChargeExclusive * target.Quantity, target.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))

                    End If

                End If

                ' Tax is computed on quantity times unit charge, less the discount, in the entry
                ' mode. For example, 4 × 50.00 less a 25.00 discount taxes 175.00 at currency
                ' precision.
                If target.PriceEntryMode = TransactionPriceMode.Exclusive Then
                    target.vTaxResult = CalculateExclusiveTax((target.Quantity * target.UnitChargeExclusive) - target.Discount, target.TaxCode, target.CustomerDetails.Group.Currency.Decimals)
                Else
                    target.vTaxResult = CalculateInclusiveTax((target.Quantity * target.UnitChargeInclusive) - target.Discount, target.TaxCode, target.CustomerDetails.Group.Currency.Decimals)
                End If

                ' Keeps the full result in vTaxResult and exposes only its total, through Tax.
                target.LoadProperty(_TaxProperty, target.vTaxResult.TotalTax)
            End If

            Return True

        End Function

        ''' <summary>
        ''' Calculates unit cost
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function CalculateUnitCharge(target As SalesTemplateLine, e As Csla.Validation.RuleArgs) As Boolean
            ' Skipped when saving or refreshing after a fetch, so loaded charges and unit charges
            ' are left untouched.
            If target.RuleState = ValidationRuleState.OnUpdate OrElse target.RuleState = ValidationRuleState.OnFetch Then Return True

            If target.CustomerDetails IsNot Nothing Then

                ' A unit charge edit rebuilds only the total in the same mode; the other mode
                ' follows through RecalculateTax.
                If e.PropertyName = _UnitChargeInclusiveProperty.Name Then
                    target.LoadProperty(_ChargeInclusiveProperty, Decimal.Round(target.Quantity * target.UnitChargeInclusive, target.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
                    target.RecalculateTax()

                ElseIf e.PropertyName = _UnitChargeExclusiveProperty.Name Then
                    target.LoadProperty(_ChargeExclusiveProperty, Decimal.Round(target.Quantity * target.UnitChargeExclusive, target.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
                    target.RecalculateTax()

                ElseIf e.PropertyName = _ChargeExclusiveProperty.Name Then
                    ' With zero quantity the total cannot be divided, so the entered amount
                    ' becomes the unit charge and the total is reset. Entering 50.00 gives a unit
                    ' charge of 50.00 and a charge of 0.
                    If target.Quantity = Decimal.Zero Then
                        target.LoadProperty(_UnitChargeExclusiveProperty, target.ChargeExclusive)
                        target.LoadProperty(_ChargeExclusiveProperty, Decimal.Zero)
                    Else
                        ' Otherwise the unit charge is the total divided by the quantity: 100.00
                        ' over 4 gives 25.
                        target.LoadProperty(_UnitChargeExclusiveProperty, target.ChargeExclusive.SafeDivide(target.Quantity))
                    End If

                    ' The inclusive total is the exclusive total plus tax at currency precision.
                    target.LoadProperty(_ChargeInclusiveProperty, target.ChargeExclusive + CalculateExclusiveTax(target.ChargeExclusive, target.TaxCode, target.CustomerDetails.Group.Currency.Decimals).TotalTax)
                    ' With zero quantity, the inclusive unit charge is built from the exclusive
                    ' one at 28 decimal places. Otherwise it is the inclusive total divided by the
                    ' quantity.
                    target.LoadProperty(_UnitChargeInclusiveProperty, If(target.Quantity = Decimal.Zero, target.UnitChargeExclusive + CalculateExclusiveTax(target.UnitChargeExclusive, target.TaxCode, 28).TotalTax, target.ChargeInclusive.SafeDivide(target.Quantity)))

                ElseIf e.PropertyName = _ChargeInclusiveProperty.Name Then
                    ' Mirrors the exclusive branch for inclusive entry, including the
                    ' zero-quantity case.
                    If target.Quantity = Decimal.Zero Then
                        target.LoadProperty(_UnitChargeInclusiveProperty, target.ChargeInclusive)
                        target.LoadProperty(_ChargeInclusiveProperty, Decimal.Zero)
                    Else
                        target.LoadProperty(_UnitChargeInclusiveProperty, target.ChargeInclusive.SafeDivide(target.Quantity))
                    End If

                    ' The exclusive total is the inclusive total less the tax extracted at
                    ' currency precision, and the unit charge is handled the same way at 28
                    ' places.
                    target.LoadProperty(_ChargeExclusiveProperty, target.ChargeInclusive - CalculateInclusiveTax(target.ChargeInclusive, target.TaxCode, target.CustomerDetails.Group.Currency.Decimals).TotalTax)
                    target.LoadProperty(_UnitChargeExclusiveProperty, target.UnitChargeInclusive - CalculateInclusiveTax(target.UnitChargeInclusive, target.TaxCode, 28).TotalTax)
                End If

            End If

            Return True

        End Function

        Private Shared Function ProjectRequired(target As SalesTemplateLine, e As Csla.Validation.RuleArgs) As Boolean

            ' Job costing lines are exempt, and detached lines are not checked.
            If target.Parent IsNot Nothing AndAlso target.AccountType <> SalesLineType.JC Then

                ' A project is required only when the template's debtor defaults force one and set
                ' it at line level.
                If DirectCast(target.Parent, SalesTemplateLineList).RootParent.Defaults.DR.ForceProject AndAlso
                   DirectCast(target.Parent, SalesTemplateLineList).RootParent.Defaults.DR.ProjectLevel = TransactionLevelMethod.ByLine Then
                    ' A warning is reported as a broken rule but does not make the object invalid
                    ' in CSLA, so the line can still be saved.
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    e.Description = "A project is required"
                    ' Project is an Integer, so comparing it with Nothing compares it with zero.
                    Return target.Project <> Nothing
                End If
            End If

            Return True

        End Function

        Private Shared Function SalesRepresentativeRequired(target As SalesTemplateLine, e As Csla.Validation.RuleArgs) As Boolean

            If target.Parent IsNot Nothing Then

                ' Follows the same pattern as ProjectRequired, for sales representatives, but
                ' applies to every account type, JC included.
                If DirectCast(target.Parent, SalesTemplateLineList).RootParent.Defaults.DR.ForceSalesRep AndAlso
                   DirectCast(target.Parent, SalesTemplateLineList).RootParent.Defaults.DR.SalesRepLevel = TransactionLevelMethod.ByLine Then
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    e.Description = "A sales representative is required"
                    Return target.SalesRepresentative <> Nothing
                End If
            End If

            Return True

        End Function

        Private Shared Function AnalysisCodeRequired(target As SalesTemplateLine, e As Csla.Validation.RuleArgs) As Boolean

            If target.Parent IsNot Nothing Then

                ' Follows the same pattern for analysis codes: a warning only when the defaults
                ' force the code at line level.
                If DirectCast(target.Parent, SalesTemplateLineList).RootParent.Defaults.DR.ForceAnalysisCode AndAlso
                   DirectCast(target.Parent, SalesTemplateLineList).RootParent.Defaults.DR.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    e.Description = "An analysis code is required"
                    Return target.AnalysisCode <> Nothing
                End If
            End If

            Return True

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Protected so instances are created through CSLA child data portal methods.
        ''' IEditableObject is disabled so data binding does not drive the object's edit levels.
        ''' </summary>
        Protected Sub New()
            'Prevent direct creation
            DisableIEditableObject = True
        End Sub

        Protected Sub Child_Create()
            ' A new line gets a client-side identifier and a default quantity of 1.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_QuantityProperty, 1)

            ' A new line's extended properties are keyed by identifier 0.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesTemplateLine).Name, 0))

            MyBase.Child_Create()

        End Sub

        Protected Sub Child_Create(source As SalesTemplateLine)

            ' Only the analysis code and sales representative are carried over from the source;
            ' every other value keeps its default.
            LoadProperty(_AnalysisCodeProperty, source.AnalysisCode)
            LoadProperty(_SalesRepresentativeProperty, source.SalesRepresentative)

            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesTemplateLine).Name, 0))
            ' Copies the source's extended property values into the new list.
            ExtendedProperties.CopyExtendedProperties(source)

            MyBase.Child_Create()

        End Sub


        ''' <summary>
        ''' Populate this instance
        ''' </summary>
        ''' <param name="edr">An extended data reader loaded with current sales template lines for a given sales template identifier</param>
        ''' <param name="AccountType">The type of the transaction line</param>
        ''' <param name="currencyDetails">The currency details</param>
        ''' <remarks></remarks>
        Protected Sub OnFetch(edr As Core.Data.ExtendedSafeDataReader, AccountType As Enumerations.SalesLineType, currencyDetails As Common.CurrencyDetailInfo)

            With edr

                ' The account type comes from the caller rather than from the reader.
                LoadProperty(_IdProperty, .GetInteger("SalesTemplateLineId"))
                LoadProperty(_AccountTypeProperty, AccountType)
                ' Which column fills Account depends on the type: AccountId, ProductId, JobId or
                ' StructuredProductId. Structured product lines also take ProductId into Account2.
                Select Case AccountType
                    Case SalesLineType.GL : LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    Case SalesLineType.IC, SalesLineType.IR
                        LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                    Case SalesLineType.JC : LoadProperty(_AccountProperty, .GetInteger("JobId"))
                    Case SalesLineType.SP
                        LoadProperty(_AccountProperty, .GetInteger("StructuredProductId"))
                        LoadProperty(_Account2Property, .GetInteger("ProductId"))
                        LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                    ' Any other type raises NotSupportedException.
                    Case Else
                        Throw New NotSupportedException("Sales templates can only support GL,IC,IR & JC transaction lines")
                End Select
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_UnitChargeExclusiveProperty, .GetDecimal("ForeignUnitCharge"))
                LoadProperty(_UnitChargeInclusiveProperty, .GetDecimal("ForeignUnitChargeIncl"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

                ' The totals are loaded after the unit charges so the next two lines can reconcile
                ' them.
                LoadProperty(_ChargeExclusiveProperty, .GetDecimal("ForeignCharge"))
                LoadProperty(_ChargeInclusiveProperty, .GetDecimal("ForeignChargeIncl"))

                ' The stored unit charge is kept when the quantity is zero or when it reproduces
                ' the stored total at currency decimals; otherwise it is re-derived from the
                ' total. At two decimals, 3.335 × 3 with a total of 10.01 keeps 3.335, while 3.00
                ' with a total of 10.01 becomes 10.01 divided by 3.
                LoadProperty(_UnitChargeExclusiveProperty, If(Quantity = Decimal.Zero OrElse Decimal.Round(UnitChargeExclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = ChargeExclusive, UnitChargeExclusive, ChargeExclusive.SafeDivide(Quantity)))
                LoadProperty(_UnitChargeInclusiveProperty, If(Quantity = Decimal.Zero OrElse Decimal.Round(UnitChargeInclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = ChargeInclusive, UnitChargeInclusive, ChargeInclusive.SafeDivide(Quantity)))

                ' The extended properties are now keyed by this line's stored identifier.
                LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(SalesTemplateLine).Name, Id))

            End With

        End Sub

        Protected Sub OnInsertUpdate(parent As SalesTemplate)

            ' Lines without an account are not saved.
            If Me.Account = Nothing Then Exit Sub

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[mergeSalesTemplateLine]"

                    With cmd.Parameters
                        ' InputOutput so the procedure can return the identifier it assigns to a
                        ' new line.
                        Dim idParameter = .AddWithValue("@SalesTemplateLineId", Me.Id)
                        idParameter.Direction = ParameterDirection.InputOutput
                        .AddWithValue("@SalesTemplateId", parent.Id)
                        ' Only the identifier parameter matching the account type is sent.
                        ' Structured product lines send both the structured product and its
                        ' component product.
                        Select Case AccountType
                            Case SalesLineType.GL : cmd.Parameters.AddWithValue("@AccountId", Me.Account)
                            Case SalesLineType.IC : cmd.Parameters.AddWithValue("@ProductId", Me.Account)
                            Case SalesLineType.JC : cmd.Parameters.AddWithValue("@JobId", Me.Account)
                            Case SalesLineType.IR : cmd.Parameters.AddWithValue("@ProductId", Me.Account)
                            Case SalesLineType.SP
                                cmd.Parameters.AddWithValue("@StructuredProductId", Me.Account)
                                cmd.Parameters.AddWithValue("@ProductId", Me.Account2)
                        End Select
                        ' Stores the enum's numeric value.
                        .AddWithValue("@SalesLineTypeId", Convert.ToInt32(Me.AccountType))
                        ' The position is taken from the list at save time.
                        .AddWithValue("@LineNo", Me.LineNo)
                        .AddWithValue("@Description", Me.Description)
                        .AddWithValue("@AnalysisCodeId", Me.AnalysisCode)
                        .AddWithValue("@SalesRepresentativeId", Me.SalesRepresentative)
                        .AddWithValue("@ProjectId", Me.Project)
                        .AddWithValue("@LocationId", Me.Location)
                        .AddWithValue("@UnitOfMeasureId", Me.UnitOfMeasure)
                        .AddWithValue("@UnitOfMeasureFactor", Me.UnitOfMeasureFactor)
                        .AddWithValue("@Quantity", Me.Quantity)
                        .AddWithValue("@DiscountPercentage", Me.DiscountPercentage)
                        .AddWithValue("@TaxCodeId", Me.TaxCode)
                        .AddWithValue("@ForeignUnitCharge", Me.UnitChargeExclusive)
                        .AddWithValue("@ForeignUnitChargeIncl", Me.UnitChargeInclusive)
                        .AddWithValue("@ForeignCharge", Me.ChargeExclusive)
                        .AddWithValue("@ForeignChargeIncl", Me.ChargeInclusive)
                        ' Discount, tax and total are computed on the line at save time, and
                        ' Discount and Total depend on the template reached through the parent
                        ' list.
                        .AddWithValue("@ForeignDiscount", Me.Discount)
                        .AddWithValue("@ForeignTax", Me.Tax)
                        .AddWithValue("@ForeignTotal", Me.Total)
                        .AddWithValue("@Notes", Me.Notes)
                        .AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")

                        cmd.ExecuteNonQuery()

                        ' For a new line, the identifier returned by the procedure replaces the
                        ' client-side one.
                        If IsNew Then LoadProperty(_IdProperty, Convert.ToInt32(idParameter.Value))

                    End With

                    'Field Manager update children 
                    FieldManager.UpdateChildren(Me)

                End Using

            End Using

        End Sub

        Protected Sub OnDeleteSelf(parent As SalesTemplate)

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = ctx.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[deleteSalesTemplateLine]"

                    ' The row is deleted by its identifier alone.
                    cmd.Parameters.AddWithValue("@SalesTemplateLineId", Me.Id)

                    cmd.ExecuteNonQuery()

                End Using

            End Using

        End Sub

        Private Sub CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew
            ' Unlike Copy, no rules are re-run here: the line is only marked new and given a fresh
            ' identifier, so the next save inserts it.
            MarkNew()

            LoadProperty(_IdProperty, GetNextId)
        End Sub

#End Region

    End Class

End Namespace
