' Holds one sales price of a structured product for one price scale. It keeps the tax-exclusive
' and tax-inclusive prices in step through the tax engine, and can instead derive the exclusive
' price from a markup percentage over the product's cost. Property setters only round values; the
' CSLA business rules registered in AddBusinessRules do the cross-property work, and many of them
' load fields directly and then re-run other properties' rules by hand. CanWriteProperty decides
' which fields are editable in markup mode. The parent StructuredProductPriceList and its
' RootParent product supply the fallback tax code, the cost and the minimum markup. Saving and
' deleting go through stored procedures, with the owning product passed in.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common

Namespace Inventory

    ''' <summary>
    ''' Serializable so the object can be moved and cloned by the CSLA data portal.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class StructuredProductPrice

        Inherits CalvefenGeneralBusinessBase(Of StructuredProductPrice)

#Region "Constructor(s)"

        ''' <summary>
        ''' Private, so callers use GetObject or NewObject; IEditableObject handling on the base is
        ''' switched off for this child object.
        ''' </summary>
        Private Sub New()
            Me.DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' Runs Child_Fetch through the data portal, which reads the current row of the supplied
        ''' reader; the caller positions and advances the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As StructuredProductPrice
            Return DataPortal.FetchChild(Of StructuredProductPrice)(edr)
        End Function

        ''' <summary>
        ''' Runs Child_Create through the data portal to build a new, unsaved price with markup
        ''' fields cleared.
        ''' </summary>
        Friend Shared Function NewObject() As StructuredProductPrice
            Return DataPortal.CreateChild(Of StructuredProductPrice)()
        End Function

#End Region

#Region "Business Properties"

        ''' <summary>
        ''' Key sent to the merge and delete procedures, and compared by CheckUniquePriceScales so
        ''' that a price does not count itself as a duplicate.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Goes through PriceScaleDetails, so reading it can reload the scale details if
        ''' PriceScaleId has changed since the last read.
        ''' </summary>
        Public ReadOnly Property PriceScaleCurrencyId As Integer
            Get
                Return PriceScaleDetails.Currency.Id
            End Get
        End Property

        ''' <summary>
        ''' Changing it runs ValidPriceScale and then CheckUniquePriceScales, in priority order 1
        ''' then 2.
        ''' </summary>
        <Required()>
        Public Property PriceScaleId() As Integer
            Get
                Return GetProperty(_PriceScaleIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_PriceScaleIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Rounded on set to the sales price precision with halves away from zero; for example,
        ''' 10.125 at precision 2 is stored as 10.13. CanWriteProperty blocks this setter while
        ''' UseMarkupPercentage is on, because UpdateMarkupPercentage then sets the value.
        ''' </summary>
        <PositiveRange()>
        Public Property ExclusivePrice As Decimal
            Get
                Return GetProperty(_ExclusivePriceProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ExclusivePriceProperty, Decimal.Round(value, DefaultManager.GetManager().IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Normally derived from ExclusivePrice and the tax code. Setting it directly makes
        ''' UpdateInclusiveAndExclusivePrice back-calculate ExclusivePrice from it.
        ''' </summary>
        <PositiveRange()>
        Public Property InclusivePrice As Decimal
            Get
                Return GetProperty(_InclusivePriceProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_InclusivePriceProperty, Decimal.Round(value, DefaultManager.GetManager().IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' The prices tax code that is actually used (in the case when tax code is null)
        ''' </summary>
        Friend ReadOnly Property ProductTaxCode() As Integer
            Get
                ' Each step is used only when the earlier one is not above zero: the price's own
                ' tax code, then the product's sales tax code, then the default taxable tax code.
                Dim intReturnValue As Integer

                'If there is an explicit tax code set on the price then default to that
                If Me.TaxCode > 0 Then
                    intReturnValue = GetProperty(_TaxCodeProperty)

                    'If the parent has an explicit tax code set then we default to that
                ElseIf Me.Parent IsNot Nothing AndAlso CType(Me.Parent, StructuredProductPriceList).RootParent.SalesTaxCodeId > 0 Then
                    intReturnValue = CType(Me.Parent, StructuredProductPriceList).RootParent.SalesTaxCodeId

                    'If all else fails then we default to the product taxable tax code
                Else
                    intReturnValue = DefaultManager.GetManager().DR.TaxableTaxCode

                End If

                Return intReturnValue

            End Get

        End Property

        ''' <summary>
        ''' Cached details of the selected price scale. The cache is reloaded whenever its Id no
        ''' longer matches PriceScaleId, so a changed scale is picked up on the next read without an
        ''' explicit reset.
        ''' </summary>
        Private ReadOnly Property PriceScaleDetails As PriceScaleDetailInfo
            Get
                If Not FieldManager.FieldExists(_PriceScaleDetailsProperty) OrElse ReadProperty(_PriceScaleDetailsProperty).Id <> PriceScaleId Then
                    ' LoadProperty stores the details without running rules or marking the object
                    ' changed.
                    LoadProperty(_PriceScaleDetailsProperty, PriceScaleDetailInfo.GetObject(PriceScaleId))
                End If
                Return GetProperty(_PriceScaleDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Zero means no explicit tax code, and ProductTaxCode then falls back to the product's or
        ''' the default code. Changing it recalculates InclusivePrice and runs ValidTaxCode.
        ''' </summary>
        Public Property TaxCode As Integer
            Get
                Return GetProperty(_TaxCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TaxCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Whether this price should use a markup percentage for its price
        ''' </summary>
        Public Property UseMarkupPercentage As Boolean
            Get
                Return GetProperty(_UseMarkupPercentageProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_UseMarkupPercentageProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Whether this price should use a markup range for its price
        ''' </summary>
        Public Property UseMarkupRange As Boolean
            Get
                Return GetProperty(_UseMarkupRangeProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_UseMarkupRangeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Only used when <see cref="UseMarkupPercentage"/> is True, indicates the costing method to use for the markup percentage calculation
        ''' </summary>
        Public Property MarkupCostingMethod As MarkupCostingMethod?
            Get
                Return GetProperty(_MarkupCostingMethodProperty)
            End Get
            Set(value As MarkupCostingMethod?)
                SetProperty(_MarkupCostingMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Only used when <see cref="UseMarkupPercentage"/> is True, indicates the markup percentage for this price
        ''' </summary>
        Public Property MarkupPercentage As Decimal?
            Get
                Return GetProperty(_MarkupPercentageProperty)
            End Get
            Set(value As Decimal?)
                ' Rounded to Constants.Decimals.Percentages places. Nothing is stored unchanged,
                ' and the markup rules treat it as not defined.
                SetProperty(_MarkupPercentageProperty, If(value.HasValue, Decimal.Round(value.Value, Constants.Decimals.Percentages, MidpointRounding.AwayFromZero), value))
            End Set
        End Property

        ''' <summary>
        ''' Only used when <see cref="UseMarkupRange"/> is True, indicates the minimum markup for this price
        ''' </summary>
        Public Property MinimumMarkupPercentage As Decimal?
            Get
                Return GetProperty(_MinimumMarkupPercentageProperty)
            End Get
            Set(value As Decimal?)
                SetProperty(_MinimumMarkupPercentageProperty, If(value.HasValue, Decimal.Round(value.Value, Constants.Decimals.Percentages, MidpointRounding.AwayFromZero), value))
            End Set
        End Property

        ''' <summary>
        ''' Only used when <see cref="UseMarkupRange"/> is True, indicates the maximum markup for this price
        ''' </summary>
        Public Property MaximumMarkupPercentage As Decimal?
            Get
                Return GetProperty(_MaximumMarkupPercentageProperty)
            End Get
            Set(value As Decimal?)
                SetProperty(_MaximumMarkupPercentageProperty, If(value.HasValue, Decimal.Round(value.Value, Constants.Decimals.Percentages, MidpointRounding.AwayFromZero), value))
            End Set
        End Property

        ''' <summary>
        ''' Markup over cost; for example, price 100 and cost 80 give (100 - 80) / 80 * 100 = 25.00,
        ''' rounded to 2 places.
        ''' </summary>
        Public ReadOnly Property CurrentMarkupPercentage As Decimal
            Get
                Dim decCost As Decimal = GetRealCost()

                Return Decimal.Round((exclusivePrice - decCost).SafeDivide(decCost, 1) * 100, 2, MidpointRounding.AwayFromZero)

            End Get
        End Property

        ''' <summary>
        ''' Margin on the selling price; for example, price 100 and cost 80 give (100 - 80) / 100 *
        ''' 100 = 20.00. The divisor here is the price, not the cost.
        ''' </summary>
        Public ReadOnly Property CurrentMarginPercentage As Decimal
            Get
                Dim decCost As Decimal = GetRealCost()

                Return Decimal.Round((exclusivePrice - decCost).SafeDivide(exclusivePrice, 0) * 100, 2, MidpointRounding.AwayFromZero)

            End Get
        End Property

        ''' <summary>
        ''' Plain price minus cost, rounded to 2 places; price 100 and cost 80 give 20.00.
        ''' </summary>
        Public ReadOnly Property CurrentGrossMargin As Decimal
            Get
                Dim decCost As Decimal = GetRealCost()

                Return Decimal.Round(exclusivePrice - decCost, 2, MidpointRounding.AwayFromZero)
            End Get
        End Property

#End Region

#Region "Parent Properties"

        ''' <summary>
        ''' Nothing when there is no parent or the parent is not a StructuredProductPriceList. The
        ''' cost and minimum-markup code checks for Nothing before reading product values.
        ''' </summary>
        Private ReadOnly Property RootParent() As StructuredProduct
            Get
                Return TryCast(Me.Parent, StructuredProductPriceList)?.RootParent
            End Get

        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Calls the validate rules on the <see cref="MinimumMarkupPercentage"/>  / <see cref="MarkupPercentage"/> of the price so if there is a minimum which depends on the products minimum it will be called
        ''' </summary>
        Friend Sub CheckMinimumAllowableMarkup()

            ' In markup mode the minimum check lives in the markup-field rules; otherwise
            ' ValidExclusivePrice does it from the current price.
            If Me.UseMarkupPercentage Then
                CheckRules(_MinimumMarkupPercentageProperty)
                CheckRules(_MarkupPercentageProperty)
            Else
                CheckRules(_ExclusivePriceProperty)
            End If

        End Sub

        ''' <summary>
        ''' Re-runs the ExclusivePrice rules, so the minimum markup warning and, through
        ''' UpdateInclusiveAndExclusivePrice, InclusivePrice reflect the current product data.
        ''' </summary>
        Friend Sub RefreshPrice()

            CheckRules(_ExclusivePriceProperty)

        End Sub

        Private Function GetRealCost() As Decimal

            Dim decCost As Decimal = 0

            ' With no RootParent the null-conditional comparison is Nothing, which If treats as
            ' False. The ElseIf also fails, so the cost stays 0.
            If RootParent?.CostingMethod = InventoryCostingMethod.Standard Then
                decCost = RootParent.StandardCost
            ElseIf RootParent IsNot Nothing Then
                decCost = RootParent.LastCost
            End If

            Return decCost

        End Function

        ''' <summary>
        ''' Cost base for deriving a markup percentage or a markup-driven price; it returns
        ''' GetRealCost.
        ''' </summary>
        Private Function GetMarkupCost() As Decimal

            Return GetRealCost()

        End Function

        ''' <summary>
        ''' Same formula as CurrentMarkupPercentage but kept to 4 places. It is used to seed markup
        ''' fields, whose setters then round to Constants.Decimals.Percentages.
        ''' </summary>
        Private Function GetMarkupPercentage() As Decimal

            Dim decCost As Decimal = GetMarkupCost()

            Return Decimal.Round((exclusivePrice - decCost).SafeDivide(decCost, 1) * 100, 4, MidpointRounding.AwayFromZero)

        End Function
#End Region

#Region "Overrides"

        ''' <summary>
        ''' In markup mode the prices and the UseMarkupRange flag are locked, because the rules set
        ''' them. Outside markup mode the markup percentage and costing method are locked. The
        ''' minimum and maximum are writable only when UseMarkupRange is on.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If Me.UseMarkupPercentage AndAlso (propertyName.Equals(_ExclusivePriceProperty.Name) OrElse propertyName.Equals(_InclusivePriceProperty.Name)) Then
                Return False
            End If
            If Not Me.UseMarkupPercentage AndAlso (propertyName.Equals(_MarkupCostingMethodProperty.Name) OrElse propertyName.Equals(_MarkupPercentageProperty.Name)) Then
                Return False
            End If
            ' For example, with UseMarkupPercentage False and UseMarkupRange True,
            ' MinimumMarkupPercentage is writable; with both False it is not, and the base check
            ' is skipped.
            If Not Me.UseMarkupPercentage AndAlso (propertyName.Equals(_MinimumMarkupPercentageProperty.Name) OrElse propertyName.Equals(_MaximumMarkupPercentageProperty.Name)) Then
                Return Me.UseMarkupRange
            End If
            If Me.UseMarkupPercentage AndAlso propertyName.Equals(_UseMarkupRangeProperty.Name) Then
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Lower priority numbers run first for a property, so checks at 0 run before the update
        ''' rules at 1 that derive other fields from the same value.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of StructuredProductPrice)(AddressOf Validation.CommonRules.ValidPriceScale, _PriceScaleIdProperty, 1)
            ValidationRules.AddRule(Of StructuredProductPrice)(AddressOf CheckUniquePriceScales, _PriceScaleIdProperty, 2)
            ' Inclusive, exclusive and tax code all share one rule, which branches on
            ' e.PropertyName to decide which price to recompute.
            ValidationRules.AddRule(Of StructuredProductPrice)(AddressOf UpdateInclusiveAndExclusivePrice, _InclusivePriceProperty)
            ValidationRules.AddRule(Of StructuredProductPrice)(AddressOf ValidExclusivePrice, _ExclusivePriceProperty, 0)
            ValidationRules.AddRule(Of StructuredProductPrice)(AddressOf UpdateInclusiveAndExclusivePrice, _ExclusivePriceProperty, 1)
            ValidationRules.AddRule(Of StructuredProductPrice)(AddressOf UpdateInclusiveAndExclusivePrice, _TaxCodeProperty)
            ValidationRules.AddRule(Of StructuredProductPrice)(AddressOf Validation.CommonRules.ValidTaxCode, _TaxCodeProperty)
            ValidationRules.AddRule(Of StructuredProductPrice)(AddressOf UpdateUseMarkupPercentage, _UseMarkupPercentageProperty)
            ValidationRules.AddRule(Of StructuredProductPrice)(AddressOf UpdateUseMarkupRange, _UseMarkupRangeProperty)
            ValidationRules.AddRule(Of StructuredProductPrice)(AddressOf ValidMarkupPercentage, _MarkupPercentageProperty, 0)
            ValidationRules.AddRule(Of StructuredProductPrice)(AddressOf UpdateMarkupPercentage, _MarkupPercentageProperty, 1)
            ValidationRules.AddRule(Of StructuredProductPrice)(AddressOf ValidMarkupRangePercentage, _MinimumMarkupPercentageProperty)
            ValidationRules.AddRule(Of StructuredProductPrice)(AddressOf ValidMarkupRangePercentage, _MaximumMarkupPercentageProperty)
            ' A change to the minimum re-checks the maximum and the markup percentage, and a
            ' change to the maximum re-checks the markup percentage, so range violations surface
            ' on whichever field depends on the edited bound.
            ValidationRules.AddDependentProperty(_MinimumMarkupPercentageProperty, _MaximumMarkupPercentageProperty)
            ValidationRules.AddDependentProperty(_MinimumMarkupPercentageProperty, _MarkupPercentageProperty)
            ValidationRules.AddDependentProperty(_MaximumMarkupPercentageProperty, _MarkupPercentageProperty)
            ' The costing method is validated first, then the price is re-derived from the markup.
            ValidationRules.AddRule(Of StructuredProductPrice)(AddressOf ValidMarkupCostingMethod, _MarkupCostingMethodProperty, 0)
            ValidationRules.AddRule(Of StructuredProductPrice)(AddressOf UpdateMarkupPercentage, _MarkupCostingMethodProperty, 1)

        End Sub

        ''' <summary>
        ''' Recomputes ExclusivePrice from the markup percentage and cost, but only in normal rule
        ''' state and in markup mode, so fetch-time and bulk loads do not overwrite stored prices.
        ''' </summary>
        Private Shared Function UpdateMarkupPercentage(target As StructuredProductPrice, e As RuleArgs) As Boolean
            If Not target.RuleState = ValidationRuleState.Normal Then
                Return True
            End If
            If Not target.UseMarkupPercentage Then
                Return True
            End If

            ' A missing markup counts as 0. For example, markup 25 and cost 80 give (0.25 + 1) *
            ' 80 = 100, rounded to the sales price precision. LoadProperty is used because
            ' CanWriteProperty blocks ExclusivePrice in markup mode.
            target.LoadProperty(_ExclusivePriceProperty, Decimal.Round((((target.MarkupPercentage.GetValueOrDefault() / 100) + 1) * target.GetMarkupCost()), DefaultManager.GetManager().IC.SalesPricePrecision, MidpointRounding.AwayFromZero))

            ' LoadProperty runs no rules, so the ExclusivePrice rules are started here to refresh
            ' InclusivePrice through UpdateInclusiveAndExclusivePrice.
            target.CheckRules(_ExclusivePriceProperty)

            Return True
        End Function

        ''' <summary>
        ''' Warns when a manually entered price falls below the product's minimum markup. In markup
        ''' mode it always passes, since ValidMarkupPercentage covers that case.
        ''' </summary>
        Private Shared Function ValidExclusivePrice(target As StructuredProductPrice, e As RuleArgs) As Boolean
            If target.UseMarkupPercentage Then
                Return True
            End If

            If target.RootParent IsNot Nothing AndAlso target.RootParent.MinimumMarkupMethod <> MinimumInventoryMarkupMethod.NeverEnforce Then

                ' For example, with a minimum markup of 30, price 100 and cost 80 give a current
                ' markup of 25, which is below 30. The result is a warning, not an error.
                If target.CurrentMarkupPercentage < target.RootParent.MinimumMarkup Then

                    e.Severity = RuleSeverity.Warning
                    e.Description = "The price is less than the allowable minimum markup percentage to sell"
                    Return False

                End If

            End If

            Return True
        End Function

        ''' <summary>
        ''' Errors cover a missing markup, a markup below -100 and a markup outside the range;
        ''' falling below the product minimum is only a warning. The range checks run before the
        ''' product-minimum check.
        ''' </summary>
        Private Shared Function ValidMarkupPercentage(target As StructuredProductPrice, e As RuleArgs) As Boolean
            If Not target.UseMarkupPercentage Then
                Return True
            End If
            If Not target.MarkupPercentage.HasValue Then
                e.Description = "A markup percentage must be defined"
                Return False
            End If

            ' -100 is the lowest value that still gives a price of zero or more: (-100 / 100 + 1)
            ' * cost = 0.
            If target.MarkupPercentage.Value < -100 Then
                e.Description = "Markup percentage cannot be less than -100%"
                Return False
            End If

            ' When the bound is Nothing the lifted comparison yields Nothing, which If treats as
            ' False, so an undefined bound imposes no limit.
            If target.MarkupPercentage > target.MaximumMarkupPercentage Then
                e.Description = "Markup percentage cannot be greater than the maximum markup percentage"
                Return False
            End If

            If target.MarkupPercentage < target.MinimumMarkupPercentage Then
                e.Description = "Markup percentage cannot be less than the minimum markup percentage"
                Return False
            End If

            If target.RootParent IsNot Nothing AndAlso target.RootParent.MinimumMarkupMethod <> MinimumInventoryMarkupMethod.NeverEnforce Then

                If target.MarkupPercentage.Value < target.RootParent.MinimumMarkup Then

                    e.Severity = RuleSeverity.Warning
                    e.Description = "The markup percentage is less than the allowable minimum markup percentage to sell"
                    Return False

                End If

            End If
            Return True
        End Function

        ''' <summary>
        ''' Active only when UseMarkupRange is on. The branch depends on which bound raised the
        ''' rule, so each bound reports its own errors; only the minimum is checked against the
        ''' product minimum.
        ''' </summary>
        Private Shared Function ValidMarkupRangePercentage(target As StructuredProductPrice, e As RuleArgs) As Boolean
            If Not target.UseMarkupRange Then
                Return True
            End If
            If e.PropertyName.Equals(_MinimumMarkupPercentageProperty.Name) Then
                If Not target.MinimumMarkupPercentage.HasValue Then
                    e.Description = "A minimum markup percentage must be defined"
                    Return False
                End If
                If target.MinimumMarkupPercentage.Value < -100 Then
                    e.Description = "Minimum Markup percentage cannot be less than -100%"
                    Return False
                End If

                If target.RootParent IsNot Nothing AndAlso target.RootParent.MinimumMarkupMethod <> MinimumInventoryMarkupMethod.NeverEnforce Then

                    If target.MinimumMarkupPercentage.Value < target.RootParent.MinimumMarkup Then

                        e.Severity = RuleSeverity.Warning
                        e.Description = "The minimum markup percentage is less than the allowable minimum markup percentage to sell"
                        Return False

                    End If

                End If

            ElseIf e.PropertyName.Equals(_MaximumMarkupPercentageProperty.Name) Then
                If Not target.MaximumMarkupPercentage.HasValue Then
                    e.Description = "A maximum markup percentage must be defined"
                    Return False
                End If
                If target.MaximumMarkupPercentage.Value < -100 Then
                    e.Description = "Maximum markup percentage cannot be less than -100%"
                    Return False
                End If

                ' The order check runs only when both bounds have values; for example, minimum 20
                ' and maximum 15 fail here.
                If target.MinimumMarkupPercentage.HasValue AndAlso target.MaximumMarkupPercentage.Value < target.MinimumMarkupPercentage.Value Then
                    e.Description = "Maximum markup percentage cannot be less than the minimum markup percentage"
                    Return False
                End If
            End If

            Return True

        End Function

        ''' <summary>
        ''' In markup mode a costing method is required, and it must agree with the product's
        ''' costing method: Standard only for standard-costed products, and Average only for the
        ''' others.
        ''' </summary>
        Private Shared Function ValidMarkupCostingMethod(target As StructuredProductPrice, e As RuleArgs) As Boolean
            If Not target.UseMarkupPercentage Then
                Return True
            End If
            If Not target.MarkupCostingMethod.HasValue Then
                e.Description = "A markup costing method must be defined"
                Return False
            End If

            ' With no RootParent the null-conditional comparison is Nothing and the whole
            ' condition counts as False, so Standard passes.
            If target.MarkupCostingMethod = Enumerations.MarkupCostingMethod.Standard AndAlso target.RootParent?.CostingMethod <> InventoryCostingMethod.Standard Then
                e.Description = "You cannot use a markup costing method of standard if the products costing method is not standard"
                Return False
            End If

            If target.MarkupCostingMethod = Enumerations.MarkupCostingMethod.Average AndAlso target.RootParent?.CostingMethod = InventoryCostingMethod.Standard Then
                e.Description = "You cannot use a markup costing method of average if the products costing method is standard"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Turning the range on seeds both bounds from the current markup when no minimum exists;
        ''' turning it off clears both. It only acts in normal rule state.
        ''' </summary>
        Private Shared Function UpdateUseMarkupRange(target As StructuredProductPrice, e As RuleArgs) As Boolean

            If Not target.RuleState = ValidationRuleState.Normal Then
                Return True
            End If

            If target.UseMarkupRange Then

                If Not target.MinimumMarkupPercentage.HasValue Then

                    ' Setters inside BypassPropertyChecks skip rule checks, which is why
                    ' CheckRules is called by hand afterwards. The setters' rounding still
                    ' applies.
                    Using target.BypassPropertyChecks

                        ' For example, price 100 and cost 80 seed both the minimum and the maximum
                        ' at 25.
                        target.MinimumMarkupPercentage = target.GetMarkupPercentage()
                        target.MaximumMarkupPercentage = target.MinimumMarkupPercentage

                        target.CheckRules(_MinimumMarkupPercentageProperty)

                    End Using

                End If

            Else

                Using target.BypassPropertyChecks

                    target.MinimumMarkupPercentage = Nothing
                    target.MaximumMarkupPercentage = Nothing

                    ' The bounds are re-checked after clearing so that errors from the old range
                    ' values are replaced.
                    target.CheckRules(_MaximumMarkupPercentageProperty)
                    target.CheckRules(_MinimumMarkupPercentageProperty)
                End Using

            End If

            Return True

        End Function

        ''' <summary>
        ''' Switching markup mode on fills in defaults in order: the costing method, then the range,
        ''' then the markup percentage. The range therefore exists before the markup is validated
        ''' against it. Switching it off clears the markup fields.
        ''' </summary>
        Private Shared Function UpdateUseMarkupPercentage(target As StructuredProductPrice, e As RuleArgs) As Boolean

            If Not target.RuleState = ValidationRuleState.Normal Then
                Return True
            End If

            If target.UseMarkupPercentage Then

                ' The default costing method follows the product: Standard for standard-costed
                ' products, and Average otherwise, including when there is no RootParent.
                Using target.BypassPropertyChecks
                    If Not target.MarkupCostingMethod.HasValue Then
                        If target.RootParent?.CostingMethod = InventoryCostingMethod.Standard Then
                            target.MarkupCostingMethod = Enumerations.MarkupCostingMethod.Standard
                        Else
                            target.MarkupCostingMethod = Enumerations.MarkupCostingMethod.Average
                        End If
                    End If
                End Using

                ' UseMarkupRange is read-only in markup mode, so it is loaded directly. Its rules
                ' are then run so that UpdateUseMarkupRange seeds the bounds.
                If Not target.UseMarkupRange Then
                    target.LoadProperty(_UseMarkupRangeProperty, True)
                    target.CheckRules(_UseMarkupRangeProperty)
                End If

                ' Assigned outside BypassPropertyChecks so that the MarkupPercentage rules run and
                ' UpdateMarkupPercentage re-derives ExclusivePrice from the seeded value.
                If Not target.MarkupPercentage.HasValue Then
                    target.MarkupPercentage = target.GetMarkupPercentage()
                End If

            Else

                ' UseMarkupRange and its bounds are left unchanged here; only the markup
                ' percentage and costing method are cleared.
                Using target.BypassPropertyChecks

                    target.MarkupPercentage = Nothing
                    target.MarkupCostingMethod = Nothing

                    target.CheckRules(_MarkupPercentageProperty)
                    target.CheckRules(_MarkupCostingMethodProperty)

                End Using

            End If

            Return True

        End Function

        ''' <summary>
        ''' Compares against every sibling in the parent list. The Id test skips the price itself,
        ''' so two entries with the same scale each report the error.
        ''' </summary>
        Private Shared Function CheckUniquePriceScales(ByVal target As StructuredProductPrice, ByVal e As RuleArgs) As Boolean

            If target.Parent IsNot Nothing Then

                For Each price As StructuredProductPrice In DirectCast(target.Parent, StructuredProductPriceList)

                    ' For example, two prices with PriceScaleId 3 and Ids 7 and 9 fail, while a
                    ' price compared with itself (Id 7 and Id 7) does not.
                    If target.PriceScaleId = price.PriceScaleId AndAlso target.Id <> price.Id Then
                        e.Description = "Duplicate price scales are not allowed"
                        Return False
                    End If

                Next

            End If

            Return True

        End Function

        ''' <summary>
        ''' Keeps the two prices consistent. A change to the exclusive price or the tax code
        ''' recomputes the inclusive price, and a change to the inclusive price recomputes the
        ''' exclusive one.
        ''' </summary>
        Private Shared Function UpdateInclusiveAndExclusivePrice(ByVal target As StructuredProductPrice, ByVal e As RuleArgs) As Boolean

            ' Unlike the other update rules, this one also runs in the fetch state.
            If target.RuleState <> ValidationRuleState.OnFetch AndAlso Not target.RuleState = ValidationRuleState.Normal Then
                Return True
            End If

            ' ProductTaxCode already falls back to the default taxable code, so this second
            ' fallback applies only if that default is itself not above zero.
            Dim intTaxCode As Integer = If(target.ProductTaxCode > 0, target.ProductTaxCode, DefaultManager.GetManager().DR.TaxableTaxCode)

            If e.PropertyName.Equals(_ExclusivePriceProperty.Name) OrElse e.PropertyName.Equals(_TaxCodeProperty.Name) Then

                Dim decOriginalPrice As Decimal = target.InclusivePrice

                ' Adds the exclusive tax to the exclusive price; for example, 100 with 15% tax
                ' becomes 115, rounded to the sales price precision. The tax is computed at
                ' maximum precision so that rounding happens once.
                target.LoadProperty(_InclusivePriceProperty, Decimal.Round(target.ExclusivePrice + TaxEngine.CalculateExclusiveTax(target.ExclusivePrice, intTaxCode, Common.Transaction.DECIMAL_MAX_PRECISION).TotalTax, DefaultManager.GetManager().IC.SalesPricePrecision, MidpointRounding.AwayFromZero))

                ' The InclusivePrice rules run only when the value actually changed, so setting
                ' the same price does not bounce back into the exclusive branch.
                If decOriginalPrice <> target.InclusivePrice Then
                    target.CheckRules(_InclusivePriceProperty)
                End If

            ElseIf e.PropertyName.Equals(_InclusivePriceProperty.Name) Then

                Dim decOriginalPrice As Decimal = target.ExclusivePrice

                ' Removes the tax contained in the inclusive price; for example, 115 at 15%
                ' becomes 100. The result is rounded to 5 places rather than the sales price
                ' precision.
                target.LoadProperty(_ExclusivePriceProperty, Decimal.Round(target.InclusivePrice - TaxEngine.CalculateInclusiveTax(target.InclusivePrice, intTaxCode, Common.Transaction.DECIMAL_MAX_PRECISION).TotalTax, 5, MidpointRounding.AwayFromZero))

                If decOriginalPrice <> target.ExclusivePrice Then
                    target.CheckRules(_ExclusivePriceProperty)
                End If

            End If

            Return True

        End Function

#End Region

#Region "CSLA"

#Region "Properities"

        ''' <summary>
        ''' Registered property metadata. The string names of these entries are what
        ''' CanWriteProperty and the rules compare against e.PropertyName.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _PriceScaleIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PriceScaleId)
        Private Shared ReadOnly _ExclusivePriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExclusivePrice)
        Private Shared ReadOnly _InclusivePriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InclusivePrice)
        ''' <summary>
        ''' Registered so that the field manager can hold the cached scale details that
        ''' PriceScaleDetails loads.
        ''' </summary>
        Private Shared ReadOnly _PriceScaleDetailsProperty As PropertyInfo(Of PriceScaleDetailInfo) = RegisterProperty(Of PriceScaleDetailInfo)(Function(c) c.PriceScaleDetails)
        Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)
        Private Shared ReadOnly _UseMarkupPercentageProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMarkupPercentage)
        Private Shared ReadOnly _UseMarkupRangeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMarkupRange)
        Private Shared ReadOnly _MarkupCostingMethodProperty As PropertyInfo(Of MarkupCostingMethod?) = RegisterProperty(Of MarkupCostingMethod?)(Function(c) c.MarkupCostingMethod)
        Private Shared ReadOnly _MarkupPercentageProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.MarkupPercentage)
        Private Shared ReadOnly _MinimumMarkupPercentageProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.MinimumMarkupPercentage)
        Private Shared ReadOnly _MaximumMarkupPercentageProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.MaximumMarkupPercentage)

#End Region

#Region "Child Operations"

        ''' <summary>
        ''' New prices start at a zero price with markup mode off and all markup fields Nothing. The
        ''' Id comes from GetNextId and is replaced by the one the merge procedure returns on save.
        ''' </summary>
        Protected Overrides Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_ExclusivePriceProperty, 0D)
            LoadProperty(_UseMarkupPercentageProperty, False)

            LoadProperty(_MarkupPercentageProperty, Nothing)
            LoadProperty(_MaximumMarkupPercentageProperty, Nothing)
            LoadProperty(_MinimumMarkupPercentageProperty, Nothing)
            LoadProperty(_MarkupCostingMethodProperty, Nothing)

            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Loads all columns with LoadProperty, so no rules run during the fetch. InclusivePrice is
        ''' not a column; it is computed from the stored price and tax code.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr

                LoadProperty(_IdProperty, .GetInteger("StructuredProductPriceId"))
                LoadProperty(_PriceScaleIdProperty, .GetInteger("PriceScaleId"))
                ' The stored price is rounded to 5 places, matching the precision used when the
                ' exclusive price is back-calculated.
                LoadProperty(_ExclusivePriceProperty, Decimal.Round(.GetDecimal("Price"), 5, MidpointRounding.AwayFromZero))
                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_UseMarkupPercentageProperty, .GetBoolean("UseMarkupPercentage"))
                ' A NULL costing method column is kept as Nothing rather than converted to an enum
                ' value.
                If .GetNullableInteger("MarkupCostingMethodId").HasValue Then
                    LoadProperty(_MarkupCostingMethodProperty, .GetEnum(Of MarkupCostingMethod)("MarkupCostingMethodId"))
                Else
                    LoadProperty(_MarkupCostingMethodProperty, Nothing)
                End If
                LoadProperty(_MarkupPercentageProperty, .GetNullableDecimal("MarkupPercentage"))
                LoadProperty(_UseMarkupRangeProperty, .GetBoolean("UseMarkupRange"))
                LoadProperty(_MinimumMarkupPercentageProperty, .GetNullableDecimal("MinimumMarkupPercentage"))
                LoadProperty(_MaximumMarkupPercentageProperty, .GetNullableDecimal("MaximumMarkupPercentage"))

                ' This runs after TaxCode is loaded, because ProductTaxCode reads it and may fall
                ' back to the parent's sales tax code.
                LoadProperty(_InclusivePriceProperty, Decimal.Round(ExclusivePrice + TaxEngine.CalculateExclusiveTax(ExclusivePrice, ProductTaxCode, Common.Transaction.DECIMAL_MAX_PRECISION).TotalTax, DefaultManager.GetManager().IC.SalesPricePrecision, MidpointRounding.AwayFromZero))

            End With

        End Sub

        ''' <summary>
        ''' Inserts and updates share one merge call; the procedure receives the Id and returns the
        ''' stored one.
        ''' </summary>
        Private Sub Child_Insert(ByVal parent As StructuredProduct)
            DoInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(ByVal parent As StructuredProduct)
            DoInsertUpdate(parent)
        End Sub

        ''' <summary>
        ''' Deletes the row by Id using the platform connection. The parent product is passed in but
        ''' not used.
        ''' </summary>
        Private Sub Child_DeleteSelf(ByVal parent As StructuredProduct)

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deleteStructuredProductPrice]"
                    cmd.Parameters.AddWithValue("@StructuredProductPriceId", ReadProperty(_IdProperty))

                    cmd.ExecuteNonQuery()

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Writes the price through the merge procedure. The markup parameters are sent only when
        ''' their flags are on, so the procedure receives them only in those modes.
        ''' </summary>
        Private Overloads Sub DoInsertUpdate(ByVal parent As StructuredProduct)

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[mergeStructuredProductPrice]"

                    ' InputOutput so that the procedure can return the Id of a newly inserted row
                    ' in the same parameter.
                    Dim prmId As New SqlClient.SqlParameter("@StructuredProductPriceId", SqlDbType.Int) With {
                            .Direction = ParameterDirection.InputOutput,
                            .Value = Me.Id}

                    ' Property reads go through BypassPropertyChecks so that read authorization
                    ' does not block the save.
                    Using BypassPropertyChecks
                        With cmd
                            .Parameters.Add(prmId)

                            .Parameters.AddWithValue("@StructuredProductId", parent.Id)

                            .Parameters.AddWithValue("@PriceScaleId", Me.PriceScaleId)
                            .Parameters.AddWithValue("@Price", Me.ExclusivePrice)
                            .Parameters.AddWithValue("@TaxCodeId", Me.TaxCode)

                            .Parameters.AddWithValue("@UseMarkupPercentage", Me.UseMarkupPercentage)
                            ' MarkupPercentage and MarkupCostingMethod are passed only in markup
                            ' mode.
                            If Me.UseMarkupPercentage Then
                                .Parameters.AddWithValue("@MarkupPercentage", Me.MarkupPercentage)
                                .Parameters.AddWithValue("@MarkupCostingMethodId", Me.MarkupCostingMethod)
                            End If
                            .Parameters.AddWithValue("@UseMarkupRange", Me.UseMarkupRange)
                            If Me.UseMarkupRange Then
                                .Parameters.AddWithValue("@MinimumMarkupPercentage", Me.MinimumMarkupPercentage)
                                .Parameters.AddWithValue("@MaximumMarkupPercentage", Me.MaximumMarkupPercentage)
                            End If

                            .ExecuteNonQuery()

                            ' Stores the Id returned by the procedure without running rules.
                            Me.LoadProperty(_IdProperty, CInt(prmId.Value))

                        End With
                    End Using
                End Using

            End Using

        End Sub

#End Region

#End Region

    End Class

End Namespace
