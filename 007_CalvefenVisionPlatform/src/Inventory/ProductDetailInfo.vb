' Exposes one product as a read-only CSLA business object: DataPortal_Fetch reads a single product
' row plus four computed EXISTS flags and loads the columns into registered properties, while
' child lists, cost figures and structures are fetched lazily on first access and then kept for
' the object's lifetime. Related objects such as the sort code, group, assembly, replacement and
' source products are resolved through DetailInfoCache by id rather than held directly.
' Stock-quantity methods read per-location figures from a lazily built location dictionary and
' return zero unless the product is diminishing stock and the fetch found a row. Pricing and
' costing calls pass this object to the pricing and costing engines, and the order-cost and
' accrual members choose and run a database function or procedure based on the transaction type.
#Region " Imports "

Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions


#End Region

Namespace Inventory

    ''' <summary>
    ''' Contains details about a product
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ProductDetailInfo
        Inherits CalvefenReadOnlyBase(Of ProductDetailInfo)

#Region " Business Properties "

        ''' <summary>
        ''' Every registered PropertyInfo in this class follows the same path: DataPortal_Fetch
        ''' fills it with LoadProperty, or a getter fills it lazily on first read, and the public
        ''' getter returns it with GetProperty. No setters exist, so a value changes only by
        ''' fetching the product again.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Unique Identifier
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Overrides the base class Id and is loaded from the ProductId column. The lazy
                ' child lists, cost lookups, assembly lookup and special-price query all use it as
                ' their key, so it must be loaded before any of them is read.
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the Code column. GetObject(code) resolves a code to a ProductId with a
        ''' separate query and then fetches by that id, so Code is not part of the fetch criteria.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Code of the Product
        ''' </summary>
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the Description column. GetString on the reader supplies the value, so
        ''' whatever the reader returns for a NULL column is what callers see here.
        ''' </summary>
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Description
        ''' </summary>
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the ExtendedDescription column and otherwise independent of Description;
        ''' neither value is derived from the other.
        ''' </summary>
        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        ''' <summary>
        ''' Extended Description
        ''' </summary>
        Public ReadOnly Property ExtendedDescription() As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stores only the tax code id from PurchasesTaxCodeId. The purchase pricing methods take
        ''' their own taxCodeId argument and do not read this property.
        ''' </summary>
        Private Shared ReadOnly _PurchasesTaxCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PurchasesTaxCodeId)
        ''' <summary>
        ''' Purchases Tax Code Id
        ''' </summary>
        Public ReadOnly Property PurchasesTaxCodeId() As Integer
            Get
                Return GetProperty(_PurchasesTaxCodeIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stores only the tax code id from SalesTaxCodeId. The sales pricing overloads take an
        ''' explicit TaxCodeId parameter instead of reading this value.
        ''' </summary>
        Private Shared ReadOnly _SalesTaxCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesTaxCodeId)
        ''' <summary>
        ''' Sales Tax Code Id
        ''' </summary>
        Public ReadOnly Property SalesTaxCodeId() As Integer
            Get
                Return GetProperty(_SalesTaxCodeIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Backs both Active and the obsolete IsActive, and is loaded from the IsActive column.
        ''' GetStockOnHand() returns zero for an inactive product even when it diminishes stock.
        ''' </summary>
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        ''' <summary>
        ''' Returns if the product is active or inactive
        ''' </summary>
        ''' <remarks>Use the Active property instead</remarks>
        <Obsolete("Use Active property instead")> _
        Public ReadOnly Property IsActive() As Boolean
            Get
                ' Forwards to Active, so the obsolete and current properties can never disagree.
                Return Active
            End Get
        End Property

        ''' <summary>
        ''' Returns if the product is active or inactive
        ''' </summary>
        Public ReadOnly Property Active() As Boolean
            Get
                ' Reads the same field that the obsolete IsActive forwards to.
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the Remarks column, which is separate from SalesNotes.
        ''' </summary>
        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        ''' <summary>
        ''' Returns the remarks for the product
        ''' </summary>
        Public ReadOnly Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
        End Property

        ''' <summary>
        ''' A plain field rather than a registered property: DataPortal_Fetch sets it from
        ''' SortCodeId, and SortCode turns it into an object on each read.
        ''' </summary>
        Private _SortCodeId As Integer
        ''' <summary>
        ''' Returns the sort code
        ''' </summary>
        Public ReadOnly Property SortCode() As Common.SortCodeDetailInfo
            Get
                ' Looks the sort code up through DetailInfoCache on every access instead of
                ' storing the object, so this class only holds the id and the cache decides
                ' whether the object is reused.
                Return DetailInfoCache.GetCache.GetObject(Of Common.SortCodeDetailInfo)(_SortCodeId)
            End Get
        End Property

        ''' <summary>
        ''' Loaded through GetEnum from the InventoryPostByMethodId column, so the column value is
        ''' read as an InventoryPostByMethod member.
        ''' </summary>
        Private Shared ReadOnly _PostingMethodProperty As PropertyInfo(Of Core.Enumerations.InventoryPostByMethod) = RegisterProperty(Of Core.Enumerations.InventoryPostByMethod)(Function(c) c.PostingMethod)
        ''' <summary>
        ''' Returns the posting method
        ''' </summary>
        Public ReadOnly Property PostingMethod() As Enumerations.InventoryPostByMethod
            Get
                Return GetProperty(_PostingMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _CostingMethodProperty As PropertyInfo(Of Core.Enumerations.InventoryCostingMethod) = RegisterProperty(Of Core.Enumerations.InventoryCostingMethod)(Function(c) c.CostingMethod)
        ''' <summary>
        ''' Unlike the other enum properties, this one is loaded with LoadPropertyConvert from the
        ''' integer CostingMethodId column instead of GetEnum.
        ''' </summary>
        Public ReadOnly Property CostingMethod() As Enumerations.InventoryCostingMethod
            Get
                Return GetProperty(_CostingMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' This flag gates much of the class: every stock-quantity method returns zero when it is
        ''' False, AllowUnitCostEdit is forced to False when it is True, IsAllocatable requires it,
        ''' and the job and service stock-value writers run only when it is set.
        ''' </summary>
        Private Shared ReadOnly _IsDiminishingStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsDiminishingStock)
        ''' <summary>
        ''' Returns if the stock control is diminishing
        ''' </summary>
        Public ReadOnly Property IsDiminishingStock() As Boolean
            Get
                ' Loaded from IsDiminishingStock. Most members read this value, which is why it is
                ' checked before any per-location lookup.
                Return GetProperty(_IsDiminishingStockProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from IsSerialTracked. Together with IsLotTracked it is the product-level half of
        ''' the IsTrackingRequired and DoesTrackingNeedUpdating checks.
        ''' </summary>
        Private Shared ReadOnly _IsSerialTrackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsSerialTracked)
        ''' <summary>
        ''' Returns if the control is serial tracked
        ''' </summary>
        Public ReadOnly Property IsSerialTracked() As Boolean
            Get
                Return GetProperty(_IsSerialTrackedProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the AllowDuplicateSerialNo column; the singular column name maps to this
        ''' plural property.
        ''' </summary>
        Private Shared ReadOnly _AllowDuplicateSerialNosProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowDuplicateSerialNos)
        ''' <summary>
        ''' Returns if the control allows duplicate serial numbers
        ''' </summary>
        Public ReadOnly Property AllowDuplicateSerialNos() As Boolean
            Get
                Return GetProperty(_AllowDuplicateSerialNosProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns if the product is LOT tracked
        ''' </summary>
        Private Shared ReadOnly _IsLotTrackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsLotTracked)
        ''' <summary>
        ''' Loaded from IsLotTracked. IsTrackingRequired treats this and IsSerialTracked the same
        ''' way, so either flag alone is enough.
        ''' </summary>
        Public ReadOnly Property IsLotTracked() As Boolean
            Get
                Return GetProperty(_IsLotTrackedProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns if the product boolean is set for use by date reqd
        ''' </summary>
        Private Shared ReadOnly _LotUseByDateReqdProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LotUseByDateReqd)
        ''' <summary>
        ''' Loaded from the IsLotUseByDateReqd column.
        ''' </summary>
        Public ReadOnly Property LotUseByDateReqd() As Boolean
            Get
                Return GetProperty(_LotUseByDateReqdProperty)
            End Get
        End Property

        ''' <summary>
        ''' IsTrackingRequired uses this only when its StockIn argument is True.
        ''' </summary>
        Private Shared ReadOnly _AllowTrackingOnStockInProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowTrackingOnStockIn)
        ''' <summary>
        ''' Returns if tracking is allowed on stock in
        ''' </summary>
        Public ReadOnly Property AllowTrackingOnStockIn() As Boolean
            Get
                Return GetProperty(_AllowTrackingOnStockInProperty)
            End Get
        End Property

        ''' <summary>
        ''' IsTrackingRequired uses this only when its StockIn argument is False.
        ''' </summary>
        Private Shared ReadOnly _AllowTrackingOnStockOutProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowTrackingOnStockOut)
        ''' <summary>
        ''' Returns if tracking is allowed on stock out
        ''' </summary>
        Public ReadOnly Property AllowTrackingOnStockOut() As Boolean
            Get
                Return GetProperty(_AllowTrackingOnStockOutProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from AllowNegativeStock. Nothing in this class reads it, so it only matters to
        ''' callers.
        ''' </summary>
        Private Shared ReadOnly _AllowNegativeStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowNegativeStock)
        ''' <summary>
        ''' Returns if negative stock is allowed
        ''' </summary>
        Public ReadOnly Property AllowNegativeStock() As Boolean
            Get
                Return GetProperty(_AllowNegativeStockProperty)
            End Get
        End Property

        ''' <summary>
        ''' Like _SortCodeId, a plain field filled from ProductGroupId during the fetch and turned
        ''' into an object on demand.
        ''' </summary>
        Private _GroupId As Integer
        ''' <summary>
        ''' Returns the product group
        ''' </summary>
        Public ReadOnly Property Group() As ProductGroupDetailInfo
            Get
                ' Resolved through DetailInfoCache on each read, in the same way as SortCode.
                Return DetailInfoCache.GetCache.GetObject(Of ProductGroupDetailInfo)(_GroupId)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the Website column. The property name uses different casing from the column,
        ''' but the mapping is direct.
        ''' </summary>
        Private Shared ReadOnly _WebSiteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.WebSite)
        ''' <summary>
        ''' Returns the web site
        ''' </summary>
        Public ReadOnly Property WebSite() As String
            Get
                Return GetProperty(_WebSiteProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesNotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesNotes)
        ''' <summary>
        ''' Returns the notes
        ''' </summary>
        Public ReadOnly Property SalesNotes() As String
            Get
                Return GetProperty(_SalesNotesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from StandardCost. It is stored as fetched and is not recalculated from purchase
        ''' history, unlike AverageUnitCost or LastPurchaseUnitCost.
        ''' </summary>
        Private Shared ReadOnly _StandardCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.StandardCost)
        ''' <summary>
        ''' Returns the standard cost
        ''' </summary>
        Public ReadOnly Property StandardCost() As Decimal
            Get
                Return GetProperty(_StandardCostProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds the product-level LastCost column. GetLastCost(locationId) reads the per-location
        ''' LastPurchaseCost instead, and LastPurchaseUnitCost is derived from posted invoices; the
        ''' three can differ.
        ''' </summary>
        Private Shared ReadOnly _LastCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LastCost)
        ''' <summary>
        ''' Returns the last cost
        ''' </summary>
        ''' <remarks>This cost is not a direct representation of the last cost, costing is calculated per location</remarks>
        <Obsolete("Last cost calculated per location")> _
        Public ReadOnly Property LastCost() As Decimal
            Get
                Return GetProperty(_LastCostProperty)
            End Get
        End Property

        Private Shared ReadOnly _StopSaleOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopSaleOrders)
        ''' <summary>
        ''' Returns if the product boolean is set to stop sale orders
        ''' </summary>
        Public ReadOnly Property StopSaleOrders() As Boolean
            Get
                Return GetProperty(_StopSaleOrdersProperty)
            End Get
        End Property

        Private Shared ReadOnly _StopPurchaseOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopPurchaseOrders)
        ''' <summary>
        ''' Returns if the product boolean is set to stop purchase orders
        ''' </summary>
        Public ReadOnly Property StopPurchaseOrders() As Boolean
            Get
                Return GetProperty(_StopPurchaseOrdersProperty)
            End Get
        End Property

        Private Shared ReadOnly _AllowSalesPickProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSalesPick)
        ''' <summary>
        ''' Returns if the product boolean is set to allow sales pick
        ''' </summary>
        Public ReadOnly Property AllowSalesPick() As Boolean
            Get
                Return GetProperty(_AllowSalesPickProperty)
            End Get
        End Property

        ''' <summary>
        ''' Allow order to be entered with the line item
        ''' </summary>
        Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSales)
        ''' <summary>
        ''' Loaded from AllowSales, which is separate from StopSaleOrders; both flags are stored and
        ''' neither overrides the other here.
        ''' </summary>
        Public ReadOnly Property AllowSales() As Boolean
            Get
                Return GetProperty(_AllowSalesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Allow order to be entered with the line item
        ''' </summary>
        Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)
        Public ReadOnly Property AllowPurchases() As Boolean
            Get
                Return GetProperty(_AllowPurchasesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Allow job to be entered with the line item
        ''' </summary>
        Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)
        Public ReadOnly Property AllowJobs() As Boolean
            Get
                Return GetProperty(_AllowJobsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Allow service items to be entered with the line item
        ''' </summary>
        Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowService)
        Public ReadOnly Property AllowService() As Boolean
            Get
                Return GetProperty(_AllowServiceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Allow End to End Controls
        ''' </summary>
        Private Shared ReadOnly _AllowInventoryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowInventory)
        ''' <summary>
        ''' Loaded from AllowInventory, which is separate from IsDiminishingStock. The
        ''' stock-quantity methods check only IsDiminishingStock.
        ''' </summary>
        Public ReadOnly Property AllowInventory() As Boolean
            Get
                Return GetProperty(_AllowInventoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded through GetEnum from StockReplenishmentOptionId.
        ''' </summary>
        Private Shared ReadOnly _StockReplenishmentOptionProperty As PropertyInfo(Of Core.Enumerations.StockReplenishmentOption) = RegisterProperty(Of Core.Enumerations.StockReplenishmentOption)(Function(c) c.StockReplenishmentOption)
        ''' <summary>
        ''' Returns the Replenishment Option
        ''' </summary>
        Public ReadOnly Property StockReplenishmentOption() As Enumerations.StockReplenishmentOption
            Get
                Return GetProperty(_StockReplenishmentOptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Built during the fetch from two columns, MassValue and MassUnitId, so a value always
        ''' carries its unit; GetMassValue converts it to another unit when needed.
        ''' </summary>
        Private Shared ReadOnly _MassProperty As PropertyInfo(Of UnitManagement.Mass) = RegisterProperty(Of UnitManagement.Mass)(Function(c) c.Mass)
        ''' <summary>
        ''' Returns the Mass
        ''' </summary>
        Public ReadOnly Property Mass() As UnitManagement.Mass
            Get
                Return GetProperty(_MassProperty)
            End Get
        End Property

        ''' <summary>
        ''' Built from VolumeValue and VolumeUnitId, in the same way as Mass; GetVolumeValue
        ''' converts it.
        ''' </summary>
        Private Shared ReadOnly _VolumeProperty As PropertyInfo(Of UnitManagement.Volume) = RegisterProperty(Of UnitManagement.Volume)(Function(c) c.Volume)
        ''' <summary>
        ''' Returns the volume
        ''' </summary>
        Public ReadOnly Property Volume() As UnitManagement.Volume
            Get
                Return GetProperty(_VolumeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds an enum despite the Id suffix in its name. It is loaded through GetEnum from
        ''' BackToBackOrderingMethodId.
        ''' </summary>
        Private Shared ReadOnly _BackToBackOrderingMethodIdProperty As PropertyInfo(Of Core.Enumerations.BackToBackOrderingMethod) = RegisterProperty(Of Core.Enumerations.BackToBackOrderingMethod)(Function(c) c.BackToBackOrderingMethodId)
        ''' <summary>
        ''' Returns the BackToBackOrderingMethod
        ''' </summary>
        Public ReadOnly Property BackToBackOrderingMethodId() As Enumerations.BackToBackOrderingMethod
            Get
                Return GetProperty(_BackToBackOrderingMethodIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from MinimumMarkup. How the value is applied depends on MinimumMarkupMethod,
        ''' which is stored separately.
        ''' </summary>
        Private Shared ReadOnly _MinimumMarkupProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MinimumMarkup)
        ''' <summary>
        ''' Returns the mimimum markup
        ''' </summary>
        Public ReadOnly Property MinimumMarkup() As Decimal
            Get
                Return GetProperty(_MinimumMarkupProperty)
            End Get
        End Property

        Private Shared ReadOnly _MinimumMarkupMethodProperty As PropertyInfo(Of Core.Enumerations.MinimumInventoryMarkupMethod) = RegisterProperty(Of Core.Enumerations.MinimumInventoryMarkupMethod)(Function(c) c.MinimumMarkupMethod)
        ''' <summary>
        ''' Returns the method for calculating a mimimum markup
        ''' </summary>
        Public ReadOnly Property MinimumMarkupMethod() As Enumerations.MinimumInventoryMarkupMethod
            Get
                Return GetProperty(_MinimumMarkupMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' Product id of the replacement product. Zero means there is none, and
        ''' GetReplacementProductDetailInfo and the recursive lookup stop the chain when they reach
        ''' zero.
        ''' </summary>
        Private Shared ReadOnly _ReplacementProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ReplacementProduct)
        ''' <summary>
        ''' Returns the Replacement Product
        ''' </summary>
        Public ReadOnly Property ReplacementProduct() As Integer
            Get
                Return GetProperty(_ReplacementProductProperty)
            End Get
        End Property

        ''' <summary>
        ''' Product id this product is sourced from. Zero means there is none, and in that case
        ''' SourceFromProductRatio returns Nothing before it looks at the ratio method.
        ''' </summary>
        Private Shared ReadOnly _SourceFromProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceFromProduct)
        ''' <summary>
        ''' Returns the source from product
        ''' </summary>
        Public ReadOnly Property SourceFromProduct() As Integer
            Get
                Return GetProperty(_SourceFromProductProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded through GetEnum from SourceFromProductChoiceId. SourceFromProductRatio does not
        ''' read it; only the ratio method affects that property.
        ''' </summary>
        Private Shared ReadOnly _SourceFromProductMethodChoiceProperty As PropertyInfo(Of Core.Enumerations.SourceFromProductChoice) = RegisterProperty(Of Core.Enumerations.SourceFromProductChoice)(Function(c) c.SourceFromProductMethodChoice)
        ''' <summary>
        ''' Returns the ratio method choice
        ''' </summary>
        Public ReadOnly Property SourceFromProductMethodChoice() As Enumerations.SourceFromProductChoice
            Get
                Return GetProperty(_SourceFromProductMethodChoiceProperty)
            End Get
        End Property

        ''' <summary>
        ''' SourceFromProductRatio reads this value to choose its branch, and DataPortal_Fetch reads
        ''' it to decide whether to load the stored ratio, so it must be loaded before that
        ''' decision.
        ''' </summary>
        Private Shared ReadOnly _SourceFromProductRatioMethodProperty As PropertyInfo(Of Core.Enumerations.SourceFromProductRatioMethod) = RegisterProperty(Of Core.Enumerations.SourceFromProductRatioMethod)(Function(c) c.SourceFromProductRatioMethod)
        ''' <summary>
        ''' Returns the source from product ratio method
        ''' </summary>
        Public ReadOnly Property SourceFromProductRatioMethod() As Enumerations.SourceFromProductRatioMethod
            Get
                Return GetProperty(_SourceFromProductRatioMethodProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded only when the ratio method is Custom. For any other method this field is never
        ''' loaded, and the getter computes or short-circuits instead.
        ''' </summary>
        Private Shared ReadOnly _SourceFromProductRatioProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.SourceFromProductRatio)
        ''' <summary>
        ''' Returns the source from product ratio
        ''' </summary>
        Public ReadOnly Property SourceFromProductRatio() As Nullable(Of Decimal)
            Get
                ' Returns Nothing when there is no source product. For example, SourceFromProduct
                ' = 0 gives Nothing whatever the ratio method is.
                If SourceFromProduct = 0 Then
                    Return Nothing
                Else
                    If SourceFromProductRatioMethod = Enumerations.SourceFromProductRatioMethod.UnitOfMeasure Then
                        ' The unit-of-measure branch fetches the source product through
                        ' DetailInfoCache. This triggers that product's ProductUnitOfMeasures lazy
                        ' load on first use.
                        Dim objProduct As ProductDetailInfo = DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(SourceFromProduct)
                        ' Asks the source product's unit-of-measure list for the factor ratio
                        ' keyed by this product's own base UOM id, then unwraps the nullable
                        ' result with .Value. A Nothing result therefore raises an exception
                        ' instead of returning Nothing.
                        Return objProduct.ProductUnitOfMeasures.GetUnitOfMeasureFactorRatio(ProductUnitOfMeasures.BaseUOM.Id).Value
                    Else
                        ' Reached for every ratio method other than UnitOfMeasure. The stored
                        ' value exists only for Custom, because the fetch skips loading it
                        ' otherwise.
                        Return GetProperty(_SourceFromProductRatioProperty)
                    End If
                End If
            End Get
        End Property

        Private Shared ReadOnly _ReplacementProductPromptProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ReplacementProductPrompt)
        ''' <summary>
        ''' Returns the Replacement Product Prompt
        ''' </summary>
        Public ReadOnly Property ReplacementProductPrompt() As Boolean
            Get
                Return GetProperty(_ReplacementProductPromptProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsGiftCardProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsGiftCard)
        ''' <summary>
        ''' Returns if the Give Card is selected
        ''' </summary>
        Public ReadOnly Property IsGiftCard() As Boolean
            Get
                Return GetProperty(_IsGiftCardProperty)
            End Get
        End Property

        Private Shared ReadOnly _AlternateProductsExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AlternateProductsExist)
        ''' <summary>
        ''' Returns if there are any alternate products
        ''' </summary>
        Public ReadOnly Property AlternateProductsExist() As Boolean
            Get
                Return GetProperty(_AlternateProductsExistProperty)
            End Get
        End Property


        Private Shared ReadOnly _AssociatedProductsExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AssociatedProductsExist)
        ''' <summary>
        ''' Returns if there are any associated products
        ''' </summary>
        Public ReadOnly Property AssociatedProductsExist() As Boolean
            Get
                Return GetProperty(_AssociatedProductsExistProperty)
            End Get
        End Property

        ''' <summary>
        ''' Location Dictionary used for calculating stock levels
        ''' </summary>
        Private _ProductLocationDictionary As Dictionary(Of Integer, Inventory.ProductLocationDetailInfo)
        ''' <summary>
        ''' A lookup keyed by location id, built once from ProductLocations on first use and then
        ''' reused by every per-location and all-location stock method.
        ''' </summary>
        Private ReadOnly Property ProductLocationDictionary() As Dictionary(Of Integer, Inventory.ProductLocationDetailInfo)
            Get
                If _ProductLocationDictionary Is Nothing Then
                    ' ToDictionary throws if two locations share an Id. This is also the moment
                    ' the ProductLocations list is first fetched, if nothing has read it yet.
                    _ProductLocationDictionary = ProductLocations.ToDictionary(Function(k) k.Id,
                                                                                            Function(v) v)
                End If
                ' Stays the same map for the life of this object, so stock figures reflect the
                ' locations as they were when first loaded.
                Return _ProductLocationDictionary
            End Get
        End Property

        ''' <summary>
        ''' Note this is constant for the entire life-time of the product, but each time a location is added or removed this needs to be flushed.
        ''' </summary>
        Private Shared ReadOnly _ProductLocationsProperty As PropertyInfo(Of ProductLocationDetailInfoList) = RegisterProperty(Of ProductLocationDetailInfoList)(Function(c) c.ProductLocations)
        ''' <summary>
        ''' List of product locations
        ''' </summary>
        ''' <returns>Product Location Details List Type Object of Location</returns>
        Public ReadOnly Property ProductLocations() As ProductLocationDetailInfoList
            Get
                ' The lazy-load pattern shared by the child lists: FieldExists is False until the
                ' first read, which runs GetList(Id) once and stores the result. Later reads
                ' return the same instance without another query.
                If Not FieldManager.FieldExists(_ProductLocationsProperty) Then
                    LoadProperty(_ProductLocationsProperty, ProductLocationDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_ProductLocationsProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductUnitOfMeasuresProperty As PropertyInfo(Of ProductUnitOfMeasureDetailInfoList) = RegisterProperty(Of ProductUnitOfMeasureDetailInfoList)(Function(c) c.ProductUnitOfMeasures)
        ''' <summary>
        ''' List of associated UnitOfMeasure
        ''' </summary>
        ''' <returns>Product Unit Of Measure Details List Type Object of Unit Of Measure</returns>
        Public ReadOnly Property ProductUnitOfMeasures() As ProductUnitOfMeasureDetailInfoList
            Get
                ' Lazily loaded the same way as ProductLocations. SourceFromProductRatio reads
                ' this list on the source product and reads BaseUOM from this product's list.
                If Not FieldManager.FieldExists(_ProductUnitOfMeasuresProperty) Then
                    LoadProperty(_ProductUnitOfMeasuresProperty, ProductUnitOfMeasureDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_ProductUnitOfMeasuresProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductSuppliersProperty As PropertyInfo(Of ProductSupplierDetailInfoList) = RegisterProperty(Of ProductSupplierDetailInfoList)(Function(c) c.ProductSuppliers)
        ''' <summary>
        ''' List of associated Suppliers for the Product
        ''' </summary>
        ''' <returns>Product Supplier Details List Type Object of Supplier</returns>
        Public ReadOnly Property ProductSuppliers() As ProductSupplierDetailInfoList
            Get
                ' Fetched once per object on first access by product Id and then reused.
                If Not FieldManager.FieldExists(_ProductSuppliersProperty) Then
                    LoadProperty(_ProductSuppliersProperty, ProductSupplierDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_ProductSuppliersProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductCustomersProperty As PropertyInfo(Of ProductCustomerDetailInfoList) = RegisterProperty(Of ProductCustomerDetailInfoList)(Function(c) c.ProductCustomers)
        ''' <summary>
        ''' List of associated Customers of product
        ''' </summary>
        ''' <returns>Product Customer Details List Type Object of Customer</returns>
        Public ReadOnly Property ProductCustomers() As ProductCustomerDetailInfoList
            Get
                ' Fetched once per object on first access by product Id and then reused.
                If Not FieldManager.FieldExists(_ProductCustomersProperty) Then
                    LoadProperty(_ProductCustomersProperty, ProductCustomerDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_ProductCustomersProperty)
            End Get
        End Property

        Private Shared ReadOnly _ProductPricesProperty As PropertyInfo(Of ProductPriceDetailInfoList) = RegisterProperty(Of ProductPriceDetailInfoList)(Function(c) c.ProductPrices)
        ''' <summary>
        ''' List of associated Prices for the product
        ''' </summary>
        ''' <returns>Product Price Details List Type Object of Prices</returns>
        Public ReadOnly Property ProductPrices() As ProductPriceDetailInfoList
            Get
                ' Loaded once with GetList(Id). GetProductPrices instead queries with a unit of
                ' measure, tax flag and tax code on every call, without caching.
                If Not FieldManager.FieldExists(_ProductPricesProperty) Then
                    LoadProperty(_ProductPricesProperty, ProductPriceDetailInfoList.GetList(Id))
                End If
                Return GetProperty(_ProductPricesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set from the computed IsAssembly column, which is true only when an Assembly row for the
        ''' product has both CurrentVersion and CanManufacture true. GetStockManufacturable requires
        ''' it.
        ''' </summary>
        Private Shared ReadOnly _IsAssemblyProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsAssembly)
        ''' <summary>
        ''' Returns if the control is assembly control
        ''' </summary>
        Public ReadOnly Property IsAssembly() As Boolean
            Get
                Return GetProperty(_IsAssemblyProperty)
            End Get
        End Property

        ''' <summary>
        ''' Returns the assembly details of the product
        ''' </summary>
        Public ReadOnly Property AssemblyDetails() As AssemblyDetailInfo
            Get
                ' Resolved through DetailInfoCache with AssemblyDetailInfo.GetObjectByProduct as
                ' the loader, keyed by this product's Id rather than by an assembly id.
                Return DetailInfoCache.GetCache.GetObject(Id, AddressOf AssemblyDetailInfo.GetObjectByProduct)
            End Get
        End Property


        ''' <summary>
        ''' Stays False unless DataPortal_Fetch actually read a row. A product fetched with an
        ''' unknown id, or with id 0 from an unmatched code, keeps False and all stock figures stay
        ''' zero.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

        Public ReadOnly Property IsAllocatable() As Boolean
            Get
                ' True only for a product that both diminishes stock and was found in the
                ' database. For example, a non-stock service item returns False even after a valid
                ' fetch.
                Return IsDiminishingStock AndAlso IsValid
            End Get
        End Property

        Private Shared ReadOnly _AllowUnitCostEditingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowUnitCostEdit)
        ''' <summary>
        ''' Returns if the control Allow Unit Cost Edit option is selected
        ''' </summary>
        Public ReadOnly Property AllowUnitCostEdit() As Boolean
            Get
                ' Diminishing-stock products never allow unit cost editing; the stored
                ' AllowUnitCostEdit flag is returned only for products that do not diminish stock.
                If IsDiminishingStock Then Return False
                Return GetProperty(_AllowUnitCostEditingProperty)
            End Get
        End Property

#Region " Product Pricing "

        ''' <summary>
        ''' Not loaded by the fetch. It is filled on first read from GetAverageCost.
        ''' </summary>
        Private Shared ReadOnly _AverageUnitCostProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.AverageUnitCost)
        ''' <summary>
        ''' Average Unit Cost for the product
        ''' </summary>
        ''' <returns>Decimal Type Object of unit cost</returns>
        Public ReadOnly Property AverageUnitCost() As Nullable(Of Decimal)
            Get
                If Not FieldManager.FieldExists(_AverageUnitCostProperty) Then
                    ' Runs GetAverageCost once. Because FieldExists becomes True after
                    ' LoadProperty even when the value is Nothing, a Nothing result is cached as
                    ' well and is not queried again.
                    LoadProperty(_AverageUnitCostProperty, GetAverageCost(Id))
                End If
                Return GetProperty(_AverageUnitCostProperty)
            End Get
        End Property

        Private Shared ReadOnly _LastPurchaseUnitCostProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.LastPurchaseUnitCost)
        ''' <summary>
        ''' Last purchase Unit Cost for the product
        ''' </summary>
        ''' <returns>Decimal Type Object of unit cost</returns>
        Public ReadOnly Property LastPurchaseUnitCost() As Nullable(Of Decimal)
            Get
                If Not FieldManager.FieldExists(_LastPurchaseUnitCostProperty) Then
                    ' Computed once from the most recent posted purchase invoice line and cached
                    ' for the object's lifetime, including a Nothing result.
                    LoadProperty(_LastPurchaseUnitCostProperty, GetLastPurchaseCost(Id))
                End If
                Return GetProperty(_LastPurchaseUnitCostProperty)

            End Get
        End Property

        Private Shared ReadOnly _MinimumPurchaseUnitCostProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MinimumPurchaseUnitCost)
        ''' <summary>
        ''' Minimum purchase Unit Cost for the product
        ''' </summary>
        ''' <returns>Decimal Type Object of unit cost</returns>
        Public ReadOnly Property MinimumPurchaseUnitCost() As Nullable(Of Decimal)
            Get
                If Not FieldManager.FieldExists(_MinimumPurchaseUnitCostProperty) Then
                    ' Filled once by GetMinimumPurchaseCost, which runs the shared aggregate query
                    ' with MIN.
                    LoadProperty(_MinimumPurchaseUnitCostProperty, GetMinimumPurchaseCost(Id))
                End If
                Return GetProperty(_MinimumPurchaseUnitCostProperty)
            End Get
        End Property


        Private Shared ReadOnly _MaximumPurchaseUnitCostProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.MaximumPurchaseUnitCost)
        ''' <summary>
        ''' Maximum purchase Unit Cost for the product
        ''' </summary>
        ''' <returns>Decimal Type Object of unit cost</returns>
        Public ReadOnly Property MaximumPurchaseUnitCost() As Nullable(Of Decimal)
            Get
                If Not FieldManager.FieldExists(_MaximumPurchaseUnitCostProperty) Then
                    ' Filled once by GetMaximumPurchaseCost, which runs the shared aggregate query
                    ' with MAX.
                    LoadProperty(_MaximumPurchaseUnitCostProperty, GetMaximumPurchaseCost(Id))
                End If
                Return GetProperty(_MaximumPurchaseUnitCostProperty)
            End Get
        End Property

        Private Shared ReadOnly _StructuredProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StructuredProduct)
        ''' <summary>
        ''' Returns the structured product
        ''' </summary>
        Public ReadOnly Property StructuredProduct() As Integer
            Get
                ' Loaded from StructuredProductId and held as an integer id.
                Return GetProperty(_StructuredProductProperty)
            End Get
        End Property

        Private Shared ReadOnly _StructuresProperty As PropertyInfo(Of ObjectModel.ReadOnlyCollection(Of Inventory.StructureInfo)) = RegisterProperty(Of ObjectModel.ReadOnlyCollection(Of Inventory.StructureInfo))(Function(c) c.Structures)
        ''' <summary>
        ''' Returns the structures
        ''' </summary>
        Public ReadOnly Property Structures() As ObjectModel.ReadOnlyCollection(Of Inventory.StructureInfo)
            Get
                If Not FieldManager.FieldExists(_StructuresProperty) Then
                    ' Materialises the structure list into a ReadOnlyCollection on first access,
                    ' so callers get a fixed snapshot that cannot be added to.
                    LoadProperty(_StructuresProperty, StructureInfoList.GetProductStructureList(Id).ToList.AsReadOnly)
                End If

                Return GetProperty(_StructuresProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Check if the product has Supplier Specials for specific date
        ''' </summary>
        Public Function HasSupplierSpecialPrices(ByVal transactionDate As Date?) As Boolean
            ' Builds named parameters so that the product id, the date and the true value are sent
            ' as query parameters rather than being formatted into the SQL text.
            Dim arguments As New Dictionary(Of String, Object)
            arguments.Add("@ProductId", Id)
            arguments.Add("@TransactionDate", transactionDate)
            arguments.Add("@TrueValue", True)

            ' The format only injects fixed table and column names. The query looks for an active
            ' special-price header whose detail line names this product and whose StartDate to
            ' EndDate range includes the date, with both ends inclusive.
            Return Data.ScalarCommand.RecordExists(String.Format("SELECT NULL 
        FROM {0} SPD 
        INNER JOIN {1} SP
          ON SPD.{2} = SP.{3}
        WHERE {4} = @ProductId
        AND {5} <= @TransactionDate
        AND {6} >= @TransactionDate
        AND {7} = @TrueValue", "[cr].[SpecialPriceDetail]", "[cr].[SpecialPrice]",
                                                   "SpecialPriceId", "SpecialPriceId",
                                                   "ProductId", "StartDate",
                                                   "EndDate", "IsActive"), arguments)

        End Function

        ''' <summary>
        ''' Returns the first Picture for the product
        ''' </summary>
        Public Function GetFirstPicture() As Drawing.Image
            Dim arguments As New Dictionary(Of String, Object)
            arguments.Add("@Id", Id)
            ' Filters on the full type name of Product, not of this read-only class, so only
            ' pictures stored against that parent type name are found.
            arguments.Add("@ParentTypeFullName", GetType(Product).FullName)

            ' Takes the picture with the lowest SortOrder, and PictureId breaks ties, so the
            ' result is deterministic when several pictures share a sort order.
            Dim pictureData As Byte() = Data.ScalarCommand.Execute(Of Byte())(String.Format("SELECT TOP 1 {0} 
FROM {1} 
WHERE {2} = @Id
AND {3} = @ParentTypeFullName
ORDER BY {4}, {5}",
                                   {"Picture",
                                   "[cm].[Picture]",
                                   "ParentId",
                                   "ParentTypeFullName",
                                   "SortOrder",
                                   "PictureId"}),
                              arguments)

            ' With no matching row the byte array is Nothing and the method returns Nothing
            ' instead of an image.
            If pictureData IsNot Nothing Then
                ' The stream must stay open for the lifetime of the returned image.
                Dim memoryStream = New System.IO.MemoryStream(pictureData)
                Return Drawing.Image.FromStream(memoryStream)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Current UnitOfMeasure
        ''' </summary>
        Private _currentUnitOfMeasure As Integer = 0
        Private _productLoc As ProductLocationDetailInfoList = Nothing
        ''' <summary>
        ''' Returns locations assigned to parent product
        ''' </summary>
        ''' <param name="unitOfMeasureId">Unit of measure</param>
        ''' <returns>List of Locations for a product</returns>
        ''' <remarks>Locations are refreshed when ever the unit of measure changes.</remarks>
        Public Function GetProductLocations(ByVal unitOfMeasureId As Integer) As ProductLocationDetailInfoList

            ' Refetches when the unit of measure differs from the last call, or whenever it is 0.
            ' For example, calls with 5, 5 and 7 query twice, but calls with 0 and 0 query twice
            ' because zero never reuses the stored list.
            If _currentUnitOfMeasure <> unitOfMeasureId OrElse unitOfMeasureId = 0 Then
                _productLoc = ProductLocationDetailInfoList.GetList(Id, unitOfMeasureId)
                _currentUnitOfMeasure = unitOfMeasureId
            End If
            ' The returned list is shared across calls with the same non-zero unit of measure, so
            ' callers see the same instance until the unit changes.
            Return _productLoc
        End Function

        ''' <summary>
        ''' Returns the last cost of the product in stock
        ''' </summary>
        ''' <param name="locationId">Location</param>
        Public Function GetLastCost(ByVal locationId As Integer) As Decimal
            ' Searches the lazily loaded ProductLocations list by location Id, not the dictionary,
            ' so it works even before any stock method has built the map.
            Dim location = ProductLocations.FirstOrDefault(Function(pl) pl.Id = locationId)
            If location Is Nothing Then
                ' A location not held for this product is treated as an error instead of returning
                ' zero. This constructor stores the message text as the parameter name.
                Throw New ArgumentOutOfRangeException("Invalid location passed to GetLastCost function")
            Else
                Return location.LastPurchaseCost
            End If
        End Function

        ''' <summary>
        ''' Returns Product Price Details List Type Object of Prices of a Product for passed parameters
        ''' </summary>
        ''' <returns>Product Price Details List Type Object</returns>
        ''' <param name="unitOfMeasureId">Default Unit of Measure Identity</param>
        ''' <param name="inclusive">Boolean value which indicates either price is inclusive.</param>
        ''' <remarks>
        ''' <para>Calls Function "GetList" of ProductPriceDetailInfo class for GET Operation by passing parameters to that function.</para>
        ''' </remarks>
        Public Function GetProductPrices(ByVal unitOfMeasureId As Integer, ByVal inclusive As Boolean, Optional ByVal TaxCodeId As Integer = 0) As ProductPriceDetailInfoList
            ' Each call runs a new query with these arguments; unlike the ProductPrices property,
            ' nothing is cached on this object.
            Return ProductPriceDetailInfoList.GetList(Id, unitOfMeasureId, inclusive, TaxCodeId)
        End Function

        ''' <summary>
        ''' Returns if the product is serial or lot tracked
        ''' </summary>
        Public Function IsTrackingRequired(ByVal StockIn As Boolean) As Boolean
            'Check if it requires tracking on the first level

            If Licensing.LicenseRights.ModuleRights.HasSerialTracked OrElse Licensing.LicenseRights.ModuleRights.HasLotTracked Then
                ' Needs a serial or lot licence, a serial- or lot-tracked product, and tracking
                ' allowed for the direction. For example, StockIn = True with
                ' AllowTrackingOnStockIn False and AllowTrackingOnStockOut True returns False,
                ' while the same flags with StockIn = False return True.
                If (Me.IsSerialTracked OrElse Me.IsLotTracked) AndAlso ((Me.AllowTrackingOnStockIn AndAlso StockIn) OrElse (Me.AllowTrackingOnStockOut AndAlso (StockIn = False))) Then
                    Return True
                End If
            End If
            Return False
        End Function

        Public Function DoesTrackingNeedUpdating() As Boolean
            'Check if it requires tracking on the first level
            If Licensing.LicenseRights.ModuleRights.HasSerialTracked OrElse Licensing.LicenseRights.ModuleRights.HasLotTracked Then
                ' Ignores direction: unlike IsTrackingRequired, the licence and the product's
                ' tracking flags alone decide the result.
                If (Me.IsSerialTracked OrElse Me.IsLotTracked) Then
                    Return True
                End If
            End If

            Return False
        End Function

#Region " Get Sales Price "

        Public Function GetSalesPrice(ByVal customer As Debtors.CustomerDetailInfo,
                                      ByVal transactionDate As Date,
                                      ByVal quantity As Decimal,
                                      ByVal discountPercentage As Decimal,
                                      ByVal pricePrecision As Integer,
                                      ByVal alwaysUseSpecialPrice As Boolean,
                                      ByVal TransactionExchangeRate As Decimal,
                                      ByVal TaxCodeId As Integer) As Core.Transaction.PricingEngine.PriceInfo

            ' Passes this product into the pricing engine together with the customer and the other
            ' arguments, and returns the engine's PriceInfo unchanged.
            Return Core.Transaction.PricingEngine.GetSalesPrice(customer,
                                                           Me,
                                                           transactionDate,
                                                           quantity,
                                                           discountPercentage,
                                                           pricePrecision,
                                                           alwaysUseSpecialPrice,
                                                           TransactionExchangeRate, TaxCodeId)

        End Function

        Public Function GetSalesPrice(ByVal job As JobCosting.JobDetailInfo,
                                      ByVal transactionDate As Date,
                                      ByVal quantity As Decimal,
                                      ByVal discountPercentage As Decimal,
                                      ByVal pricePrecision As Integer,
                                      ByVal alwaysUseSpecialPrice As Boolean,
                                      ByVal TransactionExchangeRate As Decimal,
                                      ByVal TaxCodeId As Integer, ByVal ignoreSpecialPricing As Boolean) As Core.Transaction.PricingEngine.PriceInfo

            ' The job overload adds ignoreSpecialPricing, which the customer overload has no
            ' parameter for.
            Return Core.Transaction.PricingEngine.GetSalesPrice(job,
                                                           Me,
                                                           transactionDate,
                                                           quantity,
                                                           discountPercentage,
                                                           pricePrecision,
                                                           alwaysUseSpecialPrice,
                                                           TransactionExchangeRate, TaxCodeId, ignoreSpecialPricing)

        End Function

        ''' <summary>
        ''' Calculates the sales price for the product
        ''' </summary>
        ''' <param name="customer">The customer to which the sales transaction is being made</param>
        ''' <param name="transactionDate">The date of the transaction being processed</param>
        Public Function GetSalesPrice(ByVal serviceItem As Service.ServiceItemDetailInfo,
                                      ByVal customer As Debtors.CustomerDetailInfo,
                                      ByVal priority As Common.PriorityDetailInfo,
                                      ByVal transactionDate As Date,
                                      ByVal quantity As Decimal,
                                      ByVal discountPercentage As Decimal,
                                      ByVal pricePrecision As Integer,
                                      ByVal alwaysUseSpecialPrice As Boolean,
                                      ByVal TransactionExchangeRate As Decimal,
                                      ByVal TaxCodeId As Integer) As Core.Transaction.PricingEngine.PriceInfo

            ' The service overload passes the service item and customer before this product, with
            ' the priority placed after it, matching the engine overload's parameter order.
            Return Core.Transaction.PricingEngine.GetSalesPrice(serviceItem,
                                                           customer,
                                                           Me,
                                                           priority,
                                                           transactionDate,
                                                           quantity,
                                                           discountPercentage,
                                                           pricePrecision,
                                                           alwaysUseSpecialPrice,
                                                           TransactionExchangeRate, TaxCodeId)

        End Function

#End Region

#Region " Get Purchase Price "

        ''' <summary>
        ''' Returns the purchase price
        ''' </summary>
        <Obsolete>
        Public Function GetPurchasePrice(ByVal supplier As Creditors.SupplierDetailInfo,
                                 ByVal transactionDate As Date,
                                 ByVal quantity As Decimal,
                                 ByVal unitOfMeasureId As Integer,
                                 ByVal UnitOfMeasureFactor As Decimal,
                                 ByVal pricePrecision As Integer,
                                 ByVal TransactionExchangeRate As Decimal,
                                 ByVal TaxCodeId As Integer,
                                 Optional ByVal IgnoreSpecialPricing As Boolean = False) As Core.Transaction.PricingEngine.PriceInfo

            ' Forwards with Nothing as the location. For an Integer parameter Visual Basic
            ' converts Nothing to 0, so this overload always prices with location 0.
            Return GetPurchasePrice(supplier,
                                    transactionDate,
                                    quantity,
                                    unitOfMeasureId,
                                    UnitOfMeasureFactor,
                                    pricePrecision,
                                    TransactionExchangeRate,
                                    TaxCodeId,
                                    IgnoreSpecialPricing,
                                    Nothing)

        End Function

        ''' <summary>
        ''' Returns the purchase price
        ''' </summary>
        Public Function GetPurchasePrice(ByVal supplier As Creditors.SupplierDetailInfo,
                                         ByVal transactionDate As Date,
                                         ByVal quantity As Decimal,
                                         ByVal unitOfMeasureId As Integer,
                                         ByVal unitOfMeasureFactor As Decimal,
                                         ByVal pricePrecision As Integer,
                                         ByVal transactionExchangeRate As Decimal,
                                         ByVal taxCodeId As Integer,
                                         ByVal ignoreSpecialPricing As Boolean,
                                         ByVal locationId As Integer) As Core.Transaction.PricingEngine.PriceInfo

            ' Delegates all purchase pricing to the engine, passing this product and the location
            ' as the last argument.
            Return Core.Transaction.PricingEngine.GetPurchasePrice(supplier,
                                                                Me,
                                                                transactionDate,
                                                                quantity,
                                                                unitOfMeasureId,
                                                                unitOfMeasureFactor,
                                                                pricePrecision,
                                                                transactionExchangeRate,
                                                                taxCodeId,
                                                                ignoreSpecialPricing, locationId)
        End Function

#End Region

        Public Shared Function GetProductDetailsViaBarcode(ByVal barcode As String) As Core.Transaction.BarcodeFinder.ProductBarcodeInfo
            ' A shared entry point with no product instance involved; the barcode finder does all
            ' the work.
            Return Core.Transaction.BarcodeFinder.FindProduct(barcode)
        End Function

#Region " Unit Cost Methods "

        Public Function GetUnitCost(ByVal Location As Integer,
                                    ByVal QuantityIn As Decimal,
                                    ByVal QuantityOut As Decimal,
                                    Optional ByVal TransactionUnitCost As Decimal? = Nothing,
                                    Optional ByVal SerialNumberIds As ObjectModel.ReadOnlyCollection(Of Integer) = Nothing) As Decimal

            ' Collapses the two quantities into a net movement. For example, QuantityIn 0 and
            ' QuantityOut 5 passes -5 to the costing engine.
            Return Core.Transaction.CostingEngine.GetUnitCost(Me, Location, QuantityIn - QuantityOut, TransactionUnitCost, SerialNumberIds)

        End Function

        Public Function GetStockCost(ByVal Location As Integer,
                                     ByVal QuantityIn As Decimal,
                                     ByVal QuantityOut As Decimal,
                                     ByVal TransactionUnitCost As Decimal?,
                                     ByVal SerialNumberIds As ObjectModel.ReadOnlyCollection(Of Integer)) As Decimal

            ' For a net outflow the engine's result is negated. For example, in 2 and out 5 passes
            ' -3 to GetCost and returns minus whatever GetCost gives for -3; a net of 0 takes the
            ' first branch.
            If QuantityIn - QuantityOut >= 0 Then
                Return Core.Transaction.CostingEngine.GetCost(Me, Location, QuantityIn - QuantityOut, TransactionUnitCost, SerialNumberIds)
            Else
                Return -Core.Transaction.CostingEngine.GetCost(Me, Location, QuantityIn - QuantityOut, TransactionUnitCost, SerialNumberIds)
            End If

        End Function

#End Region

#Region " Order Unit Cost Methods "

        Friend Sub GetOrderTransactionCost(ByVal documentTransactionType As Core.Enumerations.TransactionType,
                                           ByVal SourceOrderLineId As Integer,
                                           ByVal Quantity As Decimal,
                                           ByRef TotalCost As Decimal,
                                           ByRef HistoricalQuantity As Decimal,
                                           Optional ByVal overrideTransactionType As Enumerations.TransactionType = Enumerations.TransactionType.Journal)

            ' Picks the database function for the document type and lets TransactionHelper.GetCost
            ' fill the ByRef TotalCost and HistoricalQuantity. A type with no Case, such as
            ' Journal, runs nothing, so both outputs keep the values the caller passed in.
            Select Case documentTransactionType
                Case Enumerations.TransactionType.SalesInvoice
                    ' A sales invoice takes its cost from the delivery-cost function for the
                    ' source order line, so the invoice is costed from the delivery side.
                    Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [dr].[getSalesDeliveryCost](@SourceOrderLineId)",
                                                                                                    SourceOrderLineId, Quantity, TotalCost, HistoricalQuantity)

                Case Enumerations.TransactionType.SalesDelivery
                    ' The reverse pairing: a sales delivery takes its cost from the invoice-cost
                    ' function.
                    Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [dr].[getSalesInvoiceCost](@SourceOrderLineId)",
                                                                                                    SourceOrderLineId, Quantity, TotalCost, HistoricalQuantity)

                Case Enumerations.TransactionType.SalesCredit
                    'There are 2 possible ways to get cost for SalesCredit i.e. SalesDeliveryReturn OR SalesInvoiceCredit
                    'The correct methid to call depends on the value passed through the overrideTransactionType
                    If overrideTransactionType = Enumerations.TransactionType.SalesInvoice Then
                        ' Only an override of SalesInvoice selects the invoice-credit function.
                        ' The default Journal override, and every other value, falls to the
                        ' return-cost function.
                        Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [dr].[getSalesInvoiceCreditCost](@SourceOrderLineId)",
                                                                                                    SourceOrderLineId, Quantity, TotalCost, HistoricalQuantity)
                    Else
                        ' The fallback for any SalesCredit whose override is not SalesInvoice.
                        Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [dr].[getSalesReturnCost](@SourceOrderLineId)",
                                                                                                        SourceOrderLineId, Quantity, TotalCost, HistoricalQuantity)
                    End If


                Case Enumerations.TransactionType.SalesReturn
                    'There are 2 possible ways to get cost for SalesReturn i.e. SalesCredit OR DeliveryReturnSale
                    'The correct methid to call depends on the value passed through the overrideTransactionType
                    If overrideTransactionType = Enumerations.TransactionType.SalesCredit Then
                        ' A sales return is costed from the credit-cost function only when the
                        ' override is SalesCredit; otherwise the delivery-return function is used.
                        Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [dr].[getSalesCreditCost](@SourceOrderLineId)",
                                                                                                       SourceOrderLineId, Quantity, TotalCost, HistoricalQuantity)
                    Else
                        Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [dr].[getSalesDeliveryReturnCost](@SourceOrderLineId)",
                                                                                                        SourceOrderLineId, Quantity, TotalCost, HistoricalQuantity)
                    End If

                Case Enumerations.TransactionType.PurchaseInvoice
                    ' A purchase invoice reads the delivery stock value for the source line.
                    Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [cr].[getPurchaseDeliveryStockValue](@SourceOrderLineId)",
                                                                                                SourceOrderLineId, Quantity, TotalCost, HistoricalQuantity)

                Case Enumerations.TransactionType.PurchaseDelivery
                    ' A purchase delivery reads the invoice unit-cost function, the reverse of the
                    ' purchase invoice case.
                    Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [cr].[getPurchaseInvoiceUnitCost](@SourceOrderLineId)",
                                                                                                    SourceOrderLineId, Quantity, TotalCost, HistoricalQuantity)

                Case Enumerations.TransactionType.PurchaseReturn
                    'There are 2 possible ways to get cost for PurchaseReturn i.e. PurchaseCredit OR PurchaseDeliveryReturn
                    'The correct methid to call depends on the value passed through the overrideTransactionType
                    If overrideTransactionType = Enumerations.TransactionType.PurchaseCredit Then
                        ' A PurchaseCredit override selects the credit stock value; any other
                        ' override, including the default Journal, uses the delivery-return stock
                        ' value.
                        Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [cr].[getPurchaseCreditStockValue](@SourceOrderLineId)",
                                                                                                        SourceOrderLineId, Quantity, TotalCost, HistoricalQuantity)
                    Else
                        Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [cr].[getPurchaseDeliveryReturnStockValue](@SourceOrderLineId)",
                                                                                                        SourceOrderLineId, Quantity, TotalCost, HistoricalQuantity)
                    End If

                Case Enumerations.TransactionType.PurchaseCredit
                    'There are 2 possible ways to get cost for PurchaseCredit i.e. PurchaseDeliveryReturn OR PurchaseReturn
                    'The correct methid to call depends on the value passed through the overrideTransactionType
                    If overrideTransactionType = Enumerations.TransactionType.PurchaseInvoice Then
                        ' Only a PurchaseInvoice override selects the invoice-credit stock value;
                        ' all other overrides fall back to the purchase return stock value.
                        Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [cr].[getPurchaseInvoiceCreditStockValue](@SourceOrderLineId)",
                                                                                                       SourceOrderLineId, Quantity, TotalCost, HistoricalQuantity)
                    Else
                        Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [cr].[getPurchaseReturnStockValue](@SourceOrderLineId)",
                                                                                                       SourceOrderLineId, Quantity, TotalCost, HistoricalQuantity)
                    End If


            End Select

        End Sub

        ''' <summary>
        ''' Get cost for sales cedit and purchase credit in case the credit is against a invoice...
        ''' </summary>
        ''' <param name="documentTransactionType">The Transaction for which cost is needed e.g. Sales Delivery should be passed</param>
        ''' <param name="SourceOrderLineId">This is the TransactionLine.ID to calucalte cost for</param>
        ''' <param name="sourceTransactionType">Transaction type represented by the transaction line</param>
        ''' <param name="sourceLineId">Source line Id</param>
        ''' <param name="Quantity">Quantity for which TotalCost is needed</param>
        ''' <param name="TotalCost">Total cost/value for the quantity in the transaction line (Output)</param>
        ''' <param name="HistoricalQuantity"> Quantity acutally used to generate the cost (Output)</param>
        Friend Sub GetTransactionCost(ByVal documentTransactionType As Core.Enumerations.TransactionType,
                                      ByVal SourceOrderLineId As Integer,
                                      ByVal sourceTransactionType As Core.Enumerations.TransactionType,
                                      ByVal sourceLineId As Integer,
                                      ByVal Quantity As Decimal,
                                      ByRef TotalCost As Decimal,
                                      ByRef HistoricalQuantity As Decimal)
            'This method gets used only for SalesCredit and PurchaseCredit if the credit is processed aginst a invoice...
            Select Case documentTransactionType
                ' Chooses which line id to pass. A credit raised against an invoice passes
                ' sourceLineId to the source-credit function, while any other source passes
                ' SourceOrderLineId to the return function.
                Case Enumerations.TransactionType.SalesCredit
                    If sourceTransactionType = Enumerations.TransactionType.SalesInvoice Then
                        Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [dr].[getSalesInvoiceSourceCreditCost](@SourceOrderLineId)",
                                                                                                    sourceLineId, Quantity, TotalCost, HistoricalQuantity)

                    Else
                        Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [dr].[getSalesReturnCost](@SourceOrderLineId)",
                                                                                                       SourceOrderLineId, Quantity, TotalCost, HistoricalQuantity)
                    End If


                ' Mirrors the sales credit case: the invoice line id is used with the
                ' invoice-source function, and otherwise the order line id is used with the
                ' purchase return function.
                Case Enumerations.TransactionType.PurchaseCredit
                    If sourceTransactionType = Enumerations.TransactionType.PurchaseInvoice Then
                        Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [cr].[getPurchaseInvoiceSourceCreditStockValue](@SourceOrderLineId)",
                                                                                                       sourceLineId, Quantity, TotalCost, HistoricalQuantity)
                    Else
                        Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [cr].[getPurchaseReturnStockValue](@SourceOrderLineId)",
                                                                                                       SourceOrderLineId, Quantity, TotalCost, HistoricalQuantity)
                    End If

                ' A sales invoice is also accepted, but only when its source is a sales delivery;
                ' then the delivery line id drives the cost.
                Case Enumerations.TransactionType.SalesInvoice
                    If sourceTransactionType = Enumerations.TransactionType.SalesDelivery Then
                        Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [dr].[getSalesDeliverySourceInvoiceCost](@SourceOrderLineId)",
                                                                                                   sourceLineId, Quantity, TotalCost, HistoricalQuantity)
                    Else
                        ' A sales invoice from any other source raises an exception instead of
                        ' leaving the ByRef outputs untouched.
                        Throw New InvalidProgramException("This method should not be called except for sale and purchase credits as this time")
                    End If

                Case Else
                    ' Any document type not listed raises the same exception, so unlike
                    ' GetOrderTransactionCost an unsupported type never returns silently.
                    Throw New InvalidProgramException("This method should not be called except for sale and purchase credits as this time")
            End Select

        End Sub

#End Region

        ''' <summary>
        ''' Sends the amount and direction flag to a stored procedure that adjusts the sales order
        ''' line's accrual balance. The amount itself is sent unchanged and the increase flag
        ''' carries the direction.
        ''' </summary>
        Friend Sub UpdateSalesAccrualBalanace(ByVal sourceOrderLineId As Integer, ByVal amount As Decimal, ByVal increaseValue As Boolean)
            Dim arguments As New Dictionary(Of String, Object)
            arguments.Add("@Amount", amount)
            arguments.Add("@IncreaseValue", increaseValue)
            arguments.Add("@SalesOrderLineId", sourceOrderLineId)
            Data.ScalarCommand.ExecuteNonQuery("[dr].[updateSalesOrderAccrualBalance]", arguments, True)
        End Sub

        Friend Function GetSalesAccrualBalance(ByVal sourceOrderLineId As Integer) As Decimal
            ' Reads the stored SalesAccrualBalance for one sales order line, so a caller can read
            ' the balance before or after an update.
            Return Data.ScalarCommand.Execute(Of Decimal)("SELECT SalesAccrualBalance FROM [dr].[SalesOrderLine] WHERE SalesOrderLineId = @SalesOrderLineId", "@SalesOrderLineId", sourceOrderLineId)
        End Function

        ''' <summary>
        ''' The purchase counterpart of the sales accrual update, keyed by PurchaseOrderLineId.
        ''' </summary>
        Friend Sub UpdatePurchaseAccrualBalance(ByVal sourceOrderLineId As Integer, ByVal amount As Decimal, ByVal increaseValue As Boolean)
            Dim arguments As New Dictionary(Of String, Object)
            arguments.Add("@Amount", amount)
            arguments.Add("@IncreaseValue", increaseValue)
            arguments.Add("@PurchaseOrderLineId", sourceOrderLineId)
            Data.ScalarCommand.ExecuteNonQuery("[cr].[updatePurchaseOrderAccrualBalance]", arguments, True)
        End Sub

        Friend Function GetPurchaseAccrualBalance(ByVal sourceOrderLineId As Integer) As Decimal
            ' Reads PurchaseAccrualBalance for one purchase order line.
            Return Data.ScalarCommand.Execute(Of Decimal)("SELECT PurchaseAccrualBalance FROM [cr].[PurchaseOrderLine] WHERE PurchaseOrderLineId = @PurchaseOrderLineId", "@PurchaseOrderLineId", sourceOrderLineId)
        End Function

        Friend Sub SetJobAccrualBalance(ByVal transactionLineId As Integer, ByVal transationType As Enumerations.TransactionType, ByVal amount As Decimal)
            ' Writes the job line's stock value only for diminishing-stock products; for others
            ' the call does nothing. The transaction type is sent as its integer value.
            If IsDiminishingStock Then
                Dim arguments As New Dictionary(Of String, Object)
                arguments.Add("@TransactionLineId", transactionLineId)
                arguments.Add("@TransactionTypeId", CInt(transationType))
                arguments.Add("@StockValue", amount)
                Data.ScalarCommand.ExecuteNonQuery("[jc].[updateStockValue]", arguments, True)
            End If
        End Sub

        Friend Sub SetServiceAccrualBalance(ByVal transactionLineId As Integer, ByVal transationType As Enumerations.TransactionType, ByVal amount As Decimal)
            ' The service-module counterpart of the job write, with the same diminishing-stock
            ' guard and integer transaction type.
            If IsDiminishingStock Then
                Dim arguments As New Dictionary(Of String, Object)
                arguments.Add("@TransactionLineId", transactionLineId)
                arguments.Add("@TransactionTypeId", CInt(transationType))
                arguments.Add("@StockValue", amount)
                Data.ScalarCommand.ExecuteNonQuery("[sv].[updateStockValue]", arguments, True)
            End If
        End Sub

#End Region

#Region " Calculated Quantities from location "

        ''' <summary>
        ''' Returns the stock on hand
        ''' </summary>
        Public Function GetStockOnHand() As Decimal
            ' Sums each location's own GetStockOnHand for this product id. An inactive or
            ' non-stock product returns zero, and unlike the per-location methods this check uses
            ' Active rather than IsValid.
            If IsDiminishingStock AndAlso Active Then
                Return ProductLocations.Sum(Function(obj) obj.GetStockOnHand(Id))
            Else
                Return 0.0
            End If
        End Function

        ''' <summary>
        ''' Returns the stock on hand
        ''' </summary>
        Public Function GetStockOnHand(ByVal LocationId As Integer) As Decimal
            ' Forwards to GetStockAvailable, so stock on hand at one location is the location's
            ' QuantityAvailable under the same diminishing-stock and IsValid guard.
            Return GetStockAvailable(LocationId)
        End Function

        ''' <summary>
        ''' Gets the stock available
        ''' </summary>
        Public Function GetStockAvailable(ByVal LocationId As Integer) As Decimal
            ' Pattern shared by the per-location getters: zero unless the product diminishes stock
            ' and was fetched, and zero again when the location is not in the dictionary. For
            ' example, location 9 with no product-location row returns 0.
            If IsDiminishingStock AndAlso IsValid Then
                Dim objLocation As Inventory.ProductLocationDetailInfo = Nothing
                If ProductLocationDictionary.TryGetValue(LocationId, objLocation) Then
                    Return objLocation.QuantityAvailable
                End If
            End If

            Return 0.0
        End Function

        ''' <summary>
        ''' Gets the stock on sales order
        ''' </summary>
        Public Function GetStockOnSalesOrder(ByVal LocationId As Integer) As Decimal
            ' Same guard and lookup pattern as GetStockAvailable, returning the location's
            ' quantity on sales order.
            If IsDiminishingStock AndAlso IsValid Then
                Dim objLocation As Inventory.ProductLocationDetailInfo = Nothing
                If ProductLocationDictionary.TryGetValue(LocationId, objLocation) Then
                    Return objLocation.QuantityOnSalesOrder
                End If
            End If

            Return 0.0
        End Function

        ''' <summary>
        ''' Gets the stock free
        ''' </summary>
        Public Function GetStockFree(ByVal LocationId As Integer) As Decimal
            ' Same guard and lookup, returning the location's free stock.
            If IsDiminishingStock AndAlso IsValid Then
                Dim objLocation As Inventory.ProductLocationDetailInfo = Nothing
                If ProductLocationDictionary.TryGetValue(LocationId, objLocation) Then
                    Return objLocation.FreeStock
                End If
            End If

            Return 0.0
        End Function

        ''' <summary>
        ''' Gets the net stock
        ''' </summary>
        Public Function GetStockNet(ByVal LocationId As Integer) As Decimal
            ' Same guard and lookup, returning the location's net stock.
            If IsDiminishingStock AndAlso IsValid Then
                Dim objLocation As Inventory.ProductLocationDetailInfo = Nothing
                If ProductLocationDictionary.TryGetValue(LocationId, objLocation) Then
                    Return objLocation.NetStock
                End If
            End If

            Return 0.0
        End Function

        ''' <summary>
        ''' Gets the stock allocated (as WIP)
        ''' </summary>
        Public Function GetStockAllocated(ByVal LocationId As Integer) As Decimal
            ' Same guard and lookup, returning the quantity allocated on sales orders.
            If IsDiminishingStock AndAlso IsValid Then
                Dim objLocation As Inventory.ProductLocationDetailInfo = Nothing
                If ProductLocationDictionary.TryGetValue(LocationId, objLocation) Then
                    Return objLocation.QuantityAllocatedOnSalesOrder
                End If
            End If

            Return 0.0
        End Function

        ''' <summary>
        ''' Gets the stock on purchase order
        ''' </summary>
        Public Function GetStockOnPurchaseOrder(ByVal LocationId As Integer) As Decimal
            ' Same guard and lookup, returning the quantity on purchase orders.
            If IsDiminishingStock AndAlso IsValid Then
                Dim objLocation As Inventory.ProductLocationDetailInfo = Nothing
                If ProductLocationDictionary.TryGetValue(LocationId, objLocation) Then
                    Return objLocation.QuantityOnPurchaseOrder
                End If
            End If

            Return 0.0
        End Function

        ''' <summary>
        ''' Gets the stock manufacturable
        ''' </summary>
        Public Function GetStockManufacturable(ByVal LocationId As Integer) As Decimal
            ' Adds IsAssembly to the usual guard, so a product with no manufacturable current
            ' assembly version reports zero manufacturable stock at every location.
            If IsDiminishingStock AndAlso IsValid AndAlso IsAssembly Then
                Dim objLocation As Inventory.ProductLocationDetailInfo = Nothing
                If ProductLocationDictionary.TryGetValue(LocationId, objLocation) Then
                    Return objLocation.QuantityManufacturable
                End If
            End If

            Return 0.0
        End Function

        ''' <summary>
        ''' Return mass value in required unit (call with appropriate UnitOfMeasure id)
        ''' </summary>
        Public Function GetMassValue(InMassUnit As UnitManagement.Enumerations.MassUnit) As Decimal

            ' Skips conversion when the requested unit matches the stored one, returning the
            ' stored value exactly.
            If Mass.Measure = InMassUnit Then Return Mass.Value

            ' Otherwise converts from the stored unit to the requested one through the units
            ' library.
            Return UnitManagement.Units.Mass.Convert(Mass.Value, Mass.Measure, InMassUnit)

        End Function

        ''' <summary>
        ''' Return volume value in required unit (call with appropriate UnitOfMeasure id)
        ''' </summary>
        Public Function GetVolumeValue(InVolumeUnit As UnitManagement.Enumerations.VolumeUnit) As Decimal

            ' The same short-circuit as GetMassValue, applied to volume.
            If Volume.Measure = InVolumeUnit Then Return Volume.Value

            Return UnitManagement.Units.Volume.Convert(Volume.Value, Volume.Measure, InVolumeUnit)

        End Function

#Region " Calculated Quantities from Product overall (all locations) "

        ''' <summary>
        ''' Gets the stock available
        ''' </summary>
        Public Function GetStockAvailable() As Decimal
            If IsDiminishingStock AndAlso IsValid Then
                ' Totals QuantityAvailable across every location in the dictionary; with no
                ' locations Sum gives 0.
                Return ProductLocationDictionary.Sum(Function(obj) obj.Value.QuantityAvailable)
            Else
                Return 0.0
            End If
        End Function

        ''' <summary>
        ''' Gets the stock on sales order
        ''' </summary>
        Public Function GetStockOnSalesOrder() As Decimal
            If IsDiminishingStock AndAlso IsValid Then
                ' Totals quantity on sales order across all locations under the same guard.
                Return ProductLocationDictionary.Sum(Function(obj) obj.Value.QuantityOnSalesOrder)
            Else
                Return 0.0
            End If
        End Function

        ''' <summary>
        ''' Gets the stock free
        ''' </summary>
        Public Function GetStockFree() As Decimal
            If IsDiminishingStock AndAlso IsValid Then
                ' Totals free stock across all locations.
                Return ProductLocationDictionary.Sum(Function(obj) obj.Value.FreeStock)
            Else
                Return 0.0
            End If
        End Function

        ''' <summary>
        ''' Gets the net stock
        ''' </summary>
        Public Function GetStockNet() As Decimal
            If IsDiminishingStock AndAlso IsValid Then
                ' Totals net stock across all locations.
                Return ProductLocationDictionary.Sum(Function(obj) obj.Value.NetStock)
            Else
                Return 0.0
            End If
        End Function

        ''' <summary>
        ''' Gets the stock manufacturable
        ''' </summary>
        Private StockManufacturableQuantity As Nullable(Of Decimal)
        ''' <summary>
        ''' Unlike the per-location version, the total is computed from the assembly rather than by
        ''' summing locations, and the result is cached in StockManufacturableQuantity.
        ''' </summary>
        Public Function GetStockManufacturable() As Decimal
            If IsDiminishingStock AndAlso IsValid AndAlso IsAssembly Then
                If Not StockManufacturableQuantity.HasValue Then
                    ' Computed once per object, with Nothing and an empty dictionary as the
                    ' remaining arguments. Later calls return the cached figure even if stock has
                    ' changed since.
                    StockManufacturableQuantity = ProductLocationDetailInfo.GetStockManufacturableWithVariance(Me.AssemblyDetails.Id, Nothing, New Dictionary(Of Integer, Decimal))
                End If

                Return StockManufacturableQuantity
            Else
                Return 0.0
            End If
        End Function

#End Region

#End Region

#Region " Replacement Item Helpers "

        ''' <summary>
        ''' Returns the required quantity of the item being automatically filled.
        ''' </summary>
        ''' <param name="salesTransactionLine">The current document line.</param>
        Public Function GetRequiredQuantity(ByVal productDetailInfo As ProductDetailInfo, ByVal salesTransactionLine As Debtors.Transaction.ISalesTransactionLine, ByVal salesTransaction As Debtors.Transaction.ISalesTransaction) As Decimal
            ' Works on the productDetailInfo argument, not on this instance. Example: 10 on hand;
            ' another line delivering 3 with 1 allocated adds 3, another with delivery covered by
            ' its allocation and 1 returned adds 1, giving 4; the current line with quantity 5 and
            ' 2 allocated, at factor 1, yields 10 - 4 - 5 + 2 = 3.
            Dim infoStockOnHand = productDetailInfo.GetStockOnHand(salesTransactionLine.Location)
            'Get all lines that reference this unit of measure and have stock allocated
            Dim linesStockAllocated = salesTransaction.Lines.Cast(Of Debtors.Transaction.ISalesTransactionLine)().
                Where(Function(obj) obj.Id <> salesTransactionLine.Id AndAlso obj.LineNo <> salesTransactionLine.LineNo AndAlso
                          obj.Location = salesTransactionLine.Location AndAlso ' Stock is specific to a location
                          ((obj.AccountType = Core.Enumerations.SalesLineType.IC AndAlso obj.Account = productDetailInfo.Id) OrElse ' If the product is directly referenced
                           (obj.AccountType = Core.Enumerations.SalesLineType.SP AndAlso obj.Account2 = productDetailInfo.Id))).ToList() ' If the sub product is directly referenced

            'Stock allocated always WIP so sum of the quantity to deliver.
            ' A line whose allocation covers its delivery adds nothing: GetStockOnHand has already
            ' taken allocated stock off.
            Dim stockAllocated = linesStockAllocated.Sum(Function(obj) Math.Round((If(obj.QuantityDeliver > obj.QuantityAllocated, obj.QuantityDeliver, 0D) +
                                                                                   obj.QuantityReturn) * obj.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))


            ' If the current document quantity is less than the quantity required mark the shortfall as the quantity required to be bought. 
            Return infoStockOnHand - stockAllocated - Math.Round(salesTransactionLine.Quantity * salesTransactionLine.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero) +
                                                              Math.Round(salesTransactionLine.QuantityAllocated * salesTransactionLine.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)

        End Function

        ''' <summary>
        ''' Recurses down the replacementProducts to find the last replacement product that can be delivered.
        ''' </summary>
        Private Function GetNextReplacementProductDetailInfo(ByVal replacementProductId As Integer,
                                                             ByVal productDetailInfoTemp As ProductDetailInfo,
                                                             ByVal salesTransactionLine As Debtors.Transaction.ISalesTransactionLine,
                                                             ByVal salesTransaction As Debtors.Transaction.ISalesTransaction) As ProductDetailInfo

            ' Zero ends the chain and returns whatever product was last examined. Each replacement
            ' whose required quantity is zero or less passes on to its own replacement; for A→B→C,
            ' if B is short and C is not, C is returned.
            If replacementProductId > 0 Then
                productDetailInfoTemp = DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(replacementProductId)
                ' Checks the candidate against the same document, so stock already claimed by
                ' other lines at the same location counts against it.
                If GetRequiredQuantity(productDetailInfoTemp, salesTransactionLine, salesTransaction) <= 0 Then
                    productDetailInfoTemp = GetNextReplacementProductDetailInfo(productDetailInfoTemp.ReplacementProduct, productDetailInfoTemp, salesTransactionLine, salesTransaction)
                End If
            End If

            ' If every product in the chain is short, the last one reached is returned anyway,
            ' because recursion stops only when a replacement id is zero.
            Return productDetailInfoTemp

        End Function

        ''' <summary>
        ''' Returns the replacement product that can be delivered.
        ''' </summary>
        Public Function GetReplacementProductDetailInfo(ByVal productDetailInfo As ProductDetailInfo,
                                                        ByVal salesTransactionLine As Debtors.Transaction.ISalesTransactionLine,
                                                        ByVal salesTransaction As Debtors.Transaction.ISalesTransaction) As ProductDetailInfo

            ' With no product or no replacement the result is Nothing. Passing Nothing as the
            ' starting candidate is harmless because a positive id replaces it at once.
            If productDetailInfo IsNot Nothing AndAlso productDetailInfo.ReplacementProduct > 0 Then
                Return GetNextReplacementProductDetailInfo(productDetailInfo.ReplacementProduct, Nothing, salesTransactionLine, salesTransaction)
            End If

            Return Nothing

        End Function

#End Region


        Public Shared Function GetAverageCost(ByVal ProductId As Integer) As Decimal?
            ' Aggregates every ProductBalance row for the product, across all locations, into one
            ' total quantity and one total value.
            Using Manager = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using Command = Manager.Connection.CreateCommand()
                    With Command
                        .CommandType = CommandType.Text
                        .CommandText = String.Format("SELECT SUM({0}) AS Quantity, SUM({1}) AS Value 
                             FROM {2} 
                             WHERE {3} = @ProductId",
                             {"Quantity", "Value", "[ic].[ProductBalance]", "ProductId"})

                        .Parameters.AddWithValue("@ProductId", ProductId)
                        Using Reader = New Data.ExtendedSafeDataReader(.ExecuteReader())
                            If Reader.Read Then
                                'Get the first non zero returned value and calculate and set the unit cost
                                Dim Quantity As Decimal? = Reader.GetNullableDecimal("Quantity")
                                Dim Value As Decimal? = Reader.GetNullableDecimal("Value")
                                ' Returns the value-to-quantity ratio only for a non-zero total
                                ' quantity. For example, rows of 4 units worth 40 and 6 units
                                ' worth 90 give 130 divided by 10, which is 13. A zero total
                                ' quantity falls through to Nothing.
                                If Quantity.HasValue AndAlso Quantity.Value <> 0 Then
                                    Return Value.Value.SafeDivide(Quantity.Value, 0)
                                End If
                            End If
                        End Using
                    End With
                End Using
            End Using
            ' Also reached when the product has no balance rows, because SUM over no rows yields
            ' NULL quantity.
            Return Nothing
        End Function

        ''' <summary>
        ''' Get Maximum Purchase Cost
        ''' </summary>
        Public Shared Function GetMaximumPurchaseCost(ByVal ProductId As Integer) As Decimal?
            Return GetPurchaseCost("MAX", ProductId)
        End Function

        ''' <summary>
        ''' Get Minimum Purchase Cost
        ''' </summary>
        Public Shared Function GetMinimumPurchaseCost(ByVal ProductId As Integer) As Decimal?
            Return GetPurchaseCost("MIN", ProductId)
        End Function

        ''' <summary>
        ''' Get Last Purchase Cost
        ''' </summary>
        Public Shared Function GetLastPurchaseCost(ByVal ProductId As Integer) As Decimal?
            Using Manager = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using Command = Manager.Connection.CreateCommand()
                    With Command
                        .CommandType = CommandType.Text
                        ' Takes the newest posted, non-job invoice line with a positive quantity
                        ' and divides its UnitCost by the UnitOfMeasureFactor to get a base-unit
                        ' cost. For example, 24 per box of 12 gives 2. The latest TransactionDate
                        ' wins, and the highest line id breaks ties.
                        .CommandText = String.Format("SELECT TOP 1 (PIL.{0}/PIL.{1}) AS Cost 
                             FROM {2} PIL 
                                  INNER JOIN {3} PI ON PI.{4} = PIL.{5} 
                             WHERE PIL.{6} = @ProductId 
                                  AND PIL.{7} IS NULL 
                                  AND PI.{8} = 1 
                                  AND PIL.{9} > 0 
                             ORDER BY PI.{10} DESC, 
                                      PIL.{11} DESC",
                                 {"UnitCost", "UnitOfMeasureFactor", "[cr].[PurchaseInvoiceLine]",
                                  "[cr].[PurchaseInvoice]", "PurchaseInvoiceId", "PurchaseInvoiceId",
                                  "ProductId", "JobId", "IsPosted",
                                  "QuantityInvoice", "TransactionDate", "PurchaseInvoiceLineId"})

                        .Parameters.AddWithValue("@ProductId", ProductId)
                        Using Reader = New Data.ExtendedSafeDataReader(.ExecuteReader())
                            If Reader.Read Then
                                Return Reader.GetNullableDecimal("Cost")
                            End If
                        End Using
                    End With
                End Using
            End Using
            ' Reached only when the query returns no row, meaning no qualifying invoice line
            ' exists.
            Return Nothing
        End Function

        ''' <summary>
        ''' Get Purchase Cost
        ''' </summary>
        Private Shared Function GetPurchaseCost(ByVal PurchaseType As String, ByVal ProductId As Integer) As Decimal?
            Using Manager = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using Command = Manager.Connection.CreateCommand()
                    With Command
                        .CommandType = CommandType.Text
                        ' PurchaseType becomes the SQL aggregate name; the only callers pass MAX
                        ' or MIN. The filters match GetLastPurchaseCost, and the aggregate covers
                        ' every qualifying line rather than the newest one.
                        .CommandText = String.Format("SELECT {0}(PIL.{1}/PIL.{2}) AS Cost 
                             FROM {3} PIL 
                                  INNER JOIN {4} PI ON PI.{5} = PIL.{6} 
                             WHERE PIL.{7} = @ProductId 
                                  AND PIL.{8} IS NULL 
                                  AND PI.{9} = 1
                                  AND PIL.{10} > 0 ",
                                 {PurchaseType, "UnitCost", "UnitOfMeasureFactor",
                                  "[cr].[PurchaseInvoiceLine]", "[cr].[PurchaseInvoice]", "PurchaseInvoiceId",
                                  "PurchaseInvoiceId", "ProductId",
                                  "JobId", "IsPosted", "QuantityInvoice"})

                        .Parameters.AddWithValue("@ProductId", ProductId)
                        Using Reader = New Data.ExtendedSafeDataReader(.ExecuteReader())
                            If Reader.Read Then
                                Return Reader.GetNullableDecimal("Cost")
                            End If
                        End Using
                    End With
                End Using
            End Using
            ' Only a query returning no row reaches here; an aggregate over no lines returns a
            ' single row whose Cost is NULL.
            Return Nothing
        End Function

        Friend Shared Function GetStockAdjustmentValueForPurchaseInvoice(ByVal productId As Integer,
                                                               ByVal locationId As Integer,
                                                               ByVal adjustmentValue As Decimal,
                                                               ByVal baseUnitCost As Decimal) As Decimal

            ' Starts at the negated adjustment, so when no balance row is found the later
            ' comparison is false and the original adjustmentValue is returned.
            Dim adjustmentStockValue = -adjustmentValue
            Dim locatonQuantity As Decimal = 0

            'In cases where quantity is very small, and the value is negative (while original negative stock)
            'When quantity comes to 0 or goes to positive, current stock value matches adjustment and causes issue
            'so we need to only do the update when current stock value is -ve and greater than adjustment.
            Using cnMain = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmMain = cnMain.Connection.CreateCommand
                    cmMain.CommandType = CommandType.Text

                    ' Only a balance with positive quantity at this location replaces the starting
                    ' value; zero or negative balances are ignored.
                    cmMain.CommandText = "SELECT Quantity, Value FROM [ic].[ProductBalance] WHERE ProductId = @ProductId AND LocationId = @LocationId AND Quantity > @ZeroValue"
                    cmMain.Parameters.AddWithValue("@ProductId", productId)
                    cmMain.Parameters.AddWithValue("@LocationId", locationId)
                    cmMain.Parameters.AddWithValue("@ZeroValue", 0D)

                    Using drMain As New Data.ExtendedSafeDataReader(cmMain.ExecuteReader)
                        If drMain.Read Then
                            adjustmentStockValue = drMain.GetDecimal("Value")
                            locatonQuantity = drMain.GetDecimal("Quantity")
                        End If
                    End Using

                    ' Handle negative and small quantity
                    If adjustmentStockValue < (-adjustmentValue) Then
                        ' Example: adjustment -50, balance 2 units worth 30, base cost 20. Since
                        ' 30 is less than 50, the result is 2 × 20 - 30 = 10. With a value of 80
                        ' instead, the else branch returns -50.
                        Return ((locatonQuantity * baseUnitCost) - adjustmentStockValue)
                    Else
                        Return adjustmentValue
                    End If

                End Using
            End Using

        End Function


#Region " Constructors "

        ''' <summary>
        ''' Default constructor
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        Public Overloads Shared Function GetObject(ByVal Id As Integer) As ProductDetailInfo
            ' The private constructor means instances come only from these factories, which go
            ' through the CSLA data portal to DataPortal_Fetch.
            Return DataPortal.Fetch(Of ProductDetailInfo)(New SingleCriteria(Of ProductDetailInfo, Integer)(Id))
        End Function

        Public Overloads Shared Function GetObject(ByVal code As String) As ProductDetailInfo
            ' Resolves the code to a ProductId first. An unmatched code becomes id 0 through
            ' GetValueOrDefault, and the object is then fetched with that id.
            Return GetObject(Data.ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @code",
                                                    "ProductId",
                                                    "[ic].[Product]",
                                                    "Code"),
                                                    "@code", code).GetValueOrDefault(0))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Retrieve Product Information by Product Identity
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ProductDetailInfo, Integer))
            Using Manager = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using Command = Manager.Connection.CreateCommand
                    With Command
                        .CommandType = CommandType.Text
                        ' Besides the product row, computes four flags: IsAssembly requires a
                        ' current, manufacturable assembly; the alternate and associated flags
                        ' count only active linked products; IsComponent checks assembly component
                        ' rows. @TrueValue is sent as a parameter for each comparison.
                        .CommandText = String.Format("SELECT P.*, 
                                    CAST(CASE 
                                           WHEN EXISTS(SELECT NULL 
                                                         FROM {0} AS BA 
                                                        WHERE BA.{1} = P.{2} 
                                                          AND BA.{3} = @TrueValue
                                                          AND BA.{4} = @TrueValue) 
                                             THEN 1 ELSE 0 END AS BIT) AS IsAssembly,
                                    CAST(CASE 
                                           WHEN EXISTS(SELECT NULL 
                                                         FROM {5} AS PA
                                                         INNER JOIN {6} P2 ON P2.{7} = PA.{8}
                                                         AND P2.{9} = @TrueValue 
                                                       WHERE PA.{10} = P.{11}) 
                                             THEN 1 ELSE 0 END AS BIT) AS AlternateProductsExist,
                                    CAST(CASE 
                                           WHEN EXISTS(SELECT NULL 
                                                         FROM {12} AS PA 
                                                         INNER JOIN {13} AS P2 ON P2.{14} = PA.{15} 
                                                         AND P2.{16} = @TrueValue
                                                       WHERE PA.{17} = P.{18}) 
                                             THEN 1 ELSE 0 END AS BIT) AS AssociatedProductsExist,
                                    CAST(CASE 
                                           WHEN EXISTS(SELECT NULL
                                                         FROM {19} 
                                                        WHERE {20} = P.{21}) 
                                             THEN 1 ELSE 0 END AS BIT) AS IsComponent 
                               FROM {22} P 
                              WHERE P.{23} = @ProductId",
                          {"[ic].[Assembly]", "ProductId", "ProductId", "CurrentVersion", "CanManufacture",
                           "[ic].[ProductAlternate]", "[ic].[Product]", "ProductId", "AlternateProductId", "IsActive", "ProductId", "ProductId",
                           "[ic].[ProductAssociate]", "[ic].[Product]", "ProductId", "AssociateProductId", "IsActive", "ProductId", "ProductId",
                           "[ic].[AssemblyComponent]", "ProductId", "ProductId",
                           "[ic].[Product]", "ProductId"})

                        .Parameters.AddWithValue("@ProductId", criteria.Value)
                        .Parameters.AddWithValue("@TrueValue", True)
                        Using Reader As Data.ExtendedSafeDataReader = New Data.ExtendedSafeDataReader(.ExecuteReader())
                            If Reader.Read Then
                                ' Set only after a row is read, which is what lets the stock
                                ' methods and IsAllocatable tell a found product from an empty
                                ' one.
                                _isValid = True
                                ' The sort code and group ids go into plain fields, not registered
                                ' properties, and are resolved later through DetailInfoCache.
                                _SortCodeId = Reader.GetInteger("SortCodeId")
                                _GroupId = Reader.GetInteger("ProductGroupId")

                                LoadProperty(_IdProperty, Reader.GetInteger("ProductId"))
                                LoadProperty(_CodeProperty, Reader.GetString("Code"))
                                LoadProperty(_DescriptionProperty, Reader.GetString("Description"))
                                LoadProperty(_ExtendedDescriptionProperty, Reader.GetString("ExtendedDescription"))
                                LoadProperty(_ActiveProperty, Reader.GetBoolean("IsActive"))
                                LoadPropertyConvert(Of Core.Enumerations.InventoryCostingMethod, Integer)(_CostingMethodProperty, Reader.GetInteger("CostingMethodId"))
                                LoadProperty(_StandardCostProperty, Reader.GetDecimal("StandardCost"))
                                LoadProperty(_LastCostProperty, Reader.GetDecimal("LastCost"))
                                LoadProperty(_SalesTaxCodeIdProperty, Reader.GetInteger("SalesTaxCodeId"))
                                LoadProperty(_PurchasesTaxCodeIdProperty, Reader.GetInteger("PurchasesTaxCodeId"))
                                LoadProperty(_MassProperty, New UnitManagement.Mass With {.Value = Reader.GetDecimal("MassValue"),
                                         .Measure = Reader.GetEnum(Of UnitManagement.Enumerations.MassUnit)("MassUnitId")})
                                LoadProperty(_VolumeProperty, New UnitManagement.Volume With {.Value = Reader.GetDecimal("VolumeValue"),
                                             .Measure = Reader.GetEnum(Of UnitManagement.Enumerations.VolumeUnit)("VolumeUnitId")})
                                LoadProperty(_RemarksProperty, Reader.GetString("Remarks"))
                                LoadProperty(_WebSiteProperty, Reader.GetString("Website"))
                                LoadProperty(_AllowNegativeStockProperty, Reader.GetBoolean("AllowNegativeStock"))
                                LoadProperty(_IsDiminishingStockProperty, Reader.GetBoolean("IsDiminishingStock"))
                                LoadProperty(_IsSerialTrackedProperty, Reader.GetBoolean("IsSerialTracked"))
                                LoadProperty(_AllowDuplicateSerialNosProperty, Reader.GetBoolean("AllowDuplicateSerialNo"))
                                LoadProperty(_IsLotTrackedProperty, Reader.GetBoolean("IsLotTracked"))
                                LoadProperty(_LotUseByDateReqdProperty, Reader.GetBoolean("IsLotUseByDateReqd"))
                                LoadProperty(_AllowTrackingOnStockInProperty, Reader.GetBoolean("AllowTrackingOnStockIn"))
                                LoadProperty(_AllowTrackingOnStockOutProperty, Reader.GetBoolean("AllowTrackingOnStockOut"))
                                LoadProperty(_AllowUnitCostEditingProperty, Reader.GetBoolean("AllowUnitCostEdit"))
                                LoadProperty(_StockReplenishmentOptionProperty, Reader.GetEnum(Of Core.Enumerations.StockReplenishmentOption)("StockReplenishmentOptionId"))
                                LoadProperty(_AllowSalesPickProperty, Reader.GetBoolean("AllowSalesPick"))
                                LoadProperty(_AllowSalesProperty, Reader.GetBoolean("AllowSales"))
                                LoadProperty(_AllowPurchasesProperty, Reader.GetBoolean("AllowPurchases"))
                                LoadProperty(_AllowJobsProperty, Reader.GetBoolean("AllowJobs"))
                                LoadProperty(_AllowServiceProperty, Reader.GetBoolean("AllowService"))
                                LoadProperty(_AllowInventoryProperty, Reader.GetBoolean("AllowInventory"))
                                LoadProperty(_StopSaleOrdersProperty, Reader.GetBoolean("StopSaleOrders"))
                                LoadProperty(_StopPurchaseOrdersProperty, Reader.GetBoolean("StopPurchaseOrders"))
                                LoadProperty(_SalesNotesProperty, Reader.GetString("SalesNotes"))
                                LoadProperty(_IsAssemblyProperty, Reader.GetBoolean("IsAssembly"))
                                LoadProperty(_BackToBackOrderingMethodIdProperty, Reader.GetEnum(Of Core.Enumerations.BackToBackOrderingMethod)("BackToBackOrderingMethodId"))
                                LoadProperty(_MinimumMarkupProperty, Reader.GetDecimal("MinimumMarkup"))
                                LoadProperty(_MinimumMarkupMethodProperty, Reader.GetEnum(Of Core.Enumerations.MinimumInventoryMarkupMethod)("MinimumInventoryMarkupMethodId"))
                                LoadProperty(_StructuredProductProperty, Reader.GetInteger("StructuredProductId"))
                                LoadProperty(_PostingMethodProperty, Reader.GetEnum(Of Core.Enumerations.InventoryPostByMethod)("InventoryPostByMethodId"))
                                LoadProperty(_ReplacementProductProperty, Reader.GetInteger("ReplacementProductId"))
                                LoadProperty(_ReplacementProductPromptProperty, Reader.GetBoolean("ReplacementProductPrompt"))
                                LoadProperty(_AlternateProductsExistProperty, Reader.GetBoolean("AlternateProductsExist"))
                                LoadProperty(_AssociatedProductsExistProperty, Reader.GetBoolean("AssociatedProductsExist"))
                                LoadProperty(_IsGiftCardProperty, Reader.GetBoolean("IsGiftCard"))
                                LoadProperty(_SourceFromProductProperty, Reader.GetInteger("SourceFromProductId"))
                                LoadProperty(_SourceFromProductMethodChoiceProperty, Reader.GetEnum(Of Core.Enumerations.SourceFromProductChoice)("SourceFromProductChoiceId"))
                                LoadProperty(_SourceFromProductRatioMethodProperty, Reader.GetEnum(Of Core.Enumerations.SourceFromProductRatioMethod)("SourceFromProductRatioMethodId"))

                                ' The stored ratio is loaded only for the Custom method, so for
                                ' other methods that field is never populated and the getter works
                                ' out its own result.
                                If SourceFromProductRatioMethod = Enumerations.SourceFromProductRatioMethod.Custom Then
                                    LoadProperty(_SourceFromProductRatioProperty, Reader.GetNullableDecimal("SourceFromProductRatio"))
                                End If

                            End If
                        End Using
                    End With
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
