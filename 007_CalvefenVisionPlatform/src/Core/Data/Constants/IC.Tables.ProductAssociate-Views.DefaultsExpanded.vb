' Holds the SQL Server object names and column names of the ic schema as string constants, with
' one nested class per table under IC.TABLES and one per view under IC.VIEWS. Each of those
' classes pairs a schema-qualified, bracketed TABLE_NAME or VIEW_NAME with a nested FIELDS class
' whose constants give the bare column names. Nothing here holds run-time state or needs
' instances; every member is a Const or a nested class, reached by its full path such as
' IC.TABLES.PRODUCT_PRICE.FIELDS.PRICE. IC, TABLES, VIEWS, PRODUCT_ASSOCIATE and DEFAULTS_EXPANDED
' are Partial, so the compiler merges their members here with those of any other declaration of
' the same classes.
Namespace Core.Data.Constants

    Partial Public Class IC

        Partial Public Class TABLES

            Partial Public Class PRODUCT_ASSOCIATE

                ''' <summary>
                ''' Column names for PRODUCT_ASSOCIATE. The enclosing class is Partial and no
                ''' TABLE_NAME is declared beside this FIELDS class in this declaration. Code that
                ''' needs the table's own name therefore cannot take it from here, only the column
                ''' texts.
                ''' </summary>
                Public Class FIELDS

                    ''' <summary>
                    ''' Every FIELDS value is a bare column name with no brackets, schema or table
                    ''' alias. A query that joins two ic tables must add its own aliases, because,
                    ''' for example, PRODUCT_ID here and PRODUCT_BALANCE.FIELDS.PRODUCT_ID are both
                    ''' the text ProductId and would be ambiguous unqualified in a join.
                    ''' </summary>
                    Public Const PRODUCT_ASSOCIATE_ID As String = "ProductAssociateId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    ''' <summary>
                    ''' AssociateProductId and ProductId are two separate columns. Code reading a
                    ''' row must pick the constant for the side it wants, since swapping them still
                    ''' compiles and still runs.
                    ''' </summary>
                    Public Const ASSOCIATE_PRODUCT_ID As String = "AssociateProductId"
                    Public Const NOTES As String = "Notes"
                    Public Const PRIORITY As String = "Priority"

                End Class

            End Class

            ''' <summary>
            ''' TABLE_NAME already carries the schema and the square brackets, as in
            ''' [ic].[ProductBalance]. It goes into command text as is and must not be bracketed
            ''' again or prefixed with another schema.
            ''' </summary>
            Public Class PRODUCT_BALANCE

                ''' <summary>
                ''' Because this is a Const, the Visual Basic compiler copies the string into every
                ''' assembly that refers to it. After editing a value here, every project that uses
                ''' it must be rebuilt, or it keeps sending the old name to the database.
                ''' </summary>
                Public Const TABLE_NAME As String = "[ic].[ProductBalance]"

                Public Class FIELDS

                    Public Const PRODUCT_BALANCE_ID As String = "ProductBalanceId"
                    ''' <summary>
                    ''' The same constant name PRODUCT_ID is declared in several FIELDS classes.
                    ''' Each is scoped by its own enclosing class, so there is no clash, but an
                    ''' Imports of more than one FIELDS class would make the short name PRODUCT_ID
                    ''' ambiguous and fail to compile.
                    ''' </summary>
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const QUANTITY As String = "Quantity"
                    Public Const VALUE As String = "Value"
                    ''' <summary>
                    ''' RecordStamp appears with identical text in many of the tables in this file.
                    ''' Using the constant from the class of the table actually queried keeps each
                    ''' reference tied to its table if one table's column is ever renamed on its
                    ''' own.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Barcode columns. LocationId and UnitOfMeasureId have the same text here as in
            ''' PRODUCT_BALANCE, PRODUCT_UNIT_OF_MEASURE and UNIT_OF_MEASURE. A join condition built
            ''' from any of these constants therefore produces the same SQL text.
            ''' </summary>
            Public Class PRODUCT_BARCODE

                Public Const TABLE_NAME As String = "[ic].[ProductBarcode]"

                Public Class FIELDS

                    Public Const PRODUCT_BARCODE_ID As String = "ProductBarcodeId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    ''' <summary>
                    ''' When a result set is read by column name, this string has to match the name
                    ''' or alias the query returns. A query that aliases Barcode to something else
                    ''' can no longer be read through this constant.
                    ''' </summary>
                    Public Const BARCODE As String = "Barcode"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"

                End Class

            End Class

            ''' <summary>
            ''' Column names for customer-specific product codes. The shape parallels
            ''' PRODUCT_SUPPLIER: a key, ProductId, the partner's id, Code, UnitOfMeasureId and
            ''' Notes. Code written against one can often be adapted to the other by swapping
            ''' CustomerId for SupplierId.
            ''' </summary>
            Public Class PRODUCT_CUSTOMER

                Public Const TABLE_NAME As String = "[ic].[ProductCustomer]"

                Public Class FIELDS

                    Public Const PRODUCT_CUSTOMER_ID As String = "ProductCustomerId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const CODE As String = "Code"
                    Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                    Public Const NOTES As String = "Notes"

                End Class

            End Class

            ''' <summary>
            ''' Only ObjectId is named here. Unlike the other FIELDS classes, there is no constant
            ''' for a ProductExtendedPropertyId key, so code needing any other column of this table
            ''' has to spell it itself.
            ''' </summary>
            Public Class PRODUCT_EXTENDED_PROPERTY

                Public Const TABLE_NAME As String = "[ic].[ProductExtendedProperty]"

                Public Class FIELDS

                    Public Const OBJECT_ID As String = "ObjectId"

                End Class

            End Class

            ''' <summary>
            ''' Product group definitions. Apart from Code and Description, most columns are
            ''' general-ledger account ids; the 18 constants from SALES_ACCOUNT_ID to
            ''' OVERHEAD_ACCRUAL_ACCOUNT_ID all end in AccountId.
            ''' </summary>
            Public Class PRODUCT_GROUP

                Public Const TABLE_NAME As String = "[ic].[ProductGroup]"

                Public Class FIELDS

                    Public Const PRODUCT_GROUP_ID As String = "ProductGroupId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    ''' <summary>
                    ''' The constant names follow the values in upper snake case, e.g.
                    ''' COST_OF_MANUFACTURING_ACCOUNT_ID is CostOfManufacturingAccountId. Code that
                    ''' maps or loops over these accounts by text must use the exact spelling of
                    ''' each value.
                    ''' </summary>
                    Public Const SALES_ACCOUNT_ID As String = "SalesAccountId"
                    Public Const PURCHASES_ACCOUNT_ID As String = "PurchasesAccountId"
                    Public Const CLOSING_INVENTORY_ACCOUNT_ID As String = "ClosingInventoryAccountId"
                    Public Const COST_OF_SALE_ACCOUNT_ID As String = "CostOfSaleAccountId"
                    Public Const COST_OF_PURCHASE_ACCOUNT_ID As String = "CostOfPurchaseAccountId"
                    Public Const COST_OF_MANUFACTURING_ACCOUNT_ID As String = "CostOfManufacturingAccountId"
                    Public Const COST_OF_JOB_ACCOUNT_ID As String = "CostOfJobAccountId"
                    Public Const COST_OF_SERVICE_ACCOUNT_ID As String = "CostOfServiceAccountId"
                    Public Const COST_OF_INVENTORY_ACCOUNT_ID As String = "CostOfInventoryAccountId"
                    Public Const INVENTORY_ACCOUNT_ID As String = "InventoryAccountId"
                    Public Const SALES_ACCRUAL_ACCOUNT_ID As String = "SalesAccrualAccountId"
                    Public Const PURCHASES_ACCRUAL_ACCOUNT_ID As String = "PurchasesAccrualAccountId"
                    Public Const JOB_ACCRUAL_ACCOUNT_ID As String = "JobAccrualAccountId"
                    Public Const SERVICE_ACCRUAL_ACCOUNT_ID As String = "ServiceAccrualAccountId"
                    ''' <summary>
                    ''' The values use the spelling Labour, so a text search for Labor finds neither
                    ''' LabourAccountId nor LabourAccrualAccountId.
                    ''' </summary>
                    Public Const LABOUR_ACCOUNT_ID As String = "LabourAccountId"
                    Public Const LABOUR_ACCRUAL_ACCOUNT_ID As String = "LabourAccrualAccountId"
                    Public Const OVERHEAD_ACCOUNT_ID As String = "OverheadAccountId"
                    Public Const OVERHEAD_ACCRUAL_ACCOUNT_ID As String = "OverheadAccrualAccountId"
                    ''' <summary>
                    ''' IsActive followed by CreatedBy, CreatedOn, LastModifiedBy, LastModifiedOn
                    ''' and RecordStamp is a block that recurs in PRODUCT_STRUCTURE, STRUCTURE,
                    ''' STRUCTURE_TYPE and UNIT_OF_MEASURE. SERIAL_NUMBER, SERIAL_TRACK, STOCKTAKE,
                    ''' STRUCTURED_PRODUCT and TRANSFER carry the same audit and RecordStamp columns
                    ''' as well.
                    ''' </summary>
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Per-location product settings. STRUCTURED_PRODUCT_LOCATION lists the same columns in
            ''' the same order, except that its key and parent id are StructuredProductLocationId
            ''' and StructuredProductId. A change to one list usually has to be mirrored in the
            ''' other.
            ''' </summary>
            Public Class PRODUCT_LOCATION

                Public Const TABLE_NAME As String = "[ic].[ProductLocation]"

                Public Class FIELDS

                    Public Const PRODUCT_LOCATION_ID As String = "ProductLocationId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const BIN_NO As String = "BinNo"
                    Public Const REORDER_LEVEL As String = "ReorderLevel"
                    Public Const MAXIMUM_LEVEL As String = "MaximumLevel"
                    Public Const DAYS_TO_DELIVER As String = "DaysToDeliver"
                    ''' <summary>
                    ''' AllowSales through AllowInventory have the same texts here as in
                    ''' STRUCTURED_PRODUCT and STRUCTURED_PRODUCT_LOCATION. A loop over these five
                    ''' names can be shared across the three tables.
                    ''' </summary>
                    Public Const ALLOW_SALES As String = "AllowSales"
                    Public Const ALLOW_PURCHASES As String = "AllowPurchases"
                    Public Const ALLOW_JOBS As String = "AllowJobs"
                    Public Const ALLOW_SERVICE As String = "AllowService"
                    Public Const ALLOW_INVENTORY As String = "AllowInventory"
                    ''' <summary>
                    ''' AlternatePurchaseLocationId is a separate column from LocationId in the same
                    ''' row. A query that joins on location must choose which of the two it means.
                    ''' </summary>
                    Public Const ALTERNATE_PURCHASE_LOCATION_ID As String = "AlternatePurchaseLocationId"
                    Public Const LAST_PURCHASE_COST As String = "LastPurchaseCost"

                End Class

            End Class

            ''' <summary>
            ''' Price-scale rows for a product. STRUCTURED_PRODUCT_PRICE has the same columns from
            ''' PriceScaleId to RecordStamp, with StructuredProductPriceId and StructuredProductId
            ''' in place of the first two.
            ''' </summary>
            Public Class PRODUCT_PRICE

                Public Const TABLE_NAME As String = "[ic].[ProductPrice]"

                Public Class FIELDS

                    Public Const PRODUCT_PRICE_ID As String = "ProductPriceId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const PRICE_SCALE_ID As String = "PriceScaleId"
                    Public Const PRICE As String = "Price"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    ''' <summary>
                    ''' UseMarkupPercentage and UseMarkupRange sit beside MarkupPercentage and the
                    ''' minimum and maximum markup percentages. Each is its own column, so reading
                    ''' one does not give the others.
                    ''' </summary>
                    Public Const USE_MARKUP_PERCENTAGE As String = "UseMarkupPercentage"
                    Public Const USE_MARKUP_RANGE As String = "UseMarkupRange"
                    Public Const MARKUP_COSTING_METHOD_ID As String = "MarkupCostingMethodId"
                    Public Const MARKUP_PERCENTAGE As String = "MarkupPercentage"
                    Public Const MINIMUM_MARKUP_PERCENTAGE As String = "MinimumMarkupPercentage"
                    Public Const MAXIMUM_MARKUP_PERCENTAGE As String = "MaximumMarkupPercentage"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Product structure header. Its key text, ProductStructureId, also appears as a column
            ''' in PRODUCT_STRUCTURE_SEGMENT and STRUCTURED_PRODUCT, so those joins can be written
            ''' with the constants from either class.
            ''' </summary>
            Public Class PRODUCT_STRUCTURE

                Public Const TABLE_NAME As String = "[ic].[ProductStructure]"

                Public Class FIELDS

                    Public Const PRODUCT_STRUCTURE_ID As String = "ProductStructureId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Links a ProductId to a StructureId. The StructureId text matches
            ''' [STRUCTURE].FIELDS.STRUCTURE_ID, and the ProductId text matches the other product
            ''' tables.
            ''' </summary>
            Public Class PRODUCT_STRUCTURED_STOCK_STRUCTURE

                Public Const TABLE_NAME As String = "[ic].[ProductStructuredStockStructure]"

                Public Class FIELDS

                    Public Const PRODUCT_STRUCTURED_STOCK_STRUCTURE_ID As String = "ProductStructuredStockStructureId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const STRUCTURE_ID As String = "StructureId"

                End Class

            End Class

            ''' <summary>
            ''' Segments of a product structure, one row per segment. Each row carries a
            ''' StructureTypeId, a Separator and a SortOrder. Code that assembles segments in
            ''' sequence has to order by SORT_ORDER itself, since no ordering follows from these
            ''' constants.
            ''' </summary>
            Public Class PRODUCT_STRUCTURE_SEGMENT

                Public Const TABLE_NAME As String = "[ic].[ProductStructureSegment]"

                Public Class FIELDS

                    Public Const PRODUCT_STRUCTURE_SEGMENT_ID As String = "ProductStructureSegmentId"
                    Public Const PRODUCT_STRUCTURE_ID As String = "ProductStructureId"
                    Public Const STRUCTURE_TYPE_ID As String = "StructureTypeId"
                    Public Const SEPARATOR As String = "Separator"
                    Public Const SORT_ORDER As String = "SortOrder"

                End Class

            End Class

            ''' <summary>
            ''' Supplier-specific product data. Besides Code and Notes, it holds priority,
            ''' back-to-back flag, unit of measure, quantities and DaysToDeliver.
            ''' </summary>
            Public Class PRODUCT_SUPPLIER

                Public Const TABLE_NAME As String = "[ic].[ProductSupplier]"

                Public Class FIELDS

                    Public Const PRODUCT_SUPPLIER_ID As String = "ProductSupplierId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const CODE As String = "Code"
                    Public Const NOTES As String = "Notes"
                    Public Const IS_BACK_TO_BACK_SUPPLIER As String = "IsBackToBackSupplier"
                    ''' <summary>
                    ''' The column is named SupplierPriority, while PRODUCT_ASSOCIATE uses plain
                    ''' Priority. The two texts are not interchangeable.
                    ''' </summary>
                    Public Const SUPPLIER_PRIORITY As String = "SupplierPriority"
                    Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                    ''' <summary>
                    ''' UnitOfMeasureQuantity and UnitOfMeasureMinimumQuantity share the
                    ''' UnitOfMeasure prefix with UnitOfMeasureId but are distinct columns. Each
                    ''' needs its own constant when read.
                    ''' </summary>
                    Public Const UNIT_OF_MEASURE_QUANTITY As String = "UnitOfMeasureQuantity"
                    Public Const UNIT_OF_MEASURE_MINIMUM_QUANTITY As String = "UnitOfMeasureMinimumQuantity"
                    Public Const DAYS_TO_DELIVER As String = "DaysToDeliver"

                End Class

            End Class

            ''' <summary>
            ''' Units of measure enabled for a product, with IsDefault, CanSell and CanPurchase
            ''' flags. STRUCTURED_PRODUCT_UNIT_OF_MEASURE repeats these three flags under
            ''' StructuredProductId.
            ''' </summary>
            Public Class PRODUCT_UNIT_OF_MEASURE

                Public Const TABLE_NAME As String = "[ic].[ProductUnitOfMeasure]"

                Public Class FIELDS

                    Public Const PRODUCT_UNIT_OF_MEASURE_ID As String = "ProductUnitOfMeasureId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                    Public Const IS_DEFAULT As String = "IsDefault"
                    Public Const CAN_SELL As String = "CanSell"
                    Public Const CAN_PURCHASE As String = "CanPurchase"

                End Class

            End Class

            ''' <summary>
            ''' Serial number rows. Product and location each come as a Source and a Destination
            ''' column pair, so a lookup by product or location must name the pair member it needs
            ''' rather than a single ProductId or LocationId.
            ''' </summary>
            Public Class SERIAL_NUMBER

                Public Const TABLE_NAME As String = "[ic].[SerialNumber]"

                Public Class FIELDS

                    Public Const SERIAL_NUMBER_ID As String = "SerialNumberId"
                    Public Const SOURCE_ID As String = "SourceId"
                    ''' <summary>
                    ''' This SERIAL_NUMBER constant lives inside FIELDS, not directly in the
                    ''' SERIAL_NUMBER class, so the two names do not collide. Code outside must
                    ''' reach it through IC.TABLES.SERIAL_NUMBER.FIELDS.SERIAL_NUMBER.
                    ''' </summary>
                    Public Const SERIAL_NUMBER As String = "SerialNumber"
                    Public Const SOURCE_PRODUCT_ID As String = "SourceProductId"
                    Public Const DESTINATION_PRODUCT_ID As String = "DestinationProductId"
                    Public Const SOURCE_LOCATION_ID As String = "SourceLocationId"
                    Public Const DESTINATION_LOCATION_ID As String = "DestinationLocationId"
                    ''' <summary>
                    ''' TransactionTypeId and TransactionLineId have the same texts here as in
                    ''' SERIAL_TRACK. Rows of the two tables can be matched on both columns with
                    ''' constants from either class.
                    ''' </summary>
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const TRANSACTION_LINE_ID As String = "TransactionLineId"
                    Public Const LOT_NUMBER_ID As String = "LotNumberId"
                    Public Const IS_AVAILABLE As String = "IsAvailable"
                    Public Const IS_SAVED As String = "IsSaved"
                    Public Const CHILD_LINE_ID As String = "ChildLineId"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Serial movement rows. SerialNumberId matches the key text of SERIAL_NUMBER. Each row
            ''' carries ProductId, LocationId, Quantity, UnitCost, the transaction columns, and both
            ''' CustomerId and SupplierId.
            ''' </summary>
            Public Class SERIAL_TRACK

                Public Const TABLE_NAME As String = "[ic].[SerialTrack]"

                Public Class FIELDS

                    Public Const SERIAL_TRACK_ID As String = "SerialTrackId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const TRANSACTION_LINE_ID As String = "TransactionLineId"
                    Public Const TRANSACTION_NUMBER As String = "TransactionNumber"
                    Public Const SERIAL_NUMBER_ID As String = "SerialNumberId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const QUANTITY As String = "Quantity"
                    Public Const UNIT_COST As String = "UnitCost"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Stocktake header. Product, ProductGroup, SortCode and CostingMethod have no Id
            ''' suffix, unlike LocationId and UserId in the same class. Code must use these texts
            ''' exactly rather than adding Id by pattern.
            ''' </summary>
            Public Class STOCKTAKE

                Public Const TABLE_NAME As String = "[ic].[Stocktake]"

                Public Class FIELDS

                    Public Const STOCKTAKE_ID As String = "StocktakeId"
                    Public Const STOCKTAKE_NUMBER As String = "StocktakeNumber"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const COUNTED_ON As String = "CountedOn"
                    Public Const START_BATCH_NO As String = "StartBatchNo"
                    Public Const PRODUCT As String = "Product"
                    ''' <summary>
                    ''' Inside this FIELDS class, an unqualified PRODUCT_GROUP resolves to this
                    ''' constant rather than to the TABLES.PRODUCT_GROUP class. Any member added
                    ''' here that needs the table class must qualify it.
                    ''' </summary>
                    Public Const PRODUCT_GROUP As String = "ProductGroup"
                    Public Const SORT_CODE As String = "SortCode"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const COSTING_METHOD As String = "CostingMethod"
                    Public Const INCLUDE_INACTIVE As String = "IncludeInactive"
                    Public Const INCLUDE_LOT As String = "IncludeLot"
                    Public Const INCLUDE_SERIAL As String = "IncludeSerial"
                    ''' <summary>
                    ''' BatchNo, SequenceNo and AuditNo also appear with the same texts in TRANSFER,
                    ''' along with IsPosted, TransactionDate and UserId.
                    ''' </summary>
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Stocktake lines, tied to the header through the StocktakeId text. This table has
            ''' LastModifiedBy, LastModifiedOn and RecordStamp but no CreatedBy or CreatedOn
            ''' constants. Code that writes the shared audit block must leave those two out here.
            ''' </summary>
            Public Class STOCKTAKE_LINE

                Public Const TABLE_NAME As String = "[ic].[StocktakeLine]"

                Public Class FIELDS

                    Public Const STOCKTAKE_LINE_ID As String = "StocktakeLineId"
                    Public Const STOCKTAKE_ID As String = "StocktakeId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const QUANTITY As String = "Quantity"
                    ''' <summary>
                    ''' QuantityOnHand, ValueOnHand, UnitCost and OriginalUnitCost are four separate
                    ''' columns beside Quantity. A line that updates one of them does not change the
                    ''' others by way of these names.
                    ''' </summary>
                    Public Const QUANTITY_ON_HAND As String = "QuantityOnHand"
                    Public Const VALUE_ON_HAND As String = "ValueOnHand"
                    Public Const UNIT_COST As String = "UnitCost"
                    Public Const ORIGINAL_UNIT_COST As String = "OriginalUnitCost"
                    Public Const NOTES As String = "Notes"
                    Public Const IS_COUNTED As String = "IsCounted"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Structure is a Visual Basic keyword, so the class name is escaped with square
            ''' brackets. An unqualified reference to the class must also be written as [STRUCTURE].
            ''' </summary>
            Public Class [STRUCTURE]

                Public Const TABLE_NAME As String = "[ic].[Structure]"

                Public Class FIELDS

                    Public Const STRUCTURE_ID As String = "StructureId"
                    Public Const STRUCTURE_TYPE_ID As String = "StructureTypeId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    ''' <summary>
                    ''' ExtendedDescription is separate from Description here, and the same pair
                    ''' appears in STRUCTURED_PRODUCT.
                    ''' </summary>
                    Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Structured product master with the widest column list in this file. It covers
            ''' tracking flags, costing and posting method ids, mass and volume, costs, tax codes,
            ''' notes, markup settings, allow flags and stop-order flags, followed by the audit
            ''' block.
            ''' </summary>
            Public Class STRUCTURED_PRODUCT

                Public Const TABLE_NAME As String = "[ic].[StructuredProduct]"

                Public Class FIELDS

                    Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const PRODUCT_STRUCTURE_ID As String = "ProductStructureId"
                    Public Const IS_DIMINISHING_STOCK As String = "IsDiminishingStock"
                    Public Const ALLOW_NEGATIVE_STOCK As String = "AllowNegativeStock"
                    ''' <summary>
                    ''' IsSerialTracked, IsLotTracked, AllowDuplicateSerialNo, IsLotUseByDateReqd
                    ''' and the two AllowTrackingOnStock flags are separate columns. The value
                    ''' IsLotUseByDateReqd keeps the abbreviation Reqd, so spelling it out will not
                    ''' match.
                    ''' </summary>
                    Public Const IS_SERIAL_TRACKED As String = "IsSerialTracked"
                    Public Const IS_LOT_TRACKED As String = "IsLotTracked"
                    Public Const ALLOW_DUPLICATE_SERIAL_NO As String = "AllowDuplicateSerialNo"
                    Public Const IS_LOT_USE_BY_DATE_REQD As String = "IsLotUseByDateReqd"
                    Public Const ALLOW_TRACKING_ON_STOCK_IN As String = "AllowTrackingOnStockIn"
                    Public Const ALLOW_TRACKING_ON_STOCK_OUT As String = "AllowTrackingOnStockOut"
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    Public Const PRODUCT_GROUP_ID As String = "ProductGroupId"
                    Public Const COSTING_METHOD_ID As String = "CostingMethodId"
                    Public Const INVENTORY_POST_BY_METHOD_ID As String = "InventoryPostByMethodId"
                    ''' <summary>
                    ''' MassValue and VolumeValue each sit beside a unit id column, MassUnitId and
                    ''' VolumeUnitId. A value read without its unit column carries no unit in this
                    ''' data.
                    ''' </summary>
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
                    Public Const BACK_TO_BACK_ORDERING_METHOD_ID As String = "BackToBackOrderingMethodId"
                    Public Const ALLOW_UNIT_COST_EDIT As String = "AllowUnitCostEdit"
                    Public Const MINIMUM_MARKUP As String = "MinimumMarkup"
                    ''' <summary>
                    ''' MinimumMarkup here is a single column, while the price classes have
                    ''' MinimumMarkupPercentage and MaximumMarkupPercentage. The texts differ and
                    ''' cannot be swapped.
                    ''' </summary>
                    Public Const MINIMUM_INVENTORY_MARKUP_METHOD_ID As String = "MinimumInventoryMarkupMethodId"
                    Public Const PRINT_LABELS As String = "PrintLabels"
                    Public Const ALLOW_SALES_PICK As String = "AllowSalesPick"
                    Public Const ALLOW_SALES As String = "AllowSales"
                    Public Const ALLOW_PURCHASES As String = "AllowPurchases"
                    Public Const ALLOW_JOBS As String = "AllowJobs"
                    Public Const ALLOW_SERVICE As String = "AllowService"
                    Public Const ALLOW_INVENTORY As String = "AllowInventory"
                    Public Const STOCK_REPLENISHMENT_OPTION_ID As String = "StockReplenishmentOptionId"
                    Public Const STOP_SALES_ORDERS As String = "StopSalesOrders"
                    Public Const STOP_PURCHASE_ORDERS As String = "StopPurchaseOrders"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Per-location settings for a structured product. The columns mirror PRODUCT_LOCATION
            ''' under StructuredProductLocationId and StructuredProductId.
            ''' </summary>
            Public Class STRUCTURED_PRODUCT_LOCATION

                Public Const TABLE_NAME As String = "[ic].[StructuredProductLocation]"

                Public Class FIELDS

                    Public Const STRUCTURED_PRODUCT_LOCATION_ID As String = "StructuredProductLocationId"
                    Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const BIN_NO As String = "BinNo"
                    Public Const REORDER_LEVEL As String = "ReorderLevel"
                    Public Const MAXIMUM_LEVEL As String = "MaximumLevel"
                    Public Const DAYS_TO_DELIVER As String = "DaysToDeliver"
                    Public Const ALLOW_SALES As String = "AllowSales"
                    Public Const ALLOW_PURCHASES As String = "AllowPurchases"
                    Public Const ALLOW_JOBS As String = "AllowJobs"
                    Public Const ALLOW_SERVICE As String = "AllowService"
                    Public Const ALLOW_INVENTORY As String = "AllowInventory"
                    Public Const ALTERNATE_PURCHASE_LOCATION_ID As String = "AlternatePurchaseLocationId"
                    Public Const LAST_PURCHASE_COST As String = "LastPurchaseCost"

                End Class

            End Class

            ''' <summary>
            ''' Price-scale rows for a structured product. The columns mirror PRODUCT_PRICE under
            ''' StructuredProductPriceId and StructuredProductId.
            ''' </summary>
            Public Class STRUCTURED_PRODUCT_PRICE

                Public Const TABLE_NAME As String = "[ic].[StructuredProductPrice]"

                Public Class FIELDS

                    Public Const STRUCTURED_PRODUCT_PRICE_ID As String = "StructuredProductPriceId"
                    Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                    Public Const PRICE_SCALE_ID As String = "PriceScaleId"
                    Public Const PRICE As String = "Price"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const USE_MARKUP_PERCENTAGE As String = "UseMarkupPercentage"
                    Public Const USE_MARKUP_RANGE As String = "UseMarkupRange"
                    Public Const MARKUP_COSTING_METHOD_ID As String = "MarkupCostingMethodId"
                    Public Const MARKUP_PERCENTAGE As String = "MarkupPercentage"
                    Public Const MINIMUM_MARKUP_PERCENTAGE As String = "MinimumMarkupPercentage"
                    Public Const MAXIMUM_MARKUP_PERCENTAGE As String = "MaximumMarkupPercentage"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Supplier rows for a structured product. It shares the first columns of
            ''' PRODUCT_SUPPLIER but has no unit-of-measure, quantity or DaysToDeliver constants.
            ''' Code copied from the product supplier must drop those names.
            ''' </summary>
            Public Class STRUCTURED_PRODUCT_SUPPLIER

                Public Const TABLE_NAME As String = "[ic].[StructuredProductSupplier]"

                Public Class FIELDS

                    Public Const STRUCTURED_PRODUCT_SUPPLIER_ID As String = "StructuredProductSupplierId"
                    Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const CODE As String = "Code"
                    Public Const NOTES As String = "Notes"
                    Public Const IS_BACK_TO_BACK_SUPPLIER As String = "IsBackToBackSupplier"
                    Public Const SUPPLIER_PRIORITY As String = "SupplierPriority"

                End Class

            End Class

            ''' <summary>
            ''' Units of measure for a structured product, with the same IsDefault, CanSell and
            ''' CanPurchase texts as PRODUCT_UNIT_OF_MEASURE.
            ''' </summary>
            Public Class STRUCTURED_PRODUCT_UNIT_OF_MEASURE

                Public Const TABLE_NAME As String = "[ic].[StructuredProductUnitOfMeasure]"

                Public Class FIELDS

                    Public Const STRUCTURED_PRODUCT_UNIT_OF_MEASURE_ID As String = "StructuredProductUnitOfMeasureId"
                    Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                    Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                    Public Const IS_DEFAULT As String = "IsDefault"
                    Public Const CAN_SELL As String = "CanSell"
                    Public Const CAN_PURCHASE As String = "CanPurchase"

                End Class

            End Class

            ''' <summary>
            ''' Structure types. StructureTypeId matches the column text used by STRUCTURE and
            ''' PRODUCT_STRUCTURE_SEGMENT, and Mask is a column that appears only in this table
            ''' here.
            ''' </summary>
            Public Class STRUCTURE_TYPE

                Public Const TABLE_NAME As String = "[ic].[StructureType]"

                Public Class FIELDS

                    Public Const STRUCTURE_TYPE_ID As String = "StructureTypeId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const MASK As String = "Mask"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Transfer header. TransferId is also the link text on TRANSFER_LINE. LandedCost
            ''' appears on both header and line, so a query over both must alias at least one of
            ''' them.
            ''' </summary>
            Public Class TRANSFER

                Public Const TABLE_NAME As String = "[ic].[Transfer]"

                Public Class FIELDS

                    Public Const TRANSFER_ID As String = "TransferId"
                    Public Const TRANSFER_NUMBER As String = "TransferNumber"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const BATCH_NO As String = "BatchNo"
                    ''' <summary>
                    ''' LandedCostCalculationMethodId sits on the header only. TRANSFER_LINE carries
                    ''' LandedCost but has no method column named here.
                    ''' </summary>
                    Public Const LANDED_COST_CALCULATION_METHOD_ID As String = "LandedCostCalculationMethodId"
                    Public Const LANDED_COST As String = "LandedCost"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Transfer lines. They carry quantity, unit-of-measure factor, cost and landed cost,
            ''' plus job, service request, cost category, cost centre, stage and charge columns.
            ''' </summary>
            Public Class TRANSFER_LINE

                Public Const TABLE_NAME As String = "[ic].[TransferLine]"

                Public Class FIELDS

                    Public Const TRANSFER_LINE_ID As String = "TransferLineId"
                    Public Const TRANSFER_ID As String = "TransferId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const TRANSFER_TYPE_ID As String = "TransferTypeId"
                    ''' <summary>
                    ''' FromLocation and ToLocation have no Id suffix, unlike LocationId in the
                    ''' other tables. A generic join built on the LocationId constant will not find
                    ''' these columns.
                    ''' </summary>
                    Public Const FROM_LOCATION As String = "FromLocation"
                    Public Const TO_LOCATION As String = "ToLocation"
                    Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                    ''' <summary>
                    ''' UnitOfMeasureFactor is stored per line beside UnitOfMeasureId and Quantity.
                    ''' Code reading quantities from this table has the factor available in the same
                    ''' row.
                    ''' </summary>
                    Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                    Public Const QUANTITY As String = "Quantity"
                    Public Const COST As String = "Cost"
                    Public Const LANDED_COST As String = "LandedCost"
                    Public Const NOTES As String = "Notes"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const JOB_ID As String = "JobId"
                    Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                    Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                    Public Const COST_CENTRE_ID As String = "CostCentreId"
                    Public Const STAGE_ID As String = "StageId"
                    Public Const CHARGE As String = "Charge"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Unit of measure master. BaseUnitOfMeasureId is a column distinct from the row's own
            ''' UnitOfMeasureId, and NumberOfUnits is a separate column beside them.
            ''' </summary>
            Public Class UNIT_OF_MEASURE

                Public Const TABLE_NAME As String = "[ic].[UnitOfMeasure]"

                Public Class FIELDS

                    Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const NUMBER_OF_UNITS As String = "NumberOfUnits"
                    Public Const BASE_UNIT_OF_MEASURE_ID As String = "BaseUnitOfMeasureId"
                    Public Const IS_SYSTEM_RECORD As String = "IsSystemRecord"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

        End Class

        Partial Public Class VIEWS

            ''' <summary>
            ''' Views expose VIEW_NAME instead of TABLE_NAME. Code that reads a TABLE_NAME constant
            ''' generically will not pick up these classes without handling both names.
            ''' </summary>
            Public Class PRODUCT_BALANCE_EXPANDED

                Public Const VIEW_NAME As String = "[ic].[ProductBalanceExpanded]"

                ''' <summary>
                ''' No key column of the view's own is named. ProductId and LocationId are the only
                ''' id columns here, next to the quantity and back-order columns.
                ''' </summary>
                Public Class FIELDS

                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const QUANTITY As String = "Quantity"
                    Public Const CUSTOMER_BACK_ORDER As String = "CustomerBackOrder"
                    Public Const SUPPLIER_BACK_ORDER As String = "SupplierBackOrder"
                    Public Const QUANTITY_ALLOCATED As String = "QuantityAllocated"
                    Public Const QUANTITY_AVAILABLE As String = "QuantityAvailable"
                    Public Const MANUFACTURE_BACK_ORDER As String = "ManufactureBackOrder"

                End Class

            End Class

            ''' <summary>
            ''' Same column texts as PRODUCT_BALANCE_EXPANDED, plus QuantityManufacturable. A reader
            ''' written for the other view can be reused here by adding this single column.
            ''' </summary>
            Public Class PRODUCT_BALANCE_EXPANDED_WITH_MANUFACTURABLE

                Public Const VIEW_NAME As String = "[ic].[ProductBalanceExpandedWithManufacturable]"

                Public Class FIELDS

                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const QUANTITY As String = "Quantity"
                    Public Const CUSTOMER_BACK_ORDER As String = "CustomerBackOrder"
                    Public Const SUPPLIER_BACK_ORDER As String = "SupplierBackOrder"
                    Public Const QUANTITY_ALLOCATED As String = "QuantityAllocated"
                    Public Const QUANTITY_AVAILABLE As String = "QuantityAvailable"
                    Public Const QUANTITY_MANUFACTURABLE As String = "QuantityManufacturable"
                    Public Const MANUFACTURE_BACK_ORDER As String = "ManufactureBackOrder"

                End Class

            End Class

            Partial Public Class DEFAULTS_EXPANDED

                ''' <summary>
                ''' DEFAULTS_EXPANDED is Partial and, in this declaration, holds only its bracketed,
                ''' schema-qualified view name with no FIELDS class.
                ''' </summary>
                Public Const VIEW_NAME As String = "[ic].[DefaultsExpanded]"

            End Class

        End Class

    End Class

End Namespace
