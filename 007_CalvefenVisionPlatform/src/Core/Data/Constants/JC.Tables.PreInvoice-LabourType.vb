Namespace Core.Data.Constants
Partial Public Class JC

    Partial Public Class TABLES

        Partial Public Class PRE_INVOICE

            ''' <summary>
            ''' Each constant's value is compiled into every assembly that uses it, so renaming a
            ''' column means rebuilding those assemblies as well as this one.
            ''' </summary>
            Public Class FIELDS

                ''' <summary>
                ''' These are bare column names with no brackets or schema, unlike the bracketed,
                ''' schema-qualified TABLE_NAME values used elsewhere in this file.
                ''' </summary>
                Public Const PRE_INVOICE_ID As String = "PreInvoiceId"
                ''' <summary>
                ''' PreInvoiceNumber is a column of its own beside the PreInvoiceId key. The
                ''' journal, cost, estimate and estimate template headers follow the same pattern
                ''' with JobJournalNumber, JobCostNumber, JobEstimateNumber and
                ''' JobEstimateTemplateNumber, so code that shows a document number should read the
                ''' Number column, not the Id.
                ''' </summary>
                Public Const PRE_INVOICE_NUMBER As String = "PreInvoiceNumber"
                ''' <summary>
                ''' JOB also has a CustomerId column with the same string, so a query that joins a
                ''' pre-invoice to its job must qualify CustomerId with a table name or alias, or
                ''' SQL Server rejects it as ambiguous.
                ''' </summary>
                Public Const JOB_ID As String = "JobId"
                Public Const CUSTOMER_ID As String = "CustomerId"
                ''' <summary>
                ''' The string "Reference" is shared by this header, the cost, estimate and estimate
                ''' template headers, and all of their line tables. On the journal it sits on
                ''' JOB_JOURNAL_LINE, not on the JOB_JOURNAL header.
                ''' </summary>
                Public Const REFERENCE As String = "Reference"
                ''' <summary>
                ''' TransactionDate and AgingDate are two separate date columns on the header.
                ''' AgingDate appears on no other table in this file, while TransactionDate is also
                ''' on JOB_JOURNAL_LINE, JOB_COST and JOB_ESTIMATE.
                ''' </summary>
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const AGING_DATE As String = "AgingDate"
                ''' <summary>
                ''' UserId is a column separate from CreatedBy and LastModifiedBy below; the
                ''' journal, cost, estimate and estimate template headers carry the same three, so
                ''' the four names are not interchangeable.
                ''' </summary>
                Public Const USER_ID As String = "UserId"
                ''' <summary>
                ''' IsPosted appears with this spelling on PRE_INVOICE, JOB_JOURNAL, JOB_COST and
                ''' JOB_ESTIMATE. The estimate template header has IsActive in its place.
                ''' </summary>
                Public Const IS_POSTED As String = "IsPosted"
                ''' <summary>
                ''' AnalysisCodeId and SalesRepresentativeId are spelled the same on PRE_INVOICE,
                ''' PRE_INVOICE_LINE and JOB, so header, line and job each hold their own copy and a
                ''' three-way join needs every reference qualified.
                ''' </summary>
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"

                ''' <summary>
                ''' Of the retention columns, only RetentionAmount and RetentionTax have Foreign
                ''' counterparts below. RetentionCommitted, RetentionDueDate and RetentionTaxCodeId
                ''' have none.
                ''' </summary>
                Public Const RETENTION_COMMITTED As String = "RetentionCommitted"
                ''' <summary>
                ''' RetentionDueDate is a third date on the header, kept apart from TransactionDate
                ''' and AgingDate.
                ''' </summary>
                Public Const RETENTION_DUE_DATE As String = "RetentionDueDate"
                Public Const RETENTION_AMOUNT As String = "RetentionAmount"
                Public Const RETENTION_TAX As String = "RetentionTax"
                ''' <summary>
                ''' RetentionTaxCodeId is the only tax-code column listed for the header. Per-line
                ''' tax codes use TaxCodeId on PRE_INVOICE_LINE.
                ''' </summary>
                Public Const RETENTION_TAX_CODE_ID As String = "RetentionTaxCodeId"

                ''' <summary>
                ''' Total and InvoiceTotal are two separate columns, and each has its own Foreign
                ''' column.
                ''' </summary>
                Public Const TOTAL As String = "Total"
                Public Const INVOICE_TOTAL As String = "InvoiceTotal"
                Public Const FOREIGN_RETENTION_AMOUNT As String = "ForeignRetentionAmount"
                Public Const FOREIGN_RETENTION_TAX As String = "ForeignRetentionTax"
                ''' <summary>
                ''' The header and PRE_INVOICE_LINE both list PreInvoiceId, AnalysisCodeId,
                ''' SalesRepresentativeId, Notes, Total, ForeignTotal, CustomFields and RecordStamp
                ''' with identical strings. A join of the two tables has to alias each of these, or
                ''' one table's value is read where the other's was meant.
                ''' </summary>
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const FOREIGN_INVOICE_TOTAL As String = "ForeignInvoiceTotal"

                ''' <summary>
                ''' ExchangeRate and SystemExchangeRate are separate columns, and
                ''' ExchangeRateIsFixed is a third. The same three names appear on the cost,
                ''' estimate and estimate template line tables.
                ''' </summary>
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                ''' <summary>
                ''' The "CustomFields" string is listed on PRE_INVOICE, PRE_INVOICE_LINE, JOB_COST,
                ''' JOB_COST_LINE, JOB_ESTIMATE, JOB_ESTIMATE_LINE, JOB_ESTIMATE_TEMPLATE and
                ''' JOB_ESTIMATE_TEMPLATE_LINE. It is not listed on JOB, which pairs with
                ''' JOB_EXTENDED_PROPERTY instead.
                ''' </summary>
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                ''' <summary>
                ''' These customer and address columns sit on the pre-invoice row itself, apart from
                ''' DeliveryAddressId.
                ''' </summary>
                Public Const CUSTOMER_NAME As String = "CustomerName"
                ''' <summary>
                ''' Street, Suburb, State, PostCode and Country are five separate columns, so an
                ''' address is read and written field by field rather than as one block of text.
                ''' </summary>
                Public Const STREET As String = "Street"
                Public Const SUBURB As String = "Suburb"
                ''' <summary>
                ''' The brackets only escape the VB identifier. The column name in the string is
                ''' plain "State".
                ''' </summary>
                Public Const [STATE] As String = "State"
                Public Const POST_CODE As String = "PostCode"
                Public Const COUNTRY As String = "Country"
                ''' <summary>
                ''' TaxNumber is listed on no other table in this file.
                ''' </summary>
                Public Const TAX_NUMBER As String = "TaxNumber"
                ''' <summary>
                ''' Every FIELDS class here declares its own NOTES constant with the same value
                ''' "Notes", so these are distinct members that only happen to match. Renaming the
                ''' column on one table means changing that table's constant alone.
                ''' </summary>
                Public Const NOTES As String = "Notes"
                ''' <summary>
                ''' BatchNo, SequenceNo and AuditNo use the same column names on JOB_JOURNAL and
                ''' JOB_COST.
                ''' </summary>
                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const AUDIT_NO As String = "AuditNo"
                ''' <summary>
                ''' CreatedBy, CreatedOn, LastModifiedBy and LastModifiedOn appear on header and
                ''' master tables such as this one, JOB and COST_CENTRE. None of the line tables
                ''' list them; those carry RecordStamp only.
                ''' </summary>
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                ''' <summary>
                ''' RecordStamp is spelled the same in every table here that has it.
                ''' </summary>
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class

        End Class

        ''' <summary>
        ''' This class sits beside PRE_INVOICE inside TABLES rather than nested in it, so it is
        ''' reached as JC.TABLES.PRE_INVOICE_EXTENDED_PROPERTY, not through PRE_INVOICE.
        ''' </summary>
        Public Class PRE_INVOICE_EXTENDED_PROPERTY
            ''' <summary>
            ''' Table names are schema-qualified and bracket-quoted, so they can go into SQL text as
            ''' they are.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[PreInvoiceExtendedProperty]"

            Public Class FIELDS
                ''' <summary>
                ''' ObjectId is the only column name listed for this table.
                ''' </summary>
                Public Const OBJECT_ID As String = "ObjectId"
            End Class

        End Class

        Public Class PRE_INVOICE_LINE
            ''' <summary>
            ''' Because both parts are already bracketed, a qualified column is built by appending a
            ''' separately bracketed field: TABLE_NAME &amp; ".[" &amp; FIELDS.PRE_INVOICE_ID &amp;
            ''' "]" yields "[jc].[PreInvoiceLine].[PreInvoiceId]". Adding brackets around TABLE_NAME
            ''' itself would double them.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[PreInvoiceLine]"

            Public Class FIELDS
                ''' <summary>
                ''' PreInvoiceLineId is the line's own key; the header is reached through
                ''' PreInvoiceId on the next constants.
                ''' </summary>
                Public Const PRE_INVOICE_LINE_ID As String = "PreInvoiceLineId"
                ''' <summary>
                ''' This holds the same string as the header's PRE_INVOICE_ID, so the line and its
                ''' header share one column name.
                ''' </summary>
                Public Const PRE_INVOICE_ID As String = "PreInvoiceId"
                Public Const DESCRIPTION As String = "Description"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                ''' <summary>
                ''' Pre-invoice lines use StageId and CostCentreId, the same names as the cost,
                ''' estimate and template lines, and not the JobStageId and JobCostCentreId used by
                ''' JOB_BUDGET.
                ''' </summary>
                Public Const STAGE_ID As String = "StageId"
                Public Const COST_CENTRE_ID As String = "CostCentreId"
                ''' <summary>
                ''' Pre-invoice lines list Charge and Cost as amounts only; unlike the cost and
                ''' estimate lines there are no Quantity, UnitCost or UnitCharge columns here.
                ''' </summary>
                Public Const CHARGE As String = "Charge"
                Public Const COST As String = "Cost"
                ''' <summary>
                ''' TaxCodeId and Tax are both stored per line, so each line keeps its own code and
                ''' its own tax amount.
                ''' </summary>
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const TAX As String = "Tax"
                Public Const NOTES As String = "Notes"
                ''' <summary>
                ''' "Total" is the same string on the header and on the line, while the header also
                ''' has InvoiceTotal; pick the constant from the class of the table actually being
                ''' read.
                ''' </summary>
                Public Const TOTAL As String = "Total"
                ''' <summary>
                ''' These Foreign columns pair with Charge, Cost, Tax and Total above.
                ''' </summary>
                Public Const FOREIGN_CHARGE As String = "ForeignCharge"
                Public Const FOREIGN_COST As String = "ForeignCost"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class

        End Class

        ''' <summary>
        ''' This table is keyed in FIELDS only by ObjectId, the same string used by the other two
        ''' extended property tables, so code written for one can be pointed at another by swapping
        ''' TABLE_NAME.
        ''' </summary>
        Public Class PRE_INVOICE_LINE_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[jc].[PreInvoiceLineExtendedProperty]"

            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class

        End Class

        ''' <summary>
        ''' The journal header has no date or job column. Those are on JOB_JOURNAL_LINE, which links
        ''' back through JobJournalId.
        ''' </summary>
        Public Class JOB_JOURNAL
            ''' <summary>
            ''' The journal header is linked to its lines by JobJournalId, which JOB_JOURNAL_LINE
            ''' declares with the same string.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobJournal]"

            Public Class FIELDS

                Public Const JOB_JOURNAL_ID As String = "JobJournalId"
                Public Const JOB_JOURNAL_NUMBER As String = "JobJournalNumber"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                ''' <summary>
                ''' The header and JOB_JOURNAL_LINE both have a Description column, so a
                ''' header-to-line join must alias it.
                ''' </summary>
                Public Const DESCRIPTION As String = "Description"
                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const AUDIT_NO As String = "AuditNo"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class

        End Class

        Public Class JOB_JOURNAL_LINE
            Public Const TABLE_NAME As String = "[jc].[JobJournalLine]"

            Public Class FIELDS

                Public Const JOB_JOURNAL_LINE_ID As String = "JobJournalLineId"
                ''' <summary>
                ''' Each line points back to its header through this column, and each offset row
                ''' points to its line through JobJournalLineId, giving the chain JobJournal, then
                ''' JobJournalLine, then JobJournalLineOffset.
                ''' </summary>
                Public Const JOB_JOURNAL_ID As String = "JobJournalId"
                ''' <summary>
                ''' Because the date and job live on the line, lines in one journal can each carry
                ''' their own date and job.
                ''' </summary>
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const JOB_ID As String = "JobId"
                ''' <summary>
                ''' LINENO is a reserved keyword in T-SQL, so SQL text that uses this column (also
                ''' on JOB_COST_LINE, JOB_ESTIMATE_LINE and JOB_ESTIMATE_TEMPLATE_LINE) has to wrap
                ''' it as [LineNo]; the constant holds the bare name, so that bracketing is left to
                ''' the caller.
                ''' </summary>
                Public Const LINE_NO As String = "LineNo"
                ''' <summary>
                ''' Reference and Description sit on each journal line, next to the per-line date
                ''' and job.
                ''' </summary>
                Public Const REFERENCE As String = "Reference"
                Public Const DESCRIPTION As String = "Description"
                ''' <summary>
                ''' Debit and Credit are two columns rather than one signed amount.
                ''' </summary>
                Public Const DEBIT As String = "Debit"
                Public Const CREDIT As String = "Credit"
                Public Const NOTES As String = "Notes"
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class

        End Class

        ''' <summary>
        ''' Offset rows link to a journal line through JobJournalLineId and carry their own Amount
        ''' and TransactionId.
        ''' </summary>
        Public Class JOB_JOURNAL_LINE_OFFSET
            ''' <summary>
            ''' Offsets form a third level below the journal header and its lines.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobJournalLineOffset]"

            Public Class FIELDS

                Public Const JOB_JOURNAL_LINE_OFFSET_ID As String = "JobJournalLineOffsetId"
                ''' <summary>
                ''' This string matches the key of JOB_JOURNAL_LINE, which is what joins an offset
                ''' to its line.
                ''' </summary>
                Public Const JOB_JOURNAL_LINE_ID As String = "JobJournalLineId"
                ''' <summary>
                ''' An offset holds a single Amount column, unlike the Debit and Credit pair on the
                ''' journal line it hangs from.
                ''' </summary>
                Public Const AMOUNT As String = "Amount"
                Public Const TRANSACTION_ID As String = "TransactionId"
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class

        End Class

        ''' <summary>
        ''' These address rows are keyed by StaffId and AddressTypeId. Their Street through Country
        ''' names match the ones on PRE_INVOICE.
        ''' </summary>
        Public Class ADDRESS
            ''' <summary>
            ''' ADDRESS lists no RecordStamp or audit columns, unlike most master tables in this
            ''' file.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[Address]"

            Public Class FIELDS

                Public Const ADDRESS_ID As String = "AddressId"
                ''' <summary>
                ''' StaffId has the same spelling on the cost, estimate and estimate template lines.
                ''' </summary>
                Public Const STAFF_ID As String = "StaffId"
                Public Const ADDRESS_TYPE_ID As String = "AddressTypeId"
                Public Const STREET As String = "Street"
                Public Const SUBURB As String = "Suburb"
                Public Const [STATE] As String = "State"
                Public Const POST_CODE As String = "PostCode"
                Public Const COUNTRY As String = "Country"

            End Class

        End Class

        Public Class COST_CATEGORY
            ''' <summary>
            ''' Cost categories follow the Code, Description and IsActive pattern shared by
            ''' COST_CENTRE, JOB, JOB_GROUP and JOB_TEMPLATE.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[CostCategory]"

            Public Class FIELDS

                ''' <summary>
                ''' CostCategoryId is the same string the cost, estimate and template lines use to
                ''' point at a category.
                ''' </summary>
                Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                ''' <summary>
                ''' IsActive is a flag column; rows are kept and marked rather than described by a
                ''' status id.
                ''' </summary>
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const COST_CATEGORY_BASE_TYPE_ID As String = "CostCategoryBaseTypeId"
                ''' <summary>
                ''' The value spells "MarkUp" with a capital U, the same as the job and template
                ''' mark-up columns.
                ''' </summary>
                Public Const ENFORCE_MARKUP As String = "EnforceMarkUp"
                ''' <summary>
                ''' A cost category has one MarkUp column, whereas JOB and JOB_TEMPLATE split
                ''' mark-up into five columns by kind.
                ''' </summary>
                Public Const MARKUP As String = "MarkUp"

                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class

        End Class

        Public Class COST_CENTRE
            ''' <summary>
            ''' Cost centres are linked to jobs through JOB_COST_CENTRE and to templates through
            ''' JOB_TEMPLATE_COST_CENTRE, each of which stores this table's key as CostCentreId.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[CostCentre]"

            Public Class FIELDS

                Public Const COST_CENTRE_ID As String = "CostCentreId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const IS_ACTIVE As String = "IsActive"
                ''' <summary>
                ''' SalesAccountId and PurchasesAccountId join the two WIP accounts below, making
                ''' four account columns per cost centre.
                ''' </summary>
                Public Const SALES_ACCOUNT_ID As String = "SalesAccountId"
                Public Const PURCHASES_ACCOUNT_ID As String = "PurchasesAccountId"
                ''' <summary>
                ''' The four account columns use the same names on JOB_GROUP.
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

        Public Class DEFAULTS
            ''' <summary>
            ''' The key and value columns are plain strings with no type column, so the meaning of
            ''' each value depends on its OptionKey.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[Defaults]"

            Public Class FIELDS

                ''' <summary>
                ''' Defaults is a key/value table, with one OptionValue per OptionKey.
                ''' </summary>
                Public Const OPTION_KEY As String = "OptionKey"
                ''' <summary>
                ''' OptionValue is one column for every option, whatever kind of setting it holds.
                ''' </summary>
                Public Const OPTION_VALUE As String = "OptionValue"
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class

        End Class

        Public Class JOB
            ''' <summary>
            ''' Many tables here refer to a job through a column named JobId, which matches this
            ''' table's key below.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[Job]"

            Public Class FIELDS

                ''' <summary>
                ''' "JobId" is spelled the same on PRE_INVOICE, JOB_JOURNAL_LINE, JOB_CONTRACT,
                ''' JOB_BUDGET, JOB_COST, JOB_COST_CENTRE, JOB_ESTIMATE, JOB_ESTIMATE_TEMPLATE and
                ''' JOB_STAGE. JOB_JOURNAL has no JobId; a journal reaches jobs through its lines.
                ''' </summary>
                Public Const JOB_ID As String = "JobId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                Public Const REMARKS As String = "Remarks"
                ''' <summary>
                ''' JobTemplateId matches the key of JOB_TEMPLATE, and many job columns repeat
                ''' template columns by name, such as AdvancedJob, JobPostByMethodId, the five
                ''' mark-ups, DaysQuoteAppliesFor, RetentionPolicyId, Ceiling, JobInvoicingMethodId
                ''' and JobGroupId.
                ''' </summary>
                Public Const JOB_TEMPLATE_ID As String = "JobTemplateId"
                Public Const SORT_CODE_ID As String = "SortCodeId"
                Public Const IS_ACTIVE As String = "IsActive"
                ''' <summary>
                ''' Both JOB and JOB_TEMPLATE store JobGroupId, the key of JOB_GROUP.
                ''' </summary>
                Public Const JOB_GROUP_ID As String = "JobGroupId"
                Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const CUSTOMER_ORDER_NUMBER As String = "CustomerOrderNumber"
                Public Const PRIORITY_ID As String = "PriorityId"
                Public Const STATUS_ID As String = "StatusId"
                Public Const JOB_POST_BY_METHOD_ID As String = "JobPostByMethodId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const ADVANCED_JOB As String = "AdvancedJob"
                Public Const DAYS_QUOTE_APPLIES_FOR As String = "DaysQuoteAppliesFor"
                ''' <summary>
                ''' StartDate, TargetCompletionDate and ActualCompletionDate are three distinct
                ''' columns; JOB_CONTRACT also has a StartDate, so joins with it need aliases.
                ''' </summary>
                Public Const START_DATE As String = "StartDate"
                Public Const TARGET_COMPLETION_DATE As String = "TargetCompletionDate"
                Public Const ACTUAL_COMPLETION_DATE As String = "ActualCompletionDate"
                ''' <summary>
                ''' JOB carries a TaxCodeId of its own, separate from the per-line TaxCodeId on
                ''' cost, estimate and pre-invoice lines.
                ''' </summary>
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                ''' <summary>
                ''' The five mark-up columns have the same names on JOB_TEMPLATE.
                ''' </summary>
                Public Const LABOUR_MARK_UP As String = "LabourMarkUp"
                Public Const MATERIAL_MARK_UP As String = "MaterialMarkUp"
                Public Const PURCHASE_MARK_UP As String = "PurchaseMarkUp"
                Public Const SUB_CONTRACT_MARK_UP As String = "SubContractMarkUp"
                Public Const EQUIPMENT_MARK_UP As String = "EquipmentMarkUp"
                ''' <summary>
                ''' ContractValue is a single amount on the job, while JOB_CONTRACT holds dated
                ''' links from a job to a ContractId.
                ''' </summary>
                Public Const CONTRACT_VALUE As String = "ContractValue"
                Public Const NOTES As String = "Notes"
                Public Const REMINDER_COUNT As String = "ReminderCount"
                ''' <summary>
                ''' The four Stop flags are separate columns, one for each kind of transaction
                ''' named.
                ''' </summary>
                Public Const STOP_ORDERS As String = "StopOrders"
                Public Const STOP_ESTIMATES As String = "StopEstimates"
                Public Const STOP_INVOICES As String = "StopInvoices"
                Public Const STOP_COSTS As String = "StopCosts"
                ''' <summary>
                ''' HoldReason is a column of its own, kept apart from the four Stop flags above it.
                ''' </summary>
                Public Const HOLD_REASON As String = "HoldReason"
                ''' <summary>
                ''' JobInvoicingMethodId, RetentionPolicyId and Ceiling are also listed on
                ''' JOB_TEMPLATE with the same strings.
                ''' </summary>
                Public Const JOB_INVOICING_METHOD_ID As String = "JobInvoicingMethodId"
                Public Const RETENTION_POLICY_ID As String = "RetentionPolicyId"
                ''' <summary>
                ''' A_ID holds the same value as RETENTION_POLICY_ID, so both resolve to the
                ''' RetentionPolicyId column.
                ''' </summary>
                Public Const A_ID As String = "RetentionPolicyId"
                ''' <summary>
                ''' Ceiling is spelled the same on JOB and JOB_TEMPLATE.
                ''' </summary>
                Public Const CEILING As String = "Ceiling"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"

                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class

        End Class

        ''' <summary>
        ''' Each row ties one JobId to one ContractId over a StartDate to EndDate span, with its own
        ''' JobContractId key.
        ''' </summary>
        Public Class JOB_CONTRACT
            Public Const TABLE_NAME As String = "[jc].[JobContract]"

            Public Class FIELDS

                Public Const JOB_CONTRACT_ID As String = "JobContractId"
                Public Const JOB_ID As String = "JobId"
                Public Const CONTRACT_ID As String = "ContractId"
                Public Const START_DATE As String = "StartDate"
                Public Const END_DATE As String = "EndDate"

            End Class

        End Class

        Public Class JOB_BUDGET
            ''' <summary>
            ''' Budget rows are keyed by job and then by the job-level cost centre and stage link
            ''' rows, not by the master cost centre or stage.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobBudget]"

            Public Class FIELDS

                Public Const JOB_BUDGET_ID As String = "JobBudgetId"
                Public Const JOB_ID As String = "JobId"
                ''' <summary>
                ''' JobCostCentreId and JobStageId match the key columns of JOB_COST_CENTRE and
                ''' JOB_STAGE, not CostCentreId or StageId.
                ''' </summary>
                Public Const JOB_COST_CENTRE_ID As String = "JobCostCentreId"
                Public Const JOB_STAGE_ID As String = "JobStageId"
                ''' <summary>
                ''' A budget row holds Cost and Revenue, whereas the cost, estimate and pre-invoice
                ''' lines use Cost and Charge.
                ''' </summary>
                Public Const COST As String = "Cost"
                Public Const REVENUE As String = "Revenue"

            End Class

        End Class

        Public Class JOB_COST
            ''' <summary>
            ''' Cost headers link to their lines through JobCostId, which JOB_COST_LINE declares
            ''' with the same string.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobCost]"

            Public Class FIELDS

                Public Const JOB_COST_ID As String = "JobCostId"
                Public Const JOB_ID As String = "JobId"
                Public Const JOB_COST_NUMBER As String = "JobCostNumber"
                Public Const REFERENCE As String = "Reference"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                ''' <summary>
                ''' The cost, estimate and estimate template headers each hold TotalCost and
                ''' TotalCharge, while PRE_INVOICE uses Total and InvoiceTotal instead.
                ''' </summary>
                Public Const TOTAL_COST As String = "TotalCost"
                Public Const TOTAL_CHARGE As String = "TotalCharge"
                ''' <summary>
                ''' There is one ForeignTotal here beside the two home-currency totals.
                ''' </summary>
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const NOTES As String = "Notes"
                ''' <summary>
                ''' Cost rows hold CostStatus as a column of its own.
                ''' </summary>
                Public Const COST_STATUS As String = "CostStatus"
                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const AUDIT_NO As String = "AuditNo"
                ''' <summary>
                ''' LocationId is listed on both the cost header and its lines, and likewise on the
                ''' estimate header and lines, so a header-to-line join must alias it.
                ''' </summary>
                Public Const LOCATION_ID As String = "LocationId"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
                Public Const CUSTOM_FIELDS As String = "CustomFields"

            End Class

        End Class

        ''' <summary>
        ''' This table and JOB_STAGE, JOB_TEMPLATE_COST_CENTRE and JOB_TEMPLATE_STAGE share one
        ''' shape: an owner id, a linked id and a Blocked flag.
        ''' </summary>
        Public Class JOB_COST_CENTRE
            ''' <summary>
            ''' Each row links one JobId to one CostCentreId, with Blocked marking that link.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobCostCentre]"

            Public Class FIELDS

                Public Const JOB_COST_CENTRE_ID As String = "JobCostCentreId"
                Public Const JOB_ID As String = "JobId"
                Public Const COST_CENTRE_ID As String = "CostCentreId"
                ''' <summary>
                ''' Blocked belongs to the link row, so the same cost centre can be blocked on one
                ''' job and open on another.
                ''' </summary>
                Public Const BLOCKED As String = "Blocked"

            End Class

        End Class

        Public Class JOB_COST_LINE
            ''' <summary>
            ''' Estimate and template lines list the same columns as these cost lines, apart from a
            ''' few noted on those tables.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobCostLine]"

            Public Class FIELDS

                Public Const JOB_COST_LINE_ID As String = "JobCostLineId"
                Public Const JOB_COST_ID As String = "JobCostId"
                ''' <summary>
                ''' JobLineTypeId is listed on the cost, estimate and estimate template lines with
                ''' the same spelling.
                ''' </summary>
                Public Const JOB_LINE_TYPE_ID As String = "JobLineTypeId"
                ''' <summary>
                ''' AccountId, ProductId, AssemblyId, SupplierId and StaffId are separate columns on
                ''' one line row.
                ''' </summary>
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const ASSEMBLY_ID As String = "AssemblyId"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const STAFF_ID As String = "StaffId"
                Public Const LINE_NO As String = "LineNo"
                ''' <summary>
                ''' TransactionNumber, GroupReference and Reference are three separate text columns.
                ''' </summary>
                Public Const TRANSACTION_NUMBER As String = "TransactionNumber"
                Public Const GROUP_REFERENCE As String = "GroupReference"
                Public Const REFERENCE As String = "Reference"
                Public Const DESCRIPTION As String = "Description"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                ''' <summary>
                ''' UnitOfMeasureFactor is stored on the line next to UnitOfMeasureId.
                ''' </summary>
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                ''' <summary>
                ''' LabourTypeId uses the name of the LabourType table declared at the end of this
                ''' file; LabourRateId sits beside it.
                ''' </summary>
                Public Const LABOUR_TYPE_ID As String = "LabourTypeId"
                Public Const LABOUR_RATE_ID As String = "LabourRateId"
                ''' <summary>
                ''' The cost, estimate and template lines use StageId and CostCentreId, whereas
                ''' JOB_BUDGET uses JobStageId and JobCostCentreId.
                ''' </summary>
                Public Const STAGE_ID As String = "StageId"
                Public Const COST_CENTRE_ID As String = "CostCentreId"
                ''' <summary>
                ''' Quantity, UnitCost, Cost, UnitCharge and Charge are all stored columns, so unit
                ''' and extended values are kept side by side.
                ''' </summary>
                Public Const QUANTITY As String = "Quantity"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const COST As String = "Cost"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const CHARGE As String = "Charge"
                Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                Public Const TAX As String = "Tax"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                ''' <summary>
                ''' Cost lines list ForeignUnitCost, ForeignCost and ForeignTax, but no foreign
                ''' charge column, while PRE_INVOICE_LINE lists ForeignCharge.
                ''' </summary>
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_COST As String = "ForeignCost"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                Public Const NOTES As String = "Notes"
                Public Const RECORD_STAMP As String = "RecordStamp"
                Public Const CUSTOM_FIELDS As String = "CustomFields"

            End Class

        End Class

        Public Class JOB_ESTIMATE
            ''' <summary>
            ''' Estimate headers link to their lines through JobEstimateId, the same string on
            ''' JOB_ESTIMATE_LINE.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobEstimate]"

            Public Class FIELDS

                Public Const JOB_ESTIMATE_ID As String = "JobEstimateId"
                Public Const JOB_ID As String = "JobId"
                Public Const JOB_ESTIMATE_NUMBER As String = "JobEstimateNumber"
                Public Const REFERENCE As String = "Reference"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const TOTAL_COST As String = "TotalCost"
                Public Const TOTAL_CHARGE As String = "TotalCharge"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                ''' <summary>
                ''' JobEstimateStatusId and EstimateStatus below are two distinct columns, so keep
                ''' them apart.
                ''' </summary>
                Public Const JOB_ESTIMATE_STATUS_ID As String = "JobEstimateStatusId"
                Public Const NOTES As String = "Notes"
                Public Const ESTIMATE_STATUS As String = "EstimateStatus"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
                Public Const CUSTOM_FIELDS As String = "CustomFields"

            End Class

        End Class

        Public Class JOB_ESTIMATE_LINE
            Public Const TABLE_NAME As String = "[jc].[JobEstimateLine]"

            Public Class FIELDS

                Public Const JOB_ESTIMATE_LINE_ID As String = "JobEstimateLineId"
                Public Const JOB_ESTIMATE_ID As String = "JobEstimateId"
                Public Const JOB_LINE_TYPE_ID As String = "JobLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                ''' <summary>
                ''' AssemblyId appears among the cost and estimate line columns, but not among the
                ''' estimate template line columns.
                ''' </summary>
                Public Const ASSEMBLY_ID As String = "AssemblyId"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const STAFF_ID As String = "StaffId"
                Public Const LINE_NO As String = "LineNo"
                Public Const TRANSACTION_NUMBER As String = "TransactionNumber"
                Public Const GROUP_REFERENCE As String = "GroupReference"
                Public Const REFERENCE As String = "Reference"
                Public Const DESCRIPTION As String = "Description"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                Public Const LABOUR_TYPE_ID As String = "LabourTypeId"
                Public Const LABOUR_RATE_ID As String = "LabourRateId"
                Public Const STAGE_ID As String = "StageId"
                Public Const COST_CENTRE_ID As String = "CostCentreId"
                Public Const QUANTITY As String = "Quantity"
                ''' <summary>
                ''' Of the line tables in this file, only estimate lines have an Outstanding column.
                ''' </summary>
                Public Const OUTSTANDING As String = "Outstanding"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const COST As String = "Cost"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const CHARGE As String = "Charge"
                Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                Public Const TAX As String = "Tax"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_COST As String = "ForeignCost"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                Public Const NOTES As String = "Notes"
                Public Const RECORD_STAMP As String = "RecordStamp"
                Public Const CUSTOM_FIELDS As String = "CustomFields"

            End Class

        End Class

        Public Class JOB_ESTIMATE_TEMPLATE
            ''' <summary>
            ''' Template headers link to their lines through JobEstimateTemplateId, the same string
            ''' on JOB_ESTIMATE_TEMPLATE_LINE.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobEstimateTemplate]"

            Public Class FIELDS

                Public Const JOB_ESTIMATE_TEMPLATE_ID As String = "JobEstimateTemplateId"
                ''' <summary>
                ''' The estimate template header carries JobId, just as the estimate header does.
                ''' </summary>
                Public Const JOB_ID As String = "JobId"
                Public Const JOB_ESTIMATE_TEMPLATE_NUMBER As String = "JobEstimateTemplateNumber"
                Public Const REFERENCE As String = "Reference"
                Public Const DESCRIPTION As String = "Description"
                Public Const USER_ID As String = "UserId"
                Public Const TOTAL_COST As String = "TotalCost"
                Public Const TOTAL_CHARGE As String = "TotalCharge"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const NOTES As String = "Notes"
                ''' <summary>
                ''' The template header has IsActive where the cost and estimate headers have
                ''' IsPosted.
                ''' </summary>
                Public Const IS_ACTIVE As String = "IsActive"
                ''' <summary>
                ''' IsFixedCost and IsFixedCharge are separate flags.
                ''' </summary>
                Public Const IS_FIXED_COST As String = "IsFixedCost"
                Public Const IS_FIXED_CHARGE As String = "IsFixedCharge"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
                Public Const CUSTOM_FIELDS As String = "CustomFields"

            End Class

        End Class

        Public Class JOB_ESTIMATE_TEMPLATE_LINE
            Public Const TABLE_NAME As String = "[jc].[JobEstimateTemplateLine]"

            Public Class FIELDS

                Public Const JOB_ESTIMATE_TEMPLATE_LINE_ID As String = "JobEstimateTemplateLineId"
                Public Const JOB_ESTIMATE_TEMPLATE_ID As String = "JobEstimateTemplateId"
                Public Const JOB_LINE_TYPE_ID As String = "JobLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const STAFF_ID As String = "StaffId"
                Public Const LINE_NO As String = "LineNo"
                Public Const TRANSACTION_NUMBER As String = "TransactionNumber"
                Public Const GROUP_REFERENCE As String = "GroupReference"
                Public Const REFERENCE As String = "Reference"
                Public Const DESCRIPTION As String = "Description"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                ''' <summary>
                ''' StageId and CostCentreId come before the labour columns here, unlike the cost
                ''' and estimate lines; the order of the constants has no effect, since each is used
                ''' by name.
                ''' </summary>
                Public Const STAGE_ID As String = "StageId"
                Public Const COST_CENTRE_ID As String = "CostCentreId"
                Public Const LABOUR_TYPE_ID As String = "LabourTypeId"
                Public Const LABOUR_RATE_ID As String = "LabourRateId"
                Public Const QUANTITY As String = "Quantity"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const COST As String = "Cost"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const CHARGE As String = "Charge"
                Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                Public Const TAX As String = "Tax"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_COST As String = "ForeignCost"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                Public Const NOTES As String = "Notes"
                Public Const RECORD_STAMP As String = "RecordStamp"
                Public Const CUSTOM_FIELDS As String = "CustomFields"

            End Class

        End Class

        Public Class JOB_EXTENDED_PROPERTY
            ''' <summary>
            ''' ObjectId is the same string as on the two pre-invoice extended property tables.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobExtendedProperty]"

            Public Class FIELDS
                ''' <summary>
                ''' ObjectId is the only column name listed for this table.
                ''' </summary>
                Public Const OBJECT_ID As String = "ObjectId"
            End Class

        End Class

        Public Class JOB_GROUP
            ''' <summary>
            ''' JOB_GROUP's four account columns match COST_CENTRE's, so code can read either
            ''' table's accounts with the same column names.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobGroup]"

            Public Class FIELDS

                Public Const JOB_GROUP_ID As String = "JobGroupId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const SALES_ACCOUNT_ID As String = "SalesAccountId"
                Public Const PURCHASES_ACCOUNT_ID As String = "PurchasesAccountId"
                Public Const CLOSING_WIP_ACCOUNT_ID As String = "ClosingWIPAccountId"
                Public Const BALANCE_SHEET_WIP_ACCOUNT_ID As String = "BalanceSheetWIPAccountId"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class

        End Class

        Public Class JOB_STAGE
            ''' <summary>
            ''' Each row links one JobId to one StageId, with Blocked applying to that pairing only.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobStage]"

            Public Class FIELDS

                Public Const JOB_STAGE_ID As String = "JobStageId"
                Public Const JOB_ID As String = "JobId"
                Public Const STAGE_ID As String = "StageId"
                Public Const BLOCKED As String = "Blocked"

            End Class

        End Class

        Public Class JOB_TEMPLATE
            ''' <summary>
            ''' JOB_TEMPLATE lists the job-level setting columns that JOB repeats, but none of the
            ''' per-job dates, customer or status columns.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobTemplate]"

            Public Class FIELDS

                Public Const JOB_TEMPLATE_ID As String = "JobTemplateId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const ADVANCED_JOB As String = "AdvancedJob"
                Public Const JOB_POST_BY_METHOD_ID As String = "JobPostByMethodId"
                Public Const LABOUR_MARK_UP As String = "LabourMarkUp"
                Public Const MATERIAL_MARK_UP As String = "MaterialMarkUp"
                Public Const PURCHASE_MARK_UP As String = "PurchaseMarkUp"
                Public Const SUB_CONTRACT_MARK_UP As String = "SubContractMarkUp"
                Public Const EQUIPMENT_MARK_UP As String = "EquipmentMarkUp"
                Public Const DAYS_QUOTE_APPLIES_FOR As String = "DaysQuoteAppliesFor"
                Public Const RETENTION_POLICY_ID As String = "RetentionPolicyId"
                Public Const CEILING As String = "Ceiling"
                Public Const JOB_INVOICING_METHOD_ID As String = "JobInvoicingMethodId"
                Public Const JOB_GROUP_ID As String = "JobGroupId"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class

        End Class

        Public Class JOB_TEMPLATE_COST_CENTRE
            ''' <summary>
            ''' This table pairs a template with a cost centre through JobTemplateId and
            ''' CostCentreId, mirroring JOB_COST_CENTRE for jobs.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobTemplateCostCentre]"

            Public Class FIELDS

                Public Const JOB_TEMPLATE_COST_CENTRE_ID As String = "JobTemplateCostCentreId"
                Public Const JOB_TEMPLATE_ID As String = "JobTemplateId"
                Public Const COST_CENTRE_ID As String = "CostCentreId"
                Public Const BLOCKED As String = "Blocked"

            End Class

        End Class

        Public Class JOB_TEMPLATE_STAGE
            ''' <summary>
            ''' This table pairs a template with a stage through JobTemplateId and StageId,
            ''' mirroring JOB_STAGE for jobs.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[JobTemplateStage]"

            Public Class FIELDS

                Public Const JOB_TEMPLATE_STAGE_ID As String = "JobTemplateStageId"
                Public Const JOB_TEMPLATE_ID As String = "JobTemplateId"
                Public Const STAGE_ID As String = "StageId"
                Public Const BLOCKED As String = "Blocked"

            End Class

        End Class

        Partial Public Class LABOUR_TYPE
            ''' <summary>
            ''' This part declares only the LabourType table name and lists no column names.
            ''' </summary>
            Public Const TABLE_NAME As String = "[jc].[LabourType]"
        End Class
    End Class
End Class
End Namespace
