' Supplies the SQL Server object names the core data layer needs as compile-time string constants,
' so commands are built from these members instead of from names typed inline. Routines sit under
' STORED_PROCS and tables under TABLES. Each entry holds its schema-qualified name plus a nested
' PARAMETERS or FIELDS class with the names that belong to it. Parameter names carry the leading @
' that SQL Server uses. Column names are left bare except where the word is reserved. Nothing here
' executes or holds state, and the only coupling is that each string must match the object as
' defined in the database.
Namespace Core.Data.Constants
''' <summary>
''' Database Constants
''' </summary>
''' <remarks>
''' Things to note:
'''   1. For all Tables, Views and Stored Procedures of Core 
''' System, please add constants in this class. Make sure to 
''' add only constants for a specific table are listed in nested 
''' class.
'''   2. Each table or view should have a class with constant fields
''' representing names of Fields, Parameters and Tables.
'''   3. Every constant field should have name same as the constant 
''' value.
'''   4. Stored Procedure Parameters constants are listed in the
''' nested PARAMETERS class of each stored procedure.
''' </remarks>
Public Class CORE

    ''' <summary>
    ''' Each nested class stands for one routine in the core schema: ROUTINE_NAME is its command
    ''' text and PARAMETERS gives the name for each argument. These are Const values, so the
    ''' compiler copies them into every assembly that references them, and a changed value reaches
    ''' those callers only after they are rebuilt.
    ''' </summary>
    Public Class STORED_PROCS
        Public Class DELETE_RECONCILIATION_LOG
            ''' <summary>
            ''' Square brackets quote both parts of the two-part name as T-SQL identifiers, so the
            ''' string can be passed as is wherever an object name is expected, including inside
            ''' composed SQL text.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[core].[deleteReconciliationLog]"

            Public Class PARAMETERS
                Public Const TABLE_NAME As String = "@TableName"
                Public Const ID As String = "@Id"
            End Class
        End Class

        ''' <summary>
        ''' This routine declares exactly the same two parameters as DELETE_RECONCILIATION_LOG, and
        ''' only ROUTINE_NAME differs, so moving a caller between the single and mass forms means
        ''' changing one constant reference.
        ''' </summary>
        Public Class DELETE_RECONCILIATION_LOG_MASS
            Public Const ROUTINE_NAME As String = "[core].[deleteReconciliationLogMass]"

            Public Class PARAMETERS
                Public Const TABLE_NAME As String = "@TableName"
                Public Const ID As String = "@Id"
            End Class
        End Class

        Public Class DELETE_REPORT_TEMPLATE
            Public Const ROUTINE_NAME As String = "[core].[deleteReportTemplate]"

            Public Class PARAMETERS
                Public Const REPORT_TEMPLATE_ID As String = "@ReportTemplateId"
            End Class
        End Class

        Public Class GENERATE_CHECK_SUM
            Public Const ROUTINE_NAME As String = "[core].[generateCheckSum]"

            Public Class PARAMETERS
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
                Public Const TABLE_NAME As String = "@TableName"
                Public Const ID_FIELD_NAME As String = "@IdFieldName"
                Public Const ID As String = "@Id"
                Public Const CHECK_SUM As String = "@CheckSum"
            End Class
        End Class

        Public Class GET_TRANSACTION_TEMPLATE_LIST
            Public Const ROUTINE_NAME As String = "[core].[getTransactionTemplateList]"

            ''' <summary>
            ''' This routine has seven parameters. The INCLUDE_ pair and the ALTERNATE_ pair appear
            ''' in no other routine in this class, so their spelling is defined only here.
            ''' </summary>
            Public Class PARAMETERS
                ''' <summary>
                ''' TransactionTypeId also appears as a column in both TRANSACTION_TEMPLATE and
                ''' TRANSACTION_TYPE under TABLES.
                ''' </summary>
                Public Const TRANSACTION_ID As String = "@TransactionId"
                Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                Public Const INCLUDE_COMPANY As String = "@IncludeCompany"
                Public Const INCLUDE_USER As String = "@IncludeUser"
                Public Const USER_ID As String = "@UserId"
                Public Const ALTERNATE_TRANSACTION_TYPE_ID As String = "@AlternateTransactionTypeId"
                Public Const ALTERNATE_ACCOUNT_ID As String = "@AlternateAccountId"
            End Class
        End Class

        ''' <summary>
        ''' LOCK_RECORD's five parameters map one for one onto the RECORD_LOCK table's LockId,
        ''' ObjectType, ObjectId, Description and UserId columns. Only CreatedOn has no matching
        ''' parameter.
        ''' </summary>
        Public Class LOCK_RECORD
            Public Const ROUTINE_NAME As String = "[core].[lockRecord]"

            Public Class PARAMETERS
                Public Const OBJECT_TYPE As String = "@ObjectType"
                Public Const OBJECT_ID As String = "@ObjectId"
                Public Const USER_ID As String = "@UserId"
                Public Const DESCRIPTION As String = "@Description"
                Public Const LOCK_ID As String = "@LockId"
            End Class
        End Class

        Public Class LOGIN_USER
            Public Const ROUTINE_NAME As String = "[core].[loginUser]"

            Public Class PARAMETERS
                Public Const USER_NAME As String = "@UserName"
            End Class
        End Class

        Public Class MERGE_RECONCILIATION_LOG
            Public Const ROUTINE_NAME As String = "[core].[mergeReconciliationLog]"

            Public Class PARAMETERS
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
                Public Const TABLE_NAME As String = "@TableName"
                Public Const ID_FIELD_NAME As String = "@IdFieldName"
                Public Const ID As String = "@Id"
            End Class
        End Class

        ''' <summary>
        ''' The parameters are identical to MERGE_RECONCILIATION_LOG's. Only the routine name
        ''' separates the single and mass merge.
        ''' </summary>
        Public Class MERGE_RECONCILIATION_LOG_MASS
            Public Const ROUTINE_NAME As String = "[core].[mergeReconciliationLogMass]"

            Public Class PARAMETERS
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
                Public Const TABLE_NAME As String = "@TableName"
                Public Const ID_FIELD_NAME As String = "@IdFieldName"
                Public Const ID As String = "@Id"
            End Class
        End Class

        Public Class MERGE_REPORT_TEMPLATE
            Public Const ROUTINE_NAME As String = "[core].[mergeReportTemplate]"

            Public Class PARAMETERS
                Public Const REPORT_TEMPLATE_ID As String = "@ReportTemplateId"
                Public Const REPORT_TYPE As String = "@ReportType"
                Public Const NAME As String = "@Name"
                Public Const TEMPLATE As String = "@Template"
                Public Const SELECTED As String = "@Selected"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        Public Class UNLOCK_RECORD
            Public Const ROUTINE_NAME As String = "[core].[unlockRecord]"

            Public Class PARAMETERS
                Public Const LOCK_ID As String = "@LockId"
            End Class
        End Class

        Public Class UPDATE_CACHE
            Public Const ROUTINE_NAME As String = "[core].[updateCache]"

            Public Class PARAMETERS
                Public Const CACHE_KEY As String = "@CacheKey"
                Public Const UNIQUE_ID As String = "@UniqueId"
            End Class
        End Class

        ''' <summary>
        ''' The parameter set is the same as MERGE_RECONCILIATION_LOG's, so code written against one
        ''' binds the same argument names against the other. The ROUTINE_NAME reference is what
        ''' decides which routine runs.
        ''' </summary>
        Public Class VALIDATE_RECONCILIATION_LOG
            Public Const ROUTINE_NAME As String = "[core].[validateReconciliationLog]"

            Public Class PARAMETERS
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
                Public Const TABLE_NAME As String = "@TableName"
                Public Const ID_FIELD_NAME As String = "@IdFieldName"
                Public Const ID As String = "@Id"
            End Class
        End Class

        ''' <summary>
        ''' This is the mass form of VALIDATE_RECONCILIATION_LOG and declares the identical four
        ''' parameters.
        ''' </summary>
        Public Class VALIDATE_RECONCILIATION_LOG_MASS
            Public Const ROUTINE_NAME As String = "[core].[validateReconciliationLogMass]"

            Public Class PARAMETERS
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
                Public Const TABLE_NAME As String = "@TableName"
                Public Const ID_FIELD_NAME As String = "@IdFieldName"
                Public Const ID As String = "@Id"
            End Class
        End Class
    End Class

    ''' <summary>
    ''' Each nested class stands for one table in the core schema. TABLE_NAME is the bracketed
    ''' two-part name for FROM and JOIN clauses, and FIELDS holds unbracketed column names for
    ''' select lists, filters and reading results by name.
    ''' </summary>
    Public Class TABLES
        ''' <summary>
        ''' Most tables here share one shape: an Id column plus a column spelled like the table,
        ''' with constants named to match. For example, [core].[AccountingMethod] has
        ''' AccountingMethodId and AccountingMethod.
        ''' </summary>
        Public Class ACCOUNTING_METHOD
            Public Const TABLE_NAME As String = "[core].[AccountingMethod]"

            Public Class FIELDS
                Public Const ACCOUNTING_METHOD_ID As String = "AccountingMethodId"
                Public Const ACCOUNTING_METHOD As String = "AccountingMethod"
            End Class
        End Class

        Public Class ADDRESS_TYPE
            Public Const TABLE_NAME As String = "[core].[AddressType]"

            Public Class FIELDS
                Public Const ADDRESS_TYPE_ID As String = "AddressTypeId"
                Public Const ADDRESS_TYPE As String = "AddressType"
            End Class
        End Class

        Public Class APPLICATION_LOG_ACTION
            Public Const TABLE_NAME As String = "[core].[ApplicationLogAction]"

            Public Class FIELDS
                Public Const APPLICATION_LOG_ACTION_ID As String = "ApplicationLogActionId"
                Public Const APPLICATION_LOG_ACTION As String = "ApplicationLogAction"
            End Class
        End Class

        ''' <summary>
        ''' The long names still follow the mechanical mapping: BankReconciliationGroupByMethodId
        ''' becomes BANK_RECONCILIATION_GROUP_BY_METHOD_ID.
        ''' </summary>
        Public Class BANK_RECONCILIATION_GROUP_BY_METHOD
            Public Const TABLE_NAME As String = "[core].[BankReconciliationGroupByMethod]"

            Public Class FIELDS
                Public Const BANK_RECONCILIATION_GROUP_BY_METHOD_ID As String = "BankReconciliationGroupByMethodId"
                Public Const BANK_RECONCILIATION_GROUP_BY_METHOD As String = "BankReconciliationGroupByMethod"
            End Class
        End Class

        Public Class BUDGET_TYPE
            Public Const TABLE_NAME As String = "[core].[BudgetType]"

            Public Class FIELDS
                Public Const BUDGET_TYPE_ID As String = "BudgetTypeId"
                Public Const BUDGET_TYPE As String = "BudgetType"
            End Class
        End Class

        ''' <summary>
        ''' CACHE and CACHE_DELETED both have a CacheKey column. The deleted table has UniqueId and
        ''' DeletedOn where CACHE has LastModifiedOn.
        ''' </summary>
        Public Class CACHE
            Public Const TABLE_NAME As String = "[core].[Cache]"

            Public Class FIELDS
                Public Const CACHE_KEY As String = "CacheKey"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
            End Class
        End Class

        Public Class CACHE_DELETED
            Public Const TABLE_NAME As String = "[core].[CacheDeleted]"

            Public Class FIELDS
                Public Const CACHE_KEY As String = "CacheKey"
                Public Const UNIQUE_ID As String = "UniqueId"
                Public Const DELETED_ON As String = "DeletedOn"
            End Class
        End Class

        Public Class COMMISSION_METHOD
            Public Const TABLE_NAME As String = "[core].[CommissionMethod]"

            Public Class FIELDS
                Public Const COMMISSION_METHOD_ID As String = "CommissionMethodId"
                Public Const COMMISSION_METHOD As String = "CommissionMethod"
            End Class
        End Class

        Public Class COMPONENT_ITEM_TYPE
            Public Const TABLE_NAME As String = "[core].[ComponentItemType]"

            Public Class FIELDS
                Public Const COMPONENT_ITEM_TYPE_ID As String = "ComponentItemTypeId"
                Public Const COMPONENT_ITEM_TYPE As String = "ComponentItemType"
            End Class
        End Class

        Public Class CONTRACT_CHARGE_TYPE
            Public Const TABLE_NAME As String = "[core].[ContractChargeType]"

            Public Class FIELDS
                Public Const CONTRACT_CHARGE_TYPE_ID As String = "ContractChargeTypeId"
                Public Const CONTRACT_CHARGE_TYPE As String = "ContractChargeType"
            End Class
        End Class

        Public Class COST_CATEGORY_BASE_TYPE
            Public Const TABLE_NAME As String = "[core].[CostCategoryBaseType]"

            Public Class FIELDS
                Public Const COST_CATEGORY_BASE_TYPE_ID As String = "CostCategoryBaseTypeId"
                Public Const COST_CATEGORY_BASE_TYPE As String = "CostCategoryBaseType"
            End Class
        End Class

        Public Class COSTING_METHOD
            Public Const TABLE_NAME As String = "[core].[CostingMethod]"

            Public Class FIELDS
                Public Const COSTING_METHOD_ID As String = "CostingMethodId"
                Public Const COSTING_METHOD As String = "CostingMethod"
            End Class
        End Class

        Public Class CURRENCY_VALUATION_METHOD
            Public Const TABLE_NAME As String = "[core].[CurrencyValuationMethod]"

            Public Class FIELDS
                Public Const CURRENCY_VALUATION_METHOD_ID As String = "CurrencyValuationMethodId"
                Public Const CURRENCY_VALUATION_METHOD As String = "CurrencyValuationMethod"
            End Class
        End Class

        Public Class FIXED_ASSET_POSTING_METHOD
            Public Const TABLE_NAME As String = "[core].[FixedAssetPostingMethod]"

            Public Class FIELDS
                Public Const FIXED_ASSET_POSTING_METHOD_ID As String = "FixedAssetPostingMethodId"
                Public Const FIXED_ASSET_POSTING_METHOD As String = "FixedAssetPostingMethod"
            End Class
        End Class

        Public Class JOB_ESTIMATE_STATUS
            Public Const TABLE_NAME As String = "[core].[JobEstimateStatus]"

            Public Class FIELDS
                Public Const JOB_ESTIMATE_STATUS_ID As String = "JobEstimateStatusId"
                Public Const JOB_ESTIMATE_STATUS As String = "JobEstimateStatus"
            End Class
        End Class

        Public Class JOB_INVOICING_METHOD
            Public Const TABLE_NAME As String = "[core].[JobInvoicingMethod]"

            Public Class FIELDS
                Public Const JOB_INVOICING_METHOD_ID As String = "JobInvoicingMethodId"
                Public Const JOB_INVOICING_METHOD As String = "JobInvoicingMethod"
            End Class
        End Class

        Public Class JOB_POST_BY_METHOD
            Public Const TABLE_NAME As String = "[core].[JobPostByMethod]"

            Public Class FIELDS
                Public Const JOB_POST_BY_METHOD_ID As String = "JobPostByMethodId"
                Public Const JOB_POST_BY_METHOD As String = "JobPostByMethod"
            End Class
        End Class

        Public Class LABOUR_TYPE
            Public Const TABLE_NAME As String = "[core].[LabourType]"

            Public Class FIELDS
                Public Const LABOUR_TYPE_ID As String = "LabourTypeId"
                Public Const LABOUR_TYPE As String = "LabourType"
            End Class
        End Class

        Public Class LANDED_COST_CALCULATION_METHOD
            Public Const TABLE_NAME As String = "[core].[LandedCostCalculationMethod]"

            Public Class FIELDS
                Public Const LANDED_COST_CALCULATION_METHOD_ID As String = "LandedCostCalculationMethodId"
                Public Const LANDED_COST_CALCULATION_METHOD As String = "LandedCostCalculationMethod"
            End Class
        End Class

        Public Class MANUFACTURE_WORK_ORDER_STATUS
            Public Const TABLE_NAME As String = "[core].[ManufactureWorkOrderStatus]"

            Public Class FIELDS
                Public Const MANUFACTURE_WORK_ORDER_STATUS_ID As String = "ManufactureWorkOrderStatusId"
                Public Const MANUFACTURE_WORK_ORDER_STATUS As String = "ManufactureWorkOrderStatus"
            End Class
        End Class

        ''' <summary>
        ''' MASS_UNIT has four columns instead of two, adding a plural-name column and Ratio.
        ''' </summary>
        Public Class MASS_UNIT
            Public Const TABLE_NAME As String = "[core].[MassUnit]"

            Public Class FIELDS
                Public Const MASS_UNIT_ID As String = "MassUnitId"
                Public Const MASS_UNIT As String = "MassUnit"
                Public Const MASS_UNIT_PLURAL As String = "MassUnitPlural"
                ''' <summary>
                ''' Ratio has the same value and constant name in VOLUME_UNIT, so only the parent
                ''' class tells the two RATIO constants apart.
                ''' </summary>
                Public Const RATIO As String = "Ratio"
            End Class
        End Class

        Public Class MARKUP_COSTING_METHOD
            Public Const TABLE_NAME As String = "[core].[MarkupCostingMethod]"

            Public Class FIELDS
                Public Const MARKUP_COSTING_METHOD_ID As String = "MarkupCostingMethodId"
                Public Const MARKUP_COSTING_METHOD As String = "MarkupCostingMethod"
            End Class
        End Class

        Public Class MINIMUM_INVENTORY_MARKUP_METHOD
            Public Const TABLE_NAME As String = "[core].[MinimumInventoryMarkupMethod]"

            Public Class FIELDS
                Public Const MINIMUM_INVENTORY_MARKUP_METHOD_ID As String = "MinimumInventoryMarkupMethodId"
                Public Const MINIMUM_INVENTORY_MARKUP_METHOD As String = "MinimumInventoryMarkupMethod"
            End Class
        End Class

        Public Class OUTPUT_METHOD
            Public Const TABLE_NAME As String = "[core].[OutputMethod]"

            Public Class FIELDS
                Public Const OUTPUT_METHOD_ID As String = "OutputMethodId"
                Public Const OUTPUT_METHOD As String = "OutputMethod"
            End Class
        End Class

        Public Class METER_DIRECTION
            Public Const TABLE_NAME As String = "[core].[MeterDirection]"

            Public Class FIELDS
                Public Const METER_DIRECTION_ID As String = "MeterDirectionId"
                Public Const METER_DIRECTION As String = "MeterDirection"
            End Class
        End Class

        Public Class METER_TYPE
            Public Const TABLE_NAME As String = "[core].[MeterType]"

            Public Class FIELDS
                Public Const METER_TYPE_ID As String = "MeterTypeId"
                Public Const METER_TYPE As String = "MeterType"
            End Class
        End Class

        Public Class METER_USAGE
            Public Const TABLE_NAME As String = "[core].[MeterUsage]"

            Public Class FIELDS
                Public Const METER_USAGE_ID As String = "MeterUsageId"
                Public Const METER_USAGE As String = "MeterUsage"
            End Class
        End Class

        Public Class PRICING_METHOD
            Public Const TABLE_NAME As String = "[core].[PricingMethod]"

            Public Class FIELDS
                Public Const PRICING_METHOD_ID As String = "PricingMethodId"
                Public Const PRICING_METHOD As String = "PricingMethod"
            End Class
        End Class

        ''' <summary>
        ''' Two constants named TABLE_NAME sit under RECONCILIATION_LOG. The outer one is the table
        ''' [core].[ReconciliationLog], and FIELDS.TABLE_NAME is the TableName column, so a column
        ''' reference has to go through FIELDS.
        ''' </summary>
        Public Class RECONCILIATION_LOG
            Public Const TABLE_NAME As String = "[core].[ReconciliationLog]"

            Public Class FIELDS
                Public Const TABLE_NAME As String = "TableName"
                Public Const CHECK_SUM As String = "CheckSum"
                Public Const ID As String = "Id"
                Public Const LAST_MODIFIED As String = "LastModified"
                Public Const INVALIDATED As String = "Invalidated"
            End Class
        End Class

        ''' <summary>
        ''' RECORD_LOCK's columns mirror LOCK_RECORD's parameters, plus CreatedOn.
        ''' </summary>
        Public Class RECORD_LOCK
            Public Const TABLE_NAME As String = "[core].[RecordLock]"

            Public Class FIELDS
                Public Const LOCK_ID As String = "LockId"
                Public Const OBJECT_TYPE As String = "ObjectType"
                Public Const OBJECT_ID As String = "ObjectId"
                Public Const DESCRIPTION As String = "Description"
                Public Const USER_ID As String = "UserId"
                Public Const CREATED_ON As String = "CreatedOn"
            End Class
        End Class

        Public Class REMINDER_TYPE
            Public Const TABLE_NAME As String = "[core].[ReminderType]"

            Public Class FIELDS
                Public Const REMINDER_TYPE_ID As String = "ReminderTypeId"
                Public Const REMINDER_TYPE As String = "ReminderType"
            End Class
        End Class

        ''' <summary>
        ''' Reportset is treated as one word in these names, so the constants read REPORTSET_ rather
        ''' than REPORT_SET_, which keeps the snake-case mapping from ReportsetFileType exact.
        ''' </summary>
        Public Class REPORTSET_FILE_TYPE
            Public Const TABLE_NAME As String = "[core].[ReportsetFileType]"

            Public Class FIELDS
                Public Const REPORTSET_FILE_TYPE_ID As String = "ReportsetFileTypeId"
                Public Const REPORTSET_FILE_TYPE As String = "ReportsetFileType"
            End Class
        End Class

        Public Class REPORTSET_OUTPUT_TYPE
            Public Const TABLE_NAME As String = "[core].[ReportsetOutputType]"

            Public Class FIELDS
                Public Const REPORTSET_OUTPUT_TYPE_ID As String = "ReportsetOutputTypeId"
                Public Const REPORTSET_OUTPUT_TYPE As String = "ReportsetOutputType"
            End Class
        End Class

        Public Class REPORTSET_SCHEDULE_FREQUENCY
            Public Const TABLE_NAME As String = "[core].[ReportsetScheduleFrequency]"

            Public Class FIELDS
                Public Const REPORTSET_SCHEDULE_FREQUENCY_ID As String = "ReportsetScheduleFrequencyId"
                Public Const REPORTSET_SCHEDULE_FREQUENCY As String = "ReportsetScheduleFrequency"
            End Class
        End Class

        Public Class REPORTSET_SCHEDULE_TYPE
            Public Const TABLE_NAME As String = "[core].[ReportsetScheduleType]"

            Public Class FIELDS
                Public Const REPORTSET_SCHEDULE_TYPE_ID As String = "ReportsetScheduleTypeId"
                Public Const REPORTSET_SCHEDULE_TYPE As String = "ReportsetScheduleType"
            End Class
        End Class

        ''' <summary>
        ''' REPORT_TEMPLATE carries the audit columns CreatedBy, CreatedOn, LastModifiedBy and
        ''' LastModifiedOn. MERGE_REPORT_TEMPLATE has parameters only for the last two.
        ''' </summary>
        Public Class REPORT_TEMPLATE
            Public Const TABLE_NAME As String = "[core].[ReportTemplate]"

            Public Class FIELDS
                Public Const REPORT_TEMPLATE_ID As String = "ReportTemplateId"
                Public Const REPORT_TYPE As String = "ReportType"
                Public Const NAME As String = "Name"
                Public Const TEMPLATE As String = "Template"
                Public Const SELECTED As String = "Selected"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                ''' <summary>
                ''' Among the tables in this class, only REPORT_TEMPLATE and SYSTEM_CORE declare
                ''' RecordStamp.
                ''' </summary>
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

        Public Class SPECIAL_PRICE_ACCOUNT_TYPE
            Public Const TABLE_NAME As String = "[core].[SpecialPriceAccountType]"

            Public Class FIELDS
                Public Const SPECIAL_PRICE_ACCOUNT_TYPE_ID As String = "SpecialPriceAccountTypeId"
                Public Const SPECIAL_PRICE_ACCOUNT_TYPE As String = "SpecialPriceAccountType"
            End Class
        End Class

        Public Class SPECIAL_PRICE_PRODUCT_TYPE
            Public Const TABLE_NAME As String = "[core].[SpecialPriceProductType]"

            Public Class FIELDS
                Public Const SPECIAL_PRICE_PRODUCT_TYPE_ID As String = "SpecialPriceProductTypeId"
                Public Const SPECIAL_PRICE_PRODUCT_TYPE As String = "SpecialPriceProductType"
            End Class
        End Class

        Public Class SPECIAL_PRICE_TYPE
            Public Const TABLE_NAME As String = "[core].[SpecialPriceType]"

            Public Class FIELDS
                Public Const SPECIAL_PRICE_TYPE_ID As String = "SpecialPriceTypeId"
                Public Const SPECIAL_PRICE_TYPE As String = "SpecialPriceType"
            End Class
        End Class

        ''' <summary>
        ''' SYSTEM_CORE breaks the Id-and-name shape with Key, Value and RecordStamp columns.
        ''' </summary>
        Public Class SYSTEM_CORE
            Public Const TABLE_NAME As String = "[core].[SystemCore]"

            Public Class FIELDS
                ''' <summary>
                ''' Key is bracketed because it is a reserved word in T-SQL, so the value can go
                ''' straight into SQL text. A data reader reports that column's name as Key without
                ''' brackets, so comparing reader column names against this constant needs the
                ''' brackets removed.
                ''' </summary>
                Public Const KEY As String = "[Key]"
                Public Const VALUE As String = "Value"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

        Public Class TAX_BOX_ASSIGNMENT_TYPE
            Public Const TABLE_NAME As String = "[core].[TaxBoxAssignmentType]"

            Public Class FIELDS
                Public Const TAX_BOX_ASSIGNMENT_TYPE_ID As String = "TaxBoxAssignmentTypeId"
                Public Const TAX_BOX_ASSIGNMENT_TYPE As String = "TaxBoxAssignmentType"
            End Class
        End Class

        Public Class TAX_CALCULATION_ORDER
            Public Const TABLE_NAME As String = "[core].[TaxCalculationOrder]"

            Public Class FIELDS
                Public Const TAX_CALCULATION_ORDER_ID As String = "TaxCalculationOrderId"
                Public Const TAX_CALCULATION_ORDER As String = "TaxCalculationOrder"
            End Class
        End Class

        Public Class TAX_STATUS
            Public Const TABLE_NAME As String = "[core].[TaxStatus]"

            Public Class FIELDS
                Public Const TAX_STATUS_ID As String = "TaxStatusId"
                Public Const TAX_STATUS As String = "TaxStatus"
            End Class
        End Class

        Public Class TRADING_TERM_TYPE
            Public Const TABLE_NAME As String = "[core].[TradingTermType]"

            Public Class FIELDS
                Public Const TRADING_TERM_TYPE_ID As String = "TradingTermTypeId"
                Public Const TRADING_TERM_TYPE As String = "TradingTermType"
            End Class
        End Class

        ''' <summary>
        ''' TRANSACTION_TEMPLATE shares TransactionTypeId with TRANSACTION_TYPE, and
        ''' GET_TRANSACTION_TEMPLATE_LIST takes a parameter of the same spelling.
        ''' </summary>
        Public Class TRANSACTION_TEMPLATE
            Public Const TABLE_NAME As String = "[core].[TransactionTemplate]"

            Public Class FIELDS
                Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                Public Const PLATFORM_FULL_NAME As String = "PlatformFullName"
                Public Const REPORT_FULL_NAME As String = "ReportFullName"
            End Class
        End Class

        ''' <summary>
        ''' TRANSACTION_TYPE has four columns, adding Category and TransactionTypeFullName to the
        ''' usual Id-and-name pair.
        ''' </summary>
        Public Class TRANSACTION_TYPE
            Public Const TABLE_NAME As String = "[core].[TransactionType]"

            Public Class FIELDS
                Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                Public Const TRANSACTION_TYPE As String = "TransactionType"
                Public Const CATEGORY As String = "Category"
                Public Const TRANSACTION_TYPE_FULL_NAME As String = "TransactionTypeFullName"
            End Class
        End Class

        ''' <summary>
        ''' ObjectType's columns add Name and FullName suffixes instead of repeating the table name,
        ''' and the constants follow them: ObjectTypeName becomes OBJECT_TYPE_NAME.
        ''' TABLES.OBJECT_TYPE is a separate member from the OBJECT_TYPE parameter constant under
        ''' LOCK_RECORD because their parents differ.
        ''' </summary>
        Public Class OBJECT_TYPE
            Public Const TABLE_NAME As String = "[core].[ObjectType]"

            Public Class FIELDS
                Public Const OBJECT_TYPE_ID As String = "ObjectTypeId"
                Public Const OBJECT_TYPE_NAME As String = "ObjectTypeName"
                Public Const OBJECT_TYPE_FULL_NAME As String = "ObjectTypeFullName"
            End Class
        End Class

        Public Class TRANSFER_TYPE
            Public Const TABLE_NAME As String = "[core].[TransferType]"

            Public Class FIELDS
                Public Const TRANSFER_TYPE_ID As String = "TransferTypeId"
                Public Const TRANSFER_TYPE As String = "TransferType"
            End Class
        End Class

        ''' <summary>
        ''' VOLUME_UNIT repeats MASS_UNIT's four-column layout: the Id, the name, the plural name
        ''' and Ratio.
        ''' </summary>
        Public Class VOLUME_UNIT
            Public Const TABLE_NAME As String = "[core].[VolumeUnit]"

            Public Class FIELDS
                Public Const VOLUME_UNIT_ID As String = "VolumeUnitId"
                Public Const VOLUME_UNIT As String = "VolumeUnit"
                Public Const VOLUME_UNIT_PLURAL As String = "VolumeUnitPlural"
                Public Const RATIO As String = "Ratio"
            End Class
        End Class

        ''' <summary>
        ''' The same mechanical mapping applies to the longest name here:
        ''' WithholdingAmountWithheldMethod becomes WITHHOLDING_AMOUNT_WITHHELD_METHOD.
        ''' </summary>
        Public Class WITHHOLDING_AMOUNT_WITHHELD_METHOD
            Public Const TABLE_NAME As String = "[core].[WithholdingAmountWithheldMethod]"

            Public Class FIELDS
                Public Const WITHHOLDING_AMOUNT_WITHHELD_METHOD_ID As String = "WithholdingAmountWithheldMethodId"
                Public Const WITHHOLDING_AMOUNT_WITHHELD_METHOD As String = "WithholdingAmountWithheldMethod"
            End Class
        End Class
    End Class
End Class
End Namespace
