' Holds the fixed names used to call database stored routines: each nested group pairs one
' bracketed routine name with a PARAMETERS class of "@"-prefixed parameter names. A caller reads a
' value by its full path, so IC.STORED_PROCS.MERGE_PRODUCT.PARAMETERS.CODE gives "@Code" and
' IC.STORED_PROCS.MERGE_PRODUCT.ROUTINE_NAME gives "[ic].[mergeProduct]". No group holds state or
' runs code, so the order in which groups or constants are read never matters. Const values are
' fixed when each referencing project is built, so after renaming a routine or parameter here,
' every project that uses these constants must be rebuilt.
Namespace Core.Data.Constants
Partial Public Class IC
  Partial Public Class STORED_PROCS

    ''' <summary>
    ''' Takes only three parameters: the issue id, the modifying user and the application key.
    ''' Unlike the merge groups with a LAST_MODIFIED_BY, it has no LAST_MODIFIED_ON, so callers
    ''' cannot supply a modification time through this group.
    ''' </summary>
    Public Class MARK_MANUFACTURE_ISSUE_AS_COMPLETE
      ''' <summary>
      ''' The value is a schema-qualified T-SQL name with each part in square brackets ("[ic]" then
      ''' "[mergeX]"), so it can be used as command text without further quoting. Every ROUTINE_NAME
      ''' in this file follows that two-part bracketed form.
      ''' </summary>
      Public Const ROUTINE_NAME As String = "[ic].[markManufactureIssueAsComplete]"

      ''' <summary>
      ''' Every value in a PARAMETERS class starts with "@", the T-SQL parameter prefix, followed by
      ''' the name in PascalCase. The same name can appear in several groups, and qualifying it with
      ''' its group keeps each reference clear.
      ''' </summary>
      Public Class PARAMETERS
        Public Const MANUFACTURE_ISSUE_ID As String = "@ManufactureIssueId"
        Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
        ''' <summary>
        ''' APPLICATION_KEY appears in most groups but not in MERGE_DEFAULT,
        ''' MERGE_PRODUCT_ALTERNATE, MERGE_PRODUCT_ASSOCIATE, MERGE_PRODUCT_BARCODE or
        ''' MERGE_PRODUCT_CUSTOMER. Check a group before assuming it has this constant.
        ''' </summary>
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    ''' <summary>
    ''' Fifteen parameter names. Besides VERSION it carries CURRENT_VERSION and VERSION_HASH, so a
    ''' change to any of the three must be matched in the routine's own parameter list. It also
    ''' carries both audit names, LAST_MODIFIED_BY and LAST_MODIFIED_ON.
    ''' </summary>
    Public Class MERGE_ASSEMBLY
      Public Const ROUTINE_NAME As String = "[ic].[mergeAssembly]"

      Public Class PARAMETERS
        Public Const ASSEMBLY_ID As String = "@AssemblyId"
        Public Const PRODUCT_ID As String = "@ProductId"
        Public Const VERSION As String = "@Version"
        Public Const LEAD_TIME As String = "@LeadTime"
        Public Const ESTIMATED_COST As String = "@EstimatedCost"
        ''' <summary>
        ''' Three separate manufacture flags follow (CAN_MANUFACTURE, ON_THE_FLY, ON_DELIVERY). Each
        ''' is its own parameter name, not a combined value.
        ''' </summary>
        Public Const CAN_MANUFACTURE As String = "@CanManufacture"
        Public Const CAN_MANUFACTURE_ON_THE_FLY As String = "@CanManufactureOnTheFly"
        Public Const CAN_MANUFACTURE_ON_DELIVERY As String = "@CanManufactureOnDelivery"
        Public Const IS_EXPLODABLE As String = "@IsExplodable"
        Public Const SHOW_COMPONENTS As String = "@ShowComponents"
        Public Const CURRENT_VERSION As String = "@CurrentVersion"
        Public Const VERSION_HASH As String = "@VersionHash"
        Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
        Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    ''' <summary>
    ''' Thirteen parameter names tie a component row to ASSEMBLY_ID and PRODUCT_ID. Unlike
    ''' MERGE_ASSEMBLY, this group has no LAST_MODIFIED_BY or LAST_MODIFIED_ON.
    ''' </summary>
    Public Class MERGE_ASSEMBLY_COMPONENT
      Public Const ROUTINE_NAME As String = "[ic].[mergeAssemblyComponent]"

      Public Class PARAMETERS
        Public Const ASSEMBLY_COMPONENT_ID As String = "@AssemblyComponentId"
        Public Const ASSEMBLY_ID As String = "@AssemblyId"
        Public Const PRODUCT_ID As String = "@ProductId"
        Public Const COMPONENT_ITEM_TYPE_ID As String = "@ComponentItemTypeId"
        Public Const QUANTITY As String = "@Quantity"
        Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
        ''' <summary>
        ''' UNIT_OF_MEASURE_FACTOR sits next to UNIT_OF_MEASURE_ID here and in the issue, return and
        ''' order line groups and both material groups. The barcode and customer groups carry only
        ''' the id.
        ''' </summary>
        Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
        Public Const WASTAGE_PERCENTAGE As String = "@WastagePercentage"
        Public Const SORT_ORDER As String = "@SortOrder"
        Public Const DESCRIPTION As String = "@Description"
        Public Const IS_RETURNABLE As String = "@IsReturnable"
        ''' <summary>
        ''' SETUP_AND_TEARDOWN_COST also appears in the issue line and order line groups, which add
        ''' SETUP_AND_TEARDOWN_UNIT_COST as well. The return line group has neither.
        ''' </summary>
        Public Const SETUP_AND_TEARDOWN_COST As String = "@SetupAndTeardownCost"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    ''' <summary>
    ''' Takes only two names, a key and a value, with no application key and no audit parameters. It
    ''' is the smallest group in the file.
    ''' </summary>
    Public Class MERGE_DEFAULT
      Public Const ROUTINE_NAME As String = "[ic].[mergeDefault]"

      Public Class PARAMETERS
        Public Const OPTION_KEY As String = "@OptionKey"
        Public Const OPTION_VALUE As String = "@OptionValue"
      End Class

    End Class

    ''' <summary>
    ''' Twenty-five parameter names. The eighteen account ids from SALES_ACCOUNT_ID to
    ''' OVERHEAD_ACCRUAL_ACCOUNT_ID match those in MERGE_PRODUCT_GROUP name for name and in the same
    ''' order, so an account added or renamed here usually needs the same change there.
    ''' </summary>
    Public Class MERGE_LOCATION
      Public Const ROUTINE_NAME As String = "[ic].[mergeLocation]"

      Public Class PARAMETERS
        Public Const LOCATION_ID As String = "@LocationId"
        ''' <summary>
        ''' DESCRIPTION and CODE are declared in this order in both this group and
        ''' MERGE_PRODUCT_GROUP. Declaration order does not affect the string values.
        ''' </summary>
        Public Const DESCRIPTION As String = "@Description"
        Public Const CODE As String = "@Code"
        Public Const SALES_ACCOUNT_ID As String = "@SalesAccountId"
        Public Const PURCHASES_ACCOUNT_ID As String = "@PurchasesAccountId"
        Public Const CLOSING_INVENTORY_ACCOUNT_ID As String = "@ClosingInventoryAccountId"
        Public Const COST_OF_SALE_ACCOUNT_ID As String = "@CostOfSaleAccountId"
        Public Const COST_OF_PURCHASE_ACCOUNT_ID As String = "@CostOfPurchaseAccountId"
        Public Const COST_OF_MANUFACTURING_ACCOUNT_ID As String = "@CostOfManufacturingAccountId"
        Public Const COST_OF_JOB_ACCOUNT_ID As String = "@CostOfJobAccountId"
        Public Const COST_OF_SERVICE_ACCOUNT_ID As String = "@CostOfServiceAccountId"
        Public Const COST_OF_INVENTORY_ACCOUNT_ID As String = "@CostOfInventoryAccountId"
        Public Const INVENTORY_ACCOUNT_ID As String = "@InventoryAccountId"
        Public Const SALES_ACCRUAL_ACCOUNT_ID As String = "@SalesAccrualAccountId"
        Public Const PURCHASES_ACCRUAL_ACCOUNT_ID As String = "@PurchasesAccrualAccountId"
        Public Const JOB_ACCRUAL_ACCOUNT_ID As String = "@JobAccrualAccountId"
        Public Const SERVICE_ACCRUAL_ACCOUNT_ID As String = "@ServiceAccrualAccountId"
        Public Const LABOUR_ACCOUNT_ID As String = "@LabourAccountId"
        Public Const LABOUR_ACCRUAL_ACCOUNT_ID As String = "@LabourAccrualAccountId"
        Public Const OVERHEAD_ACCOUNT_ID As String = "@OverheadAccountId"
        Public Const OVERHEAD_ACCRUAL_ACCOUNT_ID As String = "@OverheadAccrualAccountId"
        ''' <summary>
        ''' IS_ACTIVE, the two audit names and APPLICATION_KEY close this group, just as they close
        ''' MERGE_PRODUCT_GROUP.
        ''' </summary>
        Public Const IS_ACTIVE As String = "@IsActive"
        Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
        Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    ''' <summary>
    ''' Eight parameter names, with LOT_NUMBERS kept plural as it stands. The group has
    ''' LAST_MODIFIED_BY but no LAST_MODIFIED_ON, so only the modifying user is passed by name.
    ''' </summary>
    Public Class MERGE_LOT_NUMBER
      Public Const ROUTINE_NAME As String = "[ic].[mergeLotNumber]"

      Public Class PARAMETERS
        Public Const LOT_NUMBERS As String = "@LotNumbers"
        Public Const IS_POSTED As String = "@IsPosted"
        Public Const UPDATE_TRACKING As String = "@UpdateTracking"
        ''' <summary>
        ''' TRANSACTION_DATE, TRANSACTION_NUMBER and TRANSACTION_TYPE are separate names here. The
        ''' manufacture header groups instead use TRANSACTION_DATE along with the
        ''' SOURCE_TRANSACTION_* names.
        ''' </summary>
        Public Const TRANSACTION_DATE As String = "@TransactionDate"
        Public Const TRANSACTION_NUMBER As String = "@TransactionNumber"
        Public Const TRANSACTION_TYPE As String = "@TransactionType"
        Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    ''' <summary>
    ''' Twenty-one parameter names. The return header shares fifteen of them (with RETURN in place
    ''' of ISSUE) and lacks six: USE_WORK_ORDER, MANUFACTURE_WORK_ORDER_STATUS_ID, PRIORITY_ID,
    ''' MANUFACTURE_ON, MANUFACTURE_BEFORE and MANUFACTURE_COMPLETED_ON. The order header has no
    ''' SOURCE_TRANSACTION_* names and no BATCH_NO or SEQUENCE_NO.
    ''' </summary>
    Public Class MERGE_MANUFACTURE_ISSUE
      Public Const ROUTINE_NAME As String = "[ic].[mergeManufactureIssue]"

      Public Class PARAMETERS
        Public Const MANUFACTURE_ISSUE_ID As String = "@ManufactureIssueId"
        Public Const MANUFACTURE_ISSUE_NUMBER As String = "@ManufactureIssueNumber"
        Public Const DESCRIPTION As String = "@Description"
        ''' <summary>
        ''' The three SOURCE_TRANSACTION_* names (type id, id, line id) appear with the same values
        ''' in MERGE_MANUFACTURE_RETURN.
        ''' </summary>
        Public Const SOURCE_TRANSACTION_TYPE_ID As String = "@SourceTransactionTypeId"
        Public Const SOURCE_TRANSACTION_ID As String = "@SourceTransactionId"
        Public Const SOURCE_TRANSACTION_LINE_ID As String = "@SourceTransactionLineId"
        Public Const TRANSACTION_DATE As String = "@TransactionDate"
        Public Const NOTES As String = "@Notes"
        Public Const USE_WORK_ORDER As String = "@UseWorkOrder"
        Public Const MANUFACTURE_WORK_ORDER_STATUS_ID As String = "@ManufactureWorkOrderStatusId"
        Public Const USER_ID As String = "@UserId"
        Public Const PRIORITY_ID As String = "@PriorityId"
        Public Const MANUFACTURE_ON As String = "@ManufactureOn"
        Public Const MANUFACTURE_BEFORE As String = "@ManufactureBefore"
        Public Const MANUFACTURE_COMPLETED_ON As String = "@ManufactureCompletedOn"
        Public Const IS_POSTED As String = "@IsPosted"
        ''' <summary>
        ''' BATCH_NO and SEQUENCE_NO appear only in this group and MERGE_MANUFACTURE_RETURN.
        ''' </summary>
        Public Const BATCH_NO As String = "@BatchNo"
        Public Const SEQUENCE_NO As String = "@SequenceNo"
        Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
        Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    ''' <summary>
    ''' Twenty parameter names. The return line group has eighteen: the same names apart from ISSUE
    ''' becoming RETURN, minus both SETUP_AND_TEARDOWN_* entries.
    ''' </summary>
    Public Class MERGE_MANUFACTURE_ISSUE_LINE
      Public Const ROUTINE_NAME As String = "[ic].[mergeManufactureIssueLine]"

      Public Class PARAMETERS
        Public Const MANUFACTURE_ISSUE_LINE_ID As String = "@ManufactureIssueLineId"
        Public Const MANUFACTURE_ISSUE_ID As String = "@ManufactureIssueId"
        Public Const LINE_NO As String = "@LineNo"
        Public Const ASSEMBLY_ID As String = "@AssemblyId"
        Public Const DESCRIPTION As String = "@Description"
        Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
        Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
        Public Const QUANTITY As String = "@Quantity"
        ''' <summary>
        ''' BASE_QUANTITY and MATERIAL_BASE_QUANTITY are two separate names, and the return line
        ''' group has both as well.
        ''' </summary>
        Public Const BASE_QUANTITY As String = "@BaseQuantity"
        Public Const MATERIAL_BASE_QUANTITY As String = "@MaterialBaseQuantity"
        Public Const UNIT_COST As String = "@UnitCost"
        Public Const TOTAL_COST As String = "@TotalCost"
        Public Const NOTES As String = "@Notes"
        ''' <summary>
        ''' FROM_LOCATION_ID and TO_LOCATION_ID come before the SOURCE_ORDER_* names here but after
        ''' them in the return line group. Each still holds the same string in both groups.
        ''' </summary>
        Public Const FROM_LOCATION_ID As String = "@FromLocationId"
        Public Const TO_LOCATION_ID As String = "@ToLocationId"
        Public Const SOURCE_ORDER_ID As String = "@SourceOrderId"
        Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"
        Public Const SETUP_AND_TEARDOWN_UNIT_COST As String = "@SetupAndTeardownUnitCost"
        Public Const SETUP_AND_TEARDOWN_COST As String = "@SetupAndTeardownCost"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    ''' <summary>
    ''' Seventeen parameter names. They match MERGE_MANUFACTURE_RETURN_MATERIAL one for one in the
    ''' same order, with ISSUE in place of RETURN in the three id names.
    ''' </summary>
    Public Class MERGE_MANUFACTURE_ISSUE_MATERIAL
      Public Const ROUTINE_NAME As String = "[ic].[mergeManufactureIssueMaterial]"

      Public Class PARAMETERS
        Public Const MANUFACTURE_ISSUE_MATERIAL_ID As String = "@ManufactureIssueMaterialId"
        Public Const MANUFACTURE_ISSUE_ID As String = "@ManufactureIssueId"
        Public Const MANUFACTURE_ISSUE_LINE_ID As String = "@ManufactureIssueLineId"
        Public Const LINE_NO As String = "@LineNo"
        ''' <summary>
        ''' TREE_LEVEL and ASSEMBLY_PARENT_COMPONENT_ID appear only in the two material groups. Both
        ''' groups declare them in the same place.
        ''' </summary>
        Public Const TREE_LEVEL As String = "@TreeLevel"
        Public Const COMPONENT_ITEM_TYPE_ID As String = "@ComponentItemTypeId"
        Public Const ASSEMBLY_COMPONENT_ID As String = "@AssemblyComponentId"
        Public Const ASSEMBLY_PARENT_COMPONENT_ID As String = "@AssemblyParentComponentId"
        Public Const PRODUCT_ID As String = "@ProductId"
        Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
        Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
        Public Const LOCATION_ID As String = "@LocationId"
        Public Const QUANTITY As String = "@Quantity"
        Public Const BASE_QUANTITY As String = "@BaseQuantity"
        Public Const UNIT_COST As String = "@UnitCost"
        ''' <summary>
        ''' The final cost name is COST, not TOTAL_COST as in the line groups. The same is true of
        ''' the return material group.
        ''' </summary>
        Public Const COST As String = "@Cost"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    ''' <summary>
    ''' Mirrors MERGE_MANUFACTURE_ISSUE_MATERIAL. The only differences are the material, header and
    ''' line id names, which say RETURN instead of ISSUE.
    ''' </summary>
    Public Class MERGE_MANUFACTURE_RETURN_MATERIAL
      Public Const ROUTINE_NAME As String = "[ic].[mergeManufactureReturnMaterial]"

      Public Class PARAMETERS
        Public Const MANUFACTURE_RETURN_MATERIAL_ID As String = "@ManufactureReturnMaterialId"
        Public Const MANUFACTURE_RETURN_ID As String = "@ManufactureReturnId"
        Public Const MANUFACTURE_RETURN_LINE_ID As String = "@ManufactureReturnLineId"
        Public Const LINE_NO As String = "@LineNo"
        Public Const TREE_LEVEL As String = "@TreeLevel"
        Public Const COMPONENT_ITEM_TYPE_ID As String = "@ComponentItemTypeId"
        Public Const ASSEMBLY_COMPONENT_ID As String = "@AssemblyComponentId"
        Public Const ASSEMBLY_PARENT_COMPONENT_ID As String = "@AssemblyParentComponentId"
        Public Const PRODUCT_ID As String = "@ProductId"
        Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
        Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
        Public Const LOCATION_ID As String = "@LocationId"
        Public Const QUANTITY As String = "@Quantity"
        Public Const BASE_QUANTITY As String = "@BaseQuantity"
        Public Const UNIT_COST As String = "@UnitCost"
        Public Const COST As String = "@Cost"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    ''' <summary>
    ''' Eighteen parameter names. It shares the work-order, priority and manufacture-date names with
    ''' MERGE_MANUFACTURE_ISSUE. It adds SALES_ORDER_ID and AUTO_GENERATED, which no other group in
    ''' the file declares.
    ''' </summary>
    Public Class MERGE_MANUFACTURE_ORDER
      Public Const ROUTINE_NAME As String = "[ic].[mergeManufactureOrder]"

      Public Class PARAMETERS
        Public Const MANUFACTURE_ORDER_ID As String = "@ManufactureOrderId"
        Public Const MANUFACTURE_ORDER_NUMBER As String = "@ManufactureOrderNumber"
        Public Const DESCRIPTION As String = "@Description"
        Public Const TRANSACTION_DATE As String = "@TransactionDate"
        Public Const NOTES As String = "@Notes"
        Public Const USE_WORK_ORDER As String = "@UseWorkOrder"
        Public Const SALES_ORDER_ID As String = "@SalesOrderId"
        Public Const AUTO_GENERATED As String = "@AutoGenerated"
        Public Const MANUFACTURE_WORK_ORDER_STATUS_ID As String = "@ManufactureWorkOrderStatusId"
        Public Const USER_ID As String = "@UserId"
        Public Const PRIORITY_ID As String = "@PriorityId"
        Public Const MANUFACTURE_ON As String = "@ManufactureOn"
        Public Const MANUFACTURE_BEFORE As String = "@ManufactureBefore"
        Public Const MANUFACTURE_COMPLETED_ON As String = "@ManufactureCompletedOn"
        Public Const IS_POSTED As String = "@IsPosted"
        Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
        Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    ''' <summary>
    ''' Nineteen parameter names. Quantity comes in three names (QUANTITY_ORDERED, QUANTITY_ISSUED,
    ''' QUANTITY_RETURNED) rather than the QUANTITY and BASE_QUANTITY pair of the issue and return
    ''' lines.
    ''' </summary>
    Public Class MERGE_MANUFACTURE_ORDER_LINE
      Public Const ROUTINE_NAME As String = "[ic].[mergeManufactureOrderLine]"

      Public Class PARAMETERS
        Public Const MANUFACTURE_ORDER_LINE_ID As String = "@ManufactureOrderLineId"
        Public Const MANUFACTURE_ORDER_ID As String = "@ManufactureOrderId"
        Public Const LINE_NO As String = "@LineNo"
        Public Const ASSEMBLY_ID As String = "@AssemblyId"
        Public Const DESCRIPTION As String = "@Description"
        Public Const QUANTITY_ORDERED As String = "@QuantityOrdered"
        Public Const QUANTITY_ISSUED As String = "@QuantityIssued"
        Public Const QUANTITY_RETURNED As String = "@QuantityReturned"
        Public Const UNIT_COST As String = "@UnitCost"
        Public Const TOTAL_COST As String = "@TotalCost"
        Public Const NOTES As String = "@Notes"
        Public Const FROM_LOCATION_ID As String = "@FromLocationId"
        Public Const TO_LOCATION_ID As String = "@ToLocationId"
        Public Const SALES_ORDER_LINE_ID As String = "@SalesOrderLineId"
        ''' <summary>
        ''' Here UNIT_OF_MEASURE_FACTOR is declared before UNIT_OF_MEASURE_ID, the reverse of the
        ''' other line groups. The two values are unchanged by this.
        ''' </summary>
        Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
        Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
        Public Const SETUP_AND_TEARDOWN_UNIT_COST As String = "@SetupAndTeardownUnitCost"
        Public Const SETUP_AND_TEARDOWN_COST As String = "@SetupAndTeardownCost"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    ''' <summary>
    ''' Fifteen parameter names. It has the same SOURCE_TRANSACTION_*, BATCH_NO and SEQUENCE_NO
    ''' names as the issue header but none of its work-order, priority or manufacture-date names.
    ''' </summary>
    Public Class MERGE_MANUFACTURE_RETURN
      Public Const ROUTINE_NAME As String = "[ic].[mergeManufactureReturn]"

      Public Class PARAMETERS
        Public Const MANUFACTURE_RETURN_ID As String = "@ManufactureReturnId"
        Public Const MANUFACTURE_RETURN_NUMBER As String = "@ManufactureReturnNumber"
        Public Const DESCRIPTION As String = "@Description"
        Public Const SOURCE_TRANSACTION_TYPE_ID As String = "@SourceTransactionTypeId"
        Public Const SOURCE_TRANSACTION_ID As String = "@SourceTransactionId"
        Public Const SOURCE_TRANSACTION_LINE_ID As String = "@SourceTransactionLineId"
        Public Const TRANSACTION_DATE As String = "@TransactionDate"
        Public Const NOTES As String = "@Notes"
        Public Const USER_ID As String = "@UserId"
        Public Const IS_POSTED As String = "@IsPosted"
        Public Const BATCH_NO As String = "@BatchNo"
        Public Const SEQUENCE_NO As String = "@SequenceNo"
        Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
        Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    ''' <summary>
    ''' Eighteen parameter names, with no SETUP_AND_TEARDOWN_* entries. A routine call built from
    ''' this group therefore passes no setup or teardown cost by name.
    ''' </summary>
    Public Class MERGE_MANUFACTURE_RETURN_LINE
      Public Const ROUTINE_NAME As String = "[ic].[mergeManufactureReturnLine]"

      Public Class PARAMETERS
        Public Const MANUFACTURE_RETURN_LINE_ID As String = "@ManufactureReturnLineId"
        Public Const MANUFACTURE_RETURN_ID As String = "@ManufactureReturnId"
        Public Const LINE_NO As String = "@LineNo"
        Public Const ASSEMBLY_ID As String = "@AssemblyId"
        Public Const DESCRIPTION As String = "@Description"
        Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
        Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
        Public Const QUANTITY As String = "@Quantity"
        Public Const BASE_QUANTITY As String = "@BaseQuantity"
        Public Const MATERIAL_BASE_QUANTITY As String = "@MaterialBaseQuantity"
        Public Const UNIT_COST As String = "@UnitCost"
        Public Const TOTAL_COST As String = "@TotalCost"
        Public Const NOTES As String = "@Notes"
        Public Const SOURCE_ORDER_ID As String = "@SourceOrderId"
        Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"
        Public Const FROM_LOCATION_ID As String = "@FromLocationId"
        Public Const TO_LOCATION_ID As String = "@ToLocationId"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    ''' <summary>
    ''' Eight parameter names, including CURRENCY_ID. CURRENCY_ID appears in no other group in the
    ''' file.
    ''' </summary>
    Public Class MERGE_PRICE_SCALE
      Public Const ROUTINE_NAME As String = "[ic].[mergePriceScale]"

      Public Class PARAMETERS
        Public Const PRICE_SCALE_ID As String = "@PriceScaleId"
        Public Const CODE As String = "@Code"
        Public Const DESCRIPTION As String = "@Description"
        Public Const IS_ACTIVE As String = "@IsActive"
        Public Const CURRENCY_ID As String = "@CurrencyId"
        Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
        Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    Public Class MERGE_PRODUCT
      Public Const ROUTINE_NAME As String = "[ic].[mergeProduct]"

      Public Class PARAMETERS
        Public Const PRODUCT_ID As String = "@ProductId"
        Public Const CODE As String = "@Code"
        Public Const DESCRIPTION As String = "@Description"
        Public Const EXTENDED_DESCRIPTION As String = "@ExtendedDescription"
        Public Const IS_ACTIVE As String = "@IsActive"
        Public Const SORT_CODE_ID As String = "@SortCodeId"
        Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
        Public Const COSTING_METHOD As String = "@CostingMethod"
        Public Const INVENTORY_POST_BY_METHOD_ID As String = "@InventoryPostByMethodId"
        Public Const IS_DIMINISHING_STOCK As String = "@IsDiminishingStock"
        Public Const ALLOW_UNIT_COST_EDIT As String = "@AllowUnitCostEdit"
        ''' <summary>
        ''' The serial and lot settings are separate names: IS_SERIAL_TRACKED,
        ''' ALLOW_DUPLICATE_SERIAL_NO, IS_LOT_TRACKED and IS_LOT_USE_BY_DATE_REQD. Each is passed as
        ''' its own parameter.
        ''' </summary>
        Public Const IS_SERIAL_TRACKED As String = "@IsSerialTracked"
        Public Const ALLOW_DUPLICATE_SERIAL_NO As String = "@AllowDuplicateSerialNo"
        Public Const IS_LOT_TRACKED As String = "@IsLotTracked"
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
        Public Const PHOTO As String = "@Photo"
        Public Const PRINT_LABELS As String = "@PrintLabels"
        Public Const ALLOW_SALES_PICK As String = "@AllowSalesPick"
        Public Const ALLOW_SALES As String = "@AllowSales"
        Public Const ALLOW_PURCHASES As String = "@AllowPurchases"
        Public Const ALLOW_JOBS As String = "@AllowJobs"
        Public Const ALLOW_SERVICE As String = "@AllowService"
        Public Const ALLOW_INVENTORY As String = "@AllowInventory"
        Public Const STOP_SALE_ORDERS As String = "@StopSaleOrders"
        Public Const STOP_PURCHASE_ORDERS As String = "@StopPurchaseOrders"
        Public Const REPLACEMENT_PRODUCT_ID As String = "@ReplacementProductId"
        Public Const REPLACEMENT_PRODUCT_PROMPT As String = "@ReplacementProductPrompt"
        Public Const STOCK_REPLENISHMENT_OPTION_ID As String = "@StockReplenishmentOptionId"
        ''' <summary>
        ''' The four SOURCE_FROM_PRODUCT_* names are related by name only. Nothing in this class
        ''' links or checks them against each other.
        ''' </summary>
        Public Const SOURCE_FROM_PRODUCT_ID As String = "@SourceFromProductId"
        Public Const SOURCE_FROM_PRODUCT_CHOICE_ID As String = "@SourceFromProductChoiceId"
        Public Const SOURCE_FROM_PRODUCT_RATIO_METHOD_ID As String = "@SourceFromProductRatioMethodId"
        Public Const SOURCE_FROM_PRODUCT_RATIO As String = "@SourceFromProductRatio"
        Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
        ''' <summary>
        ''' ENFORCE_CODE_STRUCTURE, ENFORCE_DESCRIPTION_STRUCTURE and
        ''' ENFORCE_EXTENDED_DESCRIPTION_STRUCTURE follow STRUCTURED_PRODUCT_ID as three separate
        ''' flags.
        ''' </summary>
        Public Const ENFORCE_CODE_STRUCTURE As String = "@EnforceCodeStructure"
        Public Const ENFORCE_DESCRIPTION_STRUCTURE As String = "@EnforceDescriptionStructure"
        Public Const ENFORCE_EXTENDED_DESCRIPTION_STRUCTURE As String = "@EnforceExtendedDescriptionStructure"
        Public Const SETTINGS_MANAGED_BY_PRODUCT As String = "@SettingsManagedByProduct"
        Public Const OVERRIDE_SETTINGS_MANAGED_BY_PRODUCT As String = "@OverrideSettingsManagedByProduct"
        Public Const BACK_TO_BACK_ORDERING_METHOD_ID As String = "@BackToBackOrderingMethodId"
        Public Const MINIMUM_MARKUP As String = "@MinimumMarkup"
        Public Const MINIMUM_INVENTORY_MARKUP_METHOD_ID As String = "@MinimumInventoryMarkupMethodId"
        Public Const IS_GIFT_CARD As String = "@IsGiftCard"
        Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
        Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    ''' <summary>
    ''' Three parameter names: the replacement id, the product id and the application key. Unlike
    ''' MERGE_PRODUCT, it has no audit names.
    ''' </summary>
    Public Class MERGE_REPLACEMENT_PRODUCT
      Public Const ROUTINE_NAME As String = "[ic].[mergeReplacementProduct]"

      Public Class PARAMETERS
        Public Const REPLACEMENT_PRODUCT_ID As String = "@ReplacementProductId"
        Public Const PRODUCT_ID As String = "@ProductId"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    ''' <summary>
    ''' Five parameter names with no application key and no audit names. Apart from the ALTERNATE
    ''' and ASSOCIATE words, the shape matches MERGE_PRODUCT_ASSOCIATE: own id, PRODUCT_ID, the
    ''' linked product id, PRIORITY and NOTES.
    ''' </summary>
    Public Class MERGE_PRODUCT_ALTERNATE
      Public Const ROUTINE_NAME As String = "[ic].[mergeProductAlternate]"

      Public Class PARAMETERS
        Public Const PRODUCT_ALTERNATE_ID As String = "@ProductAlternateId"
        Public Const PRODUCT_ID As String = "@ProductId"
        Public Const ALTERNATE_PRODUCT_ID As String = "@AlternateProductId"
        Public Const PRIORITY As String = "@Priority"
        Public Const NOTES As String = "@Notes"
      End Class

    End Class

    ''' <summary>
    ''' Same five-name shape as MERGE_PRODUCT_ALTERNATE, with ASSOCIATE in the id names. PRIORITY
    ''' and NOTES hold the same strings in both groups.
    ''' </summary>
    Public Class MERGE_PRODUCT_ASSOCIATE
      Public Const ROUTINE_NAME As String = "[ic].[mergeProductAssociate]"

      Public Class PARAMETERS
        Public Const PRODUCT_ASSOCIATE_ID As String = "@ProductAssociateId"
        Public Const PRODUCT_ID As String = "@ProductId"
        Public Const ASSOCIATE_PRODUCT_ID As String = "@AssociateProductId"
        Public Const PRIORITY As String = "@Priority"
        Public Const NOTES As String = "@Notes"
      End Class

    End Class

    ''' <summary>
    ''' Five parameter names that tie a barcode to PRODUCT_ID, LOCATION_ID and UNIT_OF_MEASURE_ID.
    ''' Only the id is used for the unit of measure, not UNIT_OF_MEASURE_FACTOR, and there is no
    ''' application key.
    ''' </summary>
    Public Class MERGE_PRODUCT_BARCODE
      Public Const ROUTINE_NAME As String = "[ic].[mergeProductBarcode]"

      Public Class PARAMETERS
        Public Const PRODUCT_BARCODE_ID As String = "@ProductBarcodeId"
        Public Const PRODUCT_ID As String = "@ProductId"
        Public Const BARCODE As String = "@Barcode"
        Public Const LOCATION_ID As String = "@LocationId"
        Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
      End Class

    End Class

    ''' <summary>
    ''' Six parameter names, including CODE and UNIT_OF_MEASURE_ID, with no application key and no
    ''' audit names.
    ''' </summary>
    Public Class MERGE_PRODUCT_CUSTOMER
      Public Const ROUTINE_NAME As String = "[ic].[mergeProductCustomer]"

      Public Class PARAMETERS
        Public Const PRODUCT_CUSTOMER_ID As String = "@ProductCustomerId"
        Public Const PRODUCT_ID As String = "@ProductId"
        Public Const CUSTOMER_ID As String = "@CustomerId"
        Public Const CODE As String = "@Code"
        Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
        Public Const NOTES As String = "@Notes"
      End Class

    End Class

    ''' <summary>
    ''' Twenty-five parameter names, the same as MERGE_LOCATION apart from PRODUCT_GROUP_ID in place
    ''' of LOCATION_ID. Changes to the shared account names should be made in both groups together.
    ''' </summary>
    Public Class MERGE_PRODUCT_GROUP
      Public Const ROUTINE_NAME As String = "[ic].[mergeProductGroup]"

      Public Class PARAMETERS
        Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
        Public Const DESCRIPTION As String = "@Description"
        Public Const CODE As String = "@Code"
        Public Const SALES_ACCOUNT_ID As String = "@SalesAccountId"
        Public Const PURCHASES_ACCOUNT_ID As String = "@PurchasesAccountId"
        Public Const CLOSING_INVENTORY_ACCOUNT_ID As String = "@ClosingInventoryAccountId"
        Public Const COST_OF_SALE_ACCOUNT_ID As String = "@CostOfSaleAccountId"
        Public Const COST_OF_PURCHASE_ACCOUNT_ID As String = "@CostOfPurchaseAccountId"
        Public Const COST_OF_MANUFACTURING_ACCOUNT_ID As String = "@CostOfManufacturingAccountId"
        Public Const COST_OF_JOB_ACCOUNT_ID As String = "@CostOfJobAccountId"
        Public Const COST_OF_SERVICE_ACCOUNT_ID As String = "@CostOfServiceAccountId"
        Public Const COST_OF_INVENTORY_ACCOUNT_ID As String = "@CostOfInventoryAccountId"
        Public Const INVENTORY_ACCOUNT_ID As String = "@InventoryAccountId"
        Public Const SALES_ACCRUAL_ACCOUNT_ID As String = "@SalesAccrualAccountId"
        Public Const PURCHASES_ACCRUAL_ACCOUNT_ID As String = "@PurchasesAccrualAccountId"
        Public Const JOB_ACCRUAL_ACCOUNT_ID As String = "@JobAccrualAccountId"
        Public Const SERVICE_ACCRUAL_ACCOUNT_ID As String = "@ServiceAccrualAccountId"
        Public Const LABOUR_ACCOUNT_ID As String = "@LabourAccountId"
        Public Const LABOUR_ACCRUAL_ACCOUNT_ID As String = "@LabourAccrualAccountId"
        Public Const OVERHEAD_ACCOUNT_ID As String = "@OverheadAccountId"
        Public Const OVERHEAD_ACCRUAL_ACCOUNT_ID As String = "@OverheadAccrualAccountId"
        Public Const IS_ACTIVE As String = "@IsActive"
        Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
        Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
        Public Const APPLICATION_KEY As String = "@ApplicationKey"
      End Class

    End Class

    Partial Public Class MERGE_PRODUCT_LOCATION
      ''' <summary>
      ''' This group declares only a routine name in the same bracketed two-part form as the rest.
      ''' The Partial modifier lets other declarations named MERGE_PRODUCT_LOCATION in this nesting
      ''' add members to the same class.
      ''' </summary>
      Public Const ROUTINE_NAME As String = "[ic].[mergeProductLocation]"

    End Class

  End Class

End Class
End Namespace
