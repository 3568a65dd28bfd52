' Holds the database routine names and parameter names that data-access code needs to call the
' job-costing routines, so each name is written in exactly one place. FUNCTIONS and STORED_PROCS
' each nest one class per routine, which pairs a ROUTINE_NAME with a PARAMETERS class listing the
' names that routine accepts. Each routine name is schema-qualified and bracket-quoted, and every
' parameter name carries the leading @ that SQL Server parameters use. Because every member is a
' Const, its value is compiled into each caller as a literal, so a renamed routine or parameter
' only reaches assemblies rebuilt against this one.
Namespace Core.Data.Constants

    Partial Public Class JC

        ''' <summary>
        ''' Groups the routines kept apart as functions, as opposed to those under STORED_PROCS; the
        ''' layout is the same, with one class per routine holding ROUTINE_NAME and a nested
        ''' PARAMETERS.
        ''' </summary>
        Public Class FUNCTIONS
            ''' <summary>
            ''' Takes a transaction key and a processing date; both parameter names below must be
            ''' supplied under exactly these spellings, since the routine matches them by name.
            ''' </summary>
            Public Class OFFSET_AGING_DIFFERENCE
                ''' <summary>
                ''' Every routine name in this file sits in the [jc] schema, and the square brackets
                ''' let the text be used as-is where a quoted identifier is expected.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[jc].[OffsetAgingDifference]"
                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const PROCESSING_DATE As String = "@ProcessingDate"
                End Class
            End Class
            ''' <summary>
            ''' Takes one rate key plus two check switches, so a caller can ask for either check or
            ''' both in one call with the same rate key.
            ''' </summary>
            Public Class LABOUR_RATE_REFERENCE
                Public Const ROUTINE_NAME As String = "[jc].[LabourRateReference]"
                Public Class PARAMETERS
                    Public Const LABOUR_RATE_ID As String = "@LabourRateId"
                    ''' <summary>
                    ''' CHECK_JOB and CHECK_SERVICE are separate parameters, so each switch is
                    ''' passed on its own rather than as one combined value.
                    ''' </summary>
                    Public Const CHECK_JOB As String = "@CheckJob"
                    Public Const CHECK_SERVICE As String = "@CheckService"
                End Class
            End Class
            ''' <summary>
            ''' Takes a last-read timestamp together with a start and end date, so the routine is
            ''' asked about one date window relative to when data was last read.
            ''' </summary>
            Public Class JOB_SCHEDULER_NEEDS_REFRESH
                Public Const ROUTINE_NAME As String = "[jc].[JobSchedulerNeedsRefresh]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' LAST_READ_DATE is distinct from the window bounds below; swapping it with
                    ''' START_DATE would still bind, because all three are dates by name, but would
                    ''' ask a different question.
                    ''' </summary>
                    Public Const LAST_READ_DATE As String = "@LastReadDate"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class
        End Class

        Partial Public Class STORED_PROCS
            ''' <summary>
            ''' Unlike the merge routines further down, this import takes no APPLICATION_KEY or
            ''' audit parameters, only the link keys, the date range and a code.
            ''' </summary>
            Public Class IMPORT_JOB_CONTRACT
                Public Const ROUTINE_NAME As String = "[jc].[importJobContract]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' JOB_CONTRACT_ID keys the link record itself, while JOB_ID and CONTRACT_ID
                    ''' name the two records it joins; the three must not be interchanged.
                    ''' </summary>
                    Public Const JOB_CONTRACT_ID As String = "@JobContractId"
                    Public Const JOB_ID As String = "@JobId"
                    Public Const CONTRACT_ID As String = "@ContractId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const CODE As String = "@Code"
                End Class
            End Class
            Public Class GET_JOB_APPOINTMENT_SCHEDULER
                Public Const ROUTINE_NAME As String = "[jc].[getJobAppointmentScheduler]"
                Public Class PARAMETERS
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' This header routine and GET_JOB_SAVED_TRANSACTION_LINES below take the identical
            ''' three parameter names, so one job key and date window can be reused for both calls
            ''' to get headers and lines for the same set.
            ''' </summary>
            Public Class GET_JOB_SAVED_TRANSACTION_HEADER
                Public Const ROUTINE_NAME As String = "[jc].[getJobSavedTransactionHeader]"
                Public Class PARAMETERS
                    Public Const JOB_ID As String = "@JobId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class
            ''' <summary>
            ''' Parameter names match GET_JOB_SAVED_TRANSACTION_HEADER one for one; if a parameter
            ''' is added to one of the pair, the other class does not change with it.
            ''' </summary>
            Public Class GET_JOB_SAVED_TRANSACTION_LINES
                Public Const ROUTINE_NAME As String = "[jc].[getJobSavedTransactionLines]"
                Public Class PARAMETERS
                    Public Const JOB_ID As String = "@JobId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' Each delete routine in this group takes just the single key of the record to remove.
            ''' </summary>
            Public Class DELETE_COSTED_INVOICE
                Public Const ROUTINE_NAME As String = "[jc].[deleteCostedInvoice]"
                Public Class PARAMETERS
                    Public Const COSTED_INVOICE_ID As String = "@CostedInvoiceId"
                End Class
            End Class
            ''' <summary>
            ''' Removes one costed invoice line by its own key, leaving the header deletion to
            ''' DELETE_COSTED_INVOICE.
            ''' </summary>
            Public Class DELETE_COSTED_INVOICE_LINE
                Public Const ROUTINE_NAME As String = "[jc].[deleteCostedInvoiceLine]"
                Public Class PARAMETERS
                    Public Const COSTED_INVOICE_LINE_ID As String = "@CostedInvoiceLineId"
                End Class
            End Class
            ''' <summary>
            ''' Credit deletion follows the same shape as costed invoice deletion: a header routine
            ''' keyed by JOB_CREDIT_ID and a separate line routine.
            ''' </summary>
            Public Class DELETE_JOB_CREDIT
                Public Const ROUTINE_NAME As String = "[jc].[deleteJobCredit]"
                Public Class PARAMETERS
                    Public Const JOB_CREDIT_ID As String = "@JobCreditId"
                End Class
            End Class
            ''' <summary>
            ''' Takes only the line key; the parent credit is not passed, so the line key alone has
            ''' to identify the row.
            ''' </summary>
            Public Class DELETE_JOB_CREDIT_LINE
                Public Const ROUTINE_NAME As String = "[jc].[deleteJobCreditLine]"
                Public Class PARAMETERS
                    Public Const JOB_CREDIT_LINE_ID As String = "@JobCreditLineId"
                End Class
            End Class

            Public Class GET_COSTED_INVOICE
                Public Const ROUTINE_NAME As String = "[jc].[getCostedInvoice]"
                Public Class PARAMETERS
                    Public Const COSTED_INVOICE_ID As String = "@CostedInvoiceId"
                End Class
            End Class
            Public Class GET_JOB_CREDIT
                Public Const ROUTINE_NAME As String = "[jc].[getJobCredit]"
                Public Class PARAMETERS
                    Public Const JOB_CREDIT_ID As String = "@JobCreditId"
                End Class
            End Class
            ''' <summary>
            ''' Takes the full credit header in one call: identity and numbering, source
            ''' transaction, dates, retention, local and foreign totals, currency, delivery,
            ''' customer address fields, batch position and audit values. Apart from its own key and
            ''' number, it shares every parameter name with MERGE_COSTED_INVOICE and
            ''' MERGE_PRE_INVOICE and adds SOURCE_TRANSACTION_ID and SOURCE_TRANSACTION_TYPE_ID.
            ''' </summary>
            Public Class MERGE_JOB_CREDIT
                Public Const ROUTINE_NAME As String = "[jc].[mergeJobCredit]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Declared without As String, unlike its siblings; its value is still the same
                    ''' kind of @-prefixed parameter name.
                    ''' </summary>
                    Public Const JOB_CREDIT_ID = "@JobCreditId"
                    Public Const JOB_CREDIT_NUMBER As String = "@JobCreditNumber"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const JOB_ID As String = "@JobId"
                    ''' <summary>
                    ''' The source transaction is passed as a key plus a type key, so both are
                    ''' needed to say which kind of record the key refers to.
                    ''' </summary>
                    Public Const SOURCE_TRANSACTION_ID As String = "@SourceTransactionId"
                    Public Const SOURCE_TRANSACTION_TYPE_ID As String = "@SourceTransactionTypeId"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    ''' <summary>
                    ''' AGING_DATE is a separate parameter from TRANSACTION_DATE, so the two dates
                    ''' can differ for the same credit.
                    ''' </summary>
                    Public Const AGING_DATE As String = "@AgingDate"
                    Public Const USER_ID As String = "@UserId"
                    Public Const IS_POSTED As String = "@IsPosted"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                    ''' <summary>
                    ''' The retention parameters come as a set: a committed switch, a due date, a
                    ''' tax code, an amount, its tax and a committed amount, with foreign
                    ''' counterparts for the amount and tax further down.
                    ''' </summary>
                    Public Const RETENTION_COMMITTED As String = "@RetentionCommitted"
                    Public Const RETENTION_DUE_DATE As String = "@RetentionDueDate"
                    Public Const RETENTION_TAX_CODE_ID As String = "@RetentionTaxCodeId"
                    Public Const RETENTION_AMOUNT As String = "@RetentionAmount"
                    Public Const RETENTION_TAX As String = "@RetentionTax"
                    Public Const RETENTION_COMMITTED_AMOUNT As String = "@RetentionCommittedAmount"

                    ''' <summary>
                    ''' TOTAL and INVOICE_TOTAL are both passed, and each has a FOREIGN_
                    ''' counterpart, so every amount here travels in both local and foreign form.
                    ''' </summary>
                    Public Const TOTAL As String = "@Total"
                    Public Const INVOICE_TOTAL As String = "@InvoiceTotal"
                    Public Const FOREIGN_RETENTION_AMOUNT As String = "@ForeignRetentionAmount"
                    Public Const FOREIGN_RETENTION_TAX As String = "@ForeignRetentionTax"

                    Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
                    Public Const FOREIGN_INVOICE_TOTAL As String = "@ForeignInvoiceTotal"

                    ''' <summary>
                    ''' The currency key, the exchange rate and a flag saying whether that rate is
                    ''' fixed travel together, alongside the local and foreign amount pairs above.
                    ''' </summary>
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "@ExchangeRate"

                    ''' <summary>
                    ''' Both a delivery address key and free-text delivery instructions are
                    ''' parameters, in addition to the individual address fields below.
                    ''' </summary>
                    Public Const DELIVERY_ADDRESS_ID As String = "@DeliveryAddressId"
                    Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions"

                    Public Const NOTES As String = "@Notes"
                    ''' <summary>
                    ''' Customer name, street, suburb, state, post code, country and tax number are
                    ''' passed as separate values, not only as keys, so the routine receives the
                    ''' text as the caller holds it.
                    ''' </summary>
                    Public Const CUSTOMER_NAME As String = "@CustomerName"
                    Public Const STREET As String = "@Street"
                    Public Const SUBURB As String = "@Suburb"
                    Public Const STATE As String = "@State"
                    Public Const POST_CODE As String = "@PostCode"
                    Public Const COUNTRY As String = "@Country"
                    Public Const TAX_NUMBER As String = "@TaxNumber"

                    ''' <summary>
                    ''' BATCH_NO and SEQUENCE_NO give the record's batch and its position within it;
                    ''' the same pair appears on the costed invoice, pre-invoice and journal merges.
                    ''' </summary>
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"

                    ''' <summary>
                    ''' LAST_MODIFIED_BY and LAST_MODIFIED_ON appear on every header merge and on
                    ''' SPLIT_JOB_RETENTION, but not on any line merge.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    ''' <summary>
                    ''' APPLICATION_KEY is a parameter of every merge and split routine in this
                    ''' file.
                    ''' </summary>
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class
            End Class
            ''' <summary>
            ''' Merges one credit line; JOB_CREDIT_ID ties it to its header, and SOURCE_LINE_ID
            ''' refers back to a line of the source transaction.
            ''' </summary>
            Public Class MERGE_JOB_CREDIT_LINE
                Public Const ROUTINE_NAME As String = "[jc].[mergeJobCreditLine]"
                Public Class PARAMETERS
                    Public Const JOB_CREDIT_LINE_ID As String = "@JobCreditLineId"
                    Public Const JOB_CREDIT_ID As String = "@JobCreditId"
                    Public Const SOURCE_LINE_ID As String = "@SourceLineId"
                    ''' <summary>
                    ''' LINE_NO is passed explicitly, so line order within a credit comes from the
                    ''' caller.
                    ''' </summary>
                    Public Const LINE_NO As String = "@LineNo"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                    ''' <summary>
                    ''' A line can refer to an estimate line and to a posted cost line through two
                    ''' separate keys.
                    ''' </summary>
                    Public Const JOB_ESTIMATE_LINE_ID As String = "@JobEstimateLineId"
                    Public Const POST_COST_LINE_ID As String = "@PostCostLineId"
                    ''' <summary>
                    ''' Quantity comes in three forms: actual, claimed and estimated. Cost and
                    ''' charge below follow the same three-way split plus a unit figure, each with a
                    ''' FOREIGN_ twin.
                    ''' </summary>
                    Public Const QUANTITY As String = "@Quantity"
                    Public Const CLAIMED_QUANTITY As String = "@ClaimedQuantity"
                    Public Const ESTIMATED_QUANTITY As String = "@EstimatedQuantity"

                    ''' <summary>
                    ''' Cost fields: unit cost, cost, claimed cost and estimated cost, then the same
                    ''' four as foreign amounts, for eight parameters in all.
                    ''' </summary>
                    Public Const UNIT_COST As String = "@UnitCost"
                    Public Const COST As String = "@Cost"
                    Public Const CLAIMED_COST As String = "@ClaimedCost"
                    Public Const ESTIMATED_COST As String = "@EstimatedCost"
                    Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
                    Public Const FOREIGN_COST As String = "@ForeignCost"
                    Public Const FOREIGN_CLAIMED_COST As String = "@ForeignClaimedCost"
                    Public Const FOREIGN_ESTIMATED_COST As String = "@ForeignEstimatedCost"

                    ''' <summary>
                    ''' Charge fields mirror the cost fields exactly, again four local and four
                    ''' foreign.
                    ''' </summary>
                    Public Const UNIT_CHARGE As String = "@UnitCharge"
                    Public Const CHARGE As String = "@Charge"
                    Public Const CLAIMED_CHARGE As String = "@ClaimedCharge"
                    Public Const ESTIMATED_CHARGE As String = "@EstimatedCharge"
                    Public Const FOREIGN_UNIT_CHARGE As String = "@ForeignUnitCharge"
                    Public Const FOREIGN_CHARGE As String = "@ForeignCharge"
                    Public Const FOREIGN_CLAIMED_CHARGE As String = "@ForeignClaimedCharge"
                    Public Const FOREIGN_ESTIMATED_CHARGE As String = "@ForeignEstimatedCharge"

                    ''' <summary>
                    ''' Tax is passed as a tax code key plus tax and foreign tax, and line totals in
                    ''' both currencies follow.
                    ''' </summary>
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const TAX As String = "@Tax"
                    Public Const FOREIGN_TAX As String = "@ForeignTax"
                    Public Const TOTAL As String = "@Total"
                    Public Const FOREIGN_TOTAL As String = "@ForeignTotal"

                    ''' <summary>
                    ''' The credit line takes notes and APPLICATION_KEY but no audit or batch
                    ''' values, which stay on the header.
                    ''' </summary>
                    Public Const NOTES As String = "@Notes"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
            ''' <summary>
            ''' The class name and the routine name differ ("[jc].[splitRetention]"); callers get
            ''' the routine from ROUTINE_NAME, so the string is what counts.
            ''' </summary>
            Public Class SPLIT_JOB_RETENTION
                Public Const ROUTINE_NAME As String = "[jc].[splitRetention]"
                Public Class PARAMETERS
                    Public Const RETENTION_ID As String = "@RetentionId"
                    ''' <summary>
                    ''' DUE_ON and SPLIT_DUE_ON are two separate dates, and SPLIT_AMOUNT travels
                    ''' with them, so the caller passes the amount together with a due date for each
                    ''' part.
                    ''' </summary>
                    Public Const DUE_ON As String = "@DueOn"
                    Public Const SPLIT_DUE_ON As String = "@SplitDueOn"
                    Public Const SPLIT_AMOUNT As String = "@SplitAmount"
                    ''' <summary>
                    ''' Split carries the same audit and application key parameters as the header
                    ''' merges, though it has no key of its own besides RETENTION_ID.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
            ''' <summary>
            ''' Like the saved-transaction pair, this history header and
            ''' GET_JOB_INVOICE_CREDIT_HISTORY_LINES take the same job key and date window by the
            ''' same names.
            ''' </summary>
            Public Class GET_JOB_INVOICE_CREDIT_HISTORY_HEADER
                Public Const ROUTINE_NAME As String = "[jc].[getJobInvoiceCreditHistoryHeader]"
                Public Class PARAMETERS
                    Public Const JOB_ID As String = "@JobId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class
            ''' <summary>
            ''' Same three parameter names as the history header, so the two calls can share one set
            ''' of values.
            ''' </summary>
            Public Class GET_JOB_INVOICE_CREDIT_HISTORY_LINES
                Public Const ROUTINE_NAME As String = "[jc].[getJobInvoiceCreditHistoryLines]"
                Public Class PARAMETERS
                    Public Const JOB_ID As String = "@JobId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class
            ''' <summary>
            ''' Removes one material row by its own key.
            ''' </summary>
            Public Class DELETE_JOB_COST_MATERIAL
                Public Const ROUTINE_NAME As String = "[jc].[deleteJobCostMaterial]"
                Public Class PARAMETERS
                    Public Const JOB_COST_MATERIAL_ID As String = "@JobCostMaterialId"
                End Class
            End Class
            ''' <summary>
            ''' A material row hangs off a cost header and one of its lines (JOB_COST_ID,
            ''' JOB_COST_LINE_ID), and carries a tree level with assembly component and parent
            ''' component keys to place it within an assembly.
            ''' </summary>
            Public Class MERGE_JOB_COST_MATERIAL
                Public Const ROUTINE_NAME As String = "[jc].[mergeJobCostMaterial]"
                Public Class PARAMETERS
                    Public Const JOB_COST_MATERIAL_ID As String = "@JobCostMaterialId"
                    Public Const JOB_COST_ID As String = "@JobCostId"
                    Public Const JOB_COST_LINE_ID As String = "@JobCostLineId"
                    Public Const LINE_NO As String = "@LineNo"
                    Public Const TREE_LEVEL As String = "@TreeLevel"
                    Public Const COMPONENT_ITEM_TYPE_ID As String = "@ComponentItemTypeId"
                    Public Const ASSEMBLY_COMPONENT_ID As String = "@AssemblyComponentId"
                    Public Const ASSEMBLY_PARENT_COMPONENT_ID As String = "@AssemblyParentComponentId"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                    ''' <summary>
                    ''' A unit of measure key and its factor are passed together with both QUANTITY
                    ''' and BASE_QUANTITY, so the caller supplies both quantities and the factor.
                    ''' </summary>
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
            ''' Another case where the class name and the routine name
            ''' ("[jc].[getRetentionHistory]") differ; only the string reaches the database.
            ''' </summary>
            Public Class GET_JOB_RETENTION_HISTORY
                Public Const ROUTINE_NAME As String = "[jc].[getRetentionHistory]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Filters retention history by job key only; no date window is taken.
                    ''' </summary>
                    Public Const JOB_ID As String = "@JobId"
                End Class
            End Class
            ''' <summary>
            ''' Has no PARAMETERS class, so the routine is called with no named parameters from
            ''' here.
            ''' </summary>
            Public Class GET_RETENTIONS_WIZARD
                Public Const ROUTINE_NAME As String = "[jc].[getRetentionsWizard]"
            End Class
            ''' <summary>
            ''' Takes only a job key; no date or invoice key is passed.
            ''' </summary>
            Public Class GET_NEW_COSTED_INVOICE_LINES
                Public Const ROUTINE_NAME As String = "[jc].[getNewCostedInvoiceLines]"
                Public Class PARAMETERS
                    Public Const JOB_ID As String = "@JobId"
                End Class
            End Class
            ''' <summary>
            ''' Merges a costed invoice header; its parameter names match MERGE_PRE_INVOICE one for
            ''' one apart from the invoice key and number, so the two calls can be built the same
            ''' way.
            ''' </summary>
            Public Class MERGE_COSTED_INVOICE
                Public Const ROUTINE_NAME As String = "[jc].[mergeCostedInvoice]"
                Public Class PARAMETERS
                    Public Const COSTED_INVOICE_ID As String = "@CostedInvoiceId"
                    Public Const COSTED_INVOICE_NUMBER As String = "@CostedInvoiceNumber"
                    Public Const JOB_ID As String = "@JobId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const AGING_DATE As String = "@AgingDate"
                    Public Const USER_ID As String = "@UserId"
                    Public Const IS_POSTED As String = "@IsPosted"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                    Public Const RETENTION_COMMITTED As String = "@RetentionCommitted"
                    ''' <summary>
                    ''' Here RETENTION_COMMITTED_AMOUNT sits next to RETENTION_COMMITTED rather than
                    ''' at the end of the retention group; the string values are the same as on the
                    ''' credit merge.
                    ''' </summary>
                    Public Const RETENTION_COMMITTED_AMOUNT As String = "@RetentionCommittedAmount"
                    Public Const RETENTION_DUE_DATE As String = "@RetentionDueDate"
                    Public Const RETENTION_AMOUNT As String = "@RetentionAmount"
                    Public Const RETENTION_TAX_CODE_ID As String = "@RetentionTaxCodeId"
                    Public Const RETENTION_TAX As String = "@RetentionTax"

                    ''' <summary>
                    ''' Local totals, then foreign retention and totals; each local amount has a
                    ''' FOREIGN_ counterpart.
                    ''' </summary>
                    Public Const TOTAL As String = "@Total"
                    Public Const INVOICE_TOTAL As String = "@InvoiceTotal"
                    Public Const FOREIGN_RETENTION_AMOUNT As String = "@ForeignRetentionAmount"
                    Public Const FOREIGN_RETENTION_TAX As String = "@ForeignRetentionTax"
                    Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
                    Public Const FOREIGN_INVOICE_TOTAL As String = "@ForeignInvoiceTotal"

                    ''' <summary>
                    ''' Currency key, fixed-rate flag and rate, the same three strings as on the
                    ''' credit and pre-invoice merges.
                    ''' </summary>
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "@ExchangeRate"

                    ''' <summary>
                    ''' Delivery key and instructions, then the customer name, address and tax
                    ''' number as separate text values, followed by notes.
                    ''' </summary>
                    Public Const DELIVERY_ADDRESS_ID As String = "@DeliveryAddressId"
                    Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions"
                    Public Const CUSTOMER_NAME As String = "@CustomerName"
                    Public Const STREET As String = "@Street"
                    Public Const SUBURB As String = "@Suburb"
                    Public Const STATE As String = "@State"
                    Public Const POST_CODE As String = "@PostCode"
                    Public Const COUNTRY As String = "@Country"
                    Public Const TAX_NUMBER As String = "@TaxNumber"
                    Public Const NOTES As String = "@Notes"

                    ''' <summary>
                    ''' Batch and sequence numbers, matching the credit and pre-invoice merges.
                    ''' </summary>
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"

                    ''' <summary>
                    ''' Audit and application key values close the header, the same three strings as
                    ''' every other header merge.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class
            End Class
            ''' <summary>
            ''' Merges a costed invoice line; its parameters match MERGE_JOB_CREDIT_LINE except that
            ''' COST_IS_INVOICED takes the place of SOURCE_LINE_ID.
            ''' </summary>
            Public Class MERGE_COSTED_INVOICE_LINE
                Public Const ROUTINE_NAME As String = "[jc].[mergeCostedInvoiceLine]"
                Public Class PARAMETERS
                    Public Const COSTED_INVOICE_LINE_ID As String = "@CostedInvoiceLineId"
                    Public Const COSTED_INVOICE_ID As String = "@CostedInvoiceId"
                    Public Const LINE_NO As String = "@LineNo"
                    ''' <summary>
                    ''' COST_IS_INVOICED is the one per-line flag here; credit and pre-invoice lines
                    ''' have no such parameter.
                    ''' </summary>
                    Public Const COST_IS_INVOICED As String = "@CostIsInvoiced"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                    Public Const JOB_ESTIMATE_LINE_ID As String = "@JobEstimateLineId"
                    Public Const POST_COST_LINE_ID As String = "@PostCostLineId"
                    ''' <summary>
                    ''' Actual, claimed and estimated quantities, with cost and charge each
                    ''' following the same three-way split plus unit figures and foreign twins.
                    ''' </summary>
                    Public Const QUANTITY As String = "@Quantity"
                    Public Const CLAIMED_QUANTITY As String = "@ClaimedQuantity"
                    Public Const ESTIMATED_QUANTITY As String = "@EstimatedQuantity"
                    Public Const UNIT_COST As String = "@UnitCost"
                    Public Const COST As String = "@Cost"
                    Public Const CLAIMED_COST As String = "@ClaimedCost"
                    Public Const ESTIMATED_COST As String = "@EstimatedCost"
                    Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
                    Public Const FOREIGN_COST As String = "@ForeignCost"
                    Public Const FOREIGN_CLAIMED_COST As String = "@ForeignClaimedCost"
                    Public Const FOREIGN_ESTIMATED_COST As String = "@ForeignEstimatedCost"

                    ''' <summary>
                    ''' Charge parameters mirror the cost parameters above, four local and four
                    ''' foreign.
                    ''' </summary>
                    Public Const UNIT_CHARGE As String = "@UnitCharge"
                    Public Const CHARGE As String = "@Charge"
                    Public Const CLAIMED_CHARGE As String = "@ClaimedCharge"
                    Public Const ESTIMATED_CHARGE As String = "@EstimatedCharge"
                    Public Const FOREIGN_UNIT_CHARGE As String = "@ForeignUnitCharge"
                    Public Const FOREIGN_CHARGE As String = "@ForeignCharge"
                    Public Const FOREIGN_CLAIMED_CHARGE As String = "@ForeignClaimedCharge"
                    Public Const FOREIGN_ESTIMATED_CHARGE As String = "@ForeignEstimatedCharge"
                    ''' <summary>
                    ''' Tax code, tax and totals in both currencies, then notes and the application
                    ''' key; no audit values are passed at line level.
                    ''' </summary>
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const TAX As String = "@Tax"
                    Public Const FOREIGN_TAX As String = "@ForeignTax"
                    Public Const TOTAL As String = "@Total"
                    Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
                    Public Const NOTES As String = "@Notes"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
            ''' <summary>
            ''' Removes a pre-invoice header by its key; its lines have their own routine below.
            ''' </summary>
            Public Class DELETE_PRE_INVOICE
                Public Const ROUTINE_NAME As String = "[jc].[deletePreInvoice]"
                Public Class PARAMETERS
                    Public Const PRE_INVOICE_ID As String = "@PreInvoiceId"
                End Class
            End Class
            ''' <summary>
            ''' Removes one pre-invoice line by its own key, with no parent key passed.
            ''' </summary>
            Public Class DELETE_PRE_INVOICE_LINE
                Public Const ROUTINE_NAME As String = "[jc].[deletePreInvoiceLine]"
                Public Class PARAMETERS
                    Public Const PRE_INVOICE_LINE_ID As String = "@PreInvoiceLineId"
                End Class
            End Class
            Public Class GET_PRE_INVOICE
                Public Const ROUTINE_NAME As String = "[jc].[getPreInvoice]"
                Public Class PARAMETERS
                    Public Const PRE_INVOICE_ID As String = "@PreInvoiceId"
                End Class
            End Class
            ''' <summary>
            ''' Merges a pre-invoice header; the parameter set matches MERGE_COSTED_INVOICE name for
            ''' name apart from the key and number.
            ''' </summary>
            Public Class MERGE_PRE_INVOICE
                Public Const ROUTINE_NAME As String = "[jc].[mergePreInvoice]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Declared without As String, like JOB_CREDIT_ID on the credit merge; its
                    ''' value is still the @-prefixed parameter name.
                    ''' </summary>
                    Public Const PRE_INVOICE_ID = "@PreInvoiceId"
                    Public Const PRE_INVOICE_NUMBER As String = "@PreInvoiceNumber"
                    Public Const JOB_ID As String = "@JobId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const AGING_DATE As String = "@AgingDate"
                    Public Const USER_ID As String = "@UserId"
                    Public Const IS_POSTED As String = "@IsPosted"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                    ''' <summary>
                    ''' Retention group in the same order as on the costed invoice merge: committed
                    ''' flag, committed amount, due date, amount, tax code, tax.
                    ''' </summary>
                    Public Const RETENTION_COMMITTED As String = "@RetentionCommitted"
                    Public Const RETENTION_COMMITTED_AMOUNT As String = "@RetentionCommittedAmount"
                    Public Const RETENTION_DUE_DATE As String = "@RetentionDueDate"
                    Public Const RETENTION_AMOUNT As String = "@RetentionAmount"
                    Public Const RETENTION_TAX_CODE_ID As String = "@RetentionTaxCodeId"
                    Public Const RETENTION_TAX As String = "@RetentionTax"

                    ''' <summary>
                    ''' Local and foreign totals and retention amounts; each amount appears in both
                    ''' currencies.
                    ''' </summary>
                    Public Const TOTAL As String = "@Total"
                    Public Const INVOICE_TOTAL As String = "@InvoiceTotal"
                    Public Const FOREIGN_RETENTION_AMOUNT As String = "@ForeignRetentionAmount"
                    Public Const FOREIGN_RETENTION_TAX As String = "@ForeignRetentionTax"
                    Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
                    Public Const FOREIGN_INVOICE_TOTAL As String = "@ForeignInvoiceTotal"

                    ''' <summary>
                    ''' Currency key, fixed-rate flag and rate travel together.
                    ''' </summary>
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "@ExchangeRate"

                    ''' <summary>
                    ''' Delivery key and instructions, then customer name, address fields and tax
                    ''' number as separate values, then notes.
                    ''' </summary>
                    Public Const DELIVERY_ADDRESS_ID As String = "@DeliveryAddressId"
                    Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions"
                    Public Const CUSTOMER_NAME As String = "@CustomerName"
                    Public Const STREET As String = "@Street"
                    Public Const SUBURB As String = "@Suburb"
                    Public Const STATE As String = "@State"
                    Public Const POST_CODE As String = "@PostCode"
                    Public Const COUNTRY As String = "@Country"
                    Public Const TAX_NUMBER As String = "@TaxNumber"
                    Public Const NOTES As String = "@Notes"

                    ''' <summary>
                    ''' Batch and sequence numbers, as on the other header merges.
                    ''' </summary>
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"

                    ''' <summary>
                    ''' Audit values and the application key close the pre-invoice header.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
            ''' <summary>
            ''' A simpler line than the costed invoice or credit lines: no quantities, unit, claimed
            ''' or estimated figures, but it adds a cost centre key and a stage key.
            ''' </summary>
            Public Class MERGE_PRE_INVOICE_LINE
                Public Const ROUTINE_NAME As String = "[jc].[mergePreInvoiceLine]"
                Public Class PARAMETERS
                    Public Const PRE_INVOICE_LINE_ID As String = "@PreInvoiceLineId"
                    Public Const PRE_INVOICE_ID As String = "@PreInvoiceId"
                    Public Const LINE_NO As String = "@LineNo"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                    Public Const COST_CENTRE_ID As String = "@CostCentreId"
                    Public Const STAGE_ID As String = "@StageId"
                    ''' <summary>
                    ''' Charge, cost, tax and total are single amounts here, each with one FOREIGN_
                    ''' counterpart listed after notes.
                    ''' </summary>
                    Public Const CHARGE As String = "@Charge"
                    Public Const COST As String = "@Cost"
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const TAX As String = "@Tax"
                    Public Const TOTAL As String = "@Total"
                    Public Const NOTES As String = "@Notes"
                    ''' <summary>
                    ''' Foreign charge, cost, tax and total follow notes, so they are grouped after
                    ''' the local values even though they pair with CHARGE, COST, TAX and TOTAL
                    ''' above.
                    ''' </summary>
                    Public Const FOREIGN_CHARGE As String = "@ForeignCharge"
                    Public Const FOREIGN_COST As String = "@ForeignCost"
                    Public Const FOREIGN_TAX As String = "@ForeignTax"
                    Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
            ''' <summary>
            ''' Records an offset against a journal line: the line key, an amount and the
            ''' transaction it offsets.
            ''' </summary>
            Public Class MERGE_JOB_JOURNAL_LINE_OFFSET
                Public Const ROUTINE_NAME As String = "[jc].[mergeJobJournalLineOffset]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' The offset has its own key in addition to JOB_JOURNAL_LINE_ID, so one
                    ''' journal line can carry more than one offset row.
                    ''' </summary>
                    Public Const JOB_JOURNAL_LINE_OFFSET_ID As String = "@JobJournalLineOffsetId"
                    Public Const JOB_JOURNAL_LINE_ID As String = "@JobJournalLineId"
                    Public Const AMOUNT As String = "@Amount"
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
            ''' <summary>
            ''' Merges a journal header; the three copy-previous-lines flags and INCREMENT_REFERENCE
            ''' are passed with the header, not with each line.
            ''' </summary>
            Public Class MERGE_JOB_JOURNAL
                Public Const ROUTINE_NAME As String = "[jc].[mergeJobJournal]"
                Public Class PARAMETERS
                    Public Const JOB_JOURNAL_ID As String = "@JobJournalId"
                    Public Const JOB_JOURNAL_NUMBER As String = "@JobJournalNumber"
                    ''' <summary>
                    ''' Description, reference and date each have their own copy flag, so any one of
                    ''' them can be copied without the other two.
                    ''' </summary>
                    Public Const COPY_PREVIOUS_LINES_DESCRIPTION As String = "@CopyPreviousLinesDescription"
                    Public Const COPY_PREVIOUS_LINES_REFERENCE As String = "@CopyPreviousLinesReference"
                    Public Const COPY_PREVIOUS_LINES_DATE As String = "@CopyPreviousLinesDate"
                    Public Const INCREMENT_REFERENCE As String = "@IncrementReference"
                    ''' <summary>
                    ''' User, posted flag, description, batch and sequence numbers and audit values
                    ''' follow, the same audit trio as the invoice and credit headers.
                    ''' </summary>
                    Public Const USER_ID As String = "@UserId"
                    Public Const IS_POSTED As String = "@IsPosted"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
            ''' <summary>
            ''' Merges one journal line, tied to its header by JOB_JOURNAL_ID and to a job by
            ''' JOB_ID, with its own date, reference and description.
            ''' </summary>
            Public Class MERGE_JOB_JOURNAL_LINE
                Public Const ROUTINE_NAME As String = "[jc].[mergeJobJournalLine]"
                Public Class PARAMETERS
                    Public Const JOB_JOURNAL_LINE_ID As String = "@JobJournalLineId"
                    Public Const JOB_JOURNAL_ID As String = "@JobJournalId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const JOB_ID As String = "@JobId"
                    Public Const LINE_NO As String = "@LineNo"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const DESCRIPTION As String = "@Description"
                    ''' <summary>
                    ''' Debit and credit are passed as two separate amounts, not as one signed
                    ''' value.
                    ''' </summary>
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    ''' <summary>
                    ''' PROJECT_ID is passed alongside JOB_ID; both keys can be given for the same
                    ''' line.
                    ''' </summary>
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const NOTES As String = "@Notes"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
            ''' <summary>
            ''' Resolves to the same routine name and the same parameter strings as
            ''' MERGE_JOB_JOURNAL_LINE_OFFSET, so calls through either class reach the same routine;
            ''' editing one class does not change the other.
            ''' </summary>
            Public Class MERGE_CUSTOMER_JOURNAL_LINE_OFFSET
                Public Const ROUTINE_NAME As String = "[jc].[mergeJobJournalLineOffset]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Parameter names here use the job journal wording, identical in value to
                    ''' those of MERGE_JOB_JOURNAL_LINE_OFFSET.
                    ''' </summary>
                    Public Const JOB_JOURNAL_LINE_OFFSET_ID As String = "@JobJournalLineOffsetId"
                    Public Const JOB_JOURNAL_LINE_ID As String = "@JobJournalLineId"
                    Public Const AMOUNT As String = "@Amount"
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
            ''' <summary>
            ''' Removes a journal header by its key; lines have their own delete routine.
            ''' </summary>
            Public Class DELETE_JOB_JOURNAL
                Public Const ROUTINE_NAME As String = "[jc].[deleteJobJournal]"
                Public Class PARAMETERS
                    Public Const JOB_JOURNAL_ID As String = "@JobJournalId"
                End Class
            End Class
            ''' <summary>
            ''' Removes one journal line by its own key.
            ''' </summary>
            Public Class DELETE_JOB_JOURNAL_LINE
                Public Const ROUTINE_NAME As String = "[jc].[deleteJobJournalLine]"
                Public Class PARAMETERS
                    Public Const JOB_JOURNAL_LINE_ID As String = "@JobJournalLineId"
                End Class
            End Class
            Public Class GET_JOB_JOURNAL
                Public Const ROUTINE_NAME As String = "[jc].[getJobJournal]"
                Public Class PARAMETERS
                    Public Const JOB_JOURNAL_ID As String = "@JobJournalId"
                End Class
            End Class
            ''' <summary>
            ''' Reads offsets filtered by both a job key and a journal line key; the two names must
            ''' both be supplied as spelled here.
            ''' </summary>
            Public Class GET_JOB_JOURNAL_LINE_OFFSETS
                Public Const ROUTINE_NAME As String = "[jc].[getJobJournalLineOffsets]"
                Public Class PARAMETERS
                    Public Const JOB_ID As String = "@JobId"
                    Public Const JOB_JOURNAL_LINE_ID As String = "@JobJournalLineId"
                End Class
            End Class
        End Class

    End Class

End Namespace
