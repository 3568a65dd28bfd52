' Holds the string names that data-access code uses to reach the jc schema. These are
' schema-qualified stored procedure names with their @-prefixed parameter names, and
' schema-qualified table names with their bare column names. Every value is a Public Const String
' nested by routine or table, so JC.STORED_PROCS.MERGE_JOB_GROUP.PARAMETERS.CODE yields "@Code"
' and JC.TABLES.COSTED_INVOICE.FIELDS.JOB_ID yields "JobId". Nothing here runs, keeps state or
' needs a call order; the one rule is that each string must match its database object exactly,
' because the compiler cannot check that. JC, STORED_PROCS, TABLES and some nested classes are
' Partial, so other source files can add members that merge into the same types.
Namespace Core.Data.Constants
Partial Public Class JC

#Region "Public - Constants"

    Partial Public Class STORED_PROCS

        Partial Public Class MERGE_JOB_ESTIMATE_LINE
            Partial Public Class PARAMETERS

            End Class
        End Class


        ''' <summary>
        ''' Each routine class pairs one ROUTINE_NAME with a nested PARAMETERS class. Short names
        ''' such as DESCRIPTION, NOTES or REFERENCE recur in many PARAMETERS classes, and only the
        ''' enclosing class path tells them apart, so always qualify through the routine class when
        ''' choosing a constant.
        ''' </summary>
        Public Class MERGE_JOB_ESTIMATE_TEMPLATE

            ''' <summary>
            ''' The square-bracketed schema and object parts make the text a quoted T-SQL identifier
            ''' as it stands, so a caller can use it without adding quoting. If the procedure is
            ''' renamed or moved out of the jc schema, this string must change with it.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[mergeJobEstimateTemplate]"

            ''' <summary>
            ''' Every value keeps the leading @ that T-SQL parameter names carry, so it can be used
            ''' as a parameter name without further formatting. Renaming a constant's identifier
            ''' only affects VB callers, but changing its value breaks the match with the procedure
            ''' unless the procedure changes too.
            ''' </summary>
            Public Class PARAMETERS

#Region "Public - Constants"

                ''' <summary>
                ''' Because these are Const fields, the compiler copies each value into every
                ''' assembly that reads it. After editing a value here, every project that
                ''' references it must be rebuilt, or it keeps sending the old name.
                ''' </summary>
                Public Const JOB_ESTIMATE_TEMPLATE_ID As String = "@JobEstimateTemplateId"
                Public Const JOB_ESTIMATE_TEMPLATE_NUMBER As String = "@JobEstimateTemplateNumber"
                Public Const JOB_ID As String = "@JobId"
                Public Const REFERENCE As String = "@Reference"
                Public Const DESCRIPTION As String = "@Description"
                ''' <summary>
                ''' USER_ID and LAST_MODIFIED_BY are two separate parameter names. Nothing in this
                ''' file ties one to the other, so a caller supplying both must decide each value
                ''' itself.
                ''' </summary>
                Public Const USER_ID As String = "@UserId"
                Public Const IS_ACTIVE As String = "@IsActive"
                ''' <summary>
                ''' The IS_FIXED_COST and IS_FIXED_CHARGE flags and the TOTAL_COST and TOTAL_CHARGE
                ''' amounts are independent names here. Any rule linking a flag to its total is not
                ''' expressed by these constants.
                ''' </summary>
                Public Const IS_FIXED_COST As String = "@IsFixedCost"
                Public Const IS_FIXED_CHARGE As String = "@IsFixedCharge"
                Public Const TOTAL_COST As String = "@TotalCost"
                Public Const TOTAL_CHARGE As String = "@TotalCharge"
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
                Public Const NOTES As String = "@Notes"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

#End Region

            End Class

        End Class

        Public Class MERGE_JOB_ESTIMATE_TEMPLATE_LINE

            Public Const ROUTINE_NAME As String = "[jc].[mergeJobEstimateTemplateLine]"

            Public Class PARAMETERS

#Region "Public - Constants"

                ''' <summary>
                ''' The line's own id comes first and the parent template id second. The order of
                ''' constant declarations has no effect on anything, since each one is looked up by
                ''' its name.
                ''' </summary>
                Public Const JOB_ESTIMATE_TEMPLATE_LINE_ID As String = "@JobEstimateTemplateLineId"
                Public Const JOB_ESTIMATE_TEMPLATE_ID As String = "@JobEstimateTemplateId"
                Public Const JOB_LINE_TYPE_ID As String = "@JobLineTypeId"
                Public Const ACCOUNT_ID As String = "@AccountId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const SUPPLIER_ID As String = "@SupplierId"
                Public Const STAFF_ID As String = "@StaffId"
                Public Const LINE_NO As String = "@LineNo"
                Public Const TRANSACTION_NUMBER As String = "@TransactionNumber"
                Public Const REFERENCE As String = "@Reference"
                Public Const GROUP_REFERENCE As String = "@GroupReference"
                Public Const DESCRIPTION As String = "@Description"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                ''' <summary>
                ''' UNIT_OF_MEASURE_ID and UNIT_OF_MEASURE_FACTOR are sent as separate parameters.
                ''' The constants carry no unit or scale, so whatever factor value a caller passes
                ''' reaches the procedure as given.
                ''' </summary>
                Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
                Public Const QUANTITY As String = "@Quantity"
                Public Const UNIT_COST As String = "@UnitCost"
                Public Const UNIT_CHARGE As String = "@UnitCharge"
                ''' <summary>
                ''' CHARGE and COST sit beside UNIT_CHARGE, UNIT_COST and QUANTITY as separate
                ''' parameters. No arithmetic between them happens in this file.
                ''' </summary>
                Public Const CHARGE As String = "@Charge"
                Public Const COST As String = "@Cost"
                Public Const TAX As String = "@Tax"
                Public Const TAX_CODE_ID As String = "@TaxCodeId"
                Public Const CURRENCY_ID As String = "@CurrencyId"
                ''' <summary>
                ''' The FOREIGN_ names (unit cost, cost, tax) each mirror a base-currency name
                ''' above, next to CURRENCY_ID, EXCHANGE_RATE and EXCHANGE_RATE_IS_FIXED. Every
                ''' amount has its own parameter, so both sides must be filled explicitly when both
                ''' are wanted.
                ''' </summary>
                Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
                Public Const FOREIGN_COST As String = "@ForeignCost"
                Public Const FOREIGN_TAX As String = "@ForeignTax"
                Public Const EXCHANGE_RATE As String = "@ExchangeRate"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                Public Const COST_CENTRE_ID As String = "@CostCentreId"
                Public Const STAGE_ID As String = "@StageId"
                Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
                Public Const LABOUR_TYPE_ID As String = "@LabourTypeId"
                Public Const LABOUR_RATE_ID As String = "@LabourRateId"
                Public Const NOTES As String = "@Notes"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

#End Region

            End Class

        End Class

        Public Class MERGE_JOB_GROUP

            Public Const ROUTINE_NAME As String = "[jc].[mergeJobGroup]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const JOB_GROUP_ID As String = "@JobGroupId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const SALES_ACCOUNT_ID As String = "@SalesAccountId"
                Public Const PURCHASES_ACCOUNT_ID As String = "@PurchasesAccountId"
                Public Const CLOSING_WIP_ACCOUNT_ID As String = "@ClosingWIPAccountId"
                Public Const BALANCE_SHEET_WIP_ACCOUNT_ID As String = "@BalanceSheetWIPAccountId"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

#End Region

            End Class

        End Class

        ''' <summary>
        ''' This routine takes only four parameters: its own id, a stage id, a job id and BLOCKED.
        ''' Unlike the larger merge routines, it has no LAST_MODIFIED_ or APPLICATION_KEY name, so
        ''' nothing here would pass audit values to it.
        ''' </summary>
        Public Class MERGE_JOB_STAGE

            Public Const ROUTINE_NAME As String = "[jc].[mergeJobStage]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const JOB_STAGE_ID As String = "@JobStageId"
                Public Const STAGE_ID As String = "@StageId"
                Public Const JOB_ID As String = "@JobId"
                Public Const BLOCKED As String = "@Blocked"

#End Region

            End Class
        End Class

        Public Class MERGE_JOB_TEMPLATE

            Public Const ROUTINE_NAME As String = "[jc].[mergeJobTemplate]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const JOB_TEMPLATE_ID As String = "@JobTemplateId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const JOB_POST_BY_METHOD_ID As String = "@JobPostByMethodId"
                Public Const ADVANCED_JOB As String = "@AdvancedJob"
                ''' <summary>
                ''' The five *_MARK_UP names are one parameter per kind. Adding another kind needs a
                ''' new constant here and a matching parameter declared by the procedure.
                ''' </summary>
                Public Const LABOUR_MARK_UP As String = "@LabourMarkUp"
                Public Const MATERIAL_MARK_UP As String = "@MaterialMarkUp"
                Public Const PURCHASE_MARK_UP As String = "@PurchaseMarkUp"
                Public Const SUB_CONTRACT_MARK_UP As String = "@SubContractMarkUp"
                Public Const EQUIPMENT_MARK_UP As String = "@EquipmentMarkUp"
                Public Const DAYS_QUOTE_APPLIES_FOR As String = "@DaysQuoteAppliesFor"
                Public Const RETENTION_POLICY_ID As String = "@RetentionPolicyId"
                Public Const CEILING As String = "@Ceiling"
                Public Const JOB_INVOICING_METHOD_ID As String = "@JobInvoicingMethodId"
                Public Const JOB_GROUP_ID As String = "@JobGroupId"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

#End Region

            End Class
        End Class

        ''' <summary>
        ''' This class has the same four-part shape as MERGE_JOB_STAGE (own id, a target id, a
        ''' parent id, BLOCKED), except that the target is a cost centre and the parent is a job
        ''' template.
        ''' </summary>
        Public Class MERGE_JOB_TEMPLATE_COST_CENTRE

            Public Const ROUTINE_NAME As String = "[jc].[mergeJobTemplateCostCentre]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const JOB_TEMPLATE_COST_CENTRE_ID As String = "@JobTemplateCostCentreId"
                Public Const COST_CENTRE_ID As String = "@CostCentreId"
                Public Const JOB_TEMPLATE_ID As String = "@JobTemplateId"
                Public Const BLOCKED As String = "@Blocked"

#End Region

            End Class

        End Class

        Public Class MERGE_JOB_TEMPLATE_STAGE

            Public Const ROUTINE_NAME As String = "[jc].[mergeJobTemplateStage]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const JOB_TEMPLATE_STAGE_ID As String = "@JobTemplateStageId"
                Public Const STAGE_ID As String = "@StageId"
                Public Const JOB_TEMPLATE_ID As String = "@JobTemplateId"
                Public Const BLOCKED As String = "@Blocked"

#End Region

            End Class
        End Class

        ''' <summary>
        ''' LAST_MODIFIED_ON is listed before LAST_MODIFIED_BY here, the reverse of the group and
        ''' stage classes. Each is still resolved by name, so the order changes nothing.
        ''' </summary>
        Public Class MERGE_LABOUR_TYPE

            Public Const ROUTINE_NAME As String = "[jc].[mergeLabourType]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const LABOUR_TYPE_ID As String = "@LabourTypeId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const COEFFICIENT As String = "@Coefficient"
                ''' <summary>
                ''' EXTERNAL_ID appears only in this routine's parameter set among the classes in
                ''' this file.
                ''' </summary>
                Public Const EXTERNAL_ID As String = "@ExternalId"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

#End Region

            End Class

        End Class

        ''' <summary>
        ''' CEILING_TYPE_ID, CEILING, RETENTION_RATE and IS_VARIABLE_CEILING are separate
        ''' parameters. Any dependency between the type, the flag and the ceiling amount is not
        ''' encoded in these constants.
        ''' </summary>
        Public Class MERGE_RETENTION_POLICY

            Public Const ROUTINE_NAME As String = "[jc].[mergeRetentionPolicy]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const RETENTION_POLICY_ID As String = "@RetentionPolicyId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const CEILING_TYPE_ID As String = "@CeilingTypeId"
                Public Const CEILING As String = "@Ceiling"
                Public Const RETENTION_RATE As String = "@RetentionRate"
                Public Const IS_VARIABLE_CEILING As String = "@IsVariableCeiling"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

#End Region

            End Class

        End Class

        Public Class MERGE_STAGE

            Public Const ROUTINE_NAME As String = "[jc].[mergeStage]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const STAGE_ID As String = "@StageId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const SALES_ACCOUNT_ID As String = "@SalesAccountId"
                Public Const PURCHASES_ACCOUNT_ID As String = "@PurchasesAccountId"
                Public Const CLOSING_WIP_ACCOUNT_ID As String = "@ClosingWIPAccountId"
                Public Const BALANCE_SHEET_WIP_ACCOUNT_ID As String = "@BalanceSheetWIPAccountId"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

#End Region

            End Class

        End Class

        ''' <summary>
        ''' Besides header values, this routine carries DATA_ENTRY_MODE, DEFAULT_REFERENCE and four
        ''' COPY_PREVIOUS_LINES_ parameters in the same call. BATCH_NO here has the same value as
        ''' QUICK_SEARCH_TIME_SHEET.PARAMETERS.BATCH_NO.
        ''' </summary>
        Public Class MERGE_TIME_SHEET

            Public Const ROUTINE_NAME As String = "[jc].[mergeTimeSheet]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const TIME_SHEET_ID As String = "@TimeSheetId"
                Public Const DATA_ENTRY_MODE As String = "@DataEntryMode"
                Public Const COPY_PREVIOUS_LINES_ACCOUNT As String = "@CopyPreviousLinesAccount"
                Public Const COPY_PREVIOUS_LINES_TECHNICIAN As String = "@CopyPreviousLinesTechnician"
                Public Const COPY_PREVIOUS_LINES_REFERENCE As String = "@CopyPreviousLinesReference"
                Public Const COPY_PREVIOUS_LINES_DATE As String = "@CopyPreviousLinesDate"
                Public Const DEFAULT_REFERENCE As String = "@DefaultReference"
                Public Const TIME_SHEET_NUMBER As String = "@TimeSheetNumber"
                Public Const REFERENCE As String = "@Reference"
                ''' <summary>
                ''' DATE_FROM and DATE_TO are two separate names, and no range rule between them is
                ''' expressed in this file.
                ''' </summary>
                Public Const DATE_FROM As String = "@DateFrom"
                Public Const DATE_TO As String = "@DateTo"
                Public Const USER_ID As String = "@UserId"
                Public Const IS_POSTED As String = "@IsPosted"
                Public Const TOTAL_COST As String = "@TotalCost"
                Public Const TOTAL_CHARGE As String = "@TotalCharge"
                Public Const NOTES As String = "@Notes"
                Public Const BATCH_NO As String = "@BatchNo"
                Public Const SEQUENCE_NO As String = "@SequenceNo"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

#End Region

            End Class

        End Class

        ''' <summary>
        ''' TIME_SHEET_ID has the same value as the header routine's id parameter, and
        ''' LABOUR_TYPE_ID, LABOUR_RATE_ID, COST_CENTRE_ID, STAGE_ID and COST_CATEGORY_ID match the
        ''' values used by MERGE_JOB_ESTIMATE_TEMPLATE_LINE.
        ''' </summary>
        Public Class MERGE_TIME_SHEET_LINE

            Public Const ROUTINE_NAME As String = "[jc].[mergeTimeSheetLine]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const TIME_SHEET_LINE_ID As String = "@TimeSheetLineId"
                Public Const TIME_SHEET_ID As String = "@TimeSheetId"
                Public Const TIME_SHEET_LINE_TYPE_ID As String = "@TimeSheetLineTypeId"
                Public Const JOB_ID As String = "@JobId"
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const STAFF_ID As String = "@StaffId"
                Public Const LINE_NO As String = "@LineNo"
                Public Const TRANSACTION_DATE As String = "@TransactionDate"
                Public Const REFERENCE As String = "@Reference"
                Public Const DESCRIPTION As String = "@Description"
                Public Const LABOUR_TYPE_ID As String = "@LabourTypeId"
                Public Const LABOUR_RATE_ID As String = "@LabourRateId"
                Public Const COST_CENTRE_ID As String = "@CostCentreId"
                Public Const STAGE_ID As String = "@StageId"
                Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
                ''' <summary>
                ''' QTY_HOURS, QTY_HOURS_MINUTES and QTY_UNITS are three distinct quantity
                ''' parameters, alongside START_DATE_TIME and END_DATE_TIME. None is derived from
                ''' another in this file.
                ''' </summary>
                Public Const QTY_HOURS As String = "@QtyHours"
                Public Const QTY_HOURS_MINUTES As String = "@QtyHoursMinutes"
                Public Const QTY_UNITS As String = "@QtyUnits"
                Public Const UNIT_COST As String = "@UnitCost"
                Public Const UNIT_CHARGE As String = "@UnitCharge"
                Public Const CHARGE As String = "@Charge"
                Public Const COST As String = "@Cost"
                Public Const START_DATE_TIME As String = "@StartDateTime"
                Public Const END_DATE_TIME As String = "@EndDateTime"
                Public Const NOTES As String = "@Notes"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

#End Region

            End Class

        End Class

        Public Class QUICK_SEARCH_JOB

            Public Const ROUTINE_NAME As String = "[jc].[quickSearchJob]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"

#End Region

            End Class
        End Class


        ''' <summary>
        ''' BATCH_NO here has the same value as MERGE_TIME_SHEET's and QUICK_SEARCH_TIME_SHEET's,
        ''' but it is a separate constant.
        ''' </summary>
        Public Class QUICK_SEARCH_JOB_COST

            Public Const ROUTINE_NAME As String = "[jc].[quickSearchJobCost]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
                Public Const BATCH_NO As String = "@BatchNo"

#End Region

            End Class
        End Class


        Public Class QUICK_SEARCH_JOB_ESTIMATE

            Public Const ROUTINE_NAME As String = "[jc].[quickSearchJobEstimate]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"

#End Region

            End Class
        End Class

        Public Class QUICK_SEARCH_TIME_SHEET

            Public Const ROUTINE_NAME As String = "[jc].[quickSearchTimeSheet]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
                Public Const BATCH_NO As String = "@BatchNo"

#End Region

            End Class
        End Class


        ''' <summary>
        ''' This routine takes only the estimate id, the new status id, LAST_MODIFIED_BY and
        ''' APPLICATION_KEY, so a status change needs none of the estimate's other values.
        ''' </summary>
        Public Class UPDATE_JOB_ESTIMATE_STATUS

            Public Const ROUTINE_NAME As String = "[jc].[updateJobEstimateStatus]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const JOB_ESTIMATE_ID As String = "@JobEstimateId"
                Public Const JOB_ESTIMATE_STATUS_ID As String = "@JobEstimateStatusId"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

#End Region

            End Class
        End Class

        ''' <summary>
        ''' This merge routine takes no LAST_MODIFIED_ or APPLICATION_KEY parameter. START_DATE and
        ''' END_DATE are separate names with no ordering rule here.
        ''' </summary>
        Public Class MERGE_JOB_CONTRACT

            Public Const ROUTINE_NAME As String = "[jc].[mergeJobContract]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const JOB_CONTRACT_ID As String = "@JobContractId"
                Public Const JOB_ID As String = "@JobId"
                Public Const CONTRACT_ID As String = "@ContractId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"

#End Region

            End Class
        End Class

        ''' <summary>
        ''' JOB_CONTRACT_ID has the same value as MERGE_JOB_CONTRACT.PARAMETERS.JOB_CONTRACT_ID, so
        ''' an id used for a merge can be passed under the same name to this delete routine.
        ''' </summary>
        Public Class DELETE_JOB_CONTRACT

            Public Const ROUTINE_NAME As String = "[jc].[deleteJobContract]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const JOB_CONTRACT_ID As String = "@JobContractId"

#End Region

            End Class
        End Class

        ''' <summary>
        ''' The row to update is identified by the pair TRANSACTION_LINE_ID and TRANSACTION_TYPE_ID.
        ''' STOCK_VALUE is the only other data parameter besides APPLICATION_KEY.
        ''' </summary>
        Public Class UPDATE_STOCK_VALUE

            Public Const ROUTINE_NAME As String = "[jc].[updateStockValue]"

            Public Class PARAMETERS

#Region "Public - Constants"

                Public Const TRANSACTION_LINE_ID As String = "@TransactionLineId"
                Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                Public Const STOCK_VALUE As String = "@StockValue"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

#End Region

            End Class
        End Class


    End Class

    Partial Public Class TABLES

        ''' <summary>
        ''' Table classes pair TABLE_NAME with a nested FIELDS class. Field values are bare column
        ''' names with no @ and no brackets, so any code that builds SQL text from them must add
        ''' quoting itself.
        ''' </summary>
        Public Class COSTED_INVOICE

            ''' <summary>
            ''' Unlike the field names, this value is already schema-qualified and bracketed. Adding
            ''' brackets again around it would produce a wrong identifier.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[CostedInvoice]"

            Public Class FIELDS

#Region "Public - Constants"

                ''' <summary>
                ''' For example, FIELDS.COSTED_INVOICE_ID yields "CostedInvoiceId", the same text as
                ''' COSTED_INVOICE_LINE.FIELDS.COSTED_INVOICE_ID, so both tables name that column
                ''' identically.
                ''' </summary>
                Public Const COSTED_INVOICE_ID As String = "CostedInvoiceId"
                Public Const COSTED_INVOICE_NUMBER As String = "CostedInvoiceNumber"
                Public Const JOB_ID As String = "JobId"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const REFERENCE As String = "Reference"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const AGING_DATE As String = "AgingDate"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                ''' <summary>
                ''' RETENTION_COMMITTED, RETENTION_DUE_DATE, RETENTION_AMOUNT, RETENTION_TAX and
                ''' RETENTION_TAX_CODE_ID each name their own column. RETENTION_AMOUNT and
                ''' RETENTION_TAX also have FOREIGN_ counterparts below.
                ''' </summary>
                Public Const RETENTION_COMMITTED As String = "RetentionCommitted"
                Public Const RETENTION_DUE_DATE As String = "RetentionDueDate"
                Public Const RETENTION_AMOUNT As String = "RetentionAmount"
                Public Const RETENTION_TAX As String = "RetentionTax"
                Public Const RETENTION_TAX_CODE_ID As String = "RetentionTaxCodeId"
                Public Const TOTAL As String = "Total"
                Public Const INVOICE_TOTAL As String = "InvoiceTotal"
                Public Const FOREIGN_RETENTION_AMOUNT As String = "ForeignRetentionAmount"
                Public Const FOREIGN_RETENTION_TAX As String = "ForeignRetentionTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const FOREIGN_INVOICE_TOTAL As String = "ForeignInvoiceTotal"
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                ''' <summary>
                ''' SYSTEM_EXCHANGE_RATE is a separate column from EXCHANGE_RATE and
                ''' EXCHANGE_RATE_IS_FIXED. All three are only names here.
                ''' </summary>
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                ''' <summary>
                ''' CUSTOMER_NAME through TAX_NUMBER name address-style columns on the invoice row
                ''' itself, next to DELIVERY_ADDRESS_ID.
                ''' </summary>
                Public Const CUSTOMER_NAME As String = "CustomerName"
                Public Const STREET As String = "Street"
                Public Const SUBURB As String = "Suburb"
                ''' <summary>
                ''' The square brackets only escape the VB identifier State. The string value is
                ''' plain "State", and callers refer to the constant as [STATE] or STATE.
                ''' </summary>
                Public Const [STATE] As String = "State"
                Public Const POST_CODE As String = "PostCode"
                Public Const COUNTRY As String = "Country"
                Public Const TAX_NUMBER As String = "TaxNumber"
                Public Const NOTES As String = "Notes"
                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const AUDIT_NO As String = "AuditNo"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"

#End Region

            End Class

        End Class

        ''' <summary>
        ''' Only the ObjectId column is named for this table. Each *_EXTENDED_PROPERTY class in this
        ''' file declares its own OBJECT_ID constant with that same value.
        ''' </summary>
        Public Class COSTED_INVOICE_EXTENDED_PROPERTY

            Public Const TABLE_NAME As String = "[jc].[CostedInvoiceExtendedProperty]"

            Public Class FIELDS

#Region "Public - Constants"

                Public Const OBJECT_ID As String = "ObjectId"

#End Region

            End Class

        End Class

        ''' <summary>
        ''' This class names three quantity columns: plain, claimed and estimated. The cost and
        ''' charge columns come in the same three variants, each with a FOREIGN_ counterpart, plus
        ''' unit cost and unit charge in both currencies.
        ''' </summary>
        Public Class COSTED_INVOICE_LINE

            Public Const TABLE_NAME As String = "[jc].[CostedInvoiceLine]"

            Public Class FIELDS

#Region "Public - Constants"

                Public Const COSTED_INVOICE_LINE_ID As String = "CostedInvoiceLineId"
                ''' <summary>
                ''' This has the same value as the header table's COSTED_INVOICE_ID field, so the
                ''' one column name identifies a line's parent invoice row in both tables.
                ''' </summary>
                Public Const COSTED_INVOICE_ID As String = "CostedInvoiceId"
                Public Const LINE_NO As String = "LineNo"
                ''' <summary>
                ''' COST_IS_INVOICED is named only in this line table. The job credit line has
                ''' SOURCE_LINE_ID in its place.
                ''' </summary>
                Public Const COST_IS_INVOICED As String = "CostIsInvoiced"
                Public Const DESCRIPTION As String = "Description"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const JOB_ESTIMATE_LINE_ID As String = "JobEstimateLineId"
                Public Const POST_COST_LINE_ID As String = "PostCostLineId"
                Public Const QUANTITY As String = "Quantity"
                Public Const CLAIMED_QUANTITY As String = "ClaimedQuantity"
                Public Const ESTIMATED_QUANTITY As String = "EstimatedQuantity"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const COST As String = "Cost"
                Public Const CLAIMED_COST As String = "ClaimedCost"
                Public Const ESTIMATED_COST As String = "EstimatedCost"
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_COST As String = "ForeignCost"
                Public Const FOREIGN_CLAIMED_COST As String = "ForeignClaimedCost"
                Public Const FOREIGN_ESTIMATED_COST As String = "ForeignEstimatedCost"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const CHARGE As String = "Charge"
                Public Const CLAIMED_CHARGE As String = "ClaimedCharge"
                Public Const ESTIMATED_CHARGE As String = "EstimatedCharge"
                Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
                Public Const FOREIGN_CHARGE As String = "ForeignCharge"
                Public Const FOREIGN_CLAIMED_CHARGE As String = "ForeignClaimedCharge"
                Public Const FOREIGN_ESTIMATED_CHARGE As String = "ForeignEstimatedCharge"
                ''' <summary>
                ''' TAX_CODE_ID, TAX and FOREIGN_TAX are named per line, and TOTAL and FOREIGN_TOTAL
                ''' follow. Nothing here computes a total from the other columns.
                ''' </summary>
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const TAX As String = "Tax"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const TOTAL As String = "Total"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const NOTES As String = "Notes"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const RECORD_STAMP As String = "RecordStamp"

#End Region

            End Class

        End Class

        Public Class COSTED_INVOICE_LINE_EXTENDED_PROPERTY

            Public Const TABLE_NAME As String = "[jc].[CostedInvoiceLineExtendedProperty]"

            Public Class FIELDS

#Region "Public - Constants"

                Public Const OBJECT_ID As String = "ObjectId"

#End Region

            End Class

        End Class

        ''' <summary>
        ''' The field set matches COSTED_INVOICE's value for value, except for its own id and number
        ''' columns and the added SOURCE_TRANSACTION_ID and SOURCE_TRANSACTION_TYPE_ID. Shared names
        ''' such as TOTAL therefore yield the same text for both tables.
        ''' </summary>
        Public Class JOB_CREDIT

            Public Const TABLE_NAME As String = "[jc].[JobCredit]"

            Public Class FIELDS

#Region "Public - Constants"

                Public Const JOB_CREDIT_ID As String = "JobCreditId"
                Public Const JOB_CREDIT_NUMBER As String = "JobCreditNumber"
                Public Const REFERENCE As String = "Reference"
                Public Const JOB_ID As String = "JobId"
                Public Const CUSTOMER_ID As String = "CustomerId"
                ''' <summary>
                ''' SOURCE_TRANSACTION_ID and SOURCE_TRANSACTION_TYPE_ID form a pair of columns.
                ''' Neither carries meaning on its own in this file.
                ''' </summary>
                Public Const SOURCE_TRANSACTION_ID As String = "SourceTransactionId"
                Public Const SOURCE_TRANSACTION_TYPE_ID As String = "SourceTransactionTypeId"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const AGING_DATE As String = "AgingDate"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const RETENTION_COMMITTED As String = "RetentionCommitted"
                Public Const RETENTION_DUE_DATE As String = "RetentionDueDate"
                Public Const RETENTION_AMOUNT As String = "RetentionAmount"
                ''' <summary>
                ''' RETENTION_TAX_CODE_ID is listed before RETENTION_TAX here, the reverse of
                ''' COSTED_INVOICE. The declaration order has no effect.
                ''' </summary>
                Public Const RETENTION_TAX_CODE_ID As String = "RetentionTaxCodeId"
                Public Const RETENTION_TAX As String = "RetentionTax"
                Public Const TOTAL As String = "Total"
                Public Const INVOICE_TOTAL As String = "InvoiceTotal"
                Public Const FOREIGN_RETENTION_AMOUNT As String = "ForeignRetentionAmount"
                Public Const FOREIGN_RETENTION_TAX As String = "ForeignRetentionTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const FOREIGN_INVOICE_TOTAL As String = "ForeignInvoiceTotal"
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                Public Const NOTES As String = "Notes"
                Public Const CUSTOMER_NAME As String = "CustomerName"
                Public Const STREET As String = "Street"
                Public Const SUBURB As String = "Suburb"
                Public Const [STATE] As String = "State"
                Public Const POST_CODE As String = "PostCode"
                Public Const COUNTRY As String = "Country"
                Public Const TAX_NUMBER As String = "TaxNumber"
                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const AUDIT_NO As String = "AuditNo"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"

#End Region

            End Class

        End Class

        Public Class JOB_CREDIT_EXTENDED_PROPERTY

            ''' <summary>
            ''' This class has the same single ObjectId field as the other extended property
            ''' classes. Only the table name differs.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobCreditExtendedProperty]"

            Public Class FIELDS

#Region "Public - Constants"

                Public Const OBJECT_ID As String = "ObjectId"

#End Region

            End Class

        End Class

        ''' <summary>
        ''' This line table mirrors COSTED_INVOICE_LINE's columns. It has JOB_CREDIT_ID as the
        ''' parent id and SOURCE_LINE_ID where the invoice line has COST_IS_INVOICED.
        ''' </summary>
        Public Class JOB_CREDIT_LINE

            Public Const TABLE_NAME As String = "[jc].[JobCreditLine]"

            Public Class FIELDS

#Region "Public - Constants"

                Public Const JOB_CREDIT_LINE_ID As String = "JobCreditLineId"
                Public Const JOB_CREDIT_ID As String = "JobCreditId"
                ''' <summary>
                ''' SOURCE_LINE_ID is the line-level counterpart of the header's
                ''' SOURCE_TRANSACTION_ID column.
                ''' </summary>
                Public Const SOURCE_LINE_ID As String = "SourceLineId"
                Public Const LINE_NO As String = "LineNo"
                Public Const DESCRIPTION As String = "Description"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const JOB_ESTIMATE_LINE_ID As String = "JobEstimateLineId"
                Public Const POST_COST_LINE_ID As String = "PostCostLineId"
                Public Const QUANTITY As String = "Quantity"
                Public Const CLAIMED_QUANTITY As String = "ClaimedQuantity"
                Public Const ESTIMATED_QUANTITY As String = "EstimatedQuantity"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const COST As String = "Cost"
                Public Const CLAIMED_COST As String = "ClaimedCost"
                Public Const ESTIMATED_COST As String = "EstimatedCost"
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_COST As String = "ForeignCost"
                Public Const FOREIGN_CLAIMED_COST As String = "ForeignClaimedCost"
                Public Const FOREIGN_ESTIMATED_COST As String = "ForeignEstimatedCost"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const CHARGE As String = "Charge"
                Public Const CLAIMED_CHARGE As String = "ClaimedCharge"
                Public Const ESTIMATED_CHARGE As String = "EstimatedCharge"
                Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
                Public Const FOREIGN_CHARGE As String = "ForeignCharge"
                Public Const FOREIGN_CLAIMED_CHARGE As String = "ForeignClaimedCharge"
                Public Const FOREIGN_ESTIMATED_CHARGE As String = "ForeignEstimatedCharge"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const TAX As String = "Tax"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const TOTAL As String = "Total"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const NOTES As String = "Notes"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const RECORD_STAMP As String = "RecordStamp"

#End Region

            End Class
        End Class

        Public Class JOB_CREDIT_LINE_EXTENDED_PROPERTY

            ''' <summary>
            ''' This is another single-field extended property table. OBJECT_ID has the same value
            ''' as in the other three such classes.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobCreditLineExtendedProperty]"

            Public Class FIELDS

#Region "Public - Constants"

                Public Const OBJECT_ID As String = "ObjectId"

#End Region

            End Class
        End Class

        Partial Public Class PRE_INVOICE

            ''' <summary>
            ''' PRE_INVOICE is Partial, so other declarations can add a FIELDS class or further
            ''' members to the same type. This part supplies only the schema-qualified, bracketed
            ''' table name.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[PreInvoice]"

        End Class
    End Class

#End Region

End Class
End Namespace
