Namespace Core.Data.Constants
Partial Public Class IC

    Partial Public Class STORED_PROCS
        Partial Public Class UPDATE_PRODUCT_BALANCE
            ''' <summary>
            ''' UPDATE_PRODUCT_BALANCE is declared Partial, so members declared elsewhere for the
            ''' same class merge into one type at compile time. This part holds only the parameter
            ''' names.
            ''' </summary>
            Public Class PARAMETERS
                ''' <summary>
                ''' Each value carries the @ prefix, as SQL Server parameter names need. These are
                ''' Const values, so each referencing assembly compiles the string into itself.
                ''' After changing a value, rebuild every assembly that uses it, or the old name
                ''' keeps being sent.
                ''' </summary>
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const LOCATION_ID As String = "@LocationId"
                ''' <summary>
                ''' PRODUCT_ID, LOCATION_ID, QUANTITY and VALUE use the same words as the ProductId,
                ''' LocationId, Quantity and Value columns listed under COST_TRACKING below. Only
                ''' the spelling matches; nothing in these constants ties the two together.
                ''' </summary>
                Public Const QUANTITY As String = "@Quantity"
                ''' <summary>
                ''' The square brackets only escape the identifier. Callers still write VALUE, and
                ''' the string sent is unaffected.
                ''' </summary>
                Public Const [VALUE] As String = "@Value"
                ''' <summary>
                ''' The same parameter name is declared again in each procedure class that takes it.
                ''' That way each PARAMETERS class stays a complete list for its own routine.
                ''' </summary>
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class
        Public Class UPDATE_PRODUCT_MARKUP_PRICES
            ''' <summary>
            ''' Routine names are schema-qualified and bracket-quoted, so they can be used as
            ''' command text without further quoting.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[ic].[updateProductMarkupPrices]"
            ''' <summary>
            ''' Const members are implicitly Shared in Visual Basic, so these values are read
            ''' through the type path with no instance. Being constants, they can also appear in
            ''' other Const expressions, attribute arguments and Select Case labels.
            ''' </summary>
            Public Class PARAMETERS
                ''' <summary>
                ''' This is a separate constant with the same text as the PRODUCT_ID in
                ''' UPDATE_PRODUCT_BALANCE and GET_PRODUCT_DECISION_LINES. Editing one of them
                ''' leaves the others unchanged, so a renamed procedure parameter must be updated in
                ''' each class that declares it.
                ''' </summary>
                Public Const PRODUCT_ID As String = "@ProductId"
                ''' <summary>
                ''' AVERAGE and STANDARD sit next to PRODUCT_ID with no location or price-scale
                ''' name. As listed, this routine is given a product and two named values only.
                ''' </summary>
                Public Const AVERAGE As String = "@Average"
                Public Const [STANDARD] As String = "@Standard"
            End Class
        End Class
        Public Class UPDATE_PRODUCT_PRICE
            ''' <summary>
            ''' As with every routine name here, the value already includes the schema. Prefixing
            ''' another schema to it would produce a three-part name that points somewhere else.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[ic].[updateProductPrice]"
            Public Class PARAMETERS
                Public Const PRICE_SCALE_ID As String = "@PriceScaleId"
                Public Const PRICES As String = "@Prices"
                ''' <summary>
                ''' The constants fix only the names. The type, shape and meaning of the value sent
                ''' under each name are set by the procedure, so a mismatch shows up only when the
                ''' call runs.
                ''' </summary>
                Public Const ADD_PRICE_SCALES As String = "@AddPriceScales"
            End Class
        End Class
        Public Class UPDATE_STANDARD_COST
            Public Const ROUTINE_NAME As String = "[ic].[updateStandardCost]"
            Public Class PARAMETERS
                ''' <summary>
                ''' PRODUCTS and COSTS are plural where other classes use PRODUCT_ID. Nothing here
                ''' says how several products or costs are carried in one value, so callers must
                ''' follow the procedure's own definition.
                ''' </summary>
                Public Const PRODUCTS As String = "@Products"
                Public Const COSTS As String = "@Costs"
                ''' <summary>
                ''' APPLICATION_KEY is declared in four of the update classes shown: product
                ''' balance, standard cost, manufacture order line quantities and manufacture order
                ''' status. The markup and price updates list no such name.
                ''' </summary>
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class
        Public Class UPDATE_MANUFACTURE_ORDER_LINE_QUANTITIES
            Public Const ROUTINE_NAME As String = "[ic].[updateManufactureOrderLineQuantities]"
            Public Class PARAMETERS
                ''' <summary>
                ''' The routine takes one line identifier per call as named here. Updating several
                ''' lines means one call per line, unless the procedure is changed.
                ''' </summary>
                Public Const MANUFACTURE_ORDER_LINE_ID As String = "@ManufactureOrderLineId"
                ''' <summary>
                ''' QUANTITY_ISSUED and QUANTITY_RETURNED match the QuantityIssued and
                ''' QuantityReturned columns of MANUFACTURE_ORDER_LINE once the @ is dropped. They
                ''' do not match the BaseQuantityIssued and BaseQuantityReturned columns listed
                ''' beside those.
                ''' </summary>
                Public Const QUANTITY_ISSUED As String = "@QuantityIssued"
                Public Const QUANTITY_RETURNED As String = "@QuantityReturned"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class
        Public Class UPDATE_MANUFACTURE_ORDER_STATUS
            Public Const ROUTINE_NAME As String = "[ic].[updateManufactureOrderStatus]"
            Public Class PARAMETERS
                ''' <summary>
                ''' Only the order identifier and the application key are named. No status value
                ''' appears among the parameters of a routine whose name speaks of updating a
                ''' status.
                ''' </summary>
                Public Const MANUFACTURE_ORDER_ID As String = "@ManufactureOrderId"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class
        Public Class GET_STOCKTAKE_HISTORY_LINES
            Public Const ROUTINE_NAME As String = "[ic].[getStocktakeHistoryLines]"
            Public Class PARAMETERS
                Public Const ID As String = "@Id"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
                Public Const STRUCTURED_PRODUCT As String = "@StructuredProduct"
            End Class
        End Class
        Public Class GET_STOCK_TRANSFER_HISTORY_LINES
            Public Const ROUTINE_NAME As String = "[ic].[getStockTransferHistoryLines]"
            Public Class PARAMETERS
                Public Const ID As String = "@Id"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
                ''' <summary>
                ''' OBJECT_TYPE is the only name in which the transfer history parameters differ
                ''' from the stocktake ones; the stocktake routine has STRUCTURED_PRODUCT in that
                ''' place.
                ''' </summary>
                Public Const OBJECT_TYPE As String = "@ObjectType"
            End Class
        End Class
        Public Class GET_PRODUCT_DECISION_LINES
            Public Const ROUTINE_NAME As String = "[ic].[getProductDecisionLines]"
            Public Class PARAMETERS
                ''' <summary>
                ''' PRODUCT_DECISION_MODE is listed first, but when parameters are attached by name
                ''' the order of these constants has no effect on how values bind.
                ''' </summary>
                Public Const PRODUCT_DECISION_MODE As String = "@ProductDecisionMode"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
            End Class
        End Class
        Public Class PRODUCT_SEARCH
            ''' <summary>
            ''' PRODUCT_SEARCH has the longest parameter list shown, fourteen names. The last ten
            ''' form pairs of one DISABLE flag and one SEARCH_TYPE for each of five search kinds.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[ic].[productSearch]"
            Public Class PARAMETERS
                ''' <summary>
                ''' SEARCH_TERM, CUSTOMER_ID, SUPPLIER_ID and SHOW_ALL_RESULTS are the only names
                ''' outside the disable and search-type pairs.
                ''' </summary>
                Public Const SEARCH_TERM As String = "@SearchTerm"
                Public Const CUSTOMER_ID As String = "@CustomerId"
                Public Const SUPPLIER_ID As String = "@SupplierId"
                Public Const SHOW_ALL_RESULTS As String = "@ShowAllResults"
                ''' <summary>
                ''' The five DISABLE names run barcode, product code, customer, supplier, custom.
                ''' The five SEARCH_TYPE names that follow keep that same order, which makes it easy
                ''' to see that each kind has both.
                ''' </summary>
                Public Const DISABLE_BARCODE_SEARCH As String = "@DisableBarcodeSearch"
                Public Const DISABLE_PRODUCT_CODE_SEARCH As String = "@DisableProductCodeSearch"
                Public Const DISABLE_CUSTOMER_SEARCH As String = "@DisableCustomerSearch"
                Public Const DISABLE_SUPPLIER_SEARCH As String = "@DisableSupplierSearch"
                Public Const DISABLE_CUSTOM_SEARCH As String = "@DisableCustomSearch"
                ''' <summary>
                ''' Each SEARCH_TYPE name goes with the DISABLE name of the same kind. For example,
                ''' BARCODE_SEARCH_TYPE pairs with DISABLE_BARCODE_SEARCH, and a new search kind
                ''' would need one of each here.
                ''' </summary>
                Public Const BARCODE_SEARCH_TYPE As String = "@BarcodeSearchType"
                ''' <summary>
                ''' Callers bind to this identifier exactly as it is spelled. Renaming it means
                ''' changing every caller, while the string value is what the procedure receives.
                ''' </summary>
                Public Const PRODCUCT_CODE_SEARCH_TYPE As String = "@ProductCodeSearchType"
                ''' <summary>
                ''' CUSTOMER_SEARCH_TYPE and SUPPLIER_SEARCH_TYPE sit beside CUSTOMER_ID and
                ''' SUPPLIER_ID. They are separate parameters, so setting an identifier does not
                ''' supply its search type.
                ''' </summary>
                Public Const CUSTOMER_SEARCH_TYPE As String = "@CustomerSearchType"
                Public Const SUPPLIER_SEARCH_TYPE As String = "@SupplierSearchType"
                Public Const CUSTOM_SEARCH_TYPE As String = "@CustomSearchType"
            End Class
        End Class
    End Class

    Partial Public Class TABLES
        ''' <summary>
        ''' Tables follow the same layout as routines: a TABLE_NAME with a nested FIELDS class. For
        ''' example, IC.TABLES.SEARCH_DEFAULT.FIELDS.PRIORITY yields "Priority".
        ''' </summary>
        Public Class SEARCH_DEFAULT
            ''' <summary>
            ''' Table names are schema-qualified and bracket-quoted, ready to drop into SQL text.
            ''' </summary>
            Public Const TABLE_NAME As String = "[ic].[SearchDefault]"
            Public Class FIELDS
                ''' <summary>
                ''' Field names carry no brackets or schema, so they match column names as a data
                ''' reader reports them. SQL text built from them needs its own quoting.
                ''' </summary>
                Public Const SEARCH_DEFAULT_ID As String = "SearchDefaultId"
                Public Const [TYPE] As String = "Type"
                ''' <summary>
                ''' PRIORITY and IS_ACTIVE share their text with PRODUCT_ALTERNATE.FIELDS.PRIORITY
                ''' and with the IsActive columns of LOCATION, PRICE_SCALE and PRODUCT. SQL that
                ''' reads two of these tables together needs table qualifiers or aliases to tell
                ''' them apart.
                ''' </summary>
                Public Const PRIORITY As String = "Priority"
                Public Const IS_ACTIVE As String = "IsActive"
            End Class
        End Class
        ''' <summary>
        ''' Assembly is a reserved word in Visual Basic, so the class name must stay bracketed
        ''' wherever it is declared.
        ''' </summary>
        Public Class [ASSEMBLY]
            ''' <summary>
            ''' TABLE_NAME is "[ic].[Assembly]", while the class is IC.TABLES.ASSEMBLY. The
            ''' bracketed class name and the bracketed table name are unrelated quoting in two
            ''' different languages.
            ''' </summary>
            Public Const TABLE_NAME As String = "[ic].[Assembly]"
            Public Class FIELDS
                ''' <summary>
                ''' "AssemblyId" is also the value of ASSEMBLY_ID in ASSEMBLY_COMPONENT,
                ''' MANUFACTURE_ISSUE_LINE, MANUFACTURE_ORDER_LINE and MANUFACTURE_RETURN_LINE. A
                ''' join on these tables can use one column name on both sides.
                ''' </summary>
                Public Const [ASSEMBLY_ID] As String = "AssemblyId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const VERSION As String = "Version"
                ''' <summary>
                ''' VERSION and CURRENT_VERSION are two separate columns. Reading one gives nothing
                ''' about the other, so code that compares them must fetch both.
                ''' </summary>
                Public Const CURRENT_VERSION As String = "CurrentVersion"
                Public Const LEAD_TIME As String = "LeadTime"
                Public Const ESTIMATED_COST As String = "EstimatedCost"
                Public Const CAN_MANUFACTURE As String = "CanManufacture"
                ''' <summary>
                ''' There are three separate manufacture flags: CanManufacture,
                ''' CanManufactureOnTheFly and CanManufactureOnDelivery. Each is its own column and
                ''' must be read on its own.
                ''' </summary>
                Public Const CAN_MANUFACTURE_ON_THE_FLY As String = "CanManufactureOnTheFly"
                Public Const CAN_MANUFACTURE_ON_DELIVERY As String = "CanManufactureOnDelivery"
                Public Const IS_EXPLODABLE As String = "IsExplodable"
                Public Const SHOW_COMPONENTS As String = "ShowComponents"
                ''' <summary>
                ''' The four audit columns CreatedBy, CreatedOn, LastModifiedBy and LastModifiedOn
                ''' are listed for ASSEMBLY, LOCATION, LOT_NUMBER, LOT_TRACK, MANUFACTURE_ISSUE,
                ''' MANUFACTURE_ORDER, MANUFACTURE_RETURN, PRICE_SCALE and PRODUCT. They are not
                ''' listed for the other tables here.
                ''' </summary>
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                ''' <summary>
                ''' SEARCH_DEFAULT and PRODUCT_ALTERNATE list no RecordStamp. Code that reads
                ''' RECORD_STAMP generically must not expect every table in this class to have it.
                ''' </summary>
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class [ASSEMBLY_COMPONENT]
            ''' <summary>
            ''' ASSEMBLY_COMPONENT has both ASSEMBLY_ID and PRODUCT_ID. The value "ProductId" is the
            ''' same as ASSEMBLY.FIELDS.PRODUCT_ID, so a query over both tables has to qualify which
            ''' ProductId it means.
            ''' </summary>
            Public Const TABLE_NAME As String = "[ic].[AssemblyComponent]"
            Public Class FIELDS
                Public Const [ASSEMBLY_COMPONENT_ID] As String = "AssemblyComponentId"
                Public Const [ASSEMBLY_ID] As String = "AssemblyId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const SORT_ORDER As String = "SortOrder"
                Public Const QUANTITY As String = "Quantity"
                Public Const COMPONENT_ITEM_TYPE_ID As String = "ComponentItemTypeId"
                Public Const WASTAGE_PERCENTAGE As String = "WastagePercentage"
                Public Const DESCRIPTION As String = "Description"
                Public Const RECORD_STAMP As String = "RecordStamp"
                Public Const IS_RETURNABLE As String = "IsReturnable"
                Public Const SETUP_AND_TEARDOWN_COST As String = "SetupAndTeardownCost"
                ''' <summary>
                ''' UNIT_OF_MEASURE_ID is listed on components, but no unit-of-measure factor is.
                ''' The manufacture issue, order and return line tables list UNIT_OF_MEASURE_FACTOR
                ''' as well.
                ''' </summary>
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
            End Class
        End Class
        Public Class [COST_TRACKING]
            ''' <summary>
            ''' The COST_TRACKING columns ProductId, LocationId, Quantity and Value carry the same
            ''' words as four of the UPDATE_PRODUCT_BALANCE parameter names, minus the @.
            ''' </summary>
            Public Const TABLE_NAME As String = "[ic].[CostTracking]"
            Public Class FIELDS
                Public Const [COST_TRACKING_ID] As String = "CostTrackingId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const QUANTITY As String = "Quantity"
                Public Const [VALUE] As String = "Value"
                ''' <summary>
                ''' The value keeps the capitals of "PostICId" exactly. Callers should use this
                ''' constant rather than retyping the column name.
                ''' </summary>
                Public Const POST_IC_ID As String = "PostICId"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const RECORD_STAMP As String = "RecordStamp"
                ''' <summary>
                ''' TRANSACTION_DATE and ENTRY_TIME are separate columns in this table. Ordering by
                ''' one gives no guarantee about order by the other.
                ''' </summary>
                Public Const ENTRY_TIME As String = "EntryTime"
            End Class
        End Class
        Public Class [DEFAULTS]
            Public Const TABLE_NAME As String = "[ic].[Defaults]"
            Public Class FIELDS
                ''' <summary>
                ''' The table holds only OptionKey and OptionValue plus the stamp, so each option is
                ''' one row. Reading a setting means finding the row whose key matches and taking
                ''' its value.
                ''' </summary>
                Public Const OPTION_KEY As String = "OptionKey"
                Public Const OPTION_VALUE As String = "OptionValue"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class [LOCATION]
            Public Const TABLE_NAME As String = "[ic].[Location]"
            Public Class FIELDS
                Public Const [LOCATION_ID] As String = "LocationId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                ''' <summary>
                ''' LOCATION lists nineteen account identifier columns, from SalesAccountId to
                ''' OverheadAccrualAccountId. Code that copies or validates a location's accounts
                ''' must cover each one by name.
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
                Public Const LABOUR_ACCOUNT_ID As String = "LabourAccountId"
                Public Const LABOUR_ACCRUAL_ACCOUNT_ID As String = "LabourAccrualAccountId"
                Public Const OVERHEAD_ACCOUNT_ID As String = "OverheadAccountId"
                Public Const OVERHEAD_ACCRUAL_ACCOUNT_ID As String = "OverheadAccrualAccountId"
                Public Const IS_ACTIVE As String = "IsActive"
                ''' <summary>
                ''' IS_VIRTUAL and IS_ACTIVE are separate columns. Filtering on one does not filter
                ''' on the other.
                ''' </summary>
                Public Const IS_VIRTUAL As String = "IsVirtual"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class [LOT_NUMBER]
            Public Const TABLE_NAME As String = "[ic].[LotNumber]"
            Public Class FIELDS
                Public Const [LOT_NUMBER_ID] As String = "LotNumberId"
                ''' <summary>
                ''' SOURCE_ID sits beside SOURCE_PRODUCT_ID and SOURCE_LOCATION_ID below, so
                ''' "source" is split across three columns in this table.
                ''' </summary>
                Public Const SOURCE_ID As String = "SourceId"
                ''' <summary>
                ''' Inside FIELDS, LOT_NUMBER names this constant and hides the enclosing class of
                ''' the same name. Code here must qualify the class to reach it.
                ''' </summary>
                Public Const [LOT_NUMBER] As String = "LotNumber"
                Public Const USE_BY_DATE As String = "UseByDate"
                Public Const SOURCE_PRODUCT_ID As String = "SourceProductId"
                ''' <summary>
                ''' Products and locations each come as a source and destination pair:
                ''' SourceProductId and DestinationProductId, SourceLocationId and
                ''' DestinationLocationId. One lot number row can therefore name two of each.
                ''' </summary>
                Public Const DESTINATION_PRODUCT_ID As String = "DestinationProductId"
                Public Const SOURCE_LOCATION_ID As String = "SourceLocationId"
                Public Const DESTINATION_LOCATION_ID As String = "DestinationLocationId"
                Public Const QUANTITY As String = "Quantity"
                Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                ''' <summary>
                ''' TRANSACTION_TYPE_ID and TRANSACTION_LINE_ID appear with the same values in
                ''' LOT_TRACK, so rows of the two tables can be matched on both columns.
                ''' </summary>
                Public Const TRANSACTION_LINE_ID As String = "TransactionLineId"
                Public Const CHILD_LINE_ID As String = "ChildLineId"
                Public Const IS_SAVED As String = "IsSaved"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        ''' <summary>
        ''' LOT_TRACK is written without brackets while its neighbours use them. The brackets change
        ''' nothing about the name, so IC.TABLES.LOT_TRACK resolves the same way either way.
        ''' </summary>
        Public Class LOT_TRACK
            Public Const TABLE_NAME As String = "[ic].[LotTrack]"
            Public Class FIELDS
                Public Const [LOT_TRACK_ID] As String = "LotTrackId"
                Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                Public Const TRANSACTION_LINE_ID As String = "TransactionLineId"
                Public Const TRANSACTION_NUMBER As String = "TransactionNumber"
                ''' <summary>
                ''' "LotNumberId" matches LOT_NUMBER.FIELDS.LOT_NUMBER_ID, the column that links a
                ''' tracking row to its lot number row.
                ''' </summary>
                Public Const LOT_NUMBER_ID As String = "LotNumberId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const QUANTITY As String = "Quantity"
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
        Public Class [MANUFACTURE_ISSUE]
            Public Const TABLE_NAME As String = "[ic].[ManufactureIssue]"
            Public Class FIELDS
                Public Const [MANUFACTURE_ISSUE_ID] As String = "ManufactureIssueId"
                Public Const [MANUFACTURE_ISSUE_NUMBER] As String = "ManufactureIssueNumber"
                Public Const [DESCRIPTION] As String = "Description"
                Public Const SOURCE_TRANSACTION_TYPE_ID As String = "SourceTransactionTypeId"
                ''' <summary>
                ''' The three SOURCE_TRANSACTION columns, for type, transaction and line, are listed
                ''' in both MANUFACTURE_ISSUE and MANUFACTURE_RETURN.
                ''' </summary>
                Public Const SOURCE_TRANSACTION_ID As String = "SourceTransactionId"
                Public Const SOURCE_TRANSACTION_LINE_ID As String = "SourceTransactionLineId"
                Public Const [TRANSACTION_DATE] As String = "TransactionDate"
                Public Const [NOTES] As String = "Notes"
                Public Const USE_WORK_ORDER As String = "UseWorkOrder"
                ''' <summary>
                ''' USE_WORK_ORDER and MANUFACTURE_WORK_ORDER_STATUS_ID are also listed for
                ''' MANUFACTURE_ORDER, but not for MANUFACTURE_RETURN.
                ''' </summary>
                Public Const [MANUFACTURE_WORK_ORDER_STATUS_ID] As String = "ManufactureWorkOrderStatusId"
                Public Const [USER_ID] As String = "UserId"
                Public Const PRIORITY_ID As String = "PriorityId"
                Public Const [MANUFACTURE_ON] As String = "ManufactureOn"
                Public Const [MANUFACTURE_BEFORE] As String = "ManufactureBefore"
                Public Const [MANUFACTURE_COMPLETED_ON] As String = "ManufactureCompletedOn"
                Public Const [IS_POSTED] As String = "IsPosted"
                Public Const [BATCH_NO] As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const [AUDIT_NO] As String = "AuditNo"
                Public Const [CREATED_BY] As String = "CreatedBy"
                Public Const [CREATED_ON] As String = "CreatedOn"
                Public Const [LAST_MODIFIED_BY] As String = "LastModifiedBy"
                Public Const [LAST_MODIFIED_ON] As String = "LastModifiedOn"
                Public Const [RECORD_STAMP] As String = "RecordStamp"
                ''' <summary>
                ''' MANUFACTURE_ISSUE is one of the headers that also lists CUSTOM_FIELDS;
                ''' MANUFACTURE_ORDER and MANUFACTURE_RETURN list it too.
                ''' </summary>
                Public Const [CUSTOM_FIELDS] As String = "CustomFields"
            End Class
        End Class
        Public Class [MANUFACTURE_ISSUE_LINE]
            Public Const TABLE_NAME As String = "[ic].[ManufactureIssueLine]"
            Public Class FIELDS
                Public Const [MANUFACTURE_ISSUE_LINE_ID] As String = "ManufactureIssueLineId"
                Public Const [MANUFACTURE_ISSUE_ID] As String = "ManufactureIssueId"
                Public Const [LINE_NO] As String = "LineNo"
                Public Const [ASSEMBLY_ID] As String = "AssemblyId"
                Public Const [DESCRIPTION] As String = "Description"
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                Public Const [QUANTITY] As String = "Quantity"
                ''' <summary>
                ''' An issue line has both Quantity and MaterialBaseQuantity, as well as
                ''' QuantityIssued, QuantityOrdered and QuantityReturned. Five quantity columns on
                ''' one line must not be confused.
                ''' </summary>
                Public Const [MATERIAL_BASE_QUANTITY] As String = "MaterialBaseQuantity"
                Public Const [QUANTITY_ISSUED] As String = "QuantityIssued"
                Public Const [QUANTITY_ORDERED] As String = "QuantityOrdered"
                Public Const [QUANTITY_RETURNED] As String = "QuantityReturned"
                Public Const [UNIT_COST] As String = "UnitCost"
                Public Const [TOTAL_COST] As String = "TotalCost"
                Public Const [NOTES] As String = "Notes"
                Public Const [FROM_LOCATION_ID] As String = "FromLocationId"
                Public Const [TO_LOCATION_ID] As String = "ToLocationId"
                Public Const SOURCE_ORDER_ID As String = "SourceOrderId"
                Public Const SOURCE_ORDER_LINE_ID As String = "SourceOrderLineId"
                Public Const [SETUP_AND_TEARDOWN_UNIT_COST] As String = "SetupAndTeardownUnitCost"
                Public Const SETUP_AND_TEARDOWN_COST As String = "SetupAndTeardownCost"
                ''' <summary>
                ''' SETUP_AND_TEARDOWN_COST_FROM_MO is listed only on issue lines, next to the unit
                ''' and total setup-and-teardown cost columns shared with order lines.
                ''' </summary>
                Public Const [SETUP_AND_TEARDOWN_COST_FROM_MO] As String = "SetupAndTeardownCostFromMO"
                Public Const [RECORD_STAMP] As String = "RecordStamp"
                Public Const [CUSTOM_FIELDS] As String = "CustomFields"
            End Class
        End Class
        Public Class [MANUFACTURE_ORDER]
            Public Const TABLE_NAME As String = "[ic].[ManufactureOrder]"
            Public Class FIELDS
                Public Const [MANUFACTURE_ORDER_ID] As String = "ManufactureOrderId"
                Public Const [MANUFACTURE_ORDER_NUMBER] As String = "ManufactureOrderNumber"
                Public Const [DESCRIPTION] As String = "Description"
                Public Const [TRANSACTION_DATE] As String = "TransactionDate"
                Public Const [NOTES] As String = "Notes"
                Public Const [USER_ID] As String = "UserId"
                Public Const PRIORITY_ID As String = "PriorityId"
                Public Const [MANUFACTURE_ON] As String = "ManufactureOn"
                Public Const [MANUFACTURE_BEFORE] As String = "ManufactureBefore"
                Public Const [MANUFACTURE_COMPLETED_ON] As String = "ManufactureCompletedOn"
                Public Const [IS_POSTED] As String = "IsPosted"
                Public Const [BATCH_NO] As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const [AUDIT_NO] As String = "AuditNo"
                Public Const USE_WORK_ORDER As String = "UseWorkOrder"
                Public Const [MANUFACTURE_WORK_ORDER_STATUS_ID] As String = "ManufactureWorkOrderStatusId"
                Public Const SALES_ORDER_ID As String = "SalesOrderId"
                Public Const [CUSTOMER_ID] As String = "CustomerId"
                ''' <summary>
                ''' CustomerCodeAndName is stored beside CustomerId as its own column. Reading the
                ''' id does not supply the combined text.
                ''' </summary>
                Public Const CUSTOMER_CODE_AND_NAME As String = "CustomerCodeAndName"
                Public Const AUTO_GENERATED As String = "AutoGenerated"
                Public Const [CUSTOM_FIELDS] As String = "CustomFields"
                Public Const [CREATED_BY] As String = "CreatedBy"
                Public Const [CREATED_ON] As String = "CreatedOn"
                Public Const [LAST_MODIFIED_BY] As String = "LastModifiedBy"
                Public Const [LAST_MODIFIED_ON] As String = "LastModifiedOn"
                Public Const [RECORD_STAMP] As String = "RecordStamp"
            End Class
        End Class
        Public Class [MANUFACTURE_ORDER_LINE]
            Public Const TABLE_NAME As String = "[ic].[ManufactureOrderLine]"
            Public Class FIELDS
                Public Const [MANUFACTURE_ORDER_LINE_ID] As String = "ManufactureOrderLineId"
                Public Const [MANUFACTURE_ORDER_ID] As String = "ManufactureOrderId"
                Public Const [LINE_NO] As String = "LineNo"
                Public Const [ASSEMBLY_ID] As String = "AssemblyId"
                Public Const [DESCRIPTION] As String = "Description"
                Public Const [QUANTITY_ORDERED] As String = "QuantityOrdered"
                Public Const [QUANTITY_ISSUED] As String = "QuantityIssued"
                Public Const [QUANTITY_RETURNED] As String = "QuantityReturned"
                ''' <summary>
                ''' Order lines keep each quantity twice: QuantityOrdered, QuantityIssued and
                ''' QuantityReturned, plus the BaseQuantity versions, alongside UnitOfMeasureFactor.
                ''' </summary>
                Public Const BASE_QUANTITY_ORDERED As String = "BaseQuantityOrdered"
                Public Const BASE_QUANTITY_ISSUED As String = "BaseQuantityIssued"
                Public Const BASE_QUANTITY_RETURNED As String = "BaseQuantityReturned"
                Public Const [UNIT_COST] As String = "UnitCost"
                Public Const [TOTAL_COST] As String = "TotalCost"
                Public Const [NOTES] As String = "Notes"
                Public Const [FROM_LOCATION_ID] As String = "FromLocationId"
                Public Const [TO_LOCATION_ID] As String = "ToLocationId"
                Public Const SALES_ORDER_LINE_ID As String = "SalesOrderLineId"
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                Public Const [SETUP_AND_TEARDOWN_UNIT_COST] As String = "SetupAndTeardownUnitCost"
                Public Const SETUP_AND_TEARDOWN_COST As String = "SetupAndTeardownCost"
                ''' <summary>
                ''' CUSTOM_FIELDS here has no brackets while RECORD_STAMP does. Both are reached as
                ''' FIELDS.CUSTOM_FIELDS and FIELDS.RECORD_STAMP.
                ''' </summary>
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const [RECORD_STAMP] As String = "RecordStamp"
            End Class
        End Class
        Public Class [MANUFACTURE_RETURN]
            Public Const TABLE_NAME As String = "[ic].[ManufactureReturn]"
            Public Class FIELDS
                Public Const [MANUFACTURE_RETURN_ID] As String = "ManufactureReturnId"
                Public Const [MANUFACTURE_RETURN_NUMBER] As String = "ManufactureReturnNumber"
                Public Const [DESCRIPTION] As String = "Description"
                Public Const SOURCE_TRANSACTION_TYPE_ID As String = "SourceTransactionTypeId"
                Public Const SOURCE_TRANSACTION_ID As String = "SourceTransactionId"
                Public Const SOURCE_TRANSACTION_LINE_ID As String = "SourceTransactionLineId"
                Public Const [TRANSACTION_DATE] As String = "TransactionDate"
                Public Const [NOTES] As String = "Notes"
                Public Const [USER_ID] As String = "UserId"
                ''' <summary>
                ''' The return header lists IsPosted, BatchNo, SequenceNo and AuditNo, as do the
                ''' issue and order headers. It has no work order or priority columns.
                ''' </summary>
                Public Const [IS_POSTED] As String = "IsPosted"
                Public Const [BATCH_NO] As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const [AUDIT_NO] As String = "AuditNo"
                Public Const [CREATED_BY] As String = "CreatedBy"
                Public Const [CREATED_ON] As String = "CreatedOn"
                Public Const [LAST_MODIFIED_BY] As String = "LastModifiedBy"
                Public Const [LAST_MODIFIED_ON] As String = "LastModifiedOn"
                Public Const [RECORD_STAMP] As String = "RecordStamp"
                Public Const [CUSTOM_FIELDS] As String = "CustomFields"
            End Class
        End Class
        Public Class [MANUFACTURE_RETURN_LINE]
            Public Const TABLE_NAME As String = "[ic].[ManufactureReturnLine]"
            Public Class FIELDS
                Public Const [MANUFACTURE_RETURN_LINE_ID] As String = "ManufactureReturnLineId"
                Public Const [MANUFACTURE_RETURN_ID] As String = "ManufactureReturnId"
                Public Const [LINE_NO] As String = "LineNo"
                Public Const [ASSEMBLY_ID] As String = "AssemblyId"
                Public Const [DESCRIPTION] As String = "Description"
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                Public Const [QUANTITY] As String = "Quantity"
                ''' <summary>
                ''' Return lines list both BaseQuantity and MaterialBaseQuantity. The issue line
                ''' table lists only the material one, next to its other quantity columns.
                ''' </summary>
                Public Const [BASE_QUANTITY] As String = "BaseQuantity"
                Public Const [MATERIAL_BASE_QUANTITY] As String = "MaterialBaseQuantity"
                Public Const [UNIT_COST] As String = "UnitCost"
                Public Const [TOTAL_COST] As String = "TotalCost"
                Public Const [NOTES] As String = "Notes"
                Public Const [FROM_LOCATION_ID] As String = "FromLocationId"
                Public Const [TO_LOCATION_ID] As String = "ToLocationId"
                Public Const SOURCE_ORDER_ID As String = "SourceOrderId"
                Public Const SOURCE_ORDER_LINE_ID As String = "SourceOrderLineId"
                Public Const [RECORD_STAMP] As String = "RecordStamp"
                Public Const [CUSTOM_FIELDS] As String = "CustomFields"
            End Class
        End Class
        Public Class [PRICE_SCALE]
            Public Const TABLE_NAME As String = "[ic].[PriceScale]"
            Public Class FIELDS
                Public Const [PRICE_SCALE_ID] As String = "PriceScaleId"
                Public Const [CODE] As String = "Code"
                Public Const [DESCRIPTION] As String = "Description"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const [CREATED_BY] As String = "CreatedBy"
                Public Const [CREATED_ON] As String = "CreatedOn"
                Public Const [LAST_MODIFIED_BY] As String = "LastModifiedBy"
                Public Const [LAST_MODIFIED_ON] As String = "LastModifiedOn"
                Public Const [RECORD_STAMP] As String = "RecordStamp"
            End Class
        End Class
        Public Class [PRODUCT]
            Public Const TABLE_NAME As String = "[ic].[Product]"
            Public Class FIELDS
                Public Const [PRODUCT_ID] As String = "ProductId"
                Public Const [CODE] As String = "Code"
                Public Const [DESCRIPTION] As String = "Description"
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
                Public Const SORT_CODE_ID As String = "SortCodeId"
                Public Const INVENTORY_POST_BY_METHOD_ID As String = "InventoryPostByMethodId"
                Public Const PRODUCT_GROUP_ID As String = "ProductGroupId"
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const COSTING_METHOD_ID As String = "CostingMethodId"
                Public Const MASS_VALUE As String = "MassValue"
                Public Const MASS_UNIT_ID As String = "MassUnitId"
                Public Const VOLUME_VALUE As String = "VolumeValue"
                Public Const VOLUME_UNIT_ID As String = "VolumeUnitId"
                Public Const REMARKS As String = "Remarks"
                Public Const LAST_COST As String = "LastCost"
                ''' <summary>
                ''' LAST_COST and STANDARD_COST are separate Product columns. UPDATE_STANDARD_COST
                ''' names a routine that takes costs, but nothing here says which column it writes.
                ''' </summary>
                Public Const STANDARD_COST As String = "StandardCost"
                Public Const SALES_TAX_CODE_ID As String = "SalesTaxCodeId"
                Public Const PURCHASES_TAX_CODE_ID As String = "PurchasesTaxCodeId"
                Public Const WEBSITE As String = "Website"
                Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                Public Const NOTES As String = "Notes"
                Public Const SALES_NOTES As String = "SalesNotes"
                Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                Public Const BACK_TO_BACK_ORDERING_METHOD_ID As String = "BackToBackOrderingMethodId"
                Public Const ENFORCE_CODE_STRUCTURE As String = "EnforceCodeStructure"
                Public Const ENFORCE_DESCRIPTION_STRUCTURE As String = "EnforceDescriptionStructure"
                Public Const ENFORCE_EXTENDED_DESCRIPTION_STRUCTURE As String = "EnforceExtendedDescriptionStructure"
                Public Const SETTINGS_MANAGED_BY_PRODUCT As String = "SettingsManagedByProduct"
                Public Const MINIMUM_MARKUP As String = "MinimumMarkup"
                ''' <summary>
                ''' MINIMUM_MARKUP and MINIMUM_INVENTORY_MARKUP_METHOD_ID are separate columns, a
                ''' value and a method identifier. Code needs both to know what the value means.
                ''' </summary>
                Public Const MINIMUM_INVENTORY_MARKUP_METHOD_ID As String = "MinimumInventoryMarkupMethodId"
                Public Const PRINT_LABELS As String = "PrintLabels"
                Public Const ALLOW_SALES_PICK As String = "AllowSalesPick"
                Public Const ALLOW_SALES As String = "AllowSales"
                Public Const ALLOW_PURCHASES As String = "AllowPurchases"
                Public Const ALLOW_JOBS As String = "AllowJobs"
                Public Const ALLOW_SERVICE As String = "AllowService"
                Public Const ALLOW_INVENTORY As String = "AllowInventory"
                Public Const STOP_SALE_ORDERS As String = "StopSaleOrders"
                Public Const STOP_PURCHASE_ORDERS As String = "StopPurchaseOrders"
                ''' <summary>
                ''' REPLACEMENT_PRODUCT_ID and SOURCE_FROM_PRODUCT_ID both hold a product identifier
                ''' inside the Product table itself, so one product row can point to other product
                ''' rows.
                ''' </summary>
                Public Const REPLACEMENT_PRODUCT_ID As String = "ReplacementProductId"
                Public Const REPLACEMENT_PRODUCT_PROMPT As String = "ReplacementProductPrompt"
                Public Const STOCK_REPLENISHMENT_OPTION_ID As String = "StockReplenishmentOptionId"
                Public Const IS_GIFT_CARD As String = "IsGiftCard"
                Public Const SOURCE_FROM_PRODUCT_ID As String = "SourceFromProductId"
                Public Const SOURCE_FROM_PRODUCT_CHOICE_ID As String = "SourceFromProductChoiceId"
                Public Const SOURCE_FROM_PRODUCT_RATIO_METHOD_ID As String = "SourceFromProductRatioMethodId"
                ''' <summary>
                ''' The four SOURCE_FROM_PRODUCT columns hold a product, a choice, a ratio method
                ''' and a ratio. The ratio column alone says nothing without its method column.
                ''' </summary>
                Public Const SOURCE_FROM_PRODUCT_RATIO As String = "SourceFromProductRatio"
                Public Const [CREATED_BY] As String = "CreatedBy"
                Public Const [CREATED_ON] As String = "CreatedOn"
                Public Const [LAST_MODIFIED_BY] As String = "LastModifiedBy"
                Public Const [LAST_MODIFIED_ON] As String = "LastModifiedOn"
                Public Const [RECORD_STAMP] As String = "RecordStamp"
            End Class
        End Class
        Public Class [PRODUCT_ALTERNATE]
            Public Const TABLE_NAME As String = "[ic].[ProductAlternate]"
            Public Class FIELDS
                Public Const [PRODUCT_ALTERNATE_ID] As String = "ProductAlternateId"
                Public Const [PRODUCT_ID] As String = "ProductId"
                ''' <summary>
                ''' Each alternate row holds two product identifiers, ProductId and
                ''' AlternateProductId. Ordering among the alternates of one product can use the
                ''' Priority column.
                ''' </summary>
                Public Const ALTERNATE_PRODUCT_ID As String = "AlternateProductId"
                Public Const [NOTES] As String = "Notes"
                Public Const [PRIORITY] As String = "Priority"
            End Class
        End Class
        Partial Public Class PRODUCT_ASSOCIATE
            ''' <summary>
            ''' PRODUCT_ASSOCIATE is declared Partial, so any other declaration of it merges with
            ''' this table name into one type.
            ''' </summary>
            Public Const TABLE_NAME As String = "[ic].[ProductAssociate]"
        End Class
    End Class

End Class
End Namespace
