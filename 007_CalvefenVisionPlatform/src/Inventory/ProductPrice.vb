' Models one sale price of a product on a price scale. It holds an exclusive amount and a
' tax-inclusive amount that are kept in step, plus an optional markup mode in which the exclusive
' price is derived from a markup percentage over a chosen cost. Costs, the product's costing
' method and its minimum markup come from the parent ProductPriceList and its root Product. The
' rules registered in AddBusinessRules do the recalculation: a setter changes one field, and the
' rule loads the derived fields with LoadProperty and reruns the rules for what it loaded.
' CanWriteProperty locks whichever side of the pricing is derived, and the child data portal
' methods load, merge and delete the row through stored procedures.
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Data.ValueObjects
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Inventory

''' <summary>
''' This object represents a product price 
''' </summary>
''' <remarks>Inclusive price is automatically calculated and is always the same progression as exclusive price.
''' ie If exclusive price = 10, TaxCode = 1, UseMarkupPercentage = true, MarkupPercentage set for 
''' PriceScale, IncusivePrice = 11 MarkupPercentage = 10%
''' </remarks>
<Serializable()> _
Public Class ProductPrice
    Inherits CalvefenGeneralBusinessBase(Of ProductPrice)
    Implements ICloneAsNew


#Region "Properties"

#Region "Members"

    ''' <summary>
    ''' Constructs the static members, just as a note if a rule is applied to a read only property the ruleset will NOT 
    ''' run if you set the property directly. The read only property can only be set VIA the mutator
    ''' </summary>
    ''' <remarks></remarks>
    Shared Sub New()

    End Sub

    ''' <summary>
    ''' The registered property infos key the field storage, the rule attachments and every
    ''' LoadProperty call below. LoadProperty writes a field without running its rules or write
    ''' checks, so the rule methods use it to set derived values and then call CheckRules themselves
    ''' where follow-up rules must run.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Private Shared ReadOnly _PriceScaleIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PriceScaleId)

    Private Shared ReadOnly _ExclusivePriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExclusivePrice)

    ''' <summary>
    ''' Never read from or written to the database. Child_Fetch and UpdateInclusiveAndExclusivePrice
    ''' always compute it from the exclusive price and the effective tax code.
    ''' </summary>
    Private Shared ReadOnly _InclusivePriceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.InclusivePrice)

    ''' <summary>
    ''' Holds a cached PriceScaleDetailInfo that only the PriceScaleDetails accessor fills and
    ''' refreshes.
    ''' </summary>
    Private Shared ReadOnly _PriceScaleDetailsProperty As PropertyInfo(Of PriceScaleDetailInfo) = RegisterProperty(Of PriceScaleDetailInfo)(Function(c) c.PriceScaleDetails)

    Private Shared ReadOnly _TaxCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TaxCode)

    Private Shared ReadOnly _UseMarkupPercentageProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMarkupPercentage)

    Private Shared ReadOnly _UseMarkupRangeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseMarkupRange)

    Private Shared ReadOnly _MarkupCostingMethodProperty As PropertyInfo(Of Nullable(Of MarkupCostingMethod)) = RegisterProperty(Of Nullable(Of MarkupCostingMethod))(Function(c) c.MarkupCostingMethod)

    Private Shared ReadOnly _MarkupPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MarkupPercentage)

    Private Shared ReadOnly _MinimumMarkupPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MinimumMarkupPercentage)

    Private Shared ReadOnly _MaximumMarkupPercentageProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MaximumMarkupPercentage)


#End Region

    Public Overrides ReadOnly Property Id As Integer
        Get
            Return Me.GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Reaching through PriceScaleDetails means the first call, or the first call after
    ''' PriceScaleId changes, loads the scale details.
    ''' </summary>
    Public ReadOnly Property PriceScaleCurrencyId As Integer
        Get
            Return Me.PriceScaleDetails.Currency.Id
        End Get
    End Property

    <Required()>
    Public Property PriceScaleId As Integer
        Get
            Return GetProperty(_PriceScaleIdProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_PriceScaleIdProperty, value)
        End Set
    End Property

    <PositiveRange()>
    Public Property ExclusivePrice As Decimal
        Get
            Return GetProperty(_ExclusivePriceProperty)
        End Get
        Set(ByVal value As Decimal)
            ' Rounds to the company's sales price precision before storing. For example, with a
            ' precision of 2, a value of 10.125 is stored as 10.13 because midpoints round away
            ' from zero.
            SetProperty(_ExclusivePriceProperty, Decimal.Round(value, DefaultManager.GetManager.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
        End Set
    End Property

    <PositiveRange()>
    Public Property InclusivePrice As Decimal
        Get
            Return GetProperty(_InclusivePriceProperty)
        End Get
        Set(ByVal value As Decimal)
            ' Rounds the same way as ExclusivePrice. A change still triggers
            ' UpdateInclusiveAndExclusivePrice, which back-calculates the exclusive price from
            ' this value.
            SetProperty(_InclusivePriceProperty, Decimal.Round(value, DefaultManager.GetManager.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
        End Set
    End Property

    ''' <summary>
    ''' Resolves the tax code actually used for pricing in three steps. The price's own TaxCode is
    ''' used when positive. Otherwise the root product's sales tax code is used when there is a
    ''' parent and that code is positive. Otherwise the configured default taxable code is used. A
    ''' TaxCode of 0 therefore means "inherit".
    ''' </summary>
    Friend ReadOnly Property ProductTaxCode As Integer
        Get
            If Me.TaxCode > 0 Then
                Return GetProperty(_TaxCodeProperty)
            ElseIf Me.Parent IsNot Nothing AndAlso CType(Me.Parent, ProductPriceList).RootParent.SalesTaxCodeId > 0 Then
                Return CType(Me.Parent, ProductPriceList).RootParent.SalesTaxCodeId
            Else
                Return DefaultManager.GetManager.DR.TaxableTaxCode
            End If

        End Get
    End Property

    Private ReadOnly Property PriceScaleDetails As PriceScaleDetailInfo
        Get
            ' Reloads the details when nothing is cached yet or when the cached details belong to
            ' a different scale, so the value always matches the current PriceScaleId.
            If FieldManager.FieldExists(_PriceScaleDetailsProperty) = False OrElse _
                ReadProperty(_PriceScaleDetailsProperty).Id <> PriceScaleId Then
                LoadProperty(_PriceScaleDetailsProperty, PriceScaleDetailInfo.GetObject(PriceScaleId))
            End If
            Return GetProperty(_PriceScaleDetailsProperty)
        End Get
    End Property

    Public Property TaxCode As Integer
        Get
            Return GetProperty(_TaxCodeProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_TaxCodeProperty, value)
        End Set
    End Property

    Public Property UseMarkupPercentage As Boolean
        Get
            Return GetProperty(_UseMarkupPercentageProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_UseMarkupPercentageProperty, value)
        End Set
    End Property
    Public Property UseMarkupRange As Boolean
        Get
            Return GetProperty(_UseMarkupRangeProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_UseMarkupRangeProperty, value)
        End Set
    End Property

    Public Property MarkupCostingMethod As Nullable(Of MarkupCostingMethod)
        Get
            Return GetProperty(_MarkupCostingMethodProperty)
        End Get
        Set(ByVal value As Nullable(Of MarkupCostingMethod))
            SetProperty(_MarkupCostingMethodProperty, value)
        End Set
    End Property
    Public Property MarkupPercentage As Nullable(Of Decimal)
        Get
            Return GetProperty(_MarkupPercentageProperty)
        End Get
        Set(ByVal value As Nullable(Of Decimal))
            ' Markup percentages are stored to 4 decimal places, for example 12.34565 becomes
            ' 12.3457. Nothing is passed through unchanged, so clearing the value stays possible.
            SetProperty(_MarkupPercentageProperty, If(value.HasValue, Decimal.Round(value.Value, 4, MidpointRounding.AwayFromZero), value))
        End Set
    End Property

    Public Property MinimumMarkupPercentage As Nullable(Of Decimal)
        Get
            Return GetProperty(_MinimumMarkupPercentageProperty)
        End Get
        Set(ByVal value As Nullable(Of Decimal))
            SetProperty(_MinimumMarkupPercentageProperty, If(value.HasValue, Decimal.Round(value.Value, 4, MidpointRounding.AwayFromZero), value))
        End Set
    End Property

    Public Property MaximumMarkupPercentage As Nullable(Of Decimal)
        Get
            Return GetProperty(_MaximumMarkupPercentageProperty)
        End Get
        Set(ByVal value As Nullable(Of Decimal))
            SetProperty(_MaximumMarkupPercentageProperty, If(value.HasValue, Decimal.Round(value.Value, 4, MidpointRounding.AwayFromZero), value))
        End Set
    End Property

    Public ReadOnly Property CurrentMarkupPercentage As Decimal
        Get
            ' Markup here is measured against the real cost from GetRealCost, not against the
            ' configurable markup cost used by the markup mode.
            Dim actualCost As Decimal = GetRealCost()

            ' Markup is (price − cost) / cost, as a percentage with 2 decimals. For example, a
            ' price of 15 on a cost of 10 gives 5 / 10 × 100 = 50.00.
            Return Decimal.Round((ExclusivePrice - actualCost).SafeDivide(actualCost, 1D) * 100D, 2, MidpointRounding.AwayFromZero)

        End Get
    End Property

    Public ReadOnly Property CurrentMarginPercentage As Decimal
        Get
            Dim actualCost As Decimal = GetRealCost()

            ' Margin divides by the price instead of the cost. For example, a price of 20 on a
            ' cost of 15 gives 5 / 20 × 100 = 25.00.
            Return Decimal.Round((ExclusivePrice - actualCost).SafeDivide(ExclusivePrice, 0D) * 100D, 2, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Public ReadOnly Property CurrentGrossMargin As Decimal
        Get
            Dim actualCost As Decimal = GetRealCost()

            Return Decimal.Round(ExclusivePrice - actualCost, 2, MidpointRounding.AwayFromZero)
        End Get
    End Property

    Private ReadOnly Property AverageUnitCost As Nullable(Of Decimal)
        Get
            ' The cost figures below all come from the parent ProductPriceList. Without a parent
            ' they are Nothing, and GetMarkupCost then falls back to GetRealCost.
            Dim parentList = TryCast(Me.Parent, ProductPriceList)
            Return If(parentList Is Nothing, Nothing, parentList.AverageUnitCost)
        End Get
    End Property


    Private ReadOnly Property MaximumPurchaseUnitCost As Nullable(Of Decimal)
        Get
            Dim parentList = TryCast(Me.Parent, ProductPriceList)
            Return If(parentList Is Nothing, Nothing, parentList.MaximumPurchaseUnitCost)
        End Get
    End Property

    Private ReadOnly Property MinimumPurchaseUnitCost As Nullable(Of Decimal)
        Get
            Dim parentList = TryCast(Me.Parent, ProductPriceList)
            Return If(parentList Is Nothing, Nothing, parentList.MinimumPurchaseUnitCost)
        End Get
    End Property

    Private ReadOnly Property LastPurchaseUnitCost As Nullable(Of Decimal)
        Get
            Dim parentList = TryCast(Me.Parent, ProductPriceList)
            Return If(parentList Is Nothing, Nothing, parentList.LastPurchaseUnitCost)
        End Get
    End Property

    Private ReadOnly Property RootParent As Product
        Get
            Dim parentList = TryCast(Me.Parent, ProductPriceList)
            ' Nothing when the price is not in a list. Every caller either checks this or uses ?.,
            ' so a detached price has no product minimum markup and no product costing method.
            Return If(parentList Is Nothing, Nothing, parentList.RootParent)
        End Get
    End Property

    ''' <summary>
    ''' Get/Set the markup percentage based on the real cost. Setting the markup percentage will adjust the exclusive
    '''  price accordingly
    '''  </summary>
    '''  <value>The markup percentage to set to </value>
    '''  <remarks>Markup only exists in memory and not as a member variable</remarks>
    Public Property SalesMarkupPercentage As Decimal
        Get
            Return CurrentMarkupPercentage
        End Get
        Set(ByVal value As Decimal)

            'Other than the sales prices we don't round mark up to match all points of DB precision
            'Typically markup percentages only ever need 2 places on everything else
            'The markup percentage is based on price on sales prices

            Dim markupPercent As Decimal = Decimal.Round(If(value < -100D, -100.0D, value), 2, MidpointRounding.AwayFromZero)

            ' Price = (1 + markup/100) × real cost, rounded to the sales price precision. For
            ' example, a markup of 25 on a cost of 8 gives 1.25 × 8 = 10. Assigning through
            ' ExclusivePrice runs its setter, so the exclusive price rules recalculate the
            ' inclusive price.
            ExclusivePrice = Decimal.Round((markupPercent / 100.0D + 1.0D) * GetRealCost(),
                                           DefaultManager.GetManager.IC.SalesPricePrecision,
                                           MidpointRounding.AwayFromZero)

            ' Raised by hand because this property has no backing field, so nothing else reports
            ' its change.
            Me.PropertyHasChanged("SalesMarkupPercentage")

        End Set
    End Property

    Public Property SalesMarginPercentage() As Decimal
        Get
            Return CurrentMarginPercentage
        End Get
        Set(ByVal value As Decimal)

            'Same situation as markup in SalesMarkupPercentage


            Dim marginPercent As Decimal = Decimal.Round(If(value >= 100D, If(GetRealCost() = 0.0D, 100.0D, 99.99D), value), 2, MidpointRounding.AwayFromZero)

            ' Price = cost / (1 − margin/100). For example, a margin of 50 on a cost of 10 gives
            ' 10 / 0.5 = 20, and the 99.99 cap on the same cost gives 10 / 0.0001 = 100000.
            ExclusivePrice = Decimal.Round(GetRealCost().SafeDivide(1.0D - (marginPercent / 100.0D), 0D),
                                           DefaultManager.GetManager.IC.SalesPricePrecision,
                                           MidpointRounding.AwayFromZero)

            Me.PropertyHasChanged("SalesMarginPercentage")

        End Set
    End Property


#End Region

#Region "Methods"

    ''' <summary>
    ''' Reruns the minimum-markup checks for whichever field drives the price. In markup mode those
    ''' are the markup percentage fields. Otherwise it is the exclusive price, where
    ''' ValidExclusivePrice compares the current markup with the product's minimum.
    ''' </summary>
    Friend Sub CheckMinimumAllowableMarkup()
        If Me.UseMarkupPercentage = True Then
            CheckRules(ValidationRuleState.OnFetch, _MinimumMarkupPercentageProperty)
            CheckRules(ValidationRuleState.OnFetch, _MarkupPercentageProperty)
        Else
            CheckRules(ValidationRuleState.OnFetch, _ExclusivePriceProperty)
        End If
    End Sub

    ''' <summary>
    ''' Rerunning the exclusive price rules recomputes the inclusive price and refreshes the
    ''' minimum-markup warning without changing the stored exclusive price.
    ''' </summary>
    Friend Sub RefreshPrice()
        CheckRules(_ExclusivePriceProperty)
    End Sub

    ''' <summary>
    ''' Gets the actual real costing based on the companys 
    ''' costing method to use has to hit the DB for last purch/avg
    ''' </summary>
    ''' <returns>decimal of real cost based on methodology</returns>
    ''' <remarks>Standard Costing Method: uses standard cost
    ''' Otherwise: uses average unit cost, or last cost when there is no average</remarks>
    Private Function GetRealCost() As Decimal
        'Now retrieve the real cost dependant on their costing method
        Dim actualCost As Decimal = 0

        'Get the real cost depending on the methods used for inventory valuation
        If Me.RootParent?.CostingMethod = InventoryCostingMethod.Standard Then
            'Adjust according to the Real Cost
            actualCost = RootParent.StandardCost
        ElseIf Me.AverageUnitCost IsNot Nothing Then
            actualCost = Me.AverageUnitCost.Value
        Else
            ' With no average cost and no product, the real cost stays 0.
            If Me.RootParent IsNot Nothing Then
                actualCost = RootParent.LastCost
            End If
        End If

        Return actualCost

    End Function

    ''' <summary>
    '''Returns the cost, based on the current price scale
    ''' markup cost and associated methodology
    ''' </summary>
    ''' <returns>returns the cost used for markup</returns>
    Private Function GetMarkupCost() As Decimal

        Dim markupCost As Nullable(Of Decimal) = Nothing

        ' A MarkupCostingMethod of Nothing matches no Case, so markupCost stays Nothing.
        Select Case MarkupCostingMethod

            Case Enumerations.MarkupCostingMethod.Average
                markupCost = Me.AverageUnitCost
            Case Enumerations.MarkupCostingMethod.LastPurchase
                markupCost = Me.LastPurchaseUnitCost
            Case Enumerations.MarkupCostingMethod.MaximumPurchase
                markupCost = Me.MaximumPurchaseUnitCost
            Case Enumerations.MarkupCostingMethod.MinimumPurchase
                markupCost = Me.MinimumPurchaseUnitCost
            Case Enumerations.MarkupCostingMethod.Standard
                markupCost = Me.RootParent?.StandardCost

        End Select

        ' When no method is set, or the chosen cost has no value (for example no parent list), the
        ' real cost is used instead.
        Return If(markupCost.HasValue, markupCost.Value, GetRealCost())


    End Function

    ''' <summary>
    ''' Returns the markup percentage based off of the current methodology and cost
    ''' </summary>
    ''' <returns>Returns the percentage markup</returns>
    Private Function GetMarkupPercentage() As Decimal

        'Get the cost on which markup is based on
        Dim costPrice As Decimal = GetMarkupCost()

        'Calculate and return the current markup percentage
        Return Decimal.Round((ExclusivePrice - costPrice).SafeDivide(costPrice, 1D) * 100D, 4, MidpointRounding.AwayFromZero)

    End Function

    ''' <summary>
    ''' determines if the property can be written to based on markup settings
    ''' </summary>
    ''' <param name="propertyName">name of the property being checked</param>
    ''' <returns>TRUE if property can be written to on this object</returns>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

        ' In markup mode the prices and the sales markup and margin shortcuts are derived, so the
        ' user may not edit them.
        If UseMarkupPercentage = True Then
            If propertyName.Equals(_ExclusivePriceProperty.Name) OrElse propertyName.Equals(_InclusivePriceProperty.Name) OrElse
                propertyName.Equals(NameOf(SalesMarginPercentage)) OrElse propertyName.Equals(NameOf(SalesMarkupPercentage)) Then
                Return False
            End If
        End If

        ' Outside markup mode the markup percentage and its costing method have no effect, so they
        ' are locked.
        If UseMarkupPercentage = False Then
            If propertyName.Equals(_MarkupCostingMethodProperty.Name) OrElse propertyName.Equals(_MarkupPercentageProperty.Name) Then
                Return False
            End If
        End If

        ' Outside markup mode the range bounds are editable only while UseMarkupRange is on.
        If UseMarkupPercentage = False Then
            If propertyName.Equals(_MinimumMarkupPercentageProperty.Name) OrElse propertyName.Equals(_MaximumMarkupPercentageProperty.Name) Then
                Return UseMarkupRange
            End If
        End If

        ' In markup mode UseMarkupRange is locked, because UpdateUseMarkupPercentage forces it on.
        If UseMarkupPercentage AndAlso propertyName.Equals(_UseMarkupRangeProperty.Name) Then Return False

        Return MyBase.CanWriteProperty(propertyName)


    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Rules of one property run in ascending priority. Validation at priority 0 therefore runs
        ' before the recalculation at priority 1 for both the exclusive price and the markup
        ' percentage, and ValidPriceScale runs before the duplicate check.
        ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidPriceScale, _PriceScaleIdProperty, 1)
        ValidationRules.AddRule(AddressOf CheckUniquePriceScales, _PriceScaleIdProperty, 2)
        ' The same recalculation rule hangs off the inclusive price, the exclusive price and the
        ' tax code, and it branches on e.PropertyName to know which way to calculate.
        ValidationRules.AddRule(AddressOf UpdateInclusiveAndExclusivePrice, _InclusivePriceProperty)
        ValidationRules.AddRule(AddressOf ValidExclusivePrice, _ExclusivePriceProperty, 0)
        ValidationRules.AddRule(AddressOf UpdateInclusiveAndExclusivePrice, _ExclusivePriceProperty, 1)
        ValidationRules.AddRule(AddressOf UpdateInclusiveAndExclusivePrice, _TaxCodeProperty)
        ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidTaxCode, _TaxCodeProperty)
        ValidationRules.AddRule(AddressOf UpdateUseMarkupPercentage, _UseMarkupPercentageProperty)
        ValidationRules.AddRule(AddressOf UpdateUseMarkupRange, _UseMarkupRangeProperty)
        ValidationRules.AddRule(AddressOf ValidMarkupPercentage, _MarkupPercentageProperty, 0)
        ValidationRules.AddRule(AddressOf UpdateMarkupPercentage, _MarkupPercentageProperty, 1)
        ValidationRules.AddRule(AddressOf ValidMarkupRangePercentage, _MinimumMarkupPercentageProperty)
        ValidationRules.AddRule(AddressOf ValidMarkupRangePercentage, _MaximumMarkupPercentageProperty)
        ' Dependent properties mean that a change to the minimum also rechecks the maximum and the
        ' markup percentage, and a change to the maximum rechecks the markup percentage, so bound
        ' violations appear or clear on whichever field was not edited.
        ValidationRules.AddDependentProperty(_MinimumMarkupPercentageProperty, _MaximumMarkupPercentageProperty)
        ValidationRules.AddDependentProperty(_MinimumMarkupPercentageProperty, _MarkupPercentageProperty)
        ValidationRules.AddDependentProperty(_MaximumMarkupPercentageProperty, _MarkupPercentageProperty)
        ValidationRules.AddRule(AddressOf ValidMarkupCostingMethod, _MarkupCostingMethodProperty, 0)
        ValidationRules.AddRule(AddressOf UpdateMarkupPercentage, _MarkupCostingMethodProperty, 1)

    End Sub

    Private Shared Function UpdateMarkupPercentage(ByVal target As ProductPrice, ByVal e As RuleArgs) As Boolean
        ' Only runs under the normal rule state, so rules run in other states (such as the OnFetch
        ' state in CheckMinimumAllowableMarkup) validate without rewriting the price.
        If target.RuleState <> ValidationRuleState.AllRulesExceptDataAnnotations Then Return True
        If Not target.UseMarkupPercentage Then Return True

        ' Determine exclusive price based off of current markup percentage and markup cost
        Dim exclusive As Decimal = Decimal.Round((((target.MarkupPercentage.GetValueOrDefault / 100) + 1) * target.GetMarkupCost),
                                                  DefaultManager.GetManager.IC.SalesPricePrecision,
                                                  MidpointRounding.AwayFromZero)

        ' Set exclusive price 
        target.LoadProperty(_ExclusivePriceProperty, exclusive)

        ' LoadProperty skipped the exclusive price rules, so they are run here to recompute the
        ' inclusive price and check the minimum markup.
        target.CheckRules(_ExclusivePriceProperty)

        Return True
    End Function

    Private Shared Function ValidExclusivePrice(ByVal target As ProductPrice, ByVal e As RuleArgs) As Boolean
        ' In markup mode, ValidMarkupPercentage does the minimum-markup check on the percentage
        ' instead.
        If target.UseMarkupPercentage Then Return True

        ' Raises only a warning. For example, with a product minimum of 20, a price of 11 on a
        ' real cost of 10 has a current markup of 10 and is flagged.
        If target.RootParent IsNot Nothing AndAlso
            target.RootParent.MinimumMarkupMethod <> MinimumInventoryMarkupMethod.NeverEnforce AndAlso
            target.CurrentMarkupPercentage < target.RootParent.MinimumMarkup Then

            e.Severity = RuleSeverity.Warning
            e.Description = "The price is less than the allowable minimum markup percentage to sell"
            Return False

        End If

        Return True
    End Function

    Private Shared Function ValidMarkupPercentage(ByVal target As ProductPrice, ByVal e As RuleArgs) As Boolean
        If Not target.UseMarkupPercentage Then Return True

        If Not target.MarkupPercentage.HasValue Then
            e.Description = "A markup percentage must be defined"
            Return False
        End If

        If target.MarkupPercentage.Value < -100 Then
            e.Description = "Markup percentage cannot be less than -100%"
            Return False
        End If

        ' Comparing with a bound that has no value yields Nothing, which If treats as False. These
        ' two bound checks therefore apply only when the bound is set.
        If target.MarkupPercentage > target.MaximumMarkupPercentage Then
            e.Description = "Markup percentage cannot be greater than the maximum markup percentage"
            Return False
        End If

        If target.MarkupPercentage < target.MinimumMarkupPercentage Then
            e.Description = "Markup percentage cannot be less than the minimum markup percentage"
            Return False
        End If

        ' As in ValidExclusivePrice, falling below the product's minimum markup is a warning
        ' rather than an error, unless the product never enforces a minimum.
        If target.RootParent IsNot Nothing AndAlso target.RootParent.MinimumMarkupMethod <> Enumerations.MinimumInventoryMarkupMethod.NeverEnforce AndAlso
            target.MarkupPercentage.Value < target.RootParent.MinimumMarkup Then

            e.Severity = RuleSeverity.Warning
            e.Description = "The markup percentage is less than the allowable minimum markup percentage to sell"
            Return False

        End If

        Return True
    End Function

    Private Shared Function ValidMarkupRangePercentage(ByVal target As ProductPrice, ByVal e As RuleArgs) As Boolean
        ' The rule is attached to both bounds, and e.PropertyName selects which bound's checks
        ' run. With the range off, both bounds always pass.
        If Not target.UseMarkupRange Then Return True

        If e.PropertyName.Equals(_MinimumMarkupPercentageProperty.Name) Then

            If Not target.MinimumMarkupPercentage.HasValue Then
                e.Description = "A minimum markup percentage must be defined"
                Return False
            End If

            If target.MinimumMarkupPercentage.Value < -100 Then
                e.Description = "Minimum Markup percentage cannot be less than -100%"
                Return False
            End If

            If target.RootParent IsNot Nothing AndAlso target.RootParent.MinimumMarkupMethod <> Enumerations.MinimumInventoryMarkupMethod.NeverEnforce AndAlso
                target.MinimumMarkupPercentage.Value < target.RootParent.MinimumMarkup Then

                e.Severity = RuleSeverity.Warning
                e.Description = "The minimum markup percentage is less than the allowable minimum markup percentage to sell"
                Return False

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

            ' The maximum must not fall below the minimum. It is the dependency on the minimum
            ' that reruns this check when only the minimum changes.
            If target.MinimumMarkupPercentage.HasValue Then

                If target.MaximumMarkupPercentage.Value < target.MinimumMarkupPercentage.Value Then
                    e.Description = "Maximum markup percentage cannot be less than the minimum markup percentage"
                    Return False
                End If
            End If
        End If


        Return True
    End Function

    Private Shared Function ValidMarkupCostingMethod(ByVal target As ProductPrice, ByVal e As RuleArgs) As Boolean

        If Not target.UseMarkupPercentage Then Return True

        If Not target.MarkupCostingMethod.HasValue Then
            e.Description = "A markup costing method must be defined"
            Return False
        End If

        ' A standard markup cost needs a product that costs at standard. If RootParent is Nothing,
        ' the ?. comparison yields Nothing, so this check passes for a detached price.
        If target.MarkupCostingMethod.Value = Enumerations.MarkupCostingMethod.Standard AndAlso target.RootParent?.CostingMethod <> InventoryCostingMethod.Standard Then
            e.Description = "You cannot use a markup costing method of standard if the products costing method is not standard"
            Return False
        End If

        ' Conversely, average markup cost is rejected when the product uses standard costing.
        If target.MarkupCostingMethod.Value = Enumerations.MarkupCostingMethod.Average AndAlso target.RootParent?.CostingMethod = InventoryCostingMethod.Standard Then
            e.Description = "You cannot use a markup costing method of average if the products costing method is standard"
            Return False
        End If

        Return True


    End Function

    Private Shared Function UpdateUseMarkupRange(ByVal target As ProductPrice, ByVal e As RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.AllRulesExceptDataAnnotations Then Return True

        ' Turning the range on seeds both bounds with the current markup percentage, so a fresh
        ' range starts at a single valid point. Turning it off clears them. Existing bounds are
        ' kept.
        If target.UseMarkupRange Then

            If Not target.MinimumMarkupPercentage.HasValue Then
                ' Bypassing property checks lets the setters write bounds that CanWriteProperty
                ' might refuse at this moment. CheckRules then runs the rules for them explicitly.
                Using (target.BypassPropertyChecks)
                    target.MinimumMarkupPercentage = target.GetMarkupPercentage
                    target.MaximumMarkupPercentage = target.MinimumMarkupPercentage
                    target.CheckRules(_MinimumMarkupPercentageProperty)
                End Using
            End If

        Else

            ' The rules for the cleared bounds are rerun so that any errors left on them are
            ' removed; ValidMarkupRangePercentage passes once the range is off.
            Using (target.BypassPropertyChecks)
                target.MinimumMarkupPercentage = Nothing
                target.MaximumMarkupPercentage = Nothing
                target.CheckRules(_MaximumMarkupPercentageProperty)
                target.CheckRules(_MinimumMarkupPercentageProperty)
            End Using


        End If

        Return True

    End Function

    Private Shared Function UpdateUseMarkupPercentage(ByVal target As ProductPrice, ByVal e As RuleArgs) As Boolean
        If target.RuleState <> ValidationRuleState.AllRulesExceptDataAnnotations Then Return True

        If target.UseMarkupPercentage Then

            ' The default costing method follows the product's costing method, so it always passes
            ' ValidMarkupCostingMethod: standard for standard-costed products, average otherwise.
            Using (target.BypassPropertyChecks)

                If Not target.MarkupCostingMethod.HasValue Then
                    If target.RootParent?.CostingMethod = InventoryCostingMethod.Standard Then
                        target.MarkupCostingMethod = Enumerations.MarkupCostingMethod.Standard
                    Else
                        target.MarkupCostingMethod = Enumerations.MarkupCostingMethod.Average
                    End If

                End If
            End Using

            ' Markup mode always runs with a range. LoadProperty sets the flag without write
            ' checks, and CheckRules then triggers UpdateUseMarkupRange to seed the bounds.
            If Not target.UseMarkupRange Then
                target.LoadProperty(_UseMarkupRangeProperty, True)
                target.CheckRules(_UseMarkupRangeProperty)
            End If

            ' The percentage is seeded from the current price and markup cost, so the price stays
            ' roughly unchanged when the mode is switched on. The setter triggers
            ' UpdateMarkupPercentage, which recomputes the exclusive price from this percentage.
            If Not target.MarkupPercentage.HasValue Then
                target.MarkupPercentage = target.GetMarkupPercentage
            End If

        Else

            ' Leaving markup mode clears the percentage and method, then reruns their rules so
            ' their errors are removed; the validators return True outside markup mode.
            Using (target.BypassPropertyChecks)
                target.MarkupPercentage = Nothing
                target.MarkupCostingMethod = Nothing
                target.CheckRules(_MarkupPercentageProperty)
                target.CheckRules(_MarkupCostingMethodProperty)
            End Using


        End If

        Return True

    End Function

    Private Shared Function CheckUniquePriceScales(ByVal target As ProductPrice, ByVal e As RuleArgs) As Boolean
        If target.Parent IsNot Nothing Then
            ' Each sibling in the parent list, including this price itself, is compared. The Id
            ' test excludes self-matches, which relies on every item having a distinct Id,
            ' including new ones given temporary ids by GetNextId.
            For Each price As ProductPrice In CType(target.Parent, ProductPriceList)
                If target.PriceScaleId = price.PriceScaleId Then
                    If target.Id <> price.Id Then
                        e.Description = "Duplicate price scales are not allowed"
                        Return False
                    End If
                End If
            Next
        End If
        Return True
    End Function

    Private Shared Function UpdateInclusiveAndExclusivePrice(ByVal target As ProductPrice, ByVal e As RuleArgs) As Boolean

        ' Runs both during loading (OnFetch) and in normal editing, so inclusive and exclusive
        ' prices stay consistent in both states.
        If target.RuleState <> ValidationRuleState.OnFetch AndAlso target.RuleState <> ValidationRuleState.AllRulesExceptDataAnnotations Then Return True

        Dim taxCode As Integer = If(target.ProductTaxCode > 0, target.ProductTaxCode, DefaultManager.GetManager.DR.TaxableTaxCode)

        ' A change to the exclusive price or tax code recomputes the inclusive price as exclusive
        ' + tax on the exclusive amount, rounded to the sales precision.
        If e.PropertyName.Equals(_ExclusivePriceProperty.Name) OrElse e.PropertyName.Equals(_TaxCodeProperty.Name) Then

            Dim originalInclusive As Decimal = target.InclusivePrice

            target.LoadProperty(_InclusivePriceProperty, Decimal.Round(target.ExclusivePrice + TaxEngine.CalculateExclusiveTax(target.ExclusivePrice, taxCode, Common.Transaction.DECIMAL_MAX_PRECISION).TotalTax, DefaultManager.GetManager.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))


            ' Reruns the inclusive rules only when the value actually changed. That run
            ' back-calculates the exclusive price, and because each direction stops when nothing
            ' changes, the two fields cannot trigger each other forever.
            If originalInclusive <> target.InclusivePrice Then
                target.CheckRules(_InclusivePriceProperty)
            End If


        ElseIf e.PropertyName.Equals(_InclusivePriceProperty.Name) Then

            Dim originalExclusive As Decimal = target.ExclusivePrice


            ' A change to the inclusive price back-calculates the exclusive price as inclusive −
            ' the tax contained in it, kept to 5 decimal places, the same precision Child_Fetch
            ' rounds a loaded price to.
            target.LoadProperty(_ExclusivePriceProperty, Decimal.Round(target.InclusivePrice - TaxEngine.CalculateInclusiveTax(target.InclusivePrice, taxCode, Common.Transaction.DECIMAL_MAX_PRECISION).TotalTax, 5, MidpointRounding.AwayFromZero))

            If originalExclusive <> target.ExclusivePrice Then
                target.CheckRules(_ExclusivePriceProperty)
            End If

        End If

        Return True
    End Function

#Region "Factory Methods"

    Private Sub New()
        MyBase.New()
        ' Edit levels from IEditableObject are turned off for this child.
        Me.DisableIEditableObject = True
    End Sub

    Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ProductPrice
        Return DataPortal.FetchChild(Of ProductPrice)(edr)
    End Function

    Friend Overloads Shared Function GetObject() As ProductPrice
        Return DataPortal.CreateChild(Of ProductPrice)()
    End Function

    Protected Overrides Sub Child_Create()

        ' GetNextId supplies a temporary identity until DoInsertUpdate replaces it with the key
        ' returned by the database. The markup fields start empty with markup mode off.
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_ExclusivePriceProperty, Decimal.Zero)
        LoadProperty(_UseMarkupPercentageProperty, False)
        LoadProperty(_MarkupPercentageProperty, New Nullable(Of Decimal))
        LoadProperty(_MaximumMarkupPercentageProperty, New Nullable(Of Decimal))
        LoadProperty(_MinimumMarkupPercentageProperty, New Nullable(Of Decimal))
        LoadProperty(_MarkupCostingMethodProperty, New Nullable(Of MarkupCostingMethod))

        MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr

            ' Database columns map onto the properties. The inclusive price is not loaded; it is
            ' computed at the end.
            LoadProperty(_IdProperty, .GetInteger("ProductPriceId"))
            LoadProperty(_PriceScaleIdProperty, .GetInteger("PriceScaleId"))
            LoadProperty(_ExclusivePriceProperty, Decimal.Round(.GetDecimal("Price"), 5, MidpointRounding.AwayFromZero))
            LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
            LoadProperty(_UseMarkupPercentageProperty, .GetBoolean("UseMarkupPercentage"))

            ' The costing method is loaded only when the column is not null; otherwise the field
            ' is explicitly set to no value.
            If .GetNullableInteger("MarkupCostingMethodId").HasValue Then
                LoadProperty(_MarkupCostingMethodProperty, .GetEnum(Of MarkupCostingMethod)("MarkupCostingMethodId"))
            Else
                LoadProperty(_MarkupCostingMethodProperty, New Nullable(Of MarkupCostingMethod))
            End If

            LoadProperty(_MarkupPercentageProperty, .GetNullableDecimal("MarkupPercentage"))

            LoadProperty(_UseMarkupRangeProperty, .GetBoolean("UseMarkupRange"))
            LoadProperty(_MinimumMarkupPercentageProperty, .GetNullableDecimal("MinimumMarkupPercentage"))
            LoadProperty(_MaximumMarkupPercentageProperty, .GetNullableDecimal("MaximumMarkupPercentage"))


            ' The inclusive price is derived from the loaded exclusive price and ProductTaxCode,
            ' the same way UpdateInclusiveAndExclusivePrice computes it.
            LoadProperty(_InclusivePriceProperty, Decimal.Round(ExclusivePrice + TaxEngine.CalculateExclusiveTax(ExclusivePrice, ProductTaxCode, Common.Transaction.DECIMAL_MAX_PRECISION).TotalTax, DefaultManager.GetManager.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))

        End With
    End Sub

    Private Overloads Sub Child_Insert(parentId As Integer)
        ' Insert and update share one merge procedure. The Id passed in decides the row, and the
        ' returned Id is stored.
        DoInsertUpdate(parentId)
    End Sub

    Private Overloads Sub Child_Update(parentId As Integer)
        DoInsertUpdate(parentId)
    End Sub

    Private Overloads Sub Child_DeleteSelf(ParentId As Integer)

        ' Deletes by this price's own Id through a stored procedure on the platform connection.
        Using ctx = ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[deleteProductPrice]"

                ' HOST table
                cmd.Parameters.AddWithValue("@ProductPriceId", ReadProperty(_IdProperty))
                cmd.ExecuteNonQuery()

            End Using
        End Using
    End Sub

    Private Sub DoInsertUpdate(ByVal ParentId As Integer)

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[mergeProductPrice]"

                ' HOST table
                Dim paramId As New SqlParameter("@ProductPriceId", SqlDbType.Int) With {.Direction = ParameterDirection.InputOutput, .Value = Me.Id}
                With cmd
                    .Parameters.Add(paramId)
                    .Parameters.AddWithValue("@ProductId", ParentId)
                    .Parameters.AddWithValue("@PriceScaleId", Me.PriceScaleId)
                    .Parameters.AddWithValue("@Price", Me.ExclusivePrice)
                    .Parameters.AddWithValue("@TaxCodeId", Me.TaxCode)
                    .Parameters.AddWithValue("@UseMarkupPercentage", Me.UseMarkupPercentage)

                    ' Markup parameters are sent only in markup mode, and range parameters only
                    ' when the range is on; otherwise the procedure receives no value for them.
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
                End With
                ' Assign any updated values back
                LoadProperty(_IdProperty, Convert.ToInt32(paramId.Value))

            End Using
        End Using
    End Sub

#End Region

#Region "New Methods"

    ''' <summary>
    ''' Prepares a copy to be saved as a new row. MarkNew makes the next save an insert. A fresh
    ''' temporary Id stops it matching its source in CheckUniquePriceScales. In markup mode the
    ''' markup rules rerun so the price is recalculated from the current markup cost.
    ''' </summary>
    Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
        MarkNew()
        LoadProperty(_IdProperty, GetNextId())
        If UseMarkupPercentage Then
            CheckRules(_MarkupPercentageProperty)
        End If
    End Sub

#End Region


#End Region

End Class

End Namespace
