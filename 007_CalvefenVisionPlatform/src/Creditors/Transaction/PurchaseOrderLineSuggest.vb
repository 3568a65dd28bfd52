' Represents one suggested purchase-order line for a product at a location. Child_Fetch loads it
' from a data row and keeps its stock quantities and costs in base units; the unit-facing
' properties convert them by dividing or multiplying by UnitOfMeasureFactor. Edits to the managed
' properties (quantity, unit, unit cost, line cost and selection) run validation rules. These
' rules keep selection and quantity in step, re-price the line and keep unit cost and line cost
' consistent. Supplier, currency and defaults come from the header and root reached through the
' parent list. On save, selected lines are written through a stored procedure, and deleting does
' nothing in the database.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction.PricingEngine
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Exceptions

Namespace Creditors.Transaction

  ''' <summary>
  ''' Instances are created only through GetObject, because the constructor is private. RootParent
  ''' and HeaderParent cast the CSLA parent to PurchaseOrderLineSuggestList, so any parent must be
  ''' of that type.
  ''' </summary>
  <Serializable()> Public NotInheritable Class PurchaseOrderLineSuggest : Inherits CalvefenGeneralBusinessBase(Of PurchaseOrderLineSuggest)

#Region " Business Properties and Methods "

#Region " Fields and Properties "

    ''' <summary>
    ''' Shared by every instance. Child_Fetch raises it to the highest Id read, and RecalculateTopUp
    ''' increments it to hand out new ids. Being Shared, it is not part of an instance's serialized
    ''' state.
    ''' </summary>
    Private Shared _maxId As Integer = 0

    Private _Id As Integer
    Private _ProductId As Integer
    Private _ProductCode As String
    Private _ProductDescription As String
    Private _ProductGroupCode As String
    Private _ProductGroupDescription As String
    Private _ProductSortCodeCode As String
    Private _ProductSortCodeDescription As String
    ''' <summary>
    ''' Number of base units in one of the selected unit. Every unit-facing quantity divides or
    ''' multiplies by it, so a zero factor makes the Decimal divisions throw DivideByZeroException.
    ''' </summary>
    Private _UnitOfMeasureFactor As Decimal
    Private _Priority As Boolean
    Private _SupplierProductCode As String
    ''' <summary>
    ''' The four supplier unit fields are Nothing when the product has no record for the current
    ''' supplier. CalculateOrderQuantity reads the break and minimum with .Value whenever the
    ''' supplier unit id is set.
    ''' </summary>
    Private _SupplierUnitOfMeasureId As Integer?
    Private _SupplierUnitOfMeasureFactor As Decimal?
    Private _SupplierUnitOfMeasureQuantityBreak As Decimal?
    Private _SupplierUnitOfMeasureMinimumQuantity As Decimal?
    Private _LocationId As Integer
    Private _LocationCode As String
    Private _LocationDescription As String
    Private _DaysToDeliver As Integer
    ''' <summary>
    ''' Fields prefixed Base hold quantities in the product's base unit, as read from the data row.
    ''' </summary>
    Private _BaseReOrderLevel As Decimal
    Private _BaseMaximumLevel As Decimal?
    Private _BaseQuantityOnHand As Decimal
    Private _BaseQuantityCustomerOrder As Decimal
    Private _BaseQuantitySupplierOrder As Decimal
    Private _BaseQuantitySalesHistory As Decimal
    Private _BaseQuantityMovementHistory As Decimal
    Private _BaseQuantityForceOrder As Decimal
    Private _BaseQuantitySuggestOrder As Decimal
    ''' <summary>
    ''' Both costs are per base unit and already multiplied by the supplier sell rate in
    ''' Child_Fetch, rounded to 4 decimals.
    ''' </summary>
    Private baseSuggestedUnitOfMeasureCost As Decimal
    Private baseUnitOfMeasureCost As Decimal
    ''' <summary>
    ''' Tri-state: Nothing means not yet known. UpdateProductPrice fills it lazily from the
    ''' product's supplier special prices.
    ''' </summary>
    Private _HasSpecialPrices As Boolean?
    Private _StockReplenishmentOption As String
    Private _StockPerMonth As Decimal
    Private _StockFactor As Decimal

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property ProductId As Integer
      Get
        Return _ProductId
      End Get
    End Property

    Public ReadOnly Property ProductDetails As ProductDetailInfo
      Get
        ' Read from the shared detail cache on every access, keyed by ProductId.
        Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(ProductId)
      End Get
    End Property

    Public ReadOnly Property ProductCode As String
      Get
        Return _ProductCode
      End Get
    End Property

    Public ReadOnly Property ProductDescription As String
      Get
        Return _ProductDescription
      End Get
    End Property

    Public ReadOnly Property ProductGroupCode As String
      Get
        Return _ProductGroupCode
      End Get
    End Property

    Public ReadOnly Property ProductGroupDescription As String
      Get
        Return _ProductGroupDescription
      End Get
    End Property

    Public ReadOnly Property ProductSortCodeCode As String
      Get
        Return _ProductSortCodeCode
      End Get
    End Property

    Public ReadOnly Property ProductSortCodeDescription As String
      Get
        Return _ProductSortCodeDescription
      End Get
    End Property

    ''' <summary>
    ''' Managed property, so a change runs ValidateUOM and then UpdateProductPrice, in that priority
    ''' order.
    ''' </summary>
    Public Property UnitOfMeasureId As Integer
      Get
        Return GetProperty(UnitOfMeasureIdProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(UnitOfMeasureIdProperty, value)
      End Set
    End Property

    Public ReadOnly Property UnitOfMeasureFactor As Decimal
      Get
        Return _UnitOfMeasureFactor
      End Get
    End Property

    Public ReadOnly Property Priority As Boolean
      Get
        Return _Priority
      End Get
    End Property

    Public ReadOnly Property SupplierProductCode As String
      Get
        Return _SupplierProductCode
      End Get
    End Property

    Public ReadOnly Property SupplierUnitOfMeasureId As Integer?
      Get
        Return _SupplierUnitOfMeasureId
      End Get
    End Property
    Public ReadOnly Property SupplierUnitOfMeasureFactor As Decimal?
      Get
        Return _SupplierUnitOfMeasureFactor
      End Get
    End Property
    Public ReadOnly Property SupplierUnitOfMeasureQuantityBreak As Decimal?
      Get
        Return _SupplierUnitOfMeasureQuantityBreak
      End Get
    End Property
    Public ReadOnly Property SupplierUnitOfMeasureMinimumQuantity As Decimal?
      Get
        Return _SupplierUnitOfMeasureMinimumQuantity
      End Get
    End Property

    Public ReadOnly Property LocationId As Integer
      Get
        Return _LocationId
      End Get
    End Property

    Public ReadOnly Property LocationCode As String
      Get
        Return _LocationCode
      End Get
    End Property

    Public ReadOnly Property LocationDescription As String
      Get
        Return _LocationDescription
      End Get
    End Property

    Public ReadOnly Property DaysToDeliver As Integer
      Get
        Return _DaysToDeliver
      End Get
    End Property

    Public ReadOnly Property BaseReOrderLevel As Decimal
      Get
        Return _BaseReOrderLevel
      End Get
    End Property

    Public ReadOnly Property BaseMaximumLevel As Decimal?
      Get
        Return _BaseMaximumLevel
      End Get
    End Property

    Public ReadOnly Property ReOrderLevel As Decimal
      Get
        ' Base level converted to the current unit. For example, a base reorder level of 24 with
        ' factor 12 gives 2.0000.
        Return Math.Round(BaseReOrderLevel / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property MaximumLevel As Decimal?
      Get
        ' A missing maximum stays Nothing. Child_Fetch stores Nothing when the stored maximum is
        ' negative.
        Return If(BaseMaximumLevel Is Nothing, CType(Nothing, Decimal?), Math.Round(BaseMaximumLevel.Value / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
      End Get
    End Property


    Public ReadOnly Property BaseQuantityOnHand As Decimal
      Get
        Return _BaseQuantityOnHand
      End Get
    End Property

    Public ReadOnly Property BaseQuantityCustomerOrder As Decimal
      Get
        ' Negative customer-order totals are clamped to zero, so every derived figure,
        ' MonthsOfStockFactor included, sees e.g. -5 as 0.
        Return If(_BaseQuantityCustomerOrder < 0, 0, _BaseQuantityCustomerOrder)
      End Get
    End Property

    Public ReadOnly Property BaseQuantitySupplierOrder As Decimal
      Get
        Return _BaseQuantitySupplierOrder
      End Get
    End Property

    Public ReadOnly Property BaseQuantitySalesHistory As Decimal
      Get
        Return _BaseQuantitySalesHistory
      End Get
    End Property

    Public ReadOnly Property BaseQuantityMovementHistory As Decimal
      Get
        Return _BaseQuantityMovementHistory
      End Get
    End Property

    Public ReadOnly Property BaseQuantityForceOrder As Decimal
      Get
        Return _BaseQuantityForceOrder
      End Get
    End Property

    Public ReadOnly Property BaseQuantitySuggestOrder As Decimal
      Get
        Return _BaseQuantitySuggestOrder
      End Get
    End Property

    Public ReadOnly Property BaseQuantityToOrder As Decimal
      Get
        ' Converts the other way, from the current unit back to base. Ordering 3 of a unit with
        ' factor 12 gives 36 base units.
        Return Math.Round(QuantityToOrder * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    ''' <summary>
    ''' Built from QuantitySuggestOrder after order rounding, so it can be larger than the raw
    ''' BaseQuantitySuggestOrder.
    ''' </summary>
    Public ReadOnly Property BaseQuantityQuantitySuggestOrder As Decimal
      Get
        Return Math.Round(QuantitySuggestOrder * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property QuantityOnHand As Decimal
      Get
        Return Math.Round(BaseQuantityOnHand / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property QuantityCustomerOrder As Decimal
      Get
        Return Math.Round(BaseQuantityCustomerOrder / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property QuantitySupplierOrder As Decimal
      Get
        Return Math.Round(BaseQuantitySupplierOrder / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property QuantitySalesHistory As Decimal
      Get
        Return Math.Round(BaseQuantitySalesHistory / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property QuantityMovementHistory As Decimal
      Get
        Return Math.Round(BaseQuantityMovementHistory / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property QuantityForceOrder As Decimal
      Get
        Return Math.Round(BaseQuantityForceOrder / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public ReadOnly Property QuantitySuggestOrder As Decimal
      Get
        ' Base suggestion 30 with factor 12 gives 2.5. With no supplier unit in force,
        ' CalculateOrderQuantity raises that to 3.
        Return CalculateOrderQuantity(Math.Round(BaseQuantitySuggestOrder / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
      End Get
    End Property

    Public ReadOnly Property SuggestedCost As Decimal
      Get
        ' Uses the raw base suggestion and the base suggested cost, rounded to the supplier
        ' currency's decimals. HeaderParent is Nothing for a detached line, so this needs the line
        ' to sit in a list.
        Return Math.Round(BaseQuantitySuggestOrder * baseSuggestedUnitOfMeasureCost, HeaderParent.SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero)
      End Get
    End Property

    <PositiveRange()> _
    Public Property QuantityToOrder As Decimal
      Get
        Return GetProperty(QuantityToOrderProperty)
      End Get
      Set(value As Decimal)
        SetProperty(QuantityToOrderProperty, value)
      End Set
    End Property


    <PositiveRange()> _
    Public Property UnitCostExclusive As Decimal
      Get
        Return GetProperty(UnitCostExclusiveProperty)
      End Get
      Set(value As Decimal)
        SetProperty(UnitCostExclusiveProperty, value)
      End Set
    End Property

    <PositiveRange()> _
    Public Property CostExclusive() As Decimal
      Get
        Return GetProperty(CostExclusiveProperty)
      End Get
      Set(ByVal value As Decimal)
        ' The value is rounded to the supplier currency's decimals before storing. With 2
        ' decimals, 10.005 becomes 10.01.
        SetProperty(CostExclusiveProperty, Math.Round(value, HeaderParent.SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
      End Set
    End Property

    Public Property Selected As Boolean
      Get
        Return GetProperty(SelectedProperty)
      End Get
      Set(value As Boolean)
        SetProperty(SelectedProperty, value)
      End Set
    End Property

    Public ReadOnly Property OrderHistoryLines() As PurchaseOrderLineSuggestDetailInfoList
      Get
        ' Loaded on first read through PurchaseOrderLineSuggestDetailInfoList.GetList. Later reads
        ' return the list kept by the field manager.
        If Not FieldManager.FieldExists(OrderHistoryLinesProperty) Then
          LoadProperty(OrderHistoryLinesProperty, PurchaseOrderLineSuggestDetailInfoList.GetList(Me))
        End If

        Return GetProperty(OrderHistoryLinesProperty)
      End Get
    End Property

    Public ReadOnly Property RootParent() As PurchaseOrderSuggest
      Get
        ' A line not yet added to a list has no root, and callers that dereference it need one.
        If Me.Parent Is Nothing Then
          Return Nothing
        Else
          Return DirectCast(Me.Parent, PurchaseOrderLineSuggestList).RootParent
        End If
      End Get
    End Property

    Public ReadOnly Property HeaderParent() As PurchaseOrderHeaderSuggest
      Get
        If Me.Parent Is Nothing Then
          Return Nothing
        Else
          Return DirectCast(Me.Parent, PurchaseOrderLineSuggestList).HeaderParent
        End If
      End Get
    End Property


    Private ReadOnly Property HasSpecialPrices As Boolean?
      Get
        Return _HasSpecialPrices
      End Get
    End Property

    Public ReadOnly Property StockReplenishmentOption As String
      Get
        Return _StockReplenishmentOption
      End Get
    End Property

    Public ReadOnly Property TotalVolume As Volume
      Get
        ' Total volume is the ordered base quantity times the per-base-unit volume. A product
        ' without a volume gives zero in the root's default volume unit.
        Dim unitVolume = ProductDetails.Volume
        If unitVolume Is Nothing Then
          Return New Volume With {.Value = 0,
                                  .Measure = RootParent.Defaults.IC.VolumeUnit}
        Else
          Return New Volume With {.Value = Me.BaseQuantityToOrder * unitVolume.Value,
                                  .Measure = unitVolume.Measure}
        End If

      End Get
    End Property

    Public ReadOnly Property TotalWeight As Mass
      Get
        ' Same pattern as TotalVolume, using the product's mass and the root's default mass unit.
        Dim unitMass = ProductDetails.Mass
        If unitMass Is Nothing Then
          Return New Mass With {.Value = 0,
                                .Measure = RootParent.Defaults.IC.MassUnit}
        Else
          Return New Mass With {.Value = Me.BaseQuantityToOrder * unitMass.Value,
                                .Measure = unitMass.Measure}
        End If
      End Get
    End Property

    Friend ReadOnly Property StockPerMonth As Decimal
      Get
        Return _StockPerMonth
      End Get
    End Property

    Friend ReadOnly Property StockFactor As Decimal
      Get
        Return _StockFactor
      End Get
    End Property

    Public ReadOnly Property MonthsOfStockFactor As Decimal
      Get

        ' When the forced quantity exceeds what is being ordered, the line reports zero months of
        ' cover.
        If Me.BaseQuantityForceOrder - Me.BaseQuantityToOrder > 0 Then Return 0

        If Me.StockReplenishmentOption = "Standard" AndAlso Me.StockPerMonth > 0 Then
          ' Months of cover after this order, less the delivery lead time. On hand 100, supplier
          ' orders 20, customer orders 10, to order 50 and reorder level 40 leave 120. At 30 per
          ' month that is 4, minus 15 days / 30 = 0.5, giving 3.5.
          Return Math.Round((Me.BaseQuantityOnHand + Me.BaseQuantitySupplierOrder - Me.BaseQuantityCustomerOrder + Me.BaseQuantityToOrder - Me.BaseReOrderLevel) / Me.StockPerMonth - (Me.DaysToDeliver / 30D), 2, MidpointRounding.AwayFromZero)
        Else
          ' Any option other than "Standard", or no monthly usage, reports a flat 12.
          Return 12
        End If
      End Get
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Method called by the grid filter that determines whether record should appear.
    ''' </summary>
    ''' <param name="searchText">String to use in comparison check</param>
    Friend Function Contains(searchText As String) As Boolean
      ' A line matches when any of product code, description or supplier product code contains the
      ' text, via the platform's Contains extension with True as first argument.
      Return ProductCode.Contains(True, searchText) OrElse ProductDescription.Contains(True, searchText) OrElse SupplierProductCode.Contains(True, searchText)
    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Taxable suppliers use their own tax code when set, then the product's purchase tax code,
    ''' then the root's taxable default. A status not listed falls out of the Select and returns 0,
    ''' the Integer default.
    ''' </summary>
    Private Function GetDefaultTaxCode(root As PurchaseOrderSuggest, header As PurchaseOrderHeaderSuggest) As Integer
      Select Case header.SupplierDetails.TaxStatus
        Case SupplierTaxStatus.Taxable
          If header.SupplierDetails.TaxCode.Id <> 0 Then
            Return header.SupplierDetails.TaxCode.Id
          ElseIf ProductDetails.PurchasesTaxCodeId = 0 Then
            Return root.Defaults.CR.TaxableTaxCode
          Else
            Return ProductDetails.PurchasesTaxCodeId
          End If
        Case SupplierTaxStatus.NonTaxable
          Return root.Defaults.CR.NonTaxableTaxCode
        Case SupplierTaxStatus.Import
          Return root.Defaults.CR.ImportTaxCode
      End Select

    End Function

    ''' <summary>
    ''' Rounding rules apply only while the line is in the supplier's unit: raise to the minimum,
    ''' then round up to the next multiple of the break. With minimum 5 and break 6, 2.5 becomes 5
    ''' and then 6. In that case the break must be non-zero, since Decimal Mod by zero throws.
    ''' </summary>
    Private Function CalculateOrderQuantity(ByVal qty As Decimal) As Decimal

      If Me.SupplierUnitOfMeasureId IsNot Nothing AndAlso Me.UnitOfMeasureId = Me.SupplierUnitOfMeasureId Then
        If qty < SupplierUnitOfMeasureMinimumQuantity.Value Then qty = SupplierUnitOfMeasureMinimumQuantity.Value
        If qty Mod SupplierUnitOfMeasureQuantityBreak.Value <> 0 Then
          qty = qty + SupplierUnitOfMeasureQuantityBreak.Value - (qty Mod SupplierUnitOfMeasureQuantityBreak.Value)
        End If
      End If

      ' Always ends on a whole number, so 2.3 without a supplier unit becomes 3.
      Return Math.Ceiling(qty)

    End Function

    ''' <summary>
    ''' Takes a percentage of a value, never going below the forced quantity, then applies order
    ''' rounding. A value of 10 at 25% is 2.5; with a forced quantity of 4 the result is 4.
    ''' </summary>
    Private Function GetQuantityPercentageOfValue(value As Decimal, ProgressPercentage As Decimal) As Decimal

      Dim Result = (value * ProgressPercentage) / 100D
      If Result < QuantityForceOrder Then Result = QuantityForceOrder

      Return CalculateOrderQuantity(If(Result < QuantityForceOrder, QuantityForceOrder, Result))

    End Function

    Public Sub SetQuantityPercentageOfSuggested(ProgressPercentage As Decimal)
      ' Assigning through the property runs the quantity rules: selection sync, supplier break and
      ' minimum check, then re-pricing.
      QuantityToOrder = GetQuantityPercentageOfValue(QuantitySuggestOrder, ProgressPercentage)
    End Sub

    Public Sub SetQuantityPercentageOfMaximum(ProgressPercentage As Decimal)
      ' With no maximum level the base value is 0, so the result is just the forced quantity after
      ' rounding.
      QuantityToOrder = GetQuantityPercentageOfValue(If(MaximumLevel.HasValue, MaximumLevel.Value, 0D), ProgressPercentage)
    End Sub

    ''' <summary>
    ''' Acts only on a line without a header parent. It re-reads the product's record for the given
    ''' supplier, resets all supplier fields, adopts the supplier's unit and re-prices through
    ''' LoadProperty, which fires no rules.
    ''' </summary>
    Friend Sub RecalculateSupplier(root As PurchaseOrderSuggest, header As PurchaseOrderHeaderSuggest)

      If HeaderParent Is Nothing Then
        Dim SupplierProductData = ProductDetails.ProductSuppliers.FirstOrDefault(Function(obj As ProductSupplierDetailInfo) obj.Supplier.Id = header.SupplierId)

        ' Cleared so the next UpdateProductPrice run looks up special prices again for this
        ' supplier.
        _HasSpecialPrices = Nothing

        _SupplierProductCode = ""
        _SupplierUnitOfMeasureId = Nothing
        _SupplierUnitOfMeasureFactor = Nothing
        _SupplierUnitOfMeasureQuantityBreak = Nothing
        _SupplierUnitOfMeasureMinimumQuantity = Nothing

        If SupplierProductData IsNot Nothing Then
          _SupplierProductCode = SupplierProductData.Code
          If SupplierProductData.UnitOfMeasure.IsValid Then
            _SupplierUnitOfMeasureId = SupplierProductData.UnitOfMeasure.Id
          End If
          ' The factor is looked up from the record's unit id even when IsValid rejected that
          ' unit.
          _SupplierUnitOfMeasureFactor = ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(SupplierProductData.UnitOfMeasure.Id)
          _SupplierUnitOfMeasureQuantityBreak = SupplierProductData.UnitOfMeasureQuantityBreak
          _SupplierUnitOfMeasureMinimumQuantity = SupplierProductData.UnitOfMeasureMinimumQuantity

          If _SupplierUnitOfMeasureId IsNot Nothing Then
            ' Set through the property so ValidateUOM refreshes _UnitOfMeasureFactor before the
            ' price lookups below use it. UpdateProductPrice returns early here because a line
            ' without a parent has no root.
            UnitOfMeasureId = SupplierUnitOfMeasureId.Value
          End If
        End If


        If ProductDetails.IsValid Then

          ' An empty line is priced for one base unit instead of zero.
          Dim priceInfo = ProductDetails.GetPurchasePrice(header.SupplierDetails,
                                                          root.TransactionDate,
                                                          If(BaseQuantityToOrder = 0, 1D, BaseQuantityToOrder),
                                                          UnitOfMeasureId,
                                                          UnitOfMeasureFactor,
                                                          root.Defaults.IC.PurchasePricePrecision,
                                                          header.SupplierDetails.Group.Currency.SellRate,
                                                          GetDefaultTaxCode(root, header),
                                                          False,
                                                          LocationId)

          ' The returned price is per base unit; multiplying by the factor gives the cost of one
          ' current unit.
          LoadProperty(UnitCostExclusiveProperty, priceInfo.ExclusiveUnitPrice * UnitOfMeasureFactor)
          ' Halves round away from zero, as in the CostExclusive setter and the cost rule.
          LoadProperty(CostExclusiveProperty, Math.Round(UnitCostExclusive * QuantityToOrder, header.SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))

          ' A second lookup at the suggested base quantity supplies the cost that SuggestedCost
          ' uses.
          priceInfo = ProductDetails.GetPurchasePrice(header.SupplierDetails,
                                                          root.TransactionDate,
                                                          If(BaseQuantitySuggestOrder = 0, 1D, BaseQuantitySuggestOrder),
                                                          UnitOfMeasureId,
                                                          UnitOfMeasureFactor,
                                                          root.Defaults.IC.PurchasePricePrecision,
                                                          header.SupplierDetails.Group.Currency.SellRate,
                                                          GetDefaultTaxCode(root, header),
                                                          False,
                                                          LocationId)

          baseSuggestedUnitOfMeasureCost = priceInfo.ExclusiveUnitPrice

        Else

          ' Without valid product details, the line falls back to the cost fetched with the row.
          LoadProperty(UnitCostExclusiveProperty, baseUnitOfMeasureCost * UnitOfMeasureFactor)
          LoadProperty(CostExclusiveProperty, Math.Round(UnitCostExclusive * QuantityToOrder, header.SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))

        End If
      End If


    End Sub

    Friend Sub RecalculateTopUp()
      ' Gives this line an id above every fetched or previously issued one.
      _maxId += 1
      _Id = _maxId
    End Sub

#End Region

#End Region

#Region " Business Rules "

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' Priorities run the quantity rules in order: sync Selected, then check supplier break and
      ' minimum, then re-price.
      Me.ValidationRules.AddRule(Of PurchaseOrderLineSuggest)(AddressOf ValidateQuantityToOrder, QuantityToOrderProperty, 0)
      Me.ValidationRules.AddRule(Of PurchaseOrderLineSuggest)(AddressOf ValidateSupplierOrderQuantity, QuantityToOrderProperty, 1)
      Me.ValidationRules.AddRule(Of PurchaseOrderLineSuggest)(AddressOf UpdateProductPrice, QuantityToOrderProperty, 2)

      Me.ValidationRules.AddRule(Of PurchaseOrderLineSuggest)(AddressOf SelectedChanged, SelectedProperty)
      ' A change to Selected also re-runs the QuantityToOrder rules.
      Me.ValidationRules.AddDependentProperty(SelectedProperty, QuantityToOrderProperty)

      Me.ValidationRules.AddRule(Of PurchaseOrderLineSuggest)(AddressOf ValidateUOM, UnitOfMeasureIdProperty, 0)
      ' This rule needs to occur after ValidateUOM this way we have the new changed unit of measure factor to calculate the cost
      Me.ValidationRules.AddRule(Of PurchaseOrderLineSuggest)(AddressOf UpdateProductPrice, UnitOfMeasureIdProperty, 1)

      ' Editing either cost recomputes the other through CalculateCostValues.
      Me.ValidationRules.AddRule(Of PurchaseOrderLineSuggest)(AddressOf CalculateCostValues, UnitCostExclusiveProperty)
      Me.ValidationRules.AddRule(Of PurchaseOrderLineSuggest)(AddressOf CalculateCostValues, CostExclusiveProperty)

    End Sub

    ''' <summary>
    ''' Reacts only to a real property change. Selecting a zero-quantity line fills in the suggested
    ''' quantity, and deselecting clears the quantity. LoadProperty avoids re-entering the quantity
    ''' rules.
    ''' </summary>
    Private Shared Function SelectedChanged(target As PurchaseOrderLineSuggest, e As RuleArgs) As Boolean
      If target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True

      If target.QuantityToOrder = 0 AndAlso target.Selected Then
        target.LoadProperty(QuantityToOrderProperty, Math.Round(target.QuantitySuggestOrder, 4, MidpointRounding.AwayFromZero))
      ElseIf target.QuantityToOrder > 0 And Not target.Selected Then
        target.LoadProperty(QuantityToOrderProperty, 0D)
      End If

      Return True
    End Function

    ''' <summary>
    ''' Mirror of SelectedChanged. Together they keep Selected true exactly when QuantityToOrder is
    ''' above zero after a user edit.
    ''' </summary>
    Private Shared Function ValidateQuantityToOrder(target As PurchaseOrderLineSuggest, e As RuleArgs) As Boolean

      If target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True

      If target.QuantityToOrder = 0 AndAlso target.Selected Then
        target.LoadProperty(SelectedProperty, False)
      ElseIf target.QuantityToOrder > 0 And Not target.Selected Then
        target.LoadProperty(SelectedProperty, True)
      End If

      Return True

    End Function


    ''' <summary>
    ''' Runs the common unit rule, then refreshes the factor even if the unit failed. It then
    ''' requires a unit the product can be bought in and, when the supplier has a unit, that exact
    ''' unit. A later failure's message replaces an earlier one.
    ''' </summary>
    Private Shared Function ValidateUOM(target As PurchaseOrderLineSuggest, e As RuleArgs) As Boolean

      If target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True

      Dim ret = Calvefen.Vision.Platform.Validation.CommonRules.ValidUnitOfMeasure(target, e)
      target._UnitOfMeasureFactor = target.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(target.UnitOfMeasureId)

      If ret AndAlso Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj As ProductUnitOfMeasureDetailInfo) obj.Id = target.UnitOfMeasureId AndAlso obj.CanBuy) Then
        e.Description = "A valid unit of measure that can be bought must be selected"
        ret = False
      End If

      If target.SupplierUnitOfMeasureId IsNot Nothing Then
        If target.SupplierUnitOfMeasureId.Value <> target.UnitOfMeasureId Then
          e.Description = String.Format("This supplier only allows the {0} unit of measure",
                                        DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(target.SupplierUnitOfMeasureId.Value).Code)
          ret = False
        End If
      End If

      Return ret

    End Function

    Private Shared Function UpdateProductPrice(target As PurchaseOrderLineSuggest, e As RuleArgs) As Boolean

      ' A detached line has no transaction date or supplier, so re-pricing is skipped.
      If target.RuleState <> ValidationRuleState.PropertyHasChanged OrElse target.RootParent Is Nothing Then Return True

      If target.HasSpecialPrices Is Nothing Then
        target._HasSpecialPrices = target.ProductDetails.HasSupplierSpecialPrices(target.RootParent.TransactionDate)
      End If


      ' With special prices the price is looked up at the current base quantity; if product
      ' details are invalid, the unit cost is left unchanged. Without special prices, the fetched
      ' base cost times the factor is used.
      If target.HasSpecialPrices Then
        If target.ProductDetails.IsValid Then

          Dim priceInfo = target.ProductDetails.GetPurchasePrice(target.HeaderParent.SupplierDetails,
                                                                 target.RootParent.TransactionDate,
                                                                 target.BaseQuantityToOrder,
                                                                 target.UnitOfMeasureId,
                                                                 target.UnitOfMeasureFactor,
                                                                 target.RootParent.Defaults.IC.PurchasePricePrecision,
                                                                 target.HeaderParent.SupplierDetails.Group.Currency.SellRate,
                                                                 target.GetDefaultTaxCode(target.RootParent, target.HeaderParent),
                                                                 False,
                                                                 target.LocationId)

          target.LoadProperty(UnitCostExclusiveProperty, priceInfo.ExclusiveUnitPrice * target.UnitOfMeasureFactor)

        End If
      Else
          target.LoadProperty(UnitCostExclusiveProperty, target.baseUnitOfMeasureCost * target.UnitOfMeasureFactor)
      End If

      ' LoadProperty fires no rules, so this explicitly runs CalculateCostValues to bring
      ' CostExclusive in line with the new unit cost.
      target.CheckRules(UnitCostExclusiveProperty)

      Return True

    End Function

    ''' <summary>
    ''' A new unit cost gives line cost = quantity × unit cost, rounded to currency decimals. A new
    ''' line cost gives unit cost = line cost / quantity, e.g. 10 over 4 is 2.5. LoadProperty keeps
    ''' the two rules from triggering each other.
    ''' </summary>
    Private Shared Function CalculateCostValues(target As PurchaseOrderLineSuggest, e As RuleArgs) As Boolean

      If target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True

      ' Added this rule since we want at some point in time this code to not be dependent on a specific object
      ' instance
      If target.HeaderParent.SupplierDetails IsNot Nothing Then
        If e.PropertyName = UnitCostExclusiveProperty.Name Then
          target.LoadProperty(CostExclusiveProperty, Math.Round(target.QuantityToOrder * target.UnitCostExclusive, target.HeaderParent.SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
        ElseIf e.PropertyName = CostExclusiveProperty.Name Then

          ' With nothing ordered, the entered amount is taken as the unit cost and the line cost
          ' is reset to zero.
          If target.QuantityToOrder = 0 Then
            target.LoadProperty(UnitCostExclusiveProperty, target.CostExclusive)
            target.LoadProperty(CostExclusiveProperty, 0D)
          Else
            target.LoadProperty(UnitCostExclusiveProperty, target.CostExclusive.SafeDivide(target.QuantityToOrder))
          End If

        End If
      End If

      Return True

    End Function


    ''' <summary>
    ''' Zero quantities pass. Otherwise the quantity must be a multiple of the supplier break (7
    ''' against a break of 6 fails) and at least the supplier minimum. The check applies whatever
    ''' unit is selected.
    ''' </summary>
    Private Shared Function ValidateSupplierOrderQuantity(target As PurchaseOrderLineSuggest, e As RuleArgs) As Boolean

      If target.RuleState <> ValidationRuleState.PropertyHasChanged OrElse target.QuantityToOrder <= 0 Then Return True

      If target.SupplierUnitOfMeasureQuantityBreak IsNot Nothing AndAlso target.QuantityToOrder Mod target.SupplierUnitOfMeasureQuantityBreak <> 0 Then
        e.Description = "Quantity ordered does not meet quantity break value"
        Return False
      End If

      If target.SupplierUnitOfMeasureMinimumQuantity IsNot Nothing AndAlso target.QuantityToOrder < target.SupplierUnitOfMeasureMinimumQuantity Then
        e.Description = "Quantity ordered does not meet minimum quantity required to be purchased"
        Return False
      End If

      Return True

    End Function

#End Region

#Region " Framework "

#Region " Properties "

    ''' <summary>
    ''' Only these values are managed by the field manager and can carry rules; all other state
    ''' lives in plain fields.
    ''' </summary>
    Private Shared ReadOnly UnitOfMeasureIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasureId)
    Private Shared ReadOnly QuantityToOrderProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityToOrder)
    Private Shared ReadOnly UnitCostExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCostExclusive)
    Private Shared ReadOnly CostExclusiveProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.CostExclusive)
    Private Shared ReadOnly SelectedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Selected)
    Private Shared ReadOnly OrderHistoryLinesProperty As PropertyInfo(Of PurchaseOrderLineSuggestDetailInfoList) = RegisterProperty(Of PurchaseOrderLineSuggestDetailInfoList)(Function(c) c.OrderHistoryLines)

#End Region

#Region " Constructor "

    Private Sub New()
      ' Must use factory methods to create objects

      ' Disables IEditableObject as we have a rely on the Cancel Edit
      ' for the item template control.
      DisableIEditableObject = True
    End Sub

#End Region

#Region " Data Access "

    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As PurchaseOrderLineSuggest
      ' Builds one line from the reader's current row through CSLA's child fetch, which calls
      ' Child_Fetch.
      Return DataPortal.FetchChild(Of PurchaseOrderLineSuggest)(dr)
    End Function

#Region " Fetch "

    Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader)

      With edr
        _Id = .GetInteger("Id")
        ' Keeps the shared counter at or above every fetched id, so RecalculateTopUp never reuses
        ' one.
        If Me.Id > _maxId Then _maxId = Me.Id
        _ProductId = .GetInteger("ProductId")
        _ProductCode = .GetString("ProductCode")
        _ProductDescription = .GetString("ProductDescription")
        _ProductGroupCode = .GetString("GroupCode")
        _ProductGroupDescription = .GetString("GroupDescription")
        _ProductSortCodeCode = .GetString("SortCodeCode")
        _ProductSortCodeDescription = .GetString("SortCodeDescription")
        LoadProperty(UnitOfMeasureIdProperty, .GetInteger("UnitOfMeasureId"))
        _UnitOfMeasureFactor = .GetDecimal("UnitOfMeasureFactor")
        _Priority = .GetBoolean("HasPriorityOrder")
        _StockReplenishmentOption = .GetString("StockReplenishmentOption")
        ' Read as a plain Boolean, so after a fetch the lazy lookup in UpdateProductPrice runs
        ' only once RecalculateSupplier has cleared it.
        _HasSpecialPrices = .GetBoolean("HasSpecialPrices")
        _SupplierProductCode = .GetString("SupplierProductCode")
        _SupplierUnitOfMeasureId = .GetNullableInteger("SupplierUnitOfMeasureId")
        _SupplierUnitOfMeasureFactor = .GetNullableDecimal("SupplierUnitOfMeasureFactor")
        _SupplierUnitOfMeasureQuantityBreak = .GetNullableDecimal("SupplierUnitOfMeasureQuantity")
        _SupplierUnitOfMeasureMinimumQuantity = .GetNullableDecimal("SupplierUnitOfMeasureMinimumQuantity")
        _LocationId = .GetInteger("LocationId")
        _LocationCode = .GetString("LocationCode")
        _LocationDescription = .GetString("LocationDescription")
        _DaysToDeliver = .GetInteger("DaysToDeliver")

        _BaseReOrderLevel = .GetDecimal("ReorderLevel")
        ' A negative stored maximum means no maximum and becomes Nothing.
        _BaseMaximumLevel = If(.GetDecimal("MaximumLevel") >= 0, .GetNullableDecimal("MaximumLevel"), CType(Nothing, Decimal?))


        _BaseQuantityOnHand = .GetDecimal("QuantityOnHand")
        _BaseQuantityCustomerOrder = .GetDecimal("CustomerOrders")
        _BaseQuantitySupplierOrder = .GetDecimal("SupplierOrders")
        _BaseQuantitySalesHistory = .GetDecimal("SalesHistory")
        _BaseQuantityMovementHistory = .GetDecimal("MovementHistory")
        _BaseQuantityForceOrder = .GetDecimal("ForceReorder")
        _BaseQuantitySuggestOrder = .GetDecimal("SuggestOrder")
        _StockPerMonth = .GetDecimal("StockPerMonth")
        _StockFactor = .GetDecimal("StockFactor")

        ' Costs are converted with the supplier's sell rate and rounded to 4 decimals before any
        ' unit conversion.
        baseUnitOfMeasureCost = Math.Round(.GetDecimal("UnitPrice") * .GetDecimal("SupplierSellRate"), 4, MidpointRounding.AwayFromZero)
        baseSuggestedUnitOfMeasureCost = Math.Round(.GetDecimal("SuggestedUnitPrice") * .GetDecimal("SupplierSellRate"), 4, MidpointRounding.AwayFromZero)

        ' A stored state restores the saved quantity and unit cost. The line counts as selected
        ' only for a non-zero quantity, and line cost is recomputed at 2 decimals.
        If .GetBoolean("Selected") Then
          LoadProperty(QuantityToOrderProperty, .GetDecimal("QuantityToOrder"))
          LoadProperty(SelectedProperty, QuantityToOrder <> 0D)
          LoadProperty(UnitCostExclusiveProperty, Math.Round(.GetDecimal("UnitCostExclusive"), 4, MidpointRounding.AwayFromZero))
          LoadProperty(CostExclusiveProperty, Math.Round(QuantityToOrder * UnitCostExclusive, 2, MidpointRounding.AwayFromZero))
          ' Marked dirty so a later save writes the restored state back.
          If Selected Then Me.MarkDirty()
        Else
          ' Without stored state, quantity stays zero and the unit cost comes from the base cost
          ' times the factor.
          LoadProperty(UnitCostExclusiveProperty, Math.Round(baseUnitOfMeasureCost * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
        End If

      End With


    End Sub

#End Region

#Region " Insert "

    Private Shadows Sub Child_Insert()
      ' Insert and update take the same path, so new and existing lines are stored identically.
      DoInsertUpdate()
    End Sub

#End Region

#Region " Update "

    Private Shadows Sub Child_Update()
      DoInsertUpdate()
    End Sub

    Private Sub DoInsertUpdate()

      ' Only selected lines under a header with a positive supplier id are written. Unselected
      ' lines cause no database work.
      If Me.Selected AndAlso HeaderParent.SupplierId > 0 Then
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
          Using cmd = ctx.Connection.CreateCommand()
            With cmd
              .CommandType = CommandType.StoredProcedure
              .CommandText = "[cr].[addPurchaseOrderSuggestState]"
              .Parameters.AddWithValue("@SupplierId", HeaderParent.SupplierId)
              .Parameters.AddWithValue("@ProductId", Me.ProductId)
              .Parameters.AddWithValue("@LocationId", Me.LocationId)
              .Parameters.AddWithValue("@UnitOfMeasureId", Me.UnitOfMeasureId)
              ' Each state row is recorded against the current user along with the supplier,
              ' product, location and unit.
              .Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
              .Parameters.AddWithValue("@UnitCostExclusive", Me.UnitCostExclusive)
              .Parameters.AddWithValue("@QuantityToOrder", Me.QuantityToOrder)
              .ExecuteNonQuery()
            End With
          End Using
        End Using
      End If

    End Sub

#End Region

#Region " DeleteSelf "

    ''' <summary>
    ''' Deleting a line performs no database action.
    ''' </summary>
    Protected Overrides Sub Child_DeleteSelf()

    End Sub

#End Region

#End Region

#End Region

  End Class

End Namespace
