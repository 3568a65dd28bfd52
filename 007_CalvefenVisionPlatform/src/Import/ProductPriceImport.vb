' Wraps one row of the [ic].[ProductPrice] table, keyed by product and price scale, as an editable
' CSLA import object whose rules check the price and the markup settings before import. The
' factory fetches the row through the data portal; when no row exists, it creates a new object
' that carries the requested keys. The AllowNew flag passed to the fetch decides whether a rule
' rejects a key pair with no stored row. Dependent-property declarations link the markup flags to
' the fields they govern, so changing a flag re-runs those fields' rules. When markup pricing is
' on, a rule recomputes Price from the markup percentage and a cost taken from the cached product
' detail, then re-runs the price rules on the result.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Import
<Serializable()> _
Public Class ProductPriceImport
    Inherits ImportBusinessBase(Of ProductPriceImport)

#Region " Business Properties & Methods "

    ''' <summary>
    ''' Backing field for the row key; only DataPortal_Fetch (from the ProductPriceId column) and
    ''' DataPortal_Create (from GetNextId) load it.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Comes only from the fetch criteria and has no setter. When it is False,
    ''' CheckProductPriceScaleExists requires the product and price scale pair to already exist in
    ''' the table.
    ''' </summary>
    Private Shared ReadOnly _AllowNewProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowNew)
    Private ReadOnly Property AllowNew As Boolean
        Get
            Return GetProperty(_AllowNewProperty)
        End Get
    End Property

    Private Shared ReadOnly _ProductID As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductCode)
    ''' <summary>
    ''' Part of the row key, so it is required for both new and updated rows. CanWriteProperty
    ''' reports it as not writable, and its value arrives through LoadProperty in the fetch.
    ''' </summary>
    <ImportProperty("ProductId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProductLookUpEdit"),
     Required(), RequiredForUpdate(), RequiredForNew()> _
    Public Property ProductCode() As Integer
        Get
            Return GetProperty(_ProductID)
        End Get
        Set(value As Integer)
            SetProperty(_ProductID, value)
        End Set
    End Property

    Private Shared ReadOnly _PriceScaleProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PriceScaleCode)
    ''' <summary>
    ''' Second half of the row key, treated the same way as ProductCode.
    ''' </summary>
    <ImportProperty("PriceScaleId", "Calvefen.Vision.WinUI.Controls.RepositoryItemPriceScaleLookUpEdit"),
    Required(), RequiredForUpdate(), RequiredForNew()> _
    Public Property PriceScaleCode() As Integer
        Get
            Return GetProperty(_PriceScaleProperty)
        End Get
        Set(value As Integer)
            SetProperty(_PriceScaleProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Price)
    <ImportProperty("Price"),
    PositiveRange(), RequiredForUpdate(), RequiredForNew()> _
    Public Property Price() As Decimal
        Get
            ' Reads the stored value rounded to 5 places, away from zero, so the stored value can
            ' carry more digits than callers see. WarnPricePrecision relies on exactly this
            ' difference.
            Return Decimal.Round(GetProperty(_PriceProperty), 5, MidpointRounding.AwayFromZero)
        End Get
        Set(value As Decimal)
            SetProperty(_PriceProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
    <ImportProperty("TaxCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemTaxCodeLookUpEdit")> _
    Public Property TaxCode() As Integer
        Get
            Return GetProperty(_TaxCodeProperty)
        End Get
        Set(value As Integer)
            SetProperty(_TaxCodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _UseMarkupPercentageProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMarkupPercentage)
    <ImportProperty("UseMarkupPercentage")>
    Public Property UseMarkupPercentage() As Boolean
        Get
            Return GetProperty(_UseMarkupPercentageProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_UseMarkupPercentageProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _UseMarkupRangeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMarkupRange)
    <ImportProperty("UseMarkupRange")>
    Public Property UseMarkupRange() As Boolean
        Get
            Return GetProperty(_UseMarkupRangeProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_UseMarkupRangeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so "not entered" can be told apart from zero. The markup rules use null to mean
    ''' the field is unset.
    ''' </summary>
    Private Shared ReadOnly _MarkupPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MarkupPercentage)
    <ImportProperty("MarkupPercentage", "DevExpress.XtraEditors.Repository.RepositoryItemTextEdit")>
    Public Property MarkupPercentage() As Nullable(Of Decimal)
        Get
            Return GetProperty(_MarkupPercentageProperty)
        End Get
        Set(value As Nullable(Of Decimal))
            SetProperty(_MarkupPercentageProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _MinimumMarkupPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MinimumMarkupPercentage)
    <ImportProperty("MinimumMarkupPercentage", "DevExpress.XtraEditors.Repository.RepositoryItemTextEdit")>
    Public Property MinimumMarkupPercentage() As Nullable(Of Decimal)
        Get
            Return GetProperty(_MinimumMarkupPercentageProperty)
        End Get
        Set(value As Nullable(Of Decimal))
            SetProperty(_MinimumMarkupPercentageProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _MaximumMarkupPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MaximumMarkupPercentage)
    <ImportProperty("MaximumMarkupPercentage", "DevExpress.XtraEditors.Repository.RepositoryItemTextEdit")>
    Public Property MaximumMarkupPercentage() As Nullable(Of Decimal)
        Get
            Return GetProperty(_MaximumMarkupPercentageProperty)
        End Get
        Set(value As Nullable(Of Decimal))
            SetProperty(_MaximumMarkupPercentageProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _MarkupCostingMethodProperty As PropertyInfo(Of Nullable(Of Enumerations.MarkupCostingMethod)) = RegisterProperty(Of Nullable(Of Enumerations.MarkupCostingMethod))(Function(c) c.MarkupCostingMethod)
    ''' <summary>
    ''' Null means no costing method was chosen. GetMarkupCost then falls back to GetRealCost, and
    ''' the rules require a value whenever UseMarkupPercentage is set.
    ''' </summary>
    <ImportProperty("MarkupCostingMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(Enumerations.MarkupCostingMethod), ImportPropertyAttribute.PropertyParentType.Primary, "AllowNullInput", 0)> _
    Public Property MarkupCostingMethod() As Nullable(Of Enumerations.MarkupCostingMethod)
        Get
            Return GetProperty(_MarkupCostingMethodProperty)
        End Get
        Set(value As Nullable(Of Enumerations.MarkupCostingMethod))
            SetProperty(_MarkupCostingMethodProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Looks the product up in DetailInfoCache by the current ProductCode on each access. Every
    ''' cost and minimum-markup rule reads through this property.
    ''' </summary>
    Public ReadOnly Property ProductDetail As Inventory.ProductDetailInfo
        Get
            Return DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(ProductCode)
        End Get
    End Property

    ''' <summary>
    ''' Markup implied by the current price over the real cost, in percent, rounded to 2 places.
    ''' Example: price 15 and cost 10 give (15 - 10) / 10 * 100 = 50.00. It uses GetRealCost, not
    ''' the costing method chosen for markup.
    ''' </summary>
    Private ReadOnly Property CurrentMarkupPercentage() As Decimal
        Get
            Dim Cost As Decimal = Me.GetRealCost
            Return Decimal.Round(((Me.Price - Cost).SafeDivide(Cost, 1)) * 100, 2, MidpointRounding.AwayFromZero)
        End Get
    End Property

    ''' <summary>
    ''' Re-runs only the rules attached to Price; the price value itself is left unchanged.
    ''' </summary>
    Friend Sub RefreshPrice()
        CheckRules(_PriceProperty)
    End Sub

    ''' <summary>
    ''' A product on the standard costing method uses its standard cost. Any other product uses its
    ''' average unit cost when one is recorded, and its last cost otherwise.
    ''' </summary>
    Private Function GetRealCost() As Decimal
        Dim _Cost As Decimal = New Decimal
        If Me.ProductDetail.CostingMethod = Enumerations.InventoryCostingMethod.Standard Then
            _Cost = Me.ProductDetail.StandardCost
        ElseIf Me.ProductDetail.AverageUnitCost.HasValue Then
            _Cost = Me.ProductDetail.AverageUnitCost.Value
        Else
            _Cost = Me.ProductDetail.LastCost
        End If
        Return _Cost
    End Function

    ''' <summary>
    ''' Picks the cost matching MarkupCostingMethod. If no method is set, or the chosen cost is null
    ''' for this product, it falls back to GetRealCost. Example: LastPurchase for a product with no
    ''' recorded last purchase cost yields the real cost.
    ''' </summary>
    Private Function GetMarkupCost() As Decimal
        Dim _Cost As Nullable(Of Decimal) = New Nullable(Of Decimal)
        Select Case MarkupCostingMethod
            Case Enumerations.MarkupCostingMethod.Average
                _Cost = Me.ProductDetail.AverageUnitCost
            Case Enumerations.MarkupCostingMethod.LastPurchase
                _Cost = Me.ProductDetail.LastPurchaseUnitCost
            Case Enumerations.MarkupCostingMethod.MaximumPurchase
                _Cost = Me.ProductDetail.MaximumPurchaseUnitCost
            Case Enumerations.MarkupCostingMethod.MinimumPurchase
                _Cost = Me.ProductDetail.MinimumPurchaseUnitCost
            Case Enumerations.MarkupCostingMethod.Standard
                _Cost = Me.ProductDetail.StandardCost
        End Select
        Return If(_Cost.HasValue, _Cost.Value, GetRealCost)
    End Function

    ''' <summary>
    ''' Reports the two key properties as not writable, so edits go only to the price and markup
    ''' fields while the keys stay as fetched. Every other property defers to the base check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        If propertyName.Equals(_ProductID.Name) OrElse propertyName.Equals(_PriceScaleProperty.Name) Then
            Return False
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If
    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        With ValidationRules
            ' Priority 10 places the database existence check after the priority 5 and 6 rules on
            ' the same property.
            .AddRule(Of ProductPriceImport)(AddressOf CheckProductPriceScaleExists, _PriceScaleProperty, 10)
            ' Re-running ProductCode's rules also re-runs the price scale rules, so the existence
            ' check sees both keys.
            .AddDependentProperty(_ProductID, _PriceScaleProperty)
            .AddRule(Of ProductPriceImport)(AddressOf Validation.CommonRules.ValidTaxCode, _TaxCodeProperty, 5)

            ' Turning markup pricing on or off re-checks Price, which switches between the
            ' exclusive-price warning and the recalculation notice.
            .AddDependentProperty(_UseMarkupPercentageProperty, _PriceProperty)
            .AddDependentProperty(_MinimumMarkupPercentageProperty, _MarkupPercentageProperty)
            .AddDependentProperty(_MaximumMarkupPercentageProperty, _MarkupPercentageProperty)

            ' The exclusive-price warning and the two information rules below are non-blocking
            ' notices on the same Price property.
            .AddRule(Of ProductPriceImport)(AddressOf ValidExclusivePrice, _PriceProperty, 5)
            .AddRule(Of ProductPriceImport)(AddressOf WarnExclusivePrice, _PriceProperty, 6)

            'Warn when the price has been rounded to the stored precision
            .AddRule(Of ProductPriceImport)(AddressOf WarnPricePrecision, _PriceProperty, 6)

            ' Checks that the costing method fits the product's own costing method once markup
            ' pricing is on.
            .AddRule(Of ProductPriceImport)(AddressOf ValidMarkupCostingMethod, _MarkupCostingMethodProperty, 5)

            'Validate the min/max markup percentages entered
            .AddRule(Of ProductPriceImport)(AddressOf ValidMarkupRangePercentage, _MinimumMarkupPercentageProperty, 5)
            ' One rule serves both range fields and uses e.PropertyName to tell which field it is
            ' checking.
            .AddRule(Of ProductPriceImport)(AddressOf ValidMarkupRangePercentage, _MaximumMarkupPercentageProperty, 5)
            ' The third argument makes the dependency two-way, so editing either end of the range
            ' re-checks the other, for example minimum against maximum.
            .AddDependentProperty(_MinimumMarkupPercentageProperty, _MaximumMarkupPercentageProperty, True)
            ' Re-checked whenever the minimum or maximum changes, through the dependencies
            ' declared earlier.
            .AddRule(Of ProductPriceImport)(AddressOf ValidMarkupPercentage, _MarkupPercentageProperty, 5)
            .AddDependentProperty(_UseMarkupRangeProperty, _MinimumMarkupPercentageProperty)
            .AddDependentProperty(_UseMarkupRangeProperty, _MaximumMarkupPercentageProperty)

            ' UseMarkupRangeRequired and ValidUseMarkupRange test the same condition, but only the
            ' first skips while RuleState is not Normal.
            .AddRule(Of ProductPriceImport)(AddressOf UseMarkupRangeRequired, _UseMarkupRangeProperty, 5)
            .AddRule(Of ProductPriceImport)(AddressOf ValidUseMarkupRange, _UseMarkupRangeProperty, 5)
            .AddDependentProperty(_UseMarkupPercentageProperty, _UseMarkupRangeProperty)

            'Markup costing method must be set if using markup percentage to key price
            .AddRule(Of ProductPriceImport)(AddressOf MarkupCostingMethodRequired, _MarkupCostingMethodProperty, 5)
            .AddDependentProperty(_UseMarkupPercentageProperty, _MarkupCostingMethodProperty)
            'Force default values
            .AddDependentProperty(_UseMarkupPercentageProperty, _MarkupPercentageProperty)
            'Run the actual business rule forcing any default values, this just prevents that section
            'of processing the rule from running until required
            .AddRule(Of ProductPriceImport)(AddressOf UpdateMarkupPercentage, _MarkupPercentageProperty, 5)
            ' Attached to both the percentage and the costing method, so changing either one
            ' recomputes Price.
            .AddRule(Of ProductPriceImport)(AddressOf UpdateMarkupPercentage, _MarkupCostingMethodProperty, 5)
            'Force default values when checkbox checked first time
            .AddRule(Of ProductPriceImport)(AddressOf ForceBusinessRules, _UseMarkupPercentageProperty, 5)
            ' Both force rules fire when UseMarkupPercentage changes. They reassign values to push
            ' the dependent fields through their own rules.
            .AddRule(Of ProductPriceImport)(AddressOf ForceBusinessRules2, _UseMarkupPercentageProperty, 5)
        End With

    End Sub

    ''' <summary>
    ''' Passes when markup pricing is off. When it is on, the rule passes only if the markup range
    ''' is also in use.
    ''' </summary>
    Private Shared Function UseMarkupRangeRequired(target As ProductPriceImport, e As RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.Normal Then Return True
        e.Description = "Use Markup Range must be checked if Use Markup Percentage is checked"
        If target.UseMarkupPercentage Then
            Return target.UseMarkupRange
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Each pair of assignments sets a different value and then the original one, so every
    ''' SetProperty call is a real change that fires that property's rules. The net values are
    ''' unchanged. The costing method, when null, briefly becomes Average and then returns to null.
    ''' </summary>
    Private Shared Function ForceBusinessRules(target As ProductPriceImport, e As RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.Normal Then Return True
        If target.UseMarkupPercentage Then
            If Not target.MarkupCostingMethod.HasValue Then
                target.MarkupCostingMethod = Enumerations.MarkupCostingMethod.Average
                target.MarkupCostingMethod = Nothing
            End If
            target.UseMarkupRange = Not target.UseMarkupRange
            target.UseMarkupRange = Not target.UseMarkupRange
            ' The temporary value is zero when the percentage is null and null when it has a
            ' value, so the swap always differs from the saved value before that value is
            ' restored.
            Dim _MarkupPercentage As Decimal? = target.MarkupPercentage
            If Not _MarkupPercentage.HasValue Then
                target.MarkupPercentage = New Decimal
            Else
                target.MarkupPercentage = Nothing
            End If
            target.MarkupPercentage = _MarkupPercentage
        End If
        Return True
    End Function
    ''' <summary>
    ''' Runs whether or not markup pricing is on, and re-fires the minimum and then the maximum
    ''' range rules with the same swap-and-restore trick.
    ''' </summary>
    Private Shared Function ForceBusinessRules2(target As ProductPriceImport, e As RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.Normal Then Return True
        Dim _val As Decimal? = target.MinimumMarkupPercentage
        If Not _val.HasValue Then
            target.MinimumMarkupPercentage = New Decimal
        Else
            target.MinimumMarkupPercentage = Nothing
        End If
        target.MinimumMarkupPercentage = _val

        _val = target.MaximumMarkupPercentage
        If Not _val.HasValue Then
            target.MaximumMarkupPercentage = New Decimal
        Else
            target.MaximumMarkupPercentage = Nothing
        End If
        target.MaximumMarkupPercentage = _val
        Return True
    End Function
    ''' <summary>
    ''' Price = (markup / 100 + 1) * markup cost, rounded to the configured sales price precision.
    ''' Example: markup 25 on cost 8 gives 1.25 * 8 = 10. A null markup counts as 0, which makes the
    ''' price equal to the cost.
    ''' </summary>
    Private Shared Function UpdateMarkupPercentage(target As ProductPriceImport, e As RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.Normal Then Return True
        If Not target.UseMarkupPercentage Then Return True

        ' LoadProperty stores the new price without firing rules, so the line after it runs the
        ' Price rules explicitly.
        target.LoadProperty(_PriceProperty, Decimal.Round((target.MarkupPercentage.GetValueOrDefault / 100 + 1) * target.GetMarkupCost, Common.DefaultManager.GetManager.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
        target.CheckRules(_PriceProperty)
        Return True
    End Function

    ''' <summary>
    ''' Information severity shows a notice without blocking the row. It appears whenever markup
    ''' pricing will recompute the price.
    ''' </summary>
    Private Shared Function WarnExclusivePrice(target As ProductPriceImport, e As RuleArgs) As Boolean
        If target.UseMarkupPercentage Then
            e.Description = "This price will be recalculated and may change on processing."
            e.Severity = RuleSeverity.Information
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Compares the rounded getter with the raw stored value. Example: a stored 12.345678 reads
    ''' back as 12.34568, which produces the notice.
    ''' </summary>
    Private Shared Function WarnPricePrecision(target As ProductPriceImport, e As RuleArgs) As Boolean
        If target.Price <> target.ReadProperty(_PriceProperty) Then
            e.Description = String.Format("This price {0} has been rounded to {1}", target.ReadProperty(_PriceProperty), target.Price)
            e.Severity = RuleSeverity.Information
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' When markup pricing is on, validity comes from the RequiredAttribute check on the nullable
    ''' costing method.
    ''' </summary>
    Private Shared Function MarkupCostingMethodRequired(target As ProductPriceImport, e As RuleArgs) As Boolean
        If target.UseMarkupPercentage Then
            Dim required As New Validation.RequiredAttribute()
            e.Description = "Markup Costing Method is required."
            Return required.IsValid(target.MarkupCostingMethod)
        Else
            Return True
        End If
    End Function

    Private Shared Function ValidUseMarkupRange(target As ProductPriceImport, e As RuleArgs) As Boolean
        If target.UseMarkupRange = False AndAlso target.UseMarkupPercentage Then
            e.Description = "'Use Markup Range' must be set if 'Use Markup Percentage' is set"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Errors by default. Only a minimum below the product's enforced minimum markup is downgraded
    ''' to a warning.
    ''' </summary>
    Private Shared Function ValidMarkupRangePercentage(target As ProductPriceImport, e As RuleArgs) As Boolean
        e.Severity = RuleSeverity.Error
        ' With the range off, neither bound may hold a value. With it on, each bound must be set
        ' and must be at least -100.
        If (Not target.UseMarkupRange AndAlso e.PropertyName.Equals(_MinimumMarkupPercentageProperty.Name) AndAlso target.MinimumMarkupPercentage.HasValue) Then
            e.Description = "'Minimum Markup Percentage' can not be set when 'Use Markup Range Percentage' is not set"
            Return False
        End If
        If (Not target.UseMarkupRange AndAlso e.PropertyName.Equals(_MaximumMarkupPercentageProperty.Name) AndAlso target.MaximumMarkupPercentage.HasValue) Then
            e.Description = "'Maximum Markup Percentage' can not be set when 'Use Markup Range Percentage' is not set"
            Return False
        End If
        If Not target.UseMarkupRange Then Return True
        If e.PropertyName.Equals(_MinimumMarkupPercentageProperty.Name) Then
            If Not target.MinimumMarkupPercentage.HasValue Then
                e.Description = "A minimum markup percentage must be defined"
                Return False
            ElseIf target.MinimumMarkupPercentage.Value < -100 Then
                e.Description = "Minimum Markup percentage cannot be less than -100%"
                Return False
            ElseIf target.ProductDetail.MinimumMarkupMethod <> Enumerations.MinimumInventoryMarkupMethod.NeverEnforce AndAlso
                    target.MinimumMarkupPercentage.Value < target.ProductDetail.MinimumMarkup Then
                e.Severity = RuleSeverity.Warning
                e.Description = "The minimum markup percentage is less than the allowable minimum markup percentage to sell"
                Return False
            End If
        ElseIf e.PropertyName.Equals(_MaximumMarkupPercentageProperty.Name) Then
            If Not target.MaximumMarkupPercentage.HasValue Then
                e.Description = "A maximum markup percentage must be defined"
                Return False
            ElseIf target.MaximumMarkupPercentage.Value < -100 Then
                e.Description = "Maximum markup percentage cannot be less than -100%"
                Return False
            ElseIf target.MinimumMarkupPercentage.HasValue AndAlso target.MaximumMarkupPercentage.Value < target.MinimumMarkupPercentage.Value Then
                e.Description = "Maximum markup percentage cannot be less than the minimum markup percentage"
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Does nothing when markup pricing is off and no percentage is set. Otherwise checks a
    ''' set/unset mismatch first, then the -100 floor, then the range bounds, then the product
    ''' minimum.
    ''' </summary>
    Private Shared Function ValidMarkupPercentage(target As ProductPriceImport, e As RuleArgs) As Boolean
        If target.UseMarkupPercentage OrElse target.MarkupPercentage IsNot Nothing Then
            e.Severity = RuleSeverity.Error
            If Not target.UseMarkupPercentage AndAlso target.MarkupPercentage IsNot Nothing Then
                e.Description = "'Markup Percentage' must not be set if 'Use Markup Percentage' is not checked"
                Return False
            End If
            If target.UseMarkupPercentage AndAlso target.MarkupPercentage Is Nothing Then
                e.Description = "A markup percentage must be defined"
                Return False
            End If
            ' The two checks above guarantee a value here: this line is reached only with markup
            ' pricing on and a non-null percentage.
            If target.MarkupPercentage.Value < -100 Then
                e.Description = "Markup percentage cannot be less than -100%"
                Return False
            End If

            ' Bounds are enforced only while the range is in use. Example: a range of 10 to 20
            ' rejects 25 and rejects 5.
            If target.UseMarkupRange AndAlso target.MaximumMarkupPercentage IsNot Nothing AndAlso target.MarkupPercentage IsNot Nothing AndAlso target.MarkupPercentage > target.MaximumMarkupPercentage Then
                e.Description = "Markup percentage cannot be greater than the maximum markup percentage"
                Return False
            End If
            If target.UseMarkupRange AndAlso target.MinimumMarkupPercentage IsNot Nothing AndAlso target.MarkupPercentage IsNot Nothing AndAlso target.MarkupPercentage < target.MinimumMarkupPercentage Then
                e.Description = "Markup percentage cannot be less than the minimum markup percentage"
                Return False
            End If
            ' Example: a markup of 5 on a product with an enforced minimum markup of 10 gives a
            ' warning, not an error.
            If target.ProductDetail.MinimumMarkupMethod <> Enumerations.MinimumInventoryMarkupMethod.NeverEnforce AndAlso
                    target.MarkupPercentage.Value < target.ProductDetail.MinimumMarkup Then
                e.Severity = RuleSeverity.Warning
                e.Description = "The markup percentage is less than the allowable minimum markup percentage to sell"
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' A costing method set while markup pricing is off only triggers a warning. With markup
    ''' pricing on, the method must exist and must fit the product's costing method.
    ''' </summary>
    Private Shared Function ValidMarkupCostingMethod(target As ProductPriceImport, e As RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.Normal Then Return True
        If Not target.UseMarkupPercentage AndAlso target.MarkupCostingMethod.HasValue Then
            e.Severity = RuleSeverity.Warning
            e.Description = "Markup Costing Method will be ignored when Use Markup Percentage is not checked"
            Return False
        End If
        If Not target.UseMarkupPercentage Then Return True
        If Not target.MarkupCostingMethod.HasValue Then
            e.Severity = RuleSeverity.Error
            e.Description = "A markup costing method must be defined"
            Return False
        End If
        ' Standard markup costing requires a product on standard costing, and Average markup
        ' costing is refused for one. The other methods are not restricted.
        If target.MarkupCostingMethod.Value = Enumerations.MarkupCostingMethod.Standard AndAlso
            target.ProductDetail.CostingMethod <> Enumerations.InventoryCostingMethod.Standard Then
            e.Severity = RuleSeverity.Error
            e.Description = "You cannot use a markup costing method of standard if the products costing method is not standard"
            Return False
        End If
        If target.MarkupCostingMethod.Value = Enumerations.MarkupCostingMethod.Average AndAlso
            target.ProductDetail.CostingMethod = Enumerations.InventoryCostingMethod.Standard Then
            e.Severity = RuleSeverity.Error
            e.Description = "You cannot use a markup costing method of average if the products costing method is standard"
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Applies only to prices keyed directly. Example: cost 10 and price 10.50 give a 5.00% markup,
    ''' which is below an enforced minimum of 10 and so produces a warning.
    ''' </summary>
    Private Shared Function ValidExclusivePrice(target As ProductPriceImport, e As RuleArgs) As Boolean
        If Not target.UseMarkupPercentage AndAlso
            target.ProductDetail.MinimumMarkupMethod <> Enumerations.MinimumInventoryMarkupMethod.NeverEnforce AndAlso
            target.CurrentMarkupPercentage < target.ProductDetail.MinimumMarkup Then
            e.Severity = RuleSeverity.Warning
            e.Description = "The price is less than the allowable minimum markup percentage to sell"
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Skipped when new rows are allowed or either key is zero or negative. Otherwise the pair is
    ''' valid only when the table holds exactly one matching row.
    ''' </summary>
    Public Shared Function CheckProductPriceScaleExists(target As ProductPriceImport, e As RuleArgs) As Boolean
        If Not target.AllowNew AndAlso target.ProductCode > 0 AndAlso target.PriceScaleCode > 0 Then
            e.Description = "New price scale combination not allowed"
            Return (ScalarCommand.Execute(Of Integer)(
                String.Format("SELECT COUNT(1) FROM {0} WHERE {1} = @ProductId AND {2} = @PriceScaleId",
                              "[ic].[ProductPrice]", "ProductId", "PriceScaleId"),
                New Dictionary(Of String, Object)() From {
                    {"@ProductId", target.ProductCode},
                    {"@PriceScaleId", target.PriceScaleCode}}) = 1)
        End If
        Return True
    End Function


#End Region

#Region " CSLA Factory "

    ''' <summary>
    ''' Entry point for callers; the fetch either loads the stored row or creates a new object
    ''' carrying the given keys.
    ''' </summary>
    Public Shared Function GetPriceScale(ProductCode As Integer, PriceScale As Integer, AllowNew As Boolean) As ProductPriceImport
        Return DataPortal.Fetch(Of ProductPriceImport)(New ProductPriceScaleImportcriteria(ProductCode, PriceScale, AllowNew))
    End Function

    ''' <summary>
    ''' AllowNew is loaded first so that the rules run later can see it, including those run on the
    ''' new-object path.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As ProductPriceScaleImportcriteria)
        LoadProperty(_AllowNewProperty, criteria.AllowNew)
        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cm = cn.Connection.CreateCommand
                With cm
                    .CommandType = CommandType.Text
                    .CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ProductId AND {2} = @PriceScaleId",
                                                    "[ic].[ProductPrice]", "ProductId", "PriceScaleId")
                    .Parameters.AddWithValue("@ProductId", criteria.ProductCode)
                    .Parameters.AddWithValue("@PriceScaleId", criteria.PriceScaleCode)
                End With
                ' No matching row means a new record. Create sets defaults, the requested keys are
                ' loaded, and all rules run once before returning.
                Using reader As New ExtendedSafeDataReader(cm.ExecuteReader)
                    If reader.Read = False Then
                        DataPortal_Create()
                        'Set the key parameters that may have been passed instead of a real row
                        LoadProperty(_ProductID, criteria.ProductCode)
                        LoadProperty(_PriceScaleProperty, criteria.PriceScaleCode)
                        CheckRules()
                        Exit Sub
                    End If
                    With reader
                        LoadProperty(_IdProperty, .GetInteger("ProductPriceId"))
                        LoadProperty(_ProductID, .GetInteger("ProductId"))
                        LoadProperty(_PriceScaleProperty, .GetInteger("PriceScaleId"))
                        ' Rounded to 5 places on load, matching the Price getter.
                        LoadProperty(_PriceProperty, Decimal.Round(.GetDecimal("Price"), 5, MidpointRounding.AwayFromZero))
                        LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                        LoadProperty(_UseMarkupPercentageProperty, .GetBoolean("UseMarkupPercentage"))
                        LoadProperty(_UseMarkupRangeProperty, .GetBoolean("UseMarkupRange"))
                        ' UseMarkupPercentage and UseMarkupRange were loaded just above, so these
                        ' conditions see the row's flags. Markup fields whose flag is off stay
                        ' null, which keeps the set/unset rules satisfied.
                        If UseMarkupPercentage Then LoadProperty(_MarkupPercentageProperty, .GetDecimal("MarkupPercentage"))
                        If UseMarkupRange Then LoadProperty(_MinimumMarkupPercentageProperty, .GetDecimal("MinimumMarkupPercentage"))
                        If UseMarkupRange Then LoadProperty(_MaximumMarkupPercentageProperty, .GetDecimal("MaximumMarkupPercentage"))
                        If UseMarkupPercentage Then LoadProperty(_MarkupCostingMethodProperty, .GetInteger("MarkupCostingMethodId"))
                    End With
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Price starts at zero and the Id comes from GetNextId. MarkNew runs after the base create so
    ''' the object is treated as an insert.
    ''' </summary>
    Private Sub DataPortal_Create()
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_PriceProperty, 0)
        MyBase.DataPortal_Create()
        MarkNew()
    End Sub

#End Region

#Region " Criteria "

    ''' <summary>
    ''' Serializable so it can cross the data portal. It carries the two key codes and the AllowNew
    ''' flag into DataPortal_Fetch.
    ''' </summary>
    <Serializable()> _
    Private Class ProductPriceScaleImportcriteria

        Private _ProductCode As Integer
        Public ReadOnly Property ProductCode() As Integer
            Get
                Return _ProductCode
            End Get
        End Property

        Private _PriceScaleCode As Integer
        Public ReadOnly Property PriceScaleCode() As Integer
            Get
                Return _PriceScaleCode
            End Get
        End Property

        Private _AllowNew As Boolean
        Public ReadOnly Property AllowNew() As Boolean
            Get
                Return _AllowNew
            End Get
        End Property

        Public Sub New(ProductCode As Integer, PriceScale As Integer, AllowNew As Boolean)
            Me._ProductCode = ProductCode
            Me._PriceScaleCode = PriceScale
            Me._AllowNew = AllowNew
        End Sub

    End Class

#End Region

End Class
End Namespace
