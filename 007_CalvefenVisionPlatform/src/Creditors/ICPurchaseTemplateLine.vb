' Inventory-product line on a purchase template: Account holds a product id, and Location and
' UnitOfMeasure must be ones that product lists for purchasing. Product, location and unit details
' come from the shared DetailInfoCache on every read. Validation rules keyed on Account, Quantity,
' Location and UnitOfMeasure do three jobs. When the product changes, they fill in default
' description, location, unit and tax code, then reprice. They reprice from the product's supplier
' price on later changes. They reject locations or units the product cannot buy into. Persistence
' goes through the CSLA child data portal into the base class's OnFetch, OnInsertUpdate and
' OnDeleteSelf.
Imports System.ComponentModel
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors

    <Serializable> _
    Public NotInheritable Class ICPurchaseTemplateLine
        Inherits PurchaseTemplateLine
        Implements IProductDetail

#Region " Business Properties & Methods "

        Private Shared ReadOnly _ProductDetailsProperty As PropertyInfo(Of ProductDetailInfo) = RegisterProperty(GetType(ICPurchaseTemplateLine), New PropertyInfo(Of ProductDetailInfo)("ProductDetails"))
        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                ' Looked up in the cache by the product id in Account each time, not stored in the
                ' registered field.
                Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Me.Account)
            End Get
        End Property

        Private Shared ReadOnly _LocationDetailsProperty As PropertyInfo(Of LocationDetailInfo) = RegisterProperty(GetType(ICPurchaseTemplateLine), New PropertyInfo(Of LocationDetailInfo)("LocationDetails"))
        Public ReadOnly Property LocationDetails() As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Me.Location)
            End Get
        End Property

        Protected ReadOnly Property Locations() As ProductLocationDetailInfoList
            Get
                Return ProductDetails.ProductLocations
            End Get
        End Property

        Private Shared ReadOnly _UnitOfMeasureDetailsProperty As PropertyInfo(Of UnitOfMeasureDetailInfo) = RegisterProperty(GetType(ICPurchaseTemplateLine), New PropertyInfo(Of UnitOfMeasureDetailInfo)("UnitOfMeasureDetails"))
        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' The factor converts the chosen unit into the product's base units, taken from the
        ''' product's own unit list. It drives the priced quantity and the unit cost scaling.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                ' Negative lines are allowed only for products that are not diminishing stock.
                Return Not ProductDetails.IsDiminishingStock
            End Get
        End Property
#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' On a product change, the rules run in this order: product check (default priority 0),
        ''' related-property defaults at 1, then repricing at 2. Repricing therefore sees the
        ''' location, unit and tax code just set. Location and unit edits reprice at 1. Listing
        ''' Location as dependent on Account reruns the location rules after a product change.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of ICPurchaseTemplateLine)(AddressOf CommonRules.ValidProduct, _AccountProperty)
            ValidationRules.AddRule(Of ICPurchaseTemplateLine)(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)
            ValidationRules.AddRule(Of ICPurchaseTemplateLine)(AddressOf UpdateProductCostProperties, _AccountProperty, 2)
            ValidationRules.AddRule(Of ICPurchaseTemplateLine)(AddressOf UpdateProductCostProperties, _QuantityProperty, 1)

            ValidationRules.AddRule(Of ICPurchaseTemplateLine)(AddressOf UpdateProductCostProperties, _LocationProperty, 1)
            ValidationRules.AddRule(Of ICPurchaseTemplateLine)(AddressOf IsValidLocation, _LocationProperty)
            ValidationRules.AddRule(Of ICPurchaseTemplateLine)(AddressOf UpdateProductCostProperties, _UnitOfMeasureProperty, 1)
            ValidationRules.AddRule(Of ICPurchaseTemplateLine)(AddressOf IsValidUoM, _UnitOfMeasureProperty)

            ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
        End Sub

        ''' <summary>
        ''' Resets costs and picks defaults only when the Account field is dirty, so revalidating an
        ''' unchanged product keeps the user's values.
        ''' </summary>
        Public Shared Function UpdateProductRelatedProperties(ByVal target As ICPurchaseTemplateLine, ByVal e As RuleArgs) As Boolean
            'perform no action if current issue - as validaiton failed
            If target.RuleState <> 0 Then Return True

            If target.FieldManager.IsFieldDirty(_AccountProperty) Then
                target.UnitCostExclusive = 0
                target.UnitCostInclusive = 0

                target.Description = target.ProductDetails.Description
                ' The default location is the first product location that allows purchases, or the
                ' default value when there is none.
                target.Location = (From obj In target.ProductDetails.ProductLocations
                                  Where obj.AllowPurchases
                                  Select obj.Id).FirstOrDefault()
                ' Unit choice: the buyable base unit comes first, otherwise the last buyable unit,
                ' otherwise 0. Example: units [Each base no-buy, Box buy, Pallet buy] give Pallet.
                Dim productUom = target.ProductDetails.ProductUnitOfMeasures.FirstOrDefault(Function(obj) obj.CanBuy AndAlso obj.Base)
                productUom = If(productUom, target.ProductDetails.ProductUnitOfMeasures.LastOrDefault(Function(obj) obj.CanBuy))
                target.UnitOfMeasure = If(productUom Is Nothing, 0, productUom.Id)

                ' Same tax code choice as GL lines, except that a Taxable supplier uses the
                ' product's purchases tax code and falls back to the template default when it is
                ' 0.
                Select Case target.SupplierDetails.TaxStatus
                    Case SupplierTaxStatus.Taxable
                        If target.ProductDetails.PurchasesTaxCodeId = 0 Then
                            target.TaxCode = DirectCast(target.Parent, PurchaseTemplateLineList).RootParent.Defaults.CR.TaxableTaxCode
                        Else
                            target.TaxCode = target.ProductDetails.PurchasesTaxCodeId
                        End If
                    Case SupplierTaxStatus.NonTaxable
                        target.TaxCode = DirectCast(target.Parent, PurchaseTemplateLineList).RootParent.Defaults.CR.NonTaxableTaxCode
                    Case SupplierTaxStatus.Import
                        target.TaxCode = DirectCast(target.Parent, PurchaseTemplateLineList).RootParent.Defaults.CR.ImportTaxCode
                End Select
            End If


            Return True
        End Function

        ''' <summary>
        ''' Reprices the line only when it is new or its UnitOfMeasure field is dirty. On a saved
        ''' line with an unchanged unit, a quantity or location edit does not change the cost.
        ''' </summary>
        Private Shared Function UpdateProductCostProperties(ByVal target As ICPurchaseTemplateLine, ByVal e As RuleArgs) As Boolean
            'perform no action if current issue - as validaiton failed
            If target.RuleState <> 0 Then Return True
            ' A line outside a list has no RootParent defaults or price mode to price against.
            If target.Parent Is Nothing Then Return True


            If target.IsNew OrElse target.FieldManager.IsFieldDirty(_UnitOfMeasureProperty) Then
                If target.ProductDetails.IsValid Then
                    ' The quantity is made positive and converted to base units before the
                    ' supplier price lookup. Example: Quantity -3 with factor 12 prices 36 units.
                    Dim priceInfo = target.ProductDetails.GetPurchasePrice(target.SupplierDetails, UserDefaultManager.GetManager.CM.SystemDate, Math.Abs(target.Quantity * target.UnitOfMeasureFactor), target.UnitOfMeasure, target.UnitOfMeasureFactor, target.RootParent.Defaults.IC.PurchasePricePrecision, 1, target.TaxCode, False, target.Location)
                    If target.RootParent.PriceEntryMode = TransactionPriceMode.Exclusive Then
                        ' The returned price is per base unit and is scaled by the factor.
                        ' Example: 2.50 with factor 12 gives a cost of 30. When the lookup gives
                        ' 0, the current cost is divided and multiplied by the factor, which keeps
                        ' it as it was. Only the side matching the root's price entry mode is
                        ' written.
                        target.UnitCostExclusive = If(priceInfo.ExclusiveUnitPrice = 0, target.UnitCostExclusive / target.UnitOfMeasureFactor, priceInfo.ExclusiveUnitPrice) * target.UnitOfMeasureFactor
                    Else
                        target.UnitCostInclusive = If(priceInfo.InclusiveUnitPrice = 0, target.UnitCostInclusive / target.UnitOfMeasureFactor, priceInfo.InclusiveUnitPrice) * target.UnitOfMeasureFactor
                    End If
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' The common location check runs first. The location must then be one of the product's
        ''' locations and must allow purchases, with a separate message for each failure.
        ''' </summary>
        Private Shared Function IsValidLocation(ByVal target As ICPurchaseTemplateLine, ByVal e As RuleArgs) As Boolean
            'execute base method
            If Not CommonRules.ValidLocation(target, e) Then Return False

            'additional rules here...
            If Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Location) Then
                e.Description = "A valid location used by the product must be selected"
                Return False
            ElseIf Not target.ProductDetails.ProductLocations.First(Function(obj) obj.Id = target.Location).AllowPurchases Then
                e.Description = "A valid location that can be purchased to by the product must be selected"
                Return False
            End If

            'if we got this far all must be ok...
            Return True
        End Function

        ''' <summary>
        ''' After the common check, the unit must belong to the product and be buyable, each failure
        ''' with its own message.
        ''' </summary>
        Private Shared Function IsValidUoM(ByVal target As ICPurchaseTemplateLine, ByVal e As RuleArgs) As Boolean
            'execute base method
            If Not CommonRules.ValidUnitOfMeasure(target, e) Then Return False

            If Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure) Then
                e.Description = "A valid unit of measure used by the product must be selected"
                Return False
            ElseIf Not target.ProductDetails.ProductUnitOfMeasures.Any(Function(obj) obj.Id = target.UnitOfMeasure AndAlso obj.CanBuy) Then
                e.Description = "A valid unit of measure that can be bought must be selected"
                Return False
            End If

            'if we got this far all must be ok...
            Return True
        End Function
#End Region

#Region " Factory Methods "

        Protected Sub New()

        End Sub

        ''' <summary>
        ''' The data portal calls Child_Fetch with PurchaseLineType.IC, which tags the fetched line
        ''' as an inventory line.
        ''' </summary>
        Protected Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As ICPurchaseTemplateLine
            Return DataPortal.FetchChild(Of ICPurchaseTemplateLine)(edr, PurchaseLineType.IC, currencyDetails)
        End Function

        Protected Friend Overloads Shared Function NewObject() As ICPurchaseTemplateLine
            Return DataPortal.CreateChild(Of ICPurchaseTemplateLine)()
        End Function

        Protected Friend Overloads Shared Function NewObject(ByVal source As PurchaseTemplateLine) As ICPurchaseTemplateLine
            Return DataPortal.CreateChild(Of ICPurchaseTemplateLine)(source)
        End Function

        Private Overloads Sub Child_Create()
            LoadProperty(_AccountTypeProperty, PurchaseLineType.IC)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Converts another template line into an inventory line. Quantity and Location are copied
        ''' here, and the source also goes to the base overload. Location is loaded directly, so no
        ''' rules fire during the copy.
        ''' </summary>
        Private Overloads Sub Child_Create(ByVal source As PurchaseTemplateLine)
            LoadProperty(_AccountTypeProperty, PurchaseLineType.IC)
            LoadProperty(_QuantityProperty, source.Quantity)
            LoadProperty(_LocationProperty, source.Location)
            MyBase.Child_Create(source)
        End Sub
#End Region

#Region " Data Access "

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal accountType As PurchaseLineType, ByVal currencyDetails As CurrencyDetailInfo)
            MyBase.OnFetch(edr, accountType, currencyDetails)
        End Sub

        ''' <summary>
        ''' Insert and update share one base routine with the owning template.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As PurchaseTemplate)
            MyBase.OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As PurchaseTemplate)
            MyBase.OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As PurchaseTemplate)
            MyBase.OnDeleteSelf(parent)
        End Sub

#End Region

    End Class

End Namespace
