' A sales template line for a stocked product, built on SalesTemplateLine and exposed through
' IProductDetail. When the line's product (Account) changes, a rule fills in the description, a
' sellable location, a sellable unit of measure and a tax code. Validation rules then check the
' product, location and unit. A pricing rule recomputes the unit charge from the product's sales
' price whenever the account, quantity or unit changes. Product, location and unit details are
' read from DetailInfoCache by the line's ids. Creation, fetch and persistence go through the CSLA
' child data portal, with the line type fixed to IC and the rest passed to the base class.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors

  <Serializable()> _
  Public NotInheritable Class ICSalesTemplateLine

    Inherits SalesTemplateLine
    Implements Inventory.Transaction.IProductDetail

#Region " Property Info "

    ''' <summary>
    ''' IsValidProduct loads this field with the fetched product, but the ProductDetails property
    ''' below reads DetailInfoCache instead of this field.
    ''' </summary>
    Private Shared ReadOnly _ProductDetailsProperty As PropertyInfo(Of Inventory.ProductDetailInfo) = _
    RegisterProperty(Of Inventory.ProductDetailInfo)(GetType(ICSalesTemplateLine), New PropertyInfo(Of Inventory.ProductDetailInfo)("ProductDetails"))

    Private Shared ReadOnly _LocationDetailsProperty As PropertyInfo(Of Inventory.LocationDetailInfo) = _
    RegisterProperty(Of Inventory.LocationDetailInfo)(GetType(ICSalesTemplateLine), New PropertyInfo(Of Inventory.LocationDetailInfo)("LocationDetails"))

    Private Shared ReadOnly _UnitOfMeasureDetailsProperty As PropertyInfo(Of Inventory.UnitOfMeasureDetailInfo) = _
    RegisterProperty(Of Inventory.UnitOfMeasureDetailInfo)(GetType(ICSalesTemplateLine), New PropertyInfo(Of Inventory.UnitOfMeasureDetailInfo)("UnitOfMeasureDetails"))

#End Region

#Region " Properties "

    Public ReadOnly Property ProductDetails() As Inventory.ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
      Get
        ' Each read looks the product up in the shared cache by the current Account id, so it
        ' always follows whatever product the line points at.
        Return DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(Me.Account)
      End Get
    End Property

    Public ReadOnly Property LocationDetails() As Inventory.LocationDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of Inventory.LocationDetailInfo)(Me.Location)
      End Get
    End Property

    Public ReadOnly Property UnitOfMeasureDetails() As Inventory.UnitOfMeasureDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of Inventory.UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
      End Get
    End Property

    Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
      Get
        ' The factor for the line's unit comes from the product's own unit list. Pricing
        ' multiplies per-base-unit prices by it: with a factor of 12, a price of 2.50 becomes a
        ' unit charge of 30.
        Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
      End Get
    End Property

    Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
      Get
        ' Negative lines are allowed only for products that do not diminish stock.
        Return (Not Me.ProductDetails.IsDiminishingStock)
      End Get
    End Property

#End Region

#Region "Validation"

    ''' <summary>
    ''' CSLA runs lower priorities first. IsValidProduct and the validity checks use the default
    ''' priority 0, UpdateProductRelatedProperties uses 1, and pricing on Account uses 2. So a
    ''' product change reloads details, then populates unit and tax code, then prices with them. The
    ''' Account-to-Location dependency re-runs the location rules whenever the product changes.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      With ValidationRules
        'Product related rules
        .AddRule(Of ICSalesTemplateLine)(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)
        ' Runs ahead of the priority-1 update rule, so the product details are loaded before that
        ' rule reads them.
        .AddRule(Of ICSalesTemplateLine)(AddressOf IsValidProduct, _AccountProperty)
        .AddRule(Of ICSalesTemplateLine)(AddressOf IsValidLocation, _LocationProperty)

        .AddRule(Of ICSalesTemplateLine)(AddressOf UpdateProductPrice, _AccountProperty, 2)
        ' Quantity and unit changes reprice at priority 1 because, unlike Account, they have no
        ' population step to wait for.
        .AddRule(Of ICSalesTemplateLine)(AddressOf UpdateProductPrice, _QuantityProperty, 1)
        .AddRule(Of ICSalesTemplateLine)(AddressOf UpdateProductPrice, _UnitOfMeasureProperty, 1)

        .AddRule(Of ICSalesTemplateLine)(AddressOf IsValidUoM, _UnitOfMeasureProperty)

        'Dependent Properties
        .AddDependentProperty(_AccountProperty, _LocationProperty)
      End With
    End Sub


    ''' <summary>
    ''' Always returns True: this rule only sets values and never reports a broken rule.
    ''' </summary>
    Private Shared Function UpdateProductRelatedProperties(ByVal target As ICSalesTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

      With target

        'If in a deleted state then leave this rule.
        If .RuleState <> Validation.ValidationRuleState.None Then Return True

        ' Acting only when Account is dirty means re-running rules for other reasons does not
        ' overwrite a user's edits to description, location, unit or tax code.
        If .FieldManager.IsFieldDirty(_AccountProperty) Then

          'Clear any previous loaded charge for the product.
          .UnitChargeExclusive = 0
          ' Both charges are zeroed because UpdateProductPrice keeps the current charge whenever
          ' the price engine returns zero. Without this, the previous product's charge would carry
          ' over to the new product.
          .UnitChargeInclusive = 0

          'Load up the template line with the product code
          .Description() = .ProductDetails.Description

          'Get a product location to work with
          Dim pld As Inventory.ProductLocationDetailInfo = .ProductDetails.ProductLocations.FirstOrDefault(Function(obj) obj.AllowSales)
          ' Takes the first product location that allows sales, or 0 when there is none.
          .Location() = If(pld Is Nothing, 0, pld.Id)

          'Get a product unit of measure to work with
          Dim puomd As Inventory.ProductUnitOfMeasureDetailInfo = .ProductDetails.ProductUnitOfMeasures.FirstOrDefault(Function(obj) (obj.CanSell AndAlso obj.Base))
          ' Prefers a sellable base unit. Failing that, it takes the last sellable unit in the
          ' list, and failing that, 0.
          If puomd Is Nothing Then puomd = .ProductDetails.ProductUnitOfMeasures.LastOrDefault(Function(obj) obj.CanSell)
          .UnitOfMeasure = If(puomd Is Nothing, 0, puomd.Id)

          ' For taxable customers the tax code is chosen in this order: the customer's own code,
          ' the code on the customer's price scale, the product's sales tax code, then the system
          ' taxable default. Non-taxable and export customers get the system default for their
          ' status. Any other status leaves TaxCode as it was.
          Select Case .CustomerDetails.TaxStatus
            Case CustomerTaxStatus.Taxable
              If .CustomerDetails.TaxCode.Id <> 0 Then
                'User override tax code.
                .TaxCode = .CustomerDetails.TaxCode.Id
              Else
                ' The price scale is matched by comparing the price entry Id with the customer's
                ' PriceScale.
                Dim temp As Inventory.ProductPriceDetailInfo = .ProductDetails.ProductPrices.FirstOrDefault(Function(o As Inventory.ProductPriceDetailInfo) o.Id = .CustomerDetails.PriceScale)

                If (temp Is Nothing = False AndAlso temp.TaxCode <> 0) Then
                  'Grab the tax code from the current price scale
                  .TaxCode = .ProductDetails.ProductPrices.First(Function(o As Inventory.ProductPriceDetailInfo) o.Id = .CustomerDetails.PriceScale).TaxCode
                ElseIf .ProductDetails.SalesTaxCodeId <> 0 Then
                  'product override tax code
                  .TaxCode = .ProductDetails.SalesTaxCodeId
                Else
                  'System Default tax code
                  .TaxCode = CType(.Parent, SalesTemplateLineList).RootParent.Defaults.DR.TaxableTaxCode
                End If
              End If
            Case CustomerTaxStatus.NonTaxable
              'System Default tax code
              .TaxCode = CType(.Parent, SalesTemplateLineList).RootParent.Defaults.DR.NonTaxableTaxCode
            Case CustomerTaxStatus.Export
              'System Default tax code
              .TaxCode = CType(.Parent, SalesTemplateLineList).RootParent.Defaults.DR.ExportTaxCode
          End Select

        End If

      End With

      Return True
    End Function

    ''' <summary>
    ''' Fetches the product fresh on every run rather than using the cache, then applies the shared
    ''' product check.
    ''' </summary>
    Private Shared Function IsValidProduct(ByVal target As ICSalesTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean

      'Get hold of the product that this line relates to.
      target.LoadProperty(_ProductDetailsProperty, Inventory.ProductDetailInfo.GetObject(target.Account))

      Return CommonRules.ValidProduct(target, e)
    End Function

    ''' <summary>
    ''' Runs three checks in order: the common location rule, then whether the location belongs to
    ''' the product, then whether it allows sales. The first failure sets the message and stops.
    ''' </summary>
    Private Shared Function IsValidLocation(ByVal target As ICSalesTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      With target

        If Not CommonRules.ValidLocation(target, e) Then Return False

        If Not .ProductDetails.ProductLocations.Any(Function(obj) obj.Id = .Location) Then
          e.Description = "A valid location used by the product must be selected"
          Return False
        End If

        If Not .ProductDetails.ProductLocations.Any(Function(obj) obj.Id = .Location AndAlso obj.AllowSales) Then
          e.Description = "A valid location that can be sold from by the product must be selected"
          Return False
        End If

      End With

      Return True
    End Function

    ''' <summary>
    ''' Public and also called by RefreshCharge with Nothing for e. That works because e is never
    ''' used here.
    ''' </summary>
    Public Shared Function UpdateProductPrice(ByVal target As ICSalesTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      'Do not look to update price if in a deleted state.
      If target.RuleState <> Validation.ValidationRuleState.None Then Return True

      ' A line with no parent has no RootParent to supply the customer, defaults or price mode, so
      ' pricing is skipped.
      If target.Parent Is Nothing Then Return True

      ' The engine is asked for the absolute base quantity: -3 units with a factor of 12 is priced
      ' as 36. Only the charge for the root's entry mode is set. It is the engine's per-unit price
      ' times the factor, or, when the engine returns 0, the existing charge (divided and
      ' re-multiplied by the factor).
      With target

        'Getting details of the price object
        Dim priceDetails As Core.Transaction.PricingEngine.PriceInfo = .ProductDetails.GetSalesPrice(.RootParent.CustomerDetails, _
                                                                                                     UserDefaultManager.GetManager.CM.SystemDate, Math.Abs(.Quantity * .UnitOfMeasureFactor), _
                                                                                                     .RootParent.DiscountPercentage, _
                                                                                                     .RootParent.Defaults.IC.SalesPricePrecision, _
                                                                                                     .RootParent.Defaults.DR.AlwaysUseSpecialPrices, 1D, .TaxCode)

        'Now update the unit charge
        If .RootParent.PriceEntryMode = TransactionPriceMode.Exclusive Then
          'The charge is entered Exclusive of Tax, so return the exclusive and inclusive prices by default
          .UnitChargeExclusive = .UnitOfMeasureFactor * If(priceDetails.ExclusiveUnitPrice = 0, .UnitChargeExclusive / .UnitOfMeasureFactor, priceDetails.ExclusiveUnitPrice)

        Else
          'The charge is entered Inclusive of Tax, so return the exclusive and inclusive prices by default
          .UnitChargeInclusive = .UnitOfMeasureFactor * If(priceDetails.InclusiveUnitPrice = 0, .UnitChargeInclusive / .UnitOfMeasureFactor, priceDetails.InclusiveUnitPrice)
        End If

        ' The engine's discount always replaces the line's discount, even when the price itself
        ' was kept.
        .DiscountPercentage = priceDetails.DiscountPercentage

      End With

      Return True
    End Function

    ''' <summary>
    ''' Same three-step pattern as IsValidLocation, applied to the unit of measure and its CanSell
    ''' flag.
    ''' </summary>
    Private Shared Function IsValidUoM(ByVal target As ICSalesTemplateLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      With target

        If Not CommonRules.ValidUnitOfMeasure(target, e) Then Return False

        If Not .ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = .UnitOfMeasure) Then
          e.Description = "A valid unit of measure used by the product must be selected"
          Return False
        End If

        If Not .ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = .UnitOfMeasure AndAlso obj.CanSell) Then
          e.Description = "A valid unit of measure that can be sold must be selected"
          Return False
        End If

      End With

      Return True
    End Function

#End Region

#Region " Common Code "

    Protected Friend Sub RefreshCharge()
      ' Reprices the line outside the rule engine, for example after the root's customer or price
      ' settings change.
      UpdateProductPrice(Me, Nothing)
    End Sub

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Not public, so instances come only from the factory methods below through the data portal.
    ''' </summary>
    Protected Sub New()
      ' Prevent direct creation
    End Sub

#End Region

#Region "Creation/Fetching"

    Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As ICSalesTemplateLine
      ' The IC line type is passed so the shared base fetch knows which kind of line it is
      ' loading.
      Return DataPortal.FetchChild(Of ICSalesTemplateLine)(New Object() {edr, SalesLineType.IC, currencyDetails})
    End Function

    Protected Friend Shared Function NewObject() As ICSalesTemplateLine
      Return DataPortal.CreateChild(Of ICSalesTemplateLine)()
    End Function

    Protected Friend Shared Function NewObject(ByVal source As SalesTemplateLine) As ICSalesTemplateLine
      Return DataPortal.CreateChild(Of ICSalesTemplateLine)(New Object() {source})
    End Function

    Private Sub Child_Create()
      ' The line type is set before base creation so the base sees an IC line.
      MyBase.LoadProperty(_AccountTypeProperty, SalesLineType.IC)
      MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Copies from another line. The product-specific fields are copied here only when the source
    ''' implements IProductDetail; otherwise only the quantity is copied before the base copy runs.
    ''' </summary>
    Private Sub Child_Create(source As SalesTemplateLine)
      MyBase.LoadProperty(_AccountTypeProperty, SalesLineType.IC)
      MyBase.LoadProperty(_QuantityProperty, source.Quantity)

      'Params
      If TypeOf source Is Inventory.Transaction.IProductDetail Then
        MyBase.LoadProperty(_AccountProperty, source.Account)
        MyBase.LoadProperty(_DescriptionProperty, source.Description)
        MyBase.LoadProperty(_LocationProperty, source.Location)
        MyBase.LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
        MyBase.LoadProperty(_TaxCodeProperty, source.TaxCode)
      End If

      MyBase.Child_Create(source)
    End Sub

    Private Sub Child_Fetch(edr As ExtendedSafeDataReader, AccountType As SalesLineType, currencyDetails As CurrencyDetailInfo)
      MyBase.OnFetch(edr, AccountType, currencyDetails)
    End Sub

    Private Sub Child_Insert(ByVal parent As SalesTemplate)
      ' Insert and update share one base routine, passing the parent template that owns the line.
      MyBase.OnInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(ByVal parent As SalesTemplate)
      MyBase.OnInsertUpdate(parent)
    End Sub

    Private Sub Child_DeleteSelf(ByVal parent As SalesTemplate)
      MyBase.OnDeleteSelf(parent)
    End Sub

#End Region

  End Class

End Namespace
