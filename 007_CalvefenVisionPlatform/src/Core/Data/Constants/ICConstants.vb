' Names the stored routines of the [ic] database schema in one place: each routine's name, the
' names of its parameters and, where given, the names of the columns it returns. Each routine has
' its own nested class under STORED_PROCS. ROUTINE_NAME holds the schema-qualified name in SQL
' Server's bracketed form, PARAMETERS holds the '@'-prefixed names to bind, and FIELDS holds
' column names to read back. Texts such as "@ProductId" recur across routines, so callers go
' through the full path, for example IC.STORED_PROCS.GET_PRODUCT_PRICES.PARAMETERS.PRODUCT_ID,
' which keeps routine and name together. Every member is a compile-time constant, so there is no
' shared state and no call order.
Namespace Core.Data.Constants

    Partial Public Class IC

        Partial Public Class STORED_PROCS
            Partial Public Class GET_MANUFACTURE_HISTORY_LINES

                ''' <summary>
                ''' Parameter names for the manufacture history lines routine. The '@' is already
                ''' part of each text, so callers must not add another. By its summary, ID takes a
                ''' Guid, while the ids of the other routines here are summarised as Integer or
                ''' Int32, so a caller cannot reuse an integer id for it. START_DATE and END_DATE
                ''' have the same texts as the date pair of GET_TRANSACTION_HISTORY and of both
                ''' saved transaction lines routines, so one step that binds a date range can serve
                ''' all of them.
                ''' </summary>
                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.Guid
                    ''' </summary>
                    Public Const ID As String = "@Id"

                    ''' <summary>
                    ''' System.DateTime
                    ''' </summary>
                    Public Const START_DATE As String = "@StartDate"

                    ''' <summary>
                    ''' System.DateTime
                    ''' </summary>
                    Public Const END_DATE As String = "@EndDate"

                    ''' <summary>
                    ''' System.Short
                    ''' </summary>
                    Public Const OBJECT_TYPE As String = "@ObjectType"

                    ''' <summary>
                    ''' System.Short
                    ''' </summary>
                    Public Const TRANSACTION_TYPE As String = "@TransactionType"

                End Class

                ''' <summary>
                ''' Column names for reading the rows this routine returns. They carry no '@', which
                ''' keeps them apart from the PARAMETERS texts. Lookups go by the value, and several
                ''' names differ from it: ORDER_ID reads "SalesOrderId" and ASSEMBLY_CODE reads
                ''' "ProductCode". PARTY_ID, PARTY_DESCRIPTION and PARTY_CODE hold the same texts as
                ''' CUSTOMER_ID, CUSTOMER_NAME and CUSTOMER_CODE, so both sets read the very same
                ''' columns. A row whose CustomerId is 42 gives 42 through either PARTY_ID or
                ''' CUSTOMER_ID. The summaries give the .NET type to convert each column value to.
                ''' </summary>
                Public Class FIELDS

                    ''' <summary>
                    ''' System.Integer
                    ''' </summary>
                    Public Const TRANSACTION_ID = "TransactionId"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const TRANSACTION_NUMBER = "TransactionNumber"

                    ''' <summary>
                    ''' System.Integer
                    ''' </summary>
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"

                    ''' <summary>
                    ''' System.DateTime
                    ''' </summary>
                    Public Const TRANSACTION_DATE As String = "TransactionDate"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const TRANSACTION_DESCRIPTION As String = "TransactionDescription"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const DESCRIPTION As String = "Description"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const NOTES As String = "Notes"


                    ''' <summary>
                    ''' System.Integer
                    ''' </summary>
                    Public Const CUSTOMER_ID As String = "CustomerId"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const CUSTOMER_NAME As String = "CustomerName"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const CUSTOMER_CODE As String = "CustomerCode"

                    ''' <summary>
                    ''' System.Integer
                    ''' </summary>
                    Public Const PARTY_ID As String = "CustomerId"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const PARTY_DESCRIPTION As String = "CustomerName"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const PARTY_CODE As String = "CustomerCode"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const CREATED_BY As String = "CreatedBy"

                    ''' <summary>
                    ''' System.DateTime
                    ''' </summary>
                    Public Const CREATED_ON As String = "CreatedOn"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"

                    ''' <summary>
                    ''' System.DateTime
                    ''' </summary>
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"

                    ''' <summary>
                    ''' System.Boolean
                    ''' </summary>
                    Public Const IS_POSTED As String = "IsPosted"

                    ''' <summary>
                    ''' System.Integer
                    ''' </summary>
                    Public Const TRANSACTION_LINE_ID As String = "TransactionLineId"


                    ''' <summary>
                    ''' System.Integer
                    ''' </summary>
                    Public Const ASSEMBLY_ID As String = "AssemblyId"

                    ''' <summary>
                    ''' System.Short
                    ''' </summary>
                    Public Const LINE_NO As String = "LineNo"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const SOURCE_MANUFACTURE_ORDER_NUMBER As String = "SourceManufactureOrderNumber"

                    ''' <summary>
                    ''' System.Integer
                    ''' </summary>
                    Public Const ORDER_ID As String = "SalesOrderId"

                    ''' <summary>
                    ''' System.Integer
                    ''' </summary>
                    Public Const ORDER_LINE_ID As String = "SalesOrderLineId"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const QUANTITY_ORDERED As String = "QuantityOrdered"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const QUANTITY_ISSUED As String = "QuantityIssued"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const QUANTITY_RETURNED As String = "QuantityReturned"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const UNIT_COST As String = "UnitCost"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const TOTAL_COST As String = "TotalCost"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const CUSTOM_FIELDS As String = "CustomFields"

                    Public Const RECORD_STAMP As String = "RecordStamp"

                    ''' <summary>
                    ''' System.Boolean
                    ''' </summary>
                    Public Const IS_LINE_OUTSTANDING As String = "IsLineOutstanding"


                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const ASSEMBLY_CODE As String = "ProductCode"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const ASSEMBLY_DESCRIPTION As String = "ProductDescription"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const FROM_LOCATION_CODE As String = "FromLocationCode"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const FROM_LOCATION_DESCRIPTION As String = "FromLocationDescription"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const TO_LOCATION_CODE As String = "ToLocationCode"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const TO_LOCATION_DESCRIPTION As String = "ToLocationDescription"

                End Class

            End Class

            ''' <summary>
            ''' Pairs the routine that loads one manufacture order with its single parameter. A
            ''' caller binds MANUFACTURE_ORDER_ID and runs ROUTINE_NAME, and both texts come from
            ''' this one class.
            ''' </summary>
            Public Class GET_MANUFACTURE_ORDER

                ''' <summary>
                ''' The square brackets quote each part as a SQL Server identifier and are part of
                ''' the value. The text is therefore used as the command name exactly as written,
                ''' and every ROUTINE_NAME below follows the same "[ic].[name]" form.
                ''' </summary>
                Public Const ROUTINE_NAME = "[ic].[getManufactureOrder]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' SQL Server matches named parameters by their text, so this value must equal
                    ''' the name the routine declares. Editing it here without changing the routine
                    ''' makes the bound value go unmatched.
                    ''' </summary>
                    Public Const MANUFACTURE_ORDER_ID As String = "@ManufactureOrderId"

                End Class

            End Class

            Public Class GET_MANUFACTURE_RETURN

                Public Const ROUTINE_NAME = "[ic].[getManufactureReturn]"

                Public Class PARAMETERS

                    Public Const MANUFACTURE_RETURN_ID As String = "@ManufactureReturnId"

                End Class

            End Class

            Public Class GET_MANUFACTURE_STOCK

                Public Const ROUTINE_NAME = "[ic].[getManufactureStock]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' The only parameter of this routine named in the plural. No summary records
                    ''' its value type, so its shape is set by the routine itself.
                    ''' </summary>
                    Public Const MANUFACTURE_ORDERS As String = "@ManufactureOrders"

                    Public Const DEFAULT_SOURCE_LOCATION_ID As String = "@DefaultSourceLocationId"

                    Public Const DESTINATION_LOCATION_ID As String = "@DestinationLocationId"

                End Class

            End Class

            Public Class GET_PRICE_SCALE_UPDATE_WIZARD

                Public Const ROUTINE_NAME = "[ic].[getPriceScaleUpdateWizard]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.Integer
                    ''' </summary>
                    Public Const PRODUCT_ID As String = "@ProductId"

                    ''' <summary>
                    ''' System.Integer
                    ''' </summary>
                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"

                    ''' <summary>
                    ''' System.Integer
                    ''' </summary>
                    Public Const SORT_CODE_ID As String = "@SortCodeId"

                    ''' <summary>
                    ''' System.Integer
                    ''' </summary>
                    Public Const SOURCE_PRICE_SCALE_ID As String = "@SourcePriceScaleId"

                    ''' <summary>
                    ''' System.Integer
                    ''' </summary>
                    Public Const DESTINATION_PRICE_SCALE_ID As String = "@DestinationPriceScaleId"

                    ''' <summary>
                    ''' System.PriceMethodReference
                    ''' </summary>
                    Public Const PRICE_METHOD As String = "@PriceMethod"

                    ''' <summary>
                    ''' System.Boolean
                    ''' </summary>
                    Public Const ADD_PRICE_SCALE As String = "@AddPriceScale"

                End Class

            End Class

            Public Class GET_PRODUCT_CHANGE_LOG

                Public Const ROUTINE_NAME = "[ic].[getProductChangeLog]"

                Public Class PARAMETERS

                    Public Const PK_VALUE As String = "@PKValue"

                End Class

            End Class

            Public Class GET_STRUCTURED_PRODUCT_CHANGE_LOG

                Public Const ROUTINE_NAME = "[ic].[getStructuredProductChangeLog]"

                Public Class PARAMETERS

                    Public Const PK_VALUE As String = "@PKValue"

                End Class

            End Class

            Public Class GET_PRODUCT_SAVED_TRANSACTION_LINES

                Public Const ROUTINE_NAME = "[ic].[getProductSavedTransactionLines]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const PRODUCT_ID = "@ProductId"

                    ''' <summary>
                    ''' System.DateTime
                    ''' </summary>
                    Public Const START_DATE = "@StartDate"

                    ''' <summary>
                    ''' System.DateTime
                    ''' </summary>
                    Public Const END_DATE = "@EndDate"

                End Class

            End Class

            Public Class GET_STRUCTURED_PRODUCT_SAVED_TRANSACTION_LINES

                Public Const ROUTINE_NAME = "[ic].[getStructuredProductSavedTransactionLines]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const STRUCTURED_PRODUCT_ID = "@StructuredProductId"

                    ''' <summary>
                    ''' System.DateTime
                    ''' </summary>
                    Public Const START_DATE = "@StartDate"
                    ''' <summary>
                    ''' System.DateTime
                    ''' </summary>
                    Public Const END_DATE = "@EndDate"

                End Class

            End Class

            Public Class GET_PRODUCT_FINANCIAL

                Public Const ROUTINE_NAME = "[ic].[getProductFinancial]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const PRODUCT_ID = "@ProductId"

                End Class

            End Class

            Public Class GET_STRUCTURED_PRODUCT_FINANCIAL

                Public Const ROUTINE_NAME = "[ic].[getStructuredProductFinancial]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const STRUCTURED_PRODUCT_ID = "@StructuredProductId"

                End Class

            End Class

            Public Class GET_PRODUCT_INFO

                Public Const ROUTINE_NAME = "[ic].[getProductInfo]"

                Public Class PARAMETERS

                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"

                End Class

            End Class

            Public Class GET_PRODUCT_IN_PARENT_ASSEMBLIES_COUNT

                Public Const ROUTINE_NAME = "[ic].[getProductInParentAssembliesCount]"

                Public Class PARAMETERS

                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const PARENT_PRODUCT_ID As String = "@ParentProductId"

                End Class

            End Class

            Public Class GET_PRODUCT_LOCATIONS

                Public Const ROUTINE_NAME = "[ic].[getProductLocations]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const PRODUCT_ID = "@ProductId"

                End Class

            End Class

            Public Class GET_STRUCTURED_PRODUCT_LOCATIONS

                Public Const ROUTINE_NAME = "[ic].[getStructuredProductLocations]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const STRUCTURED_PRODUCT_ID = "@StructuredProductId"

                End Class

            End Class

            Public Class GET_STRUCTURED_PRODUCT_PRICES

                Public Const ROUTINE_NAME = "[ic].[getStructuredProductPrices]"

                Public Class PARAMETERS

                    Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"

                End Class

            End Class

            Public Class GET_PRODUCT_PRICES

                Public Const ROUTINE_NAME = "[ic].[getProductPrices]"

                Public Class PARAMETERS

                    Public Const PRODUCT_ID As String = "@ProductId"

                End Class

            End Class

            Public Class GET_PRODUCT_PRICES_INFO

                Public Const ROUTINE_NAME = "[ic].[getProductPricesInfo]"

                Public Class PARAMETERS

                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"

                End Class

            End Class

            Public Class GET_STRUCTURED_PRODUCT_PRODUCT_PRICES

                Public Const ROUTINE_NAME = "[ic].[getStructuredProductProductPrices]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const STRUCTURED_PRODUCT_ID = "@StructuredProductId"

                End Class

            End Class

            Public Class GET_PRODUCT_PRICES_FOR_PRODUCTS

                Public Const ROUTINE_NAME = "[ic].[getProductPricesForProducts]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' "@Products"
                    ''' </summary>
                    Public Const PRODUCTS As String = "@Products"

                End Class

            End Class

            ''' <summary>
            ''' Declares only a routine name and no PARAMETERS class, so nothing here gives a
            ''' parameter name to bind for it.
            ''' </summary>
            Public Class GET_PRODUCT_PRICES_OUT_OF_RANGE

                Public Const ROUTINE_NAME = "[ic].[getProductPricesOutOfRange]"

            End Class

            ''' <summary>
            ''' Declares only a routine name, like GET_PRODUCT_PRICES_OUT_OF_RANGE, with no
            ''' parameter names.
            ''' </summary>
            Public Class GET_PRODUCT_QUANTITY_ANALYTIC

                Public Const ROUTINE_NAME = "[ic].[getProductQuantityAnalytic]"

            End Class
            Public Class GET_PRODUCT_SALES_CHART

                Public Const ROUTINE_NAME = "[ic].[getProductSalesChart]"

                Public Class PARAMETERS

                    Public Const PRODUCT_ID As String = "@ProductId"

                    Public Const SYSTEM_DATE As String = "@SystemDate"

                End Class

            End Class

            Public Class GET_PRODUCT_SUMMARY

                Public Const ROUTINE_NAME = "[ic].[getProductSummary]"

                Public Class PARAMETERS

                    Public Const PRODUCT_ID As String = "@ProductId"

                End Class

            End Class

            Public Class GET_SALES_ORDER_HEADERS_FOR_MANUFACTURING

                Public Const ROUTINE_NAME = "[ic].[getSalesOrderHeadersForManufacturing]"

                Class PARAMETERS

                End Class

            End Class

            Public Class GET_SALES_ORDER_LINES_FOR_MANUFACTURING

                Public Const ROUTINE_NAME = "[ic].[getSalesOrderLinesForManufacturing]"

                Class PARAMETERS

                    Public Const SALES_ORDER_ID As String = "@SalesOrderId"

                End Class

            End Class

            Public Class GET_STRUCTURED_PRODUCT_SUMMARY

                Public Const ROUTINE_NAME = "[ic].[getStructuredProductSummary]"

                Public Class PARAMETERS

                    Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"

                End Class

            End Class

            Public Class GET_PRODUCT_SUPPLIER_SPECIAL_PRICE_DETAILS

                Public Const ROUTINE_NAME = "[ic].[getProductSupplierSpecialPriceDetails]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.Integer
                    ''' </summary>
                    Public Const PRODUCT_ID As String = "@ProductId"

                    ''' <summary>
                    ''' System.DateTime
                    ''' </summary>
                    Public Const SYSTEM_DATE As String = "@SystemDate"

                End Class

            End Class

            ''' <summary>
            ''' Fifteen names for the purchase price routine. Nine of them have exactly the same
            ''' texts as GET_SALES_PRICE: PRODUCT_ID, TRANSACTION_DATE, QUANTITY, USE_SPECIAL_PRICE,
            ''' PRICE, IS_SPECIAL_PRICE, CURRENCY_ID, EXCHANGE_RATE and USE_STRUCTURED_STOCK. The
            ''' supplier, unit of measure, location, IS_SYSTEM_PRICE and PRICE_INC names belong to
            ''' this routine only. UNIT_OF_MEASURE_ID and UNIT_OF_MEASURE_FACTOR are separate names,
            ''' so both must be bound for the routine to receive both.
            ''' </summary>
            Public Class GET_PURCHASE_PRICE

                Public Const ROUTINE_NAME = "[ic].[getPurchasePrice]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const SUPPLIER_ID = "@SupplierId"

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const PRODUCT_ID = "@ProductId"

                    ''' <summary>
                    ''' System.DateTime
                    ''' </summary>
                    Public Const TRANSACTION_DATE = "@TransactionDate"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const QUANTITY = "@Quantity"

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const UNIT_OF_MEASURE_ID = "@UnitOfMeasureId"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const UNIT_OF_MEASURE_FACTOR = "@UnitOfMeasureFactor"

                    ''' <summary>
                    ''' System.Boolean
                    ''' </summary>
                    Public Const USE_SPECIAL_PRICE = "@UseSpecialPrice"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const PRICE = "@Price"

                    ''' <summary>
                    ''' System.Boolean
                    ''' </summary>
                    Public Const IS_SPECIAL_PRICE = "@IsSpecialPrice"

                    ''' <summary>
                    ''' System.Boolean
                    ''' </summary>
                    Public Const IS_SYSTEM_PRICE = "@IsSystemPrice"

                    ''' <summary>
                    ''' System.Boolean
                    ''' </summary>
                    Public Const PRICE_INC = "@PriceInc"

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const CURRENCY_ID = "@CurrencyId"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const EXCHANGE_RATE = "@ExchangeRate"

                    ''' <summary>
                    ''' System.Boolean
                    ''' </summary>
                    Public Const USE_STRUCTURED_STOCK = "@UseStructuredStock"

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const LOCATION_ID = "@LocationId"

                End Class

            End Class

            Public Class GET_SALES_PRICE

                Public Const ROUTINE_NAME = "[ic].[getSalesPrice]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const CUSTOMER_ID = "@CustomerId"

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const CUSTOMER_GROUP_ID = "@CustomerGroupId"

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const CUSTOMER_SORT_CODE_ID = "@CustomerSortCodeId"

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const PRICE_SCALE_ID = "@PriceScaleId"

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const PRODUCT_ID = "@ProductId"

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const PRODUCT_GROUP_ID = "@ProductGroupId"

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const PRODUCT_SORT_CODE_ID = "@ProductSortCodeId"

                    ''' <summary>
                    ''' System.DateTime
                    ''' </summary>
                    Public Const TRANSACTION_DATE = "@TransactionDate"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const QUANTITY = "@Quantity"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const PRICE = "@Price"

                    ''' <summary>
                    ''' System.Boolean
                    ''' </summary>
                    Public Const USE_SPECIAL_PRICE = "@UseSpecialPrice"

                    ''' <summary>
                    ''' System.Boolean
                    ''' </summary>
                    Public Const ALWAYS_USE_SPECIAL_PRICES = "@AlwaysUseSpecialPrices"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const DISCOUNT = "@Discount"

                    ''' <summary>
                    ''' System.Boolean
                    ''' </summary>
                    Public Const IS_SPECIAL_PRICE = "@IsSpecialPrice"

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const CURRENCY_ID = "@CurrencyId"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const EXCHANGE_RATE = "@ExchangeRate"

                    ''' <summary>
                    ''' System.Boolean
                    ''' </summary>
                    Public Const USE_STRUCTURED_STOCK = "@UseStructuredStock"

                    ''' <summary>
                    ''' System.Boolean
                    ''' </summary>
                    Public Const ADJUSTED_PRICE = "@AdjustedPrice"

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const JOB_ID = "@JobId"

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const SERVICE_ITEM_ID = "@ServiceItemId"

                    ''' <summary>
                    ''' "@IsContractPrice"
                    ''' </summary>
                    Public Const IS_CONTRACT_PRICE As String = "@IsContractPrice"

                    ''' <summary>
                    ''' "@AlsoUseSpecialPrice"
                    ''' </summary>
                    Public Const ALSO_USE_SPECIAL_PRICE As String = "@AlsoUseSpecialPrice"

                    ''' <summary>
                    ''' "@PriorityId"
                    ''' </summary>
                    Public Const PRIORITY_ID As String = "@PriorityId"

                End Class

            End Class

            ''' <summary>
            ''' Sixteen names, each also present in GET_SALES_PRICE with the identical text. The
            ''' sales routine has seven more: CUSTOMER_GROUP_ID, CUSTOMER_SORT_CODE_ID, QUANTITY,
            ''' USE_SPECIAL_PRICE, ALWAYS_USE_SPECIAL_PRICES, IS_SPECIAL_PRICE and
            ''' USE_STRUCTURED_STOCK, giving 16 + 7 = 23. Code that builds the contract call from
            ''' the sales parameter set has to leave those seven out, since they are not declared
            ''' here.
            ''' </summary>
            Public Class GET_CONTRACT_SALES_PRICE

                Public Const ROUTINE_NAME = "[ic].[getContractSalesPrice]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' "@CustomerId"
                    ''' </summary>
                    Public Const CUSTOMER_ID As String = "@CustomerId"

                    ''' <summary>
                    ''' "@PriceScaleId"
                    ''' </summary>
                    Public Const PRICE_SCALE_ID As String = "@PriceScaleId"

                    ''' <summary>
                    ''' "@ProductId"
                    ''' </summary>
                    Public Const PRODUCT_ID As String = "@ProductId"

                    ''' <summary>
                    ''' "@ProductGroupId"
                    ''' </summary>
                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"

                    ''' <summary>
                    ''' "@ProductSortCodeId"
                    ''' </summary>
                    Public Const PRODUCT_SORT_CODE_ID As String = "@ProductSortCodeId"

                    ''' <summary>
                    ''' "@TransactionDate"
                    ''' </summary>
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"

                    ''' <summary>
                    ''' "@Price"
                    ''' </summary>
                    Public Const PRICE As String = "@Price"

                    ''' <summary>
                    ''' "@AlsoUseSpecialPrice"
                    ''' </summary>
                    Public Const ALSO_USE_SPECIAL_PRICE As String = "@AlsoUseSpecialPrice"

                    ''' <summary>
                    ''' "@Discount"
                    ''' </summary>
                    Public Const DISCOUNT As String = "@Discount"

                    ''' <summary>
                    ''' "@CurrencyId"
                    ''' </summary>
                    Public Const CURRENCY_ID As String = "@CurrencyId"

                    ''' <summary>
                    ''' "@ExchangeRate"
                    ''' </summary>
                    Public Const EXCHANGE_RATE As String = "@ExchangeRate"

                    ''' <summary>
                    ''' "@AdjustedPrice"
                    ''' </summary>
                    Public Const ADJUSTED_PRICE As String = "@AdjustedPrice"

                    ''' <summary>
                    ''' "@ServiceItemId"
                    ''' </summary>
                    Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"

                    ''' <summary>
                    ''' "@JobId"
                    ''' </summary>
                    Public Const JOB_ID As String = "@JobId"

                    ''' <summary>
                    ''' "@IsContractPrice"
                    ''' </summary>
                    Public Const IS_CONTRACT_PRICE As String = "@IsContractPrice"

                    ''' <summary>
                    ''' "@PriorityId"
                    ''' </summary>
                    Public Const PRIORITY_ID As String = "@PriorityId"

                End Class

            End Class

            ''' <summary>
            ''' Five names for the serial cost routine. By its summary, SERIAL_NUMBER_IDS is a
            ''' String, so however many serial ids are meant, they reach the routine as one text
            ''' value. COST is summarised as Decimal.
            ''' </summary>
            Public Class GET_SERIAL_COST

                Public Const ROUTINE_NAME = "[ic].[getSerialCost]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const PRODUCT_ID As String = "@ProductId"

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const LOCATION_ID As String = "@LocationId"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const QUANTITY As String = "@Quantity"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const SERIAL_NUMBER_IDS As String = "@SerialNumberIds"

                    ''' <summary>
                    ''' System.Decimal
                    ''' </summary>
                    Public Const COST As String = "@Cost"

                End Class

            End Class

            Public Class GET_STANDARD_COST_WIZARD_PRODUCT_INFO

                Public Const ROUTINE_NAME = "[ic].[getStandardCostWizardProductInfo]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const GROUP = "@Group"

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const SORT_CODE = "@SortCode"

                    ''' <summary>
                    ''' System.Boolean
                    ''' </summary>
                    Public Const INCLUDE_INACTIVE = "@IncludeInactive"

                    ''' <summary>
                    ''' System.Boolean
                    ''' </summary>
                    Public Const INCLUDE_NON_DIMINISHING = "@IncludeNonDiminishing"

                End Class

            End Class

            Public Class GET_STOCKTAKE

                Public Const ROUTINE_NAME = "[ic].[getStocktake]"

                Public Class PARAMETERS

                    Public Const STOCKTAKE_ID As String = "@StocktakeId"

                End Class

            End Class

            ''' <summary>
            ''' Takes a product id, a location id and a stocktake line id.
            ''' GET_STOCKTAKE_SERIAL_NUMBERS declares the same three texts, so the same bound values
            ''' fit both routines.
            ''' </summary>
            Public Class GET_STOCKTAKE_LOT_NUMBERS

                Public Const ROUTINE_NAME = "[ic].[getStocktakeLotNumbers]"

                Public Class PARAMETERS

                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const STOCKTAKE_LINE_ID As String = "@StocktakeLineId"

                End Class

            End Class

            ''' <summary>
            ''' Same three parameter texts as GET_STOCKTAKE_LOT_NUMBERS; only ROUTINE_NAME tells the
            ''' two routines apart.
            ''' </summary>
            Public Class GET_STOCKTAKE_SERIAL_NUMBERS

                Public Const ROUTINE_NAME = "[ic].[getStocktakeSerialNumbers]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const PRODUCT_ID = "@ProductId"
                    ''' <summary>
                    ''' System.Int32
                    ''' </summary>
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const STOCKTAKE_LINE_ID As String = "@StocktakeLineId"


                End Class

            End Class

            Public Class GET_STRUCTURED_PRODUCT_INFO

                Public Const ROUTINE_NAME = "[ic].[getStructuredProductInfo]"

                Public Class PARAMETERS

                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"

                End Class

            End Class

            Public Class GET_TRACKING_VIEW

                Public Const ROUTINE_NAME = "[ic].[getTrackingView]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' System.String
                    ''' </summary>
                    Public Const PRODUCT_ID = "@ProductId"

                End Class

            End Class

            ''' <summary>
            ''' Takes a product id and a date pair, using the same three texts as
            ''' GET_PRODUCT_SAVED_TRANSACTION_LINES.
            ''' </summary>
            Public Class GET_TRANSACTION_HISTORY

                Public Const ROUTINE_NAME = "[ic].[getTransactionHistory]"

                Public Class PARAMETERS

                    Public Const PRODUCT_ID As String = "@ProductId"

                    Public Const START_DATE As String = "@StartDate"

                    Public Const END_DATE As String = "@EndDate"

                End Class

            End Class

            Public Class GET_TRANSFER

                Public Const ROUTINE_NAME = "[ic].[getTransfer]"

                Public Class PARAMETERS

                    Public Const TRANSFER_ID As String = "@TransferId"

                End Class

            End Class

            ''' <summary>
            ''' Its PARAMETERS class is empty, like the sales order headers routine. The lines
            ''' routine below carries the parameters.
            ''' </summary>
            Public Class GET_WORK_ORDER_HEADERS_FOR_MANUFACTURING

                Public Const ROUTINE_NAME = "[ic].[getWorkOrderHeadersForManufacturing]"

                Class PARAMETERS

                End Class

            End Class

            ''' <summary>
            ''' Lines routine for manufacturing from work orders.
            ''' </summary>
            Public Class GET_WORK_ORDER_LINES_FOR_MANUFACTURING

                Public Const ROUTINE_NAME = "[ic].[getWorkOrderLinesForManufacturing]"

                Class PARAMETERS

                    Public Const MANUFACTURE_TRANSACTION_ID As String = "@ManufactureTransactionId"
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"

                End Class

            End Class

            Public Class IMPORT_PRODUCT

                Public Const ROUTINE_NAME = "[ic].[importProduct]"

                Public Class PARAMETERS

                    Public Const PRODUCT_ID As String = "@ProductId"

                    Public Const CODE As String = "@Code"

                    Public Const DESCRIPTION As String = "@Description"

                    Public Const EXTENDED_DESCRIPTION As String = "@ExtendedDescription"

                    Public Const IS_ACTIVE As String = "@IsActive"

                    Public Const IS_DIMINISHING_STOCK As String = "@IsDiminishingStock"

                    Public Const ALLOW_NEGATIVE_STOCK As String = "@AllowNegativeStock"

                    Public Const IS_SERIAL_TRACKED As String = "@IsSerialTracked"

                    Public Const ALLOW_TRACKING_ON_STOCK_IN As String = "@AllowTrackingOnStockIn"

                    Public Const ALLOW_TRACKING_ON_STOCK_OUT As String = "@AllowTrackingOnStockOut"

                    Public Const IS_LOT_TRACKED As String = "@IsLotTracked"

                    Public Const ALLOW_DUPLICATE_SERIAL_NO As String = "@AllowDuplicateSerialNo"

                    Public Const IS_LOT_USE_BY_DATE_REQD As String = "@IsLotUseByDateReqd"

                    Public Const SORT_CODE_ID As String = "@SortCodeId"

                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"

                    Public Const COSTING_METHOD_ID As String = "@CostingMethodId"

                    Public Const LAST_COST As String = "@LastCost"

                    Public Const STANDARD_COST As String = "@StandardCost"

                    Public Const SALES_TAX_CODE_ID As String = "@SalesTaxCodeId"

                    Public Const PURCHASES_TAX_CODE_ID As String = "@PurchasesTaxCodeId"

                    Public Const WEBSITE As String = "@Website"

                    Public Const DOCUMENT_FOLDER As String = "@DocumentFolder"

                    Public Const REMARKS As String = "@Remarks"

                    Public Const NOTES As String = "@Notes"

                    Public Const SALES_NOTES As String = "@SalesNotes"

                    Public Const DEFAULT_UNIT_OF_MEASURE_ID As String = "@DefaultUnitOfMeasureId"

                    ''' <summary>
                    ''' The mass and volume values are each paired with their own unit id name, so a
                    ''' value is bound together with its unit.
                    ''' </summary>
                    Public Const MASS_UNIT_ID As String = "@MassUnitId"

                    Public Const MASS_VALUE As String = "@MassValue"

                    Public Const VOLUME_UNIT_ID As String = "@VolumeUnitId"

                    Public Const VOLUME_VALUE As String = "@VolumeValue"

                    Public Const CREATED_BY As String = "@CreatedBy"

                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            ''' <summary>
            ''' The alternate and associate import routines declare identical three-name sets:
            ''' product id, last modified by and application key. The same binding step fits both.
            ''' </summary>
            Public Class IMPORT_PRODUCT_ALTERNATE

                Public Const ROUTINE_NAME = "[ic].[importProductAlternate]"

                Public Class PARAMETERS

                    Public Const PRODUCT_ID As String = "@ProductId"

                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"

                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            Public Class IMPORT_PRODUCT_ASSOCIATE

                Public Const ROUTINE_NAME = "[ic].[importProductAssociate]"

                Public Class PARAMETERS

                    Public Const PRODUCT_ID As String = "@ProductId"

                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"

                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            Public Class IMPORT_PRODUCT_LOCATION

                Public Const ROUTINE_NAME = "[ic].[importProductLocation]"

                Public Class PARAMETERS

                    Public Const PRODUCT_ID As String = "@ProductId"

                    Public Const LOCATION_ID As String = "@LocationId"

                    Public Const BIN_NO As String = "@BinNo"

                    Public Const REORDER_LEVEL As String = "@ReorderLevel"

                    Public Const MAXIMUM_LEVEL As String = "@MaximumLevel"

                    Public Const DAYS_TO_DELIVER As String = "@DaysToDeliver"

                    Public Const ALLOW_SALES As String = "@CanSell"

                    Public Const ALLOW_PURCHASES As String = "@CanPurchase"

                    Public Const ALLOW_JOBS As String = "@AllowJobs"

                    Public Const ALLOW_SERVICE As String = "@AllowService"

                    Public Const ALLOW_INVENTORY As String = "@AllowInventory"

                    Public Const ALTERNATE_PURCHASE_LOCATION_ID As String = "@AlternatePurchaseLocationId"

                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"

                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            ''' <summary>
            ''' Unit of measure import routine. CAN_SELL and CAN_PURCHASE keep the plain names that
            ''' the location import spells ALLOW_SALES and ALLOW_PURCHASES.
            ''' </summary>
            Public Class IMPORT_PRODUCT_UNIT_OF_MEASURE

                Public Const ROUTINE_NAME = "[ic].[importProductUnitOfMeasure]"

                Public Class PARAMETERS

                    Public Const PRODUCT_ID As String = "@ProductId"

                    Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"

                    Public Const CAN_SELL As String = "@CanSell"

                    Public Const CAN_PURCHASE As String = "@CanPurchase"

                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"

                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            ''' <summary>
            ''' Price scale import routine. It binds one price per product and price scale pair,
            ''' together with the audit name and the application key.
            ''' </summary>
            Public Class IMPORT_PRODUCT_PRICE_SCALE

                Public Const ROUTINE_NAME = "[ic].[importProductPriceScale]"

                Public Class PARAMETERS

                    Public Const PRODUCT_ID As String = "@ProductId"

                    Public Const PRICE_SCALE_ID As String = "@PriceScaleId"

                    Public Const PRICE As String = "@Price"

                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"

                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            Public Class IMPORT_PRODUCT_CUSTOMER

                Public Const ROUTINE_NAME = "[ic].[importProductCustomer]"

                Public Class PARAMETERS

                    Public Const PRODUCT_CUSTOMER_ID As String = "@ProductCustomerId"


                    Public Const PRODUCT_ID As String = "@ProductId"


                    Public Const CUSTOMER_ID As String = "@CustomerId"

                    Public Const CODE As String = "@Code"

                    Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"

                    Public Const NOTES As String = "@Notes"


                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"

                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            Public Class IMPORT_PRODUCT_SUPPLIER

                Public Const ROUTINE_NAME = "[ic].[importProductSupplier]"

                Public Class PARAMETERS

                    Public Const PRODUCT_ID As String = "@ProductId"

                    Public Const SUPPLIER_ID As String = "@SupplierId"

                    Public Const CODE As String = "@Code"

                    Public Const NOTES As String = "@Notes"

                    Public Const IS_BACK_TO_BACK_SUPPLIER As String = "@IsBackToBackSupplier"

                    Public Const SUPPLIER_PRIORITY As String = "@SupplierPriority"

                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"

                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            ''' <summary>
            ''' Barcode import routine. It binds a barcode with its unit of measure id and location
            ''' id.
            ''' </summary>
            Public Class IMPORT_PRODUCT_BARCODE

                Public Const ROUTINE_NAME = "[ic].[importProductBarcode]"

                Public Class PARAMETERS

                    Public Const PRODUCT_ID As String = "@ProductId"

                    Public Const BARCODE As String = "@Barcode"

                    Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"

                    Public Const LOCATION_ID As String = "@LocationId"

                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"

                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            Public Class LOCK_PRODUCT_PROCESSING

                Public Const ROUTINE_NAME = "[ic].[lockProductProcessing]"

                Class PARAMETERS

                    Public Const PRODUCTS As String = "@Products"

                End Class

            End Class

        End Class

    End Class

End Namespace
