' Defines a CSLA business object for one product row being imported. Its managed properties carry
' ImportProperty attributes that name a source column, an optional lookup editor and a parent
' type. GetProduct reads [ic].[ProductImport] by code and falls back to DataPortal_Create when no
' row matches; GetObject loads from a reader the caller has already positioned, and NewObject
' creates a fresh product. Read-only status flags loaded with the row feed CanWriteProperty and
' several rules, so they have to be in place before rules run. AddBusinessRules attaches shared
' rule functions, many of which query the database, and links dependent properties so an edit
' re-checks related fields.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.UnitManagement.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation

Namespace Import

    ''' <summary>
    ''' Serializable lets the CSLA data portal copy the object. Beyond the import columns, the class
    ''' keeps read-only status flags that lock fields through CanWriteProperty, and it exposes an
    ''' IProductRules view for the shared CommonRules checks.
    ''' </summary>
    <Serializable()>
    <System.ComponentModel.TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of ProductImport)))>
    Public Class ProductImport
        Inherits ImportBusinessBase(Of ProductImport)
        Implements IProductRules
        Implements IExtendedProperty

        ''' <summary>
        ''' Each registered PropertyInfo backs one managed property. Getters and setters go through
        ''' GetProperty and SetProperty, and fetch code writes with LoadProperty. CanWriteProperty
        ''' and the rule functions identify properties by the Name of these fields, so a property is
        ''' renamed through its lambda here and not through a string.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ExtendedDescriptionProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ExtendedDescription)
        Private Shared ReadOnly _IsActiveProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        Private Shared ReadOnly _SortCodeProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortCode)
        ''' <summary>
        ''' _GroupProperty backs GroupCode. GroupDetails resolves that id through DetailInfoCache,
        ''' and ValidatePostByMethod and IProductRules callers read it from there.
        ''' </summary>
        Private Shared ReadOnly _GroupProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.GroupCode)
        Private Shared ReadOnly _CostMethodProperty As Csla.PropertyInfo(Of InventoryCostingMethod) = RegisterProperty(Of InventoryCostingMethod)(Function(c) c.CostMethod)
        Private Shared ReadOnly _DiminishingStockProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DiminishingStock)
        Private Shared ReadOnly _AllowPickAndPackProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPickAndPack)
        Private Shared ReadOnly _PrintLabelsProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PrintLabels)
        Private Shared ReadOnly _AllowSalesProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowSales)
        Private Shared ReadOnly _AllowPurchasesProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowPurchases)
        Private Shared ReadOnly _AllowJobsProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowJobs)
        Private Shared ReadOnly _AllowServiceProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowService)
        Private Shared ReadOnly _AllowInventoryProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowInventory)
        Private Shared ReadOnly _StopPurchaseOrdersProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopPurchaseOrders)
        Private Shared ReadOnly _StopSaleOrdersProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StopSaleOrders)
        ''' <summary>
        ''' The property behind this field holds an Integer product id. ValidReplacementProduct and
        ''' CanWriteProperty treat any value above 0 as a chosen replacement.
        ''' </summary>
        Private Shared ReadOnly _ReplacementProductIdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ReplacementProductCode)
        Private Shared ReadOnly _ReplacementProductPromptProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ReplacementProductPrompt)
        Private Shared ReadOnly _IsGiftCardProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsGiftCard)
        ''' <summary>
        ''' Holds IsGiftCard as the code-based fetch read it, and there is no setter.
        ''' GiftCardSettingsValid compares it with the current flag to detect a change.
        ''' DataPortal_Create never loads it, so on a new object it stays False and setting
        ''' IsGiftCard to True counts as a change.
        ''' </summary>
        Private Shared ReadOnly _OriginalIsGiftCardProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.OriginalIsGiftCard)
        ''' <summary>
        ''' Read-only, with no setter. GiftCardSettingsValid rejects the gift-card flag whenever
        ''' this id is above 0.
        ''' </summary>
        Private Shared ReadOnly _StructuredProductIdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StructuredProductId)
        Private Shared ReadOnly _StockReplenishmentOptionProperty As Csla.PropertyInfo(Of StockReplenishmentOption) = RegisterProperty(Of StockReplenishmentOption)(Function(c) c.StockReplenishmentOption)
        Private Shared ReadOnly _SerialTrackedProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SerialTracked)
        Private Shared ReadOnly _BaseWeightValueProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BaseWeightValue)
        Private Shared ReadOnly _BaseWeightUnitProperty As Csla.PropertyInfo(Of MassUnit) = RegisterProperty(Of MassUnit)(Function(c) c.BaseWeightUnit)
        Private Shared ReadOnly _BaseVolumeValueProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.BaseVolumeValue)
        Private Shared ReadOnly _BaseVolumeUnitProperty As Csla.PropertyInfo(Of VolumeUnit) = RegisterProperty(Of VolumeUnit)(Function(c) c.BaseVolumeUnit)
        Private Shared ReadOnly _AllowTrackingOnStockInProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowTrackingOnStockIn)
        Private Shared ReadOnly _AllowTrackingOnStockOutProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowTrackingOnStockOut)
        Private Shared ReadOnly _AllowDuplicateSerialProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowDuplicateSerial)
        Private Shared ReadOnly _LotTrackedProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LotTracked)
        Private Shared ReadOnly _LotUseByDateRequiredProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.LotUseByDateRequired)
        Private Shared ReadOnly _SalesTaxCodeIdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesTaxCode)
        Private Shared ReadOnly _PurchasesTaxCodeIdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PurchasesTaxCode)
        Private Shared ReadOnly _AllowNegativeStockProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowNegativeStock)
        Private Shared ReadOnly _WebSiteProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.WebSite)
        Private Shared ReadOnly _DocumentFolderProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DocumentFolder)
        Private Shared ReadOnly _LastCostProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.LastCost)
        Private Shared ReadOnly _StandardCostProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.StandardCost)
        Private Shared ReadOnly _RemarksProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Remarks)
        Private Shared ReadOnly _notesProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Private Shared ReadOnly _SalesNotesProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesNotes)
        Private Shared ReadOnly _BaseUOMProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.BaseUOM)
        Private Shared ReadOnly _BackToBackOrderingMethodProperty As Csla.PropertyInfo(Of BackToBackOrderingMethod) = RegisterProperty(Of BackToBackOrderingMethod)(Function(c) c.BackToBackOrderingMethod)
        Private Shared ReadOnly _AllowUnitCostEditProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.AllowUnitCostEdit)
        Private Shared ReadOnly _MinimumMarkupProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MinimumMarkup)
        Private Shared ReadOnly _MinimumMarkupMethodProperty As Csla.PropertyInfo(Of MinimumInventoryMarkupMethod) = RegisterProperty(Of MinimumInventoryMarkupMethod)(Function(c) c.MinimumMarkupMethod)
        Private Shared ReadOnly _PostByMethodProperty As Csla.PropertyInfo(Of InventoryPostByMethod) = RegisterProperty(Of InventoryPostByMethod)(Function(c) c.PostByMethod)
        Private Shared ReadOnly _SourceFromProductProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceFromProduct)
        Private Shared ReadOnly _SourceFromProductMethodChoiceProperty As Csla.PropertyInfo(Of SourceFromProductChoice) = RegisterProperty(Of SourceFromProductChoice)(Function(c) c.SourceFromProductMethodChoice)
        Private Shared ReadOnly _SourceFromProductRatioMethodProperty As Csla.PropertyInfo(Of SourceFromProductRatioMethod) = RegisterProperty(Of SourceFromProductRatioMethod)(Function(c) c.SourceFromProductRatioMethod)
        ''' <summary>
        ''' Nullable. ValidSourceFromRatio reads Nothing as 1, so an empty ratio passes even when
        ''' the Custom ratio method is selected.
        ''' </summary>
        Private Shared ReadOnly _SourceFromProductRatioProperty As Csla.PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.SourceFromProductRatio)
        Private Shared ReadOnly _ExtendedPropertiesProperty As Csla.PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties)
        Private Shared ReadOnly _CanManufactureOnTheFlyProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanManufactureOnTheFly)
        ''' <summary>
        ''' These read-only flags come from the import view and are never set through a setter.
        ''' CanWriteProperty uses them to freeze cost, stock and tracking fields, and
        ''' UpdateImportSpecificProperties reloads NBalanceExists, PBalanceExists, QOHExists,
        ''' HasSerialNumbers and HasLotNumbers during update checks.
        ''' </summary>
        Private Shared ReadOnly _NBalanceExistsProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.NBalanceExists)
        Private Shared ReadOnly _PBalanceExistsProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PBalanceExists)
        Private Shared ReadOnly _QOHExistsProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.QOHExists)
        ''' <summary>
        ''' Set once at fetch to SerialTracked OrElse LotTracked. ShowTrackingWarnings can then
        ''' compare against the tracking state the product was loaded with, not the edited state.
        ''' </summary>
        Private Shared ReadOnly _StartingTrackedStatusProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StartingTrackedStatus)
        Private Shared ReadOnly _HasSerialNumbersProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasSerialNumbers)
        Private Shared ReadOnly _HasLotNumbersProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasLotNumbers)

        ''' <summary>
        ''' Callers can only read it. New objects get their value from GetNextId in
        ''' DataPortal_Create, and fetched ones get it from the ProductId column. It doubles as
        ''' IExtendedProperty.ParentID, which matches the id that fetch passes to
        ''' ExtendedPropertyList.GetList.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Code is the key that GetProduct and UpdateImportSpecificProperties look the row up by.
        ''' CanWriteProperty allows writes only while the value is null or empty, so once it is
        ''' loaded or set the setter can no longer change it.
        ''' </summary>
        <Required()>
        <RequiredForUpdate()>
        <RequiredForNew()>
        <StringLength(25)>
        <ImportProperty("Code", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        <Required()>
        <RequiredForNew()>
        <StringLength(75)>
        <ImportProperty("Description", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        <StringLength(100)>
        <ImportProperty("ExtendedDescription", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property ExtendedDescription() As String
            Get
                Return GetProperty(_ExtendedDescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ExtendedDescriptionProperty, value)
            End Set
        End Property

        <RequiredForNew()>
        <ImportProperty("IsActive", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsActiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This ImportProperty uses a shorter argument list than the others. It passes a filter
        ''' member name and a SortCodeFilterType in place of a parent type and the trailing
        ''' arguments.
        ''' </summary>
        <ImportProperty("SortCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemSortCodeLookUpEdit", "FilterBy", SortCodeFilterType.Product)>
        Public Property SortCode() As Integer
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SortCodeProperty, value)
            End Set
        End Property

        <RequiredForNew()>
        <ImportProperty("ProductGroupId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProductGroupLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property GroupCode() As Integer
            Get
                Return GetProperty(_GroupProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_GroupProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Many checks depend on this value. CanWriteProperty gates StandardCost and
        ''' AllowNegativeStock on it, UpdateAllowNegativeStock clears AllowNegativeStock for FIFO,
        ''' LIFO and Serial, and ValidSerialCosting requires full serial tracking when it is Serial.
        ''' </summary>
        <RequiredForNew()>
        <ImportProperty("CostingMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(InventoryCostingMethod), ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property CostMethod() As InventoryCostingMethod
            Get
                Return GetProperty(_CostMethodProperty)
            End Get
            Set(ByVal value As InventoryCostingMethod)
                SetProperty(_CostMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Rules tie other flags to this one: UpdateAllowNegativeStock adjusts AllowPickAndPack and
        ''' AllowUnitCostEdit when it changes. CanWriteProperty locks it once QOHExists or
        ''' PBalanceExists is true.
        ''' </summary>
        <RequiredForNew()>
        <ImportProperty("IsDiminishingStock", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property DiminishingStock() As Boolean
            Get
                Return GetProperty(_DiminishingStockProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_DiminishingStockProperty, value)
            End Set
        End Property

        <ImportProperty("AllowSalesPick", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property AllowPickAndPack() As Boolean
            Get
                Return GetProperty(_AllowPickAndPackProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowPickAndPackProperty, value)
            End Set
        End Property

        <ImportProperty("PrintLabels", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property PrintLabels() As Boolean
            Get
                Return GetProperty(_PrintLabelsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_PrintLabelsProperty, value)
            End Set
        End Property

        <ImportProperty("AllowSales", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property AllowSales() As Boolean
            Get
                Return GetProperty(_AllowSalesProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowSalesProperty, value)
            End Set
        End Property

        <ImportProperty("AllowPurchases", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property AllowPurchases() As Boolean
            Get
                Return GetProperty(_AllowPurchasesProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowPurchasesProperty, value)
            End Set
        End Property

        <ImportProperty("AllowJobs", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property AllowJobs() As Boolean
            Get
                Return GetProperty(_AllowJobsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowJobsProperty, value)
            End Set
        End Property

        <ImportProperty("AllowService", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property AllowService() As Boolean
            Get
                Return GetProperty(_AllowServiceProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowServiceProperty, value)
            End Set
        End Property

        <ImportProperty("AllowInventory", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property AllowInventory() As Boolean
            Get
                Return GetProperty(_AllowInventoryProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowInventoryProperty, value)
            End Set
        End Property

        <ImportProperty("StopPurchaseOrders", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property StopPurchaseOrders() As Boolean
            Get
                Return GetProperty(_StopPurchaseOrdersProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_StopPurchaseOrdersProperty, value)
            End Set
        End Property

        <ImportProperty("StopSaleOrders", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property StopSaleOrders() As Boolean
            Get
                Return GetProperty(_StopSaleOrdersProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_StopSaleOrdersProperty, value)
            End Set
        End Property

        <ImportProperty("ReplacementProductId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProductLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property ReplacementProductCode() As Integer
            Get
                Return GetProperty(_ReplacementProductIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ReplacementProductIdProperty, value)
            End Set
        End Property

        <ImportProperty("ReplacementProductPrompt", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property ReplacementProductPrompt() As Boolean
            Get
                Return GetProperty(_ReplacementProductPromptProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ReplacementProductPromptProperty, value)
            End Set
        End Property

        <ImportProperty("IsGiftCard", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property IsGiftCard() As Boolean
            Get
                Return GetProperty(_IsGiftCardProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsGiftCardProperty, value)
            End Set
        End Property

        Private ReadOnly Property OriginalIsGiftCard() As Boolean
            Get
                Return GetProperty(_OriginalIsGiftCardProperty)
            End Get
        End Property

        Private ReadOnly Property StructuredProductId() As Integer
            Get
                Return GetProperty(_StructuredProductIdProperty)
            End Get
        End Property

        <Required()>
        <ImportProperty("StockReplenishmentOptionId", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property StockReplenishmentOption() As StockReplenishmentOption
            Get
                Return GetProperty(_StockReplenishmentOptionProperty)
            End Get
            Set(ByVal value As StockReplenishmentOption)
                SetProperty(_StockReplenishmentOptionProperty, value)
            End Set
        End Property

        <RequiredForNew()>
        <ImportProperty("IsSerialTracked", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property SerialTracked() As Boolean
            Get
                Return GetProperty(_SerialTrackedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_SerialTrackedProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PositiveRange also guards BaseVolumeValue, LastCost and StandardCost, so an import row
        ''' with a negative figure in any of these columns is flagged.
        ''' </summary>
        <PositiveRange()>
        <ImportProperty("MassValue", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property BaseWeightValue() As Decimal
            Get
                Return GetProperty(_BaseWeightValueProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_BaseWeightValueProperty, value)
            End Set
        End Property

        <ImportProperty("MassUnitId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(MassUnit), ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property BaseWeightUnit() As MassUnit
            Get
                Return GetProperty(_BaseWeightUnitProperty)
            End Get
            Set(ByVal value As MassUnit)
                SetProperty(_BaseWeightUnitProperty, value)
            End Set
        End Property

        <PositiveRange()>
        <ImportProperty("VolumeValue", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property BaseVolumeValue() As Decimal
            Get
                Return GetProperty(_BaseVolumeValueProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_BaseVolumeValueProperty, value)
            End Set
        End Property

        <ImportProperty("VolumeUnitId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(VolumeUnit), ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property BaseVolumeUnit() As VolumeUnit
            Get
                Return GetProperty(_BaseVolumeUnitProperty)
            End Get
            Set(ByVal value As VolumeUnit)
                SetProperty(_BaseVolumeUnitProperty, value)
            End Set
        End Property

        <RequiredForNew()>
        <ImportProperty("AllowTrackingOnStockIn", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property AllowTrackingOnStockIn() As Boolean
            Get
                Return GetProperty(_AllowTrackingOnStockInProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowTrackingOnStockInProperty, value)
            End Set
        End Property

        <RequiredForNew()>
        <ImportProperty("AllowTrackingOnStockOut", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property AllowTrackingOnStockOut() As Boolean
            Get
                Return GetProperty(_AllowTrackingOnStockOutProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowTrackingOnStockOutProperty, value)
            End Set
        End Property

        <RequiredForNew()>
        <ImportProperty("AllowDuplicateSerialNo", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property AllowDuplicateSerial() As Boolean
            Get
                Return GetProperty(_AllowDuplicateSerialProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowDuplicateSerialProperty, value)
            End Set
        End Property

        <RequiredForNew()>
        <ImportProperty("IsLotTracked", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property LotTracked() As Boolean
            Get
                Return GetProperty(_LotTrackedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_LotTrackedProperty, value)
            End Set
        End Property

        <RequiredForNew()>
        <ImportProperty("IsLotUseByDateReqd", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property LotUseByDateRequired() As Boolean
            Get
                Return GetProperty(_LotUseByDateRequiredProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_LotUseByDateRequiredProperty, value)
            End Set
        End Property

        <ImportProperty("SalesTaxCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemTaxCodeLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property SalesTaxCode() As Integer
            Get
                Return GetProperty(_SalesTaxCodeIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SalesTaxCodeIdProperty, value)
            End Set
        End Property

        <ImportProperty("PurchasesTaxCodeId", "Calvefen.Vision.WinUI.Controls.RepositoryItemTaxCodeLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property PurchasesTaxCode() As Integer
            Get
                Return GetProperty(_PurchasesTaxCodeIdProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_PurchasesTaxCodeIdProperty, value)
            End Set
        End Property

        <RequiredForNew()>
        <ImportProperty("AllowNegativeStock", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property AllowNegativeStock() As Boolean
            Get
                Return GetProperty(_AllowNegativeStockProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowNegativeStockProperty, value)
            End Set
        End Property

        <StringLength(100)>
        <ImportProperty("Website", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property WebSite() As String
            Get
                Return GetProperty(_WebSiteProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_WebSiteProperty, value)
            End Set
        End Property

        <StringLength(100)>
        <ImportProperty("DocumentFolder", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property DocumentFolder() As String
            Get
                Return GetProperty(_DocumentFolderProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DocumentFolderProperty, value)
            End Set
        End Property

        <PositiveRange()>
        <ImportProperty("LastCost", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property LastCost() As Decimal
            Get
                Return GetProperty(_LastCostProperty)
            End Get
            Set(ByVal value As Decimal)
                ' The value is rounded to SalesPricePrecision from DefaultManager before it is
                ' stored, with midpoints moving away from zero. With a precision of 2, 12.345
                ' becomes 12.35 and -12.345 becomes -12.35. On existing products CanWriteProperty
                ' allows this setter only while NBalanceExists is false.
                SetProperty(_LastCostProperty, Decimal.Round(value, Calvefen.Vision.Platform.Common.DefaultManager.GetManager().IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
            End Set
        End Property

        <PositiveRange()>
        <ImportProperty("StandardCost", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property StandardCost() As Decimal
            Get
                Return GetProperty(_StandardCostProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounds the same way as LastCost but reads the precision from Defaults.IC. The
                ' value is writable only when CostMethod is Standard, and on existing products
                ' also only while PBalanceExists is false.
                SetProperty(_StandardCostProperty, Decimal.Round(value, Defaults.IC.SalesPricePrecision, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Remarks and Notes accept up to 32767 characters. WarnPossibleTruncation marks both as
        ''' columns whose imported text may be cut.
        ''' </summary>
        <WarnPossibleTruncation()>
        <StringLength(32767)>
        <ImportProperty("Remarks", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property Remarks() As String
            Get
                Return GetProperty(_RemarksProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_RemarksProperty, value)
            End Set
        End Property

        <WarnPossibleTruncation()>
        <StringLength(32767)>
        <ImportProperty("Notes", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property Notes() As String
            Get
                Return GetProperty(_notesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_notesProperty, value)
            End Set
        End Property

        <ImportProperty("SalesNotes", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property SalesNotes() As String
            Get
                Return GetProperty(_SalesNotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SalesNotesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other import columns, this one is marked as a Secondary parent type. A value
        ''' of 0 fails ValidateUOM. On an existing product a change is refused when more than one
        ''' unit row exists or QOHExists is set.
        ''' </summary>
        <RequiredForNew()>
        <ImportProperty("DefaultUnitOfMeasureId", "Calvefen.Vision.WinUI.Controls.RepositoryItemUnitOfMeasureLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Secondary, "", Nothing)>
        Public Property BaseUOM() As Integer
            Get
                Return GetProperty(_BaseUOMProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_BaseUOMProperty, value)
            End Set
        End Property

        <RequiredForNew()>
        <ImportProperty("BackToBackOrderingMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(BackToBackOrderingMethod), ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property BackToBackOrderingMethod() As BackToBackOrderingMethod
            Get
                Return GetProperty(_BackToBackOrderingMethodProperty)
            End Get
            Set(ByVal value As BackToBackOrderingMethod)
                SetProperty(_BackToBackOrderingMethodProperty, value)
            End Set
        End Property

        <RequiredForNew()>
        <ImportProperty("AllowUnitCostEdit", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property AllowUnitCostEdit() As Boolean
            Get
                Return GetProperty(_AllowUnitCostEditProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_AllowUnitCostEditProperty, value)
            End Set
        End Property

        <RequiredForNew()>
        <ImportProperty("MinimumMarkup", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property MinimumMarkup() As Decimal
            Get
                Return GetProperty(_MinimumMarkupProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_MinimumMarkupProperty, value)
            End Set
        End Property

        <Required()>
        <RequiredForNew()>
        <ImportProperty("MinimumInventoryMarkupMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(MinimumInventoryMarkupMethod), ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property MinimumMarkupMethod() As MinimumInventoryMarkupMethod
            Get
                Return GetProperty(_MinimumMarkupMethodProperty)
            End Get
            Set(ByVal value As MinimumInventoryMarkupMethod)
                SetProperty(_MinimumMarkupMethodProperty, value)
            End Set
        End Property

        <RequiredForNew()>
        <ImportProperty("InventoryPostByMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(InventoryPostByMethod), ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property PostByMethod() As InventoryPostByMethod
            Get
                Return GetProperty(_PostByMethodProperty)
            End Get
            Set(ByVal value As InventoryPostByMethod)
                SetProperty(_PostByMethodProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A value above 0 turns on the checks in ValidSourceFromProduct and unlocks the method
        ''' choice, ratio method and ratio in CanWriteProperty. A value of 0 means no source
        ''' product.
        ''' </summary>
        <ImportProperty("SourceFromProductId", "Calvefen.Vision.WinUI.Controls.RepositoryItemProductLookUpEdit", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property SourceFromProduct() As Integer
            Get
                Return GetProperty(_SourceFromProductProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_SourceFromProductProperty, value)
            End Set
        End Property

        <ImportProperty("SourceFromProductChoiceId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(SourceFromProductChoice), ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property SourceFromProductMethodChoice() As SourceFromProductChoice
            Get
                Return GetProperty(_SourceFromProductMethodChoiceProperty)
            End Get
            Set(ByVal value As SourceFromProductChoice)
                SetProperty(_SourceFromProductMethodChoiceProperty, value)
            End Set
        End Property

        <ImportProperty("SourceFromProductRatioMethodId", "Calvefen.Vision.WinUI.Controls.RepositoryItemEnumerationLookUpEdit", GetType(SourceFromProductRatioMethod), ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property SourceFromProductRatioMethod() As SourceFromProductRatioMethod
            Get
                Return GetProperty(_SourceFromProductRatioMethodProperty)
            End Get
            Set(ByVal value As SourceFromProductRatioMethod)
                SetProperty(_SourceFromProductRatioMethodProperty, value)
            End Set
        End Property

        <ImportProperty("SourceFromProductRatio", "", Nothing, ImportPropertyAttribute.PropertyParentType.Primary, "", Nothing)>
        Public Property SourceFromProductRatio() As Decimal?
            Get
                Return GetProperty(_SourceFromProductRatioProperty)
            End Get
            Set(ByVal value As Decimal?)
                SetProperty(_SourceFromProductRatioProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Read-only. Both fetch paths and DataPortal_Create load it through
        ''' ExtendedPropertyList.GetList under the "Product" key.
        ''' </summary>
        Public ReadOnly Property ExtendedProperties() As ExtendedPropertyList Implements IExtendedProperty.ExtendedProperties
            Get
                Return GetProperty(_ExtendedPropertiesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read-only and loaded at fetch. CanModifyTrackingOptions uses it to reject
        ''' AllowTrackingOnStockIn.
        ''' </summary>
        Private ReadOnly Property CanManufactureOnTheFly() As Boolean
            Get
                Return GetProperty(_CanManufactureOnTheFlyProperty)
            End Get
        End Property

        Public ReadOnly Property NBalanceExists() As Boolean
            Get
                Return GetProperty(_NBalanceExistsProperty)
            End Get
        End Property

        Public ReadOnly Property PBalanceExists() As Boolean
            Get
                Return GetProperty(_PBalanceExistsProperty)
            End Get
        End Property

        Public ReadOnly Property QOHExists() As Boolean
            Get
                Return GetProperty(_QOHExistsProperty)
            End Get
        End Property

        Public ReadOnly Property StartingTrackedStatus() As Boolean
            Get
                Return GetProperty(_StartingTrackedStatusProperty)
            End Get
        End Property

        Public ReadOnly Property HasSerialNumbers() As Boolean
            Get
                Return GetProperty(_HasSerialNumbersProperty)
            End Get
        End Property

        Public ReadOnly Property HasLotNumbers() As Boolean
            Get
                Return GetProperty(_HasLotNumbersProperty)
            End Get
        End Property

        Public Sub UpdateImportSpecificProperties(ByVal edr As ExtendedSafeDataReader)
        End Sub

        ''' <summary>
        ''' Branches are tested from top to bottom and the first match decides. For example,
        ''' AllowNegativeStock on a diminishing product with CostMethod FIFO passes the first
        ''' negative-stock branch, matches the second and returns False. With Average it matches
        ''' neither branch and falls through to MyBase.CanWriteProperty.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' On an existing product, LastCost locks as soon as NBalanceExists is true. New
            ' products skip this branch and reach the base check.
            If Not IsNew AndAlso propertyName = _LastCostProperty.Name Then
                Return Not NBalanceExists
            ElseIf Not IsNew AndAlso propertyName = _StandardCostProperty.Name Then
                Return CostMethod = InventoryCostingMethod.Standard AndAlso Not PBalanceExists
            ElseIf IsNew AndAlso propertyName = _StandardCostProperty.Name Then
                Return CostMethod = InventoryCostingMethod.Standard
            ElseIf propertyName = _AllowNegativeStockProperty.Name AndAlso Not DiminishingStock Then
                Return False
            ElseIf propertyName = _AllowNegativeStockProperty.Name AndAlso Not CostMethod = InventoryCostingMethod.Average AndAlso Not CostMethod = InventoryCostingMethod.Standard Then
                Return False
            ElseIf propertyName.Equals(_AllowTrackingOnStockInProperty.Name) OrElse propertyName.Equals(_AllowTrackingOnStockOutProperty.Name) Then
                Return (LicenseRights.ModuleRights.HasSerialTracked OrElse LicenseRights.ModuleRights.HasLotTracked) AndAlso Not HasLotNumbers AndAlso Not HasSerialNumbers
            ElseIf propertyName.Equals(_SerialTrackedProperty.Name) Then
                ' On an existing product SerialTracked also locks once serial numbers exist.
                ' LotTracked in the next branch follows the same pattern with the lot licence and
                ' lot numbers.
                Return LicenseRights.ModuleRights.HasSerialTracked AndAlso (IsNew OrElse Not HasSerialNumbers)
            ElseIf propertyName.Equals(_LotTrackedProperty.Name) Then
                Return LicenseRights.ModuleRights.HasLotTracked AndAlso (IsNew OrElse Not HasLotNumbers)
            ElseIf propertyName.Equals(_AllowDuplicateSerialProperty.Name) AndAlso Not SerialTracked Then
                Return False
            ElseIf propertyName.Equals(_LotUseByDateRequiredProperty.Name) AndAlso Not LotTracked Then
                Return False
            ElseIf propertyName.Equals(_CodeProperty.Name) Then
                Return String.IsNullOrEmpty(Code)
            ElseIf propertyName.Equals(_DiminishingStockProperty.Name) AndAlso (QOHExists OrElse PBalanceExists) Then
                Return False
            ElseIf propertyName.Equals(_ReplacementProductPromptProperty.Name) Then
                ' The prompt option can be edited only after a replacement product id above 0 has
                ' been chosen.
                Return ReplacementProductCode > 0
            ElseIf propertyName.Equals(_SourceFromProductMethodChoiceProperty.Name) OrElse propertyName.Equals(_SourceFromProductRatioMethodProperty.Name) Then
                Return (SourceFromProduct > 0)
            ElseIf propertyName.Equals(_SourceFromProductRatioProperty.Name) Then
                ' The ratio itself needs both a source product and the Custom ratio method. Other
                ' ratio methods leave it read-only.
                Return (SourceFromProduct > 0 AndAlso SourceFromProductRatioMethod = SourceFromProductRatioMethod.Custom)
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' The last argument of AddRule is the CSLA rule priority, and rules run in ascending
        ''' priority, so 0 runs before 1, 2, 5 and 10. AddDependentProperty(a, b) makes a check of
        ''' a's rules also run b's rules. This is how an edit to one field re-validates related
        ''' ones.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' ValidProductGroup works through the IProductRules view, so it sees only the members
            ' exposed in that region. Priority 5 lets the priority 1 rules on other properties
            ' settle first.
            ValidationRules.AddRule(Of IProductRules)(AddressOf CommonRules.ValidProductGroup,
                                                  _GroupProperty, 5)
            ValidationRules.AddRule(Of ProductImport)(AddressOf ValidSerialCosting, _CostMethodProperty, 1)

            ' Tracking options are validated on AllowTrackingOnStockIn only. The three dependent
            ' registrations below make a check of StockOut, SerialTracked or LotTracked re-run the
            ' StockIn rules as well.
            ValidationRules.AddRule(Of IProductRules)(AddressOf CommonRules.ValidTrackingOptions, _AllowTrackingOnStockInProperty, 1)
            ValidationRules.AddDependentProperty(_AllowTrackingOnStockOutProperty, _AllowTrackingOnStockInProperty)
            ValidationRules.AddDependentProperty(_SerialTrackedProperty, _AllowTrackingOnStockInProperty)
            ValidationRules.AddDependentProperty(_LotTrackedProperty, _AllowTrackingOnStockInProperty)

            ' Registered on Id, so the status-flag refresh runs whenever Id's rules are checked.
            ' The Of ProductImport delegate form binds to the shared two-argument
            ' UpdateImportSpecificProperties function.
            ValidationRules.AddRule(Of ProductImport)(AddressOf UpdateImportSpecificProperties, _IdProperty, 1)
            'set rule to check uom
            ValidationRules.AddRule(Of ProductImport)(AddressOf ValidateUOM, _BaseUOMProperty, 1)
            'set rule to check source from product parent
            ValidationRules.AddRule(Of ProductImport)(AddressOf ValidSourceFromProduct, _SourceFromProductProperty, 1)
            ' This overload has no type argument and priority 0, so ValidProduct runs before
            ' ValidSourceFromProduct at priority 1 on the same property.
            ValidationRules.AddRule(AddressOf CommonRules.ValidProduct, _SourceFromProductProperty, 0)

            ' Priority 0 runs the ratio check ahead of the priority 1 rules.
            ValidationRules.AddRule(Of ProductImport)(AddressOf ValidSourceFromRatio, _SourceFromProductRatioProperty, 0)

            'set rules to update the allow negative stock value
            ValidationRules.AddRule(Of ProductImport)(AddressOf UpdateAllowNegativeStock, _CostMethodProperty, 1)
            ValidationRules.AddRule(Of ProductImport)(AddressOf UpdateAllowNegativeStock, _DiminishingStockProperty, 1)
            ValidationRules.AddRule(Of ProductImport)(AddressOf UpdateAllowNegativeStock, _AllowNegativeStockProperty, 1)
            ValidationRules.AddRule(Of ProductImport)(AddressOf UpdateAllowNegativeStock, _BackToBackOrderingMethodProperty, 1)
            ValidationRules.AddRule(Of ProductImport)(AddressOf UpdateAllowNegativeStock, _AllowUnitCostEditProperty, 1)

            ' Registered on both fields, so switching either the diminishing flag or the cost
            ' method re-tests the pairing.
            ValidationRules.AddRule(Of ProductImport)(AddressOf CheckDiminishingCostingMethod, _DiminishingStockProperty, 1)
            ValidationRules.AddRule(Of ProductImport)(AddressOf CheckDiminishingCostingMethod, _CostMethodProperty, 1)
            ' Priority 10 runs the tracking warnings after the priority 1 tracking rules on the
            ' same properties.
            ValidationRules.AddRule(Of ProductImport)(AddressOf ShowTrackingWarnings, _AllowTrackingOnStockInProperty, 10)
            ValidationRules.AddRule(Of ProductImport)(AddressOf ShowTrackingWarnings, _AllowTrackingOnStockOutProperty, 10)
            ValidationRules.AddRule(Of ProductImport)(AddressOf CanModifyTrackingOptions, _AllowTrackingOnStockInProperty, 1)
            ' Both gift-card rules run on IsGiftCard at priority 1. A dependency below also
            ' re-runs them when DiminishingStock is checked.
            ValidationRules.AddRule(Of ProductImport)(AddressOf GiftCardMustBeNonDiminishing, _IsGiftCardProperty, 1)
            ValidationRules.AddRule(Of ProductImport)(AddressOf GiftCardSettingsValid, _IsGiftCardProperty, 1)

            ' The same function serves three flags and reads which one triggered it from
            ' e.PropertyName.
            ValidationRules.AddRule(Of ProductImport)(AddressOf ValidTransactionTypesForGiftCard, _AllowJobsProperty, 1)
            ValidationRules.AddRule(Of ProductImport)(AddressOf ValidTransactionTypesForGiftCard, _AllowServiceProperty, 1)
            ValidationRules.AddRule(Of ProductImport)(AddressOf ValidTransactionTypesForGiftCard, _AllowInventoryProperty, 1)
            ' No priority is given, so AddRule's default applies. The dependency on the next line
            ' re-runs this check whenever DiminishingStock is checked.
            ValidationRules.AddRule(Of ProductImport)(AddressOf CheckAllowPickAndPack, _AllowPickAndPackProperty)
            ValidationRules.AddDependentProperty(_DiminishingStockProperty, _AllowPickAndPackProperty)
            ' A check of AllowNegativeStock, either tracking flag or SerialTracked also runs the
            ' CostMethod rules. ValidSerialCosting and CheckDiminishingCostingMethod therefore
            ' re-evaluate when those flags change.
            ValidationRules.AddDependentProperty(_AllowNegativeStockProperty, _CostMethodProperty)
            ValidationRules.AddDependentProperty(_AllowTrackingOnStockInProperty, _CostMethodProperty)
            ValidationRules.AddDependentProperty(_AllowTrackingOnStockOutProperty, _CostMethodProperty)
            ValidationRules.AddDependentProperty(_SerialTrackedProperty, _CostMethodProperty)

            ' The True argument makes the link two-way: CostMethod and DiminishingStock each
            ' re-run the other's rules.
            ValidationRules.AddDependentProperty(_CostMethodProperty, _DiminishingStockProperty, True)

            ' A check of DiminishingStock also runs the AllowUnitCostEdit and IsGiftCard rules.
            ' That surfaces the unit-cost-editing error and the non-diminishing gift-card error.
            ValidationRules.AddDependentProperty(_DiminishingStockProperty, _AllowUnitCostEditProperty)
            ValidationRules.AddDependentProperty(_DiminishingStockProperty, _IsGiftCardProperty)
            ' A check of IsGiftCard re-runs ValidTransactionTypesForGiftCard for jobs, service and
            ' inventory.
            ValidationRules.AddDependentProperty(_IsGiftCardProperty, _AllowJobsProperty)
            ValidationRules.AddDependentProperty(_IsGiftCardProperty, _AllowServiceProperty)
            ValidationRules.AddDependentProperty(_IsGiftCardProperty, _AllowInventoryProperty)


            ' Changing the ratio method re-runs ValidSourceFromProduct, whose unit-family checks
            ' depend on the method, and ValidSourceFromRatio.
            ValidationRules.AddDependentProperty(_SourceFromProductRatioMethodProperty, _SourceFromProductProperty)
            ValidationRules.AddDependentProperty(_SourceFromProductRatioMethodProperty, _SourceFromProductRatioProperty)

            ' UpdateAllowNegativeStock is registered on this property a second time here. The
            ' dependency below makes an AllowNegativeStock check also run the back-to-back rules.
            ValidationRules.AddRule(Of ProductImport)(AddressOf CountBackToBackSuppliers, _BackToBackOrderingMethodProperty, 1)
            ValidationRules.AddRule(Of ProductImport)(AddressOf UpdateAllowNegativeStock, _BackToBackOrderingMethodProperty, 1)
            ValidationRules.AddDependentProperty(_AllowNegativeStockProperty, _BackToBackOrderingMethodProperty)

            ' Priority 2 runs after ValidateUOM at priority 1 on BaseUOM. A back-to-back method
            ' change re-runs this check through the dependency on the next line.
            ValidationRules.AddRule(Of ProductImport)(AddressOf CheckUOMForBackToBackOrdering, _BaseUOMProperty, 2)
            ValidationRules.AddDependentProperty(_BackToBackOrderingMethodProperty, _BaseUOMProperty)

            ' Priority 5 defers the hierarchy lookup until the priority 1 rules on other fields
            ' have run.
            ValidationRules.AddRule(Of ProductImport)(AddressOf ValidReplacementProduct, _ReplacementProductIdProperty, 5)
            ValidationRules.AddRule(Of ProductImport)(AddressOf ValidatePostByMethod, _PostByMethodProperty)
        End Sub

        ''' <summary>
        ''' Applies only to the Custom ratio method. Nothing counts as 1 and passes, 0 or -2 fail,
        ''' and 0.5 passes.
        ''' </summary>
        Private Shared Function ValidSourceFromRatio(target As ProductImport, e As Csla.Validation.RuleArgs) As Boolean
            If target.SourceFromProductRatioMethod = SourceFromProductRatioMethod.Custom Then
                If target.SourceFromProductRatio.GetValueOrDefault(1) <= 0 Then
                    e.Description = "The ratio must be greater than 0"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Runs only when a source product is set. The cached detail of the source and two
        ''' existence queries are loaded before any check, so each call with a source set costs a
        ''' cache lookup and two queries even when an early check fails. The checks then run in a
        ''' fixed order, and the first failure supplies the description.
        ''' </summary>
        Private Shared Function ValidSourceFromProduct(target As ProductImport, e As Csla.Validation.RuleArgs) As Boolean
            If target.SourceFromProduct > 0 Then
                'As part of validation, we load some additional supplimentary details of the source from product.
                Dim sourceFromProductDetailInfo As ProductDetailInfo = DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(
                    target.SourceFromProduct)
                ' True when some product other than this one already names the chosen source as
                ' its own source. This product's saved row is excluded. Example: product 40 picks
                ' source 7 while product 52 has SourceFromProductId 7, so the rule fails further
                ' down.
                Dim referencedSorceFromProductExists As Boolean = ScalarCommand.RecordExists(
                    String.Format("SELECT NULL FROM {0} WHERE {1} <> {2} And {3} = {4}", "[ic].[Product]", "ProductId", target.Id,
                                   "SourceFromProductId", target.SourceFromProduct))
                ' True when any product already names this product as its source. This product
                ' would then be both sourced and a source.
                Dim referencedTargetFromProductExits As Boolean = ScalarCommand.RecordExists(
                    String.Format("SELECT NULL FROM {0} WHERE {1} = {2}", "[ic].[Product]", "SourceFromProductId", target.Id))

                If target.SourceFromProduct = target.Id Then
                    e.Description = "The source from product cannot source itself."
                    Return False
                ElseIf target.LotTracked OrElse target.SerialTracked Then
                    e.Description = "The product is invalid as it is a tracked product."
                    Return False
                ElseIf Not target.IsNew AndAlso DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(target.Id).IsAssembly Then
                    'if source from assembly
                    e.Description = "The product is an assembly and can't be used in a source from scenario."
                    Return False
                ElseIf sourceFromProductDetailInfo.IsAssembly Then
                    'if source product is an assembly we disallow it
                    e.Description = "The source product is an assembly and can't be used."
                    Return False
                ElseIf sourceFromProductDetailInfo.SourceFromProduct > 0 Then
                    'we do not support nested sources from at this stage.
                    e.Description = "The source from product is invalid as it is sourced from another product."
                    Return False
                ElseIf Not sourceFromProductDetailInfo.IsDiminishingStock Then
                    'Check if source from product is diminishing, if not not allowed.
                    e.Description = "The source from product is invalid as it a non diminishing product and it must be diminishing."
                    Return False
                ElseIf sourceFromProductDetailInfo.IsLotTracked OrElse sourceFromProductDetailInfo.IsSerialTracked Then
                    'verify that the sources product is not lot tracked and/or serial tracked.
                    e.Description = "The source from product is invalid as it is a tracked product."
                    Return False
                ElseIf referencedSorceFromProductExists Then
                    'if the selected source product is used as any other product's source from parent we disallow it.
                    e.Description = "The source from product is invalid as it is already used as a source from product parent."
                    Return False
                ElseIf referencedTargetFromProductExits Then
                    'if this product is already used as the source of another product, we disallow it
                    e.Description = "The source from product is invalid as it is already used as a source for another product."
                    Return False
                ElseIf target.SourceFromProductRatioMethod = SourceFromProductRatioMethod.UnitOfMeasure AndAlso Not sourceFromProductDetailInfo.ProductUnitOfMeasures.InProductUnitOfMeasureFamily(target.BaseUOM) Then
                    'source product unit of measure must be the same family as this products
                    e.Description = "The source from product default unit of measure is not in the same family as this products default unit of measure."
                    Return False
                ElseIf target.SourceFromProductRatioMethod = SourceFromProductRatioMethod.UnitOfMeasure AndAlso sourceFromProductDetailInfo.ProductUnitOfMeasures.BaseUOM.UnitOfMeasureDetails.BaseQuantity <= DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(target.BaseUOM).BaseQuantity Then
                    'source from BQ must be larger than this one!
                    e.Description = "The source from product base unit of measure factor must be greater than this products base unit of measure factor."
                    Return False
                End If
            End If
            Return True
        End Function
        ''' <summary>
        ''' Only diminishing products need pick and pack. Non-diminishing products pass whatever the
        ''' flag says. UpdateAllowNegativeStock turns the flag on when diminishing is switched on.
        ''' </summary>
        Private Shared Function CheckAllowPickAndPack(target As ProductImport, e As Csla.Validation.RuleArgs) As Boolean
            Dim rtn As Boolean
            If target.DiminishingStock AndAlso Not target.AllowPickAndPack Then
                e.Description = "Products set to diminishing must allow pick & pack"
                rtn = False
            Else
                rtn = True
            End If
            Return rtn
        End Function

        ''' <summary>
        ''' Three separate conditions, tested in order. The first applies only when IsGiftCard
        ''' triggered the rule, the flag differs from OriginalIsGiftCard, and transactions exist for
        ''' this product id.
        ''' </summary>
        Private Shared Function GiftCardSettingsValid(ByVal target As ProductImport, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If e.PropertyName.Equals(_IsGiftCardProperty.Name) AndAlso Not target.OriginalIsGiftCard = target.IsGiftCard And
                HasTransactionsRule.TransactionsExist(GetType(Inventory.Product), target.Id) Then
                e.Severity = Csla.Validation.RuleSeverity.Error
                e.Description = "Products with transactions can not change the Gift Card property."
                Return False
            ElseIf target.IsGiftCard AndAlso ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} WHERE {1} = {2} 
                                      UNION ALL
                                      SELECT NULL FROM {3} WHERE {4} = {5}", _
                                      "[ic].[Assembly]", _
                                      "ProductId", target.Id, _
                                      "[ic].[AssemblyComponent]", _
                                      "ProductId", target.Id)) Then
                e.Description = "Gift Card is not allowed if product is used as or in an assembly."
                Return False
            ElseIf target.IsGiftCard AndAlso target.StructuredProductId > 0 Then
                e.Description = "Structured products can not be set as Gift Card"
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Together with CheckDiminishingCostingMethod, this means a gift card must also use the
        ''' Standard cost method, since non-diminishing products need Standard.
        ''' </summary>
        Private Shared Function GiftCardMustBeNonDiminishing(target As ProductImport, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsGiftCard AndAlso target.DiminishingStock Then
                e.Severity = Csla.Validation.RuleSeverity.Error
                e.Description = "Products marked as a gift card must be set to non-diminishing."
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Picks the flag that triggered the rule. For any other property name otherTypeValue stays
        ''' False and the rule passes.
        ''' </summary>
        Private Shared Function ValidTransactionTypesForGiftCard(target As ProductImport, e As Csla.Validation.RuleArgs) As Boolean
            Dim otherTypeValue As Boolean
            Select Case e.PropertyName
                Case _AllowInventoryProperty.Name
                    otherTypeValue = target.AllowInventory
                Case _AllowJobsProperty.Name
                    otherTypeValue = target.AllowJobs
                Case _AllowServiceProperty.Name
                    otherTypeValue = target.AllowService
            End Select

            ' Example: with IsGiftCard True and AllowService True, a check of AllowService fails
            ' with an Error naming that property. With IsGiftCard False every flag passes.
            If target.IsGiftCard AndAlso otherTypeValue <> False Then
                e.Severity = Csla.Validation.RuleSeverity.Error
                e.Description = String.Format("Gift Cards are not can not have {0} set to true", e.PropertyName.ToFriendlyName)
                Return False
            End If
            Return True
        End Function


        Private Shared Function CanModifyTrackingOptions(target As ProductImport, e As Csla.Validation.RuleArgs) As Boolean
            ' A product loaded with CanManufactureOnTheFly set can't turn on tracking on stock in.
            If target.CanManufactureOnTheFly And target.AllowTrackingOnStockIn Then
                e.Severity = Csla.Validation.RuleSeverity.Error
                e.Description = "'Allow Tracking on Stock In' can not be selected if the product is an assembly with 'manufacture on demanded' also selected."
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Returning False with Warning severity records a warning, not an error. The warning needs
        ''' a product untracked when loaded, QOHExists set, and both SerialTracked and LotTracked
        ''' writable. AndAlso binds tighter than OrElse on the inner test, so it fires only for the
        ''' direction flag that triggered the rule and only when that flag is now on.
        ''' </summary>
        Private Shared Function ShowTrackingWarnings(target As ProductImport, e As Csla.Validation.RuleArgs) As Boolean
            If Not target.StartingTrackedStatus AndAlso target.QOHExists _
                            AndAlso target.CanWriteProperty(_SerialTrackedProperty.Name) _
                            AndAlso target.CanWriteProperty(_LotTrackedProperty.Name) Then
                If target.AllowTrackingOnStockIn AndAlso e.PropertyName.Equals(_AllowTrackingOnStockInProperty.Name) _
                    OrElse target.AllowTrackingOnStockOut AndAlso e.PropertyName.Equals(_AllowTrackingOnStockOutProperty.Name) Then
                    e.Severity = Csla.Validation.RuleSeverity.Warning
                    e.Description = "Having a quantity on hand and enabling tracking can cause reconciliation issues."
                    Return False
                End If
            End If
            Return True
        End Function

        Private Shared Function CheckDiminishingCostingMethod(target As ProductImport, e As Csla.Validation.RuleArgs) As Boolean
            ' A non-diminishing product must use Standard costing. Example: DiminishingStock False
            ' with Average fails, while False with Standard passes.
            If Not target.DiminishingStock AndAlso target.CostMethod <> InventoryCostingMethod.Standard Then
                e.Description = "This product has a costing method that is not standard so it cannot be set to non-diminishing"
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' The rule first forces dependent flags, then validates. Its sequence is: clear
        ''' AllowNegativeStock where the cost method or stock type forbids it, adjust pick-and-pack
        ''' and unit-cost editing on a diminishing change, then report unit-cost, allocation and
        ''' back-to-back conflicts.
        ''' </summary>
        Private Shared Function UpdateAllowNegativeStock(target As ProductImport, e As Csla.Validation.RuleArgs) As Boolean
            ' BypassPropertyChecks lets the rule write AllowNegativeStock even where
            ' CanWriteProperty would refuse it, such as on a non-diminishing product. It also
            ' keeps the write from starting another round of rule checks.
            Using target.BypassPropertyChecks
                If target.CostMethod = InventoryCostingMethod.FIFO OrElse _
                                   target.CostMethod = InventoryCostingMethod.LIFO OrElse _
                                   target.CostMethod = InventoryCostingMethod.Serial OrElse _
                                   Not target.DiminishingStock Then
                    target.AllowNegativeStock = False
                End If
            End Using

            ' Only when DiminishingStock triggered the rule. Switching it on clears
            ' AllowUnitCostEdit and turns on AllowPickAndPack, which keeps CheckAllowPickAndPack
            ' satisfied. Switching it off clears AllowPickAndPack.
            If e.PropertyName.Equals(_DiminishingStockProperty.Name) Then
                If target.DiminishingStock Then
                    Using target.BypassPropertyChecks
                        target.AllowUnitCostEdit = False
                        target.AllowPickAndPack = True
                    End Using
                Else
                    Using target.BypassPropertyChecks
                        target.AllowPickAndPack = False
                    End Using
                End If
            End If

            ' After the reset above, this branch fails only when AllowUnitCostEdit itself
            ' triggered the rule, because a DiminishingStock trigger has just cleared the flag.
            If e.PropertyName.Equals(_AllowUnitCostEditProperty.Name) AndAlso target.DiminishingStock AndAlso target.AllowUnitCostEdit Then
                e.Description = "This product is set to 'diminishing stock' so it cannot allow unit cost editing."
                Return False
            Else
                'then check if we can set allow negative 
                If target.AllowNegativeStock Then
                    ' The parameterised check looks for a line on a posted sales order for this
                    ' product with QuantityAllocated above 0. A posted order with 3 units
                    ' allocated blocks negative stock, while an unposted order or a posted line
                    ' with 0 allocated does not.
                    If ScalarCommand.RecordExists(String.Format("SELECT NULL
											FROM {0} SOL WITH (NOLOCK) INNER JOIN {1} SO ON 
                                                    SO.{2} = SOL.{3} AND  SO.{4} = @TrueValue
							WHERE SOL.{5} = @ProductId AND SOL.{6} > 0", _
                                                 "[dr].[SalesOrderLine]", "[dr].[SalesOrder]", _
                                                 "SalesOrderId", "SalesOrderId", _
                                                 "IsPosted", _
                                                 "ProductId", "QuantityAllocated"), _
                                                        New Dictionary(Of String, Object) From {{"@ProductId", target.Id}, {"@TrueValue", True}}) Then

                        e.Description = "This product has been allocated/reserved so it cannot allow negative stock."
                        Return False
                    End If
                End If

                ' Checked only when the back-to-back method triggered the rule. Any method other
                ' than Never conflicts with negative stock.
                If e.PropertyName.Equals(_BackToBackOrderingMethodProperty.Name) AndAlso target.AllowNegativeStock AndAlso target.BackToBackOrderingMethod <> BackToBackOrderingMethod.Never Then
                    e.Description = "This product is set to use 'Back to Back Ordering' so it cannot allow negative stock."
                    Return False

                End If
                Return True
            End If
        End Function

        ''' <summary>
        ''' Any back-to-back method other than Never needs exactly one back-to-back supplier row for
        ''' this product. For example, 0 rows gives "at least one", 2 rows gives "more than one" and
        ''' 1 row passes.
        ''' </summary>
        Private Shared Function CountBackToBackSuppliers(target As ProductImport, e As Csla.Validation.RuleArgs) As Boolean
            ' Products that never order back to back skip the supplier count entirely.
            If target.BackToBackOrderingMethod = BackToBackOrderingMethod.Never Then
                Return True
            End If

            Dim count As Integer = ScalarCommand.Execute(Of Integer)(String.Format("SELECT COUNT(*) FROM {0} 
                                                                                WHERE {1} = @ProductId AND 
                                                                                      {2} = @TrueValue", "[ic].[ProductSupplier]", _
                                                                                                         "ProductId", _
                                                                                                         "IsBackToBackSupplier"), _
                                                                     New Dictionary(Of String, Object) From {{"@ProductId", target.Id}, _
                                                                                                            {"@TrueValue", True}})

            If count > 1 Then
                e.Description = "Cannot have more than one Back to Back Supplier"
                Return False
            ElseIf count < 1 Then
                e.Description = "Must have at least one Back to Back Supplier"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Only matters once back-to-back ordering is on. It reads the product's unit row for
        ''' BaseUOM from the database, not any edited unit data.
        ''' </summary>
        Private Shared Function CheckUOMForBackToBackOrdering(target As ProductImport, e As Csla.Validation.RuleArgs) As Boolean
            'Check UOM setting - must be purchase enabled
            If target.BackToBackOrderingMethod = BackToBackOrderingMethod.Never Then
                Return True
            End If

            ' The query selects CanPurchase but also filters on CanPurchase = @TrueValue. It can
            ' therefore yield True only when the product's row for BaseUOM is purchasable.
            Dim CanPurchaseFlag As Boolean = ScalarCommand.Execute(Of Boolean)( _
                                                                String.Format("SELECT {0} 
                                                                       FROM {1} 
                                                                      WHERE {2} = @ProductId AND 
                                                                            {3} = @UnitOfMeasureId AND 
                                                                            {4} = @TrueValue", _
                                                                             "CanPurchase", _
                                                                             "[ic].[ProductUnitOfMeasure]", _
                                                                             "ProductId", _
                                                                             "UnitOfMeasureId", _
                                                                             "CanPurchase"), _
                                                                New Dictionary(Of String, Object) From {{"@ProductId", target.Id}, _
                                                                                                        {"@UnitOfMeasureId", target.BaseUOM}, _
                                                                                                        {"@TrueValue", True}})

            If Not CanPurchaseFlag Then
                e.Description = "Base UOM must allow 'Can Buy' for Back to Back Ordering"
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' A blank BaseUOM of 0 fails. Ids below 1 have no stored unit to compare with and pass.
        ''' Otherwise the stored default unit is compared with BaseUOM. Example: stored default 5,
        ''' BaseUOM set to 7 and three unit rows fails with the linked-entries message; one row with
        ''' QOHExists false passes.
        ''' </summary>
        Public Shared Function ValidateUOM(target As ProductImport, e As Csla.Validation.RuleArgs) As Boolean
            'first check if a UOM has been selected

            If target.BaseUOM = 0 Then
                e.Description = "Unit of measure measure can not be blank."
                Return False
            ElseIf target.Id < 1 Then
                Return True
            Else
                Dim baseUOMId As Integer = ScalarCommand.Execute(Of Integer)("SELECT UnitOfMeasureId FROM [ic].[ProductUnitOfMeasure] " &
                                                                     " WHERE [ProductId] = @ProductId AND [IsDefault] = @TrueValue", _
                                                                            New Dictionary(Of String, Object) From {{"@ProductId", target.Id}, _
                                                                                                                    {"@TrueValue", True}})

                If target.BaseUOM <> baseUOMId Then

                    Dim newUOM As UnitOfMeasureDetailInfo = UnitOfMeasureDetailInfo.GetObject(target.BaseUOM)

                    'base UOM has changed! continue - check potential conflicts.
                    'check where else uom has been used.
                    Dim UOMcount As Integer = ScalarCommand.Execute(Of Integer)("SELECT COUNT(*) FROM [ic].[ProductUnitOfMeasure] WHERE [ProductId] = @ProductId", _
                        New Dictionary(Of String, Object) From {{"@ProductId", target.Id}})
                    If UOMcount > 1 Then
                        e.Description = "Cannot change unit of measure if there are other entries linked to the original base unit."
                        Return False
                    ElseIf target.QOHExists Then
                        e.Description = "Unit of measure cannot be changed while there is quantity on hand"
                        Return False
                    End If
                End If
                Return True
            End If
        End Function

        Private Shared Function ValidSerialCosting(target As ProductImport, e As Csla.Validation.RuleArgs) As Boolean
            ' Runs whenever the cost-method property triggered the rule and the licence lacks
            ' serial tracking. It fails before looking at which method was chosen.
            If e.PropertyName = _CostMethodProperty.Name AndAlso Not LicenseRights.ModuleRights.HasSerialTracked Then
                e.Description = "Not licensed for serial tracking and therefore cannot use serial costing"
                Return False
            End If

            ' Serial costing needs SerialTracked, tracking in and out, a diminishing product and
            ' no negative stock. Example: a serial-tracked, diminishing product with tracking in
            ' only fails because AllowTrackingOnStockOut is False.
            If target.CostMethod = InventoryCostingMethod.Serial Then
                If Not target.SerialTracked OrElse _
                   Not target.AllowTrackingOnStockIn OrElse _
                   Not target.AllowTrackingOnStockOut OrElse _
                   Not target.DiminishingStock OrElse _
                   target.AllowNegativeStock Then
                    e.Description = "Serial costing is allowed only for serial tracked products allowing tracking both in and out. " & _
                                    "It must be diminishing stock and not allow negative stock."
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' A refresh hook rather than a check: it always returns True. Outside the OnUpdate rule
        ''' state it does nothing. During update checks it reloads the five status flags for this
        ''' Code with LoadProperty, so later rules and CanWriteProperty see current data. If no row
        ''' matches, the flags keep their previous values.
        ''' </summary>
        Public Shared Function UpdateImportSpecificProperties(target As ProductImport, e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnUpdate Then
                Return True
            End If

            'Step1: Open a connection 
            Using cnn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                'Step2: open a command object
                Using cmm = cnn.Connection.CreateCommand
                    ' This list supplies the SELECT columns, and the GetBoolean names below must
                    ' match it entry for entry.
                    Dim props = New List(Of String) From {"NBalanceExists", "PBalanceExists", "QOHExists", "HasSerialNumbers", "HasLotNumbers"}
                    'Step3: tell it what we want to run
                    cmm.CommandType = CommandType.Text
                    cmm.CommandText = String.Format("SELECT {0} FROM {1} WHERE {2} = @Code", _
                                                       props.ToDelimeterSeparatedString(","), _
                                                       "[ic].[ProductImport]", _
                                                       "Code")
                    'Step4: add the parameters
                    cmm.Parameters.AddWithValue("@Code", target.Code)
                    'Step5: Execute our command
                    Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmm.ExecuteReader)
                        With edr
                            If .Read Then
                                target.LoadProperty(_NBalanceExistsProperty, .GetBoolean("NBalanceExists"))
                                target.LoadProperty(_PBalanceExistsProperty, .GetBoolean("PBalanceExists"))
                                target.LoadProperty(_QOHExistsProperty, .GetBoolean("QOHExists"))
                                target.LoadProperty(_HasLotNumbersProperty, .GetBoolean("HasLotNumbers"))
                                target.LoadProperty(_HasSerialNumbersProperty, .GetBoolean("HasSerialNumbers"))
                            End If
                        End With
                    End Using
                End Using
            End Using
            Return True
        End Function

        ''' <summary>
        ''' The description is set while the query is chosen but is reported only if the final
        ''' result is False. A later branch may replace it and the severity before returning.
        ''' </summary>
        Private Shared Function ValidatePostByMethod(ByVal target As ProductImport, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim sql As String
            ' A Location-versus-ProductGroup clash with the inventory defaults fails at once,
            ' before any query. For example, a product set to Location while DefaultInfo says
            ' ProductGroup is rejected.
            If target.PostByMethod = InventoryPostByMethod.Location AndAlso DefaultInfo.GetObject.PostByMethod = InventoryPostByMethod.ProductGroup _
                OrElse target.PostByMethod = InventoryPostByMethod.ProductGroup AndAlso DefaultInfo.GetObject.PostByMethod = InventoryPostByMethod.Location Then
                e.Description = String.Format("Unable to change posting method - inventory defaults not set to allow {0}", target.PostByMethod.ToString.ToFriendlyName)
                Return False
            ElseIf target.PostByMethod = InventoryPostByMethod.Location Then
                ' In Location mode, a single active, non-virtual location missing any of the six
                ' posting accounts makes the query return a row, and the rule fails.
                sql = String.Format("SELECT TOP 1 NULL
                       FROM {0}
                      WHERE {1} = 1 
                        AND {2} = 0
                        AND ({3} IS NULL
                             OR {4} IS NULL
                             OR {5} IS NULL
                             OR {6} IS NULL
                             OR {7} IS NULL
                             OR {8} IS NULL)",
                                    "[ic].[Location]",
                                    "IsActive",
                                    "IsVirtual",
                                    "SalesAccountId",
                                    "PurchasesAccountId",
                                    "ClosingInventoryAccountId",
                                    "InventoryAccountId",
                                    "SalesAccrualAccountId",
                                    "PurchasesAccrualAccountId")
                e.Description = "Mandatory postings accounts for one or more active Locations are missing."
            ElseIf target.PostByMethod = InventoryPostByMethod.ProductGroup Then
                ' In ProductGroup mode only this product's own group is checked, through
                ' GroupDetails. It fails if that group is active and any of the six accounts is
                ' missing.
                sql = String.Format("SELECT TOP 1 'a' 
                       FROM {0}
                      WHERE {1} = 1
                        AND {2} = {3}
                        AND ({4} IS NULL
                             OR {5} IS NULL
                             OR {6} IS NULL
                             OR {7} IS NULL
                             OR {8} IS NULL
                             OR {9} IS NULL)",
                                    "[ic].[ProductGroup]",
                                    "IsActive",
                                    "ProductGroupId", target.GroupDetails.Id,
                                    "SalesAccountId",
                                    "PurchasesAccountId",
                                    "ClosingInventoryAccountId",
                                    "InventoryAccountId",
                                    "SalesAccrualAccountId",
                                    "PurchasesAccrualAccountId")
                e.Description = "Mandatory postings accounts for one or more active Product Groups are missing."
            Else
                ' Any other posting method fails here, and the later query and history checks are
                ' skipped.
                e.Description = "Post By Method not provided"
                Return False
            End If

            ' True when no incomplete location or group was found.
            Dim result As Boolean = Not ScalarCommand.RecordExists(sql)
            ' For stored products, a change from the saved method is accepted only when no
            ' outstanding transactions exist. Example: saved Location, new ProductGroup and
            ' outstanding transactions gives False. Keeping the saved method gives True.
            If result AndAlso target.Id > 0 Then
                Dim currentPostByMethod As Integer = ScalarCommand.Execute(Of Integer)(String.Format("SELECT {0} FROM {1} 
                                                                                   WHERE {2} = @ProductId", _
                                            "InventoryPostByMethodId", _
                                            "[ic].[Product]", _
                                            "ProductId"), _
                        New Dictionary(Of String, Object) From {{"@ProductId", target.Id}})
                result = (currentPostByMethod = target.PostByMethod) OrElse Not HasTransactionsRule.OutstandingTransactionsExist(GetType(Inventory.Product), target.Id)
                ' This overrides the earlier severity and description whenever the stored-product
                ' branch runs, so a failure here is reported as Information.
                e.Severity = Csla.Validation.RuleSeverity.Information
                e.Description = "Changing the posting method may require general ledger postings"

            End If
            Return result
        End Function

        Private Shared Function ValidReplacementProduct(target As ProductImport, e As Csla.Validation.RuleArgs) As Boolean
            ' The hierarchy command is consulted only for a chosen replacement id above 0; 0 means
            ' none and passes.
            If target.ReplacementProductCode > 0 Then
                If Not ReplacementProductHierarchyCommand.IsReplacementProductValid(target.Id, target.ReplacementProductCode) Then
                    e.Description = "This replacement product is invalid for the current product "
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' A CSLA command that asks the database whether a replacement product would create an
        ''' invalid hierarchy. It carries its inputs and result through the data portal.
        ''' </summary>
        <Serializable()>
        Private Class ReplacementProductHierarchyCommand
            Inherits Csla.CommandBase

            ''' <summary>
            ''' _result starts False, but DataPortal_Execute sets it to True before querying, so
            ''' only a returned row makes it False.
            ''' </summary>
            Private _result As Boolean = False
            Private _productId As Integer = 0
            Private _replacementProductId As Integer = 0

            Public Shared Function IsReplacementProductValid(ProductId As Integer, ReplacementProductId As Integer) As Boolean
                Dim productReplacement As New ReplacementProductHierarchyCommand() With {
                     ._productId = ProductId,
                     ._replacementProductId = ReplacementProductId
                }
                ' DataPortal.Execute returns the executed command, which may be a copy. The result
                ' is therefore read from the returned instance and not from the local one.
                productReplacement = Csla.DataPortal.Execute(productReplacement)
                Return productReplacement._result
            End Function

            Protected Overrides Sub DataPortal_Execute()
                _result = True
                Using cnn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmm = cnn.Connection.CreateCommand
                        cmm.CommandType = CommandType.Text
                        ' Calls the table-valued function with the product and replacement ids. It
                        ' then looks for a row naming the original product.
                        cmm.CommandText = String.Format("SELECT TOP 1 {0} FROM {1}({2},{3}) WHERE {0} = @OriginalProductId", _
                                                        "ProductId", _
                                                        "[ic].[InvalidReplacementProductHierarchy]", _
                                                        "@ProductId", _
                                                        "@ReplacementProductId")
                        cmm.Parameters.AddWithValue("@ProductId", _productId)
                        cmm.Parameters.AddWithValue("@ReplacementProductId", _replacementProductId)
                        ' The product id is bound twice, once as a function argument and once as
                        ' the filter value for the outer WHERE.
                        cmm.Parameters.AddWithValue("@OriginalProductId", _productId)

                        Dim result = cmm.ExecuteScalar

                        ' Any returned value marks the replacement as invalid. An empty result
                        ' leaves _result True.
                        If result IsNot Nothing Then
                            _result = False
                        End If
                    End Using
                End Using
            End Sub

        End Class

        ''' <summary>
        ''' When no import row has this code, the fetch falls back to DataPortal_Create. The caller
        ''' then receives a new product with defaults instead of an error.
        ''' </summary>
        Public Overloads Shared Function GetProduct(ByVal Code As String) As ProductImport
            Return Csla.DataPortal.Fetch(Of ProductImport)(New Csla.SingleCriteria(Of ProductImport, String)(Code))
        End Function

        ''' <summary>
        ''' Reads the reader's current row. The caller must call Read first, because
        ''' DataPortal_Fetch(edr) does not.
        ''' </summary>
        Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ProductImport
            Return Csla.DataPortal.Fetch(Of ProductImport)(edr)
        End Function

        ''' <summary>
        ''' Defaults and the initial rule check come from DataPortal_Create.
        ''' </summary>
        Friend Overloads Shared Function NewObject() As ProductImport
            Return Csla.DataPortal.Create(Of ProductImport)()
        End Function

        ''' <summary>
        ''' Expects the same column names as [ic].[ProductImport] and fills every managed property
        ''' from the current row.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("ProductId"))
            LoadProperty(_CodeProperty, edr.GetString("Code"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_ExtendedDescriptionProperty, edr.GetString("ExtendedDescription"))
            LoadProperty(_IsActiveProperty, edr.GetBoolean("IsActive"))
            LoadProperty(_SortCodeProperty, edr.GetInteger("SortCodeId"))
            LoadProperty(_GroupProperty, edr.GetInteger("ProductGroupId"))
            LoadProperty(_CostMethodProperty, edr.GetInteger("CostingMethodId"))
            LoadProperty(_DiminishingStockProperty, edr.GetBoolean("IsDiminishingStock"))
            LoadProperty(_SerialTrackedProperty, edr.GetBoolean("IsSerialTracked"))
            LoadProperty(_BaseWeightValueProperty, edr.GetDecimal("MassValue"))
            LoadProperty(_BaseWeightUnitProperty, edr.GetEnum(Of MassUnit)("MassUnitId"))
            LoadProperty(_BaseVolumeValueProperty, edr.GetDecimal("VolumeValue"))
            LoadProperty(_BaseVolumeUnitProperty, edr.GetEnum(Of VolumeUnit)("VolumeUnitId"))
            LoadProperty(_AllowTrackingOnStockInProperty, edr.GetBoolean("AllowTrackingOnStockIn"))
            LoadProperty(_AllowTrackingOnStockOutProperty, edr.GetBoolean("AllowTrackingOnStockOut"))
            LoadProperty(_AllowDuplicateSerialProperty, edr.GetBoolean("AllowDuplicateSerialNo"))
            LoadProperty(_LotTrackedProperty, edr.GetBoolean("IsLotTracked"))
            LoadProperty(_LotUseByDateRequiredProperty, edr.GetBoolean("IsLotUseByDateReqd"))
            LoadProperty(_SalesTaxCodeIdProperty, edr.GetInteger("SalesTaxCodeId"))
            LoadProperty(_PurchasesTaxCodeIdProperty, edr.GetInteger("PurchasesTaxCodeId"))
            LoadProperty(_AllowNegativeStockProperty, edr.GetBoolean("AllowNegativeStock"))
            LoadProperty(_WebSiteProperty, edr.GetString("Website"))
            LoadProperty(_DocumentFolderProperty, edr.GetString("DocumentFolder"))
            LoadProperty(_LastCostProperty, edr.GetDecimal("LastCost"))
            LoadProperty(_StandardCostProperty, edr.GetDecimal("StandardCost"))
            LoadProperty(_RemarksProperty, edr.GetString("Remarks"))
            LoadProperty(_notesProperty, edr.GetString("Notes"))
            LoadProperty(_SalesNotesProperty, edr.GetString("SalesNotes"))
            LoadProperty(_BaseUOMProperty, edr.GetInteger("DefaultUnitOfMeasureId"))
            LoadProperty(_BackToBackOrderingMethodProperty, edr.GetEnum(Of BackToBackOrderingMethod)("BackToBackOrderingMethodId"))
            LoadProperty(_AllowUnitCostEditProperty, edr.GetBoolean("AllowUnitCostEdit"))
            LoadProperty(_MinimumMarkupProperty, edr.GetDecimal("MinimumMarkup"))
            LoadProperty(_MinimumMarkupMethodProperty, edr.GetEnum(Of MinimumInventoryMarkupMethod)("MinimumInventoryMarkupMethodId"))
            ' Uses Id, so it must come after the ProductId column has been loaded above.
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("Product", Id))
            LoadProperty(_NBalanceExistsProperty, edr.GetBoolean("NBalanceExists"))
            LoadProperty(_PBalanceExistsProperty, edr.GetBoolean("PBalanceExists"))
            LoadProperty(_QOHExistsProperty, edr.GetBoolean("QOHExists"))
            LoadProperty(_HasLotNumbersProperty, edr.GetBoolean("HasLotNumbers"))
            LoadProperty(_HasSerialNumbersProperty, edr.GetBoolean("HasSerialNumbers"))
            ' Derived from SerialTracked and LotTracked, so it must stay after both are loaded.
            ' Otherwise it would capture their defaults.
            LoadProperty(_StartingTrackedStatusProperty, SerialTracked OrElse LotTracked)
            LoadProperty(_PostByMethodProperty, edr.GetEnum(Of InventoryPostByMethod)("InventoryPostByMethodId"))
            LoadProperty(_CanManufactureOnTheFlyProperty, edr.GetBoolean("CanManufactureOnTheFly"))
            LoadProperty(_PrintLabelsProperty, edr.GetBoolean("PrintLabels"))
            LoadProperty(_ReplacementProductIdProperty, edr.GetInteger("ReplacementProductId"))
            LoadProperty(_ReplacementProductPromptProperty, edr.GetBoolean("ReplacementProductPrompt"))
            LoadProperty(_AllowPickAndPackProperty, edr.GetBoolean("AllowSalesPick"))
            LoadProperty(_AllowSalesProperty, edr.GetBoolean("AllowSales"))
            LoadProperty(_AllowPurchasesProperty, edr.GetBoolean("AllowPurchases"))
            LoadProperty(_AllowJobsProperty, edr.GetBoolean("AllowJobs"))
            LoadProperty(_AllowServiceProperty, edr.GetBoolean("AllowService"))
            LoadProperty(_AllowInventoryProperty, edr.GetBoolean("AllowInventory"))
            LoadProperty(_StopPurchaseOrdersProperty, edr.GetBoolean("StopPurchaseOrders"))
            LoadProperty(_StopSaleOrdersProperty, edr.GetBoolean("StopSaleOrders"))
            LoadProperty(_StockReplenishmentOptionProperty, edr.GetEnum(Of StockReplenishmentOption)("StockReplenishmentOptionId"))
            LoadProperty(_IsGiftCardProperty, edr.GetBoolean("IsGiftCard"))
            LoadProperty(_StructuredProductIdProperty, edr.GetInteger("StructuredProductId"))
        End Sub

        ''' <summary>
        ''' Selects every column for the given code and loads the first row only.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As Csla.SingleCriteria(Of ProductImport, String))
            Using cnn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmm = cnn.Connection.CreateCommand
                    cmm.CommandType = CommandType.Text
                    cmm.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Code", "[ic].[ProductImport]", _
                                                    "Code")
                    cmm.Parameters.AddWithValue("@Code", criteria.Value)

                    Using edr As New ExtendedSafeDataReader(cmm.ExecuteReader)
                        ' An unknown code falls back to DataPortal_Create, so the object comes
                        ' back new with a fresh id.
                        If Not edr.Read Then
                            DataPortal_Create()
                            Exit Sub
                        End If
                        LoadProperty(_IdProperty, edr.GetInteger("ProductId"))
                        LoadProperty(_CodeProperty, edr.GetString("Code"))
                        LoadProperty(_DescriptionProperty, edr.GetString("Description"))
                        LoadProperty(_ExtendedDescriptionProperty, edr.GetString("ExtendedDescription"))
                        LoadProperty(_IsActiveProperty, edr.GetBoolean("IsActive"))
                        LoadProperty(_SortCodeProperty, edr.GetInteger("SortCodeId"))
                        LoadProperty(_GroupProperty, edr.GetInteger("ProductGroupId"))
                        LoadProperty(_CostMethodProperty, edr.GetInteger("CostingMethodId"))
                        LoadProperty(_DiminishingStockProperty, edr.GetBoolean("IsDiminishingStock"))
                        LoadProperty(_SerialTrackedProperty, edr.GetBoolean("IsSerialTracked"))
                        LoadProperty(_BaseWeightValueProperty, edr.GetDecimal("MassValue"))
                        LoadProperty(_BaseWeightUnitProperty, edr.GetEnum(Of MassUnit)("MassUnitId"))
                        LoadProperty(_BaseVolumeValueProperty, edr.GetDecimal("VolumeValue"))
                        LoadProperty(_BaseVolumeUnitProperty, edr.GetEnum(Of VolumeUnit)("VolumeUnitId"))
                        LoadProperty(_AllowTrackingOnStockInProperty, edr.GetBoolean("AllowTrackingOnStockIn"))
                        LoadProperty(_AllowTrackingOnStockOutProperty, edr.GetBoolean("AllowTrackingOnStockOut"))
                        LoadProperty(_AllowDuplicateSerialProperty, edr.GetBoolean("AllowDuplicateSerialNo"))
                        LoadProperty(_LotTrackedProperty, edr.GetBoolean("IsLotTracked"))
                        LoadProperty(_LotUseByDateRequiredProperty, edr.GetBoolean("IsLotUseByDateReqd"))
                        LoadProperty(_SalesTaxCodeIdProperty, edr.GetInteger("SalesTaxCodeId"))
                        LoadProperty(_PurchasesTaxCodeIdProperty, edr.GetInteger("PurchasesTaxCodeId"))
                        LoadProperty(_AllowNegativeStockProperty, edr.GetBoolean("AllowNegativeStock"))
                        LoadProperty(_WebSiteProperty, edr.GetString("Website"))
                        LoadProperty(_DocumentFolderProperty, edr.GetString("DocumentFolder"))
                        LoadProperty(_LastCostProperty, edr.GetDecimal("LastCost"))
                        LoadProperty(_StandardCostProperty, edr.GetDecimal("StandardCost"))
                        LoadProperty(_RemarksProperty, edr.GetString("Remarks"))
                        LoadProperty(_notesProperty, edr.GetString("Notes"))
                        LoadProperty(_SalesNotesProperty, edr.GetString("SalesNotes"))
                        LoadProperty(_BaseUOMProperty, edr.GetInteger("DefaultUnitOfMeasureId"))
                        LoadProperty(_BackToBackOrderingMethodProperty,
                                     edr.GetEnum(Of BackToBackOrderingMethod)("BackToBackOrderingMethodId"))
                        LoadProperty(_AllowUnitCostEditProperty, edr.GetBoolean("AllowUnitCostEdit"))
                        LoadProperty(_MinimumMarkupProperty, edr.GetDecimal("MinimumMarkup"))
                        LoadProperty(_MinimumMarkupMethodProperty, edr.GetEnum(Of MinimumInventoryMarkupMethod)("MinimumInventoryMarkupMethodId"))
                        LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("Product", Id))
                        LoadProperty(_NBalanceExistsProperty, edr.GetBoolean("NBalanceExists"))
                        LoadProperty(_PBalanceExistsProperty, edr.GetBoolean("PBalanceExists"))
                        LoadProperty(_QOHExistsProperty, edr.GetBoolean("QOHExists"))
                        LoadProperty(_HasLotNumbersProperty, edr.GetBoolean("HasLotNumbers"))
                        LoadProperty(_HasSerialNumbersProperty, edr.GetBoolean("HasSerialNumbers"))
                        LoadProperty(_StartingTrackedStatusProperty, SerialTracked OrElse LotTracked)
                        LoadProperty(_PostByMethodProperty, edr.GetEnum(Of InventoryPostByMethod)("InventoryPostByMethodId"))
                        LoadProperty(_CanManufactureOnTheFlyProperty, edr.GetBoolean("CanManufactureOnTheFly"))
                        LoadProperty(_PrintLabelsProperty, edr.GetBoolean("PrintLabels"))
                        LoadProperty(_ReplacementProductIdProperty, edr.GetInteger("ReplacementProductId"))
                        LoadProperty(_ReplacementProductPromptProperty, edr.GetBoolean("ReplacementProductPrompt"))
                        LoadProperty(_AllowPickAndPackProperty, edr.GetBoolean("AllowSalesPick"))
                        LoadProperty(_AllowSalesProperty, edr.GetBoolean("AllowSales"))
                        LoadProperty(_AllowPurchasesProperty, edr.GetBoolean("AllowPurchases"))
                        LoadProperty(_AllowJobsProperty, edr.GetBoolean("AllowJobs"))
                        LoadProperty(_AllowServiceProperty, edr.GetBoolean("AllowService"))
                        LoadProperty(_AllowInventoryProperty, edr.GetBoolean("AllowInventory"))
                        LoadProperty(_StopPurchaseOrdersProperty, edr.GetBoolean("StopPurchaseOrders"))
                        LoadProperty(_StopSaleOrdersProperty, edr.GetBoolean("StopSaleOrders"))
                        LoadProperty(_StockReplenishmentOptionProperty, edr.GetEnum(Of StockReplenishmentOption)("StockReplenishmentOptionId"))
                        LoadProperty(_IsGiftCardProperty, edr.GetBoolean("IsGiftCard"))
                        ' The same IsGiftCard column fills both the live and the original flag.
                        ' GiftCardSettingsValid can then see later edits as changes.
                        LoadProperty(_OriginalIsGiftCardProperty, edr.GetBoolean("IsGiftCard"))
                        LoadProperty(_StructuredProductIdProperty, edr.GetInteger("StructuredProductId"))
                    End Using
                End Using
            End Using
        End Sub


        ''' <summary>
        ''' Seeds defaults for a new product: active, all five transaction types allowed, standard
        ''' replenishment and a markup method that is never enforced. Extended properties load under
        ''' id 0.
        ''' </summary>
        Private Overloads Sub DataPortal_Create()
            ' GetNextId supplies the id, so ValidateUOM and the other rules run against this id
            ' even before anything is stored.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_IsActiveProperty, True)
            LoadProperty(_ExtendedPropertiesProperty, ExtendedPropertyList.GetList("Product", 0))
            LoadProperty(_MinimumMarkupMethodProperty, MinimumInventoryMarkupMethod.NeverEnforce)
            LoadProperty(_AllowSalesProperty, True)
            LoadProperty(_AllowPurchasesProperty, True)
            LoadProperty(_AllowJobsProperty, True)
            LoadProperty(_AllowServiceProperty, True)
            LoadProperty(_AllowInventoryProperty, True)
            LoadProperty(_StockReplenishmentOptionProperty, StockReplenishmentOption.Standard)
            ' MarkNew and CheckRules run after the defaults are loaded, so the initial broken-rule
            ' list reflects them. For example, ValidateUOM reports the blank BaseUOM of 0.
            MyBase.DataPortal_Create()
            MarkNew()
            CheckRules()
        End Sub

#Region "IProductRules"

        ''' <summary>
        ''' These private members implement IProductRules so that shared rule functions typed on the
        ''' interface can read the product without widening its public surface.
        ''' </summary>
        Private ReadOnly Property ICode As String Implements IProductRules.Code
            Get
                Return Code
            End Get
        End Property

        Private ReadOnly Property IId As Integer Implements IProductRules.Id
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property IIsActive As Boolean Implements IProductRules.IsActive
            Get
                Return IsActive
            End Get
        End Property

        Private ReadOnly Property ICostingMethod As InventoryCostingMethod Implements IProductRules.CostingMethod
            Get
                Return CostMethod
            End Get
        End Property

        Private ReadOnly Property IIsDiminishingStock As Boolean Implements IProductRules.IsDiminishingStock
            Get
                Return DiminishingStock
            End Get
        End Property

        Private ReadOnly Property IAllowNegativeStock As Boolean Implements IProductRules.AllowNegativeStock
            Get
                Return AllowNegativeStock
            End Get
        End Property

        ''' <summary>
        ''' Looks the group up in DetailInfoCache by GroupCode on every access. ValidatePostByMethod
        ''' reads its Id through this property.
        ''' </summary>
        Private ReadOnly Property GroupDetails As ProductGroupDetailInfo Implements IProductRules.GroupDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of ProductGroupDetailInfo)(GroupCode)
            End Get
        End Property

        Private ReadOnly Property IAllowTrackingOnStockIn As Boolean Implements IProductRules.AllowTrackingOnStockIn
            Get
                Return AllowTrackingOnStockIn
            End Get
        End Property

        Private ReadOnly Property IAllowTrackingOnStockOut As Boolean Implements IProductRules.AllowTrackingOnStockOut
            Get
                Return AllowTrackingOnStockOut
            End Get
        End Property

        Private ReadOnly Property IIsSerialTracked As Boolean Implements IProductRules.IsSerialTracked
            Get
                Return SerialTracked
            End Get
        End Property

        Private ReadOnly Property IIsLotTracked As Boolean Implements IProductRules.IsLotTracked
            Get
                Return LotTracked
            End Get
        End Property

        Private ReadOnly Property ILastCost As Decimal Implements IProductRules.LastCost
            Get
                Return LastCost
            End Get
        End Property

        Private ReadOnly Property IStandardCost As Decimal Implements IProductRules.StandardCost
            Get
                Return StandardCost
            End Get
        End Property

        Private ReadOnly Property IPostingMethod As InventoryPostByMethod Implements IProductRules.PostingMethod
            Get
                Return PostByMethod
            End Get
        End Property

#End Region

    End Class

End Namespace
