' Holds one editable price of a product on a price scale, keeping the tax-exclusive and
' tax-inclusive prices in step and optionally deriving the price from a markup over a chosen cost.
' Instances are loaded from a data reader through the CSLA child data portal, usually as children
' of an UpdateProductPriceList whose caches supply product details, structures and transaction
' costs; without a parent they fetch those details themselves. Editing flows through CSLA
' validation rules: changing a price, markup percentage, costing method or mode flag runs rule
' methods that recompute dependent values and re-check the properties they touch. CanWriteProperty
' locks whichever fields the current mode derives, original prices are snapshotted at fetch for
' comparisons, and saving passes the current values to one stored procedure.
Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Commands
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory

    ''' <summary>
    ''' Child business object for one product price row; edits go through property setters so the
    ''' rules registered in AddBusinessRules keep prices, markup and range consistent.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class UpdateProductPrice : Inherits CalvefenGeneralBusinessBase(Of UpdateProductPrice)

#Region " Properties & Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return MyBase.GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' ProductId keys every lookup of product details, structures and transaction costs, so it
        ''' must be loaded before anything reads ProductDetail.
        ''' </summary>
        Protected Shared ReadOnly _ProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ProductId)
        Public ReadOnly Property ProductId As Integer
            Get
                Return GetProperty(_ProductIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DiminishingStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DiminishingStock)
        Public ReadOnly Property DiminishingStock As Boolean
            Get
                Return GetProperty(_DiminishingStockProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds a display string built at fetch from the currency code and description, not a raw
        ''' currency code.
        ''' </summary>
        Private Shared ReadOnly _PriceScaleCurrencyProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriceScaleCurrency)
        Public ReadOnly Property PriceScaleCurrency As String
            Get
                Return GetProperty(_PriceScaleCurrencyProperty)
            End Get
        End Property

        Private Shared ReadOnly _PriceScaleIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PriceScaleId)
        Public ReadOnly Property PriceScaleId As Integer
            Get
                Return GetProperty(_PriceScaleIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The stored selling price before tax; the setter rounds to the company sales price
        ''' precision away from zero, so with a precision of 2 a value of 10.125 becomes 10.13. Rule
        ''' methods write it through LoadProperty and round it themselves, so they skip this
        ''' rounding and the setter's rule run.
        ''' </summary>
        Private Shared ReadOnly _ExclusivePriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExclusivePrice)
        <PositiveRange()> _
        Public Property ExclusivePrice() As Decimal
            Get
                Return GetProperty(_ExclusivePriceProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_ExclusivePriceProperty, Decimal.Round(value, DefaultManager.GetManager.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Writable like the exclusive price, but a change here makes
        ''' UpdateInclusiveAndExclusivePrice recompute the exclusive price by removing the tax.
        ''' </summary>
        Private Shared ReadOnly _InclusivePriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InclusivePrice)
        <PositiveRange()> _
        Public Property InclusivePrice() As Decimal
            Get
                Return GetProperty(_InclusivePriceProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_InclusivePriceProperty, Decimal.Round(value, DefaultManager.GetManager.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Snapshot of the exclusive price taken at fetch after the price rules ran; nothing in
        ''' this class changes it afterwards, so it is the baseline for PercentageChanged and
        ''' OriginalMarkupPercentage.
        ''' </summary>
        Private Shared ReadOnly _ExclusiveOriginalPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExclusiveOriginalPrice)
        Public ReadOnly Property ExclusiveOriginalPrice() As Decimal
            Get
                Return GetProperty(_ExclusiveOriginalPriceProperty)
            End Get
        End Property

        Private Shared ReadOnly _InclusiveOriginalPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InclusiveOriginalPrice)
        Public ReadOnly Property InclusiveOriginalPrice() As Decimal
            Get
                Return GetProperty(_InclusiveOriginalPriceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Change from the fetched price as a percentage of it: original 50 and current 55 gives 5
        ''' divided by 50, times 100, which is 10.
        ''' </summary>
        Public ReadOnly Property PercentageChanged As Decimal
            Get
                Return (Me.ExclusivePrice - Me.ExclusiveOriginalPrice).SafeDivide(Me.ExclusiveOriginalPrice, 1D) * 100
            End Get
        End Property

        ''' <summary>
        ''' Price of the structured product, read from the fetch row and rounded to 5 places; its
        ''' inclusive counterpart is computed once at fetch with its own tax code fallback.
        ''' </summary>
        Private Shared ReadOnly _ExclusiveStructuredProductPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExclusiveStructuredProductPrice)
        Public ReadOnly Property ExclusiveStructuredProductPrice() As Decimal
            Get
                Return GetProperty(_ExclusiveStructuredProductPriceProperty)
            End Get
        End Property

        Private Shared ReadOnly _InclusiveStructuredProductPriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InclusiveStructuredProductPrice)
        Public ReadOnly Property InclusiveStructuredProductPrice() As Decimal
            Get
                Return GetProperty(_InclusiveStructuredProductPriceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Passes through ProductDetail, so without a parent each read triggers a
        ''' ProductDetailInfo.GetObject call.
        ''' </summary>
        Public ReadOnly Property LastCost() As Decimal
            Get
                Return ProductDetail.LastCost
            End Get
        End Property

        ''' <summary>
        ''' A value of zero or less means no tax code is set on the price; the tax rules and fetch
        ''' then fall back to the product's sales tax code and then to the company's default taxable
        ''' code.
        ''' </summary>
        Protected Shared ReadOnly _TaxCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCodeId)
        Public ReadOnly Property TaxCodeId() As Integer
            Get
                Return GetProperty(_TaxCodeIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _PriceScaleProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.PriceScale)
        Public ReadOnly Property PriceScale() As String
            Get
                Return GetProperty(_PriceScaleProperty)
            End Get
        End Property

        Protected Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' With a parent, structures come from the list's per-product cache; without one they are
        ''' read directly. The DirectCast means any parent that is not an UpdateProductPriceList
        ''' throws InvalidCastException.
        ''' </summary>
        Public ReadOnly Property Structures As ReadOnlyCollection(Of StructureInfo)
            Get
                If Me.Parent Is Nothing Then
                    Return (From n As StructureInfo In StructureInfoList.GetProductStructureList(Me.ProductId)).ToList.AsReadOnly
                Else
                    Return DirectCast(Me.Parent, UpdateProductPriceList).ProductStructureInfo(Me.ProductId)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Used by nearly every cost and rule calculation; with a parent the list's cache is used,
        ''' otherwise ProductDetailInfo.GetObject is called on every read.
        ''' </summary>
        Public ReadOnly Property ProductDetail As ProductDetailInfo
            Get
                If Me.Parent Is Nothing Then
                    Return ProductDetailInfo.GetObject(ProductId)
                Else
                    Return DirectCast(Me.Parent, UpdateProductPriceList).ProductDetail(ProductId)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Mode switch: when true the price is derived from MarkupPercentage over GetMarkupCost and
        ''' CanWriteProperty locks the price fields; changing it runs UpdateUseMarkupPercentage.
        ''' </summary>
        Private Shared ReadOnly _UseMarkupPercentageProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMarkupPercentage)
        Public Property UseMarkupPercentage() As Boolean
            Get
                Return GetProperty(_UseMarkupPercentageProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_UseMarkupPercentageProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' When true, MinimumMarkupPercentage and MaximumMarkupPercentage bound the price or
        ''' markup; changing it runs UpdateUseMarkupRange, which seeds or clears those bounds.
        ''' </summary>
        Private Shared ReadOnly _UseMarkupRangeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMarkupRange)
        Public Property UseMarkupRange() As Boolean
            Get
                Return GetProperty(_UseMarkupRangeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_UseMarkupRangeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Which cost the markup is applied to; when empty, GetMarkupCost falls back to GetRealCost
        ''' and ExclusivePriceInRange matches no case.
        ''' </summary>
        Private Shared ReadOnly _MarkupCostingMethodProperty As PropertyInfo(Of Nullable(Of Enumerations.MarkupCostingMethod)) = RegisterProperty(Of Nullable(Of Enumerations.MarkupCostingMethod))(Function(c) c.MarkupCostingMethod)
        Public Property MarkupCostingMethod() As Nullable(Of Enumerations.MarkupCostingMethod)
            Get
                Return GetProperty(_MarkupCostingMethodProperty)
            End Get
            Set(ByVal value As Nullable(Of Enumerations.MarkupCostingMethod))
                SetProperty(_MarkupCostingMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Only meaningful while UseMarkupPercentage is true; it is cleared when that flag is
        ''' turned off and is sent to the database only while the flag is on.
        ''' </summary>
        Private Shared ReadOnly _MarkupPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MarkupPercentage)
        Public Property MarkupPercentage() As Nullable(Of Decimal)
            Get
                Return GetProperty(_MarkupPercentageProperty)
            End Get
            Set(ByVal value As Nullable(Of Decimal))
                SetProperty(_MarkupPercentageProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Lower bound of the markup range; changing it re-runs the rules of
        ''' MaximumMarkupPercentage and MarkupPercentage through the dependencies set in
        ''' AddBusinessRules.
        ''' </summary>
        Private Shared ReadOnly _MinimumMarkupPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MinimumMarkupPercentage)
        Public Property MinimumMarkupPercentage() As Nullable(Of Decimal)
            Get
                Return GetProperty(_MinimumMarkupPercentageProperty)
            End Get
            Set(ByVal value As Nullable(Of Decimal))
                SetProperty(_MinimumMarkupPercentageProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _MaximumMarkupPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MaximumMarkupPercentage)
        Public Property MaximumMarkupPercentage() As Nullable(Of Decimal)
            Get
                Return GetProperty(_MaximumMarkupPercentageProperty)
            End Get
            Set(ByVal value As Nullable(Of Decimal))
                SetProperty(_MaximumMarkupPercentageProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Markup of the current price over GetRealCost, rounded to 2 places: price 120 over cost
        ''' 100 gives 20 divided by 100, times 100, which is 20.00.
        ''' </summary>
        Public ReadOnly Property CurrentMarkupPercentage() As Decimal
            Get
                Dim cost As Decimal = GetRealCost()
                Return Decimal.Round(((Me.ExclusivePrice - cost).SafeDivide(cost, 1D) * 100), 2, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Uses GetRealCost(False), so unlike CurrentMarkupPercentage it ignores the cost held in
        ''' the root parent's Products map.
        ''' </summary>
        Public ReadOnly Property OriginalMarkupPercentage() As Decimal
            Get
                Dim cost As Decimal = GetRealCost(False)
                Return Decimal.Round(((Me.ExclusiveOriginalPrice - cost).SafeDivide(cost, 1D) * 100), 2, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Margin divides by the price, not the cost: price 120 and cost 100 gives 20 divided by
        ''' 120, times 100, which rounds to 16.67.
        ''' </summary>
        Public ReadOnly Property CurrentMarginPercentage() As Decimal
            Get
                Dim cost As Decimal = GetRealCost()
                Return Decimal.Round(((Me.ExclusivePrice - cost).SafeDivide(Me.ExclusivePrice, 0D) * 100), 2, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Plain difference between price and real cost, rounded to 2 places: 120 minus 100 gives
        ''' 20.00.
        ''' </summary>
        Public ReadOnly Property CurrentGrossMargin() As Decimal
            Get
                Dim cost As Decimal = GetRealCost()
                Return Decimal.Round((Me.ExclusivePrice - cost), 2, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' These private cost pass-throughs feed GetMarkupCost and ExclusivePriceInRange; an empty
        ''' value means the product detail has no such cost.
        ''' </summary>
        Private ReadOnly Property AverageUnitCost() As Nullable(Of Decimal)
            Get
                Return Me.ProductDetail.AverageUnitCost
            End Get
        End Property

        Private ReadOnly Property MaximumPurchaseUnitCost() As Nullable(Of Decimal)
            Get
                Return Me.ProductDetail.MaximumPurchaseUnitCost
            End Get
        End Property

        Private ReadOnly Property MinimumPurchaseUnitCost() As Nullable(Of Decimal)
            Get
                Return Me.ProductDetail.MinimumPurchaseUnitCost
            End Get
        End Property

        Private ReadOnly Property LastPurchaseUnitCost() As Nullable(Of Decimal)
            Get
                Return Me.ProductDetail.LastPurchaseUnitCost
            End Get
        End Property

        ''' <summary>
        ''' One-shot adjustment: setting it scales ExclusivePrice by this percentage through
        ''' MarkupUpdated, which then resets it to 0 so the change is not applied again.
        ''' </summary>
        Private Shared ReadOnly _PriceByMarkupPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.PriceByMarkupPercentage)
        <Range(-100, 1000000)> _
        Public Property PriceByMarkupPercentage() As Decimal
            Get
                Return GetProperty(_PriceByMarkupPercentageProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_PriceByMarkupPercentageProperty, Decimal.Round(value, 2, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Cost used for current markup and margin figures. Standard-costed products always use the
        ''' standard cost; others prefer a cost supplied by the root parent for this product, then
        ''' the average unit cost, then the last cost.
        ''' </summary>
        Private Function GetRealCost(Optional CheckTransaction As Boolean = True) As Decimal
            If Me.ProductDetail.CostingMethod = Enumerations.InventoryCostingMethod.Standard Then
                Return Me.ProductDetail.StandardCost
            Else
                If CheckTransaction Then
                    If Me.Parent IsNot Nothing Then
                        ' The root parent's Products map holds a cost per product id; it is
                        ' consulted only when CheckTransaction is true and a parent exists.
                        If DirectCast(Me.Parent, UpdateProductPriceList).RootParent.Products.ContainsKey(Me.ProductId) Then
                            Return DirectCast(Me.Parent, UpdateProductPriceList).RootParent.Products.Item(Me.ProductId)
                        End If
                    End If
                End If
                ' Reached when no root parent cost applies; an empty average cost drops through to
                ' LastCost.
                If Me.AverageUnitCost.HasValue Then
                    Return Me.AverageUnitCost.Value
                End If
                Return Me.ProductDetail.LastCost
            End If
        End Function

        ''' <summary>
        ''' Cost the markup percentage is applied to, chosen by MarkupCostingMethod; when the chosen
        ''' cost is empty, or no method is set, it falls back to GetRealCost.
        ''' </summary>
        Private Function GetMarkupCost() As Decimal
            Dim value As Nullable(Of Decimal) = Nothing

            ' Comparing an empty Nullable matches no Case, so value stays empty and the fallback
            ' below is taken.
            Select Case Me.MarkupCostingMethod
                Case Enumerations.MarkupCostingMethod.Average
                    value = AverageUnitCost
                Case Enumerations.MarkupCostingMethod.LastPurchase
                    value = LastPurchaseUnitCost
                Case Enumerations.MarkupCostingMethod.MaximumPurchase
                    value = MaximumPurchaseUnitCost
                Case Enumerations.MarkupCostingMethod.MinimumPurchase
                    value = MinimumPurchaseUnitCost
                Case Enumerations.MarkupCostingMethod.Standard
                    value = Me.ProductDetail.StandardCost
            End Select

            If value.HasValue Then
                Return value.Value
            End If
            Return GetRealCost()
        End Function

        ''' <summary>
        ''' Markup of the current price over the markup cost, kept to 4 places because it seeds
        ''' MarkupPercentage and the range bounds: price 125 over cost 100 gives 25.0000.
        ''' </summary>
        Private Function GetMarkupPercentage() As Decimal
            Dim cost As Decimal = GetMarkupCost()
            Return Decimal.Round(((Me.ExclusivePrice - cost).SafeDivide(cost, 1D) * 100), 4, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>
        ''' Locks the fields that the current mode derives. Markup mode locks the price fields, the
        ''' one-shot adjustment and UseMarkupRange; price mode locks the costing method and markup,
        ''' and lets the range bounds be written only while the range is on. Anything not matched
        ''' defers to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If Me.UseMarkupPercentage Then
                If propertyName.Equals(_ExclusivePriceProperty.Name) OrElse propertyName.Equals(_InclusivePriceProperty.Name) OrElse _
                    propertyName.Equals(_PriceByMarkupPercentageProperty.Name) Then
                    Return False
                End If
            End If

            ' The costing method and markup percentage are only editable while the price is
            ' derived from them.
            If Not Me.UseMarkupPercentage Then
                If propertyName.Equals(_MarkupCostingMethodProperty.Name) OrElse propertyName.Equals(_MarkupPercentageProperty.Name) Then
                    Return False
                End If
            End If

            ' In markup mode these bounds fall through to the base check instead, so they stay
            ' editable there.
            If Not Me.UseMarkupPercentage Then
                If propertyName.Equals(_MinimumMarkupPercentageProperty.Name) OrElse _
                    propertyName.Equals(_MaximumMarkupPercentageProperty.Name) Then
                    Return Me.UseMarkupRange
                End If
            End If

            ' UseMarkupRange is forced on by UpdateUseMarkupPercentage in markup mode, so it is
            ' locked to keep it that way.
            If Me.UseMarkupPercentage Then
                If propertyName.Equals(_UseMarkupRangeProperty.Name) Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Wires each property to the rule methods below. Where two rules share a property,
        ''' priority 0 runs before priority 1, so a value is validated before the rule that
        ''' recomputes the price from it.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Both price properties share one rule that decides from e.PropertyName which side to
            ' recompute.
            ValidationRules.AddRule(Of UpdateProductPrice)(AddressOf UpdateInclusiveAndExclusivePrice, _InclusivePriceProperty)
            ValidationRules.AddRule(Of UpdateProductPrice)(AddressOf UpdateInclusiveAndExclusivePrice, _ExclusivePriceProperty)
            ValidationRules.AddRule(Of UpdateProductPrice)(AddressOf ValidExclusivePrice, _ExclusivePriceProperty, 0)
            ValidationRules.AddRule(Of UpdateProductPrice)(AddressOf ExclusivePriceInRange, _ExclusivePriceProperty, 1)


            ' The mode flags have rules that only populate or clear dependent fields and always
            ' return True.
            ValidationRules.AddRule(Of UpdateProductPrice)(AddressOf UpdateUseMarkupPercentage, _UseMarkupPercentageProperty)
            ValidationRules.AddRule(Of UpdateProductPrice)(AddressOf UpdateUseMarkupRange, _UseMarkupRangeProperty)

            ValidationRules.AddRule(Of UpdateProductPrice)(AddressOf ValidMarkupPercentage, _MarkupPercentageProperty, 0)
            ValidationRules.AddRule(Of UpdateProductPrice)(AddressOf UpdateMarkupPercentage, _MarkupPercentageProperty, 1)

            ValidationRules.AddRule(Of UpdateProductPrice)(AddressOf ValidMarkupRangePercentage, _MinimumMarkupPercentageProperty)
            ValidationRules.AddRule(Of UpdateProductPrice)(AddressOf ValidMarkupRangePercentage, _MaximumMarkupPercentageProperty)
            ' Changing the minimum re-checks the maximum, and changing either bound re-checks the
            ' markup percentage, which in markup mode also recomputes the price through
            ' UpdateMarkupPercentage.
            ValidationRules.AddDependentProperty(_MinimumMarkupPercentageProperty, _MaximumMarkupPercentageProperty)
            ValidationRules.AddDependentProperty(_MinimumMarkupPercentageProperty, _MarkupPercentageProperty)
            ValidationRules.AddDependentProperty(_MaximumMarkupPercentageProperty, _MarkupPercentageProperty)

            ' The costing method is validated first, then the price is recomputed over the newly
            ' chosen cost.
            ValidationRules.AddRule(Of UpdateProductPrice)(AddressOf ValidMarkupCostingMethod, _MarkupCostingMethodProperty, 0)
            ValidationRules.AddRule(Of UpdateProductPrice)(AddressOf UpdateMarkupPercentage, _MarkupCostingMethodProperty, 1)


            ' The only rule on the adjustment property; it applies the adjustment and resets the
            ' value.
            ValidationRules.AddRule(Of UpdateProductPrice)(AddressOf MarkupUpdated, _PriceByMarkupPercentageProperty, 0)
        End Sub

        ''' <summary>
        ''' Warns, without blocking, when a manually entered price gives a markup below the
        ''' product's minimum markup and the product enforces it; markup mode is left to
        ''' ValidMarkupPercentage.
        ''' </summary>
        Private Shared Function ValidExclusivePrice(target As UpdateProductPrice, e As RuleArgs) As Boolean
            If target.UseMarkupPercentage Then
                Return True
            End If

            If target.ProductDetail.MinimumMarkupMethod <> Enumerations.MinimumInventoryMarkupMethod.NeverEnforce Then
                If target.CurrentMarkupPercentage < target.ProductDetail.MinimumMarkup Then
                    e.Severity = RuleSeverity.Warning
                    e.Description = "The price is less than the allowable minimum markup percentage to sell"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Checks that the price lies between the cost raised by the minimum and by the maximum
        ''' markup percentage, using the cost picked by MarkupCostingMethod. It applies only outside
        ''' markup mode and only while the range is on.
        ''' </summary>
        Private Shared Function ExclusivePriceInRange(target As UpdateProductPrice, e As RuleArgs) As Boolean
            If target.UseMarkupPercentage Then
                Return True
            End If
            If Not target.UseMarkupRange Then
                Return True
            End If
            ' Description and severity are set before the check so any false result below is
            ' reported as this warning.
            e.Description = "The price falls outside of the markup range."
            e.Severity = RuleSeverity.Warning
            Select Case target.MarkupCostingMethod
                Case Enumerations.MarkupCostingMethod.Average
                    ' With an average cost of 80, a minimum of 25 and a maximum of 50 the price
                    ' must be between 80 times 125 over 100, which is 100, and 80 times 150 over
                    ' 100, which is 120.
                    Return target.ExclusivePrice >= target.ProductDetail.AverageUnitCost.Value * (100 + target.MinimumMarkupPercentage.Value) / 100 AndAlso _
                           target.ExclusivePrice <= target.ProductDetail.AverageUnitCost.Value * (100 + target.MaximumMarkupPercentage.Value) / 100
                Case Enumerations.MarkupCostingMethod.LastPurchase
                    Return target.ExclusivePrice >= target.ProductDetail.LastPurchaseUnitCost.Value * (100 + target.MinimumMarkupPercentage.Value) / 100 AndAlso _
                           target.ExclusivePrice <= target.ProductDetail.LastPurchaseUnitCost.Value * (100 + target.MaximumMarkupPercentage.Value) / 100
                Case Enumerations.MarkupCostingMethod.MaximumPurchase
                    Return target.ExclusivePrice >= target.ProductDetail.MaximumPurchaseUnitCost.Value * (100 + target.MinimumMarkupPercentage.Value) / 100 AndAlso _
                           target.ExclusivePrice <= target.ProductDetail.MaximumPurchaseUnitCost.Value * (100 + target.MaximumMarkupPercentage.Value) / 100
                Case Enumerations.MarkupCostingMethod.MinimumPurchase
                    Return target.ExclusivePrice >= target.ProductDetail.MinimumPurchaseUnitCost.Value * (100 + target.MinimumMarkupPercentage.Value) / 100 AndAlso _
                           target.ExclusivePrice <= target.ProductDetail.MinimumPurchaseUnitCost.Value * (100 + target.MaximumMarkupPercentage.Value) / 100
                Case Enumerations.MarkupCostingMethod.Standard
                    Return target.ExclusivePrice >= target.ProductDetail.StandardCost * (100 + target.MinimumMarkupPercentage.Value) / 100 AndAlso _
                           target.ExclusivePrice <= target.ProductDetail.StandardCost * (100 + target.MaximumMarkupPercentage.Value) / 100
            End Select
            ' Reached when no costing method is set, so the price passes.
            Return True
        End Function

        ''' <summary>
        ''' In markup mode, rebuilds the exclusive price from the markup percentage and the markup
        ''' cost, then re-runs the price rules so the inclusive price follows.
        ''' </summary>
        Private Shared Function UpdateMarkupPercentage(target As UpdateProductPrice, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnRule Then
                Return True
            End If
            If Not target.UseMarkupPercentage Then
                Return True
            End If
            ' A markup of 25 on a cost of 80 gives 0.25 plus 1, times 80, which is 100; an empty
            ' markup counts as 0, so the price equals the cost.
            target.LoadProperty(_ExclusivePriceProperty, _
                Decimal.Round((((target.MarkupPercentage.GetValueOrDefault / 100) + 1) * target.GetMarkupCost), DefaultManager.GetManager.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
            ' LoadProperty skips the rules, so this call is what updates the inclusive price and
            ' re-runs the price checks.
            target.CheckRules(_ExclusivePriceProperty)
            Return True
        End Function

        ''' <summary>
        ''' In markup mode, requires a markup of at least -100, inside any set range, and warns when
        ''' it is below the product's enforced minimum markup.
        ''' </summary>
        Private Shared Function ValidMarkupPercentage(target As UpdateProductPrice, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnRule Then
                Return True
            End If

            If Not target.UseMarkupPercentage Then
                Return True
            End If

            If Not target.MarkupPercentage.HasValue Then
                e.Description = "A markup percentage must be defined"
                Return False
            End If

            If target.MarkupPercentage.Value < -100 Then
                e.Description = "Markup percentage cannot be less than -100%"
                Return False
            End If
            ' When a bound is empty the Nullable comparison yields no value, so the If is not
            ' taken and that bound is not checked.
            If target.MarkupPercentage > target.MaximumMarkupPercentage Then
                e.Description = "Markup percentage cannot be greater than the maximum markup percentage"
                Return False
            End If
            If target.MarkupPercentage < target.MinimumMarkupPercentage Then
                e.Description = "Markup percentage cannot be less than the minimum markup percentage"
                Return False
            End If
            ' Only this check uses Warning severity; the earlier failures keep the default
            ' severity.
            If target.ProductDetail.MinimumMarkupMethod <> Enumerations.MinimumInventoryMarkupMethod.NeverEnforce Then
                If target.MarkupPercentage.Value < target.ProductDetail.MinimumMarkup Then
                    e.Severity = RuleSeverity.Warning
                    e.Description = "The markup percentage is less than the allowable minimum markup percentage to sell"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Validates whichever bound raised the rule, chosen through e.PropertyName; both must be
        ''' set and at least -100, and the maximum may not be below the minimum.
        ''' </summary>
        Private Shared Function ValidMarkupRangePercentage(target As UpdateProductPrice, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnRule Then
                Return True
            End If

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
                ' Only the minimum is compared with the product's enforced minimum markup; a
                ' maximum below it is caught by the minimum-versus-maximum check.
                If target.ProductDetail.MinimumMarkupMethod <> Enumerations.MinimumInventoryMarkupMethod.NeverEnforce Then
                    If target.MinimumMarkupPercentage.Value < target.ProductDetail.MinimumMarkup Then
                        e.Severity = RuleSeverity.Warning
                        e.Description = "The minimum markup percentage is less than the allowable minimum markup percentage to sell"
                        Return False
                    End If
                End If
            Else
                If e.PropertyName.Equals(_MaximumMarkupPercentageProperty.Name) Then
                    If Not target.MaximumMarkupPercentage.HasValue Then
                        e.Description = "A maximum markup percentage must be defined"
                        Return False
                    End If
                    If target.MaximumMarkupPercentage.Value < -100 Then
                        e.Description = "Maximum markup percentage cannot be less than -100%"
                        Return False
                    End If
                    ' Skipped while the minimum is empty, since the minimum's own rule reports that.
                    If target.MinimumMarkupPercentage.HasValue AndAlso target.MaximumMarkupPercentage.Value < target.MinimumMarkupPercentage.Value Then
                        e.Description = "Maximum markup percentage cannot be less than the minimum markup percentage"
                        Return False
                    End If
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' In markup mode, requires a costing method that fits the product: standard markup only
        ''' for standard-costed products and average markup only for products that are not
        ''' standard-costed.
        ''' </summary>
        Private Shared Function ValidMarkupCostingMethod(target As UpdateProductPrice, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnRule Then
                Return True
            End If

            If Not target.UseMarkupPercentage Then
                Return True
            End If

            If Not target.MarkupCostingMethod.HasValue Then
                e.Description = "A markup costing method must be defined"
                Return False
            End If


            If target.MarkupCostingMethod.Value = Enumerations.MarkupCostingMethod.Standard AndAlso _
             target.ProductDetail.CostingMethod <> Enumerations.InventoryCostingMethod.Standard Then
                e.Description = "You cannot use a markup costing method of standard if the products costing method is not standard"
                Return False
            End If

            If target.MarkupCostingMethod.Value = Enumerations.MarkupCostingMethod.Average AndAlso _
             target.ProductDetail.CostingMethod = Enumerations.InventoryCostingMethod.Standard Then
                e.Description = "You cannot use a markup costing method of average if the products costing method is standard"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Seeds or clears the range when UseMarkupRange changes. Turning it on with no minimum
        ''' sets both bounds to the current markup; turning it off empties both.
        ''' </summary>
        Private Shared Function UpdateUseMarkupRange(target As UpdateProductPrice, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnRule Then
                Return True
            End If

            If target.UseMarkupRange Then
                If Not target.MinimumMarkupPercentage.HasValue Then
                    ' BypassPropertyChecks lets the bounds be written while CanWriteProperty would
                    ' refuse them and skips their rules, so the CheckRules calls inside refresh
                    ' the broken-rule state.
                    Using target.BypassPropertyChecks
                        ' With a price of 120 over a markup cost of 100 both bounds become
                        ' 20.0000, a range that only the current price satisfies.
                        target.MinimumMarkupPercentage = target.GetMarkupPercentage()
                        target.MaximumMarkupPercentage = target.MinimumMarkupPercentage

                        target.CheckRules(_MinimumMarkupPercentageProperty)
                    End Using
                End If
            Else
                Using target.BypassPropertyChecks
                    target.MinimumMarkupPercentage = Nothing
                    target.MaximumMarkupPercentage = Nothing

                    target.CheckRules(_MaximumMarkupPercentageProperty)
                    target.CheckRules(_MinimumMarkupPercentageProperty)
                End Using
            End If

            Return True
        End Function

        ''' <summary>
        ''' Prepares or clears markup mode. Turning it on picks a default costing method, forces the
        ''' range on and seeds the markup percentage from the current price; turning it off empties
        ''' the markup fields.
        ''' </summary>
        Private Shared Function UpdateUseMarkupPercentage(target As UpdateProductPrice, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnRule Then
                Return True
            End If

            If target.UseMarkupPercentage Then
                Using target.BypassPropertyChecks
                    ' The costing method must be set first because both the range seeding and the
                    ' markup seeding below read GetMarkupCost.
                    If Not target.MarkupCostingMethod.HasValue Then
                        If target.ProductDetail.CostingMethod = Enumerations.InventoryCostingMethod.Standard Then
                            target.MarkupCostingMethod = Enumerations.MarkupCostingMethod.Standard
                        Else
                            target.MarkupCostingMethod = Enumerations.MarkupCostingMethod.Average
                        End If
                    End If
                End Using

                If Not target.UseMarkupRange Then
                    ' LoadProperty skips the rules, so CheckRules runs UpdateUseMarkupRange to
                    ' seed the bounds before the markup is checked against them.
                    target.LoadProperty(_UseMarkupRangeProperty, True)
                    target.CheckRules(_UseMarkupRangeProperty)
                End If

                If Not target.MarkupPercentage.HasValue Then
                    ' Set outside the bypass, so its rules run: the markup is validated and the
                    ' price is rebuilt from it, landing close to the current price after rounding.
                    target.MarkupPercentage = target.GetMarkupPercentage()
                End If

            Else
                ' Clearing inside the bypass avoids the write lock and the rules; the explicit
                ' checks then clear any broken rules left on these fields.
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
        ''' Keeps the two prices in step on fetch and during edits: a change to the exclusive price
        ''' recomputes the inclusive one by adding tax, and a change to the inclusive price
        ''' recomputes the exclusive one by removing tax.
        ''' </summary>
        Private Shared Function UpdateInclusiveAndExclusivePrice(ByVal target As UpdateProductPrice, ByVal e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.OnRule Then
                Return True
            End If

            ' Tax code fallback: the price's own code when positive, else the product's sales tax
            ' code when positive, else the company's default taxable code.
            Dim taxCodeId As Integer
            If target.TaxCodeId <= 0 Then
                If (target.ProductDetail.SalesTaxCodeId > 0) Then
                    taxCodeId = target.ProductDetail.SalesTaxCodeId
                Else
                    taxCodeId = DefaultManager.GetManager.DR.TaxableTaxCode
                End If
            Else
                taxCodeId = target.TaxCodeId
            End If

            If e.PropertyName.Equals(_ExclusivePriceProperty.Name) Then
                ' If the tax engine reports 15 of tax on an exclusive price of 100, the inclusive
                ' price becomes 115, rounded to the sales price precision.
                target.LoadProperty(_InclusivePriceProperty, Decimal.Round(target.ExclusivePrice + TaxEngine.CalculateExclusiveTax(target.ExclusivePrice, taxCodeId, Common.Transaction.DECIMAL_MAX_PRECISION).TotalTax, DefaultManager.GetManager.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
            ElseIf e.PropertyName.Equals(_InclusivePriceProperty.Name) Then
                Dim currentValue As Decimal = target.ExclusivePrice
                ' The exclusive price is kept to 5 places here rather than the sales price
                ' precision used by its setter.
                target.LoadProperty(_ExclusivePriceProperty, Decimal.Round(target.InclusivePrice - TaxEngine.CalculateInclusiveTax(target.InclusivePrice, taxCodeId, Common.Transaction.DECIMAL_MAX_PRECISION).TotalTax, 5, MidpointRounding.AwayFromZero))
                ' Re-running the exclusive price rules, which recompute the inclusive price and
                ' re-check markup, only happens when the exclusive value actually moved.
                If currentValue <> target.ExclusivePrice Then
                    target.CheckRules(_ExclusivePriceProperty)
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Applies PriceByMarkupPercentage to the current price once and resets it to 0; a value
        ''' below -100 fails the rule and changes nothing.
        ''' </summary>
        Private Shared Function MarkupUpdated(target As UpdateProductPrice, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnRule Then
                Return True
            End If
            If target.PriceByMarkupPercentage < -100 Then
                Return False
            End If

            Dim currentValue As Decimal = target.ExclusivePrice
            ' A price of 100 with an adjustment of 10 becomes 100 times 1.10, which is 110; an
            ' adjustment of -100 gives a price of 0.
            target.LoadProperty(_ExclusivePriceProperty, Decimal.Round(target.ExclusivePrice * (1 + (target.PriceByMarkupPercentage / 100)), 4, MidpointRounding.AwayFromZero))
            If currentValue <> target.ExclusivePrice Then
                target.CheckRules(_ExclusivePriceProperty)
            End If
            ' Reset with LoadProperty so it does not run this rule again and the next edit starts
            ' from 0.
            target.LoadProperty(_PriceByMarkupPercentageProperty, 0D)

            Return True
        End Function

#End Region

#Region " Child Data Access "

        ''' <summary>
        ''' Private so instances come only from the data portal through GetObject.
        ''' </summary>
        Private Sub New()
            Me.DisableIEditableObject = True
        End Sub

        ''' <summary>
        ''' FetchChild creates the object and runs Child_Fetch with the reader positioned on the
        ''' current row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As UpdateProductPrice
            Return DataPortal.FetchChild(Of UpdateProductPrice)(edr)
        End Function

        ''' <summary>
        ''' Loads one price row. Ids and the exclusive price load first because ProductDetail needs
        ''' ProductId and the inclusive price is derived from the exclusive one; the originals are
        ''' captured after the price rules run.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(Of Integer)(_IdProperty, .GetInteger("ProductPriceId"))
                LoadProperty(Of Integer)(_ProductIdProperty, .GetInteger("ProductId"))
                LoadProperty(Of Integer)(_PriceScaleIdProperty, .GetInteger("PriceScaleId"))
                LoadProperty(Of Integer)(_TaxCodeIdProperty, .GetInteger("TaxCodeId"))
                ' The stored price is rounded to 5 places, which may be finer than the sales price
                ' precision the setter uses.
                LoadProperty(Of Decimal)(_ExclusivePriceProperty, Decimal.Round(.GetDecimal("Price"), 5, MidpointRounding.AwayFromZero))
                ' Same tax code fallback as UpdateInclusiveAndExclusivePrice, repeated here
                ' because the inclusive price is loaded directly rather than through the rule.
                Dim taxCodeId As Integer = 0
                If Me.TaxCodeId > 0 Then
                    taxCodeId = Me.TaxCodeId
                Else
                    If (Me.ProductDetail.SalesTaxCodeId > 0) Then
                        taxCodeId = Me.ProductDetail.SalesTaxCodeId
                    Else
                        taxCodeId = DefaultManager.GetManager.DR.TaxableTaxCode
                    End If
                End If

                LoadProperty(Of Decimal)(_InclusivePriceProperty, Decimal.Round(Me.ExclusivePrice + TaxEngine.CalculateExclusiveTax(Me.ExclusivePrice, taxCodeId, Common.Transaction.DECIMAL_MAX_PRECISION).TotalTax, DefaultManager.GetManager.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
                LoadProperty(Of String)(_PriceScaleCurrencyProperty, Commands.CommonCommands.FormatCodeAndDescription(.GetString("CurrencyCode"), .GetString("CurrencyDescription")))
                LoadProperty(Of String)(_CodeProperty, .GetString("Code"))
                LoadProperty(Of String)(_DescriptionProperty, .GetString("Description"))
                LoadProperty(Of Boolean)(_DiminishingStockProperty, .GetBoolean("IsDiminishingStock"))
                LoadProperty(Of String)(_PriceScaleProperty, Commands.CommonCommands.FormatCodeAndDescription(.GetString("PriceScaleCode"), .GetString("PriceScaleDescription")))
                ' Runs the exclusive price rules while the markup flags below are still at their
                ' default of false, so the markup-mode and range short-cuts are not yet in effect.
                CheckRules(_ExclusivePriceProperty)
                ' Both originals are taken after the rules so they match the loaded and recomputed
                ' prices.
                LoadProperty(Of Decimal)(_InclusiveOriginalPriceProperty, Me.InclusivePrice)
                LoadProperty(Of Decimal)(_ExclusiveOriginalPriceProperty, Me.ExclusivePrice)
                LoadProperty(Of Decimal)(_ExclusiveStructuredProductPriceProperty, Decimal.Round(.GetDecimal("StructuredProductPrice"), 5, MidpointRounding.AwayFromZero))

                ' The markup fields load with LoadProperty, so no markup rule runs during fetch.
                LoadProperty(Of Boolean)(_UseMarkupPercentageProperty, .GetBoolean("UseMarkupPercentage"))
                ' A null costing method id is kept as an empty Nullable instead of being converted
                ' to an enum value.
                If .GetNullableInteger("MarkupCostingMethodId").HasValue Then
                    LoadProperty(_MarkupCostingMethodProperty, .GetEnum(Of Enumerations.MarkupCostingMethod)("MarkupCostingMethodId"))
                Else
                    LoadProperty(Of Nullable(Of Enumerations.MarkupCostingMethod))(_MarkupCostingMethodProperty, Nothing)
                End If
                LoadProperty(Of Nullable(Of Decimal))(_MarkupPercentageProperty, .GetNullableDecimal("MarkupPercentage"))

                LoadProperty(Of Boolean)(_UseMarkupRangeProperty, .GetBoolean("UseMarkupRange"))
                LoadProperty(Of Nullable(Of Decimal))(_MinimumMarkupPercentageProperty, .GetNullableDecimal("MinimumMarkupPercentage"))
                LoadProperty(Of Nullable(Of Decimal))(_MaximumMarkupPercentageProperty, .GetNullableDecimal("MaximumMarkupPercentage"))

                ' The structured product price has its own fallback: the price's tax code column,
                ' else the structured product's sales tax code, else the company's default taxable
                ' code.
                taxCodeId = 0
                If .IsDBNull("StructuredProductPriceTaxCodeId") Then
                    If Not .IsDBNull("StructuredProductSalesTaxCodeId") Then
                        taxCodeId = .GetInteger("StructuredProductSalesTaxCodeId")
                    Else
                        taxCodeId = DefaultManager.GetManager.DR.TaxableTaxCode
                    End If
                Else
                    taxCodeId = .GetInteger("StructuredProductPriceTaxCodeId")
                End If
                LoadProperty(Of Decimal)(_InclusiveStructuredProductPriceProperty, Decimal.Round(Me.ExclusiveStructuredProductPrice + TaxEngine.CalculateExclusiveTax(Me.ExclusiveStructuredProductPrice, taxCodeId, Common.Transaction.DECIMAL_MAX_PRECISION).TotalTax, DefaultManager.GetManager.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
            End With
        End Sub

        ''' <summary>
        ''' The child save path always runs the one stored procedure below.
        ''' </summary>
        Private Sub Child_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Opens the company platform connection through ConnectionManager and runs the merge
        ''' procedure with the current values; both Using blocks dispose the command and connection
        ''' manager even if the call throws.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[ic].[mergeProductPrice]"
                        .Parameters.AddWithValue("@ProductPriceId", Me.Id)
                        .Parameters.AddWithValue("@ProductId", Me.ProductId)
                        .Parameters.AddWithValue("@PriceScaleId", Me.PriceScaleId)
                        .Parameters.AddWithValue("@TaxCodeId", Me.TaxCodeId)
                        .Parameters.AddWithValue("@Price", Me.ExclusivePrice)
                        .Parameters.AddWithValue("@UseMarkupPercentage", Me.UseMarkupPercentage)
                        ' The markup parameters are omitted entirely, not sent as null, while
                        ' markup mode is off.
                        If Me.UseMarkupPercentage Then
                            .Parameters.AddWithValue("@MarkupPercentage", Me.MarkupPercentage)
                            .Parameters.AddWithValue("@MarkupCostingMethodId", Me.MarkupCostingMethod)
                        End If

                        ' Likewise the range bounds are only sent while the range is on.
                        .Parameters.AddWithValue("@UseMarkupRange", Me.UseMarkupRange)
                        If Me.UseMarkupRange Then
                            .Parameters.AddWithValue("@MinimumMarkupPercentage", Me.MinimumMarkupPercentage)
                            .Parameters.AddWithValue("@MaximumMarkupPercentage", Me.MaximumMarkupPercentage)
                        End If

                        ' No result is read back, so the Id of this object is not refreshed by the
                        ' save.
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
