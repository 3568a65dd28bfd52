' Holds the names of database routines in the [ic] schema, and the names of the parameters each
' routine takes, as string constants grouped by routine so that calling code can refer to them by
' symbol instead of repeating literals. Each nested class stands for one routine; most pair a
' ROUTINE_NAME with a PARAMETERS class holding the "@Name" strings for that routine. Identical
' strings such as "@ApplicationKey" are declared again under each routine rather than shared, so
' changing one routine's parameter touches only its own class. The enclosing classes are Partial,
' so members declared in other files merge into the same types at compile time.
Namespace Core.Data.Constants
Partial Public Class IC

    Partial Public Class STORED_PROCS

        Partial Public Class MERGE_PRODUCT_LOCATION

            ''' <summary>
            ''' Parameter names for the product-location merge, declared inside a Partial outer
            ''' class, so any other part of MERGE_PRODUCT_LOCATION merges with this one at compile
            ''' time. A second part must not declare another member named PARAMETERS, because Visual
            ''' Basic rejects duplicate member names across the parts of a partial type.
            ''' </summary>
            Public Class PARAMETERS
                ''' <summary>
                ''' The list here matches MERGE_STRUCTURED_PRODUCT_LOCATION.PARAMETERS entry for
                ''' entry, except that this key and the next one use the Product prefix where that
                ''' class uses StructuredProduct. Keep the two lists in step when a column is added
                ''' to one of them.
                ''' </summary>
                Public Const PRODUCT_LOCATION_ID As String = "@ProductLocationId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const BIN_NO As String = "@BinNo"
                Public Const REORDER_LEVEL As String = "@ReorderLevel"
                Public Const MAXIMUM_LEVEL As String = "@MaximumLevel"
                Public Const DAYS_TO_DELIVER As String = "@DaysToDeliver"
                Public Const ALLOW_SALES As String = "@AllowSales"
                Public Const ALLOW_PURCHASES As String = "@AllowPurchases"
                Public Const ALLOW_JOBS As String = "@AllowJobs"
                Public Const ALLOW_SERVICE As String = "@AllowService"
                Public Const ALLOW_INVENTORY As String = "@AllowInventory"
                Public Const ALTERNATE_PURCHASE_LOCATION_ID As String = "@AlternatePurchaseLocationId"
                Public Const LAST_PURCHASE_COST As String = "@LastPurchaseCost"
            End Class

        End Class

        ''' <summary>
        ''' Names the price merge routine and its parameters, for one price row per call.
        ''' MERGE_PRODUCT_PRICE_MASS below covers the same subject through a single parameter.
        ''' </summary>
        Public Class MERGE_PRODUCT_PRICE
            ''' <summary>
            ''' The value is a two-part T-SQL name with each part in square brackets. A public Const
            ''' is compiled into every caller as a literal, so if this string is edited, assemblies
            ''' that reference it keep the old text until they are rebuilt.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[ic].[mergeProductPrice]"

            ''' <summary>
            ''' This list matches MERGE_STRUCTURED_PRODUCT_PRICE.PARAMETERS except for the first two
            ''' keys, which use the Product prefix in place of StructuredProduct.
            ''' </summary>
            Public Class PARAMETERS
                Public Const PRODUCT_PRICE_ID As String = "@ProductPriceId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const PRICE_SCALE_ID As String = "@PriceScaleId"
                Public Const PRICE As String = "@Price"
                Public Const TAX_CODE_ID As String = "@TaxCodeId"
                ''' <summary>
                ''' Two flags, a costing method id and three percentages are passed together. These
                ''' constants only supply their names; any rule about which values go with which
                ''' flag belongs to the routine, not to this class.
                ''' </summary>
                Public Const USE_MARKUP_PERCENTAGE As String = "@UseMarkupPercentage"
                Public Const USE_MARKUP_RANGE As String = "@UseMarkupRange"
                Public Const MARKUP_COSTING_METHOD_ID As String = "@MarkupCostingMethodId"
                Public Const MARKUP_PERCENTAGE As String = "@MarkupPercentage"
                Public Const MINIMUM_MARKUP_PERCENTAGE As String = "@MinimumMarkupPercentage"
                Public Const MAXIMUM_MARKUP_PERCENTAGE As String = "@MaximumMarkupPercentage"
            End Class

        End Class

        ''' <summary>
        ''' The mass variant carries its input in one parameter instead of the eleven per-field
        ''' names of MERGE_PRODUCT_PRICE. Those two PARAMETERS classes share no entries.
        ''' </summary>
        Public Class MERGE_PRODUCT_PRICE_MASS
            Public Const ROUTINE_NAME As String = "[ic].[mergeProductPriceMass]"

            Public Class PARAMETERS
                ''' <summary>
                ''' The only parameter of this routine, so a caller binds nothing else by name.
                ''' </summary>
                Public Const PRODUCT_PRICES As String = "@ProductPrices"
            End Class

        End Class

        ''' <summary>
        ''' Product structure header routine. Its parameters end with the trio LAST_MODIFIED_ON,
        ''' LAST_MODIFIED_BY and APPLICATION_KEY, which recurs in several other header-style
        ''' routines below.
        ''' </summary>
        Public Class MERGE_PRODUCT_STRUCTURE
            Public Const ROUTINE_NAME As String = "[ic].[mergeProductStructure]"

            Public Class PARAMETERS
                Public Const PRODUCT_STRUCTURE_ID As String = "@ProductStructureId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const IS_ACTIVE As String = "@IsActive"
                ''' <summary>
                ''' The audit pair is listed ON before BY here and in MERGE_STRUCTURE and
                ''' MERGE_STRUCTURE_TYPE, but BY before ON in MERGE_STOCKTAKE and others. Only the
                ''' string values matter for lookup, so the order of declaration has no effect.
                ''' </summary>
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        Public Class MERGE_PRODUCT_STRUCTURE_SEGMENT
            Public Const ROUTINE_NAME As String = "[ic].[mergeProductStructureSegment]"

            Public Class PARAMETERS
                Public Const PRODUCT_STRUCTURE_SEGMENT_ID As String = "@ProductStructureSegmentId"
                Public Const PRODUCT_STRUCTURE_ID As String = "@ProductStructureId"
                Public Const STRUCTURE_TYPE_ID As String = "@StructureTypeId"
                Public Const SEPARATOR As String = "@Separator"
                ''' <summary>
                ''' SORT_ORDER is passed as a plain parameter. These constants impose no ordering of
                ''' their own.
                ''' </summary>
                Public Const SORT_ORDER As String = "@SortOrder"
            End Class

        End Class

        ''' <summary>
        ''' Supplier link routine for a product. Its parameter list matches
        ''' MERGE_STRUCTURED_PRODUCT_SUPPLIER.PARAMETERS except for the two leading keys.
        ''' </summary>
        Public Class MERGE_PRODUCT_SUPPLIER
            Public Const ROUTINE_NAME As String = "[ic].[mergeProductSupplier]"

            Public Class PARAMETERS
                Public Const PRODUCT_SUPPLIER_ID As String = "@ProductSupplierId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const SUPPLIER_ID As String = "@SupplierId"
                Public Const CODE As String = "@Code"
                Public Const NOTES As String = "@Notes"
                Public Const IS_BACK_TO_BACK_SUPPLIER As String = "@IsBackToBackSupplier"
                Public Const SUPPLIER_PRIORITY As String = "@SupplierPriority"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                ''' <summary>
                ''' Quantity and minimum quantity are both tied to the UNIT_OF_MEASURE_ID declared
                ''' just above them, and are sent as separate named parameters.
                ''' </summary>
                Public Const UNIT_OF_MEASURE_QUANTITY As String = "@UnitOfMeasureQuantity"
                Public Const UNIT_OF_MEASURE_MINIMUM_QUANTITY As String = "@UnitOfMeasureMinimumQuantity"
                Public Const DAYS_TO_DELIVER As String = "@DaysToDeliver"
            End Class

        End Class

        ''' <summary>
        ''' Unit-of-measure assignment for a product, with three boolean-style flags. It matches
        ''' MERGE_STRUCTURED_PRODUCT_UNIT_OF_MEASURE apart from the key prefixes.
        ''' </summary>
        Public Class MERGE_PRODUCT_UNIT_OF_MEASURE
            Public Const ROUTINE_NAME As String = "[ic].[mergeProductUnitOfMeasure]"

            Public Class PARAMETERS
                Public Const PRODUCT_UNIT_OF_MEASURE_ID As String = "@ProductUnitOfMeasureId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                Public Const IS_DEFAULT As String = "@IsDefault"
                Public Const CAN_SELL As String = "@CanSell"
                Public Const CAN_PURCHASE As String = "@CanPurchase"
            End Class

        End Class

        Public Class MERGE_SERIAL_NUMBER
            Public Const ROUTINE_NAME As String = "[ic].[mergeSerialNumber]"

            Public Class PARAMETERS
                Public Const SERIAL_NUMBERS As String = "@SerialNumbers"
                Public Const IS_POSTED As String = "@IsPosted"
                ''' <summary>
                ''' UPDATE_TRACKING is a separate parameter from IS_POSTED, so a caller sets the two
                ''' independently.
                ''' </summary>
                Public Const UPDATE_TRACKING As String = "@UpdateTracking"
                Public Const CUSTOMER_ID As String = "@CustomerId"
                Public Const SUPPLIER_ID As String = "@SupplierId"
                Public Const UNIT_COST As String = "@UnitCost"
                Public Const TRANSACTION_DATE As String = "@TransactionDate"
                Public Const TRANSACTION_NUMBER As String = "@TransactionNumber"
                Public Const TRANSACTION_TYPE As String = "@TransactionType"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Stocktake header routine. Besides its own fields it takes the selection inputs (product,
        ''' group, sort code, location, costing method and include flags) under names that differ
        ''' from STOCKTAKE_WIZARD's.
        ''' </summary>
        Public Class MERGE_STOCKTAKE
            Public Const ROUTINE_NAME As String = "[ic].[mergeStocktake]"

            Public Class PARAMETERS
                Public Const STOCKTAKE_ID As String = "@StocktakeId"
                Public Const STOCKTAKE_NUMBER As String = "@StocktakeNumber"
                Public Const DESCRIPTION As String = "@Description"
                Public Const USER_ID As String = "@UserId"
                Public Const IS_POSTED As String = "@IsPosted"
                Public Const TRANSACTION_DATE As String = "@TransactionDate"
                Public Const COUNTED_ON As String = "@CountedOn"
                Public Const START_BATCH_NO As String = "@StartBatchNo"
                Public Const PRODUCT As String = "@Product"
                Public Const PRODUCT_GROUP As String = "@ProductGroup"
                Public Const SORT_CODE As String = "@SortCode"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const COSTING_METHOD As String = "@CostingMethod"
                Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                Public Const INCLUDE_LOT As String = "@IncludeLot"
                Public Const INCLUDE_SERIAL As String = "@IncludeSerial"
                Public Const BATCH_NO As String = "@BatchNo"
                Public Const SEQUENCE_NO As String = "@SequenceNo"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Stocktake line routine. Each line links to its header through STOCKTAKE_ID and carries
        ''' its own LOCATION_ID and PRODUCT_ID.
        ''' </summary>
        Public Class MERGE_STOCKTAKE_LINE
            Public Const ROUTINE_NAME As String = "[ic].[mergeStocktakeLine]"

            Public Class PARAMETERS
                Public Const STOCKTAKE_LINE_ID As String = "@StocktakeLineId"
                Public Const STOCKTAKE_ID As String = "@StocktakeId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const LINE_NO As String = "@LineNo"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const QUANTITY As String = "@Quantity"
                ''' <summary>
                ''' QUANTITY, QUANTITY_ON_HAND and VALUE_ON_HAND are three separate parameters, as
                ''' are UNIT_COST and ORIGINAL_UNIT_COST below, so each value is bound under its own
                ''' name.
                ''' </summary>
                Public Const QUANTITY_ON_HAND As String = "@QuantityOnHand"
                Public Const VALUE_ON_HAND As String = "@ValueOnHand"
                Public Const UNIT_COST As String = "@UnitCost"
                Public Const ORIGINAL_UNIT_COST As String = "@OriginalUnitCost"
                Public Const NOTES As String = "@Notes"
                Public Const IS_COUNTED As String = "@IsCounted"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Structure routine. It shares CODE, DESCRIPTION and IS_ACTIVE with MERGE_STRUCTURE_TYPE
        ''' and adds EXTENDED_DESCRIPTION and a type reference.
        ''' </summary>
        Public Class MERGE_STRUCTURE
            Public Const ROUTINE_NAME As String = "[ic].[mergeStructure]"

            Public Class PARAMETERS
                Public Const STRUCTURE_ID As String = "@StructureId"
                Public Const STRUCTURE_TYPE_ID As String = "@StructureTypeId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const EXTENDED_DESCRIPTION As String = "@ExtendedDescription"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Structured product routine, with the longest parameter list in this class. Many names
        ''' repeat product-level settings also seen in the location, price and wizard routines, but
        ''' each is declared here on its own.
        ''' </summary>
        Public Class MERGE_STRUCTURED_PRODUCT
            Public Const ROUTINE_NAME As String = "[ic].[mergeStructuredProduct]"

            Public Class PARAMETERS
                Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const EXTENDED_DESCRIPTION As String = "@ExtendedDescription"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const SORT_CODE_ID As String = "@SortCodeId"
                Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
                Public Const COSTING_METHOD As String = "@CostingMethod"
                Public Const INVENTORY_POST_BY_METHOD_ID As String = "@InventoryPostByMethodId"
                Public Const IS_DIMINISHING_STOCK As String = "@IsDiminishingStock"
                Public Const IS_SERIAL_TRACKED As String = "@IsSerialTracked"
                Public Const ALLOW_DUPLICATE_SERIAL_NO As String = "@AllowDuplicateSerialNo"
                Public Const IS_LOT_TRACKED As String = "@IsLotTracked"
                ''' <summary>
                ''' The name is kept exactly as the routine declares it, abbreviation included,
                ''' since the string must match character for character apart from case.
                ''' </summary>
                Public Const IS_LOT_USE_BY_DATE_REQD As String = "@IsLotUseByDateReqd"
                Public Const ALLOW_TRACKING_ON_STOCK_IN As String = "@AllowTrackingOnStockIn"
                Public Const ALLOW_TRACKING_ON_STOCK_OUT As String = "@AllowTrackingOnStockOut"
                Public Const MASS_VALUE As String = "@MassValue"
                Public Const MASS_UNIT_ID As String = "@MassUnitId"
                Public Const VOLUME_VALUE As String = "@VolumeValue"
                Public Const VOLUME_UNIT_ID As String = "@VolumeUnitId"
                Public Const REMARKS As String = "@Remarks"
                Public Const LAST_COST As String = "@LastCost"
                Public Const STANDARD_COST As String = "@StandardCost"
                Public Const SALES_TAX_CODE_ID As String = "@SalesTaxCodeId"
                Public Const PURCHASES_TAX_CODE_ID As String = "@PurchasesTaxCodeId"
                Public Const ALLOW_NEGATIVE_STOCK As String = "@AllowNegativeStock"
                Public Const WEBSITE As String = "@Website"
                Public Const DOCUMENT_FOLDER As String = "@DocumentFolder"
                Public Const SALES_NOTES As String = "@SalesNotes"
                Public Const PRODUCT_STRUCTURE_ID As String = "@ProductStructureId"
                Public Const PHOTO As String = "@Photo"
                Public Const BACK_TO_BACK_ORDERING_METHOD_ID As String = "@BackToBackOrderingMethodId"
                Public Const ALLOW_UNIT_COST_EDIT As String = "@AllowUnitCostEdit"
                Public Const MINIMUM_MARKUP As String = "@MinimumMarkup"
                Public Const MINIMUM_INVENTORY_MARKUP_METHOD_ID As String = "@MinimumInventoryMarkupMethodId"
                Public Const PRINT_LABELS As String = "@PrintLabels"
                Public Const ALLOW_SALES_PICK As String = "@AllowSalesPick"
                ''' <summary>
                ''' The five Allow flags here reappear, with identical strings, in both location
                ''' merge routines and in MERGE_PRODUCT_LOCATION_WIZARD.
                ''' </summary>
                Public Const ALLOW_SALES As String = "@AllowSales"
                Public Const ALLOW_PURCHASES As String = "@AllowPurchases"
                Public Const ALLOW_JOBS As String = "@AllowJobs"
                Public Const ALLOW_SERVICE As String = "@AllowService"
                Public Const ALLOW_INVENTORY As String = "@AllowInventory"
                Public Const STOCK_REPLENISHMENT_OPTION_ID As String = "@StockReplenishmentOptionId"
                Public Const STOP_SALES_ORDERS As String = "@StopSalesOrders"
                Public Const STOP_PURCHASE_ORDERS As String = "@StopPurchaseOrders"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Location routine for structured products. Apart from the first two keys, its parameters
        ''' match MERGE_PRODUCT_LOCATION.PARAMETERS, and it has no audit or application key
        ''' parameters.
        ''' </summary>
        Public Class MERGE_STRUCTURED_PRODUCT_LOCATION
            Public Const ROUTINE_NAME As String = "[ic].[mergeStructuredProductLocation]"

            Public Class PARAMETERS
                Public Const STRUCTURED_PRODUCT_LOCATION_ID As String = "@StructuredProductLocationId"
                Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const BIN_NO As String = "@BinNo"
                Public Const REORDER_LEVEL As String = "@ReorderLevel"
                Public Const MAXIMUM_LEVEL As String = "@MaximumLevel"
                Public Const DAYS_TO_DELIVER As String = "@DaysToDeliver"
                Public Const ALLOW_SALES As String = "@AllowSales"
                Public Const ALLOW_PURCHASES As String = "@AllowPurchases"
                Public Const ALLOW_JOBS As String = "@AllowJobs"
                Public Const ALLOW_SERVICE As String = "@AllowService"
                Public Const ALLOW_INVENTORY As String = "@AllowInventory"
                Public Const ALTERNATE_PURCHASE_LOCATION_ID As String = "@AlternatePurchaseLocationId"
                Public Const LAST_PURCHASE_COST As String = "@LastPurchaseCost"
            End Class

        End Class

        ''' <summary>
        ''' Price routine for structured products. Apart from the first two keys, its parameters
        ''' match MERGE_PRODUCT_PRICE.PARAMETERS.
        ''' </summary>
        Public Class MERGE_STRUCTURED_PRODUCT_PRICE
            Public Const ROUTINE_NAME As String = "[ic].[mergeStructuredProductPrice]"

            Public Class PARAMETERS
                Public Const STRUCTURED_PRODUCT_PRICE_ID As String = "@StructuredProductPriceId"
                Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
                Public Const PRICE_SCALE_ID As String = "@PriceScaleId"
                Public Const PRICE As String = "@Price"
                Public Const TAX_CODE_ID As String = "@TaxCodeId"
                Public Const USE_MARKUP_PERCENTAGE As String = "@UseMarkupPercentage"
                Public Const USE_MARKUP_RANGE As String = "@UseMarkupRange"
                Public Const MARKUP_COSTING_METHOD_ID As String = "@MarkupCostingMethodId"
                Public Const MARKUP_PERCENTAGE As String = "@MarkupPercentage"
                Public Const MINIMUM_MARKUP_PERCENTAGE As String = "@MinimumMarkupPercentage"
                Public Const MAXIMUM_MARKUP_PERCENTAGE As String = "@MaximumMarkupPercentage"
            End Class

        End Class

        ''' <summary>
        ''' Supplier routine for structured products. Apart from the first two keys, its parameters
        ''' match MERGE_PRODUCT_SUPPLIER.PARAMETERS.
        ''' </summary>
        Public Class MERGE_STRUCTURED_PRODUCT_SUPPLIER
            Public Const ROUTINE_NAME As String = "[ic].[mergeStructuredProductSupplier]"

            Public Class PARAMETERS
                Public Const STRUCTURED_PRODUCT_SUPPLIER_ID As String = "@StructuredProductSupplierId"
                Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
                Public Const SUPPLIER_ID As String = "@SupplierId"
                Public Const CODE As String = "@Code"
                Public Const NOTES As String = "@Notes"
                Public Const IS_BACK_TO_BACK_SUPPLIER As String = "@IsBackToBackSupplier"
                Public Const SUPPLIER_PRIORITY As String = "@SupplierPriority"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_QUANTITY As String = "@UnitOfMeasureQuantity"
                Public Const UNIT_OF_MEASURE_MINIMUM_QUANTITY As String = "@UnitOfMeasureMinimumQuantity"
                Public Const DAYS_TO_DELIVER As String = "@DaysToDeliver"
            End Class

        End Class

        ''' <summary>
        ''' Unit-of-measure routine for structured products. Apart from the first two keys, its
        ''' parameters match MERGE_PRODUCT_UNIT_OF_MEASURE.PARAMETERS.
        ''' </summary>
        Public Class MERGE_STRUCTURED_PRODUCT_UNIT_OF_MEASURE
            Public Const ROUTINE_NAME As String = "[ic].[mergeStructuredProductUnitOfMeasure]"

            Public Class PARAMETERS
                Public Const STRUCTURED_PRODUCT_UNIT_OF_MEASURE_ID As String = "@StructuredProductUnitOfMeasureId"
                Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                Public Const IS_DEFAULT As String = "@IsDefault"
                Public Const CAN_SELL As String = "@CanSell"
                Public Const CAN_PURCHASE As String = "@CanPurchase"
            End Class

        End Class

        Public Class MERGE_STRUCTURE_TYPE
            Public Const ROUTINE_NAME As String = "[ic].[mergeStructureType]"

            Public Class PARAMETERS
                Public Const STRUCTURE_TYPE_ID As String = "@StructureTypeId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const IS_ACTIVE As String = "@IsActive"
                ''' <summary>
                ''' MASK is passed as an ordinary parameter; nothing in this class interprets it.
                ''' </summary>
                Public Const MASK As String = "@Mask"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        Public Class MERGE_TRANSFER
            Public Const ROUTINE_NAME As String = "[ic].[mergeTransfer]"

            Public Class PARAMETERS
                Public Const TRANSFER_ID As String = "@TransferId"
                Public Const TRANSFER_NUMBER As String = "@TransferNumber"
                Public Const DESCRIPTION As String = "@Description"
                Public Const TRANSACTION_DATE As String = "@TransactionDate"
                Public Const USER_ID As String = "@UserId"
                Public Const IS_POSTED As String = "@IsPosted"
                ''' <summary>
                ''' The calculation method id and the landed cost amount are separate parameters.
                ''' </summary>
                Public Const LANDED_COST_CALCULATION_METHOD_ID As String = "@LandedCostCalculationMethodId"
                Public Const LANDED_COST As String = "@LandedCost"
                Public Const BATCH_NO As String = "@BatchNo"
                Public Const SEQUENCE_NO As String = "@SequenceNo"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Transfer line routine. It links to its header by TRANSFER_ID and also takes job, cost,
        ''' stage and service request references.
        ''' </summary>
        Public Class MERGE_TRANSFER_LINE
            Public Const ROUTINE_NAME As String = "[ic].[mergeTransferLine]"

            Public Class PARAMETERS
                Public Const TRANSFER_LINE_ID As String = "@TransferLineId"
                Public Const TRANSFER_ID As String = "@TransferId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const TRANSFER_TYPE_ID As String = "@TransferTypeId"
                Public Const FROM_LOCATION As String = "@FromLocation"
                Public Const TO_LOCATION As String = "@ToLocation"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                ''' <summary>
                ''' The unit factor travels beside UNIT_OF_MEASURE_ID and QUANTITY, so the routine
                ''' receives both the unit and its factor rather than a converted quantity.
                ''' </summary>
                Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
                Public Const QUANTITY As String = "@Quantity"
                Public Const COST As String = "@Cost"
                Public Const LANDED_COST As String = "@LandedCost"
                ''' <summary>
                ''' LANDED_COST, LANDED_CHARGE and CHARGE below are three different parameter
                ''' strings.
                ''' </summary>
                Public Const LANDED_CHARGE As String = "@LandedCharge"
                Public Const NOTES As String = "@Notes"
                Public Const LINE_NO As String = "@LineNo"
                Public Const JOB_ID As String = "@JobId"
                Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
                Public Const COST_CENTRE_ID As String = "@CostCentreId"
                Public Const STAGE_ID As String = "@StageId"
                Public Const CHARGE As String = "@Charge"
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Unit of measure routine. BASE_UNIT_OF_MEASURE_ID refers to another unit by id, and
        ''' NUMBER_OF_UNITS is passed alongside it.
        ''' </summary>
        Public Class MERGE_UNIT_OF_MEASURE
            Public Const ROUTINE_NAME As String = "[ic].[mergeUnitOfMeasure]"

            Public Class PARAMETERS
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const NUMBER_OF_UNITS As String = "@NumberOfUnits"
                Public Const BASE_UNIT_OF_MEASURE_ID As String = "@BaseUnitOfMeasureId"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Read routine with two inputs, a product and a unit of measure. It takes no application
        ''' key, unlike most of the write routines here.
        ''' </summary>
        Public Class GET_PRODUCT_LOCATION_DETAIL_INFO
            Public Const ROUTINE_NAME As String = "[ic].[getProductLocationDetailInfo]"

            Public Class PARAMETERS
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
            End Class

        End Class

        ''' <summary>
        ''' Mass update routine driven by group, sort code, tax codes and costing method. It takes a
        ''' source and a target price scale as two separate parameters.
        ''' </summary>
        Public Class PRODUCT_MASS_UPDATE_WIZARD
            Public Const ROUTINE_NAME As String = "[ic].[ProductMassUpdateWizard]"

            Public Class PARAMETERS
                Public Const GROUP_ID As String = "@GroupId"
                Public Const SORT_CODE_ID As String = "@SortCodeId"
                Public Const SALES_TAX_CODE_ID As String = "@SalesTaxCodeId"
                Public Const PURCHASES_TAX_CODE_ID As String = "@PurchasesTaxCodeId"
                Public Const COSTING_METHOD_ID As String = "@CostingMethodId"
                ''' <summary>
                ''' Target is declared before source, but binding is by name, so declaration order
                ''' does not change which value each parameter receives.
                ''' </summary>
                Public Const PRICE_SCALE_TARGET_ID As String = "@PriceScaleTargetId"
                Public Const PRICE_SCALE_SOURCE_ID As String = "@PriceScaleSourceId"
            End Class

        End Class

        Public Class QUICK_SEARCH_PRODUCT
            Public Const ROUTINE_NAME As String = "[ic].[quickSearchProduct]"

            Public Class PARAMETERS
                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
            End Class

        End Class

        ''' <summary>
        ''' Tracking reduction routine. It takes two flags for serial and lot handling alongside
        ''' product, location and quantity.
        ''' </summary>
        Public Class REDUCE_STOCK_IN_TRACKING
            Public Const ROUTINE_NAME As String = "[ic].[reduceStockInTracking]"

            Public Class PARAMETERS
                Public Const IS_SERIAL As String = "@IsSerial"
                Public Const IS_LOT As String = "@IsLot"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const QUANTITY As String = "@Quantity"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Wizard routine whose filter names end in Id, unlike the corresponding MERGE_STOCKTAKE
        ''' parameters. LOCATION_ID is last here but binds by name like the rest.
        ''' </summary>
        Public Class STOCKTAKE_WIZARD
            Public Const ROUTINE_NAME As String = "[ic].[StocktakeWizard]"

            Public Class PARAMETERS
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const GROUP_ID As String = "@GroupId"
                Public Const SORT_CODE_ID As String = "@SortCodeId"
                Public Const COSTING_METHOD_ID As String = "@CostingMethodId"
                Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                Public Const INCLUDE_LOT As String = "@IncludeLot"
                Public Const INCLUDE_SERIAL As String = "@IncludeSerial"
                Public Const LOCATION_ID As String = "@LocationId"
            End Class

        End Class

        ''' <summary>
        ''' Read-side location wizard. It shares PRODUCT_ID, GROUP_ID, SORT_CODE_ID,
        ''' INCLUDE_INACTIVE and LOCATION_ID with STOCKTAKE_WIZARD and adds INCLUDE_NON_DIMINISHING.
        ''' </summary>
        Public Class PRODUCT_LOCATION_WIZARD
            Public Const ROUTINE_NAME As String = "[ic].[ProductLocationWizard]"

            Public Class PARAMETERS
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const GROUP_ID As String = "@GroupId"
                Public Const SORT_CODE_ID As String = "@SortCodeId"
                Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                Public Const INCLUDE_NON_DIMINISHING As String = "@IncludeNonDiminishing"
                Public Const LOCATION_ID As String = "@LocationId"
            End Class

        End Class

        ''' <summary>
        ''' Write-side location wizard. It has every location setting from MERGE_PRODUCT_LOCATION
        ''' except the two single-row keys, and adds a product list, a source location and the audit
        ''' and application key pair.
        ''' </summary>
        Public Class MERGE_PRODUCT_LOCATION_WIZARD
            Public Const ROUTINE_NAME As String = "[ic].[mergeProductLocationWizard]"

            Public Class PARAMETERS
                Public Const PRODUCT_IDS As String = "@ProductIds"
                ''' <summary>
                ''' A source location is declared beside the target LOCATION_ID, so a caller passes
                ''' both locations in one call.
                ''' </summary>
                Public Const SOURCE_LOCATION_ID As String = "@SourceLocationId"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const BIN_NO As String = "@BinNo"
                Public Const REORDER_LEVEL As String = "@ReorderLevel"
                Public Const MAXIMUM_LEVEL As String = "@MaximumLevel"
                Public Const DAYS_TO_DELIVER As String = "@DaysToDeliver"
                Public Const ALLOW_SALES As String = "@AllowSales"
                Public Const ALLOW_PURCHASES As String = "@AllowPurchases"
                Public Const ALLOW_JOBS As String = "@AllowJobs"
                Public Const ALLOW_SERVICE As String = "@AllowService"
                Public Const ALLOW_INVENTORY As String = "@AllowInventory"
                Public Const ALTERNATE_PURCHASE_LOCATION_ID As String = "@AlternatePurchaseLocationId"
                Public Const LAST_PURCHASE_COST As String = "@LastPurchaseCost"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Cleanup routine keyed by a product and a stocktake line. Its two names match the strings
        ''' declared under MERGE_STOCKTAKE_LINE.
        ''' </summary>
        Public Class TRACKING_CLEANUP_AFTER_STOCKTAKE
            Public Const ROUTINE_NAME As String = "[ic].[trackingCleanupAfterStocktake]"

            Public Class PARAMETERS
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const STOCKTAKE_LINE_ID As String = "@StocktakeLineId"
            End Class

        End Class

        ''' <summary>
        ''' Tracking search routine. It has a use-by date and a stock-in flag besides product,
        ''' location and free-text criteria.
        ''' </summary>
        Public Class TRACKING_SEARCH
            Public Const ROUTINE_NAME As String = "[ic].[TrackingSearch]"

            Public Class PARAMETERS
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const USE_BY_DATE As String = "@UseByDate"
                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
                Public Const IS_STOCK_IN As String = "@IsStockIn"
            End Class

        End Class

        ''' <summary>
        ''' Search variant that takes a source transaction type and a source line id instead of
        ''' product and location.
        ''' </summary>
        Public Class TRACKING_SEARCH_FROM_SOURCE_DOCUMENT
            Public Const ROUTINE_NAME As String = "[ic].[TrackingSearchFromSourceDocument]"

            Public Class PARAMETERS
                Public Const SOURCE_TRANSACTION_TYPE_ID As String = "@SourceTransactionTypeId"
                Public Const SOURCE_TRANSACTION_LINE_ID As String = "@SourceTransactionLineId"
            End Class

        End Class

        ''' <summary>
        ''' Cost tracking update routine. It takes a posting id with date, product, location,
        ''' quantity and value.
        ''' </summary>
        Public Class UPDATE_COST_TRACKING
            Public Const ROUTINE_NAME As String = "[ic].[updateCostTracking]"

            Public Class PARAMETERS
                Public Const POST_IC_ID As String = "@PostICId"
                Public Const TRANSACTION_DATE As String = "@TransactionDate"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const QUANTITY As String = "@Quantity"
                Public Const VALUE As String = "@Value"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Last cost update routine, which takes product, location, transaction date and cost.
        ''' </summary>
        Public Class UPDATE_LAST_COST
            Public Const ROUTINE_NAME As String = "[ic].[updateLastCost]"

            Public Class PARAMETERS
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const LAST_COST As String = "@LastCost"
                Public Const TRANSACTION_DATE As String = "@TransactionDate"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Last manufacture cost routine, which takes a transaction type id and an assembly id
        ''' instead of a product id.
        ''' </summary>
        Public Class UPDATE_LAST_MANUFACTURE_COST
            Public Const ROUTINE_NAME As String = "[ic].[updateLastManufactureCost]"

            Public Class PARAMETERS
                Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                Public Const ASSEMBLY_ID As String = "@AssemblyId"
                Public Const LAST_MANUFACTURE_COST As String = "@LastManufactureCost"
                Public Const QUANTITY As String = "@Quantity"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        Partial Public Class UPDATE_PRODUCT_BALANCE
            ''' <summary>
            ''' UPDATE_PRODUCT_BALANCE is Partial, and this part adds only the routine name. Any
            ''' PARAMETERS for it would come from another part of the same class, and that part must
            ''' not declare a second ROUTINE_NAME.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[ic].[updateProductBalance]"
        End Class

    End Class

End Class
End Namespace
