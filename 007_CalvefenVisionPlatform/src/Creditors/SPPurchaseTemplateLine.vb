' Defines a purchase template line of the SP type, where Account holds the structured product and
' Account2 holds the product itself. The detail properties read cached info objects keyed by the
' line's ids, and the unit factor and negative-line rule come from the product. When Account2
' changes, prioritized business rules run in order: first they reset the cost, description,
' default location, unit of measure and tax code, then they reprice the line through the product's
' purchase price. Location and unit of measure are validated against the product's own lists.
' Creation stamps the SP line type, and fetch, insert, update and delete forward to shared base
' handlers.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common

Namespace Creditors

    <Serializable()> _
    Public NotInheritable Class SPPurchaseTemplateLine
        Inherits PurchaseTemplateLine
        Implements Inventory.Transaction.IStructuredProductDetail, Inventory.Transaction.IProductDetail

#Region " Business Properties & Methods "

        ''' <summary>
        ''' Unit of measure and Account2 stay writable whatever the base class decides; every other
        ''' property defers to the base.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            Select Case True
                Case propertyName.Equals(_UnitOfMeasureProperty.Name) OrElse propertyName.Equals(_Account2Property.Name)
                    Return True
                Case Else
                    Return MyBase.CanWriteProperty(propertyName)
            End Select

        End Function

        ''' <summary>
        ''' Registered for the property system, but the getter reads from the cache keyed on Account
        ''' and never from this field.
        ''' </summary>
        Private Shared ReadOnly _StructuredProductDetailsProperty As PropertyInfo(Of Inventory.StructuredProductDetailInfo) = RegisterProperty(Of Inventory.StructuredProductDetailInfo)(GetType(SPPurchaseTemplateLine), New PropertyInfo(Of Inventory.StructuredProductDetailInfo)("StructuredProductDetails"))
        Public ReadOnly Property StructuredProductDetails() As Inventory.StructuredProductDetailInfo Implements Inventory.Transaction.IStructuredProductDetail.StructuredProductDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Inventory.StructuredProductDetailInfo)(Me.Account)
            End Get
        End Property

        Private Shared ReadOnly _ProductDetailsProperty As PropertyInfo(Of Inventory.ProductDetailInfo) = RegisterProperty(Of Inventory.ProductDetailInfo)(GetType(SPPurchaseTemplateLine), New PropertyInfo(Of Inventory.ProductDetailInfo)("ProductDetails"))
        Public ReadOnly Property ProductDetails() As Inventory.ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Inventory.ProductDetailInfo)(Me.Account2)
            End Get
        End Property

        Private Shared ReadOnly _LocationDetailsProperty As PropertyInfo(Of Inventory.LocationDetailInfo) = RegisterProperty(Of Inventory.LocationDetailInfo)(GetType(SPPurchaseTemplateLine), New PropertyInfo(Of Inventory.LocationDetailInfo)("LocationDetails"))
        Public ReadOnly Property LocationDetails() As Inventory.LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Inventory.LocationDetailInfo)(Me.Location)
            End Get
        End Property

        ''' <summary>
        ''' Exposes the product's location list, found through Account2.
        ''' </summary>
        Protected ReadOnly Property Locations() As Inventory.ProductLocationDetailInfoList
            Get
                Return ProductDetails.ProductLocations
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureDetailsProperty As PropertyInfo(Of Inventory.UnitOfMeasureDetailInfo) = RegisterProperty(Of Inventory.UnitOfMeasureDetailInfo)(GetType(SPPurchaseTemplateLine), New PropertyInfo(Of Inventory.UnitOfMeasureDetailInfo)("UnitOfMeasureDetails"))
        Public ReadOnly Property UnitOfMeasureDetails() As Inventory.UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of Inventory.UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Factor of the selected unit relative to the product's base unit, for example 12 for a
        ''' unit of 12 items; the cost rule uses it to turn per-base-unit prices into
        ''' per-selected-unit costs.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Negative quantities are allowed only for products that do not diminish stock.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                Return Not Me.ProductDetails.IsDiminishingStock
            End Get
        End Property

        ''' <summary>
        ''' Priorities order the rules on Account2: defaults (priority 1) are set before repricing
        ''' (priority 2), so repricing sees the new location, unit and tax code.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of SPPurchaseTemplateLine)(AddressOf Validation.CommonRules.ValidProduct, _Account2Property)
            ValidationRules.AddRule(Of SPPurchaseTemplateLine)(AddressOf Validation.CommonRules.ValidStructuredProduct, _AccountProperty)

            ValidationRules.AddRule(Of SPPurchaseTemplateLine)(AddressOf UpdateProductRelatedProperties, CType(_Account2Property, IPropertyInfo), 1)

            ValidationRules.AddRule(Of SPPurchaseTemplateLine)(AddressOf UpdateProductCostProperties, CType(_Account2Property, IPropertyInfo), 2)
            ValidationRules.AddRule(Of SPPurchaseTemplateLine)(AddressOf UpdateProductCostProperties, CType(_QuantityProperty, IPropertyInfo), 1)

            ValidationRules.AddRule(Of SPPurchaseTemplateLine)(AddressOf UpdateProductCostProperties, CType(_LocationProperty, IPropertyInfo), 1)
            ValidationRules.AddRule(Of SPPurchaseTemplateLine)(AddressOf IsValidLocation, _LocationProperty)

            ValidationRules.AddRule(Of SPPurchaseTemplateLine)(AddressOf UpdateProductCostProperties, CType(_UnitOfMeasureProperty, IPropertyInfo), 1)
            ValidationRules.AddRule(Of SPPurchaseTemplateLine)(AddressOf IsValidUoM, _UnitOfMeasureProperty)

            ' Changing Account2 also reruns the Location rules, so a location left over from the
            ' previous product is checked again.
            ValidationRules.AddDependentProperty(_Account2Property, _LocationProperty)

        End Sub

        ''' <summary>
        ''' Always returns True, so it only applies side effects. It acts only outside the
        ''' PropertyHasChanged rule state and only when Account2 is dirty.
        ''' </summary>
        Public Shared Function UpdateProductRelatedProperties(target As SPPurchaseTemplateLine, e As RuleArgs) As Boolean

            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then

                If target.FieldManager.IsFieldDirty(_Account2Property) Then

                    ' Costs are zeroed so the repricing fallback, which keeps the current cost
                    ' when the engine returns 0, cannot carry over the previous product's cost.
                    target.UnitCostExclusive = 0
                    target.UnitCostInclusive = 0

                    target.Description = target.ProductDetails.Description

                    ' Takes the first location that allows purchases, or Nothing if none does.
                    target.Location = target.ProductDetails.ProductLocations.FirstOrDefault(Function(obj) obj.AllowPurchases)?.Id
                    ' Prefers the base unit that can be bought, otherwise the last buyable unit,
                    ' otherwise Nothing.
                    target.UnitOfMeasure = If(target.ProductDetails.ProductUnitOfMeasures.FirstOrDefault(Function(obj) obj.CanBuy AndAlso obj.Base),
                        target.ProductDetails.ProductUnitOfMeasures.LastOrDefault(Function(obj) obj.CanBuy))?.Id

                    ' A taxable supplier gets the product's purchase tax code, or the template
                    ' default when the product's code is 0. Non-taxable and import suppliers get
                    ' the template defaults. Any other status leaves TaxCode unchanged.
                    Select Case target.SupplierDetails.TaxStatus
                        Case SupplierTaxStatus.Taxable
                            If target.ProductDetails.PurchasesTaxCodeId = 0 Then
                                target.TaxCode = CType(target.Parent, PurchaseTemplateLineList).RootParent.Defaults.CR.TaxableTaxCode
                            Else
                                target.TaxCode = target.ProductDetails.PurchasesTaxCodeId
                            End If
                        Case SupplierTaxStatus.NonTaxable
                            target.TaxCode = CType(target.Parent, PurchaseTemplateLineList).RootParent.Defaults.CR.NonTaxableTaxCode
                        Case SupplierTaxStatus.Import
                            target.TaxCode = CType(target.Parent, PurchaseTemplateLineList).RootParent.Defaults.CR.ImportTaxCode
                    End Select

                End If

            End If

            Return True

        End Function

        ''' <summary>
        ''' Reprices only when there is a parent (RootParent supplies the defaults), the line is new
        ''' or its unit of measure is dirty, and the product is valid. The quantity is sent in base
        ''' units as an absolute value; for example, quantity -2 with factor 6 sends 12.
        ''' </summary>
        Private Shared Function UpdateProductCostProperties(target As SPPurchaseTemplateLine, e As RuleArgs) As Boolean

            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then

                If target.Parent IsNot Nothing Then
                    If target.IsNew OrElse target.FieldManager.IsFieldDirty(_UnitOfMeasureProperty) Then
                        If target.ProductDetails.IsValid Then

                            Dim unitPrice As Core.Transaction.PricingEngine.PriceInfo = target.ProductDetails.GetPurchasePrice(target.SupplierDetails, UserDefaultManager.GetManager.CM.SystemDate, Math.Abs((target.Quantity * target.UnitOfMeasureFactor)), target.UnitOfMeasure,
                                target.UnitOfMeasureFactor, target.RootParent.Defaults.IC.PurchasePricePrecision, 1D, target.TaxCode, False, target.Location)

                            ' The entry mode decides whether the exclusive or inclusive cost is
                            ' set. A base-unit price of 1.50 with factor 12 gives 18.00. If the
                            ' engine returns 0, the current cost is divided and then multiplied by
                            ' the factor, so it stays unchanged (18 / 12 * 12 = 18).
                            If target.RootParent.PriceEntryMode = TransactionPriceMode.Exclusive Then
                                target.UnitCostExclusive = (If(unitPrice.ExclusiveUnitPrice = 0, target.UnitCostExclusive / target.UnitOfMeasureFactor, unitPrice.ExclusiveUnitPrice) * target.UnitOfMeasureFactor)
                            Else
                                target.UnitCostInclusive = (If(unitPrice.InclusiveUnitPrice = 0, target.UnitCostInclusive / target.UnitOfMeasureFactor, unitPrice.InclusiveUnitPrice) * target.UnitOfMeasureFactor)
                            End If

                        End If
                    End If
                End If

            End If

            Return True

        End Function

        ''' <summary>
        ''' Runs the common location check first. The Any test comes before First, so First always
        ''' finds a match and cannot throw.
        ''' </summary>
        Private Shared Function IsValidLocation(target As SPPurchaseTemplateLine, e As RuleArgs) As Boolean
            If Validation.CommonRules.ValidLocation(target, e) Then
                If Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Location) Then
                    e.Description = "A valid location used by the product must be selected"
                    Return False
                End If
                If Not target.ProductDetails.ProductLocations.First(Function(obj) obj.Id = target.Location).AllowPurchases Then
                    e.Description = "A valid location that can be purchased to by the product must be selected"
                    Return False
                End If
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Loads the unit-of-measure detail field before ValidUnitOfMeasure runs. The unit must
        ''' then be in the product's list and must be one that can be bought.
        ''' </summary>
        Private Shared Function IsValidUoM(target As SPPurchaseTemplateLine, e As RuleArgs) As Boolean
            target.LoadProperty(_UnitOfMeasureDetailsProperty, Inventory.UnitOfMeasureDetailInfo.GetObject(target.UnitOfMeasure))
            If Validation.CommonRules.ValidUnitOfMeasure(target, e) Then
                If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure) Then
                    e.Description = "A valid unit of measure used by the product must be selected"
                    Return False
                End If
                If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure AndAlso obj.CanBuy) Then
                    e.Description = "A valid unit of measure that can be bought must be selected"
                    Return False
                End If
                Return True
            End If
            Return False
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected, so lines are created through the factory methods and the data portal.
        ''' </summary>
        Protected Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Passes the SP line type along with the reader, so the shared fetch logic knows which
        ''' kind of line it is loading.
        ''' </summary>
        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As SPPurchaseTemplateLine
            Return DataPortal.FetchChild(Of SPPurchaseTemplateLine)(edr, PurchaseLineType.SP, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As SPPurchaseTemplateLine
            Return DataPortal.CreateChild(Of SPPurchaseTemplateLine)()
        End Function

        Protected Friend Shared Function NewObject(source As PurchaseTemplateLine) As SPPurchaseTemplateLine
            Return DataPortal.CreateChild(Of SPPurchaseTemplateLine)(source)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Sets the line type before the base create runs.
        ''' </summary>
        Private Sub Child_Create()
            LoadProperty(_AccountTypeProperty, PurchaseLineType.SP)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Copies quantity and location from the source line with LoadProperty, so no rules run for
        ''' them. Then the base create copies the rest.
        ''' </summary>
        Private Sub Child_Create(ByVal source As PurchaseTemplateLine)
            LoadProperty(_AccountTypeProperty, PurchaseLineType.SP)
            LoadProperty(_QuantityProperty, source.Quantity)
            LoadProperty(_LocationProperty, source.Location)
            MyBase.Child_Create(source)
        End Sub

        ''' <summary>
        ''' Shadows the base data access methods, and each one forwards to the shared OnFetch,
        ''' OnInsertUpdate or OnDeleteSelf handler.
        ''' </summary>
        Private Shadows Sub Child_Fetch(edr As ExtendedSafeDataReader, accountType As PurchaseLineType, currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, accountType, currencyDetails)
        End Sub

        Private Shadows Sub Child_Insert(ByVal parent As PurchaseTemplate)
            OnInsertUpdate(parent)
        End Sub

        Private Shadows Sub Child_Update(ByVal parent As PurchaseTemplate)
            OnInsertUpdate(parent)
        End Sub

        Private Shadows Sub Child_DeleteSelf(ByVal parent As PurchaseTemplate)
            OnDeleteSelf(parent)
        End Sub

#End Region

    End Class

End Namespace
