' Holds the names of database routines in the ic schema, and the names of their parameters, as
' string constants. Calling code can then use a nested path such as
' IC.STORED_PROCS.DELETE_PRODUCT.PARAMETERS.PRODUCT_ID instead of typing the literal. Each routine
' gets its own class holding a ROUTINE_NAME. All but one also have a PARAMETERS class, and one has
' a FIELDS class of result column names. The routine classes sit in two groups, FUNCTIONS and
' STORED_PROCS, under the partial class IC. Nothing here runs or keeps state, so each string must
' keep matching the routine or parameter it names in the database.
Namespace Core.Data.Constants
Partial Public Class IC
	''' <summary>
	''' Collects the routines grouped as functions. They are written in the same ROUTINE_NAME plus
	''' PARAMETERS shape as the STORED_PROCS entries below, so only the enclosing class separates
	''' the two groups.
	''' </summary>
	Public Class FUNCTIONS

		''' <summary>
		''' Takes a single bin number parameter.
		''' </summary>
		Public Class SPLIT_BINS
			''' <summary>
			''' The value is a two-part T-SQL name: the schema ic, then the routine, each inside
			''' square brackets. The brackets delimit the identifiers, so the whole string is the
			''' qualified routine name and should not be split or re-quoted.
			''' </summary>
			Public Const ROUTINE_NAME As String = "[ic].[SplitBins]"
			''' <summary>
			''' Parameter names keep the leading @ that T-SQL puts on every parameter. Removing it
			''' would make the string differ from the routine's declared parameter.
			''' </summary>
			Public Class PARAMETERS
				Public Const BIN_NO As String = "@BinNo"
			End Class
		End Class

		''' <summary>
		''' Takes two product ids, the product and its replacement, passed under separate names so
		''' their order cannot be mixed up.
		''' </summary>
		Public Class INVALID_REPLACEMENT_PRODUCT_HIERARCHY
			Public Const ROUTINE_NAME As String = "[ic].[InvalidReplacementProductHierarchy]"
			Public Class PARAMETERS
				Public Const PRODUCT_ID As String = "@ProductId"
				Public Const REPLACEMENT_PRODUCT_ID As String = "@ReplacementProductId"
			End Class
		End Class

		Public Class ASSEMBLY_COMPONENTS_TRACKED
			Public Const ROUTINE_NAME As String = "[ic].[AssemblyComponentsTracked]"
			Public Class PARAMETERS
				Public Const ASSEMBLY_ID As String = "@AssemblyId"
			End Class
		End Class

		''' <summary>
		''' Besides the assembly id, takes a report level and a flag for always showing components.
		''' Three parameters must be supplied under these exact names.
		''' </summary>
		Public Class GET_ASSEMBLY_TREE
			Public Const ROUTINE_NAME As String = "[ic].[getAssemblyTree]"
			Public Class PARAMETERS
				Public Const ASSEMBLY_ID As String = "@AssemblyId"
				Public Const REPORT_LEVEL As String = "@ReportLevel"
				''' <summary>
				''' Because these are Const fields, their values are compiled into any assembly that
				''' uses them. Changing a string here takes effect in a referencing assembly only
				''' after that assembly is rebuilt.
				''' </summary>
				Public Const ALWAYS_SHOW_COMPONENTS As String = "@AlwaysShowComponents"
			End Class
		End Class

		''' <summary>
		''' Has the same single parameter name as GET_PRODUCT_UNIT_OF_MEASURE_BASE_UNIT_ID. Each
		''' class keeps its own constant, so renaming the parameter of one routine changes only that
		''' class.
		''' </summary>
		Public Class GET_PRODUCT_UNIT_OF_MEASURE_BASE_UNIT_COUNT
			Public Const ROUTINE_NAME As String = "[ic].[getProductUnitOfMeasureBaseUnitCount]"
			Public Class PARAMETERS
				Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
			End Class
		End Class

		''' <summary>
		''' Keyed by the same unit-of-measure id as the base-unit count routine above, but a
		''' separate routine name.
		''' </summary>
		Public Class GET_PRODUCT_UNIT_OF_MEASURE_BASE_UNIT_ID
			Public Const ROUTINE_NAME As String = "[ic].[getProductUnitOfMeasureBaseUnitId]"
			Public Class PARAMETERS
				Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
			End Class
		End Class

		''' <summary>
		''' Takes the product and location pair that QUANTITIES_ON_ORDER also uses, with identical
		''' parameter strings.
		''' </summary>
		Public Class GET_UNIT_COST
			Public Const ROUTINE_NAME As String = "[ic].[GetUnitCost]"
			Public Class PARAMETERS
				Public Const PRODUCT_ID As String = "@ProductId"
				Public Const LOCATION_ID As String = "@LocationId"
			End Class
		End Class

		''' <summary>
		''' Takes two unit-of-measure ids, a unit and a base unit, under distinct names.
		''' </summary>
		Public Class INVALID_UNIT_OF_MEASURE_HIERARCHY
			Public Const ROUTINE_NAME As String = "[ic].[InvalidUnitOfMeasureHierarchy]"
			Public Class PARAMETERS
				Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
				Public Const BASE_UNIT_OF_MEASURE_ID As String = "@BaseUnitOfMeasureId"
			End Class
		End Class

		''' <summary>
		''' Same product and location parameters as GET_UNIT_COST.
		''' </summary>
		Public Class QUANTITIES_ON_ORDER
			Public Const ROUTINE_NAME As String = "[ic].[QuantitiesOnOrder]"
			Public Class PARAMETERS
				Public Const PRODUCT_ID As String = "@ProductId"
				Public Const LOCATION_ID As String = "@LocationId"
			End Class
		End Class

		''' <summary>
		''' Five parameters: product, location, a start date, a date-inclusive flag and a batch
		''' number. VALUE_ON_HAND and CREATE_STOCKTAKE_LIST declare the same five names in the same
		''' order.
		''' </summary>
		Public Class QUANTITY_ON_HAND
			Public Const ROUTINE_NAME As String = "[ic].[QuantityOnHand]"
			Public Class PARAMETERS
				Public Const PRODUCT_ID As String = "@ProductId"
				Public Const LOCATION_ID As String = "@LocationId"
				Public Const START_DATE As String = "@StartDate"
				''' <summary>
				''' DATE_INCLUSIVE sits beside START_DATE and has its own parameter name, so the
				''' flag travels as a separate value from the date itself.
				''' </summary>
				Public Const DATE_INCLUSIVE As String = "@DateInclusive"
				Public Const BATCH_NO As String = "@BatchNo"
			End Class
		End Class

		''' <summary>
		''' Its parameter list matches QUANTITY_ON_HAND name for name, so a change to one routine's
		''' parameters does not carry over to the other without editing both classes.
		''' </summary>
		Public Class VALUE_ON_HAND

			Public Const ROUTINE_NAME As String = "[ic].[ValueOnHand]"

			Public Class PARAMETERS
				Public Const PRODUCT_ID As String = "@ProductId"
				Public Const LOCATION_ID As String = "@LocationId"
				Public Const START_DATE As String = "@StartDate"
				Public Const DATE_INCLUSIVE As String = "@DateInclusive"
				Public Const BATCH_NO As String = "@BatchNo"
			End Class

		End Class

	End Class

	Partial Public Class STORED_PROCS

		''' <summary>
		''' Four parameters: a search default id, a type, a priority and an active flag.
		''' </summary>
		Public Class MERGE_SEARCH_DEFAULT
			Public Const ROUTINE_NAME As String = "[ic].[mergeSearchDefault]"
			Public Class PARAMETERS
				Public Const SEARCH_DEFAULT_ID As String = "@SearchDefaultId"
				Public Const TYPE As String = "@Type"
				Public Const PRIORITY As String = "@Priority"
				Public Const IS_ACTIVE As String = "@IsActive"
			End Class
		End Class

		''' <summary>
		''' Takes a product id and a start and end date. The dated history routines below use the
		''' same START_DATE and END_DATE strings.
		''' </summary>
		Public Class GET_PRODUCT_SALES_PICK_HISTORY
			Public Const ROUTINE_NAME As String = "[ic].[getProductSalesPickHistory]"
			Public Class PARAMETERS
				Public Const PRODUCT_ID As String = "@PRODUCTId"
				Public Const START_DATE As String = "@StartDate"
				Public Const END_DATE As String = "@EndDate"
			End Class
		End Class

		Public Class GET_STRUCTURED_PRODUCT_SALES_PICK_HISTORY
			Public Const ROUTINE_NAME As String = "[ic].[getStructuredProductSalesPickHistory]"
			Public Class PARAMETERS
				Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
				Public Const START_DATE As String = "@StartDate"
				Public Const END_DATE As String = "@EndDate"
			End Class
		End Class

		''' <summary>
		''' Product quote history, with the same product id plus date range as the sales pick
		''' history.
		''' </summary>
		Public Class GET_PRODUCT_QUOTE_HISTORY
			Public Const ROUTINE_NAME As String = "[ic].[getProductQuoteHistory]"
			Public Class PARAMETERS
				Public Const PRODUCT_ID As String = "@ProductId"
				Public Const START_DATE As String = "@StartDate"
				Public Const END_DATE As String = "@EndDate"
			End Class
		End Class

		''' <summary>
		''' Structured-product version of the quote history, keyed by structured product id with the
		''' same date range.
		''' </summary>
		Public Class GET_STRUCTURED_PRODUCT_QUOTE_HISTORY
			Public Const ROUTINE_NAME As String = "[ic].[getStructuredProductQuoteHistory]"
			Public Class PARAMETERS
				Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
				Public Const START_DATE As String = "@StartDate"
				Public Const END_DATE As String = "@EndDate"
			End Class
		End Class

		''' <summary>
		''' Takes both a structured product id and a product id, the only routine here with both.
		''' </summary>
		Public Class GET_MATRIX_PRODUCTS
			Public Const ROUTINE_NAME As String = "[ic].[getMatrixProducts]"
			Public Class PARAMETERS
				Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
				Public Const PRODUCT_ID As String = "@ProductId"
			End Class
		End Class

		''' <summary>
		''' Five parameters: a sales order line id, the quantity to allocate, a reserve date, the
		''' last-modified-by value and an application key.
		''' </summary>
		Public Class ADJUST_ALLOCATION
			Public Const ROUTINE_NAME As String = "[ic].[adjustAllocation]"
			Public Class PARAMETERS
				Public Const SALES_ORDER_LINE_ID As String = "@SalesOrderLineId"
				Public Const QUANTITY_ALLOCATE As String = "@QuantityAllocate"
				Public Const RESERVE_DATE As String = "@ReserveDate"
				Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
				Public Const APPLICATION_KEY As String = "@ApplicationKey"
			End Class
		End Class

		''' <summary>
		''' Takes a components value, a target product, a quantity, a setting for how the quantity
		''' is updated, and an application key. GET_ASSEMBLY_REPLACE_WIZARD_LIST is a separate
		''' routine with its own parameters.
		''' </summary>
		Public Class ASSEMBLY_REPLACE_WIZARD
			Public Const ROUTINE_NAME As String = "[ic].[AssemblyReplaceWizard]"
			Public Class PARAMETERS
				Public Const COMPONENTS As String = "@Components"
				Public Const PRODUCT_TO As String = "@ProductTo"
				Public Const QUANTITY As String = "@Quantity"
				Public Const QUANTITY_UPDATE_USING As String = "@QuantityUpdateUsing"
				Public Const APPLICATION_KEY As String = "@ApplicationKey"
			End Class
		End Class

		''' <summary>
		''' Sits under STORED_PROCS yet declares the same five parameter names as QUANTITY_ON_HAND
		''' and VALUE_ON_HAND under FUNCTIONS.
		''' </summary>
		Public Class CREATE_STOCKTAKE_LIST
			Public Const ROUTINE_NAME As String = "[ic].[createStocktakeList]"
			Public Class PARAMETERS
				Public Const PRODUCT_ID As String = "@ProductId"
				Public Const LOCATION_ID As String = "@LocationId"
				Public Const START_DATE As String = "@StartDate"
				Public Const DATE_INCLUSIVE As String = "@DateInclusive"
				Public Const BATCH_NO As String = "@BatchNo"
			End Class
		End Class

		''' <summary>
		''' From here to DELETE_UNIT_OF_MEASURE, every delete class takes one id parameter named
		''' after the class, with five exceptions. DELETE_MANUFACTURE_ORDER_LINE and DELETE_PRODUCT
		''' take two, and the three DELETE_TRANSACTION_LINE_ classes take four or five.
		''' </summary>
		Public Class DELETE_ASSEMBLY
			Public Const ROUTINE_NAME As String = "[ic].[deleteAssembly]"
			Public Class PARAMETERS
				Public Const ASSEMBLY_ID As String = "@AssemblyId"
			End Class
		End Class

		Public Class DELETE_ASSEMBLY_COMPONENT
			Public Const ROUTINE_NAME As String = "[ic].[deleteAssemblyComponent]"
			Public Class PARAMETERS
				Public Const ASSEMBLY_COMPONENT_ID As String = "@AssemblyComponentId"
			End Class
		End Class

		Public Class DELETE_LOCATION
			Public Const ROUTINE_NAME As String = "[ic].[deleteLocation]"
			Public Class PARAMETERS
				Public Const LOCATION_ID As String = "@LocationId"
			End Class
		End Class

		Public Class DELETE_MANUFACTURE_ISSUE_MATERIAL
			Public Const ROUTINE_NAME As String = "[ic].[deleteManufactureIssueMaterial]"
			Public Class PARAMETERS
				Public Const MANUFACTURE_ISSUE_MATERIAL_ID As String = "@ManufactureIssueMaterialId"
			End Class
		End Class

		Public Class DELETE_MANUFACTURE_RETURN_MATERIAL
			Public Const ROUTINE_NAME As String = "[ic].[deleteManufactureReturnMaterial]"
			Public Class PARAMETERS
				Public Const MANUFACTURE_RETURN_MATERIAL_ID As String = "@ManufactureReturnMaterialId"
			End Class
		End Class

		Public Class DELETE_MANUFACTURE_ISSUE
			Public Const ROUTINE_NAME As String = "[ic].[deleteManufactureIssue]"
			Public Class PARAMETERS
				Public Const MANUFACTURE_ISSUE_ID As String = "@ManufactureIssueId"
			End Class
		End Class

		Public Class DELETE_MANUFACTURE_ORDER
			Public Const ROUTINE_NAME As String = "[ic].[deleteManufactureOrder]"
			Public Class PARAMETERS
				Public Const MANUFACTURE_ORDER_ID As String = "@ManufactureOrderId"
			End Class
		End Class

		Public Class DELETE_MANUFACTURE_ISSUE_LINE
			Public Const ROUTINE_NAME As String = "[ic].[deleteManufactureIssueLine]"
			Public Class PARAMETERS
				Public Const MANUFACTURE_ISSUE_LINE_ID As String = "@ManufactureIssueLineId"
			End Class
		End Class

		Public Class DELETE_MANUFACTURE_ORDER_LINE
			Public Const ROUTINE_NAME As String = "[ic].[deleteManufactureOrderLine]"
			Public Class PARAMETERS
				Public Const MANUFACTURE_ORDER_LINE_ID As String = "@ManufactureOrderLineId"
				Public Const APPLICATION_KEY As String = "@ApplicationKey"
			End Class
		End Class

		Public Class DELETE_MANUFACTURE_RETURN
			Public Const ROUTINE_NAME As String = "[ic].[deleteManufactureReturn]"
			Public Class PARAMETERS
				Public Const MANUFACTURE_RETURN_ID As String = "@ManufactureReturnId"
			End Class
		End Class

		Public Class DELETE_MANUFACTURE_RETURN_LINE
			Public Const ROUTINE_NAME As String = "[ic].[deleteManufactureReturnLine]"
			Public Class PARAMETERS
				Public Const MANUFACTURE_RETURN_LINE_ID As String = "@ManufactureReturnLineId"
			End Class
		End Class

		Public Class DELETE_PRICE_SCALE
			Public Const ROUTINE_NAME As String = "[ic].[deletePriceScale]"
			Public Class PARAMETERS
				Public Const PRICE_SCALE_ID As String = "@PriceScaleId"
			End Class
		End Class

		''' <summary>
		''' Declares both a single product id and a product id list as separate parameter names.
		''' </summary>
		Public Class DELETE_PRODUCT
			Public Const ROUTINE_NAME As String = "[ic].[deleteProduct]"
			Public Class PARAMETERS
				Public Const PRODUCT_ID As String = "@ProductId"
				Public Const PRODUCT_ID_LIST As String = "@ProductIdList"
			End Class
		End Class

		Public Class DELETE_PRODUCT_ALTERNATE
			Public Const ROUTINE_NAME As String = "[ic].[deleteProductAlternate]"
			Public Class PARAMETERS
				Public Const PRODUCT_ALTERNATE_ID As String = "@ProductAlternateId"
			End Class
		End Class

		Public Class DELETE_PRODUCT_ASSOCIATE
			Public Const ROUTINE_NAME As String = "[ic].[deleteProductAssociate]"
			Public Class PARAMETERS
				Public Const PRODUCT_ASSOCIATE_ID As String = "@ProductAssociateId"
			End Class
		End Class

		Public Class DELETE_PRODUCT_BALANCE
			Public Const ROUTINE_NAME As String = "[ic].[deleteProductBalance]"
			Public Class PARAMETERS
				Public Const PRODUCT_BALANCE_ID As String = "@ProductBalanceId"
			End Class
		End Class

		Public Class DELETE_PRODUCT_BARCODE
			Public Const ROUTINE_NAME As String = "[ic].[deleteProductBarcode]"
			Public Class PARAMETERS
				Public Const PRODUCT_BARCODE_ID As String = "@ProductBarcodeId"
			End Class
		End Class

		Public Class DELETE_PRODUCT_CUSTOMER
			Public Const ROUTINE_NAME As String = "[ic].[deleteProductCustomer]"
			Public Class PARAMETERS
				Public Const PRODUCT_CUSTOMER_ID As String = "@ProductCustomerId"
			End Class
		End Class

		Public Class DELETE_PRODUCT_GROUP
			Public Const ROUTINE_NAME As String = "[ic].[deleteProductGroup]"
			Public Class PARAMETERS
				Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
			End Class
		End Class

		Public Class DELETE_PRODUCT_LOCATION
			Public Const ROUTINE_NAME As String = "[ic].[deleteProductLocation]"
			Public Class PARAMETERS
				Public Const PRODUCT_LOCATION_ID As String = "@ProductLocationId"
			End Class
		End Class

		Public Class DELETE_PRODUCT_PRICE
			Public Const ROUTINE_NAME As String = "[ic].[deleteProductPrice]"
			Public Class PARAMETERS
				Public Const PRODUCT_PRICE_ID As String = "@ProductPriceId"
			End Class
		End Class

		Public Class DELETE_PRODUCT_STRUCTURE
			Public Const ROUTINE_NAME As String = "[ic].[deleteProductStructure]"
			Public Class PARAMETERS
				Public Const PRODUCT_STRUCTURE_ID As String = "@ProductStructureId"
			End Class
		End Class

		Public Class DELETE_PRODUCT_STRUCTURE_SEGMENT
			Public Const ROUTINE_NAME As String = "[ic].[deleteProductStructureSegment]"
			Public Class PARAMETERS
				Public Const PRODUCT_STRUCTURE_SEGMENT_ID As String = "@ProductStructureSegmentId"
			End Class
		End Class

		Public Class DELETE_PRODUCT_SUPPLIER
			Public Const ROUTINE_NAME As String = "[ic].[deleteProductSupplier]"
			Public Class PARAMETERS
				Public Const PRODUCT_SUPPLIER_ID As String = "@ProductSupplierId"
			End Class
		End Class

		Public Class DELETE_PRODUCT_UNIT_OF_MEASURE
			Public Const ROUTINE_NAME As String = "[ic].[deleteProductUnitOfMeasure]"
			Public Class PARAMETERS
				Public Const PRODUCT_UNIT_OF_MEASURE_ID As String = "@ProductUnitOfMeasureId"
			End Class
		End Class

		Public Class DELETE_STOCKTAKE
			Public Const ROUTINE_NAME As String = "[ic].[deleteStocktake]"
			Public Class PARAMETERS
				Public Const STOCKTAKE_ID As String = "@StocktakeId"
			End Class
		End Class

		Public Class DELETE_STOCKTAKE_LINE
			Public Const ROUTINE_NAME As String = "[ic].[deleteStocktakeLine]"
			Public Class PARAMETERS
				Public Const STOCKTAKE_LINE_ID As String = "@StocktakeLineId"
			End Class
		End Class

		Public Class DELETE_STRUCTURE
			Public Const ROUTINE_NAME As String = "[ic].[deleteStructure]"
			Public Class PARAMETERS
				Public Const STRUCTURE_ID As String = "@StructureId"
			End Class
		End Class

		Public Class DELETE_STRUCTURED_PRODUCT
			Public Const ROUTINE_NAME As String = "[ic].[deleteStructuredProduct]"
			Public Class PARAMETERS
				Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
			End Class
		End Class

		Public Class DELETE_STRUCTURED_PRODUCT_LOCATION
			Public Const ROUTINE_NAME As String = "[ic].[deleteStructuredProductLocation]"
			Public Class PARAMETERS
				Public Const STRUCTURED_PRODUCT_LOCATION_ID As String = "@StructuredProductLocationId"
			End Class
		End Class

		Public Class DELETE_STRUCTURED_PRODUCT_PRICE
			Public Const ROUTINE_NAME As String = "[ic].[deleteStructuredProductPrice]"
			Public Class PARAMETERS
				Public Const STRUCTURED_PRODUCT_PRICE_ID As String = "@StructuredProductPriceId"
			End Class
		End Class

		Public Class DELETE_STRUCTURED_PRODUCT_SUPPLIER
			Public Const ROUTINE_NAME As String = "[ic].[deleteStructuredProductSupplier]"
			Public Class PARAMETERS
				Public Const STRUCTURED_PRODUCT_SUPPLIER_ID As String = "@StructuredProductSupplierId"
			End Class
		End Class

		Public Class DELETE_STRUCTURED_PRODUCT_UNIT_OF_MEASURE
			Public Const ROUTINE_NAME As String = "[ic].[deleteStructuredProductUnitOfMeasure]"
			Public Class PARAMETERS
				Public Const STRUCTURED_PRODUCT_UNIT_OF_MEASURE_ID As String = "@StructuredProductUnitOfMeasureId"
			End Class
		End Class

		Public Class DELETE_STRUCTURE_TYPE
			Public Const ROUTINE_NAME As String = "[ic].[deleteStructureType]"
			Public Class PARAMETERS
				Public Const STRUCTURE_TYPE_ID As String = "@StructureTypeId"
			End Class
		End Class

		''' <summary>
		''' Identifies a transaction line by its transaction type id and line id, plus a product id
		''' and a location id. The serial-number and tracking-detail classes below declare these
		''' same four strings.
		''' </summary>
		Public Class DELETE_TRANSACTION_LINE_LOT_NUMBERS
			Public Const ROUTINE_NAME As String = "[ic].[deleteTransactionLineLotNumbers]"
			Public Class PARAMETERS
				Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
				Public Const TRANSACTION_LINE_ID As String = "@TransactionLineId"
				Public Const PRODUCT_ID As String = "@ProductId"
				Public Const LOCATION_ID As String = "@LocationId"
			End Class
		End Class

		Public Class DELETE_TRANSACTION_LINE_SERIAL_NUMBERS
			Public Const ROUTINE_NAME As String = "[ic].[deleteTransactionLineSerialNumbers]"
			Public Class PARAMETERS
				Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
				Public Const TRANSACTION_LINE_ID As String = "@TransactionLineId"
				Public Const PRODUCT_ID As String = "@ProductId"
				Public Const LOCATION_ID As String = "@LocationId"
				''' <summary>
				''' Adds a lot number ids parameter after the four shared ones, giving five.
				''' </summary>
				Public Const LOT_NUMBER_IDS As String = "@LotNumberIds"

			End Class
		End Class

		Public Class DELETE_TRANSACTION_LINE_TRACKING_DETAILS
			Public Const ROUTINE_NAME As String = "[ic].[deleteTransactionLineTrackingDetails]"
			Public Class PARAMETERS
				Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
				Public Const TRANSACTION_LINE_ID As String = "@TransactionLineId"
				''' <summary>
				''' Adds a child line id, declared between the transaction line id and the product
				''' id. The parameter count is also five.
				''' </summary>
				Public Const CHILD_LINE_ID As String = "@ChildLineId"
				Public Const PRODUCT_ID As String = "@ProductId"
				Public Const LOCATION_ID As String = "@LocationId"
			End Class
		End Class

		Public Class DELETE_TRANSFER
			Public Const ROUTINE_NAME As String = "[ic].[deleteTransfer]"
			Public Class PARAMETERS
				Public Const TRANSFER_ID As String = "@TransferId"
			End Class
		End Class

		Public Class DELETE_TRANSFER_LINE
			Public Const ROUTINE_NAME As String = "[ic].[deleteTransferLine]"
			Public Class PARAMETERS
				Public Const TRANSFER_LINE_ID As String = "@TransferLineId"
			End Class
		End Class

		Public Class DELETE_UNIT_OF_MEASURE
			Public Const ROUTINE_NAME As String = "[ic].[deleteUnitOfMeasure]"
			Public Class PARAMETERS
				Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
			End Class
		End Class

		''' <summary>
		''' Five parameters: a start and end date, a customer id, a product id and a flag for
		''' showing unallocated lines.
		''' </summary>
		Public Class GET_ALLOCATED_STOCK_LINES
			Public Const ROUTINE_NAME As String = "[ic].[getAllocateStockLines]"
			Public Class PARAMETERS
				Public Const START_DATE As String = "@StartDate"
				Public Const END_DATE As String = "@EndDate"
				Public Const CUSTOMER_ID As String = "@CustomerId"
				Public Const PRODUCT_ID As String = "@ProductId"
				Public Const SHOW_UNALLOCATED As String = "@ShowUnAllocated"

			End Class
		End Class

		''' <summary>
		''' Takes one sales order lines parameter.
		''' </summary>
		Public Class REFRESH_ALLOCATED_STOCK_LINES
			Public Const ROUTINE_NAME As String = "[ic].[refreshAllocatedStockLines]"
			Public Class PARAMETERS
				Public Const SALES_ORDER_LINES As String = "@SalesOrderLines"
			End Class
		End Class

		''' <summary>
		''' Four parameters: a product id, a group id, a sort code id and a product-from value.
		''' </summary>
		Public Class GET_ASSEMBLY_REPLACE_WIZARD_LIST
			Public Const ROUTINE_NAME As String = "[ic].[getAssemblyReplaceWizardList]"
			Public Class PARAMETERS
				Public Const PRODUCT_ID As String = "@ProductId"
				Public Const GROUP_ID As String = "@GroupId"
				Public Const SORT_CODE_ID As String = "@SortCodeId"
				Public Const PRODUCT_FROM As String = "@ProductFrom"
			End Class
		End Class

		''' <summary>
		''' Takes a single product id.
		''' </summary>
		Public Class GET_ASSEMBLY_WHERE_USED_LIST
			Public Const ROUTINE_NAME As String = "[ic].[getAssemblyWhereUsedList]"
			Public Class PARAMETERS
				Public Const PRODUCT_ID As String = "@ProductId"
			End Class
		End Class

		''' <summary>
		''' Takes a product id and a serial numbers value.
		''' </summary>
		Public Class GET_DUPLICATE_SERIAL_NUMBERS
			Public Const ROUTINE_NAME As String = "[ic].[getDuplicateSerialNumbers]"
			Public Class PARAMETERS
				Public Const PRODUCT_ID As String = "@ProductId"
				Public Const SERIAL_NUMBERS As String = "@SerialNumbers"

			End Class
		End Class

		Public Class GET_BASE_UNIT_OF_MEASURE_IDS
			Public Const ROUTINE_NAME As String = "[ic].[getBaseUnitOfMeasureIds]"
			Public Class PARAMETERS
				Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
			End Class
		End Class

		''' <summary>
		''' Takes a single manufacture issue id, the same string DELETE_MANUFACTURE_ISSUE uses.
		''' </summary>
		Public Class GET_MANUFACTURE_ISSUE
			Public Const ROUTINE_NAME As String = "[ic].[getManufactureIssue]"
			Public Class PARAMETERS
				Public Const MANUFACTURE_ISSUE_ID As String = "@ManufactureIssueId"
			End Class
		End Class

		''' <summary>
		''' Keyed by an assembly product id plus the shared start and end date names. It is the only
		''' routine class here that also has a FIELDS class.
		''' </summary>
		Public Class GET_MANUFACTURE_HISTORY
			Public Const ROUTINE_NAME As String = "[ic].[getManufactureHistory]"
			Public Class PARAMETERS
				Public Const ASSEMBLY_PRODUCT_ID As String = "@AssemblyProductId"
				Public Const START_DATE As String = "@StartDate"
				Public Const END_DATE As String = "@EndDate"
			End Class
			''' <summary>
			''' These strings carry no @ prefix, unlike the PARAMETERS names. They match column
			''' names, so code reading the routine's result looks values up under these names.
			''' </summary>
			Public Class FIELDS
				''' <summary>
				''' The block from TransactionId to IsPosted holds transaction-wide values such as
				''' number, date, customer and audit stamps. The block from TRANSACTION_LINE_ID
				''' onward holds per-line values such as LineNo, quantities and costs.
				''' </summary>
				Public Const TRANSACTION_ID As String = "TransactionId"
				Public Const TRANSACTION_NUMBER As String = "TransactionNumber"
				Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
				Public Const TRANSACTION_DATE As String = "TransactionDate"
				Public Const DESCRIPTION As String = "Description"
				Public Const NOTES As String = "Notes"
				Public Const CUSTOMER_ID As String = "CustomerId"
				Public Const CUSTOMER_NAME As String = "CustomerName"
				Public Const CUSTOMER_CODE As String = "CustomerCode"
				Public Const CREATED_BY As String = "CreatedBy"
				Public Const CREATED_ON As String = "CreatedOn"
				Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
				Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
				Public Const IS_POSTED As String = "IsPosted"
				Public Const TRANSACTION_LINE_ID As String = "TransactionLineId"
				Public Const ASSEMBLY_ID As String = "AssemblyId"
				Public Const LINE_NO As String = "LineNo"
				Public Const SOURCE_MANUFACTURE_ORDER_NUMBER As String = "SourceManufactureOrderNumber"
				Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
				''' <summary>
				''' The unit-of-measure factor is its own column, next to the ordered, issued and
				''' returned quantities.
				''' </summary>
				Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
				Public Const QUANTITY_ORDERED As String = "QuantityOrdered"
				Public Const QUANTITY_ISSUED As String = "QuantityIssued"
				Public Const QUANTITY_RETURNED As String = "QuantityReturned"
				''' <summary>
				''' Unit cost and total cost come back as two separate columns.
				''' </summary>
				Public Const UNIT_COST As String = "UnitCost"
				Public Const TOTAL_COST As String = "TotalCost"
				Public Const CUSTOM_FIELDS As String = "CustomFields"
				Public Const RECORD_STAMP As String = "RecordStamp"
				Public Const IS_LINE_OUTSTANDING As String = "IsLineOutstanding"

				''' <summary>
				''' The constant names say assembly but the column strings are "ProductCode" and
				''' "ProductDescription". Look up these columns by the string, not the constant
				''' name.
				''' </summary>
				Public Const ASSEMBLY_CODE As String = "ProductCode"
				Public Const ASSEMBLY_DESCRIPTION As String = "ProductDescription"
				Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
				Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"
				''' <summary>
				''' Both ends of the movement get a code and a description column: from-location
				''' first, then to-location.
				''' </summary>
				Public Const FROM_LOCATION_CODE As String = "FromLocationCode"
				Public Const FROM_LOCATION_DESCRIPTION As String = "FromLocationDescription"
				Public Const TO_LOCATION_CODE As String = "ToLocationCode"
				Public Const TO_LOCATION_DESCRIPTION As String = "ToLocationDescription"

			End Class
		End Class

		Partial Public Class GET_MANUFACTURE_HISTORY_LINES
			''' <summary>
			''' Declares only a ROUTINE_NAME and no PARAMETERS class. Being Partial, it can receive
			''' further members from another declaration of the same class.
			''' </summary>
			Public Const ROUTINE_NAME As String = "[ic].[getManufactureHistoryLines]"
		End Class

	End Class
End Class
End Namespace
