' Holds string constants that name SQL Server objects in the dr schema: stored procedure routines
' with their parameter names, and tables with their column names. The names are grouped by
' nesting: DR, then STORED_PROCS or TABLES, then one class per routine or table, then PARAMETERS
' or FIELDS. Because of this nesting, the same constant name, such as CUSTOMER_ID or RECORD_STAMP,
' can appear in many groups without clashing, and code has to qualify it through the full path.
' Routine and table names are bracketed two-part identifiers, column names are bare, and parameter
' names carry the @ sign that T-SQL uses for parameters. There is no state or call order; every
' value here is a Const string, fixed at compile time and copied into any code that references it,
' so a changed value only reaches assemblies that are rebuilt against it.
Namespace Core.Data.Constants

    Partial Public Class DR

        Partial Public Class STORED_PROCS

            Partial Public Class UPDATE_SALES_ORDER_ACCRUAL_BALANCE

                ''' <summary>
                ''' Parameter names for the sales order accrual balance update: a sales order line
                ''' id, an amount, an increase value, and the application key that each update
                ''' routine in this group also lists.
                ''' </summary>
                Public Class PARAMETERS

                    ''' <summary>
                    ''' Every parameter value includes its leading @, matching how T-SQL declares
                    ''' procedure parameters, so no prefix should be added when a parameter is built
                    ''' from it.
                    ''' </summary>
                    Public Const SALES_ORDER_LINE_ID As String = "@SalesOrderLineId"
                    Public Const AMOUNT As String = "@Amount"
                    Public Const INCREASE_VALUE As String = "@IncreaseValue"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            ''' <summary>
            ''' Routine and parameter names for updating a sales order line's quantities: one line
            ''' id, five quantity values (delivered, invoiced, returned, credited and allocated),
            ''' and the application key.
            ''' </summary>
            Public Class UPDATE_SALES_ORDER_LINE_QUANTITIES

                ''' <summary>
                ''' ROUTINE_NAME is the schema-qualified procedure name with its brackets already in
                ''' the string. It can be used as is wherever a procedure name is expected, and
                ''' wrapping it in another pair of brackets would no longer name the same object.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[dr].[updateSalesOrderLineQuantities]"

                Public Class PARAMETERS

                    Public Const SALES_ORDER_LINE_ID As String = "@SalesOrderLineId"
                    Public Const QUANTITY_DELIVERED As String = "@QuantityDelivered"
                    Public Const QUANTITY_INVOICED As String = "@QuantityInvoiced"
                    Public Const QUANTITY_RETURNED As String = "@QuantityReturned"
                    Public Const QUANTITY_CREDITED As String = "@QuantityCredited"
                    Public Const QUANTITY_ALLLOCATED As String = "@QuantityAllocated"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            ''' <summary>
            ''' Names for the routine that updates the credited quantity of a sales return line,
            ''' taking one line key, one quantity and the application key.
            ''' </summary>
            Public Class UPDATE_SALES_RETURN_CREDITED_QUANTITY

                ''' <summary>
                ''' Like the other routine names here, this value is fixed as "[dr].[...]". Moving
                ''' the procedure to another schema therefore means editing this string, and
                ''' rebuilding callers because the constant is inlined.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[dr].[updateSalesReturnCreditedQuantity]"

                Public Class PARAMETERS

                    Public Const LINE_ID As String = "@LineId"
                    Public Const QUANTITY As String = "@Quantity"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            ''' <summary>
            ''' Names for the routine that updates a sales return line with a credited quantity and
            ''' two unit cost values, plus the application key.
            ''' </summary>
            Public Class UPDATE_SALES_RETURN_LINE

                Public Const ROUTINE_NAME As String = "[dr].[updateSalesReturnLine]"

                Public Class PARAMETERS

                    Public Const SALES_RETURN_LINE_ID As String = "@SalesReturnLineId"
                    Public Const QUANTITY_CREDITED As String = "@QuantityCredited"
                    Public Const UNIT_COST As String = "@UnitCost"
                    ''' <summary>
                    ''' UNIT_COST and FOREIGN_UNIT_COST are passed as two separate parameters; the
                    ''' same plain/foreign pairing recurs in the table fields below, for example
                    ''' Debit and ForeignDebit.
                    ''' </summary>
                    Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            Public Class MERGE_CUSTOMER_CONTRACT

                Public Const ROUTINE_NAME As String = "[dr].[mergeCustomerContract]"

                Public Class PARAMETERS

                    Public Const CUSTOMER_CONTRACT_ID As String = "@CustomerContractId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const CONTRACT_ID As String = "@ContractId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"

                End Class

            End Class

            ''' <summary>
            ''' Names for deleting a customer contract row, which takes only the contract link id.
            ''' </summary>
            Public Class DELETE_CUSTOMER_CONTRACT

                Public Const ROUTINE_NAME As String = "[dr].[deleteCustomerContract]"

                Public Class PARAMETERS

                    Public Const CUSTOMER_CONTRACT_ID As String = "@CustomerContractId"

                End Class

            End Class

        End Class

        Partial Public Class TABLES

            ''' <summary>
            ''' Names for the address table. TABLE_NAME carries the schema and brackets, while
            ''' FIELDS values are bare column names, such as "AddressId", of the kind used to look
            ''' up a column in a data row or reader.
            ''' </summary>
            Public Class ADDRESS

                Public Const TABLE_NAME As String = "[dr].[Address]"

                Public Class FIELDS

                    Public Const ADDRESS_ID As String = "AddressId"
                    ''' <summary>
                    ''' CustomerId links each address row to a customer, and AddressTypeId
                    ''' classifies the address.
                    ''' </summary>
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const ADDRESS_TYPE_ID As String = "AddressTypeId"
                    Public Const STREET As String = "Street"
                    Public Const SUBURB As String = "Suburb"
                    Public Const STATE As String = "State"
                    Public Const POST_CODE As String = "PostCode"
                    Public Const COUNTRY As String = "Country"
                    Public Const DELIVERY_CODE As String = "DeliveryCode"
                    ''' <summary>
                    ''' IsPrimary also appears in CONTACT with the same text; each table keeps its
                    ''' own constant.
                    ''' </summary>
                    Public Const IS_PRIMARY As String = "IsPrimary"

                End Class

            End Class

            ''' <summary>
            ''' Names for a customer's bank account details table.
            ''' </summary>
            Public Class BANK_ACCOUNT

                Public Const TABLE_NAME As String = "[dr].[BankAccount]"

                Public Class FIELDS

                    ''' <summary>
                    ''' The listed bank account fields start at CustomerId and include no separate
                    ''' BankAccountId.
                    ''' </summary>
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const BANK_NAME As String = "BankName"
                    Public Const BRANCH_NAME As String = "BranchName"
                    Public Const BANK_BRANCH_NUMBER As String = "BankBranchNumber"
                    Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                    Public Const ACCOUNT_NAME As String = "AccountName"
                    Public Const PAYEE_REFERENCE As String = "PayeeReference"
                    ''' <summary>
                    ''' IBAN and SWIFT are the only field constants in BANK_ACCOUNT whose values are
                    ''' written entirely in capitals, matching their constant names exactly.
                    ''' </summary>
                    Public Const IBAN As String = "IBAN"
                    Public Const SWIFT As String = "SWIFT"

                End Class

            End Class

            ''' <summary>
            ''' Names for customer contacts. Each contact row has its own ContactId and a CustomerId
            ''' that links it to its customer.
            ''' </summary>
            Public Class CONTACT

                Public Const TABLE_NAME As String = "[dr].[Contact]"

                Public Class FIELDS

                    Public Const CONTACT_ID As String = "ContactId"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const SALUTATION As String = "Salutation"
                    Public Const FIRST_NAME As String = "FirstName"
                    Public Const LAST_NAME As String = "LastName"
                    Public Const POSITION As String = "Position"
                    Public Const TELEPHONE As String = "Telephone"
                    Public Const MOBILE As String = "Mobile"
                    Public Const FAX As String = "Fax"
                    Public Const EMAIL As String = "Email"
                    ''' <summary>
                    ''' SendStatement and IsPrimary are held per contact, so separate contacts of
                    ''' one customer can carry different values.
                    ''' </summary>
                    Public Const SEND_STATEMENT As String = "SendStatement"
                    Public Const IS_PRIMARY As String = "IsPrimary"

                End Class

            End Class

            ''' <summary>
            ''' Links a contact to a transaction type through ContactDocumentOptionId, ContactId and
            ''' TransactionTypeId; CUSTOMER_DOCUMENT_OPTION below does the same at customer level
            ''' and adds output method and report data columns.
            ''' </summary>
            Public Class CONTACT_DOCUMENT_OPTION

                Public Const TABLE_NAME As String = "[dr].[ContactDocumentOption]"

                Public Class FIELDS

                    Public Const CONTACT_DOCUMENT_OPTION_ID As String = "ContactDocumentOptionId"
                    Public Const CONTACT_ID As String = "ContactId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"

                End Class

            End Class

            ''' <summary>
            ''' Names for the customer table, which has the longest field list in this group, at 56
            ''' column names.
            ''' </summary>
            Public Class CUSTOMER

                Public Const TABLE_NAME As String = "[dr].[Customer]"

                Public Class FIELDS

                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const CODE As String = "Code"
                    Public Const NAME As String = "Name"
                    Public Const TRADING_NAME As String = "TradingName"
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    ''' <summary>
                    ''' IsActive and IsProspective are two separate columns, so a row holds one
                    ''' value for each of them.
                    ''' </summary>
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const IS_PROSPECTIVE As String = "IsProspective"
                    Public Const GROUP_ID As String = "GroupId"
                    Public Const CREDIT_LIMIT As String = "CreditLimit"
                    Public Const INTEREST_RATE As String = "InterestRate"
                    Public Const TAX_NUMBER As String = "TaxNumber"
                    Public Const PRICE_SCALE_ID As String = "PriceScaleId"
                    Public Const TRADING_TERM_ID As String = "TradingTermId"
                    Public Const ACCOUNTING_METHOD_ID As String = "AccountingMethodId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const TAX_STATUS_ID As String = "TaxStatusId"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const PROMPT_PAYMENT_DISCOUNT As String = "PromptPaymentDiscount"
                    Public Const PROMPT_PAYMENT_TEXT As String = "PromptPaymentText"
                    Public Const WITHHOLDING_METHOD_ID As String = "WithholdingMethodId"
                    ''' <summary>
                    ''' Withholding and voluntary settings use parallel columns for rate, minimum
                    ''' threshold and maximum threshold. Withholding adds WithholdingMethodId where
                    ''' voluntary adds VoluntaryUsed.
                    ''' </summary>
                    Public Const WITHHOLDING_RATE As String = "WithholdingRate"
                    Public Const WITHHOLDING_MINIMUM_THRESHOLD As String = "WithholdingMinimumThreshold"
                    Public Const WITHHOLDING_MAXIMUM_THRESHOLD As String = "WithholdingMaximumThreshold"
                    Public Const VOLUNTARY_USED As String = "VoluntaryUsed"
                    Public Const VOLUNTARY_RATE As String = "VoluntaryRate"
                    Public Const VOLUNTARY_MINIMUM_THRESHOLD As String = "VoluntaryMinimumThreshold"
                    Public Const VOLUNTARY_MAXIMUM_THRESHOLD As String = "VoluntaryMaximumThreshold"
                    Public Const REMARKS As String = "Remarks"
                    Public Const OUTLOOK_FOLDER As String = "OutlookFolder"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                    Public Const WEBSITE As String = "Website"
                    Public Const NOTES As String = "Notes"
                    Public Const TERRITORY_ID As String = "TerritoryId"
                    Public Const INDUSTRY_ID As String = "IndustryId"
                    Public Const TELEPHONE1 As String = "Telephone1"
                    Public Const TELEPHONE2 As String = "Telephone2"
                    Public Const FAX As String = "Fax"
                    Public Const EMAIL As String = "Email"
                    Public Const REFERENCE_NUMBER_REQUIRED As String = "ReferenceNumberRequired"
                    Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                    Public Const SALES_LOCATION_ID As String = "SalesLocationId"
                    ''' <summary>
                    ''' Five separate stop columns follow, one each for orders, deliveries,
                    ''' invoices, jobs and service, alongside CreditHoldReason below.
                    ''' </summary>
                    Public Const STOP_ORDERS As String = "StopOrders"
                    Public Const STOP_DELIVERIES As String = "StopDeliveries"
                    Public Const STOP_INVOICES As String = "StopInvoices"
                    Public Const STOP_JOBS As String = "StopJobs"
                    Public Const STOP_SERVICE As String = "StopService"
                    Public Const HEAD_OFFICE_ID As String = "HeadOfficeId"
                    Public Const CREDIT_HOLD_REASON As String = "CreditHoldReason"
                    Public Const DELIVERY_ACCOUNT_REQUIRED As String = "DeliveryAccountRequired"
                    Public Const INVOICE_ACCOUNT_REQUIRED As String = "InvoiceAccountRequired"
                    ''' <summary>
                    ''' CreatedBy, CreatedOn, LastModifiedBy, LastModifiedOn and RecordStamp recur
                    ''' with identical values in CUSTOMER_GROUP, CUSTOMER_JOURNAL,
                    ''' CUSTOMER_OFFSET_ALLOCATION, FINANCE_CHARGE_AUDIT_LOG, INDUSTRY and
                    ''' PERIODIC_BILL.
                    ''' </summary>
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    ''' <summary>
                    ''' Some tables here list RecordStamp without the four created and modified
                    ''' columns: the journal line, journal line offset, offset allocation line,
                    ''' defaults, offset and periodic bill line tables.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Names for the customer-to-contract link table, whose five columns are mirrored as
            ''' parameters by the merge routine above.
            ''' </summary>
            Public Class CUSTOMER_CONTRACT

                Public Const TABLE_NAME As String = "[dr].[CustomerContract]"

                Public Class FIELDS

                    Public Const CUSTOMER_CONTRACT_ID As String = "CustomerContractId"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const CONTRACT_ID As String = "ContractId"
                    Public Const START_DATE As String = "StartDate"
                    Public Const END_DATE As String = "EndDate"

                End Class

            End Class

            ''' <summary>
            ''' Names for per-customer document options, keyed by CustomerDocumentOptionId and tying
            ''' a CustomerId to a TransactionTypeId with an output method and report data.
            ''' </summary>
            Public Class CUSTOMER_DOCUMENT_OPTION

                Public Const TABLE_NAME As String = "[dr].[CustomerDocumentOption]"

                Public Class FIELDS

                    Public Const CUSTOMER_DOCUMENT_OPTION_ID As String = "CustomerDocumentOptionId"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const OUTPUT_METHOD_ID As String = "OutputMethodId"
                    Public Const REPORT_DATA As String = "ReportData"

                End Class

            End Class

            ''' <summary>
            ''' Names for customer extended properties.
            ''' </summary>
            Public Class CUSTOMER_EXTENDED_PROPERTY

                Public Const TABLE_NAME As String = "[dr].[CustomerExtendedProperty]"

                Public Class FIELDS

                    ''' <summary>
                    ''' ObjectId is the only field constant listed for this table.
                    ''' </summary>
                    Public Const OBJECT_ID As String = "ObjectId"

                End Class

            End Class

            ''' <summary>
            ''' Names for customer groups. Each group holds a CurrencyId and seven account id
            ''' columns: debtors, deposit, discounts, retention, tax on invoice, withholding and
            ''' voluntary.
            ''' </summary>
            Public Class CUSTOMER_GROUP

                Public Const TABLE_NAME As String = "[dr].[CustomerGroup]"

                Public Class FIELDS

                    Public Const CUSTOMER_GROUP_ID As String = "CustomerGroupId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const DEBTORS_ACCOUNT_ID As String = "DebtorsAccountId"
                    Public Const DEPOSIT_ACCOUNT_ID As String = "DepositAccountId"
                    Public Const DISCOUNTS_ACCOUNT_ID As String = "DiscountsAccountId"
                    Public Const RETENTION_ACCOUNT_ID As String = "RetentionAccountId"
                    Public Const TAX_ON_INVOICE_ACCOUNT_ID As String = "TaxOnInvoiceAccountId"
                    Public Const WITHHOLDING_ACCOUNT_ID As String = "WithholdingAccountId"
                    Public Const VOLUNTARY_ACCOUNT_ID As String = "VoluntaryAccountId"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Names for customer journal headers. The four copy and increment flag columns, along
            ''' with the batch, sequence and audit numbers, are stored on the header, not on each
            ''' line.
            ''' </summary>
            Public Class CUSTOMER_JOURNAL

                Public Const TABLE_NAME As String = "[dr].[CustomerJournal]"

                Public Class FIELDS

                    Public Const CUSTOMER_JOURNAL_ID As String = "CustomerJournalId"
                    Public Const CUSTOMER_JOURNAL_NUMBER As String = "CustomerJournalNumber"
                    Public Const COPY_PREVIOUS_LINES_DESCRIPTION As String = "CopyPreviousLinesDescription"
                    Public Const COPY_PREVIOUS_LINES_REFERENCE As String = "CopyPreviousLinesReference"
                    Public Const COPY_PREVIOUS_LINES_DATE As String = "CopyPreviousLinesDate"
                    Public Const INCREMENT_REFERENCE As String = "IncrementReference"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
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

            ''' <summary>
            ''' Names for customer journal lines. CustomerJournalId links each line to its header in
            ''' CUSTOMER_JOURNAL, and LineNo orders the lines.
            ''' </summary>
            Public Class CUSTOMER_JOURNAL_LINE

                Public Const TABLE_NAME As String = "[dr].[CustomerJournalLine]"

                Public Class FIELDS

                    Public Const CUSTOMER_JOURNAL_LINE_ID As String = "CustomerJournalLineId"
                    Public Const CUSTOMER_JOURNAL_ID As String = "CustomerJournalId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const REFERENCE As String = "Reference"
                    Public Const DESCRIPTION As String = "Description"
                    ''' <summary>
                    ''' Amounts are stored as four columns: Debit and Credit, and ForeignDebit and
                    ''' ForeignCredit. The rate columns ExchangeRate, SystemExchangeRate and
                    ''' ExchangeRateIsFixed are kept next to CurrencyId on the same line.
                    ''' </summary>
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const FOREIGN_DEBIT As String = "ForeignDebit"
                    Public Const FOREIGN_CREDIT As String = "ForeignCredit"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                    Public Const NOTES As String = "Notes"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Names for journal line offsets, each tying a CustomerJournalLineId to a
            ''' TransactionId with an Amount.
            ''' </summary>
            Public Class CUSTOMER_JOURNAL_LINE_OFFSET

                Public Const TABLE_NAME As String = "[dr].[CustomerJournalLineOffset]"

                Public Class FIELDS

                    Public Const CUSTOMER_JOURNAL_LINE_OFFSET_ID As String = "CustomerJournalLineOffsetId"
                    Public Const CUSTOMER_JOURNAL_LINE_ID As String = "CustomerJournalLineId"
                    Public Const AMOUNT As String = "Amount"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Names for customer offset allocation headers. They carry the display options
            ''' ShowUnAllocated and ShowAllocated, and the allocated date range bounds
            ''' AllocatedStartDate and AllocatedEndDate.
            ''' </summary>
            Public Class CUSTOMER_OFFSET_ALLOCATION

                Public Const TABLE_NAME As String = "[dr].[CustomerOffsetAllocation]"

                Public Class FIELDS

                    Public Const CUSTOMER_OFFSET_ALLOCATION_ID As String = "CustomerOffsetAllocationId"
                    Public Const CUSTOMER_OFFSET_ALLOCATION_NUMBER As String = "CustomerOffsetAllocationNumber"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const NOTES As String = "Notes"
                    Public Const SHOW_UN_ALLOCATED As String = "ShowUnAllocated"
                    Public Const SHOW_ALLOCATED As String = "ShowAllocated"
                    Public Const ALLOCATED_START_DATE As String = "AllocatedStartDate"
                    Public Const ALLOCATED_END_DATE As String = "AllocatedEndDate"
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

            ''' <summary>
            ''' Names for offset allocation lines. CustomerOffsetAllocationId links each line to its
            ''' header, and TransactionId and TransactionTypeId identify the transaction shown on
            ''' the line.
            ''' </summary>
            Public Class CUSTOMER_OFFSET_ALLOCATION_LINE

                Public Const TABLE_NAME As String = "[dr].[CustomerOffsetAllocationLine]"

                Public Class FIELDS

                    Public Const CUSTOMER_OFFSET_ALLOCATION_LINE_ID As String = "CustomerOffsetAllocationLineId"
                    Public Const CUSTOMER_OFFSET_ALLOCATION_ID As String = "CustomerOffsetAllocationId"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const FOREIGN_DEBIT As String = "ForeignDebit"
                    Public Const FOREIGN_CREDIT As String = "ForeignCredit"
                    ''' <summary>
                    ''' Each side keeps Debit, Credit and Outstanding columns, and the foreign side
                    ''' keeps the ForeignDebit, ForeignCredit and ForeignOutstanding counterparts.
                    ''' </summary>
                    Public Const FOREIGN_OUTSTANDING As String = "ForeignOutstanding"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const OUTSTANDING As String = "Outstanding"
                    Public Const REFERENCE As String = "Reference"
                    Public Const EXTERNAL_REFERENCE As String = "ExternalReference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const UN_REALISED_GAIN As String = "UnRealisedGain"
                    Public Const UN_REALISED_LOSS As String = "UnRealisedLoss"
                    Public Const PARENT_TRANSACTION_ID As String = "ParentTransactionId"
                    ''' <summary>
                    ''' These six Offset-prefixed columns mirror the OFFSET table's OffsetId,
                    ''' Amount, BaseAmount, UnRealisedGain, UnRealisedLoss and OffsetDate; for
                    ''' example, BaseAmount there corresponds to OffsetBaseAmount here.
                    ''' </summary>
                    Public Const OFFSET_ID As String = "OffsetId"
                    Public Const OFFSET_AMOUNT As String = "OffsetAmount"
                    Public Const OFFSET_BASE_AMOUNT As String = "OffsetBaseAmount"
                    Public Const OFFSET_UN_REALISED_GAIN As String = "OffsetUnRealisedGain"
                    Public Const OFFSET_UN_REALISED_LOSS As String = "OffsetUnRealisedLoss"
                    Public Const OFFSET_DATE As String = "OffsetDate"
                    Public Const SOURCE_ID As String = "SourceId"
                    Public Const PARENT_SOURCE_ID As String = "ParentSourceId"
                    Public Const PARENT_SOURCE_LINE_NO As String = "ParentSourceLineNo"
                    ''' <summary>
                    ''' ParentHasDiscount and OffsetAdjustment sit beside the parent source columns
                    ''' as separate values.
                    ''' </summary>
                    Public Const PARENT_HAS_DISCOUNT As String = "ParentHasDiscount"
                    Public Const OFFSET_ADJUSTMENT As String = "OffsetAdjustment"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Names for a customer's delivery methods, each row holding a DeliveryMethodId, an
            ''' AccountNumber and a Priority.
            ''' </summary>
            Public Class CUSTOMER_DELIVERY_METHOD

                Public Const TABLE_NAME As String = "[dr].[CustomerDeliveryMethod]"

                Public Class FIELDS

                    Public Const CUSTOMER_DELIVERY_METHOD_ID As String = "CustomerDeliveryMethodId"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                    Public Const DELIVERY_METHOD_ID As String = "DeliveryMethodId"
                    Public Const PRIORITY As String = "Priority"

                End Class

            End Class

            ''' <summary>
            ''' Names for the defaults table, which stores settings as rows of OptionKey and
            ''' OptionValue, not as one column per setting.
            ''' </summary>
            Public Class DEFAULTS

                Public Const TABLE_NAME As String = "[dr].[Defaults]"

                Public Class FIELDS

                    Public Const OPTION_KEY As String = "OptionKey"
                    Public Const OPTION_VALUE As String = "OptionValue"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Names for the finance charge audit log. Percentage, OutstandingValue and
            ''' FinanceChargeValue are three stored columns, and both a TransactionId and a
            ''' SourceTransactionId are recorded.
            ''' </summary>
            Public Class FINANCE_CHARGE_AUDIT_LOG

                Public Const TABLE_NAME As String = "[dr].[FinanceChargeAuditLog]"

                Public Class FIELDS

                    Public Const FINANCE_CHARGE_AUDIT_LOG_ID As String = "FinanceChargeAuditLogId"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const SOURCE_TRANSACTION_ID As String = "SourceTransactionId"
                    Public Const PERCENTAGE As String = "Percentage"
                    Public Const OUTSTANDING_VALUE As String = "OutstandingValue"
                    Public Const FINANCE_CHARGE_VALUE As String = "FinanceChargeValue"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Names for the industry lookup table, which has a code, a description, an active flag
            ''' and the shared audit columns.
            ''' </summary>
            Public Class INDUSTRY

                Public Const TABLE_NAME As String = "[dr].[Industry]"

                Public Class FIELDS

                    Public Const INDUSTRY_ID As String = "IndustryId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Names for offsets, each row pairing two transactions, TransactionId1 and
            ''' TransactionId2, with an Amount and a BaseAmount.
            ''' </summary>
            Public Class OFFSET

                Public Const TABLE_NAME As String = "[dr].[Offset]"

                Public Class FIELDS

                    Public Const OFFSET_ID As String = "OffsetId"
                    Public Const TRANSACTION_ID1 As String = "TransactionId1"
                    Public Const TRANSACTION_ID2 As String = "TransactionId2"
                    Public Const AMOUNT As String = "Amount"
                    Public Const BASE_AMOUNT As String = "BaseAmount"
                    Public Const UN_REALISED_GAIN As String = "UnRealisedGain"
                    Public Const UN_REALISED_LOSS As String = "UnRealisedLoss"
                    Public Const OFFSET_DATE As String = "OffsetDate"
                    ''' <summary>
                    ''' UserName and EntryTime are stored here in place of the CreatedBy and
                    ''' CreatedOn pair used by other tables.
                    ''' </summary>
                    Public Const USER_NAME As String = "UserName"
                    Public Const ENTRY_TIME As String = "EntryTime"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Names for payment processing defaults: an account, a payment type, a sort order,
            ''' surcharge settings, a currency and a plugin flag.
            ''' </summary>
            Public Class PAY_PROCESS_DEFAULT

                Public Const TABLE_NAME As String = "[dr].[PayProcessDefault]"

                Public Class FIELDS

                    Public Const PAY_PROCESS_DEFAULT_ID As String = "PayProcessDefaultId"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const PAYMENT_TYPE As String = "PaymentType"
                    Public Const SORT_ORDER As String = "SortOrder"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const SURCHARGE_CLEARING_ACCOUNT_ID As String = "SurchargeClearingAccountId"
                    Public Const SURCHARGE_PERCENTAGE As String = "SurchargePercentage"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const PLUGIN_REQUIRED As String = "PluginRequired"

                End Class

            End Class

            ''' <summary>
            ''' Names for periodic bill headers. Three separate customer roles are kept: order,
            ''' delivery and invoice.
            ''' </summary>
            Public Class PERIODIC_BILL

                Public Const TABLE_NAME As String = "[dr].[PeriodicBill]"

                Public Class FIELDS

                    Public Const PERIODIC_BILL_ID As String = "PeriodicBillId"
                    Public Const PERIODIC_BILL_NUMBER As String = "PeriodicBillNumber"
                    Public Const ORDER_CUSTOMER_ID As String = "OrderCustomerId"
                    Public Const DELIVERY_CUSTOMER_ID As String = "DeliveryCustomerId"
                    Public Const INVOICE_CUSTOMER_ID As String = "InvoiceCustomerId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const USER_ID As String = "UserId"
                    Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                    Public Const TOTAL As String = "Total"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                    Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                    Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                    Public Const NOTES As String = "Notes"
                    Public Const START_DATE As String = "StartDate"
                    ''' <summary>
                    ''' Scheduling uses StartDate, NextDueOn and ScheduleId, with expiry settings
                    ''' and both an Occurrences and a RemainingOccurrences column.
                    ''' </summary>
                    Public Const NEXT_DUE_ON As String = "NextDueOn"
                    Public Const SCHEDULE_ID As String = "ScheduleId"
                    Public Const EXPIRY_METHOD_ID As String = "ExpiryMethodId"
                    Public Const EXPIRY_DATE As String = "ExpiryDate"
                    Public Const OCCURRENCES As String = "Occurrences"
                    Public Const REMAINING_OCCURRENCES As String = "RemainingOccurrences"
                    Public Const CREATE_AS_ORDER As String = "CreateAsOrder"
                    Public Const IS_FIXED_PRICE As String = "IsFixedPrice"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    ''' <summary>
                    ''' CustomerId is listed after RecordStamp and is separate from the three
                    ''' role-specific customer ids above.
                    ''' </summary>
                    Public Const CUSTOMER_ID As String = "CustomerId"

                End Class

            End Class

            ''' <summary>
            ''' Names for periodic bill lines. PeriodicBillId links each line to its header, and
            ''' LineNo orders the lines.
            ''' </summary>
            Public Class PERIODIC_BILL_LINE

                Public Const TABLE_NAME As String = "[dr].[PeriodicBillLine]"

                Public Class FIELDS

                    Public Const PERIODIC_BILL_LINE_ID As String = "PeriodicBillLineId"
                    Public Const PERIODIC_BILL_ID As String = "PeriodicBillId"
                    Public Const SALES_LINE_TYPE_ID As String = "SalesLineTypeId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const JOB_ID As String = "JobId"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const PRICING_METHOD_ID As String = "PricingMethodId"
                    Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                    Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                    Public Const QUANTITY As String = "Quantity"
                    ''' <summary>
                    ''' Charges are stored both exclusive and inclusive, as UnitCharge and
                    ''' UnitChargeIncl and as Charge and ChargeIncl, alongside separate Discount,
                    ''' Tax and Total columns.
                    ''' </summary>
                    Public Const UNIT_CHARGE As String = "UnitCharge"
                    Public Const UNIT_CHARGE_INCL As String = "UnitChargeIncl"
                    Public Const CHARGE As String = "Charge"
                    Public Const CHARGE_INCL As String = "ChargeIncl"
                    Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                    Public Const DISCOUNT As String = "Discount"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const TAX As String = "Tax"
                    Public Const NOTES As String = "Notes"
                    Public Const TOTAL As String = "Total"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            Partial Public Class SALES_CREDIT

                ''' <summary>
                ''' SALES_CREDIT follows the same bracketed dr-schema form for its table name as the
                ''' other tables in TABLES.
                ''' </summary>
                Public Const TABLE_NAME As String = "[dr].[SalesCredit]"

            End Class

        End Class

    End Class

End Namespace
