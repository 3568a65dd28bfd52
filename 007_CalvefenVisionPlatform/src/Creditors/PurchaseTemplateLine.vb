' Represents one line of a purchase template and keeps its quantity, unit costs, line costs,
' discount and tax consistent as any of them changes. Editing a property fires the CSLA rules
' registered in AddBusinessRules: QuantityChanged and CalculateUnitCost rebuild the paired
' exclusive and inclusive values with LoadProperty, and CalculateTax then recomputes Tax through
' the shared vTaxResult field. Rounding and price mode come from the owning PurchaseTemplate,
' reached through the parent PurchaseTemplateLineList, so the cost and tax rules only do work once
' the line sits in such a list. OnFetch loads a saved line, OnInsertUpdate merges it through a
' stored procedure and OnDeleteSelf removes it. Subclasses may override the unit-of-measure factor
' and the negative-line rule.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction.TaxEngine
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.GeneralLedger.Transaction

Namespace Creditors
    ''' <summary>
    ''' Must be subclassed; AccountCode and Account2Code look for IAccountDetail, IProductDetail or
    ''' IStructuredProductDetail on the instance, so a subclass that implements none of them shows
    ''' empty codes.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class PurchaseTemplateLine

        Inherits CalvefenGeneralBusinessBase(Of PurchaseTemplateLine)
        Implements ICloneAsNew
        Implements IExtendedProperty

        ''' <summary>
        ''' Holds the full result of the last CalculateTax run; only its TotalTax is copied into the
        ''' Tax property, and as a plain field it is not tracked by the property manager.
        ''' </summary>
        Private vTaxResult As New TaxResult

        ''' <summary>
        ''' Property keys used with GetProperty, SetProperty and LoadProperty and as the targets of
        ''' the rule registrations in AddBusinessRules; the Protected ones let subclasses read or
        ''' load values directly.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _AccountProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _Account2Property As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _AccountTypeProperty As PropertyInfo(Of PurchaseLineType)
        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String)
        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String)
        Protected Shared ReadOnly _UnitCostExclusiveProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _UnitCostInclusiveProperty As PropertyInfo(Of Decimal)
        ''' <summary>
        ''' The line cost totals are Private, so subclasses change them only through the
        ''' CostExclusive and CostInclusive setters, which round the value and fire the cost rules.
        ''' </summary>
        Private Shared ReadOnly _CostExclusiveProperty As PropertyInfo(Of Decimal)
        Private Shared ReadOnly _CostInclusiveProperty As PropertyInfo(Of Decimal)
        ''' <summary>
        ''' Tax has no setter; only CalculateTax and OnFetch load it.
        ''' </summary>
        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal)
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer)
        Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList)

#Region " Properties "

        ''' <summary>
        ''' Doubles as the IExtendedProperty parent key, so the extended property list is tied to
        ''' this value; a new line carries a GetNextId value until OnInsertUpdate loads the database
        ''' Id.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        <Required()>
        Public Property Account As Integer
            Get
                Return GetProperty(_AccountProperty)
            End Get
            Set(ByVal value As Integer)
                ' Returning early keeps SetProperty, and so the rules for this property, from
                ' running on a same-value assignment.
                If (value = Account) Then Exit Property
                SetProperty(_AccountProperty, value)
            End Set
        End Property
        Public Property Account2 As Integer
            Get
                Return GetProperty(_Account2Property)
            End Get
            Set(ByVal value As Integer)
                ' Same early exit as Account; in this class Account2 is otherwise filled only by
                ' LoadProperty in OnFetch, because CanWriteProperty refuses it.
                If (value = Account2) Then Exit Property
                SetProperty(_Account2Property, value)
            End Set
        End Property

        <Required()>
        Public Property AccountType As PurchaseLineType
            Get
                Return GetProperty(_AccountTypeProperty)
            End Get
            Set(value As PurchaseLineType)
                SetProperty(_AccountTypeProperty, value)
            End Set
        End Property

        Public ReadOnly Property LineNo As Integer
            Get
                ' Position is 1-based within the parent list, so the third line gives IndexOf 2
                ' and LineNo 3; a detached line reports Int32.MaxValue. This value is saved as
                ' @LineNo, so list order decides the stored line order.
                If Parent Is Nothing Then Return Int32.MaxValue
                Dim vList = CType(Parent, IList)
                Return vList.IndexOf(Me) + 1
            End Get
        End Property

        <Required()>
        <StringLength(100)>
        Public Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Public Property AnalysisCode As Integer
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        Public Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        Public Property Location As Integer
            Get
                Return GetProperty(_LocationProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LocationProperty, value)
            End Set
        End Property

        Public Property Quantity As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(value As Decimal)
                ' Quantity keeps four decimals rounded away from zero, so 1.23455 is stored as
                ' 1.2346 before the quantity rules run.
                SetProperty(_QuantityProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' The range attribute caps the percentage at 100, and the setter keeps two decimals, so
        ''' 12.345 becomes 12.35.
        ''' </summary>
        <PositiveRange(100.0)>
        Public Property DiscountPercentage As Decimal
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_DiscountPercentageProperty, Math.Round(value, 2, MidpointRounding.AwayFromZero))
            End Set
        End Property

        <Required()>
        Public Property TaxCode As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property

        Public Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Stored unrounded; setting it fires CalculateUnitCost, which rebuilds CostExclusive as
        ''' Quantity times this value at currency decimals and then recalculates tax.
        ''' </summary>
        <PositiveRange()>
        Public Property UnitCostExclusive As Decimal
            Get
                Return GetProperty(_UnitCostExclusiveProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_UnitCostExclusiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Mirror of UnitCostExclusive for the tax-inclusive side; CalculateUnitCost rebuilds
        ''' CostInclusive from it.
        ''' </summary>
        <PositiveRange()>
        Public Property UnitCostInclusive As Decimal
            Get
                Return GetProperty(_UnitCostInclusiveProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_UnitCostInclusiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Alias that reads and writes CostExclusive, so it shares that setter's rounding and
        ''' rules.
        ''' </summary>
        <Obsolete("Use CostExclusive instead")>
        Public Property Cost As Decimal
            Get
                Return CostExclusive
            End Get
            Set(value As Decimal)
                CostExclusive = value
            End Set
        End Property

        Public Property CostExclusive As Decimal
            Get
                Return GetProperty(_CostExclusiveProperty)
            End Get
            Set(value As Decimal)
                ' The line must be attached, because rounding reads the supplier group currency
                ' through SupplierDetails; with 2 currency decimals, 10.005 is stored as 10.01.
                SetProperty(_CostExclusiveProperty, Math.Round(value, SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public Property CostInclusive As Decimal
            Get
                Return GetProperty(_CostInclusiveProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_CostInclusiveProperty, Math.Round(value, SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public ReadOnly Property Tax As Decimal
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        Public ReadOnly Property UnitCostExclusiveWithDiscount As Decimal
            Get
                ' Discount applied to one exclusive unit, kept at four places: 10.00 with 15%
                ' gives 10 - 1.5 = 8.5000.
                Return Math.Round(UnitCostExclusive - UnitCostExclusive * (DiscountPercentage / 100), 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property Discount As Decimal
            Get
                ' The discount is taken from whichever line cost matches the price entry mode, so
                ' CostExclusive 200.00 at 12.5% gives 25.00 in exclusive mode.
                Return Math.Round((If(PriceEntryMode = TransactionPriceMode.Exclusive, CostExclusive, CostInclusive) * DiscountPercentage) / 100, SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property Total As Decimal
            Get
                ' Inclusive costs already contain tax, so only the discount comes off; in
                ' exclusive mode tax is added back, so 200.00 - 25.00 + Tax.
                If PriceEntryMode = TransactionPriceMode.Inclusive Then
                    Return CostInclusive - Discount
                Else
                    Return (CostExclusive - Discount) + Tax
                End If
            End Get
        End Property

        Protected ReadOnly Property SupplierDetails As SupplierDetailInfo
            Get
                ' Walks from the parent list to its template; Nothing when detached, which is why
                ' the rules test it before doing any arithmetic.
                If Parent Is Nothing Then Return Nothing
                Return CType(Parent, PurchaseTemplateLineList).RootParent.SupplierDetails
            End Get
        End Property

        Protected ReadOnly Property BaseCurrencyDetails As CurrencyDetailInfo
            Get
                ' The base currency comes from the current user's default manager, not from the
                ' template's supplier.
                Return UserDefaultManager.GetManager.CM.Currency
            End Get
        End Property

        Protected ReadOnly Property PriceEntryMode As TransactionPriceMode
            Get
                ' A detached line behaves as exclusive pricing, so Discount and Total read the
                ' exclusive cost until the line is added to a list.
                If Parent Is Nothing Then Return TransactionPriceMode.Exclusive
                Return CType(Parent, PurchaseTemplateLineList).RootParent.PriceEntryMode
            End Get
        End Property

        Protected ReadOnly Property RootParent As PurchaseTemplate
            Get
                If Parent IsNot Nothing Then Return CType(Parent, PurchaseTemplateLineList).RootParent
                Return Nothing
            End Get
        End Property

        Public Property UnitOfMeasure As Integer
            Get
                Return GetProperty(_UnitOfMeasureProperty)
            End Get
            Set(value As Integer)
                SetProperty(_UnitOfMeasureProperty, value)
            End Set
        End Property

        Public Overridable ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                ' Default factor of one; subclasses override it to convert the entered unit into
                ' base units.
                Return 1D
            End Get
        End Property

        Public ReadOnly Property BaseQuantity As Decimal
            Get
                ' Quantity expressed in base units, e.g. 3 with a factor of 12 gives 36.0000,
                ' rounded to four places.
                Return Math.Round(Quantity * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Protected Overridable ReadOnly Property AllowNegativeLines As Boolean
            Get
                ' By default only general ledger lines may carry negative quantities;
                ' ValidateNegativeQuantity consults this.
                Return AccountType = PurchaseLineType.GL
            End Get
        End Property

        Public ReadOnly Property ExtendedProperties As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        Public ReadOnly Property AccountCode As String
            Get
                ' Each line type reads the detail object through its own interface; when the
                ' instance does not implement it, or the details are Nothing, the result is an
                ' empty string, otherwise "Code (Description)".
                Select Case AccountType
                    Case PurchaseLineType.GL
                        Dim vTemp = TryCast(Me, IAccountDetail)?.AccountDetails
                        Return If(vTemp Is Nothing, String.Empty, $"{vTemp.Code} ({vTemp.Description})")

                    Case PurchaseLineType.IC
                        Dim vTemp = TryCast(Me, IProductDetail)?.ProductDetails
                        Return If(vTemp Is Nothing, String.Empty, $"{vTemp.Code} ({vTemp.Description})")

                    Case PurchaseLineType.SP
                        Dim vTemp = TryCast(Me, IStructuredProductDetail)?.StructuredProductDetails
                        Return If(vTemp Is Nothing, String.Empty, $"{vTemp.Code} ({vTemp.Description})")
                    ' Any other line type, including JC, has no code text here.
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property

        Public ReadOnly Property Account2Code As String
            Get
                ' Only structured product lines have a second account, and it is shown through the
                ' product details, matching Account2 loaded from ProductId in OnFetch.
                Select Case AccountType
                    Case PurchaseLineType.SP
                        Dim vTemp = TryCast(Me, IProductDetail)?.ProductDetails
                        Return If(vTemp Is Nothing, String.Empty, $"{vTemp.Code} ({vTemp.Description})")
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property

        Public Function Copy() As PurchaseTemplateLine
            ' The clone gets a fresh Id so it does not share the source's key, and MarkNew makes
            ' OnInsertUpdate treat it as new and read back the database Id.
            Dim vNew = Me.Clone
            vNew.LoadProperty(_IdProperty, GetNextId())
            vNew.MarkNew()

            ' Runs the rules in the fetch state: CalculateUnitCost and QuantityChanged skip, while
            ' CalculateTax still recomputes Tax for the copied costs.
            vNew.RunLineValidationRefreshRules()

            Return vNew
        End Function

        'Used to flow through to the CalculateTax that is run as a rule
        Private Sub RecalculateTax()
            ' Passing the TaxCode property name sends CalculateTax down its tax-code branch, which
            ' rebuilds the other side's unit and line cost from the entry side before computing
            ' tax.
            CalculateTax(Me, New RuleArgs(_TaxCodeProperty))
        End Sub

#End Region

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Because this check always refuses Account2, it can only be filled by LoadProperty or
            ' a subclass override.
            If propertyName.Equals(_Account2Property.Name) Then Return False ' Nothing for this line type
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#Region " Common Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Priority -1 rules are registered to run ahead of the priority 0 rules on the same
            ' property, so the line costs are rebuilt before the Quantity CalculateTax rule reads
            ' them.
            ValidationRules.AddRule(AddressOf QuantityChanged, _QuantityProperty, -1)
            ' A quantity change calculates tax twice: once through RecalculateTax inside
            ' QuantityChanged and again here with the Quantity property name.
            ValidationRules.AddRule(AddressOf CalculateTax, _QuantityProperty)
            ValidationRules.AddRule(AddressOf CalculateTax, _CostInclusiveProperty)
            ValidationRules.AddRule(AddressOf CalculateTax, _CostExclusiveProperty)
            ' Each cost or unit cost change rebuilds its counterparts first at priority -1; the
            ' two line costs also have a CalculateTax rule at priority 0.
            ValidationRules.AddRule(AddressOf CalculateUnitCost, _UnitCostExclusiveProperty, -1)
            ValidationRules.AddRule(AddressOf CalculateUnitCost, _UnitCostInclusiveProperty, -1)
            ValidationRules.AddRule(AddressOf CalculateUnitCost, _CostExclusiveProperty, -1)
            ValidationRules.AddRule(AddressOf CalculateUnitCost, _CostInclusiveProperty, -1)
            ValidationRules.AddRule(AddressOf CalculateTax, _TaxCodeProperty)
            ' The required check sits at -1, ahead of the tax calculation registered on the same
            ' property.
            ValidationRules.AddRule(AddressOf TaxCodeRequired, _TaxCodeProperty, -1)
            ValidationRules.AddRule(AddressOf CalculateTax, _DiscountPercentageProperty)
            ValidationRules.AddRule(AddressOf ProjectRequired, _ProjectProperty)
            ValidationRules.AddRule(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)
            ' Re-checked whenever the line type changes, so switching to a type the licence does
            ' not cover breaks the rule at once.
            ValidationRules.AddRule(AddressOf HasLicenseValidated, _AccountTypeProperty)
            ' Runs for detached lines too but passes them, because AllowNegativeLines is only
            ' meaningful once attached.
            ValidationRules.AddRule(AddressOf ValidateNegativeQuantity, _QuantityProperty)
        End Sub
        Private Shared Function TaxCodeRequired(target As PurchaseTemplateLine, e As RuleArgs) As Boolean

            'if the tax code is zero then the line is part of a group line
            'if its part of a products set the tax code will be -- this throws off the ct25 control and stops any group products from saving
            ' in order to overcome this-- if the line has a valid parent then it is being used to capture a group product then skip the tax code requirement
            If target.Parent IsNot Nothing AndAlso target.TaxCode = 0 Then
                Return True
            End If

            ' Otherwise the shared ValidTaxCode rule decides, so a detached line with tax code 0
            ' is still checked.
            Return Validation.CommonRules.ValidTaxCode(target, e)
        End Function

        Private Shared Function HasLicenseValidated(target As PurchaseTemplateLine, e As RuleArgs) As Boolean
            'only check the desired rules as you cannot return once failed
            If Not e.PropertyName = _AccountTypeProperty.Name Then Return True
            ' Each supported type maps to one module right; any other type, including JC, fails
            ' with the unknown-line message.
            Select Case target.AccountType
                Case PurchaseLineType.GL
                    If Not Licensing.LicenseRights.ModuleRights.HasGeneralLedgerMaintenance Then
                        e.Description = "A general ledger line cannot be used as you do not have license rights to do so"
                        Return False
                    End If
                Case PurchaseLineType.IC
                    If Not Licensing.LicenseRights.ModuleRights.HasInventoryLedgerMaintenance Then
                        e.Description = "An inventory ledger line cannot be used as you do not have license rights to do so"
                        Return False
                    End If
                Case PurchaseLineType.SP
                    If Not Licensing.LicenseRights.ModuleRights.HasStructuredStock Then
                        e.Description = "A structured stock ledger line cannot be used as you do not have license rights to do so"
                        Return False
                    End If
                Case Else
                    e.Description = "An unknown ledger line cannot be used as you do not have license rights to do so"
                    Return False
            End Select
            Return True
        End Function

        Protected Shared Function ValidateNegativeQuantity(target As PurchaseTemplateLine, e As RuleArgs) As Boolean
            ' Detached lines pass, so a negative quantity is only flagged after the line joins a
            ' list.
            If target.Parent Is Nothing Then Return True
            With target
                ' A quantity of -2 fails on an IC line but passes on a GL line under the default
                ' AllowNegativeLines.
                If .Quantity < 0 AndAlso Not .AllowNegativeLines Then
                    e.Description = "This line does not allow negative quantities"
                    Return False
                End If
            End With
            Return True
        End Function

        Private Shared Function ProjectRequired(target As PurchaseTemplateLine, e As RuleArgs) As Boolean

            If Not target.Parent Is Nothing Then
                With CType(target.Parent, PurchaseTemplateLineList).RootParent
                    ' The project is only demanded when the company defaults force it and capture
                    ' it per line; otherwise the rule passes.
                    If .Defaults.CR.ForceProject AndAlso .Defaults.CR.ProjectLevel = TransactionLevelMethod.ByLine Then
                        ' The description is set before the test, so it only shows when the Return
                        ' yields False, e.g. Project 0.
                        e.Description = "A project is required"
                        Return (target.Project <> 0)
                    End If
                End With
            End If

            Return True

        End Function

        Private Shared Function AnalysisCodeRequired(target As PurchaseTemplateLine, e As RuleArgs) As Boolean

            If Not target.Parent Is Nothing Then
                With CType(target.Parent, PurchaseTemplateLineList).RootParent
                    ' Same pattern as ProjectRequired, driven by the analysis code defaults;
                    ' AnalysisCode 0 fails when forced per line.
                    If .Defaults.CR.ForceAnalysisCode AndAlso .Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then
                        e.Description = "An analysis code is required"
                        Return (target.AnalysisCode <> 0)
                    End If
                End With
            End If

            Return True
        End Function

        Protected Shared Function QuantityChanged(target As PurchaseTemplateLine, e As RuleArgs) As Boolean
            ' Only an actual edit recomputes costs; fetch-state checks, as run by Copy, leave
            ' stored costs untouched.
            If Not target.RuleState = Validation.ValidationRuleState.PropertyHasChanged Then Return True
            With target
                If Not .SupplierDetails Is Nothing Then
                    ' Line costs follow from the unit costs, e.g. quantity 3 times 12.345 at 2
                    ' decimals is 37.035, stored as 37.04. LoadProperty is used so the cost rules
                    ' do not fire again.
                    .LoadProperty(_CostExclusiveProperty, Math.Round(.Quantity * .UnitCostExclusive, .SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
                    .LoadProperty(_CostInclusiveProperty, Math.Round(.Quantity * .UnitCostInclusive, .SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))

                    'maybe refine this rule but at the moment the tax is tacked onto the end of the price
                    .RecalculateTax()

                End If
            End With
            Return True
        End Function

        Protected Friend Shared Function CalculateTax(target As PurchaseTemplateLine, e As RuleArgs) As Boolean
            ' Skipped in the update state; every other state, including fetch, recomputes Tax.
            If target.RuleState = ValidationRuleState.OnUpdate Then Return True
            With target
                If Not target.SupplierDetails Is Nothing Then
                    ' Only a tax code change, real or via RecalculateTax, rebuilds the
                    ' opposite-side costs; other triggers just recompute Tax below.
                    If e.PropertyName = _TaxCodeProperty.Name Then
                        ' In exclusive mode the unit inclusive cost is the unit exclusive cost
                        ' plus the tax on one unit, worked with 28 instead of the currency
                        ' decimals, and the inclusive line cost is that times Quantity at currency
                        ' decimals; inclusive mode mirrors this.
                        If target.PriceEntryMode = TransactionPriceMode.Exclusive Then
                            'Ensure that the tax is calculated including the qty before applying it back to the unit cost!!!!
                            .LoadProperty(_UnitCostInclusiveProperty, .UnitCostExclusive + CalculateExclusiveTax(.UnitCostExclusive, .TaxCode, 28).TotalTax)
                            .LoadProperty(_CostInclusiveProperty, Math.Round(.UnitCostInclusive * .Quantity, .SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
                        Else
                            'Ensure that the tax is calculated including the qty before applying it back to the unit cost!!!!
                            .LoadProperty(_UnitCostExclusiveProperty, .UnitCostInclusive - CalculateInclusiveTax(.UnitCostInclusive, .TaxCode, 28).TotalTax)
                            .LoadProperty(_CostExclusiveProperty, Math.Round(.UnitCostExclusive * .Quantity, .SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
                        End If
                    End If
                    ' The taxable base is the unrounded quantity times unit cost less the line
                    ' discount, e.g. 2 × 50.00 - 10.00 = 90.00 at 10% discount.
                    If target.PriceEntryMode = TransactionPriceMode.Exclusive Then
                        target.vTaxResult = CalculateExclusiveTax((.Quantity * .UnitCostExclusive) - .Discount, .TaxCode, .SupplierDetails.Group.Currency.Decimals)
                    Else
                        target.vTaxResult = CalculateInclusiveTax((.Quantity * .UnitCostInclusive) - .Discount, .TaxCode, .SupplierDetails.Group.Currency.Decimals)
                    End If
                    ' Only the total tax is kept on the line; the rest of the result stays in
                    ' vTaxResult.
                    .LoadProperty(_TaxProperty, target.vTaxResult.TotalTax)
                End If
            End With
            Return True
        End Function

        Private Shared Function CalculateUnitCost(target As PurchaseTemplateLine, e As RuleArgs) As Boolean
            ' Both update and fetch states skip, so saving or refreshing never recomputes costs
            ' from one another.
            If target.RuleState = Validation.ValidationRuleState.OnUpdate OrElse target.RuleState = ValidationRuleState.OnFetch Then Return True
            With target
                If Not .SupplierDetails Is Nothing Then

                    ' A unit cost change rebuilds its own side's line cost and then lets
                    ' RecalculateTax rebuild the other side through the tax-code branch.
                    If e.PropertyName = _UnitCostInclusiveProperty.Name Then
                        .LoadProperty(_CostInclusiveProperty, Math.Round(.Quantity * .UnitCostInclusive, .SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
                        .RecalculateTax()
                    ElseIf e.PropertyName = _UnitCostExclusiveProperty.Name Then
                        .LoadProperty(_CostExclusiveProperty, Math.Round(.Quantity * .UnitCostExclusive, .SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
                        .RecalculateTax()
                    ElseIf e.PropertyName = _CostExclusiveProperty.Name Then
                        ' With no quantity the typed line cost is treated as a unit cost: entering
                        ' 40.00 gives UnitCostExclusive 40.00 and CostExclusive 0.
                        If .Quantity = 0 Then
                            .LoadProperty(_UnitCostExclusiveProperty, .CostExclusive)
                            .LoadProperty(_CostExclusiveProperty, 0D)
                        Else
                            ' Otherwise the unit cost follows from the total, e.g. 100.00 over
                            ' quantity 4 gives 25.
                            .LoadProperty(_UnitCostExclusiveProperty, .CostExclusive.SafeDivide(.Quantity))
                        End If
                        ' The inclusive values are built from the exclusive cost just stored, so
                        ' this must come after the unit cost step above. With a zero quantity the
                        ' unit inclusive cost comes from the unit exclusive cost plus its tax.
                        .LoadProperty(_CostInclusiveProperty, .CostExclusive + CalculateExclusiveTax(.CostExclusive, .TaxCode, .SupplierDetails.Group.Currency.Decimals).TotalTax)
                        .LoadProperty(_UnitCostInclusiveProperty, If(.Quantity = 0, .UnitCostExclusive + CalculateExclusiveTax(.UnitCostExclusive, .TaxCode, 28).TotalTax, .CostInclusive.SafeDivide(.Quantity)))
                    ElseIf e.PropertyName = _CostInclusiveProperty.Name Then
                        ' Mirror of the exclusive branch: with quantity 0 the typed inclusive
                        ' total becomes the unit inclusive cost and the total is zeroed.
                        If .Quantity = 0 Then
                            .LoadProperty(_UnitCostInclusiveProperty, .CostInclusive)
                            .LoadProperty(_CostInclusiveProperty, 0D)
                        Else
                            .LoadProperty(_UnitCostInclusiveProperty, .CostInclusive.SafeDivide(.Quantity))
                        End If
                        ' Exclusive values are derived by removing the tax contained in the
                        ' inclusive amounts: the line cost at currency decimals, the unit cost
                        ' with 28.
                        .LoadProperty(_CostExclusiveProperty, .CostInclusive - CalculateInclusiveTax(.CostInclusive, .TaxCode, .SupplierDetails.Group.Currency.Decimals).TotalTax)
                        .LoadProperty(_UnitCostExclusiveProperty, .UnitCostInclusive - CalculateInclusiveTax(.UnitCostInclusive, .TaxCode, 28).TotalTax)
                    End If
                End If

            End With
            Return True
        End Function

#End Region

#Region " Object Factory "

        Protected Sub New()
            DisableIEditableObject = True
        End Sub

        Public Sub MarkAsDirty()
            ' Exposes the protected MarkDirty to callers outside the class hierarchy.
            MarkDirty(True)
        End Sub

        Friend Sub RunLineValidationRefreshRules()
            ' Used by Copy to recompute Tax without rebuilding the stored costs, since
            ' CalculateUnitCost and QuantityChanged skip this state.
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

        Protected Shadows Sub Child_Create()
            ' A new line gets a temporary Id, a quantity of one, and an extended property list
            ' keyed to parent 0 because it has no database Id yet.
            MyBase.LoadProperty(_IdProperty, GetNextId)
            MyBase.LoadProperty(_QuantityProperty, 1)

            '############# Set Extended Property List #############
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseTemplateLine).Name, 0))

            MyBase.Child_Create()

        End Sub
        Protected Shadows Sub Child_Create(source As PurchaseTemplateLine)
            ' Only the analysis code and the extended properties are taken from the source line;
            ' the other fields keep their defaults.
            MyBase.LoadProperty(_AnalysisCodeProperty, source.AnalysisCode)

            '############# Set Extended Property List #############
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseTemplateLine).Name, 0))
            ' The list must be loaded first, because the copy writes into it.
            ExtendedProperties.CopyExtendedProperties(source)

            MyBase.Child_Create()

        End Sub

        Protected Sub OnFetch(edr As ExtendedSafeDataReader, accountType As PurchaseLineType, currencyDetails As CurrencyDetailInfo)
            With edr
                ' The account type is passed in rather than read, and decides which column fills
                ' Account; SP lines also fill Account2 from ProductId, and IC and SP lines add
                ' location and unit of measure.
                MyBase.LoadProperty(_IdProperty, .GetInteger("PurchaseTemplateLineId"))

                MyBase.LoadProperty(_AccountTypeProperty, accountType)
                Select Case accountType
                    Case PurchaseLineType.GL
                        MyBase.LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                    Case PurchaseLineType.IC
                        MyBase.LoadProperty(_AccountProperty, .GetInteger("ProductId"))
                        MyBase.LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                        MyBase.LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                    Case PurchaseLineType.JC
                        MyBase.LoadProperty(_AccountProperty, .GetInteger("JobId"))
                    Case PurchaseLineType.SP
                        MyBase.LoadProperty(_AccountProperty, .GetInteger("StructuredProductId"))
                        MyBase.LoadProperty(_Account2Property, .GetInteger("ProductId"))
                        MyBase.LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                        MyBase.LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                End Select

                MyBase.LoadProperty(_DescriptionProperty, .GetString("Description"))
                MyBase.LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                MyBase.LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))

                ' Quantity and both line costs must be loaded before the unit cost adjustment
                ' below reads them.
                MyBase.LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))

                MyBase.LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("ForeignUnitCost"))
                MyBase.LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("ForeignUnitCostIncl"))

                MyBase.LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))

                MyBase.LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                MyBase.LoadProperty(_TaxProperty, .GetDecimal("ForeignTax"))

                MyBase.LoadProperty(_NotesProperty, .GetString("Notes"))

                MyBase.LoadProperty(_CostExclusiveProperty, .GetDecimal("ForeignCost"))
                MyBase.LoadProperty(_CostInclusiveProperty, .GetDecimal("ForeignCostIncl"))

                ' A stored unit cost is kept when quantity is 0 or it reproduces the stored total;
                ' otherwise it is rederived. Unit 3.3333 × 3 rounds to 10.00, matching a stored
                ' 10.00, so it stays; against a stored 10.50 the unit becomes 3.5.
                MyBase.LoadProperty(_UnitCostExclusiveProperty, If(Quantity = 0 OrElse Math.Round(UnitCostExclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = CostExclusive, UnitCostExclusive, CostExclusive.SafeDivide(Quantity)))
                MyBase.LoadProperty(_UnitCostInclusiveProperty, If(Quantity = 0 OrElse Math.Round(UnitCostInclusive * Quantity, currencyDetails.Decimals, MidpointRounding.AwayFromZero) = CostInclusive, UnitCostInclusive, CostInclusive.SafeDivide(Quantity)))

                '############# Set Extended Property List #############
                LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList(GetType(PurchaseTemplateLine).Name, Id))

            End With

        End Sub

        Protected Sub OnInsertUpdate(parent As PurchaseTemplate)
            ' Lines without an account are not written at all.
            If Account = 0 Then Exit Sub

            Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using vCmd = Ctx.Connection.CreateCommand
                    vCmd.CommandType = CommandType.StoredProcedure
                    vCmd.CommandText = "[cr].[mergePurchaseTemplateLine]"
                    With vCmd
                        ' The Id goes both ways so the procedure can hand back the key it assigns
                        ' to a new row.
                        With .Parameters.AddWithValue("@PurchaseTemplateLineId", Me.Id)
                            .Direction = ParameterDirection.InputOutput
                        End With
                        .Parameters.AddWithValue("@PurchaseTemplateId", parent.Id)
                        ' The account Id is sent under the parameter name of its line type; SP
                        ' lines send both the structured product and the product.
                        Select Case AccountType
                            Case PurchaseLineType.GL
                                .Parameters.AddWithValue("@AccountId", Account)
                            Case PurchaseLineType.IC
                                .Parameters.AddWithValue("@ProductId", Account)
                            Case PurchaseLineType.JC
                                .Parameters.AddWithValue("@JobId", Account)
                            Case PurchaseLineType.SP
                                .Parameters.AddWithValue("@StructuredProductId", Account)
                                .Parameters.AddWithValue("@ProductId", Account2)
                        End Select
                        'This value is being added seperate to the normal transaction taxType as we are saving the account type and not the tax type
                        .Parameters.AddWithValue("@PurchaseLineTypeId", Convert.ToInt32(AccountType))
                        ' Taken from the line's current position in its list at save time.
                        .Parameters.AddWithValue("@LineNo", LineNo)
                        .Parameters.AddWithValue("@Description", Description)
                        .Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
                        .Parameters.AddWithValue("@ProjectId", Project)
                        .Parameters.AddWithValue("@LocationId", Location)
                        .Parameters.AddWithValue("@UnitOfMeasureId", UnitOfMeasure)
                        .Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
                        .Parameters.AddWithValue("@Quantity", Quantity)
                        .Parameters.AddWithValue("@DiscountPercentage", DiscountPercentage)
                        .Parameters.AddWithValue("@TaxCodeId", TaxCode)
                        .Parameters.AddWithValue("@Notes", Notes)
                        .Parameters.AddWithValue("@ForeignUnitCost", UnitCostExclusive)
                        .Parameters.AddWithValue("@ForeignUnitCostIncl", UnitCostInclusive)
                        .Parameters.AddWithValue("@ForeignCost", CostExclusive)
                        .Parameters.AddWithValue("@ForeignCostIncl", CostInclusive)
                        ' Discount, Tax and Total are computed properties, so they are stored as
                        ' they stand when the save runs.
                        .Parameters.AddWithValue("@ForeignDiscount", Discount)
                        .Parameters.AddWithValue("@ForeignTax", Tax)
                        .Parameters.AddWithValue("@ForeignTotal", Total)
                        .Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                        .ExecuteNonQuery()
                        ' Only new lines adopt the returned key; existing lines keep their Id.
                        If IsNew Then MyBase.LoadProperty(_IdProperty, Convert.ToInt32(.Parameters("@PurchaseTemplateLineId").Value))
                    End With

                    ' Child fields are updated after the new Id is loaded, so they are saved
                    ' against the database key.
                    FieldManager.UpdateChildren(Me)

                End Using

            End Using

        End Sub

        Protected Sub OnDeleteSelf(parent As PurchaseTemplate)
            Using Ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using vCmd = Ctx.Connection.CreateCommand
                    vCmd.CommandType = CommandType.StoredProcedure
                    vCmd.CommandText = "[cr].[deletePurchaseTemplateLine]"
                    With vCmd
                        ' Removal is by the line Id alone.
                        .Parameters.AddWithValue("@PurchaseTemplateLineId", Me.Id)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

        Private Sub ICloneAsNew_CloneAsNew() Implements ICloneAsNew.CloneAsNew
            ' Marks the line new and gives it a fresh Id, so a later save inserts it as a separate
            ' row.
            MarkNew()
            SetProperty(_IdProperty, GetNextId)
        End Sub

    End Class

End Namespace
