' Holds string constants that name database views and their columns for job, pre-invoice and
' timesheet data, nested under JC.VIEWS so that a caller writes
' JC.VIEWS.TIMESHEET_LINE_EXPANDED.FIELDS.STAFF_ID instead of the literal "StaffId". Each view
' class pairs a VIEW_NAME, already schema-qualified and bracket-quoted, with a nested FIELDS class
' of bare column names. No code runs here and no state is kept; the values are fixed at compile
' time. Because JC, VIEWS and JOB_EXPORT are declared Partial, other declarations of those classes
' can add members to the same nesting, so every member name must stay unique across all of them.
Namespace Core.Data.Constants
Partial Public Class JC

    Partial Public Class VIEWS

        Partial Public Class JOB_EXPORT

            ''' <summary>
            ''' Column names for job export data. Every value here is the constant name rewritten in
            ''' PascalCase, e.g. SORT_CODE_DESCRIPTION holds "SortCodeDescription". Related items
            ''' mostly come as an Id column followed by code and description or name columns, such
            ''' as CUSTOMER_ID, CUSTOMER_CODE, CUSTOMER_NAME.
            ''' </summary>
            Public Class FIELDS
                ''' <summary>
                ''' Const values are copied into the compiled code of every caller, so a changed
                ''' value here reaches another assembly only after that assembly is rebuilt.
                ''' </summary>
                Public Const JOB_ID As String = "JobId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                Public Const REMARKS As String = "Remarks"
                Public Const NOTES As String = "Notes"
                Public Const JOB_TEMPLATE_ID As String = "JobTemplateId"
                Public Const JOB_TEMPLATE_CODE As String = "JobTemplateCode"
                Public Const JOB_TEMPLATE_DESCRIPTION As String = "JobTemplateDescription"
                Public Const SORT_CODE_ID As String = "SortCodeId"
                Public Const SORT_CODE As String = "SortCode"
                Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const JOB_GROUP_ID As String = "JobGroupId"
                Public Const JOB_GROUP_CODE As String = "JobGroupCode"
                Public Const JOB_GROUP_DESCRIPTION As String = "JobGroupDescription"
                Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const CUSTOMER_CODE As String = "CustomerCode"
                Public Const CUSTOMER_NAME As String = "CustomerName"
                Public Const CUSTOMER_ORDER_NUMBER As String = "CustomerOrderNumber"
                Public Const PRIORITY_ID As String = "PriorityId"
                Public Const PRIORITY_CODE As String = "PriorityCode"
                Public Const PRIORTY_DESCRIPTION As String = "PriortyDescription"
                Public Const STATUS_ID As String = "StatusId"
                Public Const STATUS_CODE As String = "StatusCode"
                Public Const STATUS_DESCRIPTION As String = "StatusDescription"
                Public Const JOB_POST_BY_METHOD_ID As String = "JobPostByMethodId"
                Public Const JOB_POST_BY_METHOD As String = "JobPostByMethod"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const PROJECT_CODE As String = "ProjectCode"
                Public Const PROJECT_NAME As String = "ProjectName"
                ''' <summary>
                ''' Visual Basic keywords are not case-sensitive, so this lowercase const, and the
                ''' lowercase "as" used in the classes below, declare exactly the same kind of
                ''' member as the other lines.
                ''' </summary>
                Public const PROJECT_DESCRIPTION As String = "ProjectDescription"
                Public Const ADVANCED_JOB As String = "AdvancedJob"
                Public Const DAYS_QUOTE_APPLIES_FOR As String = "DaysQuoteAppliesFor"
                Public Const START_DATE As String = "StartDate"
                Public Const TARGET_COMPLETION_DATE As String = "TargetCompletionDate"
                Public Const ACTUAL_COMPLETION_DATE As String = "ActualCompletionDate"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const TAX_CODE As String = "TaxCode"
                Public Const LABOUR_MARK_UP As String = "LabourMarkUp"
                Public Const MATERIAL_MARK_UP As String = "MaterialMarkUp"
                Public Const PURCHASE_MARK_UP As String = "PurchaseMarkUp"
                Public Const SUB_CONTRACT_MARK_UP As String = "SubContractMarkUp"
                Public Const EQUIPMENT_MARK_UP As String = "EquipmentMarkUp"
                Public Const CONTRACT_VALUE As String = "ContractValue"
                Public Const JOB_INVOICING_METHOD_ID As String = "JobInvoicingMethodId"
                Public Const JOB_INVOICING_METHOD As String = "JobInvoicingMethod"
                Public Const RETENTION_POLICY_CODE As String = "RetentionPolicyCode"
                Public const RETENTION_POLICY_DESCRIPTION As String = "RetentionPolicyDescription"
                Public Const RETENTION_POLICY_ID As String = "RetentionPolicyId"
                Public Const CEILING As String = "Ceiling"
                Public Const STOP_ORDERS As String = "StopOrders"
                Public Const STOP_ESTIMATES As String = "StopEstimates"
                Public Const STOP_INVOICES As String = "StopInvoices"
                Public Const STOP_COSTS As String = "StopCosts"
                Public Const HOLD_REASON As String = "HoldReason"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const ANALYSIS_CODE As String = "AnalysisCode"
                Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const SALES_REPRESENTATIVE As String = "SalesRepresentative"
                Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
                ''' <summary>
                ''' CREATED_BY through LAST_MODIFIED_ON repeat with identical values in
                ''' PRE_INVOICE_EXPANDED.FIELDS. The nesting keeps the identical names from
                ''' clashing, so each must be reached through its own view class, e.g.
                ''' JC.VIEWS.JOB_EXPORT.FIELDS.CREATED_ON.
                ''' </summary>
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
            End Class
        End Class

        ''' <summary>
        ''' Names the expanded pre-invoice view. Unlike JC, VIEWS and JOB_EXPORT, this class is not
        ''' Partial, so all of its members must live in this one declaration.
        ''' </summary>
        Public Class PRE_INVOICE_EXPANDED

            ''' <summary>
            ''' Schema-qualified and wrapped in square-bracket identifier quoting, so the value can
            ''' go into SQL text as it stands: "SELECT * FROM " &amp; VIEW_NAME gives SELECT * FROM
            ''' [jc].[PreInvoiceExpanded]. The column names in FIELDS carry no brackets.
            ''' </summary>
            Public Const VIEW_NAME As String = "[jc].[PreInvoiceExpanded]"

            ''' <summary>
            ''' Column names of the pre-invoice view. They run from the record's own keys and
            ''' amounts, through customer address parts, to code and description columns for
            ''' project, sales representative, currency and analysis code.
            ''' </summary>
            Public Class FIELDS
                Public Const PRE_INVOICE_ID as String = "PreInvoiceId"
                Public Const PRE_INVOICE_NUMBER as String = "PreInvoiceNumber"
                Public Const REFERENCE as String = "Reference"
                Public Const TRANSACTION_DATE as String = "TransactionDate"
                Public Const JOB_ID as String = "JobId"
                Public Const CUSTOMER_ID as String = "CustomerId"
                Public Const USER_ID as String = "UserId"
                Public Const IS_POSTED as String = "IsPosted"
                Public Const TOTAL as String = "Total"
                Public Const ANALYSIS_CODE_ID as String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID as String = "SalesRepresentativeId"
                Public Const DELIVERY_ADDRESS_ID as String = "DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS as String = "DeliveryInstructions"
                Public Const NOTES as String = "Notes"
                Public Const CUSTOMER_NAME as String = "CustomerName"
                Public Const STREET as String = "Street"
                Public Const SUBURB as String = "Suburb"
                Public Const STATE as String = "State"
                Public Const POST_CODE as String = "PostCode"
                Public Const COUNTRY as String = "Country"
                Public Const TAX_NUMBER as String = "TaxNumber"
                Public Const BATCH_NO as String = "BatchNo"
                Public Const SEQUENCE_NO as String = "SequenceNo"
                Public Const AUDIT_NO as String = "AuditNo"
                Public Const CREATED_BY as String = "CreatedBy"
                Public Const CREATED_ON as String = "CreatedOn"
                Public Const LAST_MODIFIED_BY as String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON as String = "LastModifiedOn"
                Public Const RECORD_STAMP as String = "RecordStamp"
                ''' <summary>
                ''' CURRENCY_ID through FOREIGN_TOTAL name the currency columns that sit beside
                ''' TOTAL. No conversion between TOTAL and FOREIGN_TOTAL happens here; the constants
                ''' only name the columns.
                ''' </summary>
                Public Const CURRENCY_ID as String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED as String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE as String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE as String = "SystemExchangeRate"
                Public Const FOREIGN_TOTAL as String = "ForeignTotal"
                Public Const CUSTOM_FIELDS as String = "CustomFields"
                Public Const AGING_DATE as String = "AgingDate"
                Public Const PROJECT_ID as String = "ProjectId"
                Public Const PROJECT_CODE as String = "ProjectCode"
                Public Const PROJECT_NAME as String = "ProjectName"
                Public Const PROJECT_DESCRIPTION as String = "ProjectDescription"
                Public Const SALES_REPRESENTATIVE_CODE as String = "SalesRepresentativeCode"
                Public Const SALES_REPRESENTATIVE_NAME as String = "SalesRepresentativeName"
                Public Const CUSTOMER_CODE as String = "CustomerCode"
                ''' <summary>
                ''' CUSTOMER_NAME ("CustomerName") and CURRENT_CUSTOMER_NAME ("CurrentCustomerName")
                ''' are two different columns. Using one constant in place of the other reads a
                ''' different column.
                ''' </summary>
                Public Const CURRENT_CUSTOMER_NAME as String = "CurrentCustomerName"
                Public Const CURRENCY_CODE as String = "CurrencyCode"
                Public Const CURRENCY_DESCRIPTION as String = "CurrencyDescription"
                ''' <summary>
                ''' Holds "AnalysisCodeCode" word for word. In JOB_EXPORT.FIELDS the matching code
                ''' column is ANALYSIS_CODE with the value "AnalysisCode", so the same kind of data
                ''' has a different column name in each view.
                ''' </summary>
                Public Const ANALYSIS_CODE_CODE as String = "AnalysisCodeCode"
                Public Const ANALYSIS_CODE_DESCRIPTION as String = "AnalysisCodeDescription"
            End Class
       End Class

        ''' <summary>
        ''' Names the line-level pre-invoice view. Its FIELDS include PRE_INVOICE_ID with the same
        ''' value, "PreInvoiceId", as the constant of that name in PRE_INVOICE_EXPANDED.FIELDS.
        ''' </summary>
        Public Class PRE_INVOICE_LINE_EXPANDED

            ''' <summary>
            ''' Uses the same bracketed, schema-qualified form as the header view's VIEW_NAME, in
            ''' the same [jc] schema.
            ''' </summary>
            Public Const VIEW_NAME As String = "[jc].[PreInvoiceLineExpanded]"

            Public Class FIELDS
                Public Const PRE_INVOICE_LINE_ID as String = "PreInvoiceLineId"
                Public Const PRE_INVOICE_ID as String = "PreInvoiceId"
                Public Const LINE_NO as String = "LineNo"
                Public Const DESCRIPTION as String = "Description"
                Public Const ANALYSIS_CODE_ID as String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID as String = "SalesRepresentativeId"
                Public Const STAGE_ID as String = "StageId"
                Public Const COST_CENTRE_ID as String = "CostCentreId"
                Public Const COST as String = "Cost"
                Public Const CHARGE as String = "Charge"
                Public Const TAX_CODE_ID as String = "TaxCodeId"
                Public Const TAX as String = "Tax"
                Public Const NOTES as String = "Notes"
                Public Const TOTAL as String = "Total"
                Public Const RECORD_STAMP as String = "RecordStamp"
                ''' <summary>
                ''' FOREIGN_CHARGE, FOREIGN_COST, FOREIGN_TAX and FOREIGN_TOTAL each have a base
                ''' counterpart above: CHARGE, COST, TAX and TOTAL. Both sets are only named here,
                ''' and nothing in this class derives one from the other.
                ''' </summary>
                Public Const FOREIGN_CHARGE as String = "ForeignCharge"
                Public Const FOREIGN_COST as String = "ForeignCost"
                Public Const FOREIGN_TAX as String = "ForeignTax"
                Public Const FOREIGN_TOTAL as String = "ForeignTotal"
                Public Const CUSTOM_FIELDS as String = "CustomFields"
                Public Const PROJECT_ID as String = "ProjectId"
                Public Const PROJECT_CODE as String = "ProjectCode"
                Public Const PROJECT_DESCRIPTION as String = "ProjectDescription"
                Public Const TAX_CODE_CODE as String = "TaxCodeCode"
                Public Const TAX_CODE_DESCRIPTION as String = "TaxCodeDescription"
                Public Const COST_CENTRE_CODE as String = "CostCentreCode"
                Public Const COST_CENTRE_DESCRIPTION as String = "CostCentreDescription"
                Public Const STAGE_CODE as String = "StageCode"
                Public Const STAGE_DESCRIPTION as String = "StageDescription"
                ''' <summary>
                ''' Here the code column is "SalesRepresentativeCode", while JOB_EXPORT.FIELDS uses
                ''' SALES_REPRESENTATIVE ("SalesRepresentative") for its own column. Constants
                ''' therefore cannot be swapped between view classes just because their names look
                ''' alike.
                ''' </summary>
                Public Const SALES_REPRESENTATIVE_CODE as String = "SalesRepresentativeCode"
                Public Const SALES_REPRESENTATIVE_NAME as String = "SalesRepresentativeName"
                Public Const ANALYSIS_CODE_CODE as String = "AnalysisCodeCode"
                Public Const ANALYSIS_CODE_DESCRIPTION as String = "AnalysisCodeDescription"
            End Class
        End Class

        ''' <summary>
        ''' Names the expanded timesheet line view. Most related items follow an Id, Code,
        ''' Description pattern: job, project, labour type, labour rate, stage, cost centre and cost
        ''' category. Staff uses code and name, and service request uses number and description.
        ''' </summary>
        Public Class TIMESHEET_LINE_EXPANDED

            ''' <summary>
            ''' The view name writes "Timesheet" as one word, but the field values capitalise
            ''' "TimeSheet", e.g. TIME_SHEET_LINE_ID is "TimeSheetLineId". Copy values exactly
            ''' rather than deriving them from the view name.
            ''' </summary>
            Public Const VIEW_NAME As String = "[jc].[TimesheetLineExpanded]"

            Public Class FIELDS
                Public Const TIME_SHEET_LINE_ID as String = "TimeSheetLineId"
                Public Const TIME_SHEET_ID as String = "TimeSheetId"
                Public Const JOB_ID as String = "JobId"
                Public Const STAFF_ID as String = "StaffId"
                Public Const LINE_NO as String = "LineNo"
                Public Const TRANSACTION_DATE as String = "TransactionDate"
                Public Const REFERENCE as String = "Reference"
                Public Const DESCRIPTION as String = "Description"
                Public Const LABOUR_TYPE_ID as String = "LabourTypeId"
                Public Const LABOUR_RATE_ID as String = "LabourRateId"
                Public Const STAGE_ID as String = "StageId"
                Public Const COST_CENTRE_ID as String = "CostCentreId"
                Public Const COST_CATEGORY_ID as String = "CostCategoryId"
                ''' <summary>
                ''' QTY_HOURS and QTY_UNITS are two separate quantity columns. UNIT_COST with COST,
                ''' and UNIT_CHARGE with CHARGE, each pair a per-unit column with a total column.
                ''' This class only names them and computes nothing from them.
                ''' </summary>
                Public Const QTY_HOURS as String = "QtyHours"
                Public Const QTY_UNITS as String = "QtyUnits"
                Public Const UNIT_COST as String = "UnitCost"
                Public Const COST as String = "Cost"
                Public Const UNIT_CHARGE as String = "UnitCharge"
                Public Const CHARGE as String = "Charge"
                ''' <summary>
                ''' START_DATE_TIME and END_DATE_TIME are columns separate from TRANSACTION_DATE and
                ''' from QTY_HOURS. Nothing here ties their values together.
                ''' </summary>
                Public Const START_DATE_TIME as String = "StartDateTime"
                Public Const END_DATE_TIME as String = "EndDateTime"
                Public Const NOTES as String = "Notes"
                Public Const RECORD_STAMP as String = "RecordStamp"
                Public Const CUSTOM_FIELDS as String = "CustomFields"
                Public Const TIME_SHEET_LINE_TYPE_ID as String = "TimeSheetLineTypeId"
                Public Const SERVICE_REQUEST_ID as String = "ServiceRequestId"
                ''' <summary>
                ''' The values here are "JobCode" and "JobDescription", whereas JOB_EXPORT.FIELDS
                ''' uses CODE ("Code") and DESCRIPTION ("Description") for its own columns. A column
                ''' constant is valid only for the view class it is nested in.
                ''' </summary>
                Public Const JOB_CODE as String = "JobCode"
                Public Const JOB_DESCRIPTION as String = "JobDescription"
                Public Const SERVICE_REQUEST_NUMBER as String = "ServiceRequestNumber"
                Public Const SERVICE_REQUEST_DESCRIPTION as String = "ServiceRequestDescription"
                Public Const PROJECT_ID as String = "ProjectId"
                Public Const PROJECT_CODE as String = "ProjectCode"
                Public Const PROJECT_DESCRIPTION as String = "ProjectDescription"
                ''' <summary>
                ''' Staff has a name column, STAFF_NAME ("StaffName"), rather than a description
                ''' column like the labour, stage and cost groups that follow.
                ''' </summary>
                Public Const STAFF_CODE as String = "StaffCode"
                Public Const STAFF_NAME as String = "StaffName"
                Public Const LABOUR_TYPE_CODE as String = "LabourTypeCode"
                Public Const LABOUR_TYPE_DESCRIPTION as String = "LabourTypeDescription"
                Public Const LABOUR_RATE_CODE as String = "LabourRateCode"
                Public Const LABOUR_RATE_DESCRIPTION as String = "LabourRateDescription"
                Public Const STAGE_CODE as String = "StageCode"
                Public Const STAGE_DESCRIPTION as String = "StageDescription"
                Public Const COST_CENTRE_CODE as String = "CostCentreCode"
                Public Const COST_CENTRE_DESCRIPTION as String = "CostCentreDescription"
                Public Const COST_CATEGORY_CODE as String = "CostCategoryCode"
                Public Const COST_CATEGORY_DESCRIPTION as String = "CostCategoryDescription"
            End Class
        End Class

    End Class

End Class
End Namespace
