' Holds compile-time string constants that name job-costing tables and views and their columns.
' They are nested as JC, then TABLES or VIEWS, then one class per database object, then a FIELDS
' class of column names. Object names come in bracketed schema.object form as TABLE_NAME or
' VIEW_NAME, while column names are bare, so a caller joins the two to address a column:
' STAGE.TABLE_NAME with STAGE.FIELDS.CODE gives [jc].[Stage] and Code. Nothing here holds state or
' runs code. JC, TABLES and VIEWS are declared Partial, so other Partial declarations can merge
' more members into them.
Namespace Core.Data.Constants

    Partial Public Class JC

        Partial Public Class TABLES


            Partial Public Class LABOUR_TYPE

                Partial Public Class FIELDS

                    ''' <summary>
                    ''' Column names for labour types. LABOUR_TYPE_ID has the same text,
                    ''' LabourTypeId, as the constant of that name in TIME_SHEET_LINE.FIELDS and
                    ''' COSTED_INVOICE_LINES_EXPANDED.FIELDS. Lookups keyed by string, such as a
                    ''' DataRow indexer, therefore resolve to the same column name whichever of the
                    ''' three constants is used.
                    ''' </summary>
                    Public Const LABOUR_TYPE_ID As String = "LabourTypeId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const COEFFICIENT As String = "Coefficient"
                    Public Const EXTERNAL_ID As String = "ExternalId"
                    ''' <summary>
                    ''' The run of columns from CreatedBy to RecordStamp appears with identical
                    ''' values in several classes below, and each copy is a separate constant.
                    ''' Public Const values are inlined into every assembly that references them at
                    ''' compile time. If a column is renamed, every class that lists it must be
                    ''' edited, and the consuming assemblies must be rebuilt before they see the new
                    ''' text.
                    ''' </summary>
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' OFFSET is a table class that pairs an object name with its columns. TABLE_NAME
            ''' already carries the schema and the square-bracket quoting of SQL Server, so it can
            ''' go straight into SQL text. For example, "SELECT " &amp; FIELDS.QUANTITY &amp; " FROM
            ''' " &amp; TABLE_NAME produces SELECT Quantity FROM [jc].[Offset].
            ''' </summary>
            Public Class OFFSET

                Public Const TABLE_NAME As String = "[jc].[Offset]"

                ''' <summary>
                ''' FIELDS values carry no brackets, unlike TABLE_NAME. A caller that needs a column
                ''' quoted, or qualified with its table, must add the brackets or the prefix itself.
                ''' </summary>
                Public Class FIELDS

                    ''' <summary>
                    ''' The table has no plain TransactionId column. The digits are part of the two
                    ''' column names that follow, so each side must be addressed by its own
                    ''' constant, TRANSACTION_ID1 or TRANSACTION_ID2.
                    ''' </summary>
                    Public Const OFFSET_ID As String = "OffsetId"
                    Public Const TRANSACTION_ID1 As String = "TransactionId1"
                    Public Const TRANSACTION_ID2 As String = "TransactionId2"
                    Public Const QUANTITY As String = "Quantity"
                    Public Const OFFSET_DATE As String = "OffsetDate"
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' RETENTION is a table class whose name resolves to [jc].[Retention]. Its TAX_CODE_ID,
            ''' JOB_ID and CUSTOMER_ID values match same-named constants in the view classes below,
            ''' such as COSTED_INVOICE_EXPANDED.FIELDS.JOB_ID. This lets code that reads the table
            ''' and the views share one string key per column.
            ''' </summary>
            Public Class RETENTION

                Public Const TABLE_NAME As String = "[jc].[Retention]"

                Public Class FIELDS

                    Public Const RETENTION_ID As String = "RetentionId"
                    Public Const JOB_ID As String = "JobId"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const AMOUNT As String = "Amount"
                    Public Const DUE_ON As String = "DueOn"
                    Public Const SALES_INVOICE_ID As String = "SalesInvoiceId"
                    Public Const SOURCE_ID As String = "SourceId"
                    ''' <summary>
                    ''' TRANSACTION_TYPE_ID has the value TransactionTypeId, the same text used in
                    ''' the two analytic views further down.
                    ''' </summary>
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' RETENTION_POLICY follows the same layout: one TABLE_NAME plus a FIELDS class. CODE,
            ''' DESCRIPTION and IS_ACTIVE share their text with the matching constants in
            ''' LABOUR_TYPE and STAGE, so a routine that works on code, description and active-flag
            ''' columns by name can take its keys from any of these classes.
            ''' </summary>
            Public Class RETENTION_POLICY

                Public Const TABLE_NAME As String = "[jc].[RetentionPolicy]"

                Public Class FIELDS

                    Public Const RETENTION_POLICY_ID As String = "RetentionPolicyId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    ''' <summary>
                    ''' CEILING_TYPE_ID, CEILING, RETENTION_RATE and IS_VARIABLE_CEILING are four
                    ''' separate columns. Each is reached only through its own constant.
                    ''' </summary>
                    Public Const CEILING_TYPE_ID As String = "CeilingTypeId"
                    Public Const CEILING As String = "Ceiling"
                    Public Const RETENTION_RATE As String = "RetentionRate"
                    Public Const IS_VARIABLE_CEILING As String = "IsVariableCeiling"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' STAGE is a table class holding four account-id columns. DEFAULTS_EXPANDED lists
            ''' stage-level account columns under different names, for example
            ''' StageDefaultSalesAccount there against SalesAccountId here. Code that copies values
            ''' between the table and that view must pair the two constants explicitly, because
            ''' neither string matches the other.
            ''' </summary>
            Public Class STAGE


                Public Const TABLE_NAME As String = "[jc].[Stage]"

                Public Class FIELDS

                    Public Const STAGE_ID As String = "StageId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const SALES_ACCOUNT_ID As String = "SalesAccountId"
                    Public Const PURCHASES_ACCOUNT_ID As String = "PurchasesAccountId"
                    ''' <summary>
                    ''' The values keep WIP as an uppercase run inside the column name,
                    ''' ClosingWIPAccountId and BalanceSheetWIPAccountId, even though the constant
                    ''' names split it as WIP_ACCOUNT. Column matching that is sensitive to case
                    ''' must use the value, not a name rebuilt from the constant.
                    ''' </summary>
                    Public Const CLOSING_WIP_ACCOUNT_ID As String = "ClosingWIPAccountId"
                    Public Const BALANCE_SHEET_WIP_ACCOUNT_ID As String = "BalanceSheetWIPAccountId"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class
            End Class

            Partial Public Class TIME_SHEET

                ''' <summary>
                ''' TIME_SHEET is declared Partial and resolves to [jc].[TimeSheet]. Its FIELDS
                ''' class is also Partial, so more column constants can be merged in from other
                ''' Partial declarations of the same nested class.
                ''' </summary>
                Public Const TABLE_NAME As String = "[jc].[TimeSheet]"

                Partial Public Class FIELDS

                    Public Const TIME_SHEET_ID As String = "TimeSheetId"
                    ''' <summary>
                    ''' DATA_ENTRY_MODE, the four CopyPreviousLines columns and DEFAULT_REFERENCE
                    ''' are columns of the time sheet table itself. They are therefore read and
                    ''' written together with the rest of the sheet row under the same TABLE_NAME.
                    ''' </summary>
                    Public Const DATA_ENTRY_MODE As String = "DataEntryMode"
                    Public Const COPY_PREVIOUS_LINES_ACCOUNT As String = "CopyPreviousLinesAccount"
                    Public Const COPY_PREVIOUS_LINES_TECHNICIAN As String = "CopyPreviousLinesTechnician"
                    Public Const COPY_PREVIOUS_LINES_REFERENCE As String = "CopyPreviousLinesReference"
                    Public Const COPY_PREVIOUS_LINES_DATE As String = "CopyPreviousLinesDate"
                    Public Const DEFAULT_REFERENCE As String = "DefaultReference"
                    ''' <summary>
                    ''' TIME_SHEET_NUMBER and REFERENCE are distinct columns, TimeSheetNumber and
                    ''' Reference. Code must choose the one it means instead of treating them as
                    ''' interchangeable.
                    ''' </summary>
                    Public Const TIME_SHEET_NUMBER As String = "TimeSheetNumber"
                    Public Const REFERENCE As String = "Reference"
                    Public Const DATE_FROM As String = "DateFrom"
                    Public Const DATE_TO As String = "DateTo"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const TOTAL_COST As String = "TotalCost"
                    Public Const TOTAL_CHARGE As String = "TotalCharge"
                    Public Const NOTES As String = "Notes"
                    ''' <summary>
                    ''' BATCH_NO, SEQUENCE_NO and AUDIT_NO also appear with identical values in
                    ''' COSTED_INVOICE_EXPANDED and JOB_COST_EXPANDED.
                    ''' </summary>
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    ''' <summary>
                    ''' CUSTOM_FIELDS has the value CustomFields, and the same text appears in
                    ''' several other classes in this file. Every copy is an independent constant,
                    ''' so the values can drift apart if only one is edited.
                    ''' </summary>
                    Public Const CUSTOM_FIELDS As String = "CustomFields"

                End Class

            End Class

            Partial Public Class TIME_SHEET_LINE

                ''' <summary>
                ''' TIME_SHEET_LINE resolves to [jc].[TimeSheetLine]. Its TIME_SHEET_ID has the same
                ''' text as TIME_SHEET.FIELDS.TIME_SHEET_ID, so a join condition built from the two
                ''' classes reads [jc].[TimeSheet].TimeSheetId = [jc].[TimeSheetLine].TimeSheetId.
                ''' Either constant gives the same string there.
                ''' </summary>
                Public Const TABLE_NAME As String = "[jc].[TimeSheetLine]"

                Partial Public Class FIELDS

                    Public Const TIME_SHEET_LINE_ID As String = "TimeSheetLineId"
                    Public Const TIME_SHEET_ID As String = "TimeSheetId"
                    Public Const TIME_SHEET_LINE_TYPE_ID As String = "TimeSheetLineTypeId"
                    Public Const JOB_ID As String = "JobId"
                    Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                    Public Const STAFF_ID As String = "StaffId"
                    ''' <summary>
                    ''' LINE_NO is LineNo, the same text as
                    ''' COSTED_INVOICE_LINES_EXPANDED.FIELDS.LINE_NO. It is left unbracketed like
                    ''' every other FIELDS value here.
                    ''' </summary>
                    Public Const LINE_NO As String = "LineNo"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const REFERENCE As String = "Reference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const LABOUR_TYPE_ID As String = "LabourTypeId"
                    Public Const LABOUR_RATE_ID As String = "LabourRateId"
                    Public Const STAGE_ID As String = "StageId"
                    Public Const COST_CENTRE_ID As String = "CostCentreId"
                    Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                    ''' <summary>
                    ''' QTY_HOURS, QTY_HOURS_MINUTES and QTY_UNITS name three separate quantity
                    ''' columns. Reading one does not yield the others through these constants.
                    ''' </summary>
                    Public Const QTY_HOURS As String = "QtyHours"
                    Public Const QTY_HOURS_MINUTES As String = "QtyHoursMinutes"
                    Public Const QTY_UNITS As String = "QtyUnits"
                    ''' <summary>
                    ''' UNIT_COST, COST, UNIT_CHARGE and CHARGE have the same text as the constants
                    ''' of those names in COSTED_INVOICE_LINES_EXPANDED.FIELDS. Code that moves
                    ''' values by column name between the two therefore needs no renaming for these
                    ''' four.
                    ''' </summary>
                    Public Const UNIT_COST As String = "UnitCost"
                    Public Const COST As String = "Cost"
                    Public Const UNIT_CHARGE As String = "UnitCharge"
                    Public Const CHARGE As String = "Charge"
                    ''' <summary>
                    ''' START_DATE_TIME and END_DATE_TIME are separate from TRANSACTION_DATE above.
                    ''' A line can carry all three columns, each read through its own constant.
                    ''' </summary>
                    Public Const START_DATE_TIME As String = "StartDateTime"
                    Public Const END_DATE_TIME As String = "EndDateTime"
                    Public Const NOTES As String = "Notes"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    Public Const CUSTOM_FIELDS As String = "CustomFields"

                End Class

            End Class

        End Class


        Partial Public Class VIEWS

            ''' <summary>
            ''' View classes expose VIEW_NAME, while table classes expose TABLE_NAME. No shared base
            ''' class or interface links them, so generic code cannot take one of these classes as a
            ''' parameter and has to reference the constant it needs by its full nested path.
            ''' </summary>
            Public Class JOB_CONTRACT_EXPORT

                Public Const VIEW_NAME As String = "[jc].[JobContractExport]"

                Partial Public Class FIELDS
                    Public Const JOB_CONTRACT_ID As String = "JobContractId"
                    Public Const CODE As String = "Code"
                    Public Const JOB_ID As String = "JobId"
                    ''' <summary>
                    ''' JOB and JOB_ID name two different columns, Job and JobId. In the same way,
                    ''' CONTRACT and CONTRACT_ID below name two different columns.
                    ''' </summary>
                    Public Const JOB As String = "Job"
                    Public Const JOB_DESCRIPTION As String = "JobDescription"
                    Public Const CONTRACT_ID As String = "ContractId"
                    Public Const CONTRACT As String = "Contract"
                    Public Const CONTRACT_DESCRIPTION As String = "ContractDescription"
                    Public Const START_DATE As String = "StartDate"
                    Public Const END_DATE As String = "EndDate"
                End Class

            End Class

            ''' <summary>
            ''' COSTED_INVOICE_EXPANDED resolves to [jc].[CostedInvoiceExpanded]. Its FIELDS class
            ''' lists base columns together with descriptive columns such as codes and names. For
            ''' many amounts it holds a pair, for instance RETENTION_AMOUNT and
            ''' FOREIGN_RETENTION_AMOUNT, and each member of a pair is a separate column name.
            ''' </summary>
            Public Class COSTED_INVOICE_EXPANDED

                Public Const VIEW_NAME As String = "[jc].[CostedInvoiceExpanded]"

                Partial Public Class FIELDS
                    Public Const COSTED_INVOICE_ID As String = "CostedInvoiceId"
                    Public Const COSTED_INVOICE_NUMBER As String = "CostedInvoiceNumber"
                    Public Const REFERENCE As String = "Reference"
                    Public Const JOB_ID As String = "JobId"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const AGING_DATE As String = "AgingDate"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                    Public Const RETENTION_COMMITTED As String = "RetentionCommitted"
                    Public Const RETENTION_DUE_DATE As String = "RetentionDueDate"
                    Public Const RETENTION_AMOUNT As String = "RetentionAmount"
                    Public Const RETENTION_TAX As String = "RetentionTax"
                    Public Const TOTAL As String = "Total"
                    Public Const INVOICE_TOTAL As String = "InvoiceTotal"
                    Public Const FOREIGN_RETENTION_AMOUNT As String = "ForeignRetentionAmount"
                    Public Const FOREIGN_RETENTION_TAX As String = "ForeignRetentionTax"
                    Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                    Public Const FOREIGN_INVOICE_TOTAL As String = "ForeignInvoiceTotal"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    ''' <summary>
                    ''' EXCHANGE_RATE and SYSTEM_EXCHANGE_RATE are two columns, ExchangeRate and
                    ''' SystemExchangeRate. EXCHANGE_RATE_IS_FIXED is a third, separate column.
                    ''' </summary>
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                    Public Const CUSTOM_FIELDS As String = "CustomFields"
                    Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                    Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                    Public Const NOTES As String = "Notes"
                    ''' <summary>
                    ''' CUSTOMER_NAME and CURRENT_CUSTOMER_NAME, further down, hold different
                    ''' strings, CustomerName and CurrentCustomerName. Binding to the wrong constant
                    ''' reads a different column without any compile-time error, because both are
                    ''' plain strings.
                    ''' </summary>
                    Public Const CUSTOMER_NAME As String = "CustomerName"
                    Public Const STREET As String = "Street"
                    Public Const SUBURB As String = "Suburb"
                    Public Const STATE As String = "State"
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
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_NAME As String = "ProjectName"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
                    Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
                    Public Const CUSTOMER_CODE As String = "CustomerCode"
                    Public Const CURRENT_CUSTOMER_NAME As String = "CurrentCustomerName"
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    Public Const JOB_CODE As String = "JobCode"
                    Public Const JOB_DESCRIPTION As String = "JobDescription"
                End Class

            End Class

            ''' <summary>
            ''' COSTED_INVOICE_LINES_EXPANDED resolves to [jc].[CostedInvoiceLinesExpanded]. Its
            ''' COSTED_INVOICE_ID value, CostedInvoiceId, equals
            ''' COSTED_INVOICE_EXPANDED.FIELDS.COSTED_INVOICE_ID. A header-to-lines join built from
            ''' these constants reads [jc].[CostedInvoiceExpanded].CostedInvoiceId =
            ''' [jc].[CostedInvoiceLinesExpanded].CostedInvoiceId.
            ''' </summary>
            Public Class COSTED_INVOICE_LINES_EXPANDED

                Public Const VIEW_NAME As String = "[jc].[CostedInvoiceLinesExpanded]"

                Partial Public Class FIELDS
                    Public Const COSTED_INVOICE_LINE_ID As String = "CostedInvoiceLineId"
                    Public Const COSTED_INVOICE_ID As String = "CostedInvoiceId"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const COST_IS_INVOICED As String = "CostIsInvoiced"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                    Public Const JOB_ESTIMATE_ID As String = "JobEstimateId"
                    Public Const JOB_ESTIMATE_LINE_ID As String = "JobEstimateLineId"
                    Public Const POST_COST_LINE_ID As String = "PostCostLineId"
                    Public Const QUANTITY As String = "Quantity"
                    ''' <summary>
                    ''' Each measure comes in up to four forms: base, claimed, estimated and
                    ''' foreign. Quantity has no foreign form in this list, while cost and charge
                    ''' have all of them. Each form is its own column, so code that totals one form
                    ''' must pick the matching constant every time.
                    ''' </summary>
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
                    Public Const JOB_LINE_TYPE_ID As String = "JobLineTypeId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const PRODUCT_CODE As String = "ProductCode"
                    Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const SUPPLIER_CODE As String = "SupplierCode"
                    Public Const SUPPLIER_NAME As String = "SupplierName"
                    ''' <summary>
                    ''' STAFF_NAME is a single column here. JOB_ANALYTIC instead splits staff names
                    ''' into STAFF_FIRST_NAME and STAFF_LAST_NAME, so code that formats staff from
                    ''' both views must handle the two shapes.
                    ''' </summary>
                    Public Const STAFF_ID As String = "StaffId"
                    Public Const STAFF_CODE As String = "StaffCode"
                    Public Const STAFF_NAME As String = "StaffName"
                    Public Const LABOUR_RATE_ID As String = "LabourRateId"
                    Public Const LABOUR_RATE_CODE As String = "LabourRateCode"
                    Public Const LABOUR_RATE_DESCRIPTION As String = "LabourRateDescription"
                    Public Const STAGE_ID As String = "StageId"
                    Public Const STAGE_CODE As String = "StageCode"
                    Public Const STAGE_DESCRIPTION As String = "StageDescription"
                    Public Const COST_CENTRE_ID As String = "CostCentreId"
                    Public Const COST_CENTRE_CODE As String = "CostCentreCode"
                    Public Const COST_CENTRE_DESCRIPTION As String = "CostCentreDescription"
                    Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                    Public Const COST_CATEGORY_CODE As String = "CostCategoryCode"
                    Public Const COST_CATEGORY_DESCRIPTION As String = "CostCategoryDescription"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const TRANSACTION_NUMBER As String = "TransactionNumber"
                    Public Const REFERENCE As String = "Reference"
                    Public Const LABOUR_TYPE_ID As String = "LabourTypeId"
                    Public Const JOB_ESTIMATE_NUMBER As String = "JobEstimateNumber"
                    Public Const ESTIMATE_REFERENCE As String = "EstimateReference"
                    Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                    Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
                    Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"


                End Class

            End Class

            ''' <summary>
            ''' DEFAULTS_EXPANDED resolves to [jc].[DefaultsExpanded]. Unlike the other classes in
            ''' this file, its FIELDS class has no id column constant. Every value names a
            ''' settings-style column such as PostByMethod or ForceProject.
            ''' </summary>
            Public Class DEFAULTS_EXPANDED

                Public Const VIEW_NAME As String = "[jc].[DefaultsExpanded]"

                Partial Public Class FIELDS

                    Public Const POST_BY_METHOD As String = "PostByMethod"
                    Public Const PROJECT_LEVEL As String = "ProjectLevel"
                    Public Const FORCE_PROJECT As String = "ForceProject"
                    Public Const SHOW_AUTO_POSTING_SCREEN As String = "ShowAutoPostingScreen"
                    Public Const USING_EXTERNAL_LABOUR_TYPES As String = "UsingExternalLabourTypes"
                    Public Const RETRIEVE_DATE As String = "RetrieveDate"
                    ''' <summary>
                    ''' Account defaults are listed at three levels, group, stage and cost centre,
                    ''' with four accounts each, giving twelve constants. Within each level the
                    ''' pattern repeats in the same order: sales, purchases, balance sheet WIP,
                    ''' closing WIP.
                    ''' </summary>
                    Public Const GROUP_DEFAULT_SALES_ACCOUNT As String = "GroupDefaultSalesAccount"
                    Public Const GROUP_DEFAULT_PURCHASES_ACCOUNT As String = "GroupDefaultPurchasesAccount"
                    Public Const GROUP_DEFAULT_BALANCE_SHEET_WIP_ACCOUNT As String = "GroupDefaultBalanceSheetWIPAccount"
                    Public Const GROUP_DEFAULT_CLOSING_WIP_ACCCOUNT As String = "GroupDefaultClosingWIPAcccount"
                    Public Const STAGE_DEFAULT_SALES_ACCOUNT As String = "StageDefaultSalesAccount"
                    Public Const STAGE_DEFAULT_PURCHASES_ACCOUNT As String = "StageDefaultPurchasesAccount"
                    Public Const STAGE_DEFAULT_BALANCE_SHEET_WIP_ACCOUNT As String = "StageDefaultBalanceSheetWIPAccount"
                    Public Const STAGE_DEFAULT_CLOSING_WIP_ACCCOUNT As String = "StageDefaultClosingWIPAcccount"
                    Public Const COST_CENTRE_DEFAULT_SALES_ACCOUNT As String = "CostCentreDefaultSalesAccount"
                    Public Const COST_CENTRE_DEFAULT_PURCHASES_ACCOUNT As String = "CostCentreDefaultPurchasesAccount"
                    Public Const COST_CENTRE_DEFAULT_BALANCE_SHEET_WIP_ACCOUNT As String = "CostCentreDefaultBalanceSheetWIPAccount"
                    Public Const COST_CENTRE_DEFAULT_CLOSING_WIP_ACCCOUNT As String = "CostCentreDefaultClosingWIPAcccount"
                    Public Const ANALYSIS_CODE_LEVEL As String = "AnalysisCodeLevel"
                    Public Const FORCE_ANALYSIS_CODE As String = "ForceAnalysisCode"
                    Public Const SALES_REP_LEVEL As String = "SalesRepLevel"
                    Public Const FORCE_SALES_REP As String = "ForceSalesRep"
                    Public Const INCLUDED_PICTURES As String = "IncludedPictures"
                    Public Const CASHBOOK_TAX_CODE As String = "CashbookTaxCode"

                End Class

            End Class

            ''' <summary>
            ''' JOB_ACTUAL_VS_BUDGET_ANALYTIC shares many column names with JOB_ANALYTIC, but the
            ''' sets differ. This view has REVENUE, COST_BUDGET, REVENUE_BUDGET, STAGE_ID and
            ''' COST_CENTRE_ID. JOB_ANALYTIC instead has CHARGE, INCOME, TRANSACTION_DATE and cost
            ''' category columns. A column list built for one view cannot be reused unchanged
            ''' against the other.
            ''' </summary>
            Public Class JOB_ACTUAL_VS_BUDGET_ANALYTIC

                Public Const VIEW_NAME As String = "[jc].[JobActualVsBudgetAnalytic]"

                Partial Public Class FIELDS

                    ''' <summary>
                    ''' OBJECT_ID, OBJECT_TYPE_ID, TRANSACTION_ID and TRANSACTION_TYPE_ID are the
                    ''' same four strings in both analytic views, so the key-column part of a query
                    ''' can be shared between them.
                    ''' </summary>
                    Public Const OBJECT_ID As String = "ObjectId"
                    Public Const OBJECT_TYPE_ID As String = "ObjectTypeId"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const JOB_ID As String = "JobId"
                    Public Const JOB_CODE As String = "JobCode"
                    Public Const JOB_DESCRIPTION As String = "JobDescription"
                    Public Const JOB_GROUP_CODE As String = "JobGroupCode"
                    Public Const JOB_GROUP_DESCRIPTION As String = "JobGroupDescription"
                    Public Const JOB_SORT_CODE As String = "JobSortCode"
                    Public Const JOB_SORT_CODE_DESCRIPTION As String = "JobSortCodeDescription"
                    Public Const ADVANCED_JOB As String = "AdvancedJob"
                    Public Const START_DATE As String = "StartDate"
                    Public Const TARGET_COMPLETION_DATE As String = "TargetCompletionDate"
                    Public Const ACTUAL_COMPLETION_DATE As String = "ActualCompletionDate"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const JOB_INVOICING_METHOD As String = "JobInvoicingMethod"
                    Public Const PRIORITY_CODE As String = "PriorityCode"
                    Public Const PRIORITY_DESCRIPTION As String = "PriorityDescription"
                    Public Const STATUS_CODE As String = "StatusCode"
                    Public Const STATUS_DESCRIPTION As String = "StatusDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const CUSTOMER_CODE As String = "CustomerCode"
                    Public Const CUSTOMER_NAME As String = "CustomerName"
                    Public Const COST As String = "Cost"
                    Public Const REVENUE As String = "Revenue"
                    Public Const STAGE_ID As String = "StageId"
                    Public Const COST_CENTRE_ID As String = "CostCentreId"
                    Public Const STAGE_CODE As String = "StageCode"
                    Public Const STAGE_DESCRIPTION As String = "StageDescription"
                    Public Const COST_CENTRE_CODE As String = "CostCentreCode"
                    Public Const COST_CENTRE_DESCRIPTION As String = "CostCentreDescription"
                    Public Const COST_BUDGET As String = "CostBudget"
                    Public Const REVENUE_BUDGET As String = "RevenueBudget"
                End Class


            End Class


            ''' <summary>
            ''' JOB_ANALYTIC resolves to [jc].[JobAnalytic]. Its job, status, priority, project and
            ''' customer constants have the same values as in JOB_ACTUAL_VS_BUDGET_ANALYTIC, as do
            ''' its stage and cost centre code and description constants.
            ''' </summary>
            Public Class JOB_ANALYTIC

                Public Const VIEW_NAME As String = "[jc].[JobAnalytic]"

                Partial Public Class FIELDS

                    Public Const OBJECT_ID As String = "ObjectId"
                    Public Const OBJECT_TYPE_ID As String = "ObjectTypeId"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const JOB_ID As String = "JobId"
                    Public Const JOB_CODE As String = "JobCode"
                    Public Const JOB_DESCRIPTION As String = "JobDescription"
                    Public Const JOB_GROUP_CODE As String = "JobGroupCode"
                    Public Const JOB_GROUP_DESCRIPTION As String = "JobGroupDescription"
                    Public Const JOB_SORT_CODE As String = "JobSortCode"
                    Public Const JOB_SORT_CODE_DESCRIPTION As String = "JobSortCodeDescription"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const DESCRIPTION As String = "Description"
                    ''' <summary>
                    ''' RECORD_TYPE and TRANSACTION_TYPE, RecordType and TransactionType, are
                    ''' text-named columns separate from TRANSACTION_TYPE_ID above. Code that reads
                    ''' the id must not use either of these constants.
                    ''' </summary>
                    Public Const RECORD_TYPE As String = "RecordType"
                    Public Const COST As String = "Cost"
                    Public Const CHARGE As String = "Charge"
                    Public Const INCOME As String = "Income"
                    Public Const ADVANCED_JOB As String = "AdvancedJob"
                    Public Const START_DATE As String = "StartDate"
                    Public Const TARGET_COMPLETION_DATE As String = "TargetCompletionDate"
                    Public Const ACTUAL_COMPLETION_DATE As String = "ActualCompletionDate"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const JOB_INVOICING_METHOD As String = "JobInvoicingMethod"
                    Public Const PRIORITY_CODE As String = "PriorityCode"
                    Public Const PRIORITY_DESCRIPTION As String = "PriorityDescription"
                    Public Const STATUS_CODE As String = "StatusCode"
                    Public Const STATUS_DESCRIPTION As String = "StatusDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const CUSTOMER_CODE As String = "CustomerCode"
                    Public Const CUSTOMER_NAME As String = "CustomerName"
                    Public Const STAGE_CODE As String = "StageCode"
                    Public Const STAGE_DESCRIPTION As String = "StageDescription"
                    Public Const COST_CENTRE_CODE As String = "CostCentreCode"
                    Public Const COST_CENTRE_DESCRIPTION As String = "CostCentreDescription"
                    Public Const COST_CATEGORY_CODE As String = "CostCategoryCode"
                    Public Const COST_CATEGORY_DESCRIPTION As String = "CostCategoryDescription"
                    Public Const COST_CATEGORY_BASE_TYPE As String = "CostCategoryBaseType"
                    Public Const TRANSACTION_TYPE As String = "TransactionType"
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const ACCOUNT_NAME As String = "AccountName"
                    Public Const PRODUCT_CODE As String = "ProductCode"
                    Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                    Public Const SUPPLIER_CODE As String = "SupplierCode"
                    Public Const SUPPLIER_NAME As String = "SupplierName"
                    Public Const STAFF_CODE As String = "StaffCode"
                    Public Const STAFF_FIRST_NAME As String = "StaffFirstName"
                    Public Const STAFF_LAST_NAME As String = "StaffLastName"

                End Class

            End Class


            ''' <summary>
            ''' JOB_COST_EXPANDED resolves to [jc].[JobCostExpanded]. Its header-level columns, such
            ''' as TOTAL_COST, TOTAL_CHARGE and IS_POSTED, have the same values as the matching
            ''' constants in TIME_SHEET.FIELDS.
            ''' </summary>
            Public Class JOB_COST_EXPANDED

                Public Const VIEW_NAME As String = "[jc].[JobCostExpanded]"

                Partial Public Class FIELDS
                    Public Const JOB_COST_ID As String = "JobCostId"
                    Public Const JOB_ID As String = "JobId"
                    Public Const JOB_COST_NUMBER As String = "JobCostNumber"
                    Public Const REFERENCE As String = "Reference"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const TOTAL_COST As String = "TotalCost"
                    Public Const TOTAL_CHARGE As String = "TotalCharge"
                    Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                    Public Const NOTES As String = "Notes"
                    Public Const COST_STATUS As String = "CostStatus"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    Public Const CUSTOM_FIELDS As String = "CustomFields"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_NAME As String = "ProjectName"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const JOB_CODE As String = "JobCode"
                    Public Const JOB_DESCRIPTION As String = "JobDescription"
                End Class

            End Class

            Partial Public Class JOB_COST_LINE_EXPANDED

                ''' <summary>
                ''' This declaration of JOB_COST_LINE_EXPANDED contributes only the view name.
                ''' Because the class is Partial, other Partial declarations in the same assembly
                ''' and namespace can merge more members into it, such as a FIELDS class.
                ''' </summary>
                Public Const VIEW_NAME As String = "[jc].[JobCostLineExpanded]"

            End Class


        End Class

    End Class

End Namespace
