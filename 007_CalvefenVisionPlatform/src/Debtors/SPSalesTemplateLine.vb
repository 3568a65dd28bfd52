' Represents a structured-product line on a sales template, where Account holds the structured
' product and Account2 the component product whose details drive defaults, pricing and validation.
' Detail objects are looked up from DetailInfoCache by the line's current ids each time they are
' read, so they follow any change to those ids. Changing Account2 first fills in description,
' location, unit of measure and tax code, then reprices; quantity and unit-of-measure changes also
' reprice. Lines are created or fetched through the CSLA child data portal and saved through the
' base class's insert, update and delete helpers.
Imports Csla.Rules
Imports Calvefen.Vision.Platform.Debtors.Enumerations
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Debtors

  <Serializable()>
  Public Class SPSalesTemplateLine
    Inherits SalesTemplateLine
    Implements IStructuredProductDetail, IProductDetail

#Region " Business Properties & Methods "

    Private Shared ReadOnly _StructuredProductDetailsProperty As Csla.PropertyInfo(Of StructuredProductDetailInfo) = RegisterProperty(Of StructuredProductDetailInfo)(GetType(SPSalesTemplateLine), New Csla.PropertyInfo(Of StructuredProductDetailInfo)("StructuredProductDetails"))
    Private Shared ReadOnly _ProductDetailsProperty As Csla.PropertyInfo(Of ProductDetailInfo) = RegisterProperty(Of ProductDetailInfo)(GetType(SPSalesTemplateLine), New Csla.PropertyInfo(Of ProductDetailInfo)("ProductDetails"))
    Private Shared ReadOnly _LocationDetailsProperty As Csla.PropertyInfo(Of LocationDetailInfo) = RegisterProperty(Of LocationDetailInfo)(GetType(SPSalesTemplateLine), New Csla.PropertyInfo(Of LocationDetailInfo)("LocationDetails"))
    Private Shared ReadOnly _UnitOfMeasureDetailsProperty As Csla.PropertyInfo(Of UnitOfMeasureDetailInfo) = RegisterProperty(Of UnitOfMeasureDetailInfo)(GetType(SPSalesTemplateLine), New Csla.PropertyInfo(Of UnitOfMeasureDetailInfo)("UnitOfMeasureDetails"))

    Public ReadOnly Property StructuredProductDetails() As StructuredProductDetailInfo Implements IStructuredProductDetail.StructuredProductDetails
      Get
        Return DetailInfoCache.GetCache.GetObject(Of StructuredProductDetailInfo)(Me.Account)
      End Get
    End Property

    Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
      Get
        Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Me.Account2)
      End Get
    End Property

    Public ReadOnly Property LocationDetails() As LocationDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Me.Location)
      End Get
    End Property

    Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
      End Get
    End Property

    ''' <summary>
    ''' Looks up the line's UnitOfMeasure in the product's unit list to get its factor against the
    ''' base unit; pricing scales per-base-unit prices by this value.
    ''' </summary>
    Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
      Get
        Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
      End Get
    End Property

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' A product that does not diminish stock may be used on negative lines, but a
    ''' stock-diminishing product may not.
    ''' </summary>
    Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
      Get
        Return Not ProductDetails.IsDiminishingStock
      End Get
    End Property

    ''' <summary>
    ''' Account2 stays writable whatever the base class decides, so the product on this line can
    ''' always be changed.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName.Equals(SalesTemplateLine._Account2Property.Name) Then
        Return True
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' Within a property, lower priority numbers run first. For Account2 the default-priority
    ''' ValidProduct check runs first, then defaults are filled at priority 1, then the price is
    ''' recalculated at priority 2, so pricing sees the new unit of measure and tax code.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(AddressOf UpdateProductRelatedProperties, SalesTemplateLine._Account2Property, 1)
      ValidationRules.AddRule(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.ValidProduct, SalesTemplateLine._Account2Property)
      ValidationRules.AddRule(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.ValidStructuredProduct, SalesTemplateLine._AccountProperty)
      ValidationRules.AddRule(AddressOf IsValidLocation, SalesTemplateLine._LocationProperty)

      ValidationRules.AddRule(AddressOf UpdateProductPrice, SalesTemplateLine._Account2Property, 2)
      ValidationRules.AddRule(AddressOf UpdateProductPrice, SalesTemplateLine._QuantityProperty, 1)
      ValidationRules.AddRule(AddressOf UpdateProductPrice, SalesTemplateLine._UnitOfMeasureProperty, 1)
      ValidationRules.AddRule(AddressOf IsValidUoM, SalesTemplateLine._UnitOfMeasureProperty)

      ' Changing Account2 also reruns Location's rules, so the location picked for the new product
      ' is checked against that product.
      ValidationRules.AddDependentProperty(SalesTemplateLine._Account2Property, SalesTemplateLine._LocationProperty)
    End Sub

    ''' <summary>
    ''' Fills defaults only when Account2 is dirty. Charges are zeroed first so the later pricing
    ''' rule starts from nothing.
    ''' </summary>
    Private Shared Function UpdateProductRelatedProperties(target As SPSalesTemplateLine, e As Csla.Validation.RuleArgs) As Boolean
      ' While RuleState is set, this rule does nothing and passes.
      If target.RuleState Then Return True

      If target.FieldManager.IsFieldDirty(SalesTemplateLine._Account2Property) Then
        target.UnitChargeExclusive = Decimal.Zero
        target.UnitChargeInclusive = Decimal.Zero

        target.Description = target.ProductDetails.Description

        ' Location falls back to 0 when the product has no location that allows sales.
        Dim obj As ProductLocationDetailInfo = target.ProductDetails.ProductLocations.FirstOrDefault(Function(o) o.AllowSales)
        target.Location = If(obj Is Nothing, 0, obj.Id)

        ' Prefers the sellable base unit. Otherwise it takes the last sellable unit in list order,
        ' and 0 if no unit can be sold.
        Dim uomObj As ProductUnitOfMeasureDetailInfo = target.ProductDetails.ProductUnitOfMeasures.FirstOrDefault(Function(o) o.CanSell AndAlso o.Base)
        uomObj = If(uomObj Is Nothing, target.ProductDetails.ProductUnitOfMeasures.LastOrDefault(Function(o) o.CanSell), uomObj)
        target.UnitOfMeasure = If(uomObj Is Nothing, 0, uomObj.Id)

        ' For taxable customers, the customer's own tax code wins. Otherwise, with PriceScale 3
        ' and a product price entry of Id 3 carrying tax code 7, the line gets 7. If that entry is
        ' missing or has tax code 0, the product's sales tax code is used; if that is also 0, the
        ' taxable default from the root's debtor defaults. Other statuses leave the tax code
        ' unchanged.
        Select Case target.CustomerDetails.TaxStatus
          Case Is = CustomerTaxStatus.Taxable
            If target.CustomerDetails.TaxCode.Id <> 0 Then
              target.TaxCode = target.CustomerDetails.TaxCode.Id
            Else
              Dim objProductSalesPrice As ProductPriceDetailInfo = target.ProductDetails.ProductPrices.FirstOrDefault(Function(o) o.Id = target.CustomerDetails.PriceScale)
              If Not objProductSalesPrice Is Nothing AndAlso objProductSalesPrice.TaxCode <> 0 Then
                target.TaxCode = target.ProductDetails.ProductPrices.First(Function(o) o.Id = target.CustomerDetails.PriceScale).TaxCode
              ElseIf target.ProductDetails.SalesTaxCodeId <> 0 Then
                target.TaxCode = target.ProductDetails.SalesTaxCodeId
              Else
                ' The cast requires the line's parent to be a SalesTemplateLineList.
                target.TaxCode = DirectCast(target.Parent, SalesTemplateLineList).RootParent.Defaults.DR.TaxableTaxCode
              End If
            End If
          Case Is = CustomerTaxStatus.NonTaxable
            target.TaxCode = DirectCast(target.Parent, SalesTemplateLineList).RootParent.Defaults.DR.NonTaxableTaxCode
          Case Is = CustomerTaxStatus.Export
            target.TaxCode = DirectCast(target.Parent, SalesTemplateLineList).RootParent.Defaults.DR.ExportTaxCode
        End Select
      End If
      Return True
    End Function

    ''' <summary>
    ''' The checks run in order and the first failure sets the message. First comes the common
    ''' location rule, then membership in the product's locations, then whether that location allows
    ''' sales.
    ''' </summary>
    Private Shared Function IsValidLocation(target As SPSalesTemplateLine, e As Csla.Validation.RuleArgs) As Boolean
      If Not CommonRules.ValidLocation(target, e) Then
        Return False
      ElseIf Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Location) Then
        e.Description = "A valid location used by the product must be selected"
        Return False
      ElseIf Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Location AndAlso obj.AllowSales) Then
        e.Description = "A valid location that can be sold from by the product must be selected"
        Return False
      End If
      Return True
    End Function

    ''' <summary>
    ''' Runs only while the line has a parent, because pricing needs the root's customer, discount,
    ''' precision, defaults and price-entry mode.
    ''' </summary>
    Public Shared Function UpdateProductPrice(target As SPSalesTemplateLine, e As Csla.Validation.RuleArgs) As Boolean
      If target.RuleState Then Return True

      If Not target.Parent Is Nothing Then
        ' The price is requested for the absolute quantity in base units. For example, a quantity
        ' of -2 in a unit with factor 12 is priced as 24 base units.
        Dim objPrice As PricingEngine.PriceInfo = target.ProductDetails.GetSalesPrice(target.RootParent.CustomerDetails, _
                                                                                      UserDefaultManager.GetManager.CM.SystemDate, _
                                                                                      Math.Abs(target.Quantity * target.UnitOfMeasureFactor), _
                                                                                      target.RootParent.DiscountPercentage, _
                                                                                      target.RootParent.Defaults.IC.SalesPricePrecision, _
                                                                                      target.RootParent.Defaults.DR.AlwaysUseSpecialPrices, _
                                                                                      1, _
                                                                                      target.TaxCode)

        ' Only the charge matching the root's entry mode is written. A non-zero engine price is
        ' per base unit and is scaled up, e.g. 10 × factor 12 = 120. A zero price keeps the
        ' current charge, because dividing by the factor and multiplying back returns it
        ' unchanged: 120 / 12 × 12 = 120.
        If target.RootParent.PriceEntryMode = TransactionPriceMode.Exclusive Then
          target.UnitChargeExclusive = If(objPrice.ExclusiveUnitPrice = 0, target.UnitChargeExclusive / target.UnitOfMeasureFactor, objPrice.ExclusiveUnitPrice) * target.UnitOfMeasureFactor
        Else
          target.UnitChargeInclusive = If(objPrice.InclusiveUnitPrice = 0, target.UnitChargeInclusive / target.UnitOfMeasureFactor, objPrice.InclusiveUnitPrice) * target.UnitOfMeasureFactor
        End If

        ' The discount always comes from the pricing engine and replaces whatever the line held.
        target.DiscountPercentage = objPrice.DiscountPercentage
      End If
      Return True
    End Function

    ''' <summary>
    ''' Uses the same ordered checks as IsValidLocation, applied to the product's units and their
    ''' CanSell flag.
    ''' </summary>
    Private Shared Function IsValidUoM(target As SPSalesTemplateLine, e As Csla.Validation.RuleArgs) As Boolean
      If Not CommonRules.ValidUnitOfMeasure(target, e) Then
        Return False
      ElseIf Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure) Then
        e.Description = "A valid unit of measure used by the product must be selected"
        Return False
      ElseIf Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure AndAlso obj.CanSell) Then
        e.Description = "A valid unit of measure that can be sold must be selected"
        Return False
      End If
      Return True
    End Function

    ''' <summary>
    ''' Reprices on demand by calling the pricing rule directly. Passing Nothing for the rule
    ''' arguments works because that rule never reads them.
    ''' </summary>
    Protected Friend Sub RefreshCharge()
      Me.UpdateProductPrice(Me, Nothing)
    End Sub

#End Region

#Region " Construction "

    Protected Sub New()
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' The SP line type passed here reaches Child_Fetch as its AccountType argument.
    ''' </summary>
    Protected Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As SPSalesTemplateLine
      Return Csla.DataPortal.FetchChild(Of SPSalesTemplateLine)(edr,
                                                                SalesLineType.SP, currencyDetails)
    End Function

    Protected Friend Shared Function NewObject() As SPSalesTemplateLine
      Return Csla.DataPortal.CreateChild(Of SPSalesTemplateLine) _
                                 (New Object() {})
    End Function

    Protected Friend Shared Function NewObject(source As SalesTemplateLine) As SPSalesTemplateLine
      Return Csla.DataPortal.CreateChild(Of SPSalesTemplateLine) _
                                 (New Object() {source})
    End Function

    Private Overloads Sub Child_Create()
      Me.LoadProperty(_AccountTypeProperty, SalesLineType.SP)
      MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' Quantity is always copied. Product, structured product, description, location, unit and tax
    ''' code are copied only when the source is itself a product line. LoadProperty sets values
    ''' without running business rules, so copying neither resets charges nor reprices.
    ''' </summary>
    Private Overloads Sub Child_Create(source As SalesTemplateLine)
      Me.LoadProperty(_AccountTypeProperty, SalesLineType.SP)

      Me.LoadProperty(_QuantityProperty, source.Quantity)
      If TypeOf source Is IProductDetail Then
        Me.LoadProperty(_AccountProperty, source.Account)
        Me.LoadProperty(_Account2Property, source.Account2)
        Me.LoadProperty(_DescriptionProperty, source.Description)
        Me.LoadProperty(_LocationProperty, source.Location)
        Me.LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
        Me.LoadProperty(_TaxCodeProperty, source.TaxCode)
      End If

      MyBase.Child_Create(source)
    End Sub

    Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal AccountType As SalesLineType, currencyDetails As CurrencyDetailInfo)
      Me.OnFetch(edr, AccountType, currencyDetails)
    End Sub

    ''' <summary>
    ''' Insert and update both go through OnInsertUpdate with the owning template.
    ''' </summary>
    Private Overloads Sub Child_Insert(ByVal parent As SalesTemplate)
      Me.OnInsertUpdate(parent)
    End Sub

    Private Overloads Sub Child_Update(ByVal parent As SalesTemplate)
      Me.OnInsertUpdate(parent)
    End Sub

    Private Overloads Sub Child_DeleteSelf(ByVal parent As SalesTemplate)
      Me.OnDeleteSelf(parent)
    End Sub

#End Region

  End Class
End Namespace
