' Holds the database routine names and parameter names for the jc schema as compile-time string
' constants, so callers can refer to them through a fixed path such as
' JC.STORED_PROCS.GET_JOB.ROUTINE_NAME and JC.STORED_PROCS.GET_JOB.PARAMETERS.JOB_ID instead of
' repeating literals. Each nested class pairs one ROUTINE_NAME with a PARAMETERS class listing the
' parameter names for that routine. Because each PARAMETERS class is its own scope, the same
' constant name such as JOB_ID can appear under many routines without clashing, and each copy is a
' separate constant. The classes are declared Partial, which in Visual Basic lets further
' declarations of the same classes add routines or parameters to this tree. Const values are
' copied into the assemblies that reference them when those are compiled, so changing a value here
' means rebuilding every project that uses it.
Namespace Core.Data.Constants
Partial Public Class JC
    Partial Public Class STORED_PROCS

        Partial Public Class GET_SALES_LINE_OFFSETS
            ''' <summary>
            ''' The value is a schema-qualified name in SQL Server bracket quoting, and the brackets
            ''' are part of the string, so code that quotes it again would produce a different
            ''' identifier. The schema part is jc throughout this class tree.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[getSalesLineOffsets]"

            Partial Public Class PARAMETERS
                Public Const JOB_ID As String = "@JobId"
                Public Const SALES_INVOICE_ID As String = "@SalesInvoiceId"
                Public Const SALES_INVOICE_RATIO As String = "@SalesInvoiceRatio"
                ''' <summary>
                ''' This routine mixes a job key, an invoice key, a ratio and a transaction type in
                ''' one call; the constants fix only the names, not the types or which values may be
                ''' null.
                ''' </summary>
                Public Const SALES_TRANSACTION_TYPE As String = "@SalesTransactionType"
            End Class

        End Class

        Partial Public Class ADD_OFFSET
            ''' <summary>
            ''' ADD_OFFSET names its audit fields differently from the merge routines below: it
            ''' takes USER_NAME and OFFSET_DATE rather than LAST_MODIFIED_BY and LAST_MODIFIED_ON.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[addOffset]"

            Partial Public Class PARAMETERS
                Public Const OFFSET_ID As String = "@OffsetId"
                Public Const TRANSACTION_ID1 As String = "@TransactionId1"
                Public Const TRANSACTION_ID2 As String = "@TransactionId2"
                Public Const QUANTITY As String = "@Quantity"
                Public Const OFFSET_DATE As String = "@OffsetDate"
                Public Const USER_NAME As String = "@UserName"
                ''' <summary>
                ''' APPLICATION_KEY appears under the add, update, import and most merge routines,
                ''' but not under any delete or get routine in this file, nor under MERGE_DEFAULT,
                ''' MERGE_JOB_BUDGET or MERGE_JOB_COST_CENTRE.
                ''' </summary>
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        Partial Public Class ADD_RETENTION
            ''' <summary>
            ''' ADD_RETENTION is the creating counterpart to UPDATE_RETENTION: it carries CREATED_BY
            ''' and CREATED_ON where the update carries the LAST_MODIFIED pair.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[addRetention]"

            Partial Public Class PARAMETERS
                Public Const RETENTION_ID As String = "@RetentionId"
                Public Const JOB_ID As String = "@JobId"
                Public Const CUSTOMER_ID As String = "@CustomerId"
                Public Const AMOUNT As String = "@Amount"
                Public Const TAX_CODE_ID As String = "@TaxCodeId"
                Public Const DUE_ON As String = "@DueOn"
                ''' <summary>
                ''' The created pair here is by-then-on; the order in which constants are declared
                ''' has no effect on their values.
                ''' </summary>
                Public Const CREATED_BY As String = "@CreatedBy"
                Public Const CREATED_ON As String = "@CreatedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        Partial Public Class UPDATE_RETENTION
            ''' <summary>
            ''' UPDATE_RETENTION takes only the retention key, a sales invoice key and audit fields,
            ''' so none of the amount, tax or due-date parameters of ADD_RETENTION are named for it.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[updateRetention]"

            Partial Public Class PARAMETERS
                Public Const RETENTION_ID As String = "@RetentionId"
                Public Const SALES_INVOICE_ID As String = "@SalesInvoiceId"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        Partial Public Class DELETE_COST_CATEGORY
            ''' <summary>
            ''' Every DELETE_ class in this file, from here through DELETE_TIME_SHEET_LINE, declares
            ''' exactly one parameter, the key of the row kind in its name, and none declares an
            ''' application key or audit field.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[deleteCostCategory]"

            Partial Public Class PARAMETERS
                Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
            End Class

        End Class

        Partial Public Class DELETE_COST_CENTRE
            Public Const ROUTINE_NAME As String = "[jc].[deleteCostCentre]"

            Partial Public Class PARAMETERS
                Public Const COST_CENTRE_ID As String = "@CostCentreId"
            End Class

        End Class

        Partial Public Class DELETE_JOB
            ''' <summary>
            ''' DELETE_JOB and DELETE_STAGE sit beside DELETE_JOB_STAGE and
            ''' DELETE_JOB_TEMPLATE_STAGE; the four are separate routines with separate key names,
            ''' so picking the class with the wrong prefix sends a key to a different routine.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[deleteJob]"

            Partial Public Class PARAMETERS
                Public Const JOB_ID As String = "@JobId"
            End Class

        End Class

        Partial Public Class DELETE_JOB_COST
            Public Const ROUTINE_NAME As String = "[jc].[deleteJobCost]"

            Partial Public Class PARAMETERS
                Public Const JOB_COST_ID As String = "@JobCostId"
            End Class

        End Class

        Partial Public Class DELETE_JOB_COST_CENTRE
            Public Const ROUTINE_NAME As String = "[jc].[deleteJobCostCentre]"

            Partial Public Class PARAMETERS
                Public Const JOB_COST_CENTRE_ID As String = "@JobCostCentreId"
            End Class

        End Class

        Partial Public Class DELETE_JOB_COST_LINE
            Public Const ROUTINE_NAME As String = "[jc].[deleteJobCostLine]"

            Partial Public Class PARAMETERS
                Public Const JOB_COST_LINE_ID As String = "@JobCostLineId"
            End Class

        End Class

        Partial Public Class DELETE_JOB_ESTIMATE
            Public Const ROUTINE_NAME As String = "[jc].[deleteJobEstimate]"

            Partial Public Class PARAMETERS
                Public Const JOB_ESTIMATE_ID As String = "@JobEstimateId"
            End Class

        End Class

        Partial Public Class DELETE_JOB_ESTIMATE_LINE
            Public Const ROUTINE_NAME As String = "[jc].[deleteJobEstimateLine]"

            Partial Public Class PARAMETERS
                Public Const JOB_ESTIMATE_LINE_ID As String = "@JobEstimateLineId"
            End Class

        End Class

        Partial Public Class DELETE_JOB_ESTIMATE_TEMPLATE
            Public Const ROUTINE_NAME As String = "[jc].[deleteJobEstimateTemplate]"

            Partial Public Class PARAMETERS
                Public Const JOB_ESTIMATE_TEMPLATE_ID As String = "@JobEstimateTemplateId"
            End Class

        End Class

        Partial Public Class DELETE_JOB_ESTIMATE_TEMPLATE_LINE
            Public Const ROUTINE_NAME As String = "[jc].[deleteJobEstimateTemplateLine]"

            Partial Public Class PARAMETERS
                Public Const JOB_ESTIMATE_TEMPLATE_LINE_ID As String = "@JobEstimateTemplateLineId"
            End Class

        End Class

        Partial Public Class DELETE_JOB_GROUP
            Public Const ROUTINE_NAME As String = "[jc].[deleteJobGroup]"

            Partial Public Class PARAMETERS
                Public Const JOB_GROUP_ID As String = "@JobGroupId"
            End Class

        End Class

        Partial Public Class DELETE_JOB_STAGE
            Public Const ROUTINE_NAME As String = "[jc].[deleteJobStage]"

            Partial Public Class PARAMETERS
                Public Const JOB_STAGE_ID As String = "@JobStageId"
            End Class

        End Class

        Partial Public Class DELETE_JOB_TEMPLATE
            Public Const ROUTINE_NAME As String = "[jc].[deleteJobTemplate]"

            Partial Public Class PARAMETERS
                Public Const JOB_TEMPLATE_ID As String = "@JobTemplateId"
            End Class

        End Class

        Partial Public Class DELETE_JOB_TEMPLATE_COST_CENTRE
            Public Const ROUTINE_NAME As String = "[jc].[deleteJobTemplateCostCentre]"

            Partial Public Class PARAMETERS
                Public Const JOB_TEMPLATE_COST_CENTRE_ID As String = "@JobTemplateCostCentreId"
            End Class

        End Class

        Partial Public Class DELETE_JOB_TEMPLATE_STAGE
            Public Const ROUTINE_NAME As String = "[jc].[deleteJobTemplateStage]"

            Partial Public Class PARAMETERS
                Public Const JOB_TEMPLATE_STAGE_ID As String = "@JobTemplateStageId"
            End Class

        End Class

        Partial Public Class DELETE_RETENTION_POLICY
            Public Const ROUTINE_NAME As String = "[jc].[deleteRetentionPolicy]"

            Partial Public Class PARAMETERS
                Public Const RETENTION_POLICY_ID As String = "@RetentionPolicyId"
            End Class

        End Class

        Partial Public Class DELETE_STAGE
            Public Const ROUTINE_NAME As String = "[jc].[deleteStage]"

            Partial Public Class PARAMETERS
                Public Const STAGE_ID As String = "@StageId"
            End Class

        End Class

        Partial Public Class DELETE_TIME_SHEET
            Public Const ROUTINE_NAME As String = "[jc].[deleteTimeSheet]"

            Partial Public Class PARAMETERS
                Public Const TIME_SHEET_ID As String = "@TimeSheetId"
            End Class

        End Class

        Partial Public Class DELETE_TIME_SHEET_LINE
            Public Const ROUTINE_NAME As String = "[jc].[deleteTimeSheetLine]"

            Partial Public Class PARAMETERS
                Public Const TIME_SHEET_LINE_ID As String = "@TimeSheetLineId"
            End Class

        End Class

        Partial Public Class GET_JOB
            Public Const ROUTINE_NAME As String = "[jc].[getJob]"

            Partial Public Class PARAMETERS
                Public Const JOB_ID As String = "@JobId"
            End Class

        End Class

        Partial Public Class GET_JOB_BUDGET
            Public Const ROUTINE_NAME As String = "[jc].[getJobBudget]"

            Partial Public Class PARAMETERS
                Public Const JOB_ID As String = "@JobId"
            End Class

        End Class

        Partial Public Class GET_JOB_CHANGE_LOG
            Public Const ROUTINE_NAME As String = "[jc].[getJobChangeLog]"

            Partial Public Class PARAMETERS
                Public Const PK_VALUE As String = "@PKValue"
            End Class

        End Class

        Partial Public Class GET_JOB_COST
            Public Const ROUTINE_NAME As String = "[jc].[getJobCost]"

            Partial Public Class PARAMETERS
                Public Const JOB_COST_ID As String = "@JobCostId"
            End Class

        End Class

        Partial Public Class GET_JOB_ENQUIRY
            Public Const ROUTINE_NAME As String = "[jc].[getJobEnquiry]"

            Partial Public Class PARAMETERS
                Public Const JOB_ID As String = "@JobId"
            End Class

        End Class

        Partial Public Class GET_JOB_ESTIMATE
            Public Const ROUTINE_NAME As String = "[jc].[getJobEstimate]"

            Partial Public Class PARAMETERS
                Public Const JOB_ESTIMATE_ID As String = "@JobEstimateId"
            End Class

        End Class

        Partial Public Class GET_JOB_ESTIMATE_TEMPLATE
            Public Const ROUTINE_NAME As String = "[jc].[getJobEstimateTemplate]"

            Partial Public Class PARAMETERS
                Public Const JOB_ESTIMATE_TEMPLATE_ID As String = "@JobEstimateTemplateId"
            End Class

        End Class

        Partial Public Class GET_JOB_FINANCIAL
            ''' <summary>
            ''' GET_JOB_FINANCIAL is the one get routine in this file that pairs the job key with a
            ''' single processing date rather than a start and end date.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[getJobFinancial]"

            Partial Public Class PARAMETERS
                Public Const JOB_ID As String = "@JobId"
                Public Const PROCESSING_DATE As String = "@ProcessingDate"
            End Class

        End Class

        Partial Public Class GET_JOB_INFO
            Public Const ROUTINE_NAME As String = "[jc].[getJobInfo]"

            Partial Public Class PARAMETERS
                ''' <summary>
                ''' GET_JOB_INFO declares no job key; its one parameter is a last-retrieval date.
                ''' </summary>
                Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
            End Class

        End Class

        Partial Public Class GET_JOB_TEMPLATE
            Public Const ROUTINE_NAME As String = "[jc].[getJobTemplate]"

            Partial Public Class PARAMETERS
                Public Const JOB_TEMPLATE_ID As String = "@JobTemplateId"
            End Class

        End Class

        Partial Public Class GET_JOB_COST_TRANSACTIONS
            Public Const ROUTINE_NAME As String = "[jc].[getJobCostTransactions]"

            Partial Public Class PARAMETERS
                Public Const JOB_ID As String = "@JobId"
                Public Const START_DATE As String = "@StartDate"
                ''' <summary>
                ''' Whether the end date is inclusive or exclusive is decided by the routine, not by
                ''' these names.
                ''' </summary>
                Public Const END_DATE As String = "@EndDate"
            End Class

        End Class

        Partial Public Class GET_JOB_INCOME_TRANSACTIONS
            Public Const ROUTINE_NAME As String = "[jc].[getJobIncomeTransactions]"

            Partial Public Class PARAMETERS
                Public Const JOB_ID As String = "@JobId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class

        End Class

        Partial Public Class GET_TIME_SHEET
            Public Const ROUTINE_NAME As String = "[jc].[getTimeSheet]"

            Partial Public Class PARAMETERS
                Public Const TIME_SHEET_ID As String = "@TimeSheetId"
            End Class

        End Class

        Partial Public Class GET_TRANSACTION_HISTORY
            Public Const ROUTINE_NAME As String = "[jc].[getTransactionHistory]"

            Partial Public Class PARAMETERS
                Public Const JOB_ID As String = "@JobId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class

        End Class

        Partial Public Class IMPORT_JOB
            ''' <summary>
            ''' IMPORT_JOB shares most of its names with MERGE_JOB below but not all: it adds NOTES,
            ''' STAGE_ID, COST_CENTRE_ID and CREATED_BY, and lacks JOB_TEMPLATE_ID,
            ''' JOB_INVOICING_METHOD_ID, RETENTION_POLICY_ID, CEILING and the LAST_MODIFIED pair, so
            ''' code that fills both from one record cannot reuse one parameter list.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[importJob]"

            Partial Public Class PARAMETERS
                Public Const JOB_ID As String = "@JobId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const EXTENDED_DESCRIPTION As String = "@ExtendedDescription"
                Public Const REMARKS As String = "@Remarks"
                Public Const NOTES As String = "@Notes"
                Public Const SORT_CODE_ID As String = "@SortCodeId"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const JOB_GROUP_ID As String = "@JobGroupId"
                Public Const DOCUMENT_FOLDER As String = "@DocumentFolder"
                Public Const CUSTOMER_ID As String = "@CustomerId"
                Public Const CUSTOMER_ORDER_NUMBER As String = "@CustomerOrderNumber"
                Public Const PRIORITY_ID As String = "@PriorityId"
                Public Const STATUS_ID As String = "@StatusId"
                Public Const JOB_POST_BY_METHOD_ID As String = "@JobPostByMethodId"
                Public Const PROJECT_ID As String = "@ProjectId"
                ''' <summary>
                ''' STAGE_ID and COST_CENTRE_ID are job-level inputs here, while in MERGE_JOB they
                ''' do not appear and are named instead by the cost and estimate line routines.
                ''' </summary>
                Public Const STAGE_ID As String = "@StageId"
                Public Const COST_CENTRE_ID As String = "@CostCentreId"
                Public Const ADVANCED_JOB As String = "@AdvancedJob"
                Public Const DAYS_QUOTE_APPLIES_FOR As String = "@DaysQuoteAppliesFor"
                Public Const START_DATE As String = "@StartDate"
                Public Const TARGET_COMPLETION_DATE As String = "@TargetCompletionDate"
                Public Const ACTUAL_COMPLETION_DATE As String = "@ActualCompletionDate"
                Public Const TAX_CODE_ID As String = "@TaxCodeId"
                Public Const LABOUR_MARK_UP As String = "@LabourMarkUp"
                Public Const MATERIAL_MARK_UP As String = "@MaterialMarkUp"
                Public Const PURCHASE_MARK_UP As String = "@PurchaseMarkUp"
                Public Const SUB_CONTRACT_MARK_UP As String = "@SubContractMarkUp"
                Public Const EQUIPMENT_MARK_UP As String = "@EquipmentMarkUp"
                Public Const CONTRACT_VALUE As String = "@ContractValue"
                Public Const STOP_ORDERS As String = "@StopOrders"
                Public Const STOP_ESTIMATES As String = "@StopEstimates"
                Public Const STOP_INVOICES As String = "@StopInvoices"
                Public Const STOP_COSTS As String = "@StopCosts"
                Public Const HOLD_REASON As String = "@HoldReason"
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                ''' <summary>
                ''' IMPORT_JOB carries CREATED_BY without a matching CREATED_ON, unlike
                ''' ADD_RETENTION, which declares both.
                ''' </summary>
                Public Const CREATED_BY As String = "@CreatedBy"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        Partial Public Class JOB_MASS_UPDATE_WIZARD
            ''' <summary>
            ''' This routine name is capitalised "JobMassUpdateWizard" where most routines here
            ''' start lower case; SQL Server matches object names by the database collation, so
            ''' under a case-sensitive collation the case of this string matters.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[JobMassUpdateWizard]"

            Partial Public Class PARAMETERS
                Public Const JOB_GROUP_ID As String = "@JobGroupId"
                Public Const SORT_CODE_ID As String = "@SortCodeId"
                Public Const JOB_PRIORITY_ID As String = "@JobPriorityId"
                Public Const JOB_STATUS_ID As String = "@JobStatusId"
                Public Const TAX_CODE_ID As String = "@TaxCodeId"
                Public Const PROJECT_ID As String = "@ProjectId"
                ''' <summary>
                ''' No job key is declared for this routine; its seven parameters are all attribute
                ''' keys.
                ''' </summary>
                Public Const CUSTOMER_ID As String = "@CustomerId"
            End Class

        End Class

        Partial Public Class LOCK_JOB_PROCESSING
            Public Const ROUTINE_NAME As String = "[jc].[lockJobProcessing]"

            Partial Public Class PARAMETERS
                Public Const JOBS As String = "@Jobs"
            End Class

        End Class

        Partial Public Class MERGE_COST_CATEGORY
            ''' <summary>
            ''' MERGE_COST_CATEGORY declares the LAST_MODIFIED pair as on-then-by, the reverse of
            ''' the other merge routines; only the strings matter, not this order.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[mergeCostCategory]"

            Partial Public Class PARAMETERS
                Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const COST_CATEGORY_BASE_TYPE_ID As String = "@CostCategoryBaseTypeId"
                Public Const ENFORCE_MARKUP As String = "@EnforceMarkUp"
                Public Const MARKUP As String = "@Markup"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        Partial Public Class MERGE_COST_CENTRE
            ''' <summary>
            ''' MERGE_COST_CENTRE names four account keys for one cost centre: sales, purchases,
            ''' closing WIP and balance sheet WIP.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[mergeCostCentre]"

            Partial Public Class PARAMETERS
                Public Const COST_CENTRE_ID As String = "@CostCentreId"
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
            End Class

        End Class

        Partial Public Class MERGE_DEFAULT
            ''' <summary>
            ''' MERGE_DEFAULT is a key and value pair with no audit or application-key parameter.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[mergeDefault]"

            Partial Public Class PARAMETERS
                ''' <summary>
                ''' OPTION_KEY and OPTION_VALUE are the whole parameter list, so any option key
                ''' value passes through the same two names.
                ''' </summary>
                Public Const OPTION_KEY As String = "@OptionKey"
                Public Const OPTION_VALUE As String = "@OptionValue"
            End Class

        End Class

        Partial Public Class MERGE_JOB
            ''' <summary>
            ''' MERGE_JOB has the longest parameter list for a job in this file, forty names, and
            ''' ends with the same LAST_MODIFIED_BY, LAST_MODIFIED_ON and APPLICATION_KEY trio as
            ''' the cost and estimate merges.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[mergeJob]"

            Partial Public Class PARAMETERS
                Public Const JOB_ID As String = "@JobId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const EXTENDED_DESCRIPTION As String = "@ExtendedDescription"
                Public Const REMARKS As String = "@Remarks"
                ''' <summary>
                ''' JOB_TEMPLATE_ID is declared here but not under IMPORT_JOB, so a template key can
                ''' be named only through this merge among the two job-writing routines.
                ''' </summary>
                Public Const JOB_TEMPLATE_ID As String = "@JobTemplateId"
                Public Const SORT_CODE_ID As String = "@SortCodeId"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const JOB_GROUP_ID As String = "@JobGroupId"
                Public Const DOCUMENT_FOLDER As String = "@DocumentFolder"
                Public Const CUSTOMER_ID As String = "@CustomerId"
                Public Const CUSTOMER_ORDER_NUMBER As String = "@CustomerOrderNumber"
                Public Const PRIORITY_ID As String = "@PriorityId"
                Public Const STATUS_ID As String = "@StatusId"
                Public Const JOB_POST_BY_METHOD_ID As String = "@JobPostByMethodId"
                Public Const PROJECT_ID As String = "@ProjectId"
                Public Const ADVANCED_JOB As String = "@AdvancedJob"
                Public Const DAYS_QUOTE_APPLIES_FOR As String = "@DaysQuoteAppliesFor"
                Public Const START_DATE As String = "@StartDate"
                Public Const TARGET_COMPLETION_DATE As String = "@TargetCompletionDate"
                Public Const ACTUAL_COMPLETION_DATE As String = "@ActualCompletionDate"
                Public Const TAX_CODE_ID As String = "@TaxCodeId"
                Public Const LABOUR_MARK_UP As String = "@LabourMarkUp"
                Public Const MATERIAL_MARK_UP As String = "@MaterialMarkUp"
                Public Const PURCHASE_MARK_UP As String = "@PurchaseMarkUp"
                Public Const SUB_CONTRACT_MARK_UP As String = "@SubContractMarkUp"
                Public Const EQUIPMENT_MARK_UP As String = "@EquipmentMarkUp"
                Public Const CONTRACT_VALUE As String = "@ContractValue"
                Public Const STOP_ORDERS As String = "@StopOrders"
                Public Const STOP_ESTIMATES As String = "@StopEstimates"
                Public Const STOP_INVOICES As String = "@StopInvoices"
                Public Const STOP_COSTS As String = "@StopCosts"
                Public Const HOLD_REASON As String = "@HoldReason"
                ''' <summary>
                ''' The invoicing method, retention policy and ceiling names are declared only for
                ''' this routine in this file.
                ''' </summary>
                Public Const JOB_INVOICING_METHOD_ID As String = "@JobInvoicingMethodId"
                Public Const RETENTION_POLICY_ID As String = "@RetentionPolicyId"
                Public Const CEILING As String = "@Ceiling"
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                ''' <summary>
                ''' The modified-by constant comes before modified-on here, matching
                ''' MERGE_COST_CENTRE, MERGE_JOB_COST and MERGE_JOB_ESTIMATE.
                ''' </summary>
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        Partial Public Class MERGE_JOB_BUDGET
            ''' <summary>
            ''' This routine name starts with a capital M, "[jc].[MergeJobBudget]", unlike
            ''' "[jc].[mergeJob]" and the other merges; under a case-sensitive collation the exact
            ''' case would have to match the database object.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[MergeJobBudget]"

            Partial Public Class PARAMETERS
                ''' <summary>
                ''' MERGE_JOB_BUDGET ties one budget row to a job, a job cost centre and a job stage
                ''' with cost and revenue figures, and declares no audit or application-key
                ''' parameter.
                ''' </summary>
                Public Const JOB_BUDGET_ID As String = "@JobBudgetId"
                Public Const JOB_ID As String = "@JobId"
                Public Const JOB_COST_CENTRE_ID As String = "@JobCostCentreId"
                Public Const JOB_STAGE_ID As String = "@JobStageId"
                Public Const COST As String = "@Cost"
                Public Const REVENUE As String = "@Revenue"
            End Class

        End Class

        Partial Public Class MERGE_JOB_COST
            ''' <summary>
            ''' MERGE_JOB_COST and MERGE_JOB_ESTIMATE share their header names except for these: the
            ''' cost side adds PROJECT_ID, BATCH_NO and SEQUENCE_NO, and the estimate side adds
            ''' JOB_ESTIMATE_STATUS_ID.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[mergeJobCost]"

            Partial Public Class PARAMETERS
                Public Const JOB_COST_ID As String = "@JobCostId"
                Public Const JOB_COST_NUMBER As String = "@JobCostNumber"
                Public Const JOB_ID As String = "@JobId"
                Public Const REFERENCE As String = "@Reference"
                Public Const TRANSACTION_DATE As String = "@TransactionDate"
                Public Const USER_ID As String = "@UserId"
                Public Const IS_POSTED As String = "@IsPosted"
                ''' <summary>
                ''' TOTAL_COST, TOTAL_CHARGE and FOREIGN_TOTAL are header totals; the matching
                ''' per-line figures are named under MERGE_JOB_COST_LINE.
                ''' </summary>
                Public Const TOTAL_COST As String = "@TotalCost"
                Public Const TOTAL_CHARGE As String = "@TotalCharge"
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
                Public Const PROJECT_ID As String = "@ProjectId"
                Public Const NOTES As String = "@Notes"
                Public Const BATCH_NO As String = "@BatchNo"
                Public Const SEQUENCE_NO As String = "@SequenceNo"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        Partial Public Class MERGE_JOB_COST_CENTRE
            ''' <summary>
            ''' MERGE_JOB_COST_CENTRE links a cost centre to a job and carries a blocked flag; its
            ''' four names include no audit fields.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[mergeJobCostCentre]"

            Partial Public Class PARAMETERS
                Public Const JOB_COST_CENTRE_ID As String = "@JobCostCentreId"
                Public Const COST_CENTRE_ID As String = "@CostCentreId"
                Public Const JOB_ID As String = "@JobId"
                Public Const BLOCKED As String = "@Blocked"
            End Class

        End Class

        Partial Public Class MERGE_JOB_COST_LINE
            ''' <summary>
            ''' MERGE_JOB_COST_LINE declares one more name than MERGE_JOB_ESTIMATE_LINE, PROJECT_ID,
            ''' and otherwise the two lists hold the same strings in the same order apart from their
            ''' own line key and header key.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[mergeJobCostLine]"

            Partial Public Class PARAMETERS
                Public Const JOB_COST_LINE_ID As String = "@JobCostLineId"
                ''' <summary>
                ''' JOB_COST_ID links the line to its header; its string matches
                ''' MERGE_JOB_COST.PARAMETERS.JOB_COST_ID.
                ''' </summary>
                Public Const JOB_COST_ID As String = "@JobCostId"
                Public Const JOB_LINE_TYPE_ID As String = "@JobLineTypeId"
                Public Const ACCOUNT_ID As String = "@AccountId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const ASSEMBLY_ID As String = "@AssemblyId"
                Public Const SUPPLIER_ID As String = "@SupplierId"
                Public Const STAFF_ID As String = "@StaffId"
                Public Const LINE_NO As String = "@LineNo"
                Public Const TRANSACTION_NUMBER As String = "@TransactionNumber"
                Public Const REFERENCE As String = "@Reference"
                Public Const GROUP_REFERENCE As String = "@GroupReference"
                Public Const DESCRIPTION As String = "@Description"
                Public Const LOCATION_ID As String = "@LocationId"
                ''' <summary>
                ''' PROJECT_ID appears at line level here and at header level in MERGE_JOB_COST, so
                ''' a project key can be named twice for one cost.
                ''' </summary>
                Public Const PROJECT_ID As String = "@ProjectId"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                ''' <summary>
                ''' The unit-of-measure key and factor are two separate names, so a caller can set
                ''' one without the other.
                ''' </summary>
                Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
                Public Const LABOUR_RATE_ID As String = "@LabourRateId"
                Public Const LABOUR_TYPE_ID As String = "@LabourTypeId"
                Public Const QUANTITY As String = "@Quantity"
                ''' <summary>
                ''' The line declares unit and total figures side by side, UNIT_COST and COST,
                ''' UNIT_CHARGE and CHARGE; whether totals are checked against quantity times unit
                ''' is up to the routine, not these names.
                ''' </summary>
                Public Const UNIT_COST As String = "@UnitCost"
                Public Const UNIT_CHARGE As String = "@UnitCharge"
                Public Const CHARGE As String = "@Charge"
                Public Const COST As String = "@Cost"
                Public Const TAX As String = "@Tax"
                Public Const TAX_CODE_ID As String = "@TaxCodeId"
                Public Const CURRENCY_ID As String = "@CurrencyId"
                ''' <summary>
                ''' The foreign-currency names mirror the local ones, FOREIGN_UNIT_COST,
                ''' FOREIGN_COST and FOREIGN_TAX, beside CURRENCY_ID and EXCHANGE_RATE.
                ''' </summary>
                Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
                Public Const FOREIGN_COST As String = "@ForeignCost"
                Public Const FOREIGN_TAX As String = "@ForeignTax"
                Public Const EXCHANGE_RATE As String = "@ExchangeRate"
                ''' <summary>
                ''' EXCHANGE_RATE_IS_FIXED is a separate name from EXCHANGE_RATE, so the fixed flag
                ''' and the rate travel as two parameters.
                ''' </summary>
                Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                Public Const COST_CENTRE_ID As String = "@CostCentreId"
                Public Const STAGE_ID As String = "@StageId"
                Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
                Public Const NOTES As String = "@Notes"
                ''' <summary>
                ''' This line merge ends with APPLICATION_KEY but declares no LAST_MODIFIED pair,
                ''' unlike its header routine MERGE_JOB_COST.
                ''' </summary>
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        Partial Public Class MERGE_JOB_ESTIMATE
            ''' <summary>
            ''' MERGE_JOB_ESTIMATE follows the MERGE_JOB_COST header layout, with
            ''' JOB_ESTIMATE_NUMBER in place of JOB_COST_NUMBER.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[jc].[mergeJobEstimate]"

            Partial Public Class PARAMETERS
                Public Const JOB_ESTIMATE_ID As String = "@JobEstimateId"
                Public Const JOB_ESTIMATE_NUMBER As String = "@JobEstimateNumber"
                Public Const JOB_ID As String = "@JobId"
                Public Const REFERENCE As String = "@Reference"
                Public Const TRANSACTION_DATE As String = "@TransactionDate"
                Public Const USER_ID As String = "@UserId"
                Public Const IS_POSTED As String = "@IsPosted"
                Public Const TOTAL_COST As String = "@TotalCost"
                Public Const TOTAL_CHARGE As String = "@TotalCharge"
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
                ''' <summary>
                ''' JOB_ESTIMATE_STATUS_ID is the one header name here that MERGE_JOB_COST does not
                ''' have.
                ''' </summary>
                Public Const JOB_ESTIMATE_STATUS_ID As String = "@JobEstimateStatusId"
                Public Const NOTES As String = "@Notes"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        Partial Public Class MERGE_JOB_ESTIMATE_LINE
            Public Const ROUTINE_NAME As String = "[jc].[mergeJobEstimateLine]"

            Partial Public Class PARAMETERS
                Public Const JOB_ESTIMATE_LINE_ID As String = "@JobEstimateLineId"
                ''' <summary>
                ''' JOB_ESTIMATE_ID links the line to its estimate header and shares its string with
                ''' MERGE_JOB_ESTIMATE, GET_JOB_ESTIMATE and DELETE_JOB_ESTIMATE.
                ''' </summary>
                Public Const JOB_ESTIMATE_ID As String = "@JobEstimateId"
                Public Const JOB_LINE_TYPE_ID As String = "@JobLineTypeId"
                Public Const ACCOUNT_ID As String = "@AccountId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const ASSEMBLY_ID As String = "@AssemblyId"
                Public Const SUPPLIER_ID As String = "@SupplierId"
                Public Const STAFF_ID As String = "@StaffId"
                Public Const LINE_NO As String = "@LineNo"
                Public Const TRANSACTION_NUMBER As String = "@TransactionNumber"
                Public Const REFERENCE As String = "@Reference"
                Public Const GROUP_REFERENCE As String = "@GroupReference"
                Public Const DESCRIPTION As String = "@Description"
                Public Const LOCATION_ID As String = "@LocationId"
                ''' <summary>
                ''' No project parameter sits between LOCATION_ID and UNIT_OF_MEASURE_ID here, which
                ''' is where MERGE_JOB_COST_LINE declares PROJECT_ID.
                ''' </summary>
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
                Public Const LABOUR_RATE_ID As String = "@LabourRateId"
                Public Const LABOUR_TYPE_ID As String = "@LabourTypeId"
                Public Const QUANTITY As String = "@Quantity"
                Public Const UNIT_COST As String = "@UnitCost"
                Public Const UNIT_CHARGE As String = "@UnitCharge"
                Public Const CHARGE As String = "@Charge"
                Public Const COST As String = "@Cost"
                Public Const TAX As String = "@Tax"
                Public Const TAX_CODE_ID As String = "@TaxCodeId"
                Public Const CURRENCY_ID As String = "@CurrencyId"
                Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
                Public Const FOREIGN_COST As String = "@ForeignCost"
                Public Const FOREIGN_TAX As String = "@ForeignTax"
                Public Const EXCHANGE_RATE As String = "@ExchangeRate"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                Public Const COST_CENTRE_ID As String = "@CostCentreId"
                Public Const STAGE_ID As String = "@StageId"
                Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
                Public Const NOTES As String = "@Notes"
                ''' <summary>
                ''' As with the cost line, this merge ends with APPLICATION_KEY and declares no
                ''' audit pair.
                ''' </summary>
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

    End Class

End Class
End Namespace
