' Holds string constants that name database objects in the ic schema and their columns, so callers
' can use a qualified constant instead of repeating literal text. Views sit under VIEWS and expose
' VIEW_NAME, parameter types sit under TYPES and expose TYPE_NAME, and each object's column names
' sit in its own nested FIELDS class. That nesting scopes every name, so PRODUCT_CODE or NOTES can
' appear under several objects and a caller picks one by its full path, such as
' IC.VIEWS.PRODUCT_PRICE_EXPORT.FIELDS.PRICE. IC, VIEWS, TYPES and the object classes are Partial,
' so other declarations of the same classes can add members beside these.
Namespace Core.Data.Constants
Partial Public Class IC

    Partial Public Class VIEWS

        Partial Public Class PRODUCT_UNIT_OF_MEASURE_EXPORT
            Partial Public Class FIELDS
                ''' <summary>
                ''' Each value is the exact column text the query side must match, while the
                ''' constant name is only the VB handle. Renaming a constant leaves the SQL text as
                ''' it is, but editing a value changes which column is read. Const values are copied
                ''' into the code that uses them at compile time, so other assemblies that reference
                ''' them keep the old text until they are rebuilt.
                ''' </summary>
                Public Const PRODUCT_UNIT_OF_MEASURE_ID = "ProductUnitOfMeasureId"
                Public Const PRODUCT_CODE = "ProductCode"
                Public Const PRODUCT_DESCRIPTION = "ProductDescription"
                Public Const UNIT_OF_MEASURE_CODE = "UnitOfMeasureCode"
                Public Const UNIT_OF_MEASURE_DESCRIPTION = "UnitOfMeasureDescription"
                Public Const CAN_SELL = "CanSell"
                Public Const CAN_PURCHASE = "CanPurchase"

            End Class
        End Class

        Partial Public Class PRODUCT_PRICE_EXPORT
            ''' <summary>
            ''' The unique name for this schema object
            ''' </summary>
            Public Const VIEW_NAME = "[ic].[ProductPriceExport]"

            Partial Class FIELDS

                ''' <summary>
                ''' This export lists currency, tax, product group and sort values as code and
                ''' description pairs rather than ids. The price update type further down is keyed
                ''' by ProductPriceId and takes TaxCodeId, so data read through these names cannot
                ''' be written back column for column.
                ''' </summary>
                Public Const PRODUCT_PRICE_ID = "ProductPriceId"
                Public Const PRODUCT_CODE = "ProductCode"
                Public Const PRODUCT_DESCRIPTION = "ProductDescription"
                Public Const PRICE_SCALE_CODE = "PriceScaleCode"
                Public Const PRICE_SCALE_DESCRIPTION = "PriceScaleDescription"
                Public Const PRICE = "Price"
                Public Const CURRENCY_CODE = "CurrencyCode"
                Public Const CURRENCY_DESCRIPTION = "CurrencyDescription"
                Public Const IS_ACTIVE = "IsActive"
                Public Const LAST_COST = "LastCost"
                Public Const STANDARD_COST = "StandardCost"
                Public Const SALES_TAX_CODE = "SalesTaxCode"
                Public Const SALES_TAX_CODE_DESCRIPTION = "SalesTaxCodeDescription"
                Public Const PURCHASES_TAX_CODE = "PurchasesTaxCode"
                Public Const PURCHASES_TAX_CODE_DESCRIPTION = "PurchasesTaxCodeDescription"
                Public Const COSTING_METHOD = "CostingMethod"
                Public Const PRODUCT_GROUP_CODE = "ProductGroupCode"
                Public Const PRODUCT_GROUP_DESCRIPTION = "ProductGroupDescription"
                Public Const SORT_CODE = "SortCode"
                Public Const SORT_CODE_DESCRIPTION = "SortCodeDescription"
                Public Const TAX_CODE = "TaxCode"
                Public Const TAX_CODE_DESCRIPTION = "TaxCodeDescription"
                ''' <summary>
                ''' These six markup names share their text with the out-of-range update type below,
                ''' except MarkupCostingMethod, which that type names MarkupCostingMethodId. Code
                ''' that copies values between the two therefore needs an explicit mapping for that
                ''' one column.
                ''' </summary>
                Public Const USE_MARKUP_PERCENTAGE = "UseMarkupPercentage"
                Public Const USE_MARKUP_RANGE = "UseMarkupRange"
                Public Const MARKUP_COSTING_METHOD = "MarkupCostingMethod"
                Public Const MARKUP_PERCENTAGE = "MarkupPercentage"
                Public Const MINIMUM_MARKUP_PERCENTAGE = "MinimumMarkupPercentage"
                Public Const MAXIMUM_MARKUP_PERCENTAGE = "MaximumMarkupPercentage"
            End Class
        End Class

        Partial Public Class PRODUCT_CUSTOMER_EXPORT
            ''' <summary>
            ''' The unique name for this schema object
            ''' </summary>
            Public Const VIEW_NAME = "[ic].[ProductCustomerExport]"

            Partial Class FIELDS

                ''' <summary>
                ''' VB identifiers are case-insensitive, so the mixed-case PRODUCT_Customer_ID is
                ''' the same name as PRODUCT_CUSTOMER_ID wherever it is referenced. It cannot be
                ''' declared again under the other casing inside this FIELDS class.
                ''' </summary>
                Public Const PRODUCT_Customer_ID = "ProductCustomerId"
                Public Const PRODUCT_CODE = "ProductCode"
                Public Const PRODUCT_DESCRIPTION = "ProductDescription"
                Public Const CUSTOMER_CODE = "CustomerCode"
                ''' <summary>
                ''' The constant name says description, but the value is the column CustomerName.
                ''' Use this value when matching a column by its text.
                ''' </summary>
                Public Const CUSTOMER_DESCRIPTION = "CustomerName"
                ''' <summary>
                ''' CODE is a separate column from ProductCode and CustomerCode. Its value "Code" is
                ''' also used under the supplier classes, each time scoped to its own FIELDS.
                ''' </summary>
                Public Const CODE = "Code"
                Public Const UNIT_OF_MEASURE_CODE = "UnitOfMeasureCode"
                Public Const UNIT_OF_MEASURE_DESCRIPTION = "UnitOfMeasureDescription"
                Public Const NOTES = "Notes"
            End Class
        End Class

#Region "Product Supplier"

        Partial Public Class PRODUCT_SUPPLIER_EXPORT
            ''' <summary>
            ''' The unique name for this schema object
            ''' </summary>
            Public Const VIEW_NAME = "[ic].[ProductSupplierExport]"

            Partial Class FIELDS

                ''' <summary>
                ''' The export identifies product, supplier and unit of measure by code and
                ''' description. The import class further down uses ProductId, SupplierId and
                ''' UnitOfMeasureId, so an import has to resolve codes to ids before it can fill
                ''' those columns.
                ''' </summary>
                Public Const PRODUCT_SUPPLIER_ID = "ProductSupplierId"
                Public Const PRODUCT_CODE = "ProductCode"
                Public Const PRODUCT_DESCRIPTION = "ProductDescription"
                Public Const SUPPLIER_CODE = "SupplierCode"
                ''' <summary>
                ''' As with the customer export, SUPPLIER_DESCRIPTION reads the column SupplierName.
                ''' </summary>
                Public Const SUPPLIER_DESCRIPTION = "SupplierName"
                Public Const CODE = "Code"
                Public Const NOTES = "Notes"
                Public Const IS_BACK_TO_BACK_SUPPLIER = "IsBackToBackSupplier"
                Public Const SUPPLIER_PRIORITY = "SupplierPriority"
                Public Const UNIT_OF_MEASURE_CODE = "UnitOfMeasureCode"
                Public Const UNIT_OF_MEASURE_DESCRIPTION = "UnitOfMeasureDescription"

            End Class
        End Class

        Partial Public Class PRODUCT_SUPPLIER_EXPANDED
            ''' <summary>
            ''' The unique name for this schema object
            ''' </summary>
            Public Const VIEW_NAME = "[ic].[ProductSupplierExpanded]"

            Partial Class FIELDS

                ''' <summary>
                ''' Unlike the export, this expanded view carries ProductId and SupplierId beside
                ''' the codes and descriptions. It adds StructuredProductId and two unit of measure
                ''' quantity columns.
                ''' </summary>
                Public Const PRODUCT_SUPPLIER_ID = "ProductSupplierId"
                Public Const PRODUCT_ID = "ProductId"
                Public Const SUPPLIER_ID = "SupplierId"
                Public Const PRODUCT_CODE = "ProductCode"
                Public Const PRODUCT_DESCRIPTION = "ProductDescription"
                Public Const STRUCTURED_PRODUCT_ID = "StructuredProductId"
                Public Const SUPPLIER_CODE = "SupplierCode"
                ''' <summary>
                ''' The value is SupplierName again, matching the other supplier classes.
                ''' </summary>
                Public Const SUPPLIER_DESCRIPTION = "SupplierName"
                Public Const CODE = "Code"
                Public Const NOTES = "Notes"
                Public Const IS_BACK_TO_BACK_SUPPLIER = "IsBackToBackSupplier"
                Public Const SUPPLIER_PRIORITY = "SupplierPriority"
                Public Const UNIT_OF_MEASURE_QUANTITY = "UnitOfMeasureQuantity"
                Public Const UNIT_OF_MEASURE_MINIMUM_QUANTITY = "UnitOfMeasureMinimumQuantity"
                Public Const UNIT_OF_MEASURE_CODE = "UnitOfMeasureCode"
                Public Const UNIT_OF_MEASURE_DESCRIPTION = "UnitOfMeasureDescription"
            End Class
        End Class

        Partial Public Class PRODUCT_SUPPLIER_IMPORT
            ''' <summary>
            ''' The unique name for this schema object
            ''' </summary>
            Public Const VIEW_NAME = "[ic].[ProductSupplierImport]"

            Partial Public Class FIELDS
                ''' <summary>
                ''' This class has four columns, all ids apart from Code. Code is the only one whose
                ''' value is also among the export's columns.
                ''' </summary>
                Public Const PRODUCT_ID = "ProductId"
                Public Const SUPPLIER_ID = "SupplierId"
                Public Const CODE = "Code"
                Public Const UNIT_OF_MEASURE_ID = "UnitOfMeasureId"
            End Class

        End Class

#End Region

        Partial Public Class PRODUCT_BARCODE_EXPORT
            ''' <summary>
            ''' The unique name for this schema object
            ''' </summary>
            Public Const VIEW_NAME = "[ic].[ProductBarcodeExport]"

            Partial Class FIELDS

                ''' <summary>
                ''' The constant PRODUCT_BARCODE maps to the column Barcode and not to
                ''' ProductBarcode. Only PRODUCT_BARCODE_ID carries the Product prefix in its value.
                ''' </summary>
                Public Const PRODUCT_BARCODE_ID = "ProductBarcodeId"
                Public Const PRODUCT_BARCODE = "Barcode"
                Public Const PRODUCT_CODE = "ProductCode"
                Public Const PRODUCT_DESCRIPTION = "ProductDescription"
                Public Const UNIT_OF_MEASURE_CODE = "UnitOfMeasureCode"
                Public Const UNIT_OF_MEASURE_DESCRIPTION = "UnitOfMeasureDescription"
                Public Const LOCATION_CODE = "LocationCode"
                Public Const LOCATION_DESCRIPTION = "LocationDescription"

            End Class

        End Class

        Partial Public Class STOCK_TAKE_LINE_EXPANDED
            ''' <summary>
            ''' The unique name for this schema object
            ''' </summary>
            Public Const VIEW_NAME = "[ic].[StockTakeLineExpanded]"

            Partial Class FIELDS

                ''' <summary>
                ''' The columns down to LastModifiedOn refer to product and location only by id.
                ''' </summary>
                Public Const STOCKTAKE_LINE_ID = "StocktakeLineId"
                Public Const STOCKTAKE_ID = "StocktakeId"
                Public Const PRODUCT_ID = "ProductId"
                Public Const LOCATION_ID = "LocationId"
                Public Const LINE_NO = "LineNo"
                Public Const QUANTITY = "Quantity"
                Public Const QUANTITY_ON_HAND = "QuantityOnHand"
                Public Const VALUE_ON_HAND = "ValueOnHand"
                Public Const UNIT_COST = "UnitCost"
                Public Const ORIGINAL_UNIT_COST = "OriginalUnitCost"
                Public Const NOTES = "Notes"
                Public Const IS_COUNTED = "IsCounted"
                Public Const LAST_MODIFIED_BY = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON = "LastModifiedOn"

                ''' <summary>
                ''' RECORD_STAMP stands apart from the line columns above and the lookup columns
                ''' below. It is declared the same way under TRANSFER_LINE_EXPANDED.
                ''' </summary>
                Public Const RECORD_STAMP = "RecordStamp"

                ''' <summary>
                ''' These are the code and description columns for the product and location ids
                ''' listed above. They let a reader show names without a further lookup.
                ''' </summary>
                Public Const PRODUCT_CODE = "ProductCode"
                Public Const PRODUCT_DESCRIPTION = "ProductDescription"
                Public Const LOCATION_CODE = "LocationCode"
                Public Const LOCATION_DESCRIPTION = "LocationDescription"

            End Class

        End Class

        Partial Public Class TRANSFER_LINE_EXPANDED
            ''' <summary>
            ''' The unique name for this schema object
            ''' </summary>
            Public Const VIEW_NAME = "[ic].[TransferLineExpanded]"

            Partial Class FIELDS

                ''' <summary>
                ''' FromLocation and ToLocation lack the Id suffix that the other reference columns
                ''' here use. Match them by these exact values.
                ''' </summary>
                Public Const TRANSFER_LINE_ID = "TransferLineId"
                Public Const TRANSFER_ID = "TransferId"
                Public Const PRODUCT_ID = "ProductId"
                Public Const TRANSFER_TYPE_ID = "TransferTypeId"
                Public Const FROM_LOCATION = "FromLocation"
                Public Const TO_LOCATION = "ToLocation"
                Public Const UNIT_OF_MEASURE_ID = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR = "UnitOfMeasureFactor"
                Public Const QUANTITY = "Quantity"
                Public Const COST = "Cost"
                Public Const LANDED_COST = "LandedCost"
                Public Const LANDED_CHARGE = "LandedCharge"
                Public Const NOTES = "Notes"
                Public Const LINE_NO = "LineNo"
                Public Const JOB_ID = "JobId"
                Public Const COST_CATEGORY_ID = "CostCategoryId"
                Public Const COST_CENTRE_ID = "CostCentreId"
                Public Const STAGE_ID = "StageId"
                ''' <summary>
                ''' The line holds Cost, LandedCost, LandedCharge and Charge as four separately
                ''' named columns. Reading or writing one of them does not touch the others.
                ''' </summary>
                Public Const CHARGE = "Charge"

                Public Const RECORD_STAMP = "RecordStamp"

                ''' <summary>
                ''' Each job, location, unit of measure, cost category, cost centre and stage
                ''' reference appears here as a code and description pair, following the same layout
                ''' as the stock take view.
                ''' </summary>
                Public Const PRODUCT_CODE = "ProductCode"
                Public Const PRODUCT_DESCRIPTION = "ProductDescription"
                Public Const JOB_CODE = "JobCode"
                Public Const JOB_DESCRIPTION = "JobDescription"
                Public Const LOCATION_CODE = "LocationCode"
                Public Const LOCATION_DESCRIPTION = "LocationDescription"
                Public Const UNIT_OF_MEASURE_CODE = "UnitOfMeasureCode"
                Public Const UNIT_OF_MEASURE_DESCRIPTION = "UnitOfMeasureDescription"
                Public Const COST_CATEGORY_CODE = "CostCategoryCode"
                Public Const COST_CATEGORY_DESCRIPTION = "CostCategoryDescription"
                Public Const COST_CENTRE_CODE = "CostCentreCode"
                Public Const COST_CENTRE_DESCRIPTION = "CostCentreDescription"
                Public Const STAGE_CODE = "StageCode"
                Public Const STAGE_DESCRIPTION = "StageDescription"
            End Class

        End Class

    End Class

    Partial Public Class TYPES

        Partial Public Class LOT_NUMBER_UPDATE_PARAM
            ''' <summary>
            ''' The unique name for this schema object
            ''' </summary>
            Public Const TYPE_NAME = "[ic].[LotNumberUpdateParam]"

            ''' <summary>
            ''' The types under TYPES follow the same pattern as the views, with TYPE_NAME in place
            ''' of VIEW_NAME. These constants give names only and fix neither column order nor
            ''' column types.
            ''' </summary>
            Public Class FIELDS

                ''' <summary>
                ''' Most of these names are shared with the serial number type below. Only LotNumber
                ''' appears here and not there, while that type adds SerialNumberId, SerialNumber,
                ''' DestinationProductId and IsAvailable, and holds LotNumberId as a reference
                ''' rather than as its key.
                ''' </summary>
                Public Const LOT_NUMBER_ID As String = "LotNumberId"
                Public Const SOURCE_ID As String = "SourceId"
                Public Const LOT_NUMBER As String = "LotNumber"
                Public Const USE_BY_DATE As String = "UseByDate"
                Public Const SOURCE_PRODUCT_ID As String = "SourceProductId"
                Public Const SOURCE_LOCATION_ID As String = "SourceLocationId"
                Public Const DESTINATION_LOCATION_ID As String = "DestinationLocationId"
                Public Const QUANTITY As String = "Quantity"
                Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                Public Const TRANSACTION_LINE_ID As String = "TransactionLineId"
                Public Const CHILD_LINE_ID As String = "ChildLineId"
                Public Const IS_SAVED As String = "IsSaved"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const JOB_ID As String = "JobId"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const SERVICE_ITEM_ID As String = "ServiceItemId"
                Public Const IS_DELETED As String = "IsDeleted"
                Public Const UNIT_COST As String = "UnitCost"
            End Class

        End Class

        Partial Public Class SERIAL_NUMBER_UPDATE_PARAM
            ''' <summary>
            ''' The unique name for this schema object
            ''' </summary>
            Public Const TYPE_NAME = "[ic].[SerialNumberUpdateParam]"
            Public Class FIELDS

                ''' <summary>
                ''' SOURCE_ID through UNIT_COST largely repeat the lot number type's values. Code
                ''' that fills both types can share those column names but has to handle
                ''' SerialNumber, DestinationProductId and IsAvailable separately.
                ''' </summary>
                Public Const SERIAL_NUMBER_ID As String = "SerialNumberId"
                Public Const SERIAL_NUMBER As String = "SerialNumber"
                Public Const SOURCE_ID As String = "SourceId"
                Public Const LOT_NUMBER_ID As String = "LotNumberId"
                Public Const USE_BY_DATE As String = "UseByDate"
                Public Const SOURCE_PRODUCT_ID As String = "SourceProductId"
                Public Const DESTINATION_PRODUCT_ID As String = "DestinationProductId"
                Public Const SOURCE_LOCATION_ID As String = "SourceLocationId"
                Public Const DESTINATION_LOCATION_ID As String = "DestinationLocationId"
                Public Const QUANTITY As String = "Quantity"
                Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                Public Const TRANSACTION_LINE_ID As String = "TransactionLineId"
                Public Const CHILD_LINE_ID As String = "ChildLineId"
                ''' <summary>
                ''' IS_AVAILABLE exists only in the serial type, beside the IsSaved and IsDeleted
                ''' flags that both types carry.
                ''' </summary>
                Public Const IS_AVAILABLE As String = "IsAvailable"
                Public Const IS_SAVED As String = "IsSaved"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const JOB_ID As String = "JobId"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const SERVICE_ITEM_ID As String = "ServiceItemId"
                Public Const IS_DELETED As String = "IsDeleted"
                Public Const UNIT_COST As String = "UnitCost"
            End Class

        End Class

#Region "Product Price"

        Partial Public Class PRODUCT_PRICE_UPDATE_PARAM
            ''' <summary>
            ''' The unique name for this schema object
            ''' </summary>
            Public Const TYPE_NAME = "[ic].[ProductPriceUpdateParam]"

            Partial Class FIELDS
                ''' <summary>
                ''' This price update type is keyed by ProductId and carries only Price. The
                ''' out-of-range type below is keyed by ProductPriceId instead, so the two address
                ''' prices at different keys.
                ''' </summary>
                Public Const PRODUCT_ID = "ProductId"
                Public Const PRICE = "Price"
            End Class

        End Class

        Partial Public Class PRODUCT_PRICE_OUT_OF_RANGE_UPDATE_PARAM
            ''' <summary>
            ''' The unique name for this schema object
            ''' </summary>
            Public Const TYPE_NAME = "[ic].[ProductPriceOutOfRangeUpdateParam]"

            Partial Class FIELDS
                ''' <summary>
                ''' The update is keyed by ProductPriceId, which is the same key column the price
                ''' export exposes. Rows read from that export can therefore be matched by id.
                ''' </summary>
                Public Const PRODUCT_PRICE_ID = "ProductPriceId"
                Public Const PRICE = "Price"
                Public Const USE_MARKUP_PERCENTAGE = "UseMarkupPercentage"
                Public Const USE_MARKUP_RANGE = "UseMarkupRange"
                ''' <summary>
                ''' The value ends in Id here, while the price export names the same setting
                ''' MarkupCostingMethod.
                ''' </summary>
                Public Const MARKUP_COSTING_METHOD_ID = "MarkupCostingMethodId"
                Public Const MARKUP_PERCENTAGE = "MarkupPercentage"
                Public Const MINIMUM_MARKUP_PERCENTAGE = "MinimumMarkupPercentage"
                Public Const MAXIMUM_MARKUP_PERCENTAGE = "MaximumMarkupPercentage"
                ''' <summary>
                ''' The update takes TaxCodeId, whereas the price export offers TaxCode and
                ''' TaxCodeDescription.
                ''' </summary>
                Public Const TAX_CODE_ID = "TaxCodeId"
            End Class

        End Class

#End Region

    End Class

End Class
End Namespace
