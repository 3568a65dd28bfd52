Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Core.UnitManagement.Enumerations
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.ContactManagement
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Admin

Namespace Inventory

    ''' <summary>
    ''' Structured product: a template whose settings are copied into the product variants generated
    ''' from its product structure. Costing, tracking and ordering flags depend on each other. Rules
    ''' reset dependent flags, and CanWriteProperty locks fields once stock, tracking records or
    ''' transactions exist for any generated product.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class StructuredProduct
        Inherits CalvefenBusinessBase(Of StructuredProduct)
        Implements ILockableObject,
                   IProductRules,
                   IDocumentStoreList,
                   IPictureList,
                   IActivityStoreList,
                   ICaseFileStoreList,
                   INotesExist,
                   IRemindersExist


#Region " Properties & scalar fields "

        ''' <summary>
        ''' Id has no public setter. It is filled only by LoadProperty: a temporary value in
        ''' DataPortal_Create, the stored key in DataPortal_Fetch, and the value returned by the
        ''' merge procedure after a save. Every child list GetList call, every existence check and
        ''' every SQL filter on generated products is keyed by this value.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' ProductStructureId is registered with the Required flag as well as the Required
        ''' attribute. Setting it runs ValidProductStructure and the GenerateProducts rule. It is
        ''' also the only field CanWriteProperty leaves writable while the structure detail is
        ''' unusable.
        ''' </summary>
        Private Shared ReadOnly _ProductStructureIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.ProductStructureId,
                                                                                                                     Nothing,
                                                                                                                     RelationshipTypes.LazyLoad, ValueObjects.RuleFlags.Required)
        <Required()>
        Public Property ProductStructureId() As Integer
            Get
                ' Read directly from the field. ProductStructureDetail compares this value with
                ' the cached detail's Id to decide whether to reload.
                Return GetProperty(_ProductStructureIdProperty)
            End Get
            Set(ByVal value As Integer)
                ' A changed value regenerates the whole in-memory Products list through
                ' GenerateProducts, unless the rule state is OnUpdate. The cached
                ' ProductStructureDetail is reloaded on its next read because its Id no longer
                ' matches.
                SetProperty(_ProductStructureIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Code is required and limited to 25 characters. The NoDuplicatesAllowed rule in
        ''' AddBusinessRules keeps it unique in the StructuredProduct table. IProductRules.Code
        ''' exposes it to the shared product rules.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.Code,
                                                                                                   Nothing,
                                                                                                   RelationshipTypes.LazyLoad, ValueObjects.RuleFlags.Required, ValueObjects.RuleFlags.StringLength)
        <Required()>
        <StringLength(25)>
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                ' Each change runs UpdateProductDetails, which calls GenerateProductDetails on
                ' Products. If Products has not been read yet, that call lazy-loads it first.
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Description is required and limited to 50 characters. It is also returned as
        ''' ILockableObject.Description, and changes are pushed into the generated products by
        ''' UpdateProductDetails.
        ''' </summary>
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.Description,
                                                                                                             Nothing,
                                                                                                             RelationshipTypes.LazyLoad, ValueObjects.RuleFlags.Required, ValueObjects.RuleFlags.StringLength)
        <Required()>
        <StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' ExtendedDescription is optional, limited to 100 characters, and propagates to generated
        ''' products the same way as Code and Description.
        ''' </summary>
        Private Shared ReadOnly _ExtendedDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.ExtendedDescription,
                                                                                                                      Nothing,
                                                                                                                      RelationshipTypes.LazyLoad, ValueObjects.RuleFlags.StringLength)
        <StringLength(100)>
        Public Property ExtendedDescription() As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ExtendedDescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' IsActive starts True on create. ValidBaseUOM demands an active unit of measure only
        ''' while this flag is True. Saving an existing record with it False first calls
        ''' CanMakeRecordInactive for this type and Id.
        ''' </summary>
        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.IsActive,
                                                                                                            Nothing,
                                                                                                            RelationshipTypes.LazyLoad)
        Public Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' SortCodeId is validated by ValidProductSortCode. That rule is added without a target
        ''' type argument, unlike most rules here.
        ''' </summary>
        Private Shared ReadOnly _SortCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.SortCodeId,
                                                                                                              Nothing,
                                                                                                              RelationshipTypes.LazyLoad)
        Public Property SortCodeId() As Integer
            Get
                Return GetProperty(_SortCodeIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SortCodeIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Group is saved and loaded through the ProductGroupId column. ValidProductGroup checks it
        ''' through the IProductRules interface. GroupDetails resolves it through the shared detail
        ''' cache rather than a query.
        ''' </summary>
        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.Group,
                                                                                                         Nothing,
                                                                                                         RelationshipTypes.LazyLoad, ValueObjects.RuleFlags.Required)
        <Required()>
        Public Property Group() As Integer
            Get
                Return GetProperty(_GroupProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_GroupProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PostingMethod starts as ProductGroup when the company posts by ProductGroup, otherwise
        ''' as Location. CanWriteProperty locks it whenever the company method is Location or
        ''' ProductGroup. Otherwise it locks once the record has transactions.
        ''' </summary>
        Private Shared ReadOnly _PostingMethodProperty As PropertyInfo(Of Enumerations.InventoryPostByMethod) = RegisterProperty(Of Enumerations.InventoryPostByMethod)(Function(f) f.PostingMethod,
                                                                                                                                                                   Nothing,
                                                                                                                                                                   RelationshipTypes.LazyLoad, ValueObjects.RuleFlags.Required)
        <Required()>
        Public Property PostingMethod() As Enumerations.InventoryPostByMethod
            Get
                Return GetProperty(_PostingMethodProperty)
            End Get
            Set(ByVal value As Enumerations.InventoryPostByMethod)
                SetProperty(_PostingMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The costing method starts as Average on create. Non-diminishing stock is forced to
        ''' Standard by IsDimishingStockChanged, and ValidCostingMethod rejects any other method in
        ''' that case. Serial costing also requires serial tracking in both directions and no
        ''' negative stock.
        ''' </summary>
        Friend Shared _CostingMethodProperty As PropertyInfo(Of Enumerations.InventoryCostingMethod) = RegisterProperty(Of Enumerations.InventoryCostingMethod)(Function(f) f.CostingMethod,
                                                                                                                                                              Nothing,
                                                                                                                                                              RelationshipTypes.LazyLoad, ValueObjects.RuleFlags.Required)
        <Required()>
        Public Property CostingMethod() As Enumerations.InventoryCostingMethod
            Get
                Return GetProperty(_CostingMethodProperty)
            End Get
            Set(ByVal value As Enumerations.InventoryCostingMethod)
                ' A new costing method runs UpdateAllowNegativeStock, ValidCostingMethod and
                ' ValidateMarkupPriceCostingMethods. For example, switching to FIFO clears
                ' AllowNegativeStock and re-checks prices marked up on Standard cost.
                SetProperty(_CostingMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Diminishing stock starts True on create. DataPortal_Fetch loads it before
        ''' AllowUnitCostEdit, because the stored AllowUnitCostEdit value is combined with it.
        ''' </summary>
        Friend Shared _IsDiminishingStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.IsDiminishingStock,
                                                                                                           Nothing,
                                                                                                           RelationshipTypes.LazyLoad)

        Public Property IsDiminishingStock() As Boolean
            Get
                Return GetProperty(_IsDiminishingStockProperty)
            End Get
            Set(ByVal value As Boolean)
                ' Clearing this flag makes IsDimishingStockChanged set Standard costing and turn
                ' sales pick off, and makes UpdateAllowNegativeStock clear AllowNegativeStock.
                ' Setting it True turns sales pick on and unit cost editing off.
                SetProperty(_IsDiminishingStockProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Serial tracking is writable only with the serial tracking licence, tracking allowed in
        ''' at least one direction, and no serial or lot numbers recorded for any generated product.
        ''' It starts False on create.
        ''' </summary>
        Friend Shared _IsSerialTrackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.IsSerialTracked,
                                                                                                         Nothing,
                                                                                                         RelationshipTypes.LazyLoad)
        Public Property IsSerialTracked() As Boolean
            Get
                Return GetProperty(_IsSerialTrackedProperty)
            End Get
            Set(ByVal value As Boolean)
                ' Each change clears AllowDuplicateSerialNos (outside fetch and update), rejects
                ' units of measure with fractional unit counts, and re-validates the whole unit of
                ' measure list.
                SetProperty(_IsSerialTrackedProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' AllowDuplicateSerialNos is stored in the AllowDuplicateSerialNo column. CanWriteProperty
        ''' makes it read-only whenever IsSerialTracked is False.
        ''' </summary>
        Friend Shared _AllowDuplicateSerialNosProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.AllowDuplicateSerialNos,
                                                                                                                 Nothing,
                                                                                                                 RelationshipTypes.LazyLoad)
        Public Property AllowDuplicateSerialNos() As Boolean
            Get
                Return GetProperty(_AllowDuplicateSerialNosProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowDuplicateSerialNosProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Lot tracking uses the same licence, direction and tracking-detail conditions as serial
        ''' tracking, with the lot tracking licence instead. OnChildChanged re-runs its rules
        ''' whenever a unit of measure changes.
        ''' </summary>
        Friend Shared _IsLotTrackedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.IsLotTracked,
                                                                                                       Nothing,
                                                                                                       RelationshipTypes.LazyLoad)
        Public Property IsLotTracked() As Boolean
            Get
                Return GetProperty(_IsLotTrackedProperty)
            End Get
            Set(ByVal value As Boolean)
                ' Assigning the current value is ignored so that the rules on IsLotTracked,
                ' including SerialOrLotTracked, do not run and clear LotUseByDateReqd.
                If value <> IsLotTracked Then
                    SetProperty(_IsLotTrackedProperty, value)
                End If
            End Set
        End Property

        ''' <summary>
        ''' LotUseByDateReqd is stored in the IsLotUseByDateReqd column. It is read-only unless
        ''' IsLotTracked is True, and it is reset to False when lot tracking rules run outside fetch
        ''' and update.
        ''' </summary>
        Friend Shared _LotUseByDateReqdProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.LotUseByDateReqd,
                                                                                                          Nothing,
                                                                                                          RelationshipTypes.LazyLoad)
        Public Property LotUseByDateReqd() As Boolean
            Get
                Return GetProperty(_LotUseByDateReqdProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_LotUseByDateReqdProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Tracking on stock in needs a serial or lot tracking licence and no existing tracking
        ''' details. When both directions end up False, UpdateTrackingOptions clears all four serial
        ''' and lot flags in one step.
        ''' </summary>
        Friend Shared _AllowTrackingOnStockInProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.AllowTrackingOnStockIn,
                                                                                                                Nothing,
                                                                                                                RelationshipTypes.LazyLoad)
        Public Property AllowTrackingOnStockIn() As Boolean
            Get
                Return GetProperty(_AllowTrackingOnStockInProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowTrackingOnStockInProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Stock out tracking has no rules of its own. Its link to AllowTrackingOnStockIn in
        ''' AddBusinessRules lets ValidTrackingOptions and UpdateTrackingOptions react to it too.
        ''' For example, turning off the only enabled direction clears serial and lot tracking.
        ''' </summary>
        Friend Shared _AllowTrackingOnStockOutProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.AllowTrackingOnStockOut,
                                                                                                                 Nothing,
                                                                                                                 RelationshipTypes.LazyLoad)
        Public Property AllowTrackingOnStockOut() As Boolean
            Get
                Return GetProperty(_AllowTrackingOnStockOutProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowTrackingOnStockOutProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _RemarksProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.Remarks,
                                                                                                         Nothing,
                                                                                                         RelationshipTypes.LazyLoad)
        Public Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_RemarksProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PurchasesTaxCodeId is checked by ValidTaxCode. The constructor refreshes the tax list
        ''' before any such rule can run.
        ''' </summary>
        Private Shared ReadOnly _PurchasesTaxCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.PurchasesTaxCodeId,
                                                                                                                     Nothing,
                                                                                                                     RelationshipTypes.LazyLoad)
        Public Property PurchasesTaxCodeId() As Integer
            Get
                Return GetProperty(_PurchasesTaxCodeIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PurchasesTaxCodeIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' SalesTaxCodeId is checked by ValidTaxCode. It also triggers UpdateInclusivePrices, which
        ''' makes every price row recalculate its amounts for the new tax code.
        ''' </summary>
        Private Shared ReadOnly _SalesTaxCodeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.SalesTaxCodeId,
                                                                                                                 Nothing,
                                                                                                                 RelationshipTypes.LazyLoad)
        Public Property SalesTaxCodeId() As Integer
            Get
                Return GetProperty(_SalesTaxCodeIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SalesTaxCodeIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Negative stock is cleared whenever costing is FIFO, LIFO or Serial, or stock is not
        ''' diminishing. It is also rejected while posted sales order lines hold allocations for
        ''' generated products, or while back-to-back ordering is in use.
        ''' </summary>
        Friend Shared _AllowNegativeStockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.AllowNegativeStock,
                                                                                                            Nothing,
                                                                                                            RelationshipTypes.LazyLoad)
        Public Property AllowNegativeStock() As Boolean
            Get
                Return GetProperty(_AllowNegativeStockProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowNegativeStockProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' WebSite is limited to 100 characters and is saved through the Website column and
        ''' parameter.
        ''' </summary>
        Private Shared ReadOnly _WebSiteProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.WebSite,
                                                                                                         Nothing,
                                                                                                         RelationshipTypes.LazyLoad, ValueObjects.RuleFlags.StringLength)
        <StringLength(100)>
        Public Property WebSite() As String
            Get
                Return GetProperty(_WebSiteProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_WebSiteProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' DocumentFolder is limited to 100 characters and is checked by DocumentFolderIsOnNetwork.
        ''' </summary>
        Private Shared ReadOnly _DocumentFolderProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.DocumentFolder,
                                                                                                                Nothing,
                                                                                                                RelationshipTypes.LazyLoad, ValueObjects.RuleFlags.StringLength)
        <StringLength(100)>
        Public Property DocumentFolder() As String
            Get
                Return GetProperty(_DocumentFolderProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DocumentFolderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' SalesNotes is registered with the short RegisterProperty overload, without the
        ''' relationship type or rule flags the other fields pass.
        ''' </summary>
        Private Shared ReadOnly _SalesNotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(f) f.SalesNotes)
        Public Property SalesNotes() As String
            Get
                Return GetProperty(_SalesNotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SalesNotesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' DefaultUOM is not a column of the StructuredProduct table. Fetch obtains it from
        ''' StructuredProductUnitOfMeasure.GetDefaultUnitOfMeasure. It is read-only while more than
        ''' one unit of measure is attached.
        ''' </summary>
        Private Shared ReadOnly _DefaultUOMProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(f) f.DefaultUOM,
                                                                                                            Nothing,
                                                                                                            RelationshipTypes.LazyLoad, ValueObjects.RuleFlags.Required)
        <Required()>
        Public Property DefaultUOM() As Integer
            Get
                Return GetProperty(_DefaultUOMProperty)
            End Get
            Set(ByVal value As Integer)
                ' Changing the base unit runs UpdateUnitOfMeasureDetails, which replaces the
                ' attached unit list with a single entry for the new unit. ValidUnitOfMeasure and
                ' ValidBaseUOM check that the unit exists and, for an active product, is active.
                SetProperty(_DefaultUOMProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' LastCost is read-only once any generated product has a matching posted transaction found
        ''' by HasPurchaseDeliveries. A change runs UpdatePricesCalculations and copies the cost
        ''' into every location's last purchase cost.
        ''' </summary>
        Friend Shared _LastCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.LastCost,
                                                                                                   Nothing,
                                                                                                   RelationshipTypes.LazyLoad, ValueObjects.RuleFlags.PositiveRange)
        <PositiveRange()>
        Public Property LastCost() As Decimal
            Get
                Return GetProperty(_LastCostProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounded away from zero to the sales price precision. With a precision of 2,
                ' 1.005 becomes 1.01 and 1.004 becomes 1.00.
                SetProperty(_LastCostProperty, Decimal.Round(value, DefaultManager.GetManager.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' StandardCost is writable only under Standard costing while no generated product has a
        ''' non-zero balance. Changing it re-checks price markups only while the costing method is
        ''' Standard.
        ''' </summary>
        Friend Shared _StandardCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.StandardCost,
                                                                                                       Nothing,
                                                                                                       RelationshipTypes.LazyLoad, ValueObjects.RuleFlags.PositiveRange)
        <PositiveRange()>
        Public Property StandardCost() As Decimal
            Get
                Return GetProperty(_StandardCostProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Uses the same rounding as LastCost, and fetch applies it again to the stored
                ' value.
                SetProperty(_StandardCostProperty, Decimal.Round(value, Defaults.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Mass starts with the company default mass unit on create. Fetch builds it from the
        ''' MassValue and MassUnitId columns, and ValidUnit rejects a negative value.
        ''' </summary>
        Private Shared ReadOnly _MassProperty As PropertyInfo(Of Mass) = RegisterProperty(Of Mass)(Function(f) f.Mass,
                                                                                                  Nothing,
                                                                                                  RelationshipTypes.LazyLoad)
        Public Property Mass() As Mass
            Get
                Return GetProperty(_MassProperty)
            End Get
            Set(ByVal value As Mass)
                SetProperty(_MassProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Volume follows the same pattern as Mass, with the company default volume unit and the
        ''' VolumeValue and VolumeUnitId columns.
        ''' </summary>
        Private Shared ReadOnly _VolumeProperty As PropertyInfo(Of Volume) = RegisterProperty(Of Volume)(Function(f) f.Volume,
                                                                                                        Nothing,
                                                                                                        RelationshipTypes.LazyLoad)
        Public Property Volume() As Volume
            Get
                Return GetProperty(_VolumeProperty)
            End Get
            Set(ByVal value As Volume)
                SetProperty(_VolumeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Back-to-back ordering starts as Never. Any other value needs exactly one back-to-back
        ''' supplier and a base unit that can be purchased, and it rules out AllowNegativeStock.
        ''' </summary>
        Private Shared ReadOnly _BackToBackOrderingMethodIdProperty As PropertyInfo(Of Enumerations.BackToBackOrderingMethod) = RegisterProperty(Of Enumerations.BackToBackOrderingMethod)(Function(f) f.BackToBackOrderingMethodId,
                                                                                                                                                                                           Nothing,
                                                                                                                                                                                           RelationshipTypes.LazyLoad, ValueObjects.RuleFlags.Required)
        <Required()>
        Public Property BackToBackOrderingMethodId() As Enumerations.BackToBackOrderingMethod
            Get
                Return GetProperty(_BackToBackOrderingMethodIdProperty)
            End Get
            Set(ByVal value As Enumerations.BackToBackOrderingMethod)
                ' A change runs UpdateAllowNegativeStock with this property's name, which is the
                ' only path that reports the back-to-back conflict with negative stock.
                SetProperty(_BackToBackOrderingMethodIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The replenishment option starts as Standard on create and is saved through the
        ''' StockReplenishmentOptionId column. No rule in this class reads it.
        ''' </summary>
        Private Shared ReadOnly _StockReplenishmentOptionProperty As PropertyInfo(Of Enumerations.StockReplenishmentOption) = RegisterProperty(Of Enumerations.StockReplenishmentOption)(Function(f) f.StockReplenishmentOption,
                                                                                                                                                                                      Nothing,
                                                                                                                                                                                      RelationshipTypes.LazyLoad, ValueObjects.RuleFlags.Required)

        <Required()>
        Public Property StockReplenishmentOption() As Enumerations.StockReplenishmentOption
            Get
                Return GetProperty(_StockReplenishmentOptionProperty)
            End Get
            Set(ByVal value As Enumerations.StockReplenishmentOption)
                SetProperty(_StockReplenishmentOptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' CanWriteProperty makes AllowSalesPick read-only for diminishing stock.
        ''' IsDimishingStockChanged still sets it True under BypassPropertyChecks when diminishing
        ''' is switched on, and False when it is switched off.
        ''' </summary>
        Private Shared ReadOnly _AllowSalesPickProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.AllowSalesPick,
                                                                                                                  Nothing,
                                                                                                                  RelationshipTypes.LazyLoad)
        Public Property AllowSalesPick() As Boolean
            Get
                Return GetProperty(_AllowSalesPickProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowSalesPickProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PrintLabels is not set in DataPortal_Create, so a new record keeps the field's default
        ''' until edited.
        ''' </summary>
        Private Shared ReadOnly _PrintLabelsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.PrintLabels,
                                                                                                              Nothing,
                                                                                                              RelationshipTypes.LazyLoad)
        Public Property PrintLabels() As Boolean
            Get
                Return GetProperty(_PrintLabelsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_PrintLabelsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' AllowSales, AllowPurchases, AllowJobs, AllowService and AllowInventory all start True on
        ''' create, and none of them has a rule in this class.
        ''' </summary>
        Private Shared ReadOnly _AllowSalesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.AllowSales,
                                                                                                       Nothing,
                                                                                                       RelationshipTypes.LazyLoad)
        Public Property AllowSales() As Boolean
            Get
                Return GetProperty(_AllowSalesProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowSalesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowPurchasesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.AllowPurchases,
                                                                                                                 Nothing,
                                                                                                                 RelationshipTypes.LazyLoad)
        Public Property AllowPurchases() As Boolean
            Get
                Return GetProperty(_AllowPurchasesProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowPurchasesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowJobsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.AllowJobs,
                                                                                                             Nothing,
                                                                                                             RelationshipTypes.LazyLoad)
        Public Property AllowJobs() As Boolean
            Get
                Return GetProperty(_AllowJobsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowJobsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowServiceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.AllowService,
                                                                                                                Nothing,
                                                                                                                RelationshipTypes.LazyLoad)
        Public Property AllowService() As Boolean
            Get
                Return GetProperty(_AllowServiceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowServiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AllowInventoryProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.AllowInventory,
                                                                                                                 Nothing,
                                                                                                                 RelationshipTypes.LazyLoad)
        Public Property AllowInventory() As Boolean
            Get
                Return GetProperty(_AllowInventoryProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowInventoryProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' AllowUnitCostEdit is read-only and set False while stock is diminishing. Fetch also
        ''' stores it as False for diminishing stock, whatever the column holds.
        ''' </summary>
        Friend Shared _AllowUnitCostEditProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.AllowUnitCostEdit,
                                                                                                            Nothing,
                                                                                                            RelationshipTypes.LazyLoad)
        Public Property AllowUnitCostEdit() As Boolean
            Get
                Return GetProperty(_AllowUnitCostEditProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowUnitCostEditProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' The minimum markup runs ValidateMinimumAllowableMarkup, which re-checks every price
        ''' against the minimum allowable markup.
        ''' </summary>
        Private Shared ReadOnly _MinimumMarkupProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(f) f.MinimumMarkup,
                                                                                                                Nothing,
                                                                                                                RelationshipTypes.LazyLoad)
        Public Property MinimumMarkup() As Decimal
            Get
                Return GetProperty(_MinimumMarkupProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Always kept to 4 decimal places, rounded away from zero. For example, 12.34565
                ' becomes 12.3457.
                SetProperty(_MinimumMarkupProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' The markup method starts as NeverEnforce on create. Its link to MinimumMarkup makes a
        ''' method change run the same price check.
        ''' </summary>
        Private Shared ReadOnly _MinimumMarkupMethodProperty As PropertyInfo(Of Enumerations.MinimumInventoryMarkupMethod) = RegisterProperty(Of Enumerations.MinimumInventoryMarkupMethod)(Function(f) f.MinimumMarkupMethod,
                                                                                                                                                                                           Nothing,
                                                                                                                                                                                           RelationshipTypes.LazyLoad)
        Public Property MinimumMarkupMethod() As Enumerations.MinimumInventoryMarkupMethod
            Get
                Return GetProperty(_MinimumMarkupMethodProperty)
            End Get
            Set(ByVal value As Enumerations.MinimumInventoryMarkupMethod)
                SetProperty(_MinimumMarkupMethodProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _QOHExistsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.QOHExists)
        Public Property QOHExists() As Boolean
            Get
                Return GetProperty(_QOHExistsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_QOHExistsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Both stop flags start False on create and are saved and loaded as plain columns, with no
        ''' rules here.
        ''' </summary>
        Private Shared ReadOnly _StopSalesOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.StopSalesOrders)
        Public Property StopSalesOrders() As Boolean
            Get
                Return GetProperty(_StopSalesOrdersProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_StopSalesOrdersProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StopPurchaseOrdersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.StopPurchaseOrders)
        Public Property StopPurchaseOrders() As Boolean
            Get
                Return GetProperty(_StopPurchaseOrdersProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_StopPurchaseOrdersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Locations are required: LocationRequired fails on an empty list, and LocationsAreValid
        ''' re-runs each location's rules. OnChildChanged maps any location or list change back to
        ''' this property.
        ''' </summary>
        Private Shared ReadOnly _StructuredProductLocationsProperty As PropertyInfo(Of StructuredProductLocationList) = RegisterProperty(Of StructuredProductLocationList)(Function(f) f.StructuredProductLocations,
                                                                                                                                                                             Nothing,
                                                                                                                                                                             RelationshipTypes.LazyLoad)
        ''' <summary>
        ''' Lazy-loaded on first access. New records get an empty list in DataPortal_Create instead.
        ''' </summary>
        Public ReadOnly Property StructuredProductLocations() As StructuredProductLocationList
            Get
                ' FieldExists is False only before the first load. After that the same list
                ' instance is returned until something replaces it.
                If FieldManager.FieldExists(_StructuredProductLocationsProperty) = False Then
                    LoadProperty(_StructuredProductLocationsProperty, StructuredProductLocationList.GetList(Id))
                End If
                Return GetProperty(_StructuredProductLocationsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Prices are loaded per Id. Cost, costing method, markup and sales tax rules all act on
        ''' this list, and reading it from a rule forces the load.
        ''' </summary>
        Private Shared ReadOnly _StructuredProductPricesProperty As PropertyInfo(Of StructuredProductPriceList) = RegisterProperty(Of StructuredProductPriceList)(Function(f) f.StructuredProductPrices,
                                                                                                                                                                Nothing,
                                                                                                                                                                RelationshipTypes.LazyLoad)
        Public ReadOnly Property StructuredProductPrices() As StructuredProductPriceList
            Get

                ' On first load the prices are checked against the minimum allowable markup
                ' immediately, so warnings show without an edit.
                If FieldManager.FieldExists(_StructuredProductPricesProperty) = False Then
                    LoadProperty(_StructuredProductPricesProperty, StructuredProductPriceList.GetList(Id))
                    GetProperty(_StructuredProductPricesProperty).CheckMinimumAllowableMarkup()
                End If
                Return GetProperty(_StructuredProductPricesProperty)
            End Get

        End Property


        ''' <summary>
        ''' Supplier changes are routed here by OnChildChanged, so CountBackToBackSuppliers
        ''' re-counts the flagged suppliers.
        ''' </summary>
        Private Shared ReadOnly _StructuredProductSuppliersProperty As PropertyInfo(Of StructuredProductSupplierList) = RegisterProperty(Of StructuredProductSupplierList)(Function(f) f.StructuredProductSuppliers,
                                                                                                                                                                                 Nothing,
                                                                                                                                                                                 RelationshipTypes.LazyLoad)
        Public ReadOnly Property StructuredProductSuppliers() As StructuredProductSupplierList
            Get

                If FieldManager.FieldExists(_StructuredProductSuppliersProperty) = False Then
                    LoadProperty(_StructuredProductSuppliersProperty, StructuredProductSupplierList.GetList(Id))
                End If
                Return GetProperty(_StructuredProductSuppliersProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unit of measure changes are routed here by OnChildChanged, and also re-run the lot and
        ''' serial tracking rules.
        ''' </summary>
        Private Shared ReadOnly _StructuredProductUnitsOfMeasureProperty As PropertyInfo(Of StructuredProductUnitOfMeasureList) = RegisterProperty(Of StructuredProductUnitOfMeasureList)(Function(f) f.StructuredProductUnitsOfMeasure,
                                                                                                                                                                                         Nothing,
                                                                                                                                                                                         RelationshipTypes.LazyLoad)
        Public ReadOnly Property StructuredProductUnitsOfMeasure() As StructuredProductUnitOfMeasureList
            Get
                If FieldManager.FieldExists(_StructuredProductUnitsOfMeasureProperty) = False Then
                    LoadProperty(_StructuredProductUnitsOfMeasureProperty, StructuredProductUnitOfMeasureList.GetList(Id))
                End If
                Return GetProperty(_StructuredProductUnitsOfMeasureProperty)
            End Get
        End Property

        ''' <summary>
        ''' Products holds the generated variants. DataPortal_Create gives new records an empty
        ''' list, and GenerateProducts replaces it whenever the structure changes.
        ''' </summary>
        Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of StructuredProductProductList) = RegisterProperty(Of StructuredProductProductList)(Function(f) f.Products,
                                                                                                                                                      Nothing,
                                                                                                                                                      RelationshipTypes.LazyLoad)

        Public ReadOnly Property Products() As StructuredProductProductList
            Get
                ' A fetched list is loaded and then has its details generated. GenerateProducts
                ' replaces this list whenever the structure changes.
                If FieldManager.FieldExists(_ProductsProperty) = False Then
                    ' GetList receives this object itself, not just the Id, so the list can be
                    ' built in the context of the owning record.
                    LoadProperty(_ProductsProperty, StructuredProductProductList.GetList(Me))
                    ' ReadProperty is used because the value was just loaded. The second argument
                    ' is True here, whereas the rules call GenerateProductDetails with False.
                    ReadProperty(_ProductsProperty).GenerateProductDetails(Me, True)
                End If
                Return GetProperty(_ProductsProperty)
            End Get
        End Property

        ''' <summary>
        ''' The structure detail is cached in a field but always tied to the current
        ''' ProductStructureId.
        ''' </summary>
        Private Shared ReadOnly _ProductStructureDetailProperty As PropertyInfo(Of ProductStructureDetailInfo) = RegisterProperty(Of ProductStructureDetailInfo)(Function(f) f.ProductStructureDetail,
                                                                                                                                                              Nothing,
                                                                                                                                                              RelationshipTypes.LazyLoad)
        Public ReadOnly Property ProductStructureDetail() As ProductStructureDetailInfo
            Get
                ' Reloaded whenever ProductStructureId no longer matches the cached detail, so
                ' rules and CanWriteProperty always see the current structure.
                If FieldManager.FieldExists(_ProductStructureDetailProperty) = False OrElse
                   ReadProperty(_ProductStructureDetailProperty).Id <> ProductStructureId Then
                    ' For an Id with no matching structure, the detail's IsValid is False.
                    ' ValidProductStructure reports that as "Product structure does not exist",
                    ' and CanWriteProperty locks the other fields while it is also inactive.
                    LoadProperty(_ProductStructureDetailProperty, ProductStructureDetailInfo.GetObject(ProductStructureId))
                End If
                Return GetProperty(_ProductStructureDetailProperty)
            End Get
        End Property

        ''' <summary>
        ''' The list fields below are filled only on first access. The Boolean fields cache
        ''' existence answers so the lists themselves need not be loaded.
        ''' </summary>
        Private Shared ReadOnly _PicturesProperty As PropertyInfo(Of PictureList) = RegisterProperty(Of PictureList)(Function(f) f.Pictures,
                                                                                                                    Nothing,
                                                                                                                    RelationshipTypes.LazyLoad)
        Private Shared ReadOnly _DocumentsProperty As PropertyInfo(Of DocumentStoreList) = RegisterProperty(Of DocumentStoreList)(Function(f) f.Documents,
                                                                                                                                 Nothing,
                                                                                                                                 RelationshipTypes.LazyLoad)
        Private Shared ReadOnly _ActivitiesProperty As PropertyInfo(Of ActivityStoreList) = RegisterProperty(Of ActivityStoreList)(Function(f) f.Activities,
                                                                                                                                  Nothing,
                                                                                                                                  RelationshipTypes.LazyLoad)
        Private Shared ReadOnly _CaseFilesProperty As PropertyInfo(Of CaseFileStoreList) = RegisterProperty(Of CaseFileStoreList)(Function(f) f.CaseFiles,
                                                                                                                                 Nothing,
                                                                                                                                 RelationshipTypes.LazyLoad)
        Private Shared ReadOnly _DocumentsExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.DocumentsExist)
        Private Shared ReadOnly _ActivitiesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.ActivitiesExist)
        Private Shared ReadOnly _CaseFilesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.CaseFilesExist)
        Private Shared ReadOnly _PicturesExistProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(f) f.PicturesExist)
        ''' <summary>
        ''' Notes and reminders use nullable Booleans, where Nothing means the existence query has
        ''' not run yet.
        ''' </summary>
        Private Shared ReadOnly _NotesExistsProperty As PropertyInfo(Of Boolean?) = RegisterProperty(Of Boolean?)(Function(f) f.NotesExist)
        Private Shared ReadOnly _RemindersExistsProperty As PropertyInfo(Of Boolean?) = RegisterProperty(Of Boolean?)(Function(f) f.RemindersExist)

        Public ReadOnly Property Pictures() As PictureList Implements IPictureList.Pictures
            Get
                If FieldManager.FieldExists(_PicturesProperty) = False Then
                    ' Pictures, documents, activities and case files are all looked up by this Id
                    ' together with the runtime type, which keeps them separate from records of
                    ' other types with the same Id.
                    LoadProperty(_PicturesProperty, PictureList.GetList(Id, Me.GetType))
                End If
                Return GetProperty(_PicturesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Documents are loaded once and not refreshed on later reads, unlike Activities and
        ''' CaseFiles.
        ''' </summary>
        Public ReadOnly Property Documents() As DocumentStoreList Implements IDocumentStoreList.Documents
            Get
                If FieldManager.FieldExists(_DocumentsProperty) = False Then
                    LoadProperty(_DocumentsProperty, DocumentStoreList.GetList(Id, Me.GetType))
                End If
                Return GetProperty(_DocumentsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets a list of activities.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>Always refreshes the (filtered) list on get</remarks>
        Public ReadOnly Property Activities() As ActivityStoreList Implements IActivityStoreList.Activities
            Get
                ' Refreshed from the database on every get after the first. ActivitiesExist
                ' therefore also re-queries once the list is loaded.
                If FieldManager.FieldExists(_ActivitiesProperty) = False Then
                    ' The first read loads the list. Every later read calls RefreshList on the
                    ' same instance, so callers holding the list see it updated.
                    LoadProperty(_ActivitiesProperty, ActivityStoreList.GetList(Id, Me.GetType))
                Else
                    GetProperty(_ActivitiesProperty).RefreshList(Id, Me.GetType)
                End If
                Return GetProperty(_ActivitiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets a list of case files.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>Always refreshes the (filtered) list on get</remarks>
        Public ReadOnly Property CaseFiles() As CaseFileStoreList Implements ICaseFileStoreList.CaseFiles
            Get
                If FieldManager.FieldExists(_CaseFilesProperty) = False Then
                    ' CaseFiles follows the same load-then-refresh pattern as Activities.
                    LoadProperty(_CaseFilesProperty, CaseFileStoreList.GetList(Id, Me.GetType))
                Else
                    GetProperty(_CaseFilesProperty).RefreshList(Id, Me.GetType)
                End If
                Return GetProperty(_CaseFilesProperty)
            End Get
        End Property

        Public ReadOnly Property DocumentsExist() As Boolean Implements IDocumentStoreList.DocumentsExist
            Get
                ' When the list is loaded it is the source of truth. Otherwise a cached existence
                ' flag is used, queried once and never reset here.
                If FieldManager.FieldExists(_DocumentsProperty) Then
                    ' Any document in the loaded list makes this True. An empty loaded list gives
                    ' False without querying.
                    Return (From result In Documents Select result).Any
                Else
                    If FieldManager.FieldExists(_DocumentsExistProperty) = False Then
                        LoadProperty(_DocumentsExistProperty, DocumentStoreList.Exists(Id, Me.GetType))
                    End If
                    Return ReadProperty(_DocumentsExistProperty)
                End If
            End Get
        End Property

        Public ReadOnly Property ActivitiesExist() As Boolean Implements IActivityStoreList.ActivitiesExist
            Get
                ' Calling Activities refreshes the list, so this check queries the database each
                ' time once the list exists.
                If FieldManager.FieldExists(_ActivitiesProperty) Then
                    ' Once the list is loaded, this reads Activities, which refreshes the list
                    ' before Any is evaluated.
                    Return (From result In Activities Select result).Any
                Else
                    If FieldManager.FieldExists(_ActivitiesExistProperty) = False Then
                        LoadProperty(_ActivitiesExistProperty, ActivityStoreList.Exists(Id, Me.GetType))
                    End If
                    Return ReadProperty(_ActivitiesExistProperty)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Once CaseFiles has been read, the answer comes from the refreshed list. Before that,
        ''' CaseFileStoreList.Exists answers for this Id and type.
        ''' </summary>
        Public ReadOnly Property CaseFilesExist() As Boolean Implements ICaseFileStoreList.CaseFilesExist
            Get
                If FieldManager.FieldExists(_CaseFilesProperty) Then
                    ' Calling CaseFiles refreshes the list, so this check queries the database
                    ' each time once the list exists.
                    Return (From result In CaseFiles Select result).Any
                Else
                    If FieldManager.FieldExists(_CaseFilesProperty) = False Then
                        LoadProperty(_CaseFilesExistProperty, CaseFileStoreList.Exists(Id, Me.GetType))
                    End If
                    Return ReadProperty(_CaseFilesExistProperty)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Once Pictures is loaded, the answer comes from that list. Before that,
        ''' PictureList.Exists answers for this Id and type.
        ''' </summary>
        Public ReadOnly Property PicturesExist() As Boolean Implements IPictureList.PicturesExist
            Get
                If FieldManager.FieldExists(_PicturesProperty) Then
                    Return (From result In Pictures Select result).Any
                Else
                    If FieldManager.FieldExists(_PicturesProperty) = False Then
                        LoadProperty(_PicturesExistProperty, PictureList.Exists(Id, Me.GetType))
                    End If
                    Return ReadProperty(_PicturesExistProperty)
                End If
            End Get
        End Property


        ''' <summary>
        ''' A False result makes the property read-only. Checks run top to bottom, and the first
        ''' matching branch decides. A property with no matching branch falls through to the base
        ''' class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' While the product structure is neither valid nor active, every field except
            ' ProductStructureId is read-only. This leaves only the structure to be corrected.
            If Not propertyName.Equals(_ProductStructureIdProperty.Name) AndAlso
               (Not ProductStructureDetail.IsValid AndAlso Not ProductStructureDetail.Active) Then
                Return False
            End If

            ' The structure of a saved record is locked once any generated product has been
            ' created. The check only runs when Products is already loaded, so calling
            ' CanWriteProperty does not lazy-load and regenerate the product list.
            If Not IsNew AndAlso propertyName.Equals(_ProductStructureIdProperty.Name) AndAlso
               FieldManager.FieldExists(_ProductsProperty) AndAlso
               (From result In Products Where result.Created = True Select result).Any = True Then
                Return False
            End If

            ' LastCost is editable until HasPurchaseDeliveries finds a matching posted
            ' transaction. It is always editable on a new record, because that method skips the
            ' query.
            If propertyName.Equals(_LastCostProperty.Name) Then
                Return Not HasPurchaseDeliveries()

            ElseIf propertyName.Equals(_StandardCostProperty.Name) Then
                ' For example, Average costing makes StandardCost read-only. Standard costing with
                ' a generated product holding 5 units on hand also makes it read-only.
                Return CostingMethod = Enumerations.InventoryCostingMethod.Standard AndAlso
                       Not HasAnyQuantityOnHand()

            ElseIf propertyName.Equals(_AllowNegativeStockProperty.Name) Then
                ' Negative stock is allowed only for diminishing stock costed by Average or
                ' Standard, and only while no generated product already has a negative balance.
                Return IsDiminishingStock AndAlso
                       (CostingMethod = Enumerations.InventoryCostingMethod.Average OrElse
                        CostingMethod = Enumerations.InventoryCostingMethod.Standard) AndAlso
                        Not HasAnyNegativeQuantityOnHand()

            ElseIf propertyName.Equals(_IsDiminishingStockProperty.Name) AndAlso
                   IsDiminishingStock Then
                ' This branch matches only while the flag is True, so it can be cleared only with
                ' zero balances. When the flag is already False, the base class decides.
                Return Not HasAnyQuantityOnHand()

            ElseIf propertyName.Equals(_CostingMethodProperty.Name) Then
                ' The costing method is fixed to Standard for non-diminishing stock, and cannot
                ' change once any generated product has stock on hand.
                Return IsDiminishingStock AndAlso
                         Not HasAnyQuantityOnHand()

            ElseIf (propertyName.Equals(_AllowTrackingOnStockInProperty.Name) OrElse
                    propertyName.Equals(_AllowTrackingOnStockOutProperty.Name)) Then
                ' Can change this if no tracking issues or deliveries.
                Return (LicenseRights.ModuleRights.HasSerialTracked OrElse
                        LicenseRights.ModuleRights.HasLotTracked) AndAlso
                       Not HasTrackingDetails()

            ElseIf propertyName.Equals(_IsSerialTrackedProperty.Name) Then
                ' Needs the licence, at least one tracking direction, and no serial or lot rows
                ' for any generated product. With both directions off, serial tracking cannot be
                ' switched on.
                Return LicenseRights.ModuleRights.HasSerialTracked AndAlso
                       (AllowTrackingOnStockIn OrElse AllowTrackingOnStockOut) AndAlso
                       Not HasTrackingDetails()

            ElseIf propertyName.Equals(_IsLotTrackedProperty.Name) Then
                Return LicenseRights.ModuleRights.HasLotTracked AndAlso
                       (AllowTrackingOnStockIn OrElse AllowTrackingOnStockOut) AndAlso
                       Not HasTrackingDetails()

            ElseIf propertyName.Equals(_AllowDuplicateSerialNosProperty.Name) AndAlso
                   Not IsSerialTracked Then
                ' Duplicate serial numbers can be allowed only on a serial tracked product. When
                ' serial tracking is on, the base class decides.
                Return False

            ElseIf propertyName.Equals(_LotUseByDateReqdProperty.Name) AndAlso
                   Not IsLotTracked Then
                ' Use-by dates can be required only for lot tracked products. Otherwise the base
                ' class decides.
                Return False

            ElseIf propertyName.Equals(_DefaultUOMProperty.Name) _
                AndAlso StructuredProductUnitsOfMeasure.Count > 1 Then
                ' Reached only when more than one unit of measure is attached, so the result is
                ' False. With one or no units the base class decides.
                Return StructuredProductUnitsOfMeasure.Count <= 1

            ElseIf propertyName = _AllowUnitCostEditProperty.Name _
                AndAlso IsDiminishingStock Then
                ' Unit cost editing is locked for diminishing stock, matching
                ' IsDimishingStockChanged and the fetch logic that force it False.
                Return False 'default to false

            ElseIf propertyName = _AllowSalesPickProperty.Name _
              AndAlso IsDiminishingStock Then
                ' Sales pick is locked for diminishing stock. IsDimishingStockChanged sets it True
                ' under BypassPropertyChecks.
                Return False 'default to false

            ElseIf propertyName.Equals(_PostingMethodProperty.Name) Then

                ' When the company posts by Location or by ProductGroup, the product cannot
                ' override it. Otherwise the product's own posting method can change only until it
                ' has transactions.
                If Defaults.IC.PostByMethod = Enumerations.InventoryPostByMethod.Location OrElse
                   Defaults.IC.PostByMethod = Enumerations.InventoryPostByMethod.ProductGroup Then
                    ' For a company posting by Location or ProductGroup, the product's posting
                    ' method is always read-only.
                    Return False
                End If

                ' TransactionsExist is asked for this type and Id. For a new record, that is the
                ' temporary Id from DataPortal_Create.
                Return Not Validation.HasTransactionsRule.TransactionsExist(GetType(StructuredProduct), Id)

            Else
                ' Every property not matched above, including Code, Description, the Allow flags
                ' and the tax codes, uses the base class permission.
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' Children report changes through this override. The class sees the change by runtime
        ''' type, so only exact item and list types match, not derived types.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)

            ' Maps a change in a child or child list to the owning property, so the rules attached
            ' to that list property run again.
            If e.ChildObject.GetType Is GetType(StructuredProductLocation) OrElse
               e.ChildObject.GetType Is GetType(StructuredProductLocationList) Then
                ' Raising PropertyHasChanged for the list property runs LocationRequired and
                ' LocationsAreValid again.
                PropertyHasChanged(_StructuredProductLocationsProperty.Name)

            ElseIf e.ChildObject.GetType Is GetType(StructuredProductSupplier) OrElse
                e.ChildObject.GetType Is GetType(StructuredProductSupplierList) Then
                ' The supplier property carries CountBackToBackSuppliers, so adding a supplier or
                ' toggling IsBackToBackSupplier is re-checked at once.
                PropertyHasChanged(_StructuredProductSuppliersProperty.Name)

            ElseIf e.ChildObject.GetType Is GetType(StructuredProductUnitOfMeasure) OrElse
                e.ChildObject.GetType Is GetType(StructuredProductUnitOfMeasureList) Then
                ' The unit list property carries CheckUOMForBackToBackOrdering. Unit changes also
                ' re-run tracking rules because fractional units affect serial tracking.
                PropertyHasChanged(_StructuredProductUnitsOfMeasureProperty.Name)

                'Check that tracking is allowed
                PropertyHasChanged(_IsLotTrackedProperty.Name)
                PropertyHasChanged(_IsSerialTrackedProperty.Name)
            End If

            ' The base handler still runs for every child type, including the ones not mapped
            ' above.
            MyBase.OnChildChanged(e)
        End Sub

        ''' <summary>
        ''' Rules receive the object and RuleArgs. Returning False with a Description breaks the
        ''' rule. Several rules here also act on other fields or children, and most of those do
        ''' nothing unless RuleState is None.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Code must be unique across the StructuredProduct table. The row's own
            ' StructuredProductId is passed so the record does not match itself.
            ValidationRules.AddRule(Of Object, NoDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicatesAllowed,
                                                                            New NoDuplicatesAllowedArgs(_CodeProperty,
                                                                                                        "[ic].[StructuredProduct]", "Code", "StructuredProductId"), Validation.RulePriority.Normal)

            ' Code, Description and ExtendedDescription each get the same rule, so any text change
            ' is copied into the generated products.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf UpdateProductDetails, _CodeProperty, Validation.RulePriority.AboveNormal)
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf UpdateProductDetails, _DescriptionProperty, Validation.RulePriority.AboveNormal)
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf UpdateProductDetails, _ExtendedDescriptionProperty, Validation.RulePriority.AboveNormal)

            ' Two rules guard the base unit: the common ValidUnitOfMeasure check and ValidBaseUOM,
            ' which adds the existence and active checks.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf Validation.CommonRules.ValidUnitOfMeasure, _DefaultUOMProperty, Validation.RulePriority.Normal)
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf ValidBaseUOM, _DefaultUOMProperty, Validation.RulePriority.Normal)
            ' LastCost feeds both price markup recalculation and the last purchase cost held on
            ' each location.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf UpdatePricesCalculations, _LastCostProperty)
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf UpdateLocationsLastPurchaseCost, _LastCostProperty)
            ' StandardCost shares UpdatePricesCalculations with LastCost. The rule itself decides
            ' which cost matters for the current costing method.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf UpdatePricesCalculations, _StandardCostProperty)

            ' This rule rebuilds the unit list whenever the base unit changes, outside fetch and
            ' update.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf UpdateUnitOfMeasureDetails, _DefaultUOMProperty, Validation.RulePriority.AboveNormal)
            ' UpdateAllowNegativeStock is attached to CostingMethod and IsDiminishingStock, and
            ' later to BackToBackOrderingMethodId. A change to any of these can clear or reject
            ' negative stock.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf UpdateAllowNegativeStock, _CostingMethodProperty, Validation.RulePriority.AboveNormal)
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf UpdateAllowNegativeStock, _IsDiminishingStockProperty, Validation.RulePriority.Normal)
            ' The method name is spelled IsDimishingStockChanged and must stay that way to match
            ' this reference.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf IsDimishingStockChanged, _IsDiminishingStockProperty, Validation.RulePriority.AboveNormal)

            ' LocationRequired fails when no location exists. LocationsAreValid only re-runs the
            ' children's rules and never fails itself.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf LocationRequired, _StructuredProductLocationsProperty, Validation.RulePriority.Normal)
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf LocationsAreValid, _StructuredProductLocationsProperty, Validation.RulePriority.AboveNormal)
            ' The same rule is attached to both tracking flags. It reads e.PropertyName to decide
            ' which dependent flag to reset.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf SerialOrLotTracked, _IsSerialTrackedProperty, Validation.RulePriority.Normal)
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf SerialOrLotTracked, _IsLotTrackedProperty, Validation.RulePriority.Normal)

            ' These two rules take IProductRules rather than StructuredProduct, so they read this
            ' record through the private interface implementations further down.
            ValidationRules.AddRule(Of IProductRules)(AddressOf ValidProductGroup, _GroupProperty, Validation.RulePriority.Normal)
            ValidationRules.AddRule(Of IProductRules)(AddressOf ValidTrackingOptions, _AllowTrackingOnStockInProperty, Validation.RulePriority.Normal)
            ' ValidTrackingOptions checks the direction flags through IProductRules.
            ' UpdateTrackingOptions then clears serial and lot flags when neither direction is
            ' allowed.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf UpdateTrackingOptions, _AllowTrackingOnStockInProperty, Validation.RulePriority.AboveNormal)

            ' Checking rules for the first property also checks rules for the second. The True
            ' argument makes the link run in both directions.
            ValidationRules.AddDependentProperty(_AllowTrackingOnStockOutProperty, _AllowTrackingOnStockInProperty)
            ' Only this link passes True, so IsSerialTracked and AllowTrackingOnStockIn each
            ' re-check the other. The lot tracking link below is one-way.
            ValidationRules.AddDependentProperty(_IsSerialTrackedProperty, _AllowTrackingOnStockInProperty, True)
            ValidationRules.AddDependentProperty(_IsLotTrackedProperty, _AllowTrackingOnStockInProperty)

            ' Both tax codes use ValidTaxCode. Only the sales tax code also recalculates
            ' tax-inclusive prices.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf ValidTaxCode, _SalesTaxCodeIdProperty, Validation.RulePriority.Normal)
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf UpdateInclusivePrices, _SalesTaxCodeIdProperty, Validation.RulePriority.AboveNormal)
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf ValidTaxCode, _PurchasesTaxCodeIdProperty, Validation.RulePriority.Normal)
            ValidationRules.AddRule(AddressOf ValidProductSortCode, _SortCodeIdProperty, Validation.RulePriority.Normal)

            ' ValidProductStructure reports a missing or inactive structure. GenerateProducts then
            ' rebuilds the product list from the same ProductStructureDetail.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf ValidProductStructure, _ProductStructureIdProperty, Validation.RulePriority.Normal)
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf GenerateProducts, _ProductStructureIdProperty, Validation.RulePriority.AboveNormal)

            ' Mass and Volume share ValidUnit, which uses e.PropertyName to tell them apart.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf ValidUnit, _MassProperty)
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf ValidUnit, _VolumeProperty)

            ' ValidCostingMethod is the only rule with BelowNormal priority.
            ' ValidateMarkupPriceCostingMethods re-checks affected prices.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf ValidCostingMethod, _CostingMethodProperty, Validation.RulePriority.BelowNormal)
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf ValidateMarkupPriceCostingMethods, _CostingMethodProperty, Validation.RulePriority.Normal)
            ' When CostingMethod changes, the tracking, negative stock and diminishing flags are
            ' re-validated, because ValidCostingMethod reads all of them.
            ValidationRules.AddDependentProperty(_IsSerialTrackedProperty, _CostingMethodProperty)
            ' CostingMethod carries UpdateAllowNegativeStock, ValidCostingMethod and
            ' ValidateMarkupPriceCostingMethods, so these links tie the negative stock, tracking
            ' and diminishing flags to those checks.
            ValidationRules.AddDependentProperty(_AllowNegativeStockProperty, _CostingMethodProperty)
            ValidationRules.AddDependentProperty(_AllowTrackingOnStockInProperty, _CostingMethodProperty)
            ValidationRules.AddDependentProperty(_AllowTrackingOnStockOutProperty, _CostingMethodProperty)
            ValidationRules.AddDependentProperty(_IsDiminishingStockProperty, _CostingMethodProperty)

            ' Changing the supplier list re-checks the back-to-back ordering method, which now
            ' depends on the count of back-to-back suppliers.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf CountBackToBackSuppliers, _StructuredProductSuppliersProperty)
            ' BackToBackOrderingMethodId is linked to the supplier list, whose
            ' CountBackToBackSuppliers rule enforces exactly one back-to-back supplier unless the
            ' method is Never.
            ValidationRules.AddDependentProperty(_BackToBackOrderingMethodIdProperty, _StructuredProductSuppliersProperty)
            ' For this property, UpdateAllowNegativeStock also reports the conflict between
            ' back-to-back ordering and negative stock, because that branch tests e.PropertyName.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf UpdateAllowNegativeStock, _BackToBackOrderingMethodIdProperty)
            ValidationRules.AddDependentProperty(_AllowNegativeStockProperty, _BackToBackOrderingMethodIdProperty)

            ' Changing the unit list re-checks back-to-back ordering, because the base unit must
            ' allow purchasing.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf CheckUOMForBackToBackOrdering, _StructuredProductUnitsOfMeasureProperty)
            ' BackToBackOrderingMethodId is linked to the unit list, whose
            ' CheckUOMForBackToBackOrdering rule needs the base unit to allow purchasing.
            ValidationRules.AddDependentProperty(_BackToBackOrderingMethodIdProperty, _StructuredProductUnitsOfMeasureProperty)

            ' Serial tracking gets two unit checks: fractional unit counts are rejected, and the
            ' unit list's own validation is re-run.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf CheckUOMsAttached, _IsSerialTrackedProperty)
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf CheckRuleforUOMList, _IsSerialTrackedProperty)

            ' DocumentFolderIsOnNetwork is added without a target type argument, like
            ' ValidProductSortCode.
            ValidationRules.AddRule(AddressOf DocumentFolderIsOnNetwork, _DocumentFolderProperty)

            ' The markup method, both costs and the costing method are re-checked together. Each
            ' of them feeds the minimum allowable markup.
            ValidationRules.AddRule(Of StructuredProduct)(AddressOf ValidateMinimumAllowableMarkup, _MinimumMarkupProperty)
            ' MinimumMarkupMethod, LastCost, StandardCost and CostingMethod are each linked to
            ' MinimumMarkup, whose ValidateMinimumAllowableMarkup rule re-checks every price.
            ValidationRules.AddDependentProperty(_MinimumMarkupMethodProperty, _MinimumMarkupProperty)
            ValidationRules.AddDependentProperty(_LastCostProperty, _MinimumMarkupProperty)
            ValidationRules.AddDependentProperty(_StandardCostProperty, _MinimumMarkupProperty)
            ValidationRules.AddDependentProperty(_CostingMethodProperty, _MinimumMarkupProperty)

            ' Group and location changes re-check the posting method and active state. Their
            ' validity depends on the group and the locations.
            ValidationRules.AddDependentProperty(_PostingMethodProperty, _GroupProperty)
            ValidationRules.AddDependentProperty(_PostingMethodProperty, _StructuredProductLocationsProperty)
            ValidationRules.AddDependentProperty(_IsActiveProperty, _GroupProperty)
            ValidationRules.AddDependentProperty(_IsActiveProperty, _StructuredProductLocationsProperty)
        End Sub

        ''' <summary>
        ''' Never fails. It only triggers price row rules, so the result of the re-check shows on
        ''' the price rows, not on this object.
        ''' </summary>
        Private Shared Function ValidateMarkupPriceCostingMethods(target As StructuredProduct, e As RuleArgs) As Boolean
            ' Side-effect rules like this one act only when RuleState is None. Fetch and update
            ' passes then do not touch child prices.
            If target.RuleState <> ValidationRuleState.None Then Return True

            ' Switching to Standard re-checks prices marked up on Average cost. Switching to any
            ' other method re-checks prices marked up on Standard cost, because the valid markup
            ' basis depends on the costing method.
            If e.PropertyName.Equals(_CostingMethodProperty.Name) AndAlso
                target.CostingMethod = InventoryCostingMethod.Standard Then
                ' ToList copies the rows into a new list before the loop runs each row's
                ' CheckRules. Only rows using a markup percentage on the basis that has just
                ' become wrong are re-checked.
                target.StructuredProductPrices.ToList.ForEach(
                    Sub(obj)
                        If obj.UseMarkupPercentage AndAlso obj.MarkupCostingMethod = MarkupCostingMethod.Average Then
                            obj.CheckRules("MarkupCostingMethod")
                        End If
                    End Sub)
            ElseIf e.PropertyName.Equals(_CostingMethodProperty.Name) AndAlso
                    target.CostingMethod <> InventoryCostingMethod.Standard Then
                ' For example, switching from Standard to Average re-checks only the rows marked
                ' up on Standard cost.
                target.StructuredProductPrices.ToList.ForEach(
                    Sub(obj)
                        If obj.UseMarkupPercentage AndAlso obj.MarkupCostingMethod = MarkupCostingMethod.Standard Then
                            obj.CheckRules("MarkupCostingMethod")
                        End If
                    End Sub)
            End If

            Return True
        End Function

        ''' <summary>
        ''' The cost that drives markups is StandardCost under Standard costing and LastCost
        ''' otherwise. A change to the other cost leaves prices untouched.
        ''' </summary>
        Private Shared Function UpdatePricesCalculations(target As StructuredProduct, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.None Then Return True

            ' Markups are recalculated only when the cost that drives them changes: StandardCost
            ' under Standard costing, LastCost under every other method.
            If (target.CostingMethod = InventoryCostingMethod.Standard AndAlso e.PropertyName.Equals(_StandardCostProperty.Name)) OrElse
                (target.CostingMethod <> InventoryCostingMethod.Standard AndAlso e.PropertyName.Equals(_LastCostProperty.Name)) Then
                ' Every price row re-runs its MarkupPercentage rules against the new cost.
                target.StructuredProductPrices.ToList.ForEach(
                    Sub(obj)
                        obj.CheckRules("MarkupPercentage")
                    End Sub)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Runs only for LastCost changes outside fetch and update. Each location receives the
        ''' rounded LastCost value.
        ''' </summary>
        Private Shared Function UpdateLocationsLastPurchaseCost(target As StructuredProduct, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.None Then Return True
            ' Every location's last purchase cost follows the product's LastCost, whatever the
            ' costing method. Skipped outside the None state so that fetch does not overwrite
            ' location data.
            target.StructuredProductLocations.ToList.ForEach(
                Sub(obj)
                    ' Locations are loaded first if they were not loaded yet, because the
                    ' StructuredProductLocations getter lazy-loads them.
                    obj.UpdateLastPurchaseCost(target.LastCost)
                End Sub)
            Return True
        End Function

        ''' <summary>
        ''' Always returns True. Any problems with the units are reported by the list's
        ''' ValidateList, not by this object.
        ''' </summary>
        Private Shared Function CheckRuleforUOMList(target As StructuredProduct, e As RuleArgs) As Boolean
            ' Runs whenever the serial tracking rules run, so the unit list is re-validated
            ' against the current tracking setting.
            target.StructuredProductUnitsOfMeasure.ValidateList()
            Return True
        End Function

        ''' <summary>
        ''' Acts only when the rule fires for IsSerialTracked itself and the flag is True. Turning
        ''' serial tracking off never fails here.
        ''' </summary>
        Private Shared Function CheckUOMsAttached(target As StructuredProduct, e As RuleArgs) As Boolean

            'Serial Tracking cannot be attached to UOMs that are fractional
            If e.PropertyName = _IsSerialTrackedProperty.Name AndAlso target.IsSerialTracked Then
                ' Each attached unit is looked up through UnitOfMeasureDetailInfo.GetObject, one
                ' lookup per unit, and the first fractional unit ends the loop.
                For Each UOM In target.StructuredProductUnitsOfMeasure
                    Dim numberOfUnits As Decimal = UnitOfMeasureDetailInfo.GetObject(UOM.UnitOfMeasureId).NumberOfUnits
                    ' A whole number has equal ceiling and floor. For example, 2.5 gives a ceiling
                    ' of 3 and a floor of 2, so it fails, while 12 gives 12 and 12 and passes.
                    If (Decimal.Ceiling(numberOfUnits) <> Decimal.Floor(numberOfUnits)) Then
                        e.Description = "Serial tracking is not allowed if linked to unit of measure(s) expressed in fractions."
                        Return False
                    End If
                Next
            End If

            Return True
        End Function

        ''' <summary>
        ''' Runs for DefaultUOM changes outside fetch and update. Entries the user had added to the
        ''' unit list are lost.
        ''' </summary>
        Private Shared Function UpdateUnitOfMeasureDetails(target As StructuredProduct, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.None Then Return True

            ' Changing the base unit discards every attached unit of measure. The list is rebuilt
            ' with a single entry for the new base unit, or left empty when DefaultUOM is 0.
            target.StructuredProductUnitsOfMeasure.Clear()

            If target.DefaultUOM <> 0 Then
                ' AddNew appends to the emptied list, so the new entry is always at index 0.
                target.StructuredProductUnitsOfMeasure.AddNew()
                Dim UOM = target.StructuredProductUnitsOfMeasure(0)
                UOM.UnitOfMeasureId = target.DefaultUOM
            End If

            Return True
        End Function

        ''' <summary>
        ''' The lookup can return a detail for an Id that does not exist. IsValid is checked before
        ''' Active so the two cases get different messages.
        ''' </summary>
        Private Shared Function ValidBaseUOM(target As StructuredProduct, e As RuleArgs) As Boolean


            ' A DefaultUOM of 0 is left to the Required rule. The active check applies only while
            ' the product itself is active.
            If target.DefaultUOM = 0 Then Return True
            'careful this item could be new!
            Dim UOM = UnitOfMeasureDetailInfo.GetObject(target.DefaultUOM)
            If Not UOM.IsValid Then
                e.Description = "Unit of Measure does not exist"
                Return False
            ElseIf target.IsActive AndAlso
                Not UOM.Active Then
                ' For example, an inactive unit is accepted on an inactive product but rejected as
                ' soon as IsActive is True.
                e.Description = "Unit of Measure must be active"
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Runs for supplier list changes and, through the dependency link, when the ordering
        ''' method changes.
        ''' </summary>
        Private Shared Function CountBackToBackSuppliers(target As StructuredProduct, e As RuleArgs) As Boolean

            ' With Never, no supplier count is enforced. Otherwise exactly one supplier must be
            ' flagged back-to-back: zero and two both fail.
            If target.BackToBackOrderingMethodId = Enumerations.BackToBackOrderingMethod.Never Then Return True

            ' Counts suppliers with IsBackToBackSupplier set. For example, three suppliers with
            ' two flagged gives 2, which fails with the more-than-one message.
            Dim args = target.StructuredProductSuppliers.Where(Function(obj) obj.IsBackToBackSupplier = True).Count()

            If args > 1 Then
                e.Description = "Cannot have more than one Back to Back Supplier"
                Return False
            ElseIf args < 1 Then
                e.Description = "Must have at least one Back to Back Supplier"
                Return False
            End If

            Return True

        End Function

        ''' <summary>
        ''' Passes when the method is Never. Otherwise only the list entry matching DefaultUOM is
        ''' inspected, through its CanPurchase flag.
        ''' </summary>
        Private Shared Function CheckUOMForBackToBackOrdering(target As StructuredProduct, e As RuleArgs) As Boolean

            If target.BackToBackOrderingMethodId = Enumerations.BackToBackOrderingMethod.Never Then Return True

            ' Fails only when the base unit is in the list and cannot be purchased. If the base
            ' unit is missing from the list, this rule passes.
            If target.StructuredProductUnitsOfMeasure.Any(Function(obj) obj.UnitOfMeasureId = target.DefaultUOM AndAlso
                                                                        Not obj.CanPurchase) Then
                e.Description = "Base UOM must allow 'Can Buy' for Back to Back Ordering"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' The branches are checked in order: the licence check first, then Serial costing's
        ''' structural requirements, then the rule that non-diminishing stock must use Standard.
        ''' </summary>
        Private Shared Function ValidCostingMethod(target As StructuredProduct, e As RuleArgs) As Boolean


            ' The licence check runs only when the rule fires for CostingMethod itself. The
            ' structural checks below also run when the rule fires through dependent properties.
            If e.PropertyName = _CostingMethodProperty.Name AndAlso
               target.CostingMethod = InventoryCostingMethod.Serial AndAlso
               Not LicenseRights.ModuleRights.HasSerialTracked Then
                ' For example, Serial costing without the serial tracking licence fails here
                ' before any tracking flags are examined.
                e.Description = "Not licensed for serial tracking and therefore cannot use serial costing"
                Return False

            ElseIf target.CostingMethod = InventoryCostingMethod.Serial AndAlso
                (Not target.IsSerialTracked OrElse
                 Not target.AllowTrackingOnStockIn OrElse
                 Not target.AllowTrackingOnStockOut OrElse
                 Not target.IsDiminishingStock OrElse
                 target.AllowNegativeStock) Then
                ' Serial costing needs serial tracking, both tracking directions, diminishing
                ' stock and AllowNegativeStock False. Any single mismatch fails with this message.
                e.Description = "Serial costing is allowed only for serial tracked products " _
                              & "allowing tracking both in and out. It must be diminishing " _
                              & "stock and not allow negative stock."
                Return False
            ElseIf target.CostingMethod <> InventoryCostingMethod.Standard AndAlso
                Not target.IsDiminishingStock Then
                ' For example, Average costing on non-diminishing stock fails here.
                ' IsDimishingStockChanged normally prevents this by forcing Standard first.
                e.Description = "Non diminishing stock must be standard costed"
                Return False
            End If


            Return True
        End Function

        ''' <summary>
        ''' Unlike the other side-effect rules, this one has no RuleState guard, so the clearing
        ''' step runs during fetch and update as well.
        ''' </summary>
        Private Shared Function UpdateAllowNegativeStock(target As StructuredProduct, e As RuleArgs) As Boolean

            ' BypassPropertyChecks lets the flag be cleared even when CanWriteProperty has made
            ' AllowNegativeStock read-only, which is always the case for FIFO, LIFO and Serial
            ' costing.
            Using target.BypassPropertyChecks
                ' For example, LIFO costing, or any costing with diminishing stock off, clears the
                ' flag regardless of what the user chose.
                If target.CostingMethod = InventoryCostingMethod.FIFO OrElse
                   target.CostingMethod = InventoryCostingMethod.LIFO OrElse
                   target.CostingMethod = InventoryCostingMethod.Serial OrElse
                   Not target.IsDiminishingStock Then
                    target.AllowNegativeStock = False
                End If
            End Using

            ' Reads with NOLOCK. Any posted sales order line with a positive allocated quantity
            ' for a product generated from this Id blocks negative stock.
            If target.AllowNegativeStock AndAlso
                ScalarCommand.RecordExists(String.Format("SELECT NULL
																									FROM {0} SOL WITH (NOLOCK) 
																									INNER JOIN {1} SO ON SO.{2} = SOL.{3} AND SO.{4} = 1
																									WHERE SOL.{5} = {6} AND  SOL.{7} > 0",
                                                        "[dr].[SalesOrderLine]",
                                                        "[dr].[SalesOrder]",
                                                        "SalesOrderId",
                                                        "SalesOrderId",
                                                        "IsPosted",
                                                        "ProductId",
                                                        "ANY (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @ProductId)",
                                                        "QuantityAllocated"),
                                           "@ProductId", target.Id) Then
                ' The query runs only while AllowNegativeStock is still True after the clearing
                ' step above, and it uses this record's Id as the parameter.
                e.Description = "This product has been allocated/reserved so it cannot allow negative stock."
                Return False

            ElseIf e.PropertyName.Equals(_BackToBackOrderingMethodIdProperty.Name) AndAlso
                    target.AllowNegativeStock AndAlso
                    target.BackToBackOrderingMethodId <> BackToBackOrderingMethod.Never Then
                ' Reported only when the rule fires for BackToBackOrderingMethodId, so the message
                ' lands on that property rather than on the costing fields.
                e.Description = "This product is set to use 'Back to Back Ordering' so it cannot allow negative stock."
                Return False
            End If

            Return True
        End Function


        ''' <summary>
        ''' Reading StructuredProductLocations here lazy-loads the list, so every rule check needs
        ''' it available. DataPortal_Create supplies an empty list for new records, which fails this
        ''' rule.
        ''' </summary>
        Private Shared Function LocationRequired(target As StructuredProduct, e As RuleArgs) As Boolean

            If target.StructuredProductLocations.Count = 0 Then
                e.Description = "At least a single location is required"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Always returns True. Failures show on the individual location objects, not on this
        ''' property.
        ''' </summary>
        Private Shared Function LocationsAreValid(target As StructuredProduct, e As RuleArgs) As Boolean
            ' Re-runs each location's rules in the fetch state, so location side-effect rules that
            ' skip non-None states do not fire.
            For Each prd In target.StructuredProductLocations
                prd.CheckRules(Validation.ValidationRuleState.OnFetch)
            Next
            Return True
        End Function

        ''' <summary>
        ''' LoadProperty is used to reset the dependent flags, so their own rules do not run and no
        ''' change notification cascades further.
        ''' </summary>
        Private Shared Function SerialOrLotTracked(target As StructuredProduct, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.None Then Return True

            ' Set boolean values
            If e.PropertyName.Equals(_IsSerialTrackedProperty.Name) Then
                target.LoadProperty(_AllowDuplicateSerialNosProperty, False)
            End If

            ' Set boolean values
            If e.PropertyName.Equals(_IsLotTrackedProperty.Name) Then
                target.LoadProperty(_LotUseByDateReqdProperty, False)
            End If


            Return True
        End Function

        ''' <summary>
        ''' Acts only outside fetch and update, so loading a stored record never rewrites its
        ''' costing method or sales pick.
        ''' </summary>
        Private Shared Function IsDimishingStockChanged(target As StructuredProduct, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.None Then Return True

            ' Non-diminishing stock is forced to Standard costing with no sales pick. Diminishing
            ' stock gets sales pick on and unit cost editing off. This matches the
            ' CanWriteProperty rules that lock those two flags.
            If Not target.IsDiminishingStock Then
                Using target.BypassPropertyChecks
                    ' BypassPropertyChecks is needed because CanWriteProperty may deny
                    ' CostingMethod while stock is on hand. The new value still runs
                    ' CostingMethod's rules.
                    target.CostingMethod = InventoryCostingMethod.Standard
                    target.AllowSalesPick = False
                End Using
            Else
                Using target.BypassPropertyChecks
                    ' AllowUnitCostEdit and AllowSalesPick are both read-only for diminishing
                    ' stock, so they can be set here only under the bypass.
                    target.AllowUnitCostEdit = False
                    target.AllowSalesPick = True
                End Using
            End If
            Return True
        End Function

        ''' <summary>
        ''' Has no RuleState guard, so it also runs during fetch and update. It only clears flags,
        ''' and only when both directions are off.
        ''' </summary>
        Private Shared Function UpdateTrackingOptions(target As StructuredProduct, e As RuleArgs) As Boolean
            ' With tracking disabled in both directions, all serial and lot flags are cleared.
            ' LoadProperty does not re-run their rules.
            If Not target.AllowTrackingOnStockIn AndAlso Not target.AllowTrackingOnStockOut Then
                target.LoadProperty(_IsSerialTrackedProperty, False)
                target.LoadProperty(_AllowDuplicateSerialNosProperty, False)
                target.LoadProperty(_IsLotTrackedProperty, False)
                target.LoadProperty(_LotUseByDateReqdProperty, False)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Has no RuleState guard and never fails. Every sales tax code change makes the price list
        ''' recalculate.
        ''' </summary>
        Private Shared Function UpdateInclusivePrices(target As StructuredProduct, e As RuleArgs) As Boolean
            ' A new sales tax code changes tax-inclusive prices, so every price is recalculated.
            target.StructuredProductPrices.UpdatePrices()
            Return True
        End Function

        ''' <summary>
        ''' Validates Minimum Allowable Pricing and throws not enough markup warning if not enough
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function ValidateMinimumAllowableMarkup(target As StructuredProduct, e As RuleArgs) As Boolean
            ' Re-checks all prices whenever the minimum markup or any of its dependent properties
            ' changes.
            target.StructuredProductPrices.CheckMinimumAllowableMarkup()
            Return True
        End Function

        ''' <summary>
        ''' Reading ProductStructureDetail reloads it if ProductStructureId has changed, so this
        ''' check always sees the current structure.
        ''' </summary>
        Private Shared Function ValidProductStructure(target As StructuredProduct, e As RuleArgs) As Boolean

            ' CanWriteProperty relies on this detail too: while the structure is invalid and
            ' inactive, every other field is read-only.
            If Not target.ProductStructureDetail.IsValid Then
                e.Description = "Product structure does not exist"
                Return False
            ElseIf Not target.ProductStructureDetail.Active Then
                e.Description = "Product structure must be active"
                Return False
            End If

            Return True
        End Function
        ''' <summary>
        ''' A negative Mass only fails when the rule fires for Mass, and likewise for Volume. Each
        ''' property's message stays on that property.
        ''' </summary>
        Private Shared Function ValidUnit(target As StructuredProduct, e As RuleArgs) As Boolean

            ' Mass and Volume share this rule. The message uses the property name that triggered
            ' it, for example "Mass cannot be less than zero".
            If (e.PropertyName.Equals(_MassProperty.Name) AndAlso
                target.Mass.Value < 0) OrElse
            (e.PropertyName.Equals(_VolumeProperty.Name) AndAlso
             target.Volume.Value < 0) Then
                ' The message is built from e.PropertyName, for example "Volume cannot be less
                ' than zero".
                e.Description = String.Format("{0} cannot be less than zero", e.PropertyName)
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Because only OnUpdate is skipped, this rule regenerates products during fetch-state
        ''' checks as well as during user edits.
        ''' </summary>
        Private Shared Function GenerateProducts(target As StructuredProduct, e As RuleArgs) As Boolean
            ' Unlike the other rules, this one skips only the OnUpdate state, not every non-None
            ' state.
            If target.RuleState = ValidationRuleState.OnUpdate Then Return True

            ' Replaces the whole in-memory product list with one generated fresh from the current
            ' structure, so edits to previously generated products are lost. Skipped during an
            ' update so that saving does not regenerate the list.
            target.LoadProperty(_ProductsProperty, StructuredProductProductList.GenerateList(target.ProductStructureDetail))
            ' The freshly generated list gets its details from this record's code, descriptions
            ' and settings, with the second argument False.
            target.Products.GenerateProductDetails(target, False)
            Return True

        End Function

        ''' <summary>
        ''' Has no RuleState guard. A Code, Description or ExtendedDescription change always reaches
        ''' Products, lazy-loading it if needed.
        ''' </summary>
        Private Shared Function UpdateProductDetails(target As StructuredProduct, e As RuleArgs) As Boolean
            ' Pushes the changed code or descriptions into the generated products, which derive
            ' their details from this record.
            target.Products.GenerateProductDetails(target, False)
            Return True
        End Function


#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private, so instances are created only through the data portal. Each construction
        ''' refreshes the tax list before any tax code rules run.
        ''' </summary>
        Private Sub New()
            ' force use of factory method
            Core.Transaction.TaxEngine.RefreshTaxList(True)
        End Sub


#End Region

#Region " Data Access - Create, Fetch, Update, Destroy "

        ''' <summary>
        ''' Fields are loaded with LoadProperty, so no business rules run while defaults are set.
        ''' The base DataPortal_Create call at the end runs the base class's create logic.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()

            ' The temporary Id is replaced by the value returned from the merge procedure on
            ' insert.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_IsActiveProperty, True)
            LoadProperty(_IsDiminishingStockProperty, True)
            LoadProperty(_CostingMethodProperty, Enumerations.InventoryCostingMethod.Average)
            ' Locations, prices and products get empty lists, so their lazy-load getters never
            ' query the database for a record that does not exist yet.
            LoadProperty(_StructuredProductLocationsProperty, StructuredProductLocationList.NewList)
            LoadProperty(_StructuredProductPricesProperty, StructuredProductPriceList.NewList)
            LoadProperty(_ProductsProperty, StructuredProductProductList.NewList)

            ' Tracking starts fully off. Combined with the licence checks, serial and lot tracking
            ' stay read-only until a direction is enabled.
            LoadProperty(_IsSerialTrackedProperty, False)
            LoadProperty(_IsLotTrackedProperty, False)
            LoadProperty(_AllowTrackingOnStockInProperty, False)
            LoadProperty(_AllowTrackingOnStockOutProperty, False)

            LoadProperty(_AllowSalesProperty, True)
            LoadProperty(_AllowPurchasesProperty, True)
            LoadProperty(_AllowJobsProperty, True)
            LoadProperty(_AllowServiceProperty, True)
            LoadProperty(_AllowInventoryProperty, True)

            LoadProperty(_StopSalesOrdersProperty, False)
            LoadProperty(_StopPurchaseOrdersProperty, False)
            LoadProperty(_StockReplenishmentOptionProperty, Enumerations.StockReplenishmentOption.Standard)
            LoadProperty(_MinimumMarkupMethodProperty, Enumerations.MinimumInventoryMarkupMethod.NeverEnforce)
            LoadProperty(_BackToBackOrderingMethodIdProperty, Enumerations.BackToBackOrderingMethod.Never)

            ' Mass and Volume start with the company's default units from Defaults.IC.
            LoadProperty(_MassProperty, New UnitManagement.Mass With {.Measure = Defaults.IC.MassUnit})
            LoadProperty(_VolumeProperty, New UnitManagement.Volume With {.Measure = Defaults.IC.VolumeUnit})

            ' Any company default other than ProductGroup starts the product as Location.
            If Defaults.IC.PostByMethod = Enumerations.InventoryPostByMethod.ProductGroup Then
                LoadProperty(_PostingMethodProperty, Enumerations.InventoryPostByMethod.ProductGroup)
            Else
                LoadProperty(_PostingMethodProperty, Enumerations.InventoryPostByMethod.Location)
            End If



            ' the following will cause:
            '  1. Id to come from relevant AutoId (if required)
            '  2. any field defaults
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Invoked by the data portal with a single Id criterion. One row is read with a
        ''' parameterized query.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of StructuredProduct, Integer))
            Dim sSQL As String

            ' The connection comes from the company connection manager for the Platform connection
            ' type, and is disposed with the Using block.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.[ConnectionType].Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    sSQL = String.Format("SELECT * FROM {0} WHERE {1} = @StructuredProductId",
                        "[ic].[StructuredProduct]",
                        "StructuredProductId")
                    cmd.CommandText = sSQL
                    ' The Id is passed as a parameter, not formatted into the SQL text.
                    cmd.Parameters.AddWithValue("@StructuredProductId", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Reading no row means the requested Id does not exist, and this is
                        ' reported as DoesNotExistException rather than an empty object.
                        If dr.Read = False Then
                            Throw New DoesNotExistException(GetType(StructuredProduct))
                        End If
                        With dr
                            ' Every field is loaded with LoadProperty, so no rules fire while the
                            ' row is read. Each column name matches the one used by the merge
                            ' procedure's parameters.
                            LoadProperty(_IdProperty, .GetInteger("StructuredProductId"))
                            LoadProperty(_ProductStructureIdProperty, .GetInteger("ProductStructureId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ExtendedDescriptionProperty, .GetString("ExtendedDescription"))
                            LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_SortCodeIdProperty, .GetInteger("SortCodeId"))
                            LoadProperty(_GroupProperty, .GetInteger("ProductGroupId"))
                            ' Enum columns are read through GetEnum into the matching
                            ' enumerations.
                            LoadProperty(_CostingMethodProperty, .GetEnum(Of Enumerations.InventoryCostingMethod)("CostingMethodId"))
                            LoadProperty(_PostingMethodProperty, .GetEnum(Of Enumerations.InventoryPostByMethod)("InventoryPostByMethodId"))
                            ' Costs are rounded with the same precision and midpoint rule as their
                            ' setters, so a stored value with more decimals loads already rounded.
                            LoadProperty(_LastCostProperty, Decimal.Round(.GetDecimal("LastCost"), Defaults.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
                            LoadProperty(_StandardCostProperty, Decimal.Round(.GetDecimal("StandardCost"), Defaults.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
                            LoadProperty(_SalesTaxCodeIdProperty, .GetInteger("SalesTaxCodeId"))
                            LoadProperty(_PurchasesTaxCodeIdProperty, .GetInteger("PurchasesTaxCodeId"))
                            LoadProperty(_RemarksProperty, .GetString("Remarks"))
                            LoadProperty(_WebSiteProperty, .GetString("Website"))
                            LoadProperty(_DocumentFolderProperty, .GetString("DocumentFolder"))
                            LoadProperty(_AllowNegativeStockProperty, .GetBoolean("AllowNegativeStock"))
                            LoadProperty(_IsDiminishingStockProperty, .GetBoolean("IsDiminishingStock"))
                            LoadProperty(_IsSerialTrackedProperty, .GetBoolean("IsSerialTracked"))
                            LoadProperty(_AllowDuplicateSerialNosProperty, .GetBoolean("AllowDuplicateSerialNo"))
                            LoadProperty(_IsLotTrackedProperty, .GetBoolean("IsLotTracked"))
                            LoadProperty(_LotUseByDateReqdProperty, .GetBoolean("IsLotUseByDateReqd"))
                            LoadProperty(_AllowTrackingOnStockInProperty, .GetBoolean("AllowTrackingOnStockIn"))
                            LoadProperty(_AllowTrackingOnStockOutProperty, .GetBoolean("AllowTrackingOnStockOut"))
                            ' Mass and Volume are rebuilt from value and unit column pairs,
                            ' mirroring the separate parameters used when saving.
                            LoadProperty(_MassProperty, New Mass With {.Value = dr.GetDecimal("MassValue"), .Measure = dr.GetEnum(Of MassUnit)("MassUnitId")})
                            LoadProperty(_VolumeProperty, New Volume With {.Value = dr.GetDecimal("VolumeValue"), .Measure = dr.GetEnum(Of VolumeUnit)("VolumeUnitId")})
                            LoadProperty(_SalesNotesProperty, .GetString("SalesNotes"))
                            ' The base unit is not a column of this table. It is looked up
                            ' separately, using the Id loaded above.
                            LoadProperty(_DefaultUOMProperty, StructuredProductUnitOfMeasure.GetDefaultUnitOfMeasure(Id))
                            LoadProperty(_BackToBackOrderingMethodIdProperty, .GetEnum(Of Enumerations.BackToBackOrderingMethod)("BackToBackOrderingMethodId"))
                            ' Depends on IsDiminishingStock being loaded first. For diminishing
                            ' stock, unit cost editing is always False, whatever is stored.
                            LoadProperty(_AllowUnitCostEditProperty, .GetBoolean("AllowUnitCostEdit") AndAlso Not IsDiminishingStock)
                            ' MinimumMarkup is loaded as stored, without the 4-place rounding its
                            ' setter applies.
                            LoadProperty(_MinimumMarkupProperty, .GetDecimal("MinimumMarkup"))
                            LoadProperty(_MinimumMarkupMethodProperty, .GetEnum(Of Enumerations.MinimumInventoryMarkupMethod)("MinimumInventoryMarkupMethodId"))

                            LoadProperty(_PrintLabelsProperty, dr.GetBoolean("PrintLabels"))

                            LoadProperty(_AllowSalesPickProperty, dr.GetBoolean("AllowSalesPick"))
                            LoadProperty(_AllowSalesProperty, dr.GetBoolean("AllowSales"))
                            LoadProperty(_AllowPurchasesProperty, dr.GetBoolean("AllowPurchases"))
                            LoadProperty(_AllowJobsProperty, dr.GetBoolean("AllowJobs"))
                            LoadProperty(_AllowServiceProperty, dr.GetBoolean("AllowService"))
                            LoadProperty(_AllowInventoryProperty, dr.GetBoolean("AllowInventory"))

                            LoadProperty(_StockReplenishmentOptionProperty, dr.GetEnum(Of Enumerations.StockReplenishmentOption)("StockReplenishmentOptionId"))

                            LoadProperty(_StopSalesOrdersProperty, dr.GetBoolean("StopSalesOrders"))
                            LoadProperty(_StopPurchaseOrdersProperty, dr.GetBoolean("StopPurchaseOrders"))

                            ' Audit fields are assigned directly to base class fields, not through
                            ' registered properties.
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                        End With
                    End Using
                End Using
            End Using

            ' Runs the tracking rules against the loaded values, so broken rules involving units
            ' and tracking show as soon as the record is opened.
            CheckRules(ValidationRuleState.OnFetch, _IsLotTrackedProperty)
            CheckRules(ValidationRuleState.OnFetch, _IsSerialTrackedProperty)
        End Sub


        ''' <summary>
        ''' Insert, update and delete each run in a TransactionScope with a 600-second timeout.
        ''' Children saved in DoInsertUpdate join the same transaction.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope, 600)>
        Protected Overrides Sub DataPortal_Insert()
            ' Insert and update share DoInsertUpdate. The merge procedure handles both cases from
            ' the Id passed in.
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope, 600)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope, 600)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of StructuredProduct, Integer))

            ' Delete goes through the deleteStructuredProduct stored procedure with the Id from
            ' the criterion.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.[ConnectionType].Platform)
                ' The delete log entry is written inside the transaction, so it is rolled back if
                ' the delete fails.
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Enumerations.ApplicationLogAction.Delete)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    ' The 550-second command timeout is kept below the 600-second transaction
                    ' timeout, so the command times out before the scope does.
                    cmd.CommandTimeout = 550
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deleteStructuredProduct]"
                    cmd.Parameters.AddWithValue("@StructuredProductId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Saves the row through the merge procedure, then the generated products, then the
        ''' remaining child fields, and finally writes the application log entry.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.[ConnectionType].Platform)
                ' Making an existing record inactive is checked against its dependants before
                ' anything is written.
                If Not IsNew AndAlso Not IsActive Then
                    ' Called with this type and Id before the merge runs, so nothing has been
                    ' written when this check is made.
                    Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(StructuredProduct), Me.Id, True)
                End If

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    ' A single stored procedure serves insert and update. The InputOutput Id tells
                    ' it which row is meant.
                    cmd.CommandText = "[ic].[mergeStructuredProduct]"
                    ' InputOutput: the procedure returns the Id it used, which gives a new record
                    ' its permanent Id.
                    Dim returnValue As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@StructuredProductId", Me.Id)
                    returnValue.Direction = ParameterDirection.InputOutput

                    ' InputOutput: the stored modification time comes back from the procedure and
                    ' replaces the local clock value.
                    Dim returnValueModified As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    returnValueModified.Direction = ParameterDirection.InputOutput

                    ' Every scalar field is sent as a named parameter. Enumerations such as
                    ' CostingMethod and PostingMethod are passed as their enum values.
                    cmd.Parameters.AddWithValue("@ProductStructureId", Me.ProductStructureId)
                    cmd.Parameters.AddWithValue("@Code", Me.Code)
                    cmd.Parameters.AddWithValue("@Description", Me.Description)
                    cmd.Parameters.AddWithValue("@ExtendedDescription", Me.ExtendedDescription)
                    cmd.Parameters.AddWithValue("@IsActive", Me.IsActive)
                    cmd.Parameters.AddWithValue("@SortCodeId", Me.SortCodeId)
                    cmd.Parameters.AddWithValue("@ProductGroupId", Me.Group)
                    cmd.Parameters.AddWithValue("@CostingMethod", Me.CostingMethod)
                    cmd.Parameters.AddWithValue("@InventoryPostByMethodId", Me.PostingMethod)
                    cmd.Parameters.AddWithValue("@IsDiminishingStock", Me.IsDiminishingStock)

                    cmd.Parameters.AddWithValue("@IsSerialTracked", Me.IsSerialTracked)
                    cmd.Parameters.AddWithValue("@AllowDuplicateSerialNo", Me.AllowDuplicateSerialNos)
                    cmd.Parameters.AddWithValue("@IsLotTracked", Me.IsLotTracked)
                    cmd.Parameters.AddWithValue("@IsLotUseByDateReqd", Me.LotUseByDateReqd)
                    cmd.Parameters.AddWithValue("@AllowTrackingOnStockIn", Me.AllowTrackingOnStockIn)
                    cmd.Parameters.AddWithValue("@AllowTrackingOnStockOut", Me.AllowTrackingOnStockOut)

                    ' Mass and Volume are split into value and unit parameters, matching the
                    ' columns fetch reads back.
                    cmd.Parameters.AddWithValue("@MassValue", Me.Mass.Value)
                    cmd.Parameters.AddWithValue("@MassUnitId", Me.Mass.Measure)

                    cmd.Parameters.AddWithValue("@VolumeValue", Me.Volume.Value)
                    cmd.Parameters.AddWithValue("@VolumeUnitId", Me.Volume.Measure)

                    cmd.Parameters.AddWithValue("@Remarks", Me.Remarks)
                    cmd.Parameters.AddWithValue("@SalesTaxCodeId", Me.SalesTaxCodeId)
                    cmd.Parameters.AddWithValue("@PurchasesTaxCodeId", Me.PurchasesTaxCodeId)
                    cmd.Parameters.AddWithValue("@AllowNegativeStock", Me.AllowNegativeStock)
                    cmd.Parameters.AddWithValue("@Website", Me.WebSite)
                    cmd.Parameters.AddWithValue("@DocumentFolder", Me.DocumentFolder)
                    cmd.Parameters.AddWithValue("@SalesNotes", Me.SalesNotes)
                    cmd.Parameters.AddWithValue("@BackToBackOrderingMethodId", Me.BackToBackOrderingMethodId)
                    cmd.Parameters.AddWithValue("@AllowUnitCostEdit", Me.AllowUnitCostEdit)
                    cmd.Parameters.AddWithValue("@AllowPurchases", Me.AllowPurchases)
                    cmd.Parameters.AddWithValue("@AllowSales", Me.AllowSales)
                    cmd.Parameters.AddWithValue("@AllowJobs", Me.AllowJobs)
                    cmd.Parameters.AddWithValue("@AllowService", Me.AllowService)
                    cmd.Parameters.AddWithValue("@AllowInventory", Me.AllowInventory)
                    cmd.Parameters.AddWithValue("@AllowSalesPick", Me.AllowSalesPick)
                    cmd.Parameters.AddWithValue("@StockReplenishmentOptionId", Me.StockReplenishmentOption)
                    cmd.Parameters.AddWithValue("@PrintLabels", Me.PrintLabels)
                    cmd.Parameters.AddWithValue("@StopSalesOrders", Me.StopSalesOrders)
                    cmd.Parameters.AddWithValue("@StopPurchaseOrders", Me.StopPurchaseOrders)

                    ' New records, and any record not using Standard costing, always send the
                    ' parameter. Under Standard costing it carries StandardCost, otherwise 0.
                    If IsNew OrElse Me.CostingMethod <> Enumerations.InventoryCostingMethod.Standard Then
                        ' Set to zero to trigger update.
                        cmd.Parameters.AddWithValue("@StandardCost", If(Me.CostingMethod = Enumerations.InventoryCostingMethod.Standard, Me.StandardCost, 0D))
                    ElseIf Me.CostingMethod = Enumerations.InventoryCostingMethod.Standard AndAlso FieldManager.IsFieldDirty(_StandardCostProperty) Then
                        ' For an existing Standard-costed record, StandardCost is sent only when
                        ' that field is dirty. For example, editing only Description on a Standard
                        ' record sends no StandardCost parameter, while a new Average record sends
                        ' 0.
                        cmd.Parameters.AddWithValue("@StandardCost", Me.StandardCost)
                    End If

                    ' LastCost is sent only for new records or when edited. Otherwise the
                    ' parameter is omitted.
                    If IsNew OrElse FieldManager.IsFieldDirty(_LastCostProperty) Then
                        ' For example, an existing record whose LastCost was not edited saves
                        ' without the LastCost parameter at all.
                        cmd.Parameters.AddWithValue("@LastCost", Me.LastCost)
                    End If

                    cmd.Parameters.AddWithValue("@MinimumMarkup", Me.MinimumMarkup)
                    cmd.Parameters.AddWithValue("@MinimumInventoryMarkupMethodId", Me.MinimumMarkupMethod)

                    cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                    ' A fixed application key string is passed with every merge.
                    cmd.Parameters.AddWithValue("@ApplicationKey", "Vision453609U")

                    cmd.ExecuteNonQuery()

                    ' The Id comes back from the InputOutput parameter. For a new record this
                    ' replaces the temporary value from GetNextId before children are saved
                    ' against it.
                    LoadProperty(_IdProperty, DirectCast(returnValue.Value, Integer))
                    _LastModifiedDateTime = DirectCast(returnValueModified.Value, Date)
                    _LastModifiedBy = Principal.CurrentPrincipal().UserName

                    ' IsNew is still True here, because the object is marked old only after
                    ' DataPortal_Insert returns. The creation fields therefore take the values
                    ' just saved.
                    If Me.IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If

                End Using

                ' Switches the connection context before the generated products and child lists
                ' are saved.
                ConnectionManager.SetContextInfo(cm.Connection, ConnectionManager.ConnectionType.PlatformOnMass)

                ' need to ensure that we flag as dirty to ensure
                ' insert/update takes places
                Products.ToList.ForEach(
                    Sub(obj)
                        ' Generated products that do not manage their own settings are marked
                        ' dirty, so UpdateChild writes them with the structured product's current
                        ' settings even when they were not edited.
                        If (Not obj.SettingsManagedByProduct AndAlso Not obj.IsDirty) Then obj.MarkAsDirty()
                    End Sub)
                ' Products are saved explicitly with this object as parent before the remaining
                ' children.
                DataPortal.UpdateChild(Products, Me)

                ' The remaining child fields, such as locations, prices, suppliers and units, are
                ' saved through the field manager with this object as parent.
                FieldManager.UpdateChildren(Me)

                ' IsNew is still True for an insert at this point, so the entry is logged as
                ' Create rather than Update.
                ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew = True, Enumerations.ApplicationLogAction.Create, Enumerations.ApplicationLogAction.Update))

            End Using

        End Sub

#End Region


#Region "ILockableObject"

        ''' <summary>
        ''' These private members implement ILockableObject by forwarding to the public Description
        ''' and Id.
        ''' </summary>
        Private ReadOnly Property DescriptionILockableObject() As String Implements ILockableObject.Description
            Get
                Return Description
            End Get
        End Property

        Private ReadOnly Property IdILockableObject() As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

#End Region

#Region " IProductRules "

        ''' <summary>
        ''' The IProductRules members forward to the public properties, so shared rules such as
        ''' ValidProductGroup and ValidTrackingOptions see the same values as the rest of this
        ''' class.
        ''' </summary>
        Private ReadOnly Property CodeIProductRules() As String Implements IProductRules.Code
            Get
                Return Code
            End Get
        End Property

        Private ReadOnly Property IdIProductRules() As Integer Implements IProductRules.Id
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property IsActiveIProductRules() As Boolean Implements IProductRules.IsActive
            Get
                Return IsActive
            End Get
        End Property

        Private ReadOnly Property CostingMethodIProductRules() As Enumerations.InventoryCostingMethod Implements IProductRules.CostingMethod
            Get
                Return CostingMethod
            End Get
        End Property

        Private ReadOnly Property IsDiminishingStockIProductRules() As Boolean Implements IProductRules.IsDiminishingStock
            Get
                Return IsDiminishingStock
            End Get
        End Property

        Private ReadOnly Property AllowNegativeStockIProductRules() As Boolean Implements IProductRules.AllowNegativeStock
            Get
                Return AllowNegativeStock
            End Get
        End Property

        ''' <summary>
        ''' The cache is keyed by the Group Id, so a Group of 0 is also passed straight to the cache
        ''' lookup.
        ''' </summary>
        Private ReadOnly Property GroupDetails() As ProductGroupDetailInfo Implements IProductRules.GroupDetails
            Get
                ' Group details come from the shared detail cache, not from a database query on
                ' each access.
                Return DetailInfoCache.GetCache.GetObject(Of ProductGroupDetailInfo)(Me.Group)
            End Get
        End Property

        Private ReadOnly Property AllowTrackingOnStockInIProductRules() As Boolean Implements IProductRules.AllowTrackingOnStockIn
            Get
                Return AllowTrackingOnStockIn
            End Get
        End Property

        Private ReadOnly Property AllowTrackingOnStockOutIProductRules() As Boolean Implements IProductRules.AllowTrackingOnStockOut
            Get
                Return AllowTrackingOnStockOut
            End Get
        End Property

        Private ReadOnly Property IsSerialTrackedIProductRules() As Boolean Implements IProductRules.IsSerialTracked
            Get
                Return IsSerialTracked
            End Get
        End Property

        Private ReadOnly Property IsLotTrackedIProductRules() As Boolean Implements IProductRules.IsLotTracked
            Get
                Return IsLotTracked
            End Get
        End Property

        Private ReadOnly Property LastCostIProductRules() As Decimal Implements IProductRules.LastCost
            Get
                Return LastCost
            End Get
        End Property

        Private ReadOnly Property StandardCostIProductRules() As Decimal Implements IProductRules.StandardCost
            Get
                Return StandardCost
            End Get
        End Property

        Private ReadOnly Property PostingMethodIProductRules() As Enumerations.InventoryPostByMethod Implements IProductRules.PostingMethod
            Get
                Return PostingMethod
            End Get
        End Property

#End Region

#Region " INotesExist "

        ''' <summary>
        ''' The query checks whether this record's Notes column is not NULL, using the Id parameter.
        ''' </summary>
        Private ReadOnly Property NotesExist() As Boolean Implements INotesExist.NotesExist

            Get
                ' Nothing means not yet known. The query runs once and stays cached until
                ' ResetExistsStatus clears it.
                If ReadProperty(_NotesExistsProperty).HasValue = False Then
                    LoadProperty(_NotesExistsProperty,
                        ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} 
                                                                                        WHERE {1} = @Id 
                                                                                        AND {2} IS NOT NULL",
                                                        "[ic].[StructuredProduct]",
                                                        "StructuredProductId",
                                                        "Notes"),
                                                        "@Id", Me.Id))
                End If
                ' GetValueOrDefault turns an unset value into False, although the load above
                ' always sets a value first.
                Return GetProperty(_NotesExistsProperty).GetValueOrDefault
            End Get
        End Property

        ''' <summary>
        ''' Setting the field back to Nothing marks the notes answer as unknown again.
        ''' </summary>
        Private Sub ResetExistsStatus() Implements INotesExist.ResetExistsStatus
            ' Clearing the cache forces the next NotesExist read to query the database again.
            LoadProperty(_NotesExistsProperty, Nothing)
        End Sub

#End Region


#Region " IRemindersExist "

        ''' <summary>
        ''' The query looks in the Reminder table for incomplete rows with a fixed ReminderTypeId
        ''' value whose ObjectId equals this Id.
        ''' </summary>
        Private ReadOnly Property RemindersExist() As Boolean Implements IRemindersExist.RemindersExist

            Get
                ' Nothing means not yet known. The query runs once and stays cached until
                ' ResetExistStatus clears it.
                If ReadProperty(_RemindersExistsProperty).HasValue = False Then
                    LoadProperty(_RemindersExistsProperty,
                        ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0}
                                                                                             WHERE ({1} = 6)
                                                                                             AND ({2} = 0) 
                                                                                             AND {3} = @Id",
                                                        "[cm].[Reminder]",
                                                        "ReminderTypeId",
                                                        "IsComplete",
                                                        "ObjectId"),
                                            "@Id", Me.Id))
                End If
                Return GetProperty(_RemindersExistsProperty).GetValueOrDefault
            End Get
        End Property

        ''' <summary>
        ''' Clearing the field makes the next RemindersExist read query again.
        ''' </summary>
        Private Sub ResetExistStatus() Implements IRemindersExist.ResetExistStatus
            ' Clearing the cache forces the next RemindersExist read to query the database again.
            LoadProperty(_RemindersExistsProperty, Nothing)
        End Sub

#End Region

#Region " Methods "

        ''' <summary>
        ''' Uses a Static local, which in an instance method is kept per instance. Once a serial or
        ''' lot number is found the result stays True for this object's lifetime and the database is
        ''' not queried again. A False result is re-queried on every call. New records always return
        ''' False without querying.
        ''' </summary>
        Private Function HasTrackingDetails() As Boolean

            ' The Static local is initialized once per instance. It only ever moves from False to
            ' True, so a found result is never re-queried.
            Static trackingDetailsFound As Boolean = False

            ' New records skip the query, because their Id is not yet a saved key.
            If Not Me.IsNew AndAlso trackingDetailsFound = False Then
                ' The two TOP 1 queries are joined with UNION ALL, so a single serial number or
                ' lot number row for any product generated from this structured product is enough
                ' to return True.
                trackingDetailsFound = ScalarCommand.RecordExists(String.Format("{0} UNION ALL {1}",
                "SELECT TOP 1 SerialNumberId FROM [ic].[SerialNumber] WHERE [SourceProductId] IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @StructuredProductId)",
                "SELECT TOP 1 LotNumberId FROM [ic].[LotNumber] WHERE [SourceProductId] IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @StructuredProductId)"),
                "@StructuredProductId", Me.Id)
            End If

            Return trackingDetailsFound
        End Function

        Private Function HasPurchaseDeliveries() As Boolean
            ' Works the same way as HasTrackingDetails: the value is cached per instance only once
            ' True, and is never queried for new records.
            Static purchaseDeliveriesFound As Boolean = False

            If Not Me.IsNew AndAlso purchaseDeliveriesFound = False Then
                ' A single posted row with the fixed TransactionTypeId for any generated product
                ' is enough to return True. CanWriteProperty then locks LastCost.
                purchaseDeliveriesFound = ScalarCommand.RecordExists("SELECT TOP 1 TransactionId FROM [trn].[PostIC] WHERE [ProductId] IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @StructuredProductId) AND [TransactionTypeId] = 202",
                                                                   "@StructuredProductId", Me.Id)
            End If

            Return purchaseDeliveriesFound
        End Function

        ''' <summary>
        ''' Get whether stock exists.
        ''' </summary>
        ''' <returns>
        '''   <c>true</c> quantity on hand not equal to zero.
        ''' </returns>
        ''' <remarks>Does not check reserved stock</remarks>
        Friend Function HasAnyQuantityOnHand() As Boolean
            ' New records have no balances, so no query is made. Any non-zero balance counts,
            ' including negative ones, across every generated product.
            If IsNew Then Return False
            ' For example, a generated product holding -3 units counts here, so
            ' IsDiminishingStock, CostingMethod and StandardCost are locked.
            Return ScalarCommand.RecordExists("SELECT TOP 1 ProductId FROM [ic].[ProductBalance] WHERE ProductId IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @StructuredProductId) AND Quantity <> 0",
                                                       "@StructuredProductId", Me.Id)
        End Function

        Friend Function HasAnyNegativeQuantityOnHand() As Boolean
            ' New records return False without querying. Only balances below zero on any generated
            ' product count.
            If IsNew Then Return False
            ' Only balances below zero match. CanWriteProperty uses this to lock
            ' AllowNegativeStock while any generated product is already negative.
            Return ScalarCommand.RecordExists("SELECT TOP 1 ProductId FROM [ic].[ProductBalance] WHERE ProductId IN (SELECT ProductId FROM [ic].[Product] WHERE StructuredProductId = @StructuredProductId) AND Quantity < 0",
                                                       "@StructuredProductId", Me.Id)
        End Function


#End Region

    End Class

End Namespace
