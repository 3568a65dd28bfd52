' Declares compile-time string constants that name inventory database views and their columns,
' reached as IC.VIEWS.<view>.VIEW_NAME and IC.VIEWS.<view>.FIELDS.<column>, so callers can build
' queries or read result columns without typing literal strings. Each view class pairs a
' schema-qualified, square-bracket-quoted view name with a nested FIELDS class of bare column
' names. Nothing here runs. The only shared state is the set of string values, and each must match
' the database object character for character. Because these are Const members, their values are
' compiled into every caller, so changing one means rebuilding every project that uses it.
Namespace Core.Data.Constants

    Partial Public Class IC

        Partial Public Class VIEWS

            Partial Public Class DEFAULTS_EXPANDED

                ''' <summary>
                ''' DEFAULTS_EXPANDED has only this FIELDS class in this declaration and no
                ''' VIEW_NAME constant beside it. A caller gets column names from here but has no
                ''' view name in this class to pair them with.
                ''' </summary>
                Public Class FIELDS
                    ''' <summary>
                    ''' Each value is the exact, unquoted column name to match against a result
                    ''' column. When the view is queried, the constant's value is the only link to
                    ''' the database, so renaming the constant is harmless but editing the string is
                    ''' not.
                    ''' </summary>
                    Public Const POST_BY_METHOD As String = "PostByMethod"
                    Public Const PROJECT_LEVEL As String = "ProjectLevel"
                    Public Const FORCE_PROJECT As String = "ForceProject"
                    Public Const SHOW_AUTO_POSTING_SCREEN As String = "ShowAutoPostingScreen"
                    ''' <summary>
                    ''' This differs from SHOW_AUTO_POSTING_SCREEN only by the trailing "Mf". They
                    ''' are two separate columns, so choosing the wrong constant reads the other
                    ''' setting without any error.
                    ''' </summary>
                    Public Const SHOW_AUTO_POSTING_SCREEN_MF As String = "ShowAutoPostingScreenMf"
                    Public Const SALES_PRICE_PRECISION As String = "SalesPricePrecision"
                    Public Const PRICE_SCALES As String = "PriceScales"
                    ''' <summary>
                    ''' "VolumeUnit" and "MassUnit" are different strings from the "VolumeUnitId"
                    ''' and "MassUnitId" columns in the product view classes below. The two sets are
                    ''' not interchangeable even though the names are alike.
                    ''' </summary>
                    Public Const VOLUME_UNIT As String = "VolumeUnit"
                    Public Const MASS_UNIT As String = "MassUnit"
                    Public Const USE_WORK_ORDERS As String = "UseWorkOrders"
                    Public Const MANUFACTURE_LOCATION As String = "ManufactureLocation"
                    Public Const QUALITY_ASSURANCE_LOCATION As String = "QualityAssuranceLocation"
                    Public Const COMPONENT_QUANTITY_PRECISION As String = "ComponentQuantityPrecision"
                    Public Const RETRIEVE_DATE As String = "RetrieveDate"
                    ''' <summary>
                    ''' These boolean-style settings are read from a column by name. A misspelt
                    ''' value would fail or return nothing at run time, because the compiler cannot
                    ''' check the string against the view.
                    ''' </summary>
                    Public Const SHOW_INACTIVE_PRODUCTS_ON_TRANSACTION As String = "ShowInactiveProductsOnTransaction"
                    Public Const WARN_ON_NEGATIVE_STOCK_MOVEMENT As String = "WarnOnNegativeStockMovement"
                    Public Const WARN_ON_NEGATIVE_SALES_ORDERS As String = "WarnOnNegativeSalesOrders"
                    ''' <summary>
                    ''' The location setting is held under its own column name. The analytic and
                    ''' location view classes below refer to locations through separate code,
                    ''' description and id columns instead.
                    ''' </summary>
                    Public Const DEFAULT_COSTING_LOCATION As String = "DefaultCostingLocation"
                    Public Const SHOW_PRODUCT_PICTURE_ON_TRANSACTIONS As String = "ShowProductPictureOnTransactions"
                    Public Const USE_PRODUCT_SEARCH As String = "UseProductSearch"
                End Class

            End Class

            ''' <summary>
            ''' Names an analytic view that puts product and location columns in one row, with
            ''' quantity and value figures beside them.
            ''' </summary>
            Public Class INVENTORY_QUANTITY_AND_VALUE_ANALYTIC
                ''' <summary>
                ''' The value is already quoted with square brackets around both the schema and the
                ''' view, as T-SQL expects, so it can be placed directly after FROM. Wrapping it in
                ''' brackets again would name a different object.
                ''' </summary>
                Public Const VIEW_NAME As String = "[ic].[InventoryQuantityAndValueAnalytic]"

                ''' <summary>
                ''' Each view class nests its own FIELDS class, so CODE, DESCRIPTION and similar
                ''' names never clash between views. Callers always qualify a column through the
                ''' view it belongs to.
                ''' </summary>
                Public Class FIELDS
                    ''' <summary>
                    ''' "QuantityOnHand" and "ValueOnHand" also appear, as identical strings, in
                    ''' PRODUCT_EXPORT.FIELDS. Either constant therefore reads the same column name
                    ''' in result sets from both views.
                    ''' </summary>
                    Public Const QUANTITY_ON_HAND As String = "QuantityOnHand"
                    Public Const VALUE_ON_HAND As String = "ValueOnHand"
                    ''' <summary>
                    ''' The unprefixed CODE, DESCRIPTION and IS_ACTIVE belong to the product side of
                    ''' the row. The location side uses the LOCATION_ prefix, because a single
                    ''' result set cannot hold two columns with the same name.
                    ''' </summary>
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const IS_DIMINISHING_STOCK As String = "IsDiminishingStock"
                    Public Const ALLOW_NEGATIVE_STOCK As String = "AllowNegativeStock"
                    Public Const IS_SERIAL_TRACKED As String = "IsSerialTracked"
                    Public Const IS_LOT_TRACKED As String = "IsLotTracked"
                    Public Const LAST_COST As String = "LastCost"
                    ''' <summary>
                    ''' Example: to show "LocationCode / LocationDescription" for a row, read these
                    ''' two prefixed constants, not CODE and DESCRIPTION, which return the product's
                    ''' values.
                    ''' </summary>
                    Public Const LOCATION_CODE As String = "LocationCode"
                    Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                    Public Const LOCATION_IS_ACTIVE As String = "LocationIsActive"
                    ''' <summary>
                    ''' Id columns sit beside the code columns, so a row can be matched to a product
                    ''' or a location by id rather than by its text code.
                    ''' </summary>
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const LOCATION_ID As String = "LocationId"
                End Class

            End Class

            ''' <summary>
            ''' Names an analytic view of sales lines, with each line's date, customer, product,
            ''' tax, project, location and sales rep columns next to its quantities and amounts.
            ''' </summary>
            Public Class INVENTORY_SALES_ANALYTIC
                Public Const VIEW_NAME As String = "[ic].[InventorySalesAnalytic]"

                Public Class FIELDS
                    ''' <summary>
                    ''' The view has no id columns at all, only codes, names and descriptions. Rows
                    ''' can be grouped or filtered by those text columns, but not joined back to the
                    ''' source tables by id.
                    ''' </summary>
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const PRODUCT_CODE As String = "ProductCode"
                    Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                    Public Const PRODUCT_GROUP_CODE As String = "ProductGroupCode"
                    Public Const PRODUCT_GROUP_DESCRIPTION As String = "ProductGroupDescription"
                    Public Const CUSTOMER_CODE As String = "CustomerCode"
                    Public Const CUSTOMER_NAME As String = "CustomerName"
                    Public Const TAX_CODE As String = "TaxCode"
                    Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
                    Public Const SORT_CODE As String = "SortCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    ''' <summary>
                    ''' The bare "Description" column is separate from "ProductDescription" and the
                    ''' other *Description columns in this view. Use the prefixed constant when you
                    ''' want the description of a particular related record.
                    ''' </summary>
                    Public Const DESCRIPTION As String = "Description"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_NAME As String = "ProjectName"
                    Public Const LOCATION_CODE As String = "LocationCode"
                    Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    Public Const SALES_REP_CODE As String = "SalesRepCode"
                    Public Const SALES_REP_NAME As String = "SalesRepName"
                    ''' <summary>
                    ''' Quantity, UnitCharge, Charge, ChargeInclDiscount, Discount and Total are six
                    ''' distinct amount columns. Nothing here derives one from another; each is read
                    ''' as the view delivers it.
                    ''' </summary>
                    Public Const QUANTITY As String = "Quantity"
                    Public Const UNIT_CHARGE As String = "UnitCharge"
                    Public Const CHARGE As String = "Charge"
                    Public Const CHARGE_INCL_DISCOUNT As String = "ChargeInclDiscount"
                    Public Const DISCOUNT As String = "Discount"
                    Public Const TOTAL As String = "Total"
                    ''' <summary>
                    ''' The customer's industry and territory each come as a code and description
                    ''' pair, like every other grouping dimension in this view.
                    ''' </summary>
                    Public Const CUSTOMER_INDUSTRY_CODE As String = "CustomerIndustryCode"
                    Public Const CUSTOMER_INDUSTRY_DESCRIPTION As String = "CustomerIndustryDescription"
                    Public Const CUSTOMER_TERRITORY_CODE As String = "CustomerTerritoryCode"
                    Public Const CUSTOMER_TERRITORY_DESCRIPTION As String = "CustomerTerritoryDescription"
                End Class

            End Class

            ''' <summary>
            ''' Names the detailed product view. For most related records it carries both the
            ''' foreign-key id and the resolved text, for example SalesTaxCodeId together with
            ''' SalesTaxCode, SalesTaxRate and SalesTaxDescription.
            ''' </summary>
            Public Class PRODUCT_EXPANDED
                Public Const VIEW_NAME As String = "[ic].[ProductExpanded]"

                Public Class FIELDS
                    ''' <summary>
                    ''' The key column is "ProductId". STRUCTURED_PRODUCT_EXPANDED below is keyed by
                    ''' "StructuredProductId" instead, so code shared between the two views cannot
                    ''' use one key constant for both.
                    ''' </summary>
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const COSTING_METHOD_ID As String = "CostingMethodId"
                    Public Const IS_SERIAL_TRACKED As String = "IsSerialTracked"
                    Public Const ALLOW_DUPLICATE_SERIAL_NO As String = "AllowDuplicateSerialNo"
                    Public Const IS_LOT_TRACKED As String = "IsLotTracked"
                    Public Const IS_LOT_USE_BY_DATE_REQD As String = "IsLotUseByDateReqd"
                    Public Const REMARKS As String = "Remarks"
                    Public Const ALLOW_NEGATIVE_STOCK As String = "AllowNegativeStock"
                    Public Const IS_DIMINISHING_STOCK As String = "IsDiminishingStock"
                    Public Const PHOTO As String = "Photo"
                    Public Const WEBSITE As String = "Website"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const NOTES As String = "Notes"
                    Public Const SALES_NOTES As String = "SalesNotes"
                    Public Const LAST_COST As String = "LastCost"
                    ''' <summary>
                    ''' The id columns (tax codes, sort code, group, mass and volume units) hold
                    ''' keys. The text columns further down hold what those keys resolve to, so
                    ''' filtering by id and showing by code use different constants.
                    ''' </summary>
                    Public Const SALES_TAX_CODE_ID As String = "SalesTaxCodeId"
                    Public Const PURCHASES_TAX_CODE_ID As String = "PurchasesTaxCodeId"
                    Public Const STANDARD_COST As String = "StandardCost"
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    Public Const PRODUCT_GROUP_ID As String = "ProductGroupId"
                    Public Const MASS_UNIT_ID As String = "MassUnitId"
                    Public Const MASS_VALUE As String = "MassValue"
                    Public Const VOLUME_UNIT_ID As String = "VolumeUnitId"
                    Public Const VOLUME_VALUE As String = "VolumeValue"
                    ''' <summary>
                    ''' CreatedBy, CreatedOn, LastModifiedBy and LastModifiedOn are the audit
                    ''' columns. The same four strings appear in STRUCTURED_PRODUCT_EXPANDED and
                    ''' PRODUCT_IMPORT.
                    ''' </summary>
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const ALLOW_TRACKING_ON_STOCK_IN As String = "AllowTrackingOnStockIn"
                    Public Const ALLOW_TRACKING_ON_STOCK_OUT As String = "AllowTrackingOnStockOut"
                    ''' <summary>
                    ''' This view names the product group columns "GroupCode" and
                    ''' "GroupDescription". PRODUCT_EXPORT and the other views use
                    ''' "ProductGroupCode" and "ProductGroupDescription" for the same kind of data.
                    ''' </summary>
                    Public Const GROUP_CODE As String = "GroupCode"
                    Public Const GROUP_DESCRIPTION As String = "GroupDescription"
                    Public Const SALES_TAX_CODE As String = "SalesTaxCode"
                    ''' <summary>
                    ''' For sales the rate column comes before the description, and for purchases it
                    ''' comes after. Member order does not matter, because every lookup goes by
                    ''' name.
                    ''' </summary>
                    Public Const SALES_TAX_RATE As String = "SalesTaxRate"
                    Public Const SALES_TAX_DESCRIPTION As String = "SalesTaxDescription"
                    Public Const PURCHASES_TAX_CODE As String = "PurchasesTaxCode"
                    Public Const PURCHASES_TAX_DESCRIPTION As String = "PurchasesTaxDescription"
                    Public Const PURCHASES_TAX_RATE As String = "PurchasesTaxRate"
                    Public Const COSTING_METHOD As String = "CostingMethod"
                    Public Const INVENTORY_POST_BY_METHOD As String = "InventoryPostByMethod"
                    ''' <summary>
                    ''' The doubled word in "SortCodeCode" is part of the column name. It is
                    ''' separate from "SortCodeId" and "SortCodeDescription".
                    ''' </summary>
                    Public Const SORT_CODE_CODE As String = "SortCodeCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    ''' <summary>
                    ''' The base unit of measure comes as an id, code and description triple.
                    ''' STRUCTURED_PRODUCT_EXPANDED has the code and description but no id constant.
                    ''' </summary>
                    Public Const BASE_UNIT_OF_MEASURE_ID As String = "BaseUnitOfMeasureId"
                    Public Const BASE_UNIT_OF_MEASURE_CODE As String = "BaseUnitOfMeasureCode"
                    Public Const BASE_UNIT_OF_MEASURE_DESCRIPTION As String = "BaseUnitOfMeasureDescription"
                    ''' <summary>
                    ''' The back-to-back ordering method comes as an id column and a text column,
                    ''' the same pattern used for the source-from choice and ratio method further
                    ''' down.
                    ''' </summary>
                    Public Const BACK_TO_BACK_ORDERING_METHOD_ID As String = "BackToBackOrderingMethodId"
                    Public Const BACK_TO_BACK_ORDERING_METHOD As String = "BackToBackOrderingMethod"
                    Public Const ALLOW_UNIT_COST_EDIT As String = "AllowUnitCostEdit"
                    Public Const ALLOW_SALES_PICK As String = "AllowSalesPick"
                    Public Const ALLOW_PURCHASES As String = "AllowPurchases"
                    Public Const ALLOW_SALES As String = "AllowSales"
                    Public Const ALLOW_JOBS As String = "AllowJobs"
                    Public Const ALLOW_SERVICE As String = "AllowService"
                    Public Const ALLOW_INVENTORY As String = "AllowInventory"
                    ''' <summary>
                    ''' The value here is "StopSaleOrders". The STOP_SALES_ORDERS constants in
                    ''' PRODUCT_EXPORT and PRODUCT_IMPORT hold the same string, while the one in
                    ''' STRUCTURED_PRODUCT_EXPANDED holds "StopSalesOrders". Always take the value
                    ''' from the class of the view being read, not from the constant's name.
                    ''' </summary>
                    Public Const STOP_SALE_ORDERS As String = "StopSaleOrders"
                    Public Const STOP_PURCHASE_ORDERS As String = "StopPurchaseOrders"
                    ''' <summary>
                    ''' The replacement product is exposed as its code, description and a prompt
                    ''' column. The view carries no replacement id; PRODUCT_IMPORT carries
                    ''' "ReplacementProductId" instead of the code.
                    ''' </summary>
                    Public Const REPLACEMENT_PRODUCT_CODE As String = "ReplacementProductCode"
                    Public Const REPLACEMENT_PRODUCT_DESCRIPTION As String = "ReplacementProductDescription"
                    Public Const REPLACEMENT_PRODUCT_PROMPT As String = "ReplacementProductPrompt"
                    Public Const STOCK_REPLENISHMENT_OPTION As String = "StockReplenishmentOption"
                    Public Const PRINT_LABELS As String = "PrintLabels"
                    Public Const IS_GIFT_CARD As String = "IsGiftCard"
                    ''' <summary>
                    ''' The source-from columns describe a second product: its id, code and
                    ''' description, plus the choice, ratio method and ratio columns that come
                    ''' after.
                    ''' </summary>
                    Public Const SOURCE_FROM_PRODUCT_ID As String = "SourceFromProductId"
                    Public Const SOURCE_FROM_PRODUCT_CODE As String = "SourceFromProductCode"
                    Public Const SOURCE_FROM_PRODUCT_DESCRIPTION As String = "SourceFromProductDescription"
                    ''' <summary>
                    ''' The constant's name contains "PRODUCT", but its value is
                    ''' "BaseSourceFromUnitOfMeasureId" without that word. Queries must use the
                    ''' value exactly as it stands.
                    ''' </summary>
                    Public Const BASE_SOURCE_FROM_PRODUCT_UNIT_OF_MEASURE_ID As String = "BaseSourceFromUnitOfMeasureId"
                    Public Const SOURCE_FROM_PRODUCT_CHOICE_ID As String = "SourceFromProductChoiceId"
                    Public Const SOURCE_FROM_PRODUCT_CHOICE As String = "SourceFromProductChoice"
                    Public Const SOURCE_FROM_PRODUCT_RATIO_METHOD_ID As String = "SourceFromProductRatioMethodId"
                    Public Const SOURCE_FROM_PRODUCT_RATIO_METHOD As String = "SourceFromProductRatioMethod"
                    ''' <summary>
                    ''' "SourceFromProductRatio" is a single column with no id or text partner,
                    ''' unlike the choice and ratio-method columns before it.
                    ''' </summary>
                    Public Const SOURCE_FROM_PRODUCT_RATIO As String = "SourceFromProductRatio"
                End Class
            End Class

            ''' <summary>
            ''' Names the structured product view. Its columns largely repeat PRODUCT_EXPANDED's,
            ''' adds structure id, code and description columns, and lacks the replacement,
            ''' gift-card and source-from columns.
            ''' </summary>
            Public Class STRUCTURED_PRODUCT_EXPANDED
                Public Const VIEW_NAME As String = "[ic].[StructuredProductExpanded]"

                Public Class FIELDS
                    ''' <summary>
                    ''' The key is "StructuredProductId". PRODUCT_IMPORT.FIELDS also has a column
                    ''' with this exact string, alongside "ProductId".
                    ''' </summary>
                    Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const COSTING_METHOD_ID As String = "CostingMethodId"
                    Public Const IS_SERIAL_TRACKED As String = "IsSerialTracked"
                    Public Const ALLOW_DUPLICATE_SERIAL_NO As String = "AllowDuplicateSerialNo"
                    Public Const IS_LOT_TRACKED As String = "IsLotTracked"
                    Public Const IS_LOT_USE_BY_DATE_REQD As String = "IsLotUseByDateReqd"
                    Public Const REMARKS As String = "Remarks"
                    Public Const ALLOW_NEGATIVE_STOCK As String = "AllowNegativeStock"
                    Public Const IS_DIMINISHING_STOCK As String = "IsDiminishingStock"
                    Public Const PHOTO As String = "Photo"
                    Public Const WEBSITE As String = "Website"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const NOTES As String = "Notes"
                    Public Const SALES_NOTES As String = "SalesNotes"
                    Public Const LAST_COST As String = "LastCost"
                    Public Const SALES_TAX_CODE_ID As String = "SalesTaxCodeId"
                    Public Const PURCHASES_TAX_CODE_ID As String = "PurchasesTaxCodeId"
                    Public Const STANDARD_COST As String = "StandardCost"
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    Public Const PRODUCT_GROUP_ID As String = "ProductGroupId"
                    Public Const MASS_UNIT_ID As String = "MassUnitId"
                    Public Const MASS_VALUE As String = "MassValue"
                    Public Const VOLUME_UNIT_ID As String = "VolumeUnitId"
                    Public Const VOLUME_VALUE As String = "VolumeValue"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const ALLOW_TRACKING_ON_STOCK_IN As String = "AllowTrackingOnStockIn"
                    Public Const ALLOW_TRACKING_ON_STOCK_OUT As String = "AllowTrackingOnStockOut"
                    Public Const GROUP_CODE As String = "GroupCode"
                    Public Const GROUP_DESCRIPTION As String = "GroupDescription"
                    Public Const SALES_TAX_CODE As String = "SalesTaxCode"
                    Public Const SALES_TAX_RATE As String = "SalesTaxRate"
                    Public Const SALES_TAX_DESCRIPTION As String = "SalesTaxDescription"
                    Public Const PURCHASES_TAX_CODE As String = "PurchasesTaxCode"
                    Public Const PURCHASES_TAX_DESCRIPTION As String = "PurchasesTaxDescription"
                    Public Const PURCHASES_TAX_RATE As String = "PurchasesTaxRate"
                    Public Const COSTING_METHOD As String = "CostingMethod"
                    Public Const INVENTORY_POST_BY_METHOD As String = "InventoryPostByMethod"
                    Public Const SORT_CODE_CODE As String = "SortCodeCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    ''' <summary>
                    ''' Only the code and description of the base unit of measure are named here.
                    ''' This class has no BASE_UNIT_OF_MEASURE_ID constant.
                    ''' </summary>
                    Public Const BASE_UNIT_OF_MEASURE_CODE As String = "BaseUnitOfMeasureCode"
                    Public Const BASE_UNIT_OF_MEASURE_DESCRIPTION As String = "BaseUnitOfMeasureDescription"
                    ''' <summary>
                    ''' "ProductStructureId", "StructureCode" and "StructureDescription" identify
                    ''' the structure a structured product belongs to, as an id together with its
                    ''' resolved text.
                    ''' </summary>
                    Public Const PRODUCT_STRUCTURE_ID As String = "ProductStructureId"
                    ''' <summary>
                    ''' The back-to-back ordering pair is listed text first, then id. Order has no
                    ''' effect, because columns are matched by name.
                    ''' </summary>
                    Public Const BACK_TO_BACK_ORDERING_METHOD As String = "BackToBackOrderingMethod"
                    Public Const BACK_TO_BACK_ORDERING_METHOD_ID As String = "BackToBackOrderingMethodId"
                    Public Const STRUCTURE_CODE As String = "StructureCode"
                    Public Const STRUCTURE_DESCRIPTION As String = "StructureDescription"
                    Public Const ALLOW_UNIT_COST_EDIT As String = "AllowUnitCostEdit"
                    Public Const ALLOW_SALES_PICK As String = "AllowSalesPick"
                    Public Const ALLOW_PURCHASES As String = "AllowPurchases"
                    Public Const ALLOW_SALES As String = "AllowSales"
                    Public Const ALLOW_JOBS As String = "AllowJobs"
                    Public Const ALLOW_SERVICE As String = "AllowService"
                    Public Const ALLOW_INVENTORY As String = "AllowInventory"
                    Public Const STOCK_REPLENISHMENT_OPTION As String = "StockReplenishmentOption"
                    Public Const PRINT_LABELS As String = "PrintLabels"
                    ''' <summary>
                    ''' The value here is "StopSalesOrders", with an s after Sale. The same-named
                    ''' constants in PRODUCT_EXPORT and PRODUCT_IMPORT hold "StopSaleOrders", so the
                    ''' two constants cannot be swapped across views.
                    ''' </summary>
                    Public Const STOP_SALES_ORDERS As String = "StopSalesOrders"
                    Public Const STOP_PURCHASE_ORDERS As String = "StopPurchaseOrders"
                End Class
            End Class

            ''' <summary>
            ''' Names the product-alternate view whose columns are readable codes and descriptions.
            ''' Its import counterpart below carries only ids for the same link.
            ''' </summary>
            Public Class PRODUCT_ALTERNATE_EXPORT
                Public Const VIEW_NAME As String = "[ic].[ProductAlternateExport]"

                Public Class FIELDS
                    Public Const PRODUCT_ALTERNATE_ID As String = "ProductAlternateId"
                    Public Const PRODUCT_CODE As String = "ProductCode"
                    Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                    ''' <summary>
                    ''' The constant is ALTERNATE_CODE, but the column is "AlternateProductCode".
                    ''' ALTERNATE_DESCRIPTION likewise maps to "AlternateProductDescription".
                    ''' </summary>
                    Public Const ALTERNATE_CODE As String = "AlternateProductCode"
                    Public Const ALTERNATE_DESCRIPTION As String = "AlternateProductDescription"
                    ''' <summary>
                    ''' "Priority" and "Notes" appear only in the export class.
                    ''' PRODUCT_ALTERNATE_IMPORT.FIELDS names no such columns.
                    ''' </summary>
                    Public Const PRIORITY As String = "Priority"
                    Public Const NOTES As String = "Notes"
                End Class

            End Class

            ''' <summary>
            ''' Names the import-side view of product alternates, which holds just the link row's id
            ''' and the two product ids it connects.
            ''' </summary>
            Public Class PRODUCT_ALTERNATE_IMPORT
                Public Const VIEW_NAME As String = "[ic].[ProductAlternateImport]"

                Public Class FIELDS
                    ''' <summary>
                    ''' "ProductAlternateId" is the same string in the export and import classes, so
                    ''' a row can be matched between the two views by this column.
                    ''' </summary>
                    Public Const PRODUCT_ALTERNATE_ID As String = "ProductAlternateId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const ALTERNATE_PRODUCT_ID As String = "AlternateProductId"
                End Class
            End Class

            ''' <summary>
            ''' Names the product-associate export view, built the same way as
            ''' PRODUCT_ALTERNATE_EXPORT: codes and descriptions for both products, then Priority
            ''' and Notes.
            ''' </summary>
            Public Class PRODUCT_ASSOCIATE_EXPORT
                Public Const VIEW_NAME As String = "[ic].[ProductAssociateExport]"

                Public Class FIELDS
                    Public Const PRODUCT_ASSOCIATE_ID As String = "ProductAssociateId"
                    Public Const PRODUCT_CODE As String = "ProductCode"
                    Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                    ''' <summary>
                    ''' The column names are "AssociateProductCode" and
                    ''' "AssociateProductDescription", which are longer than the constant names.
                    ''' </summary>
                    Public Const ASSOCIATE_CODE As String = "AssociateProductCode"
                    Public Const ASSOCIATE_DESCRIPTION As String = "AssociateProductDescription"
                    Public Const PRIORITY As String = "Priority"
                    Public Const NOTES As String = "Notes"
                End Class

            End Class

            ''' <summary>
            ''' Names the import-side view of product associates, holding the link id and the two
            ''' product ids.
            ''' </summary>
            Public Class PRODUCT_ASSOCIATE_IMPORT
                Public Const VIEW_NAME As String = "[ic].[ProductAssociateImport]"

                Public Class FIELDS
                    Public Const PRODUCT_ASSOCIATE_ID As String = "ProductAssociateId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const ASSOCIATE_PRODUCT_ID As String = "AssociateProductId"
                End Class
            End Class

            ''' <summary>
            ''' Names the product-customer import view. It links a product id to a customer id and
            ''' carries the row's own Code, UnitOfMeasureId and Notes columns.
            ''' </summary>
            Public Class PRODUCT_CUSTOMER_IMPORT
                Public Const VIEW_NAME As String = "[ic].[ProductCustomerImport]"

                Public Class FIELDS
                    Public Const PRODUCT_CUSTOMER_ID As String = "ProductCustomerId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    ''' <summary>
                    ''' This "Code" belongs to the product-customer row. It is a separate column
                    ''' from the product's code, which this view does not expose.
                    ''' </summary>
                    Public Const CODE As String = "Code"
                    Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                    Public Const NOTES As String = "Notes"
                End Class
            End Class

            ''' <summary>
            ''' Names the product export view. It replaces most foreign-key ids with code and
            ''' description columns, keeps "ProductId" as the key, and adds the on-hand quantity and
            ''' value.
            ''' </summary>
            Public Class PRODUCT_EXPORT
                Public Const VIEW_NAME As String = "[ic].[ProductExport]"

                Public Class FIELDS
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const IS_DIMINISHING_STOCK As String = "IsDiminishingStock"
                    Public Const ALLOW_NEGATIVE_STOCK As String = "AllowNegativeStock"
                    Public Const IS_SERIAL_TRACKED As String = "IsSerialTracked"
                    Public Const IS_LOT_TRACKED As String = "IsLotTracked"
                    Public Const ALLOW_TRACKING_ON_STOCK_IN As String = "AllowTrackingOnStockIn"
                    Public Const ALLOW_TRACKING_ON_STOCK_OUT As String = "AllowTrackingOnStockOut"
                    Public Const ALLOW_DUPLICATE_SERIAL_NO As String = "AllowDuplicateSerialNo"
                    Public Const IS_LOT_USE_BY_DATE_REQD As String = "IsLotUseByDateReqd"
                    Public Const REMARKS As String = "Remarks"
                    Public Const LAST_COST As String = "LastCost"
                    Public Const STANDARD_COST As String = "StandardCost"
                    Public Const PHOTO As String = "Photo"
                    Public Const WEBSITE As String = "Website"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const NOTES As String = "Notes"
                    Public Const SALES_NOTES As String = "SalesNotes"
                    ''' <summary>
                    ''' Mass and volume are still exported as a value plus a unit id ("MassUnitId",
                    ''' "VolumeUnitId"), not as unit codes, unlike the tax, group and sort columns.
                    ''' </summary>
                    Public Const MASS_VALUE As String = "MassValue"
                    Public Const MASS_UNIT_ID As String = "MassUnitId"
                    Public Const VOLUME_VALUE As String = "VolumeValue"
                    Public Const VOLUME_UNIT_ID As String = "VolumeUnitId"
                    ''' <summary>
                    ''' Tax codes here come as "SalesTaxCode" plus "SalesTaxCodeDescription".
                    ''' PRODUCT_EXPANDED uses "SalesTaxDescription" for what it exposes, so the
                    ''' description constants are not interchangeable between these views.
                    ''' </summary>
                    Public Const SALES_TAX_CODE As String = "SalesTaxCode"
                    Public Const SALES_TAX_CODE_DESCRIPTION As String = "SalesTaxCodeDescription"
                    Public Const PURCHASES_TAX_CODE As String = "PurchasesTaxCode"
                    Public Const PURCHASES_TAX_CODE_DESCRIPTION As String = "PurchasesTaxCodeDescription"
                    Public Const COSTING_METHOD As String = "CostingMethod"
                    Public Const PRODUCT_GROUP_CODE As String = "ProductGroupCode"
                    Public Const PRODUCT_GROUP_DESCRIPTION As String = "ProductGroupDescription"
                    Public Const SORT_CODE As String = "SortCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    Public Const QUANTITY_ON_HAND As String = "QuantityOnHand"
                    Public Const VALUE_ON_HAND As String = "ValueOnHand"
                    ''' <summary>
                    ''' The unit of measure appears as "DefaultUnitOfMeasureCode" and
                    ''' "DefaultUnitOfMeasureDescription", where PRODUCT_EXPANDED names its unit
                    ''' columns with a "BaseUnitOfMeasure" prefix.
                    ''' </summary>
                    Public Const DEFAULT_UNIT_OF_MEASURE_CODE As String = "DefaultUnitOfMeasureCode"
                    Public Const DEFAULT_UNIT_OF_MEASURE_DESCRIPTION As String = "DefaultUnitOfMeasureDescription"
                    Public Const BACK_TO_BACK_ORDERING_METHOD As String = "BackToBackOrderingMethod"
                    Public Const ALLOW_UNIT_COST_EDIT As String = "AllowUnitCostEdit"
                    ''' <summary>
                    ''' "MinimumMarkup" and "MinimumInventoryMarkupMethod" are text-side columns.
                    ''' PRODUCT_IMPORT pairs "MinimumMarkup" with "MinimumInventoryMarkupMethodId".
                    ''' </summary>
                    Public Const MINIMUM_MARKUP As String = "MinimumMarkup"
                    Public Const MINIMUM_INVENTORY_MARKUP_METHOD As String = "MinimumInventoryMarkupMethod"
                    Public Const INVENTORY_POST_BY_METHOD As String = "InventoryPostByMethod"
                    Public Const ALLOW_SALES_PICK As String = "AllowSalesPick"
                    Public Const PRINT_LABELS As String = "PrintLabels"
                    Public Const ALLOW_SALES As String = "AllowSales"
                    Public Const ALLOW_PURCHASES As String = "AllowPurchases"
                    Public Const ALLOW_JOBS As String = "AllowJobs"
                    Public Const ALLOW_SERVICE As String = "AllowService"
                    Public Const ALLOW_INVENTORY As String = "AllowInventory"
                    Public Const STOP_PURCHASE_ORDERS As String = "StopPurchaseOrders"
                    ''' <summary>
                    ''' The constant is STOP_SALES_ORDERS, but the column is "StopSaleOrders",
                    ''' matching PRODUCT_IMPORT and PRODUCT_EXPANDED, not
                    ''' STRUCTURED_PRODUCT_EXPANDED.
                    ''' </summary>
                    Public Const STOP_SALES_ORDERS As String = "StopSaleOrders"
                    Public Const REPLACEMENT_PRODUCT_CODE As String = "ReplacementProductCode"
                    Public Const REPLACEMENT_PRODUCT_DESCRIPTION As String = "ReplacementProductDescription"
                    Public Const REPLACEMENT_PRODUCT_PROMPT As String = "ReplacementProductPrompt"
                    Public Const STOCK_REPLENISHMENT_OPTION As String = "StockReplenishmentOption"
                    Public Const IS_GIFT_CARD As String = "IsGiftCard"
                    Public Const SOURCE_FROM_PRODUCT_CODE As String = "SourceFromProductCode"
                    Public Const SOURCE_FROM_PRODUCT_DESCRIPTION As String = "SourceFromProductDescription"
                    ''' <summary>
                    ''' The constant name adds "METHOD", but the value is "SourceFromProductChoice",
                    ''' the same string as PRODUCT_EXPANDED's SOURCE_FROM_PRODUCT_CHOICE.
                    ''' </summary>
                    Public Const SOURCE_FROM_PRODUCT_METHOD_CHOICE As String = "SourceFromProductChoice"
                    Public Const SOURCE_FROM_PRODUCT_RATIO_METHOD As String = "SourceFromProductRatioMethod"
                    Public Const SOURCE_FROM_PRODUCT_RATIO As String = "SourceFromProductRatio"
                End Class
            End Class

            ''' <summary>
            ''' Names the product import view. It mirrors PRODUCT_EXPORT with id columns in place of
            ''' codes and adds audit, record-stamp, existence and structure-enforcement columns.
            ''' </summary>
            Public Class PRODUCT_IMPORT
                Public Const VIEW_NAME As String = "[ic].[ProductImport]"

                Public Class FIELDS
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const IS_DIMINISHING_STOCK As String = "IsDiminishingStock"
                    Public Const ALLOW_NEGATIVE_STOCK As String = "AllowNegativeStock"
                    Public Const ALLOW_UNIT_COST_EDIT As String = "AllowUnitCostEdit"
                    Public Const IS_SERIAL_TRACKED As String = "IsSerialTracked"
                    Public Const IS_LOT_TRACKED As String = "IsLotTracked"
                    Public Const ALLOW_DUPLICATE_SERIAL_NO As String = "AllowDuplicateSerialNo"
                    Public Const IS_LOT_USE_BY_DATE_REQD As String = "IsLotUseByDateReqd"
                    Public Const ALLOW_TRACKING_ON_STOCK_IN As String = "AllowTrackingOnStockIn"
                    Public Const ALLOW_TRACKING_ON_STOCK_OUT As String = "AllowTrackingOnStockOut"
                    ''' <summary>
                    ''' Import references go by id ("SortCodeId", "ProductGroupId",
                    ''' "CostingMethodId"). Data taken from PRODUCT_EXPORT, which holds codes, has
                    ''' to be resolved to these ids before it fits this view's columns.
                    ''' </summary>
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    Public Const PRODUCT_GROUP_ID As String = "ProductGroupId"
                    Public Const COSTING_METHOD_ID As String = "CostingMethodId"
                    Public Const MASS_VALUE As String = "MassValue"
                    Public Const MASS_UNIT_ID As String = "MassUnitId"
                    Public Const VOLUME_VALUE As String = "VolumeValue"
                    Public Const VOLUME_UNIT_ID As String = "VolumeUnitId"
                    Public Const REMARKS As String = "Remarks"
                    Public Const LAST_COST As String = "LastCost"
                    Public Const STANDARD_COST As String = "StandardCost"
                    Public Const SALES_TAX_CODE_ID As String = "SalesTaxCodeId"
                    Public Const PURCHASES_TAX_CODE_ID As String = "PurchasesTaxCodeId"
                    Public Const PHOTO As String = "Photo"
                    Public Const WEBSITE As String = "Website"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const NOTES As String = "Notes"
                    Public Const SALES_NOTES As String = "SalesNotes"
                    ''' <summary>
                    ''' "StructuredProductId" and the three Enforce* columns relate a product to a
                    ''' structured product. This is the only view class here that has both
                    ''' "ProductId" and "StructuredProductId".
                    ''' </summary>
                    Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                    Public Const ENFORCE_CODE_STRUCTURE As String = "EnforceCodeStructure"
                    Public Const ENFORCE_DESCRIPTION_STRUCTURE As String = "EnforceDescriptionStructure"
                    Public Const ENFORCE_EXTENDED_DESCRIPTION_STRUCTURE As String = "EnforceExtendedDescriptionStructure"
                    ''' <summary>
                    ''' "SettingsManagedByProduct" appears in no other class in this namespace.
                    ''' </summary>
                    Public Const SETTINGS_MANAGED_BY_PRODUCT As String = "SettingsManagedByProduct"
                    Public Const BACK_TO_BACK_ORDERING_METHOD_ID As String = "BackToBackOrderingMethodId"
                    Public Const MINIMUM_MARKUP As String = "MinimumMarkup"
                    Public Const MINIMUM_INVENTORY_MARKUP_METHOD_ID As String = "MinimumInventoryMarkupMethodId"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    ''' <summary>
                    ''' "RecordStamp" appears only in this view class. Code comparing import rows
                    ''' must read it through this constant.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    ''' <summary>
                    ''' "NBalanceExists", "PBalanceExists", "QOHExists", "HasSerialNumbers" and
                    ''' "HasLotNumbers" are existence columns read by name. "NBalanceExists" also
                    ''' appears, as the same string, in PRODUCT_LOCATION_IMPORT.FIELDS.
                    ''' </summary>
                    Public Const N_BALANCE_EXISTS As String = "NBalanceExists"
                    Public Const P_BALANCE_EXISTS As String = "PBalanceExists"
                    Public Const QOH_EXISTS As String = "QOHExists"
                    Public Const HAS_SERIAL_NUMBERS As String = "HasSerialNumbers"
                    Public Const HAS_LOT_NUMBERS As String = "HasLotNumbers"
                    Public Const DEFAULT_UNIT_OF_MEASURE_ID As String = "DefaultUnitOfMeasureId"
                    ''' <summary>
                    ''' The constant is POSTBY_METHOD_ID, but the column is
                    ''' "InventoryPostByMethodId", the id partner of the "InventoryPostByMethod"
                    ''' text column in the export and expanded views.
                    ''' </summary>
                    Public Const POSTBY_METHOD_ID As String = "InventoryPostByMethodId"
                    Public Const CAN_MANUFACTURE_ON_THE_FLY As String = "CanManufactureOnTheFly"
                    Public Const PRINT_LABELS As String = "PrintLabels"
                    ''' <summary>
                    ''' The replacement product is referenced here by "ReplacementProductId", while
                    ''' the export and expanded views expose "ReplacementProductCode" and
                    ''' "ReplacementProductDescription".
                    ''' </summary>
                    Public Const REPLACEMENT_PRODUCT_ID As String = "ReplacementProductId"
                    Public Const REPLACEMENT_PRODUCT_PROMPT As String = "ReplacementProductPrompt"
                    Public Const ALLOW_SALES_PICK As String = "AllowSalesPick"
                    Public Const ALLOW_SALES As String = "AllowSales"
                    Public Const ALLOW_PURCHASES As String = "AllowPurchases"
                    Public Const ALLOW_JOBS As String = "AllowJobs"
                    Public Const ALLOW_SERVICE As String = "AllowService"
                    Public Const ALLOW_INVENTORY As String = "AllowInventory"
                    Public Const STOP_PURCHASE_ORDERS As String = "StopPurchaseOrders"
                    Public Const STOP_SALES_ORDERS As String = "StopSaleOrders"
                    ''' <summary>
                    ''' The value is "StockReplenishmentOptionId". The same-named constants in
                    ''' PRODUCT_EXPORT, PRODUCT_EXPANDED and STRUCTURED_PRODUCT_EXPANDED hold
                    ''' "StockReplenishmentOption" without the suffix.
                    ''' </summary>
                    Public Const STOCK_REPLENISHMENT_OPTION As String = "StockReplenishmentOptionId"
                    Public Const IS_GIFT_CARD As String = "IsGiftCard"
                End Class

            End Class

            ''' <summary>
            ''' Names the product-location export view: one row's product and location codes and
            ''' descriptions, bin, levels, delivery days, per-area allow flags and grouping columns.
            ''' </summary>
            Public Class PRODUCT_LOCATION_EXPORT
                Public Const VIEW_NAME As String = "[ic].[ProductLocationExport]"

                Public Class FIELDS
                    ''' <summary>
                    ''' "ProductLocationId" is the key, but the view shows the product and location
                    ''' only through their codes. PRODUCT_LOCATION_IMPORT below carries "ProductId"
                    ''' and "LocationId" instead.
                    ''' </summary>
                    Public Const PRODUCT_LOCATION_ID As String = "ProductLocationId"
                    Public Const PRODUCT_CODE As String = "ProductCode"
                    Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                    Public Const LOCATION_CODE As String = "LocationCode"
                    Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                    Public Const BIN_NO As String = "BinNo"
                    Public Const REORDER_LEVEL As String = "ReorderLevel"
                    Public Const MAXIMUM_LEVEL As String = "MaximumLevel"
                    Public Const DAYS_TO_DELIVER As String = "DaysToDeliver"
                    Public Const ALLOW_SALES As String = "AllowSales"
                    Public Const ALLOW_PURCHASES As String = "AllowPurchases"
                    Public Const ALLOW_JOBS As String = "AllowJobs"
                    Public Const ALLOW_SERVICE As String = "AllowService"
                    Public Const ALLOW_INVENTORY As String = "AllowInventory"
                    ''' <summary>
                    ''' The alternate purchase location appears as its own code and description
                    ''' pair, separate from "LocationCode" and "LocationDescription".
                    ''' </summary>
                    Public Const ALTERNATE_PURCHASE_LOCATION_CODE As String = "AlternatePurchaseLocationCode"
                    Public Const ALTERNATE_PURCHASE_LOCATION_DESCRIPTION As String = "AlternatePurchaseLocationDescription"
                    Public Const PRODUCT_GROUP_CODE As String = "ProductGroupCode"
                    Public Const PRODUCT_GROUP_DESCRIPTION As String = "ProductGroupDescription"
                    Public Const IS_DIMINISHING_STOCK As String = "IsDiminishingStock"
                    Public Const SORT_CODE As String = "SortCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    ''' <summary>
                    ''' This view's cost column is "LastPurchaseCost", while the product views name
                    ''' theirs "LastCost".
                    ''' </summary>
                    Public Const LAST_PURCHASE_COST As String = "LastPurchaseCost"
                End Class

            End Class

            ''' <summary>
            ''' Names the product-location import view, limited here to the product and location ids
            ''' and the "NBalanceExists" column.
            ''' </summary>
            Public Class PRODUCT_LOCATION_IMPORT
                Public Const VIEW_NAME As String = "[ic].[ProductLocationImport]"

                Public Class FIELDS
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const N_BALANCE_EXISTS As String = "NBalanceExists"
                End Class
            End Class

            Partial Public Class PRODUCT_UNIT_OF_MEASURE_EXPORT
                ''' <summary>
                ''' The view name follows the same "[ic].[...]" bracketed form as the other classes.
                ''' This declaration of the Partial class holds only VIEW_NAME, and other
                ''' declarations of the class can add members to it.
                ''' </summary>
                Public Const VIEW_NAME As String = "[ic].[ProductUnitOfMeasureExport]"

            End Class

        End Class

    End Class

End Namespace
