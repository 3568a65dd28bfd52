' Maps the database's cb schema to string constants, so data-access code can name stored
' procedures, their parameters, tables, views and result columns without repeating literal
' strings. Under CB, each STORED_PROCS class pairs a bracketed, schema-qualified ROUTINE_NAME with
' a PARAMETERS class of @-prefixed names. Each TABLES or VIEWS class pairs a TABLE_NAME or
' VIEW_NAME with a FIELDS class of bare column names. Every class is Partial, so other files can
' add constants to the same procedure, table or view, and they merge into one type at compile
' time. Nothing here runs or holds state; each value is correct only while it still matches the
' database object it names.
Namespace Core.Data.Constants

    Partial Public Class CB

        Partial Public Class STORED_PROCS

            Partial Public Class GET_POS_CLEARING_WIZARD
                ''' <summary>
                ''' The routine name carries its schema and brackets, so it can serve as the command
                ''' text of a stored-procedure command or be placed into SQL text unchanged. Every
                ''' procedure class below has this shape: a ROUTINE_NAME plus a nested PARAMETERS
                ''' class whose values are the procedure's declared parameter names, with the
                ''' leading @ already included.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[getPOSClearingWizard]"
                Partial Public Class [PARAMETERS]
                    ''' <summary>
                    ''' Each parameter string must match the procedure's declaration exactly. The
                    ''' constant identifier can be renamed through the code base without touching
                    ''' the database, but editing the string changes which procedure parameter a
                    ''' caller binds to. Const values are copied into every referencing assembly at
                    ''' compile time, so a changed value reaches another assembly only after that
                    ''' assembly is rebuilt.
                    ''' </summary>
                    Public Const END_DATE As String = "@EndDate"
                    Public Const USER_ID As String = "@UserId"
                    ''' <summary>
                    ''' This procedure declares three inputs here: an end date, a user and a payment
                    ''' type. How each one narrows the result is decided inside the procedure, not
                    ''' by these constants.
                    ''' </summary>
                    Public Const PAYMENT_TYPE_ID As String = "@PaymentTypeId"
                End Class
            End Class

            Partial Public Class UPDATE_CLEARING_TRANSACTION
                Public Const ROUTINE_NAME As String = "[cb].[updateClearingTransaction]"
                Partial Public Class [PARAMETERS]
                    Public Const CLEARING_TRANSACTION_ID As String = "@ClearingTransactionId"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const APPLICTION_KEY = "@ApplicationKey"
                End Class
            End Class

            Partial Public Class ADD_BANK_TRANSFER
                Public Const ROUTINE_NAME As String = "[cb].[addBankTransfer]"
                Partial Public Class [PARAMETERS]
                    Public Const BANK_ACCOUNT_ID As String = "@BankAccountId"
                    Public Const FILE_DATA As String = "@FileData"
                    Public Const FILE_NAME As String = "@FileName"
                    Public Const TRANSFER_LINES As String = "@TransferLines"
                    Public Const APPLICATION_KEY = "@ApplicationKey"
                End Class
            End Class

            Partial Public Class ADD_BANK_TRANSFER_LINE
                Public Const ROUTINE_NAME As String = "[cb].[addBankTransferLine]"
                Partial Public Class [PARAMETERS]
                    Public Const CASHBOOK_LINE_ID As String = "@CashbookLineId"
                    Public Const BANK_ACCOUNT_ID As String = "@BankAccountId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const TRANSACTION_REFERENCE As String = "@TransactionReference"
                    Public Const PAYEE_REFERENCE As String = "@PayeeReference"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const PAYEE As String = "@Payee"
                    ''' <summary>
                    ''' Payment and deposit are passed as two separate amounts, as in the
                    ''' CASHBOOK_LINE columns, with a withholding amount beside them, rather than as
                    ''' one signed value.
                    ''' </summary>
                    Public Const PAYMENT As String = "@Payment"
                    Public Const DEPOSIT As String = "@Deposit"
                    Public Const WITH_HOLDING_AMOUNT As String = "@WithHoldingAmount"
                    Public Const BANK_BRANCH_NUMBER As String = "@BankBranchNumber"
                    Public Const ACCOUNT_NUMBER As String = "@AccountNumber"
                    Public Const APPLICATION_KEY = "@ApplicationKey"
                End Class
            End Class

            Partial Public Class ADD_BANK_DEPOSIT_LINE
                Public Const ROUTINE_NAME As String = "[cb].[addBankDepositLine]"
                Partial Public Class [PARAMETERS]
                    Public Const CASHBOOK_LINE_ID As String = "@CashbookLineId"
                    Public Const BANK_ACCOUNT_ID As String = "@BankAccountId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const TRANSACTION_REFERENCE As String = "@TransactionReference"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const PAYEE As String = "@Payee"
                    Public Const AMOUNT As String = "@Amount"
                    Public Const BANK_BRANCH_NUMBER As String = "@BankBranchNumber"
                    Public Const ACCOUNT_NUMBER As String = "@AccountNumber"
                    Public Const CHEQUE_NUMBER As String = "@ChequeNumber"
                    Public Const CASH As String = "@Cash"
                    Public Const CHEQUE As String = "@Cheque"
                    ''' <summary>
                    ''' The user recorded on a deposit line maps to the UserId column of
                    ''' BANK_DEPOSIT_LINE.
                    ''' </summary>
                    Public Const USER_ID As String = "@UserId"
                    Public Const APPLICATION_KEY = "@ApplicationKey"
                End Class
            End Class

            Partial Public Class ADD_BANK_DEPOSIT
                Public Const ROUTINE_NAME As String = "[cb].[addBankDeposit]"
                Partial Public Class [PARAMETERS]
                    Public Const BANK_DEPOSIT_ID As String = "@BankDepositId"
                    Public Const BANK_ACCOUNT_ID As String = "@BankAccountId"
                    Public Const POSTED_DATE As String = "@PostedDate"
                    Public Const APPLICATION_KEY = "@ApplicationKey"
                End Class
            End Class


            Partial Public Class ADD_CLEARING_TRANSACTION
                ''' <summary>
                ''' The source and the parent source are each named by a pair: an id plus a
                ''' transaction-type id. A caller therefore passes both halves of each pair to
                ''' identify the originating record. The same four names appear as columns of
                ''' CLEARING_TRANSACTION.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[addClearingTransaction]"
                Partial Public Class [PARAMETERS]
                    Public Const CLEARING_TRANSACTION_ID As String = "@ClearingTransactionId"
                    Public Const SOURCE_ID As String = "@SourceId"
                    Public Const SOURCE_TRANSACTION_TYPE_ID As String = "@SourceTransactionTypeId"
                    Public Const PARENT_SOURCE_ID As String = "@ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "@ParentSourceTransactionTypeId"
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    ''' <summary>
                    ''' Amount, currency, a fixed-rate flag, the rate and a foreign amount are all
                    ''' supplied by the caller. The table also has a SystemExchangeRate column,
                    ''' which has no parameter here.
                    ''' </summary>
                    Public Const AMOUNT As String = "@Amount"
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "@ExchangeRate"
                    Public Const FOREIGN_AMOUNT As String = "@ForeignAmount"
                    Public Const CHEQUE_NUMBER As String = "@ChequeNumber"
                    Public Const PAYEE As String = "@Payee"
                    Public Const BANK_ACCOUNT_NUMBER As String = "@BankAccountNumber"
                    Public Const BANK_BRANCH_NUMBER As String = "@BankBranchNumber"
                    Public Const AUTHORIZATION_NUMBER As String = "@AuthorizationNumber"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    ''' <summary>
                    ''' The caller supplies the modification time as a parameter. CreatedBy,
                    ''' CreatedOn, IsPosted, BatchNo, SequenceNo, AuditNo and RecordStamp appear as
                    ''' table columns but have no parameter in this class.
                    ''' </summary>
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY = "@ApplicationKey"
                End Class
            End Class

            Partial Public Class UPDATE_BANK_DEPOSIT_LINE
                ''' <summary>
                ''' Takes a deposit line id together with a deposit id. It is the only routine here
                ''' that carries both, so it is where a line and a deposit header meet in a single
                ''' call.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[updateBankDepositLine]"
                Partial Public Class [PARAMETERS]
                    Public Const BANK_DEPOSIT_LINE_ID As String = "@BankDepositLineId"
                    Public Const BANK_DEPOSIT_ID As String = "@BankDepositId"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class


            Partial Public Class GET_BANK_DEPOSIT_LIST
                Public Const ROUTINE_NAME As String = "[cb].[getBankDepositList]"
                Partial Public Class [PARAMETERS]
                    Public Const BANK_ID As String = "@BankId"
                    Public Const USERS As String = "@Users"
                    Public Const INCLUSIVE_TRANSACTION_DATE As String = "@InclusiveTransactionDate"
                End Class
            End Class

            Partial Public Class GET_BANK_TRANSFER_LIST
                ''' <summary>
                ''' The transfer list filters by bank and by a start and end date pair. The name
                ''' alone does not say whether each end of the range is inclusive; that is set
                ''' inside the procedure.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[getBankTransferList]"
                Partial Public Class [PARAMETERS]
                    Public Const BANK_ID As String = "@BankId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Partial Public Class DELETE_CASHBOOK
                ''' <summary>
                ''' Each delete routine from here to DELETE_CASHBOOK_TEMPLATE_LINE takes only the
                ''' key of the row to remove. Any effect on related rows happens inside the
                ''' procedure, not through extra parameters.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[deleteCashbook]"
                Partial Public Class [PARAMETERS]
                    Public Const CASHBOOK_ID As String = "@CashbookId"
                End Class
            End Class

            Partial Public Class DELETE_CASHBOOK_LINE
                ''' <summary>
                ''' A cashbook line is deleted by its own id alone. No cashbook id is passed
                ''' alongside it.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[deleteCashbookLine]"
                Partial Public Class [PARAMETERS]
                    Public Const CASHBOOK_LINE_ID As String = "@CashbookLineId"
                End Class
            End Class

            Partial Public Class DELETE_CASHBOOK_TEMPLATE
                ''' <summary>
                ''' A template is deleted by id alone, and its lines have their own delete routine
                ''' below.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[deleteCashbookTemplate]"
                Partial Public Class [PARAMETERS]
                    Public Const CASHBOOK_TEMPLATE_ID As String = "@CashbookTemplateId"
                End Class
            End Class

            Partial Public Class DELETE_CASHBOOK_TEMPLATE_LINE
                ''' <summary>
                ''' A template line is deleted by its id alone, the same shape as
                ''' DELETE_CASHBOOK_LINE.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[deleteCashbookTemplateLine]"
                Partial Public Class [PARAMETERS]
                    Public Const CASHBOOK_TEMPLATE_LINE_ID As String = "@CashbookTemplateLineId"
                End Class
            End Class

            Partial Public Class GET_AUTOMATIC_PAYMENT_WIZARD
                ''' <summary>
                ''' The wizard query takes two dates, two switches that add suppliers lacking tax
                ''' numbers or banking details, and three filters: supplier, group and sort code.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[getAutomaticPaymentWizard]"
                Partial Public Class [PARAMETERS]
                    Public Const DUE_BY_DATE As String = "@DueByDate"
                    Public Const PROMPT_PAYMENT_DATE As String = "@PromptPaymentDate"
                    Public Const INCLUDE_SUPPLIERS_WITHOUT_TAX_NUMBERS As String = "@IncludeSuppliersWithoutTaxNumbers"
                    Public Const INCLUDE_SUPPLIERS_WITHOUT_BANKING_DETAILS As String = "@IncludeSuppliersWithoutBankingDetails"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                End Class
            End Class

            Partial Public Class GET_BANK_LAYOUT_FORMAT
                Public Const ROUTINE_NAME As String = "[cb].[getBankLayoutFormat]"
                Partial Public Class [PARAMETERS]
                    Public Const BANK_LAYOUT_ID As String = "@BankLayoutId"
                    Public Const FORMAT_TYPE As String = "@FormatType"
                End Class
            End Class

            Partial Public Class GET_BANK_RECONCILATION_LINES
                Public Const ROUTINE_NAME As String = "[cb].[getBankReconcilationLines]"
                Partial Public Class [PARAMETERS]
                    Public Const BANK_ACCOUNT_ID As String = "@BankAccountId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Partial Public Class GET_BANK_TRANSFER_DATA
                Public Const ROUTINE_NAME As String = "[cb].[getBankTransferData]"
                Partial Public Class [PARAMETERS]
                    Public Const BANK_ID As String = "@BankId"
                    Public Const PROCESSING_DATE As String = "@ProcessingDate"
                    Public Const BATCH_DATE As String = "@BatchDate"
                    Public Const BANK_TRANSFER_LINE_IDS As String = "@BankTransferLineIds"
                End Class
            End Class

            Partial Public Class GET_CASHBOOK
                ''' <summary>
                ''' Reads one cashbook by its id only.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[getCashbook]"
                Partial Public Class [PARAMETERS]
                    Public Const CASHBOOK_ID As String = "@CashbookId"
                End Class
            End Class

            Partial Public Class GET_CASHBOOK_LINE_CUSTOMER_OFFSETS
                Public Const ROUTINE_NAME As String = "[cb].[getCashbookLineCustomerOffsets]"
                Partial Public Class [PARAMETERS]
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const CASHBOOK_LINE_ID As String = "@CashbookLineId"
                    Public Const PROCESSING_DATE As String = "@ProcessingDate"
                End Class
            End Class

            Partial Public Class GET_CASHBOOK_LINE_SUPPLIER_OFFSETS
                ''' <summary>
                ''' This is the supplier counterpart of the customer offsets routine above, and the
                ''' other two parameters are identical. The stored offset rows are written by
                ''' MERGE_CASHBOOK_LINE_OFFSET.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[getCashbookLineSupplierOffsets]"
                Partial Public Class [PARAMETERS]
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const CASHBOOK_LINE_ID As String = "@CashbookLineId"
                    Public Const PROCESSING_DATE As String = "@ProcessingDate"
                End Class
            End Class

            Partial Public Class GET_CASHBOOK_SPLIT_LINE
                Public Const ROUTINE_NAME As String = "[cb].[getCashbookSplitLine]"
                Partial Public Class [PARAMETERS]
                    Public Const SPLIT_LINE_ID As String = "@SplitLineId"
                End Class
            End Class

            Partial Public Class GET_CASHBOOK_TEMPLATE
                ''' <summary>
                ''' Reads one template by its id, the template counterpart of GET_CASHBOOK.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[getCashbookTemplate]"
                Partial Public Class [PARAMETERS]
                    Public Const CASHBOOK_TEMPLATE_ID As String = "@CashbookTemplateId"
                End Class
            End Class

            Partial Public Class GET_CASHBOOK_TEMPLATE_SPLIT_LINE
                ''' <summary>
                ''' Same single-parameter shape as GET_CASHBOOK_SPLIT_LINE, matching the SplitLineId
                ''' column of CASHBOOK_TEMPLATE_LINE.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[getCashbookTemplateSplitLine]"
                Partial Public Class [PARAMETERS]
                    Public Const SPLIT_LINE_ID As String = "@SplitLineId"
                End Class
            End Class

            Partial Public Class MERGE_BANK_RECONCILIATION
                Public Const ROUTINE_NAME As String = "[cb].[mergeBankReconciliation]"
                Partial Public Class [PARAMETERS]
                    Public Const BANK_RECONCILIATION_ID As String = "@BankReconciliationId"
                    Public Const BANK_ACCOUNT_ID As String = "@BankAccountId"
                    Public Const BANK_STATEMENT_REFERENCE As String = "@BankStatementReference"
                    Public Const OPENING_BALANCE As String = "@OpeningBalance"
                    Public Const CLOSING_BALANCE As String = "@ClosingBalance"
                    Public Const PROCESSED As String = "@Processed"
                    Public Const BANK_STATEMENT_START_DATE As String = "@BankStatementStartDate"
                    Public Const BANK_STATEMENT_END_DATE As String = "@BankStatementEndDate"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY = "@ApplicationKey"
                End Class
            End Class

            Partial Public Class MERGE_BANK_RECONCILIATION_GROUP_BY_OPTION
                ''' <summary>
                ''' The three parameters match the three columns of
                ''' BANK_RECONCILIATION_GROUP_BY_OPTION exactly. This routine declares no
                ''' application key and no audit columns.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[mergeBankReconciliationGroupByOption]"
                Partial Public Class [PARAMETERS]
                    Public Const BANK_RECONCILIATION_GROUP_BY_OPTION_ID As String = "@BankReconciliationGroupByOptionId"
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const BANK_RECONCILIATION_GROUP_BY_METHOD_ID As String = "@BankReconciliationGroupByMethodId"
                End Class
            End Class

            Partial Public Class MERGE_BANK_RECONCILIATION_LINE
                Public Const ROUTINE_NAME As String = "[cb].[mergeBankReconciliationLine]"
                Partial Public Class [PARAMETERS]
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const TEMP_PRESENTED As String = "@TempPresented"
                    Public Const BANK_RECONCILIATION_ID As String = "@BankReconciliationId"
                    Public Const PROCESSED As String = "@Processed"
                    Public Const APPLICATION_KEY = "@ApplicationKey"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                End Class
            End Class

            Partial Public Class MERGE_CASHBOOK
                Public Const ROUTINE_NAME As String = "[cb].[mergeCashbook]"
                Partial Public Class [PARAMETERS]
                    Public Const CASHBOOK_ID As String = "@CashbookId"
                    Public Const CASHBOOK_NUMBER As String = "@CashbookNumber"
                    Public Const BANK_ACCOUNT_ID As String = "@BankAccountId"
                    Public Const USER_ID As String = "@UserId"
                    Public Const IS_POSTED As String = "@IsPosted"
                    Public Const DESCRIPTION As String = "@Description"
                    ''' <summary>
                    ''' These four flags and options are stored per cashbook, as the matching
                    ''' CASHBOOK columns show, together with the default group reference options
                    ''' below. They are passed on every merge, not set separately.
                    ''' </summary>
                    Public Const COPY_PREVIOUS_LINES_DATE As String = "@CopyPreviousLinesDate"
                    Public Const COPY_PREVIOUS_LINES_DESCRIPTION As String = "@CopyPreviousLinesDescription"
                    Public Const INCREMENT_REFERENCE As String = "@IncrementReference"
                    Public Const COPY_PREVIOUS_LINES_REFERENCE As String = "@CopyPreviousLinesReference"
                    Public Const DEFAULT_GROUP_REFERENCE As String = "@DefaultGroupReference"
                    Public Const EXCLUDE_GROUP_REFERENCE_ON_PAYMENTS As String = "@ExcludeGroupReferenceOnPayments"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY = "@ApplicationKey"
                End Class
            End Class

            Partial Public Class MERGE_CASHBOOK_LINE
                Public Const ROUTINE_NAME As String = "[cb].[mergeCashbookLine]"
                Partial Public Class [PARAMETERS]
                    Public Const CASHBOOK_LINE_ID As String = "@CashbookLineId"
                    Public Const CASHBOOK_ID As String = "@CashbookId"
                    Public Const SPLIT_LINE_ID As String = "@SplitLineId"
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const JOB_ID As String = "@JobId"
                    Public Const LINE_NO As String = "@LineNo"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const GROUP_REFERENCE As String = "@GroupReference"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const PAYEE As String = "@Payee"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    ''' <summary>
                    ''' Six local amounts each have a foreign counterpart below: deposit, payment,
                    ''' voluntary, withholding, discount and tax. A caller therefore supplies twelve
                    ''' amount parameters for one line.
                    ''' </summary>
                    Public Const DEPOSIT As String = "@Deposit"
                    Public Const PAYMENT As String = "@Payment"
                    Public Const VOLUNTARY_AMOUNT As String = "@VoluntaryAmount"
                    Public Const WITH_HOLDING_AMOUNT As String = "@WithHoldingAmount"
                    Public Const DISCOUNT_AMOUNT As String = "@DiscountAmount"
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const TAX As String = "@Tax"
                    Public Const FOREIGN_DEPOSIT As String = "@ForeignDeposit"
                    Public Const FOREIGN_PAYMENT As String = "@ForeignPayment"
                    Public Const FOREIGN_VOLUNTARY_AMOUNT As String = "@ForeignVoluntaryAmount"
                    Public Const FOREIGN_WITH_HOLDING_AMOUNT As String = "@ForeignWithHoldingAmount"
                    Public Const FOREIGN_DISCOUNT_AMOUNT As String = "@ForeignDiscountAmount"
                    Public Const FOREIGN_TAX As String = "@ForeignTax"
                    ''' <summary>
                    ''' The currency id, the fixed-rate flag and the rate travel with the foreign
                    ''' amounts. The table's SystemExchangeRate column is the only rate column
                    ''' without a parameter.
                    ''' </summary>
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "@ExchangeRate"
                    ''' <summary>
                    ''' Presentation, printing, EFT, bank details and the cash, cheque and
                    ''' cheque-number fields are all line-level values. They are passed on every
                    ''' merge of the line.
                    ''' </summary>
                    Public Const PRESENTED As String = "@Presented"
                    Public Const PRINTABLE As String = "@Printable"
                    Public Const EFT As String = "@EFT"
                    Public Const BANK_BRANCH_NUMBER As String = "@BankBranchNumber"
                    Public Const BANK_ACCOUNT_NUMBER As String = "@BankAccountNumber"
                    Public Const CASH As String = "@Cash"
                    Public Const CHEQUE As String = "@Cheque"
                    Public Const CHEQUE_NUMBER As String = "@ChequeNumber"
                    ''' <summary>
                    ''' Tax method, charge and the cost category, cost centre and stage ids complete
                    ''' the list, and each matches a CASHBOOK_LINE column of the same name.
                    ''' </summary>
                    Public Const TAX_METHOD As String = "@TaxMethod"
                    Public Const CHARGE As String = "@Charge"
                    Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
                    Public Const COST_CENTRE_ID As String = "@CostCentreId"
                    Public Const STAGE_ID As String = "@StageId"
                    Public Const APPLICATION_KEY = "@ApplicationKey"
                End Class
            End Class

            Partial Public Class MERGE_CASHBOOK_LINE_OFFSET
                Public Const ROUTINE_NAME As String = "[cb].[mergeCashbookLineOffset]"
                Partial Public Class [PARAMETERS]
                    Public Const CASHBOOK_LINE_OFFSET_ID As String = "@CashbookLineOffsetId"
                    Public Const CASHBOOK_LINE_ID As String = "@CashbookLineId"
                    Public Const AMOUNT As String = "@Amount"
                    Public Const DISCOUNT_AMOUNT As String = "@DiscountAmount"
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const APPLICATION_KEY = "@ApplicationKey"
                End Class
            End Class

            Partial Public Class MERGE_CASHBOOK_TEMPLATE
                Public Const ROUTINE_NAME As String = "[cb].[mergeCashbookTemplate]"
                Partial Public Class [PARAMETERS]
                    Public Const CASHBOOK_TEMPLATE_ID As String = "@CashbookTemplateId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const BANK_ACCOUNT_ID As String = "@BankAccountId"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY = "@ApplicationKey"
                End Class
            End Class

            Partial Public Class MERGE_CASHBOOK_TEMPLATE_LINE
                Public Const ROUTINE_NAME As String = "[cb].[mergeCashbookTemplateLine]"
                Partial Public Class [PARAMETERS]
                    Public Const CASHBOOK_TEMPLATE_LINE_ID As String = "@CashbookTemplateLineId"
                    Public Const CASHBOOK_TEMPLATE_ID As String = "@CashbookTemplateId"
                    Public Const SPLIT_LINE_ID As String = "@SplitLineId"
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const JOB_ID As String = "@JobId"
                    Public Const LINE_NO As String = "@LineNo"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const DEPOSIT As String = "@Deposit"
                    Public Const PAYMENT As String = "@Payment"
                    Public Const DISCOUNT_AMOUNT As String = "@DiscountAmount"
                    Public Const ACCOUNT_TYPE As String = "@AccountType"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const SETTLEMENT_DISCOUNT As String = "@SettlementDiscount"
                    Public Const PRESENTED As String = "@Presented"
                    Public Const EFT As String = "@EFT"
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const TAX As String = "@Tax"
                    Public Const PAYEE As String = "@Payee"
                    Public Const BANK_BRANCH_NUMBER As String = "@BankBranchNumber"
                    Public Const BANK_ACCOUNT_NUMBER As String = "@BankAccountNumber"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "@ExchangeRate"
                    Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
                    Public Const COST_CENTRE_ID As String = "@CostCentreId"
                    Public Const STAGE_ID As String = "@StageId"
                    Public Const CHARGE As String = "@Charge"
                    Public Const PRINTABLE As String = "@Printable"
                End Class
            End Class

            Partial Public Class MERGE_DEFAULT
                ''' <summary>
                ''' Writes one key and value pair into the DEFAULTS table; OptionKey picks the row.
                ''' No application key or audit parameters are declared for it.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[mergeDefault]"
                Partial Public Class [PARAMETERS]
                    Public Const OPTION_KEY As String = "@OptionKey"
                    Public Const OPTION_VALUE As String = "@OptionValue"
                End Class
            End Class

            Partial Public Class QUICK_SEARCH_CASHBOOK
                Public Const ROUTINE_NAME As String = "[cb].[quickSearchCashbook]"
                Partial Public Class [PARAMETERS]
                    Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
                    Public Const BATCH_NO As String = "@BatchNo"
                End Class
            End Class

            Partial Public Class RESET_BANK_RECONCILIATION_STATE
                ''' <summary>
                ''' Resets state for a whole bank account, with no reconciliation id and no date
                ''' range, so it acts on the account rather than on a single reconciliation.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cb].[resetBankReconciliationState]"
                Partial Public Class [PARAMETERS]
                    Public Const BANK_ACCOUNT_ID As String = "@BankAccountId"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

        End Class

        Partial Public Class TABLES

            Partial Public Class BANK_LAYOUT
                ''' <summary>
                ''' Each table class holds a bracketed TABLE_NAME for use in SQL text, and a FIELDS
                ''' class of unbracketed column names without the @. That is the form used to read a
                ''' column by name from a data reader or a data row.
                ''' </summary>
                Public Const TABLE_NAME As String = "[cb].[BankLayout]"
                Partial Public Class FIELDS
                    Public Const BANK_LAYOUT_ID As String = "BankLayoutId"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const FILE_NAME As String = "FileName"
                    Public Const HEADER_COUNT As String = "HeaderCount"
                    Public Const FOOTER_COUNT As String = "FooterCount"
                    Public Const FILE_DELIMTER As String = "FileDelimter"
                    Public Const END_OF_LINE_CHARACTER As String = "EndOfLineCharacter"
                    ''' <summary>
                    ''' Of the columns listed here, only the layout id identifies the row.
                    ''' HeaderCount, FooterCount, delimiter, end-of-line character and sequence
                    ''' number are per-layout settings.
                    ''' </summary>
                    Public Const SEQUENCE_NUMBER As String = "SequenceNumber"
                End Class
            End Class

            Partial Public Class BANK_LAYOUT_DETAIL
                ''' <summary>
                ''' Each detail row carries BankLayoutId, which ties it to a BANK_LAYOUT row.
                ''' SortOrder, Location, Length, Value, FormatString and Alignment describe that one
                ''' detail entry.
                ''' </summary>
                Public Const TABLE_NAME As String = "[cb].[BankLayoutDetail]"
                Partial Public Class FIELDS
                    Public Const BANK_LAYOUT_DETAIL_ID As String = "BankLayoutDetailId"
                    Public Const BANK_LAYOUT_ID As String = "BankLayoutId"
                    Public Const LOCATION As String = "Location"
                    Public Const SORT_ORDER As String = "SortOrder"
                    Public Const LENGTH As String = "Length"
                    Public Const VALUE As String = "Value"
                    Public Const FORMAT_STRING As String = "FormatString"
                    Public Const ALIGNMENT As String = "Alignment"
                End Class
            End Class

            Partial Public Class BANK_RECONCILIATION
                ''' <summary>
                ''' RecordStamp appears on most tables here, 11 of the 15, but no routine above
                ''' takes a RecordStamp parameter.
                ''' </summary>
                Public Const TABLE_NAME As String = "[cb].[BankReconciliation]"
                Partial Public Class FIELDS
                    Public Const BANK_RECONCILIATION_ID As String = "BankReconciliationId"
                    Public Const BANK_ACCOUNT_ID As String = "BankAccountId"
                    Public Const BANK_STATEMENT_REFERENCE As String = "BankStatementReference"
                    Public Const OPENING_BALANCE As String = "OpeningBalance"
                    Public Const CLOSING_BALANCE As String = "ClosingBalance"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    Public Const PROCESSED As String = "Processed"
                    Public Const BANK_STATEMENT_START_DATE As String = "BankStatementStartDate"
                    Public Const BANK_STATEMENT_END_DATE As String = "BankStatementEndDate"
                End Class
            End Class

            Partial Public Class BANK_RECONCILIATION_GROUP_BY_OPTION
                Public Const TABLE_NAME As String = "[cb].[BankReconciliationGroupByOption]"
                Partial Public Class FIELDS
                    Public Const BANK_RECONCILIATION_GROUP_BY_OPTION_ID As String = "BankReconciliationGroupByOptionId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const BANK_RECONCILIATION_GROUP_BY_METHOD_ID As String = "BankReconciliationGroupByMethodId"
                End Class
            End Class

            Partial Public Class BANK_TRANSFER
                Public Const TABLE_NAME As String = "[cb].[BankTransfer]"
                Partial Public Class FIELDS
                    Public Const BANK_TRANSFER_ID As String = "BankTransferId"
                    Public Const BANK_ACCOUNT_ID As String = "BankAccountId"
                    Public Const POSTED_DATE As String = "PostedDate"
                    Public Const FILE_DATA As String = "FileData"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            Partial Public Class BANK_TRANSFER_LINE
                ''' <summary>
                ''' There is no id column of its own here: CashbookLineId comes first and
                ''' BankTransferId links the line to its header.
                ''' </summary>
                Public Const TABLE_NAME As String = "[cb].[BankTransferLine]"
                Partial Public Class FIELDS
                    Public Const CASHBOOK_LINE_ID As String = "CashbookLineId"
                    Public Const BANK_TRANSFER_ID As String = "BankTransferId"
                    Public Const BANK_ACCOUNT_ID As String = "BankAccountId"
                    Public Const TRANSACTION_REFERENCE As String = "TransactionReference"
                    Public Const PAYEE_REFERENCE As String = "PayeeReference"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const PAYMENT As String = "Payment"
                    Public Const DEPOSIT As String = "Deposit"
                    Public Const WITH_HOLDING_AMOUNT As String = "WithHoldingAmount"
                    Public Const BANK_BRANCH_NUMBER As String = "BankBranchNumber"
                    Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                    Public Const PAYEE As String = "Payee"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            Partial Public Class CASHBOOK
                ''' <summary>
                ''' AuditNo is the only numbering column on the cashbook that the merge routine does
                ''' not take. BatchNo and SequenceNo are supplied by the caller.
                ''' </summary>
                Public Const TABLE_NAME As String = "[cb].[Cashbook]"
                Partial Public Class FIELDS
                    Public Const CASHBOOK_ID As String = "CashbookId"
                    Public Const CASHBOOK_NUMBER As String = "CashbookNumber"
                    Public Const BANK_ACCOUNT_ID As String = "BankAccountId"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const COPY_PREVIOUS_LINES_DATE As String = "CopyPreviousLinesDate"
                    Public Const COPY_PREVIOUS_LINES_DESCRIPTION As String = "CopyPreviousLinesDescription"
                    Public Const INCREMENT_REFERENCE As String = "IncrementReference"
                    Public Const COPY_PREVIOUS_LINES_REFERENCE As String = "CopyPreviousLinesReference"
                    Public Const DEFAULT_GROUP_REFERENCE As String = "DefaultGroupReference"
                    Public Const EXCLUDE_GROUP_REFERENCE_ON_PAYMENTS As String = "ExcludeGroupReferenceOnPayments"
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

            Partial Public Class CASHBOOK_LINE
                ''' <summary>
                ''' Each line holds both a local and a foreign value for the six amounts.
                ''' SystemExchangeRate sits beside ExchangeRate and is the only non-stamp column
                ''' that MERGE_CASHBOOK_LINE does not set.
                ''' </summary>
                Public Const TABLE_NAME As String = "[cb].[CashbookLine]"
                Partial Public Class FIELDS
                    Public Const CASHBOOK_LINE_ID As String = "CashbookLineId"
                    Public Const CASHBOOK_ID As String = "CashbookId"
                    Public Const SPLIT_LINE_ID As String = "SplitLineId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const JOB_ID As String = "JobId"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const GROUP_REFERENCE As String = "GroupReference"
                    Public Const REFERENCE As String = "Reference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const PAYEE As String = "Payee"
                    Public Const DEPOSIT As String = "Deposit"
                    Public Const PAYMENT As String = "Payment"
                    Public Const VOLUNTARY_AMOUNT As String = "VoluntaryAmount"
                    Public Const WITH_HOLDING_AMOUNT As String = "WithHoldingAmount"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    Public Const PRESENTED As String = "Presented"
                    Public Const PRINTABLE As String = "Printable"
                    Public Const EFT As String = "EFT"
                    Public Const BANK_BRANCH_NUMBER As String = "BankBranchNumber"
                    Public Const BANK_ACCOUNT_NUMBER As String = "BankAccountNumber"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const TAX As String = "Tax"
                    Public Const DISCOUNT_AMOUNT As String = "DiscountAmount"
                    Public Const FOREIGN_DEPOSIT As String = "ForeignDeposit"
                    Public Const FOREIGN_PAYMENT As String = "ForeignPayment"
                    Public Const FOREIGN_VOLUNTARY_AMOUNT As String = "ForeignVoluntaryAmount"
                    Public Const FOREIGN_WITH_HOLDING_AMOUNT As String = "ForeignWithHoldingAmount"
                    Public Const FOREIGN_DISCOUNT_AMOUNT As String = "ForeignDiscountAmount"
                    Public Const FOREIGN_TAX As String = "ForeignTax"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                    Public Const CASH As String = "Cash"
                    Public Const CHEQUE As String = "Cheque"
                    Public Const CHEQUE_NUMBER As String = "ChequeNumber"
                    Public Const TAX_METHOD As String = "TaxMethod"
                    Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                    Public Const COST_CENTRE_ID As String = "CostCentreId"
                    Public Const STAGE_ID As String = "StageId"
                    Public Const CHARGE As String = "Charge"

                End Class
            End Class

            Partial Public Class CASHBOOK_LINE_OFFSET
                ''' <summary>
                ''' An offset row pairs a cashbook line with a TransactionId and records the amount
                ''' and discount applied.
                ''' </summary>
                Public Const TABLE_NAME As String = "[cb].[CashbookLineOffset]"
                Partial Public Class FIELDS
                    Public Const CASHBOOK_LINE_OFFSET_ID As String = "CashbookLineOffsetId"
                    Public Const CASHBOOK_LINE_ID As String = "CashbookLineId"
                    Public Const AMOUNT As String = "Amount"
                    Public Const DISCOUNT_AMOUNT As String = "DiscountAmount"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            Partial Public Class CASHBOOK_TEMPLATE
                ''' <summary>
                ''' The template header mirrors part of the cashbook header, adding Code and
                ''' IsActive, and has no batch or sequence numbers.
                ''' </summary>
                Public Const TABLE_NAME As String = "[cb].[CashbookTemplate]"
                Partial Public Class FIELDS
                    Public Const CASHBOOK_TEMPLATE_ID As String = "CashbookTemplateId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const BANK_ACCOUNT_ID As String = "BankAccountId"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            Partial Public Class CASHBOOK_TEMPLATE_LINE
                Public Const TABLE_NAME As String = "[cb].[CashbookTemplateLine]"
                Partial Public Class FIELDS
                    Public Const CASHBOOK_TEMPLATE_LINE_ID As String = "CashbookTemplateLineId"
                    Public Const CASHBOOK_TEMPLATE_ID As String = "CashbookTemplateId"
                    Public Const SPLIT_LINE_ID As String = "SplitLineId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const JOB_ID As String = "JobId"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const DEPOSIT As String = "Deposit"
                    Public Const PAYMENT As String = "Payment"
                    Public Const DISCOUNT_AMOUNT As String = "DiscountAmount"
                    Public Const ACCOUNT_TYPE As String = "AccountType"
                    Public Const REFERENCE As String = "Reference"
                    Public Const SETTLEMENT_DISCOUNT As String = "SettlementDiscount"
                    Public Const PRESENTED As String = "Presented"
                    Public Const EFT As String = "EFT"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const TAX As String = "Tax"
                    Public Const PAYEE As String = "Payee"
                    Public Const BANK_ACCOUNT_NUMBER As String = "BankAccountNumber"
                    Public Const BANK_BRANCH_NUMBER As String = "BankBranchNumber"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                    Public Const COST_CENTRE_ID As String = "CostCentreId"
                    Public Const STAGE_ID As String = "StageId"
                    Public Const CHARGE As String = "Charge"
                    Public Const PRINTABLE As String = "Printable"
                End Class
            End Class

            Partial Public Class CLEARING_TRANSACTION
                ''' <summary>
                ''' All 26 columns are repeated unchanged in the CLEARING_TRANSACTION_EXPANDED view
                ''' below. A column added here should be checked against that view's FIELDS as well.
                ''' </summary>
                Public Const TABLE_NAME As String = "[cb].[ClearingTransaction]"
                Partial Public Class FIELDS
                    Public Const CLEARING_TRANSACTION_ID As String = "ClearingTransactionId"
                    Public Const SOURCE_ID As String = "SourceId"
                    Public Const SOURCE_TRANSACTION_TYPE_ID As String = "SourceTransactionTypeId"
                    Public Const PARENT_SOURCE_ID As String = "ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "ParentSourceTransactionTypeId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const AMOUNT As String = "Amount"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                    Public Const FOREIGN_AMOUNT As String = "ForeignAmount"
                    Public Const CHEQUE_NUMBER As String = "ChequeNumber"
                    Public Const PAYEE As String = "Payee"
                    Public Const BANK_NAME As String = "BankName"
                    Public Const BANK_BRANCH_NUMBER As String = "BankBranchNumber"
                    Public Const AUTHORIZATION_NUMBER As String = "AuthorizationNumber"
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

            Partial Public Class BANK_DEPOSIT
                ''' <summary>
                ''' The deposit header stores only the account and the posted date besides its id
                ''' and RecordStamp, and its lines live in BANK_DEPOSIT_LINE.
                ''' </summary>
                Public Const TABLE_NAME As String = "[cb].[BankDeposit]"
                Partial Public Class FIELDS
                    Public Const BANK_DEPOSIT_ID As String = "BankDepositId"
                    Public Const BANK_ACCOUNT_ID As String = "BankAccountId"
                    Public Const POSTED_DATE As String = "PostedDate"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class


            Partial Public Class BANK_DEPOSIT_LINE
                ''' <summary>
                ''' Unlike BANK_TRANSFER_LINE, a deposit line has its own BankDepositLineId and
                ''' carries BankDepositId as the link to its header.
                ''' </summary>
                Public Const TABLE_NAME As String = "[cb].[BankDepositLine]"
                Partial Public Class FIELDS
                    Public Const BANK_DEPOSIT_LINE_ID As String = "BankDepositLineId"
                    Public Const BANK_DEPOSIT_ID As String = "BankDepositId"
                    Public Const BANK_ACCOUNT_ID As String = "BankAccountId"
                    Public Const TRANSACTION_REFERENCE As String = "TransactionReference"
                    Public Const CHEQUE_NUMBER As String = "ChequeNumber"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const AMOUNT As String = "Amount"
                    Public Const BANK_BRANCH_NUMBER As String = "BankBranchNumber"
                    Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                    Public Const PAYEE As String = "Payee"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const CASH As String = "Cash"
                    Public Const CHEQUE As String = "Cheque"
                    Public Const USER_ID As String = "UserId"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' Represents cb.Defaults, the options key/value table for the module CheckBook.CashBook.
            ''' </summary>
            Partial Public Class DEFAULTS
                ''' <summary>
                ''' Rows are written one at a time through MERGE_DEFAULT using OptionKey and
                ''' OptionValue. DEFAULTS_EXPANDED below exposes settings as named columns instead.
                ''' </summary>
                Public Const TABLE_NAME As String = "[cb].[Defaults]"
                Partial Public Class FIELDS
                    Public Const OPTION_KEY As String = "OptionKey"
                    Public Const OPTION_VALUE As String = "OptionValue"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

        End Class

        Partial Public Class VIEWS
            Partial Public Class CLEARING_TRANSACTION_EXPANDED
                ''' <summary>
                ''' View classes use VIEW_NAME where table classes use TABLE_NAME. The FIELDS list
                ''' here starts with the same 26 column names as CLEARING_TRANSACTION, in the same
                ''' order.
                ''' </summary>
                Public Const VIEW_NAME As String = "[cb].[ClearingTransactionExpanded]"
                Partial Public Class FIELDS
                    Public Const CLEARING_TRANSACTION_ID As String = "ClearingTransactionId"
                    Public Const SOURCE_ID As String = "SourceId"
                    Public Const SOURCE_TRANSACTION_TYPE_ID As String = "SourceTransactionTypeId"
                    Public Const PARENT_SOURCE_ID As String = "ParentSourceId"
                    Public Const PARENT_SOURCE_TRANSACTION_TYPE_ID As String = "ParentSourceTransactionTypeId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const AMOUNT As String = "Amount"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                    Public Const FOREIGN_AMOUNT As String = "ForeignAmount"
                    Public Const CHEQUE_NUMBER As String = "ChequeNumber"
                    Public Const PAYEE As String = "Payee"
                    Public Const BANK_NAME As String = "BankName"
                    Public Const BANK_BRANCH_NUMBER As String = "BankBranchNumber"
                    Public Const AUTHORIZATION_NUMBER As String = "AuthorizationNumber"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                    ''' <summary>
                    ''' These four columns are the only ones not on the table. They give the code
                    ''' and description of the account and currency whose AccountId and CurrencyId
                    ''' appear above.
                    ''' </summary>
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                End Class
            End Class

            Partial Public Class DEFAULTS_EXPANDED
                ''' <summary>
                ''' Exposes eight settings as separate named columns, so a caller reads a setting by
                ''' column name here, whereas in the DEFAULTS table it finds a row by its OptionKey
                ''' value.
                ''' </summary>
                Public Const VIEW_NAME As String = "[cb].[DefaultsExpanded]"
                Partial Public Class FIELDS
                    Public Const PROJECT_LEVEL As String = "ProjectLevel"
                    Public Const FORCE_PROJECT As String = "ForceProject"
                    Public Const ANALYSIS_CODE_LEVEL As String = "AnalysisCodeLevel"
                    Public Const FORCE_ANALYSIS_CODE As String = "ForceAnalysisCode"
                    Public Const SHOW_AUTO_POSTING_SCREEN As String = "ShowAutoPostingScreen"
                    Public Const TAX_ON_PAYMENT_CONTROL As String = "TaxOnPaymentControl"
                    Public Const TAX_ON_RECEIPT_CONTROL As String = "TaxOnReceiptControl"
                    Public Const RETRIEVE_DATE As String = "RetrieveDate"
                End Class
            End Class

        End Class

    End Class

End Namespace
