' A job estimate line for a supplier purchase, which can also name a product through Account2.
' Supplier, currency, product and unit-of-measure details are looked up in DetailInfoCache by the
' line's key fields each time they are read. Validation rules registered in AddBusinessRules do
' the work. Changing the supplier resets the tax code and exchange rate. Changing the product
' fills the description, unit of measure and cost category. Changing product, unit, quantity or
' location reprices the unit cost from the product's purchase price. Data-portal child methods set
' the line type to CR and pass fetch, insert, update and delete to the base class.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Interfaces
Imports Calvefen.Vision.Platform.Maintenance
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Creditors
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Inventory.Transaction

Namespace JobCosting.Transaction
  <Serializable()> _
  Public NotInheritable Class CRJobEstimateLine
    Inherits JobEstimateLine
    Implements IProductDetail

#Region " Properties "

    Public ReadOnly Property SupplierDetails As SupplierDetailInfo
      Get
        ' Account holds the supplier key, so changing Account changes every supplier-based value
        ' below, including the currency.
        Return DetailInfoCache.GetCache.GetObject(Of SupplierDetailInfo)(Account)
      End Get
    End Property

    Public Overrides ReadOnly Property CurrencyDetails As CurrencyDetailInfo
      Get
        ' The currency comes from the supplier's group, not from the line. It feeds the
        ' exchange-rate logic in UpdateSupplierRelatedProperties.
        Return SupplierDetails.Group.Currency
      End Get
    End Property

    Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
      Get
        Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Account2)
      End Get
    End Property

    Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
      End Get
    End Property

    Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
      Get
        ' UpdateProductCost multiplies Quantity by this factor to get the priced quantity. It also
        ' scales the returned unit price by it.
        Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
      End Get
    End Property

    Public Overrides ReadOnly Property AllowedBaseCostCategories As IEnumerable(Of Enumerations.BaseCostCategory)
      Get
        ' A line with a product may only use the Materials category. A line without a product
        ' keeps the base class's allowed set.
        If Account2 <> 0 Then
          Return New List(Of Enumerations.BaseCostCategory) From {Enumerations.BaseCostCategory.Materials}
        Else
          Return MyBase.AllowedBaseCostCategories
        End If
      End Get
    End Property

#End Region

#Region "Constructors and Factory Methods"

    Protected Sub New()
      MyBase.New()
    End Sub

    Protected Friend Shared Function NewObject() As CRJobEstimateLine
      Return DataPortal.CreateChild(Of CRJobEstimateLine)()
    End Function

    ''' <summary>
    ''' A null source gives a blank new line instead of one copied from a source line.
    ''' </summary>
    Protected Friend Shared Function GetObject(source As IJobTransactionLine) As CRJobEstimateLine
      If source Is Nothing Then
        Return NewObject()
      End If
      Return DataPortal.CreateChild(Of CRJobEstimateLine)(source)
    End Function

    Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CRJobEstimateLine
      Return DataPortal.FetchChild(Of CRJobEstimateLine)(edr, JobLineType.CR)
    End Function

#End Region

#Region "Transaction Rules"

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      ' When lines cannot be modified, every property is read-only, whatever the checks below say.
      If Not CanModifyLines() Then Return False

      If propertyName.Equals(_UnitChargeProperty.Name) OrElse _
         propertyName.Equals(_UnitCostProperty.Name) OrElse _
         propertyName.Equals(_TaxCodeProperty.Name) OrElse _
         propertyName.Equals(_TaxProperty.Name) Then
        Return True
      ElseIf propertyName.Equals(_Account2Property.Name) Then
        Return True
      ElseIf propertyName.Equals(_UnitOfMeasureProperty.Name) Then
        ' The unit of measure is editable only once a product is chosen, because valid units come
        ' from that product's unit list.
        Return Account2 <> 0
      End If
      Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' Rules on the same property run in priority order. For Account2, ValidateProduct (0) runs
      ' before the product fields are filled (1) and before repricing (2).
      ValidationRules.AddRule(Of CRJobEstimateLine)(AddressOf UpdateSupplierRelatedProperties, _AccountProperty, 0)

      ValidationRules.AddRule(Of CRJobEstimateLine)(AddressOf ValidateProduct, _Account2Property, 0)
      ValidationRules.AddRule(Of CRJobEstimateLine)(AddressOf UpdateProductRelatedProperties, _Account2Property, 1)
      ValidationRules.AddRule(Of CRJobEstimateLine)(AddressOf UpdateProductCost, _Account2Property, 2)
      ValidationRules.AddRule(Of CRJobEstimateLine)(AddressOf UpdateProductCost, _UnitOfMeasureProperty, 2)
      ValidationRules.AddRule(Of CRJobEstimateLine)(AddressOf UpdateProductCost, _QuantityProperty, 3)
      ValidationRules.AddRule(Of CRJobEstimateLine)(AddressOf UpdateProductCost, _LocationProperty, 3)

      ' For UnitOfMeasure, validation runs at 1, repricing at 2 and the cost-category rule at 3.
      ValidationRules.AddRule(Of CRJobEstimateLine)(AddressOf ValidateUnitOfMeasure, _UnitOfMeasureProperty, 1)


      ValidationRules.AddRule(Of CRJobEstimateLine)(AddressOf JobLine(Of JobEstimateLine).CostCategoryChanged, _UnitOfMeasureProperty, 3)

      ValidationRules.AddRule(Of CRJobEstimateLine)(AddressOf CommonRules.ValidSupplier, _AccountProperty)

      ' A product change re-runs the rules on location, quantity, unit and cost category. This
      ' includes UpdateProductCost on quantity and location.
      ValidationRules.AddDependentProperty(_Account2Property, _LocationProperty)
      ValidationRules.AddDependentProperty(_Account2Property, _QuantityProperty)
      ValidationRules.AddDependentProperty(_Account2Property, _UnitOfMeasureProperty)
      ValidationRules.AddDependentProperty(_Account2Property, _CostCategoryProperty)

      ValidationRules.AddDependentProperty(_LocationProperty, _QuantityProperty)

      ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityProperty)

    End Sub

    Public Shared Function UpdateSupplierRelatedProperties(target As CRJobEstimateLine, e As Csla.Validation.RuleArgs) As Boolean
      ' On fetch, an unprocessed line in a foreign currency with an unfixed rate takes the current
      ' sell rate when it differs from the stored one. Base-currency and fixed-rate lines keep
      ' their saved rate.
      If (target.RuleState = Validation.ValidationRuleState.OnFetch) _
        AndAlso Not target.ParentProcessed _
        AndAlso Not target.CurrencyDetails.IsBaseCurrency _
        AndAlso Not target.ExchangeRateIsFixed _
        AndAlso target.CurrencyDetails.SellRate <> target.ExchangeRate Then
        target.LoadProperty(_ExchangeRateProperty, target.CurrencyDetails.SellRate)
        target.CheckRules(_ExchangeRateProperty)
      End If

      ' The defaulting below needs the Normal rule state and a root parent, because the tax-code
      ' defaults are read from RootParent.Defaults.
      If target.RuleState <> Validation.ValidationRuleState.Normal OrElse target.RootParent Is Nothing Then Return True

      ' This acts only when the supplier field is dirty, so re-running the rules does not
      ' overwrite a tax code the user picked.
      If target.FieldManager.IsFieldDirty(_AccountProperty) Then
        ' A taxable supplier uses its own tax code if that code is valid, otherwise the root's
        ' taxable default. Import and non-taxable suppliers use the matching root defaults. Any
        ' other status leaves TaxCode unchanged.
        Select Case target.SupplierDetails.TaxStatus
          Case SupplierTaxStatus.Taxable
            If target.SupplierDetails.TaxCode.IsValid Then
              target.TaxCode = target.SupplierDetails.TaxCode.Id
            Else
              target.TaxCode = target.RootParent.Defaults.CR.TaxableTaxCode
            End If
          Case SupplierTaxStatus.Import
            target.TaxCode = target.RootParent.Defaults.CR.ImportTaxCode
          Case SupplierTaxStatus.NonTaxable
            target.TaxCode = target.RootParent.Defaults.CR.NonTaxableTaxCode
        End Select

        ' A base-currency supplier gets a fixed rate. An unknown currency falls back to rate 1,
        ' unfixed.
        If target.CurrencyDetails.IsValid Then
          target.LoadProperty(_ExchangeRateProperty, target.CurrencyDetails.SellRate)
          target.LoadProperty(_ExchangeRateIsFixedProperty, target.CurrencyDetails.IsBaseCurrency)
        Else
          target.LoadProperty(_ExchangeRateProperty, 1D)
          target.LoadProperty(_ExchangeRateIsFixedProperty, False)
        End If
        ' LoadProperty does not run rules, so the exchange-rate rules are run here explicitly.
        target.CheckRules(_ExchangeRateProperty)
      End If

      Return True
    End Function

    Public Shared Function UpdateProductRelatedProperties(target As CRJobEstimateLine, e As Csla.Validation.RuleArgs) As Boolean
      If target.RuleState <> Validation.ValidationRuleState.Normal Then Return True

      If target.FieldManager.IsFieldDirty(_Account2Property) Then
        target.Description = target.ProductDetails.Description
        ' A purchasable base unit is preferred, then the last purchasable unit. With neither, the
        ' unit becomes 0, which ValidateUnitOfMeasure then rejects for a product line.
        Dim newUom = target.ProductDetails.ProductUnitOfMeasures.FirstOrDefault(Function(obj) obj.CanBuy AndAlso obj.Base)
        If newUom Is Nothing Then
          newUom = target.ProductDetails.ProductUnitOfMeasures.LastOrDefault(Function(obj) obj.CanBuy)
        End If
        target.LoadProperty(_UnitOfMeasureProperty, If(newUom Is Nothing, 0, newUom.Id))
        ' The unit was loaded without rules, so this runs its validation, repricing and
        ' cost-category rules.
        target.CheckRules(_UnitOfMeasureProperty)

        target.SetDefaultCostCategory()
      End If

      Return True
    End Function

    Private Shared Function ValidateProduct(target As CRJobEstimateLine, e As Csla.Validation.RuleArgs) As Boolean
      ' An empty product (Id 0) passes. Otherwise it must pass the purchase and job product checks
      ' and must not require tracking.
      If target.ProductDetails.Id = 0 Then Return True
      If Not CommonRules.ValidPurchaseProduct(target, e) Then Return False
      If Not CommonRules.ValidJobProduct(target, e) Then Return False
      If target.ProductDetails.AllowTrackingOnStockIn OrElse target.ProductDetails.AllowTrackingOnStockOut Then
        e.Description = "Products that require tracking are not currently supported"
        Return False
      End If
      Return True
    End Function

    Private Shared Function ValidateUnitOfMeasure(target As CRJobEstimateLine, e As Csla.Validation.RuleArgs) As Boolean
      If target.Account2 = 0 Then Return True
      Dim result = CommonRules.ValidUnitOfMeasure(target, e)
      ' The unit must be a purchasable unit of this product. The common rule's result is returned
      ' only when this check passes.
      If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure AndAlso obj.CanBuy) Then
        e.Description = "A valid unit of measure that can be purchased by the product must be selected"
        Return False
      End If
      Return result
    End Function

    Public Shared Function UpdateProductCost(target As CRJobEstimateLine, e As Csla.Validation.RuleArgs) As Boolean
      If target.RuleState <> Validation.ValidationRuleState.Normal OrElse target.Account2 = 0 Then Return True

      ' Repricing happens only for a line in a list, and only when the root is not processed or
      ' the product field is dirty. A processed estimate therefore keeps its cost unless the
      ' product itself changes.
      If If(target.Parent IsNot Nothing AndAlso target.Account2 <> 0, Not DirectCast(target.RootParent, IProcessable)?.IsProcessed OrElse target.FieldManager.IsFieldDirty(_Account2Property), False) Then
        Dim PriceInfo As Calvefen.Vision.Platform.Core.Transaction.PricingEngine.PriceInfo

        ' Pricing uses the absolute quantity times the factor, so Quantity -3 with factor 12
        ' prices 36. It also passes the supplier, the root's transaction date, the exchange rate,
        ' the tax code and the location.
        PriceInfo = target.ProductDetails.GetPurchasePrice(target.SupplierDetails, DirectCast(target.Parent, JobEstimateLineList).RootParent.TransactionDate, Math.Abs(target.Quantity * target.UnitOfMeasureFactor), target.UnitOfMeasure, target.UnitOfMeasureFactor, 4, target.ExchangeRate, target.TaxCode, False, target.Location)

        ' UnitCost is the tax-exclusive unit price scaled by the factor. For example, 0.50 × 12
        ' gives 6.00.
        target.UnitCost = PriceInfo.ExclusiveUnitPrice * target.UnitOfMeasureFactor

      End If

      Return True
    End Function

#End Region

#Region "Data Access"

#Region "Create"

    Private Sub Child_Create()
      ' The CR type is loaded before the base class's create runs.
      LoadProperty(_AccountTypeProperty, JobLineType.CR)
      MyBase.Child_Create()
    End Sub

    Private Sub Child_Create(source As IJobTransactionLine)
      ' The parameterless create runs first so the type is set before the base class copies from
      ' source.
      Child_Create()
      MyBase.Child_Create(source)
    End Sub

#End Region

#Region "Fetch"

    Private Sub Child_Fetch(edr As ExtendedSafeDataReader, AccountType As JobLineType)
      ' AccountType is the CR value passed in by GetObject.
      OnFetch(edr, AccountType)
    End Sub

#End Region

#Region "Insert"

    Private Sub Child_Insert(parent As JobEstimate)
      OnInsertUpdate(parent)
    End Sub

#End Region

#Region "Update"

    Private Sub Child_Update(parent As JobEstimate)
      OnInsertUpdate(parent)
    End Sub

#End Region

#Region "Delete"

    Private Sub Child_DeleteSelf(parent As JobEstimate)
      OnDeleteSelf(parent)
    End Sub

#End Region

#End Region

  End Class
End Namespace
