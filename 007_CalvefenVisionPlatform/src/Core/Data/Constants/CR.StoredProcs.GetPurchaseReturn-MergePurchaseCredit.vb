' Holds compile-time string constants that name stored procedures in the database's cr schema and
' the parameters each one takes, so data-access code can build commands without repeating literal
' names. Each routine gets its own nested class: ROUTINE_NAME holds the schema-qualified,
' bracket-quoted procedure name, and a nested PARAMETERS class lists the @-prefixed parameter
' names. One routine also carries a FIELDS class of output column names. Nesting gives each
' routine its own scope, so the same constant name, such as SUPPLIER_ID, appears under many
' routines without clashing, and callers reach a value through the full path, for example
' CR.STORED_PROCS.GET_SUPPLIER_ENQUIRY.PARAMETERS.SUPPLIER_ID. Nothing here executes, and every
' value must match the database definition character for character.
Namespace Core.Data.Constants
    Partial Public Class CR

        Partial Public Class STORED_PROCS

            Partial Public Class GET_PURCHASE_RETURN

                ''' <summary>
                ''' The single parameter for the purchase return lookup. GET_PURCHASE_RETURN is
                ''' declared Partial, so this nested class merges with any other members declared
                ''' under that class name in this namespace.
                ''' </summary>
                Public Class PARAMETERS
                    ''' <summary>
                    ''' The string is sent to the database as a parameter name, so it must equal the
                    ''' procedure's declared parameter, including the leading @. The compiler cannot
                    ''' check that, so a mismatch only shows when the command runs.
                    ''' </summary>
                    Public Const PURCHASE_RETURN_ID As String = "@PurchaseReturnId"
                End Class
            End Class

            Public Class GET_PURCHASE_TEMPLATE
                ''' <summary>
                ''' The name is schema-qualified and bracket-quoted, which is the T-SQL form for
                ''' delimited identifiers, so it can be used as-is wherever a procedure name is
                ''' expected. As a Const, the value is copied into each referencing assembly at
                ''' compile time, so changing it means rebuilding those assemblies too.
                ''' </summary>
                Public Const ROUTINE_NAME = "[cr].[getPurchaseTemplate]"
                Public Class PARAMETERS
                    Public Const PURCHASE_TEMPLATE_ID As String = "@PurchaseTemplateId"
                End Class
            End Class

            Public Class GET_SUPPLIER_DELIVERY_METHOD_ENQUIRY
                Public Const ROUTINE_NAME = "[cr].[getSupplierDeliveryMethodEnquiry]"
                Public Class PARAMETERS
                    ''' <summary>
                    ''' System.String and String are the same type, so the mix of the two spellings
                    ''' across this file makes no difference to the constants.
                    ''' </summary>
                    Public Const SUPPLIER_ID As System.String = "@SupplierId"
                End Class
            End Class

            ''' <summary>
            ''' The saved-transaction header and lines routines take the identical three parameters
            ''' with identical strings, so the same supplier id and date range can be bound to both
            ''' calls.
            ''' </summary>
            Public Class GET_SUPPLIER_SAVED_TRANSACTION_HEADER
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierSavedTransactionHeader]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    ''' <summary>
                    ''' START_DATE and END_DATE carry a date window to the procedure. Nothing here
                    ''' defines whether its ends are inclusive; that is settled in the procedure
                    ''' body.
                    ''' </summary>
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            Public Class GET_SUPPLIER_SAVED_TRANSACTION_LINES
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierSavedTransactionLines]"

                ''' <summary>
                ''' The lines routine has its own PARAMETERS class even though the strings equal the
                ''' header's. Editing a value in one class leaves the other unchanged.
                ''' </summary>
                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' The same header/lines pairing with a supplier-plus-date-range parameter set repeats
            ''' for requisition, order, delivery, return, invoice and credit history. A parameter
            ''' added to one procedure must be added to that routine's own PARAMETERS class; it does
            ''' not appear in the others.
            ''' </summary>
            Public Class GET_SUPPLIER_REQUISITION_HISTORY_HEADER
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierRequisitionHistoryHeader]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            Public Class GET_SUPPLIER_REQUISITION_HISTORY_LINES
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierRequisitionHistoryLines]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' The order history pair follows the same three-parameter shape as the requisition
            ''' pair above.
            ''' </summary>
            Public Class GET_SUPPLIER_ORDER_HISTORY_HEADER
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierOrderHistoryHeader]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            Public Class GET_SUPPLIER_ORDER_HISTORY_LINES
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierOrderHistoryLines]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' The delivery history pair, again with the supplier id and a start and end date.
            ''' </summary>
            Public Class GET_SUPPLIER_DELIVERY_HISTORY_HEADER
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierDeliveryHistoryHeader]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            Public Class GET_SUPPLIER_DELIVERY_HISTORY_LINES
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierDeliveryHistoryLines]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' The return history pair, the same supplier and date-window parameters as the other
            ''' history pairs.
            ''' </summary>
            Public Class GET_SUPPLIER_RETURN_HISTORY_HEADER
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierReturnHistoryHeader]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            Public Class GET_SUPPLIER_RETURN_HISTORY_LINES
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierReturnHistoryLines]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' The invoice history pair with the shared three-parameter shape.
            ''' </summary>
            Public Class GET_SUPPLIER_INVOICE_HISTORY_HEADER
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierInvoiceHistoryHeader]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            Public Class GET_SUPPLIER_INVOICE_HISTORY_LINES
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierInvoiceHistoryLines]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' The credit history pair, the last of the repeated header/lines history routines.
            ''' </summary>
            Public Class GET_SUPPLIER_CREDIT_HISTORY_HEADER
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierCreditHistoryHeader]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            Public Class GET_SUPPLIER_CREDIT_HISTORY_LINES
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierCreditHistoryLines]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' The parameters are grouped by blank lines. First come the scope ids (location,
            ''' supplier, user). Next is a USE_TRANSACTION_HISTORY value listed with a start date,
            ''' end date and frequency in days. Then USE_ORDER_ENTRY with a forward date, then
            ''' ONE_ORDER_PER_LOCATION. Last is a block of sales-history, transaction-date and
            ''' product-display options. The grouping is only visual; the strings are what the
            ''' procedure sees.
            ''' </summary>
            Public Class GET_PURCHASE_ORDER_SUGGEST
                Public Const ROUTINE_NAME As String = "[cr].[getPurchaseOrderSuggest]"

                Public Class PARAMETERS
                    Public Const LOCATION_ID As String = "@LocationId"

                    Public Const SUPPLIER_ID As String = "@SupplierId"

                    Public Const USER_ID As String = "@UserId"

                    Public Const USE_TRANSACTION_HISTORY As String = "@UseTransactionHistory"
                    Public Const TRANSACTION_HISTORY_START_DATE As String = "@TransactionHistoryStartDate"
                    Public Const TRANSACTION_HISTORY_END_DATE As String = "@TransactionHistoryEndDate"
                    ''' <summary>
                    ''' The frequency is a separate value in days, passed alongside the start and
                    ''' end dates rather than derived from them here.
                    ''' </summary>
                    Public Const TRANSACTION_HISTORY_FREQUENCY_IN_DAYS As String = "@TransactionHistoryFrequencyInDays"

                    Public Const USE_ORDER_ENTRY As String = "@UseOrderEntry"
                    Public Const ORDER_ENTRY_FORWARD_DATE As String = "@OrderEntryForwardDate"

                    Public Const ONE_ORDER_PER_LOCATION As String = "@OneOrderPerLocation"

                    Public Const USE_SALES_HISTORY As String = "@UseSalesHistory"
                    ''' <summary>
                    ''' TRANSACTION_DATE is a separate parameter from the transaction-history start
                    ''' and end dates, so a caller binds it on its own.
                    ''' </summary>
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const SHOW_ALL_SUPPLIER_PRODUCTS As String = "@ShowAllSupplierProducts"
                    Public Const PRODUCTS_NOT_INCLUDED_ID As String = "@ProductsNotIncludedId"
                End Class
            End Class

            ''' <summary>
            ''' The line-details routine reuses the suggest routine's history window, frequency and
            ''' forward-date strings exactly. It has no USE_ values and narrows to one LOCATION_ID
            ''' and one PRODUCT_ID, so the window values used for a suggestion can be passed again
            ''' to fetch one line's details.
            ''' </summary>
            Public Class GET_PURCHASE_ORDER_SUGGEST_LINE_DETAILS
                Public Const ROUTINE_NAME As String = "[cr].[getPurchaseOrderSuggestLineDetails]"

                Public Class PARAMETERS
                    Public Const LOCATION_ID As String = "@LocationId"

                    Public Const PRODUCT_ID As String = "@ProductId"

                    Public Const TRANSACTION_HISTORY_START_DATE As String = "@TransactionHistoryStartDate"
                    Public Const TRANSACTION_HISTORY_END_DATE As String = "@TransactionHistoryEndDate"
                    Public Const TRANSACTION_HISTORY_FREQUENCY_IN_DAYS As String = "@TransactionHistoryFrequencyInDays"
                    Public Const ORDER_ENTRY_FORWARD_DATE As String = "@OrderEntryForwardDate"
                End Class
            End Class

            ''' <summary>
            ''' The wizard adds supplier and product filters, each by id, group and sort code, on
            ''' top of the suggest options. Compared with GET_PURCHASE_ORDER_SUGGEST, it has no
            ''' USER_ID, ONE_ORDER_PER_LOCATION, USE_SALES_HISTORY, TRANSACTION_DATE or
            ''' PRODUCTS_NOT_INCLUDED_ID, and it adds SHOW_HIGHEST_PRIORITY_SUPPLIERS.
            ''' </summary>
            Public Class GET_SUGGEST_ORDERS_WIZARD
                Public Const ROUTINE_NAME As String = "[cr].[getSuggestOrdersWizard]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const SUPPLIER_GROUP_ID As String = "@SupplierGroupId"
                    Public Const SUPPLIER_SORT_CODE_ID As String = "@SupplierSortCodeId"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
                    Public Const PRODUCT_SORT_CODE_ID As String = "@ProductSortCodeId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const USE_TRANSACTION_HISTORY As String = "@UseTransactionHistory"
                    Public Const TRANSACTION_HISTORY_START_DATE As String = "@TransactionHistoryStartDate"
                    Public Const TRANSACTION_HISTORY_END_DATE As String = "@TransactionHistoryEndDate"
                    Public Const TRANSACTION_HISTORY_FREQUENCY_IN_DAYS As String = "@TransactionHistoryFrequencyInDays"
                    Public Const USE_ORDER_ENTRY As String = "@UseOrderEntry"
                    Public Const ORDER_ENTRY_FORWARD_DATE As String = "@OrderEntryForwardDate"
                    Public Const SHOW_ALL_SUPPLIER_PRODUCTS As String = "@ShowAllSupplierProducts"
                    ''' <summary>
                    ''' This parameter exists only in the wizard routine among the routines listed
                    ''' here.
                    ''' </summary>
                    Public Const SHOW_HIGHEST_PRIORITY_SUPPLIERS As String = "@ShowHighestPrioritySuppliers"
                End Class

            End Class

            Public Class GET_SUPPLIER_CHANGE_LOG
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierChangeLog]"

                Public Class PARAMETERS
                    Public Const PK_VALUE As String = "@PKValue"
                End Class
            End Class

            Public Class GET_SUPPLIER_ENQUIRY
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierEnquiry]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                End Class
            End Class

            Public Class GET_SUPPLIER_FINANCIAL
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierFinancial]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As System.String = "@SupplierId"
                    Public Const PROCESSING_DATE As String = "@ProcessingDate"
                End Class
            End Class

            Public Class GET_SUPPLIER_INFO
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierInfo]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' Unlike the other supplier reads here, this routine takes no supplier id. Its
                    ''' inputs are an address type id and a last retrieval date.
                    ''' </summary>
                    Public Const ADDRESS_TYPE_ID As System.String = "@AddressTypeId"
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                End Class
            End Class


            Public Class GET_SUPPLIER_JOURNAL
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierJournal]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' The journal is fetched by its own id, not by supplier.
                    ''' </summary>
                    Public Const SUPPLIER_JOURNAL_ID As System.String = "@SupplierJournalId"
                End Class

            End Class

            Public Class GET_SUPPLIER_JOURNAL_LINE_OFFSETS
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierJournalLineOffsets]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As System.String = "@SupplierId"
                    ''' <summary>
                    ''' Line offsets need both the supplier id and the journal line id, so a caller
                    ''' must hold both values.
                    ''' </summary>
                    Public Const SUPPLIER_JOURNAL_LINE_ID As System.String = "@SupplierJournalLineId"
                End Class
            End Class

            Public Class GET_SUPPLIER_JOURNAL_LINES
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierJournalLines]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As System.String = "@SupplierId"
                    Public Const START_DATE As System.String = "@StartDate"
                    ''' <summary>
                    ''' The journal lines routine uses the supplier-plus-date-range trio of the
                    ''' history routines.
                    ''' </summary>
                    Public Const END_DATE As System.String = "@EndDate"
                End Class

            End Class

            Public Class GET_SUPPLIER_OFFSET_ALLOCATION
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierOffsetAllocation]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' The allocation is fetched by its own id alone.
                    ''' </summary>
                    Public Const SUPPLIER_OFFSET_ALLOCATION_ID As System.String = "@SupplierOffsetAllocationId"
                End Class

            End Class

            Public Class GET_SUPPLIER_PRICE_ENQUIRY
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierPriceEnquiry]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As System.String = "@SupplierId"
                    Public Const PROCESSING_DATE As System.String = "@ProcessingDate"
                    ''' <summary>
                    ''' Besides the supplier id and processing date, the price enquiry takes a
                    ''' structured-stock value.
                    ''' </summary>
                    Public Const USE_STRUCTURED_STOCK As System.String = "@UseStructuredStock"
                End Class

            End Class

            Public Class GET_SUPPLIER_PURCHASE_CHART
                Public Const ROUTINE_NAME As String = "[cr].[getSupplierPurchaseChart]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As System.String = "@SupplierId"
                    Public Const SYSTEM_DATE As System.String = "@SystemDate"
                End Class

            End Class

            Public Class GET_TRANSACTION_HISTORY
                Public Const ROUTINE_NAME As String = "[cr].[getTransactionHistory]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As System.String = "@SupplierId"
                    Public Const START_DATE As System.String = "@StartDate"
                    ''' <summary>
                    ''' The transaction history routine uses the same three strings as the
                    ''' per-document history pairs.
                    ''' </summary>
                    Public Const END_DATE As System.String = "@EndDate"
                End Class

            End Class

            Public Class GET_PURCHASE_ORDER_TRACKING
                Public Const ROUTINE_NAME As String = "[cr].[getPurchaseOrderTracking]"

                Public Class PARAMETERS
                    Public Const PURCHASE_ORDER_ID As System.String = "@PurchaseOrderId"
                    ''' <summary>
                    ''' Tracking is addressed by both an order id and an order line id.
                    ''' </summary>
                    Public Const PURCHASE_ORDER_LINE_ID As System.String = "@PurchaseOrderLineId"
                End Class

                ''' <summary>
                ''' Names without the @ prefix, matching result-column naming rather than parameter
                ''' naming. Renaming a column in the procedure's output means changing the matching
                ''' value here, and the compiler will not flag a stale one.
                ''' </summary>
                Public Class FIELDS
                    Public Const LINE_NO As System.String = "LineNo"
                    Public Const TRANSACTION_TYPE As System.String = "TransactionType"
                    Public Const TRANSACTION_ID As System.String = "TransactionId"
                    Public Const TRANSACTION_TYPE_ID As System.String = "TransactionTypeId"
                    Public Const TRANSACTION_NUMBER As System.String = "TransactionNumber"
                    Public Const TRANSACTION_DATE As System.String = "TransactionDate"
                    Public Const LEDGERCODE As System.String = "LedgerCode"
                    Public Const DESCRIPTION As System.String = "Description"
                    Public Const QUANTITY As System.String = "Quantity"
                    Public Const IS_LINE_OUTSTANDING As System.String = "IsLineOutstanding"
                End Class
            End Class

            Public Class IMPORT_SUPPLIER
                Public Const ROUTINE_NAME As String = "[cr].[importSupplier]"

                ''' <summary>
                ''' This is the widest parameter set in this file. It covers identity and grouping,
                ''' credit and tax, withholding and voluntary settings, trading terms, contact
                ''' details, postal and physical addresses, bank details, per-document output
                ''' methods, ordering limits and CREATED_BY.
                ''' </summary>
                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const CODE As String = "@Code"
                    Public Const NAME As String = "@Name"
                    Public Const TRADING_NAME As String = "@TradingName"
                    Public Const HEAD_OFFICE_ID As String = "@HeadOfficeId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const REFERENCE_NUMBER_REQUIRED As String = "@ReferenceNumberRequired"
                    Public Const CREDIT_LIMIT As String = "@CreditLimit"
                    Public Const TAX_NUMBER As String = "@TaxNumber"
                    Public Const ACCOUNTING_METHOD_ID As String = "@AccountingMethodId"
                    ''' <summary>
                    ''' Withholding and voluntary settings share one shape: a method id or used
                    ''' value, a rate, and a minimum and maximum threshold. Adding a field to one
                    ''' group usually means checking the other.
                    ''' </summary>
                    Public Const WITHHOLDING_METHOD_ID As String = "@WithholdingMethodId"
                    Public Const WITHHOLDING_RATE As String = "@WithholdingRate"
                    Public Const WITHHOLDING_MINIMUM_THRESHOLD As String = "@WithholdingMinimumThreshold"
                    Public Const WITHHOLDING_MAXIMUM_THRESHOLD As String = "@WithholdingMaximumThreshold"
                    Public Const VOLUNTARY_USED As String = "@VoluntaryUsed"
                    Public Const VOLUNTARY_RATE As String = "@VoluntaryRate"
                    Public Const VOLUNTARY_MINIMUM_THRESHOLD As String = "@VoluntaryMinimumThreshold"
                    Public Const VOLUNTARY_MAXIMUM_THRESHOLD As String = "@VoluntaryMaximumThreshold"
                    Public Const TRADING_TERM_ID As String = "@TradingTermId"
                    Public Const PROMPT_PAYMENT_DISCOUNT As String = "@PromptPaymentDiscount"
                    Public Const PROMPT_PAYMENT_TEXT As String = "@PromptPaymentText"
                    Public Const REMARKS As String = "@Remarks"
                    Public Const NOTES As String = "@Notes"
                    Public Const OUTLOOK_FOLDER As String = "@OutlookFolder"
                    Public Const DOCUMENT_FOLDER As String = "@DocumentFolder"
                    Public Const WEBSITE As String = "@Website"
                    ''' <summary>
                    ''' The two telephone numbers are separate parameters, TELEPHONE1 and
                    ''' TELEPHONE2, alongside FAX.
                    ''' </summary>
                    Public Const TELEPHONE1 As String = "@Telephone1"
                    Public Const TELEPHONE2 As String = "@Telephone2"
                    Public Const FAX As String = "@Fax"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const PURCHASE_LOCATION_ID As String = "@PurchaseLocationId"
                    Public Const TAX_STATUS_ID As String = "@TaxStatusId"
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const EMAIL As String = "@Email"
                    ''' <summary>
                    ''' Postal and physical addresses use parallel five-part sets (street, suburb,
                    ''' state, post code, country) that differ only in their prefix.
                    ''' </summary>
                    Public Const POSTAL_STREET As String = "@PostalStreet"
                    Public Const POSTAL_SUBURB As String = "@PostalSuburb"
                    Public Const POSTAL_STATE As String = "@PostalState"
                    Public Const POSTAL_POST_CODE As String = "@PostalPostCode"
                    Public Const POSTAL_COUNTRY As String = "@PostalCountry"
                    Public Const PHYSICAL_STREET As String = "@PhysicalStreet"
                    Public Const PHYSICAL_SUBURB As String = "@PhysicalSuburb"
                    Public Const PHYSICAL_STATE As String = "@PhysicalState"
                    Public Const PHYSICAL_POST_CODE As String = "@PhysicalPostCode"
                    Public Const PHYSICAL_COUNTRY As String = "@PhysicalCountry"
                    ''' <summary>
                    ''' APPLICATION_KEY appears here and in several write routines below, each as
                    ''' its own constant under its own class.
                    ''' </summary>
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                    ''' <summary>
                    ''' The bank fields carry the same strings as MERGE_BANK_ACCOUNT's parameters.
                    ''' Each class keeps its own constants, so renaming one does not carry over to
                    ''' the other.
                    ''' </summary>
                    Public Const BANK_NAME As String = "@BankName"
                    Public Const BRANCH_NAME As String = "@BranchName"
                    Public Const BANK_BRANCH_NUMBER As String = "@BankBranchNumber"
                    Public Const ACCOUNT_NUMBER As String = "@AccountNumber"
                    Public Const ACCOUNT_NAME As String = "@AccountName"
                    Public Const PAYEE_REFERENCE As String = "@PayeeReference"
                    Public Const IBAN As String = "@IBAN"
                    Public Const SWIFT As String = "@SWIFT"
                    ''' <summary>
                    ''' There is one output-method parameter per document type: quote, requisition,
                    ''' order, delivery, invoice, credit, return, payment and receipt.
                    ''' </summary>
                    Public Const PURCHASE_QUOTE_OUTPUT_METHOD As String = "@PurchaseQuoteOutputMethod"
                    Public Const PURCHASE_REQUISITION_OUTPUT_METHOD As String = "@PurchaseRequisitionOutputMethod"
                    Public Const PURCHASE_ORDER_OUTPUT_METHOD As String = "@PurchaseOrderOutputMethod"
                    Public Const PURCHASE_DELIVERY_OUTPUT_METHOD As String = "@PurchaseDeliveryOutputMethod"
                    Public Const PURCHASE_INVOICE_OUTPUT_METHOD As String = "@PurchaseInvoiceOutputMethod"
                    Public Const PURCHASE_CREDIT_OUTPUT_METHOD As String = "@PurchaseCreditOutputMethod"
                    Public Const PURCHASE_RETURN_OUTPUT_METHOD As String = "@PurchaseReturnOutputMethod"
                    Public Const PAYMENT_OUTPUT_METHOD As String = "@PaymentOutputMethod"
                    Public Const RECEIPT_OUTPUT_METHOD As String = "@ReceiptOutputMethod"
                    Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions"
                    Public Const BLOCK_INVOICE_PAYMENTS As String = "@BlockInvoicePayments"
                    Public Const MINIMUM_ORDER As String = "@MinimumOrder"
                    Public Const MINIMUM_FREE_FREIGHT_ORDER As String = "@MinimumFreeFreightOrder"
                    ''' <summary>
                    ''' The import records CREATED_BY, while IMPORT_SUPPLIER_DELIVERY_METHOD and the
                    ''' approval merges take LAST_MODIFIED_BY.
                    ''' </summary>
                    Public Const CREATED_BY As String = "@CreatedBy"
                End Class
            End Class

            Public Class IMPORT_SUPPLIER_CONTACT
                Public Const ROUTINE_NAME As String = "[cr].[importSupplierContact]"

                Public Class PARAMETERS
                    Public Const CONTACT_ID As String = "@ContactId"
                    Public Const CODE As String = "@Code"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const SALUTATION As String = "@Salutation"
                    Public Const FIRST_NAME As String = "@FirstName"
                    Public Const LAST_NAME As String = "@LastName"
                    Public Const EMAIL As String = "@Email"
                    Public Const TELEPHONE As String = "@Telephone"
                    Public Const FAX As String = "@Fax"
                    Public Const MOBILE As String = "@Mobile"
                    Public Const POSITION As String = "@Position"
                    Public Const IS_PRIMARY As String = "@IsPrimary"
                    ''' <summary>
                    ''' The document parameters from PURCHASE_REQUISITION to RECEIPT follow the
                    ''' supplier's output-method list but have no quote entry. SEND_STATEMENT comes
                    ''' after them.
                    ''' </summary>
                    Public Const PURCHASE_REQUISITION As String = "@PurchaseRequisition"
                    Public Const PURCHASE_ORDER As String = "@PurchaseOrder"
                    Public Const PURCHASE_DELIVERY As String = "@PurchaseDelivery"
                    Public Const PURCHASE_INVOICE As String = "@PurchaseInvoice"
                    Public Const PURCHASE_RETURN As String = "@PurchaseReturn"
                    Public Const PURCHASE_CREDIT As String = "@PurchaseCredit"
                    Public Const PAYMENT As String = "@Payment"
                    Public Const RECEIPT As String = "@Receipt"
                    Public Const SEND_STATEMENT As String = "@SendStatement"
                End Class
            End Class

            Public Class IMPORT_SUPPLIER_DELIVERY_METHOD
                Public Const ROUTINE_NAME As String = "[cr].[importSupplierDeliveryMethod]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const DELIVERY_METHOD_ID As String = "@DeliveryMethodId"
                    Public Const ACCOUNT_NUMBER As String = "@AccountNumber"
                    ''' <summary>
                    ''' Priority is passed per supplier and delivery method pair, together with the
                    ''' account number for that method.
                    ''' </summary>
                    Public Const PRIORITY As String = "@Priority"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            Public Class LOCK_SUPPLIER_PROCESSING
                Public Const ROUTINE_NAME As String = "[cr].[lockSupplierProcessing]"

                Public Class PARAMETERS
                    Public Const SUPPLIERS As String = "@Suppliers"
                End Class
            End Class

            Public Class MARK_PURCHASE_REQUISITION_AS_COMPLETE
                Public Const ROUTINE_NAME As String = "[cr].[markPurchaseRequisitionAsComplete]"

                Public Class PARAMETERS
                    Public Const PURCHASE_REQUISITION_ID As String = "@PurchaseRequisitionId"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    ''' <summary>
                    ''' Marking a requisition complete takes the requisition id plus
                    ''' LAST_MODIFIED_BY and APPLICATION_KEY, the same audit pair used by several
                    ''' merge routines.
                    ''' </summary>
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            Public Class MERGE_APPROVAL_GROUP
                Public Const ROUTINE_NAME As String = "[cr].[mergeApprovalGroup]"

                Public Class PARAMETERS
                    Public Const APPROVAL_GROUP_ID As String = "@ApprovalGroupId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    ''' <summary>
                    ''' This is the only routine here that takes LAST_MODIFIED_ON as well as
                    ''' LAST_MODIFIED_BY, so the caller supplies the modification time too.
                    ''' </summary>
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    ''' <summary>
                    ''' The group carries a minimum threshold of its own, separate from the
                    ''' per-limit data passed to MERGE_APPROVAL_GROUP_LIMIT.
                    ''' </summary>
                    Public Const MINIMUM_THRESHOLD As String = "@MinimumThreshold"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            Public Class MERGE_APPROVAL_GROUP_LIMIT
                Public Const ROUTINE_NAME As String = "[cr].[mergeApprovalGroupLimit]"

                Public Class PARAMETERS
                    Public Const APPROVAL_GROUP_LIMIT_DATA As String = "@ApprovalGroupLimitData"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            Public Class MERGE_APPROVAL_GROUP_USER
                Public Const ROUTINE_NAME As String = "[cr].[mergeApprovalGroupUser]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' The link row has its own id as well as the group id and the user id it
                    ''' joins.
                    ''' </summary>
                    Public Const APPROVAL_GROUP_USER_ID As String = "@ApprovalGroupUserId"
                    Public Const APPROVAL_GROUP_ID As String = "@ApprovalGroupId"
                    Public Const USER_ID As String = "@UserId"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            Public Class MERGE_BANK_ACCOUNT
                Public Const ROUTINE_NAME As String = "[cr].[mergeBankAccount]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' The bank account is keyed by supplier id, and the remaining strings equal
                    ''' IMPORT_SUPPLIER's bank parameters.
                    ''' </summary>
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const BANK_NAME As String = "@BankName"
                    Public Const BRANCH_NAME As String = "@BranchName"
                    Public Const BANK_BRANCH_NUMBER As String = "@BankBranchNumber"
                    Public Const ACCOUNT_NUMBER As String = "@AccountNumber"
                    Public Const ACCOUNT_NAME As String = "@AccountName"
                    Public Const PAYEE_REFERENCE As String = "@PayeeReference"
                    Public Const IBAN As String = "@IBAN"
                    Public Const SWIFT As String = "@SWIFT"
                End Class

            End Class


            Public Class MERGE_CONTACT_DOCUMENT_OPTION
                Public Const ROUTINE_NAME As String = "[cr].[mergeContactDocumentOption]"

                Public Class PARAMETERS
                    Public Const CONTACT_DOCUMENT_OPTION_ID As String = "@ContactDocumentOptionId"
                    Public Const CONTACT_ID As String = "@ContactId"
                    ''' <summary>
                    ''' A document option ties one contact to one transaction type through the two
                    ''' id parameters.
                    ''' </summary>
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                End Class
            End Class

            Public Class MERGE_DEFAULT
                Public Const ROUTINE_NAME As String = "[cr].[mergeDefault]"

                Public Class PARAMETERS
                    Public Const OPTION_KEY As String = "@OptionKey"
                    ''' <summary>
                    ''' Defaults are written as a key and value pair, so one routine serves every
                    ''' option key.
                    ''' </summary>
                    Public Const OPTION_VALUE As String = "@OptionValue"
                End Class
            End Class


            Public Class MERGE_OFFSET_ADJUSTMENT
                Public Const ROUTINE_NAME As String = "[cr].[mergeOffsetAdjustment]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' The adjustment pairs two transactions, TRANSACTION_ID1 and TRANSACTION_ID2,
                    ''' with one amount and one offset date.
                    ''' </summary>
                    Public Const TRANSACTION_ID1 As String = "@TransactionId1"
                    Public Const TRANSACTION_ID2 As String = "@TransactionId2"
                    Public Const AMOUNT As String = "@Amount"
                    Public Const OFFSET_DATE As String = "@OffsetDate"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            Partial Public Class MERGE_PURCHASE_CREDIT
                ''' <summary>
                ''' MERGE_PURCHASE_CREDIT is declared Partial. This declaration adds ROUTINE_NAME
                ''' and merges with any other declaration of the same class in this namespace.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[cr].[mergePurchaseCredit]"

            End Class



        End Class

    End Class
End Namespace
