Namespace Core.Data.Constants
    Partial Public Class DR

        Partial Public Class STORED_PROCS

            Partial Public Class GET_SALES_ORDER_LINES_FOR_ORDER_RELEASE

                ''' <summary>
                ''' These are parameter names for the sales order lines used in order release. Each
                ''' value must equal the name the routine declares, including the leading "@". The
                ''' constant name is only the key code uses to find it.
                ''' </summary>
                Public Class PARAMETERS

                    ''' <summary>
                    ''' The value is the same text as MERGE_PERIODIC_BILL.LOCATION_ID, but the two
                    ''' are separate constants. Either one can be changed to follow its own routine
                    ''' without affecting the other. Always bind through this routine's class so the
                    ''' pairing stays correct.
                    ''' </summary>
                    Public Const LOCATION_ID = "@LocationId"

                    ''' <summary>
                    ''' The caller supplies the user as an explicit parameter value. Other routines
                    ''' here name the acting user differently (USER_NAME, LAST_MODIFIED_BY,
                    ''' CREATED_BY), so pick the constant from the routine being called, not by
                    ''' meaning.
                    ''' </summary>
                    Public Const USER_ID = "@UserId"

                End Class

            End Class

            ''' <summary>
            ''' Each routine class pairs one ROUTINE_NAME with a nested PARAMETERS class. A call
            ''' site reads both from the same class, such as
            ''' GET_SALES_PICKS_FOR_PROCESSING.ROUTINE_NAME with
            ''' GET_SALES_PICKS_FOR_PROCESSING.PARAMETERS.PICKER_ID. This keeps a parameter name
            ''' from being bound to a routine that does not declare it.
            ''' </summary>
            Public Class GET_SALES_PICKS_FOR_PROCESSING

                ''' <summary>
                ''' ROUTINE_NAME is qualified with the dr schema and quoted with square brackets,
                ''' the SQL Server identifier form. The name therefore resolves to that schema
                ''' whatever the connecting login's default schema is. Every ROUTINE_NAME in this
                ''' file follows the same form.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[getSalesPicksForProcessing]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' PICKER_ID and SAVED are the only two names listed for this routine. A caller
                    ''' binding this class's parameters supplies exactly these two.
                    ''' </summary>
                    Public Const PICKER_ID = "@PickerId"

                    Public Const SAVED = "@Saved"

                End Class

            End Class

            Public Class GET_SALES_QUOTE

                ''' <summary>
                ''' These values are Const, so the compiler copies the literal text into each caller
                ''' when the caller is built. Any assembly that uses a changed value must be rebuilt
                ''' before it sends the new name.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[getSalesQuote]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' The quote is fetched by a single id, the same shape as GET_SALES_RETURN and
                    ''' GET_SALES_TEMPLATE below.
                    ''' </summary>
                    Public Const SALES_QUOTE_ID = "@SalesQuoteId"

                End Class

            End Class

            ''' <summary>
            ''' The class name and the routine it runs differ: this entry calls getQuotesToCleanse.
            ''' Code reaches the database only through ROUTINE_NAME, so searching for or renaming
            ''' the class says nothing about which stored procedure runs.
            ''' </summary>
            Public Class GET_SALES_QUOTE_WIZARD

                Public Const ROUTINE_NAME = "[dr].[getQuotesToCleanse]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' These constants filter the cleanse query. Each is a separate named
                    ''' parameter, so any of them can be bound independently of the others.
                    ''' </summary>
                    Public Const CUSTOMER_ID = "@CustomerId"

                    Public Const CUSTOMER_GROUP_ID = "@GroupId"

                    Public Const CUSTOMER_SORT_CODE_ID = "@SortCodeId"

                    Public Const INDUSTRY_ID = "@IndustryId"

                    Public Const TERRITORY_ID = "@TerritoryId"

                    ''' <summary>
                    ''' DATE_TYPE is sent alongside END_DATE as its own parameter. Only END_DATE is
                    ''' listed as a date bound for this routine, unlike GET_TRANSACTION_HISTORY,
                    ''' which takes both START_DATE and END_DATE.
                    ''' </summary>
                    Public Const DATE_TYPE = "@DateType"

                    Public Const END_DATE = "@EndDate"

                    ''' <summary>
                    ''' QUOTE_STATE and QUOTE_STATUS are two distinct parameters with different
                    ''' values. Binding one in place of the other sends a name the routine treats as
                    ''' a different argument.
                    ''' </summary>
                    Public Const QUOTE_STATE = "@QuoteState"

                    Public Const QUOTE_STATUS = "@QuoteStatus"

                End Class

            End Class

            Public Class GET_SALES_RETURN

                ''' <summary>
                ''' This routine takes a single id, mirroring GET_SALES_QUOTE and
                ''' GET_SALES_TEMPLATE.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[getSalesReturn]"

                Public Class PARAMETERS

                    Public Const SALES_RETURN_ID = "@SalesReturnId"

                End Class

            End Class

            Public Class GET_SALES_TEMPLATE

                ''' <summary>
                ''' This routine also takes one id, like the other single-record getters in this
                ''' file.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[getSalesTemplate]"

                Public Class PARAMETERS

                    Public Const SALES_TEMPLATE_ID = "@SalesTemplateId"

                End Class

            End Class

            Public Class GET_TRANSACTION_HISTORY

                ''' <summary>
                ''' This routine takes one customer and a date range. All three values are named
                ''' parameters, so the order in which they are added does not matter, only their
                ''' names.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[getTransactionHistory]"

                Public Class PARAMETERS

                    Public Const CUSTOMER_ID = "@CustomerId"

                    ''' <summary>
                    ''' START_DATE and END_DATE are bound separately. END_DATE has the same text as
                    ''' the cleanse routine's END_DATE but belongs to this class.
                    ''' </summary>
                    Public Const START_DATE = "@StartDate"

                    Public Const END_DATE = "@EndDate"

                End Class

            End Class

            ''' <summary>
            ''' This is the only class in the file with both inputs and outputs. PARAMETERS names
            ''' the values sent in; FIELDS names the columns read back from the returned rows.
            ''' </summary>
            Public Class GET_SALES_ORDER_TRACKING

                Public Const ROUTINE_NAME = "[dr].[getSalesOrderTracking]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' The tracking routine can be given an order id and a line id. These are
                    ''' separate parameters, so a caller can set each one independently.
                    ''' </summary>
                    Public Const SALES_ORDER_ID = "@SalesOrderId"

                    Public Const SALES_ORDER_LINE_ID = "@SalesOrderLineId"

                End Class

                ''' <summary>
                ''' These are result column names, not parameters, so they carry no "@". They are
                ''' looked up in the rows this routine returns and must match its column names
                ''' exactly. A mismatch is not caught at compile time.
                ''' </summary>
                Public Class FIELDS
                    ''' <summary>
                    ''' The text "LineNo" also appears in MERGE_CUSTOMER_JOURNAL_LINE.LINE_NO, there
                    ''' prefixed with "@". A parameter constant cannot serve as a column key, or the
                    ''' reverse, because of that prefix.
                    ''' </summary>
                    Public Const LINE_NO = "LineNo"
                    Public Const TRANSACTION_TYPE = "TransactionType"
                    Public Const TRANSACTION_NUMBER = "TransactionNumber"
                    ''' <summary>
                    ''' TRANSACTION_ID and TRANSACTION_TYPE_ID are different columns. Reading one
                    ''' under the other's name fetches the wrong column, or fails if the column is
                    ''' absent.
                    ''' </summary>
                    Public Const TRANSACTION_ID = "TransactionId"
                    Public Const TRANSACTION_TYPE_ID = "TransactionTypeId"
                    ''' <summary>
                    ''' TRANSACTION_DATE is a column key without "@".
                    ''' MERGE_CUSTOMER_JOURNAL_LINE.TRANSACTION_DATE is a parameter with "@". Choose
                    ''' by whether the value is read from a row or sent.
                    ''' </summary>
                    Public Const TRANSACTION_DATE = "TransactionDate"
                    ''' <summary>
                    ''' LEDGERCODE has no underscore, unlike the other constants here; refer to it
                    ''' by this spelling.
                    ''' </summary>
                    Public Const LEDGERCODE = "LedgerCode"
                    Public Const DESCRIPTION = "Description"
                    Public Const QUANTITY = "Quantity"
                    ''' <summary>
                    ''' This column is the last FIELDS entry. A new column key added for this
                    ''' routine must also match the column name the routine returns exactly.
                    ''' </summary>
                    Public Const IS_LINE_OUTSTANDING = "IsLineOutstanding"
                End Class

            End Class

            ''' <summary>
            ''' Import takes the whole customer in one call. That includes postal, physical and
            ''' delivery addresses, bank details and the per-document output methods. MERGE_CUSTOMER
            ''' lists none of these. Its bank and address names sit under MERGE_BANK_ACCOUNT and
            ''' MERGE_DELIVERY_ADDRESS.
            ''' </summary>
            Public Class IMPORT_CUSTOMER

                ''' <summary>
                ''' Import takes the widest set of parameters in this file. Every name below must
                ''' exist in the routine's declaration before a caller can bind it.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[importCustomer]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' CUSTOMER_ID leads the list and has the same text as
                    ''' MERGE_CUSTOMER.CUSTOMER_ID. The two classes still hold separate constants.
                    ''' </summary>
                    Public Const CUSTOMER_ID = "@CustomerId"

                    Public Const CODE = "@Code"

                    Public Const NAME = "@Name"

                    Public Const TRADING_NAME = "@TradingName"

                    Public Const SORT_CODE_ID = "@SortCodeId"

                    ''' <summary>
                    ''' IS_ACTIVE and IS_PROSPECTIVE are separate parameters, and each is sent on
                    ''' its own.
                    ''' </summary>
                    Public Const IS_ACTIVE = "@IsActive"

                    Public Const IS_PROSPECTIVE = "@IsProspective"

                    ''' <summary>
                    ''' STOP_ORDERS through STOP_SERVICE are five separate stop parameters.
                    ''' MERGE_CUSTOMER lists the same five names with the same values, so a caller
                    ''' can set them the same way on either path.
                    ''' </summary>
                    Public Const STOP_ORDERS = "@StopOrders"

                    Public Const STOP_DELIVERIES = "@StopDeliveries"

                    Public Const STOP_INVOICES = "@StopInvoices"

                    Public Const STOP_JOBS = "@StopJobs"

                    Public Const STOP_SERVICE = "@StopService"

                    Public Const CREDIT_HOLD_REASON = "@CreditHoldReason"

                    Public Const GROUP_ID = "@GroupId"

                    Public Const CREDIT_LIMIT = "@CreditLimit"

                    Public Const INTEREST_RATE = "@InterestRate"

                    Public Const TAX_NUMBER = "@TaxNumber"

                    Public Const PRICE_SCALE_ID = "@PriceScaleId"

                    Public Const TRADING_TERM_ID = "@TradingTermId"

                    Public Const ACCOUNTING_METHOD_ID = "@AccountingMethodId"

                    Public Const ANALYSIS_CODE_ID = "@AnalysisCodeId"

                    Public Const TAX_STATUS_ID = "@TaxStatusId"

                    Public Const TAX_CODE_ID = "@TaxCodeId"

                    Public Const WITHHOLDING_METHOD_ID = "@WithholdingMethodId"

                    Public Const WITHHOLDING_RATE = "@WithholdingRate"

                    Public Const WITHHOLDING_MINIMUM_THRESHOLD = "@WithholdingMinimumThreshold"

                    Public Const WITHHOLDING_MAXIMUM_THRESHOLD = "@WithholdingMaximumThreshold"

                    ''' <summary>
                    ''' The voluntary block has the same four names as MERGE_CUSTOMER: used, rate,
                    ''' minimum threshold and maximum threshold.
                    ''' </summary>
                    Public Const VOLUNTARY_USED = "@VoluntaryUsed"

                    Public Const VOLUNTARY_RATE = "@VoluntaryRate"

                    Public Const VOLUNTARY_MINIMUM_THRESHOLD = "@VoluntaryMinimumThreshold"

                    Public Const VOLUNTARY_MAXIMUM_THRESHOLD = "@VoluntaryMaximumThreshold"

                    Public Const PROMPT_PAYMENT_DISCOUNT = "@PromptPaymentDiscount"

                    Public Const PROMPT_PAYMENT_TEXT = "@PromptPaymentText"

                    Public Const REMARKS = "@Remarks"

                    ''' <summary>
                    ''' NOTES is listed for import only. MERGE_CUSTOMER has REMARKS but no NOTES
                    ''' constant.
                    ''' </summary>
                    Public Const NOTES = "@Notes"

                    Public Const OUTLOOK_FOLDER = "@OutlookFolder"

                    Public Const DOCUMENT_FOLDER = "@DocumentFolder"

                    Public Const DELIVERY_INSTRUCTIONS = "@DeliveryInstructions"

                    Public Const WEBSITE = "@Website"

                    Public Const TERRITORY_ID = "@TerritoryId"

                    Public Const INDUSTRY_ID = "@IndustryId"

                    ''' <summary>
                    ''' TELEPHONE1, TELEPHONE2, FAX and EMAIL have the same names and values in
                    ''' MERGE_CUSTOMER.
                    ''' </summary>
                    Public Const TELEPHONE1 = "@Telephone1"

                    Public Const TELEPHONE2 = "@Telephone2"

                    Public Const FAX = "@Fax"

                    Public Const EMAIL = "@Email"

                    Public Const REFERENCE_NUMBER_REQUIRED = "@ReferenceNumberRequired"

                    Public Const SALES_REPRESENTATIVE_ID = "@SalesRepresentativeId"

                    Public Const SALES_LOCATION_ID = "@SalesLocationId"

                    ''' <summary>
                    ''' Import records CREATED_BY. The merge routines take LAST_MODIFIED_BY and
                    ''' LAST_MODIFIED_ON instead, so the audit fields differ between the two paths.
                    ''' </summary>
                    Public Const CREATED_BY = "@CreatedBy"

                    ''' <summary>
                    ''' Postal, physical and delivery addresses each have five parts: street,
                    ''' suburb, state, post code and country. Import takes all fifteen.
                    ''' MERGE_DELIVERY_ADDRESS takes the same five parts without a prefix, one
                    ''' address per call.
                    ''' </summary>
                    Public Const POSTAL_STREET = "@PostalStreet"

                    Public Const POSTAL_SUBURB = "@PostalSuburb"

                    Public Const POSTAL_STATE = "@PostalState"

                    Public Const POSTAL_POST_CODE = "@PostalPostCode"

                    Public Const POSTAL_COUNTRY = "@PostalCountry"

                    ''' <summary>
                    ''' The physical block repeats the postal block's five parts under a "Physical"
                    ''' prefix.
                    ''' </summary>
                    Public Const PHYSICAL_STREET = "@PhysicalStreet"

                    Public Const PHYSICAL_SUBURB = "@PhysicalSuburb"

                    Public Const PHYSICAL_STATE = "@PhysicalState"

                    Public Const PHYSICAL_POST_CODE = "@PhysicalPostCode"

                    Public Const PHYSICAL_COUNTRY = "@PhysicalCountry"

                    ''' <summary>
                    ''' The delivery block follows the same five-part layout under a "Delivery"
                    ''' prefix.
                    ''' </summary>
                    Public Const DELIVERY_STREET = "@DeliveryStreet"

                    Public Const DELIVERY_SUBURB = "@DeliverySuburb"

                    Public Const DELIVERY_STATE = "@DeliveryState"

                    Public Const DELIVERY_POST_CODE = "@DeliveryPostCode"

                    Public Const DELIVERY_COUNTRY = "@DeliveryCountry"

                    ''' <summary>
                    ''' The seven bank names run through to SWIFT. Their values are the same as
                    ''' MERGE_BANK_ACCOUNT's, apart from its CUSTOMER_ID.
                    ''' </summary>
                    Public Const BANK_NAME = "@BankName"

                    Public Const BRANCH_NAME = "@BranchName"

                    Public Const BANK_BRANCH_NUMBER = "@BankBranchNumber"

                    Public Const ACCOUNT_NUMBER = "@AccountNumber"

                    Public Const ACCOUNT_NAME = "@AccountName"

                    Public Const PAYEE_REFERENCE = "@PayeeReference"

                    Public Const IBAN = "@IBAN"

                    Public Const SWIFT = "@SWIFT"

                    ''' <summary>
                    ''' There are thirteen output-method parameters here, from
                    ''' SALES_QUOTE_OUTPUT_METHOD to SERVICE_QUOTE_OUTPUT_METHOD.
                    ''' IMPORT_CUSTOMER_CONTACT lists fourteen document flags. SEND_STATEMENT is the
                    ''' one without a counterpart here, and the contact list puts return before
                    ''' credit.
                    ''' </summary>
                    Public Const SALES_QUOTE_OUTPUT_METHOD = "@SalesQuoteOutputMethod"

                    Public Const SALES_ORDER_OUTPUT_METHOD = "@SalesOrderOutputMethod"

                    Public Const SALES_DELIVERY_OUTPUT_METHOD = "@SalesDeliveryOutputMethod"

                    Public Const SALES_INVOICE_OUTPUT_METHOD = "@SalesInvoiceOutputMethod"

                    Public Const SALES_CREDIT_OUTPUT_METHOD = "@SalesCreditOutputMethod"

                    Public Const SALES_RETURN_OUTPUT_METHOD = "@SalesReturnOutputMethod"

                    Public Const PAYMENT_OUTPUT_METHOD = "@PaymentOutputMethod"

                    Public Const RECEIPT_OUTPUT_METHOD = "@ReceiptOutputMethod"

                    Public Const JOB_COSTED_INVOICE_OUTPUT_METHOD = "@JobCostedInvoiceOutputMethod"

                    Public Const JOB_CREDIT_OUTPUT_METHOD = "@JobCreditOutputMethod"

                    Public Const JOB_ESTIMATE_OUTPUT_METHOD = "@JobEstimateOutputMethod"

                    Public Const JOB_PRE_INVOICE_OUTPUT_METHOD = "@JobPreInvoiceOutputMethod"

                    Public Const SERVICE_QUOTE_OUTPUT_METHOD = "@ServiceQuoteOutputMethod"

                    ''' <summary>
                    ''' Unlike the merge classes, import places APPLICATION_KEY among its other
                    ''' fields, and it has no LAST_MODIFIED pair. Its audit field is CREATED_BY.
                    ''' </summary>
                    Public Const APPLICATION_KEY = "@ApplicationKey"

                    Public Const DELIVERY_ACCOUNT_REQUIRED = "@DeliveryAccountRequired"

                    Public Const INVOICE_ACCOUNT_REQUIRED = "@InvoiceAccountRequired"

                    ''' <summary>
                    ''' HEAD_OFFICE_ID here has the same value as MERGE_HEAD_OFFICE.HEAD_OFFICE_ID,
                    ''' which that routine pairs with a CUSTOMER_ID.
                    ''' </summary>
                    Public Const HEAD_OFFICE_ID = "@HeadOfficeId"

                End Class

            End Class

            ''' <summary>
            ''' Contact import takes one parameter per document type, from SALES_QUOTE through
            ''' SERVICE_QUOTE. MERGE_CONTACT_DOCUMENT_OPTION instead keys on a single
            ''' TRANSACTION_TYPE_ID for each call.
            ''' </summary>
            Public Class IMPORT_CUSTOMER_CONTACT

                ''' <summary>
                ''' Contact import takes a contact's identity, its details and the per-document
                ''' flags in a single call.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[importCustomerContact]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' CONTACT_ID names the contact record, and CUSTOMER_ID names the customer it
                    ''' is tied to. Both are passed on each call.
                    ''' </summary>
                    Public Const CONTACT_ID = "@ContactId"

                    Public Const CODE = "@Code"

                    Public Const CUSTOMER_ID = "@CustomerId"

                    Public Const SALUTATION = "@Salutation"

                    Public Const FIRST_NAME = "@FirstName"

                    Public Const LAST_NAME = "@LastName"

                    Public Const EMAIL = "@Email"

                    Public Const TELEPHONE = "@Telephone"

                    Public Const FAX = "@Fax"

                    Public Const MOBILE = "@Mobile"

                    Public Const POSITION = "@Position"

                    ''' <summary>
                    ''' IS_PRIMARY has the same value as MERGE_DELIVERY_ADDRESS.IS_PRIMARY, but it
                    ''' belongs to a different routine.
                    ''' </summary>
                    Public Const IS_PRIMARY = "@IsPrimary"

                    Public Const SALES_QUOTE = "@SalesQuote"

                    Public Const SALES_ORDER = "@SalesOrder"

                    Public Const SALES_DELIVERY = "@SalesDelivery"

                    Public Const SALES_INVOICE = "@SalesInvoice"

                    Public Const SALES_RETURN = "@SalesReturn"

                    Public Const SALES_CREDIT = "@SalesCredit"

                    Public Const PAYMENT = "@Payment"

                    Public Const RECEIPT = "@Receipt"

                    ''' <summary>
                    ''' SEND_STATEMENT sits between the receipt flag and the job flags. No
                    ''' output-method constant in IMPORT_CUSTOMER has a matching name.
                    ''' </summary>
                    Public Const SEND_STATEMENT = "@SendStatement"

                    Public Const JOB_COSTED_INVOICE = "@JobCostedInvoice"

                    Public Const JOB_CREDIT = "@JobCredit"

                    Public Const JOB_ESTIMATE = "@JobEstimate"

                    Public Const JOB_PRE_INVOICE = "@JobPreInvoice"

                    Public Const SERVICE_QUOTE = "@ServiceQuote"

                End Class

            End Class

            Public Class LOCK_CUSTOMER_PROCESSING

                ''' <summary>
                ''' This routine takes no ROUTINE-specific id, only the set named below.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[lockCustomerProcessing]"

                Public Class PARAMETERS

                    Public Const CUSTOMERS = "@Customers"

                End Class

            End Class

            ''' <summary>
            ''' Each bank parameter here has the same name as the bank block of IMPORT_CUSTOMER. The
            ''' same values can therefore be bound to either routine without renaming.
            ''' </summary>
            Public Class MERGE_BANK_ACCOUNT

                Public Const ROUTINE_NAME = "[dr].[mergeBankAccount]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' Bank accounts are keyed here by CUSTOMER_ID alone. No separate bank account
                    ''' id is listed.
                    ''' </summary>
                    Public Const CUSTOMER_ID = "@CustomerId"

                    Public Const BANK_NAME = "@BankName"

                    Public Const BRANCH_NAME = "@BranchName"

                    Public Const BANK_BRANCH_NUMBER = "@BankBranchNumber"

                    Public Const ACCOUNT_NUMBER = "@AccountNumber"

                    Public Const ACCOUNT_NAME = "@AccountName"

                    Public Const PAYEE_REFERENCE = "@PayeeReference"

                    Public Const IBAN = "@IBAN"

                    Public Const SWIFT = "@SWIFT"

                End Class

            End Class

            Public Class MERGE_CONTACT_DOCUMENT_OPTION

                ''' <summary>
                ''' Each call names one contact and one transaction type. Setting several document
                ''' types for a contact therefore takes one call per type.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[mergeContactDocumentOption]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' CONTACT_DOCUMENT_OPTION_ID is the option row's own id. CONTACT_ID has the
                    ''' same value as IMPORT_CUSTOMER_CONTACT.CONTACT_ID.
                    ''' </summary>
                    Public Const CONTACT_DOCUMENT_OPTION_ID = "@ContactDocumentOptionId"

                    Public Const CONTACT_ID = "@ContactId"

                    Public Const TRANSACTION_TYPE_ID = "@TransactionTypeId"

                End Class

            End Class

            Public Class MERGE_CUSTOMER

                ''' <summary>
                ''' The merge takes the core customer fields, the audit pair and the application
                ''' key. Addresses and bank details go through their own merge routines.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[mergeCustomer]"

                Public Class PARAMETERS

                    Public Const CUSTOMER_ID = "@CustomerId"

                    Public Const CODE = "@Code"

                    Public Const NAME = "@Name"

                    Public Const TRADING_NAME = "@TradingName"

                    Public Const SORT_CODE_ID = "@SortCodeId"

                    Public Const IS_ACTIVE = "@IsActive"

                    Public Const IS_PROSPECTIVE = "@IsProspective"

                    Public Const GROUP_ID = "@GroupId"

                    Public Const CREDIT_LIMIT = "@CreditLimit"

                    Public Const INTEREST_RATE = "@InterestRate"

                    Public Const PRICE_SCALE_ID = "@PriceScaleId"

                    Public Const TRADING_TERM_ID = "@TradingTermId"

                    ''' <summary>
                    ''' ACCOUNTING_METHOD, WITHHOLDING_METHOD and TAX_STATUS have no "_ID" suffix,
                    ''' while their import counterparts do. Keep each value exactly as listed for
                    ''' its routine.
                    ''' </summary>
                    Public Const ACCOUNTING_METHOD = "@AccountingMethod"

                    Public Const PROMPT_PAYMENT_DISCOUNT = "@PromptPaymentDiscount"

                    Public Const PROMPT_PAYMENT_TEXT = "@PromptPaymentText"

                    Public Const WITHHOLDING_METHOD = "@WithholdingMethod"

                    Public Const WITHHOLDING_RATE = "@WithholdingRate"

                    Public Const WITHHOLDING_MINIMUM_THRESHOLD = "@WithholdingMinimumThreshold"

                    Public Const WITHHOLDING_MAXIMUM_THRESHOLD = "@WithholdingMaximumThreshold"

                    Public Const VOLUNTARY_USED = "@VoluntaryUsed"

                    Public Const VOLUNTARY_RATE = "@VoluntaryRate"

                    Public Const VOLUNTARY_MINIMUM_THRESHOLD = "@VoluntaryMinimumThreshold"

                    Public Const VOLUNTARY_MAXIMUM_THRESHOLD = "@VoluntaryMaximumThreshold"

                    Public Const TAX_NUMBER = "@TaxNumber"

                    Public Const REMARKS = "@Remarks"

                    Public Const OUTLOOK_FOLDER = "@OutlookFolder"

                    Public Const DOCUMENT_FOLDER = "@DocumentFolder"

                    Public Const DELIVERY_INSTRUCTIONS = "@DeliveryInstructions"

                    Public Const WEB_SITE = "@WebSite"

                    Public Const TERRITORY_ID = "@TerritoryId"

                    Public Const INDUSTRY_ID = "@IndustryId"

                    Public Const TELEPHONE1 = "@Telephone1"

                    Public Const TELEPHONE2 = "@Telephone2"

                    Public Const FAX = "@Fax"

                    Public Const EMAIL = "@Email"

                    Public Const TAX_STATUS = "@TaxStatus"

                    Public Const TAX_CODE_ID = "@TaxCodeId"

                    Public Const REFERENCE_NUMBER_REQUIRED = "@ReferenceNumberRequired"

                    Public Const ANALYSIS_CODE_ID = "@AnalysisCodeId"

                    Public Const SALES_REPRESENTATIVE_ID = "@SalesRepresentativeId"

                    Public Const STOP_ORDERS = "@StopOrders"

                    Public Const STOP_DELIVERIES = "@StopDeliveries"

                    Public Const STOP_INVOICES = "@StopInvoices"

                    Public Const STOP_JOBS = "@StopJobs"

                    Public Const STOP_SERVICE = "@StopService"

                    Public Const CREDIT_HOLD_REASON = "@CreditHoldReason"

                    Public Const DELIVERY_ACCOUNT_REQUIRED = "@DeliveryAccountRequired"

                    Public Const INVOICE_ACCOUNT_REQUIRED = "@InvoiceAccountRequired"

                    ''' <summary>
                    ''' SALES_LOCATION_ID and HEAD_OFFICE_ID close the field list, as in the import
                    ''' class. The audit trio follows.
                    ''' </summary>
                    Public Const SALES_LOCATION_ID = "@SalesLocationId"

                    Public Const HEAD_OFFICE_ID = "@HeadOfficeId"

                    ''' <summary>
                    ''' Most merge routines here end with LAST_MODIFIED_BY, LAST_MODIFIED_ON and
                    ''' APPLICATION_KEY. When adding a merge routine, check its declared parameters
                    ''' rather than copying this trio.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY = "@LastModifiedBy"

                    ''' <summary>
                    ''' LAST_MODIFIED_ON is sent as a parameter value alongside LAST_MODIFIED_BY, so
                    ''' the caller supplies both.
                    ''' </summary>
                    Public Const LAST_MODIFIED_ON = "@LastModifiedOn"

                    Public Const APPLICATION_KEY = "@ApplicationKey"

                End Class

            End Class

            Public Class MERGE_CUSTOMER_GROUP

                ''' <summary>
                ''' A group is merged by its id, with code, description and currency, then the seven
                ''' account ids, the active flag, and the audit trio.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[mergeCustomerGroup]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' Group records carry the account ids for debtors, deposits, discounts,
                    ''' retention, tax on invoice, withholding and voluntary. Each is a separate
                    ''' parameter, so the order of binding does not matter, only the names.
                    ''' </summary>
                    Public Const CUSTOMER_GROUP_ID = "@CustomerGroupId"

                    Public Const CODE = "@Code"

                    Public Const DESCRIPTION = "@Description"

                    ''' <summary>
                    ''' CURRENCY_ID has the same value in MERGE_CUSTOMER_JOURNAL_LINE and
                    ''' MERGE_PAY_PROCESS_DEFAULT, but each class owns its own copy.
                    ''' </summary>
                    Public Const CURRENCY_ID = "@CurrencyId"

                    Public Const DEBTORS_ACCOUNT_ID = "@DebtorsAccountId"

                    Public Const DEPOSIT_ACCOUNT_ID = "@DepositAccountId"

                    Public Const DISCOUNTS_ACCOUNT_ID = "@DiscountsAccountId"

                    Public Const RETENTION_ACCOUNT_ID = "@RetentionAccountId"

                    Public Const TAX_ON_INVOICE_ACCOUNT_ID = "@TaxOnInvoiceAccountId"

                    Public Const WITHHOLDING_ACCOUNT_ID = "@WithholdingAccountId"

                    Public Const VOLUNTARY_ACCOUNT_ID = "@VoluntaryAccountId"

                    Public Const IS_ACTIVE = "@IsActive"

                    Public Const LAST_MODIFIED_BY = "@LastModifiedBy"

                    Public Const LAST_MODIFIED_ON = "@LastModifiedOn"

                    Public Const APPLICATION_KEY = "@ApplicationKey"

                End Class

            End Class

            Public Class MERGE_CUSTOMER_JOURNAL

                ''' <summary>
                ''' The journal header holds the numbering, the copy options and the posted flag.
                ''' Its lines go through MERGE_CUSTOMER_JOURNAL_LINE, which takes the same
                ''' CUSTOMER_JOURNAL_ID name.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[mergeCustomerJournal]"

                Public Class PARAMETERS

                    Public Const CUSTOMER_JOURNAL_ID = "@CustomerJournalId"

                    Public Const CUSTOMER_JOURNAL_NUMBER = "@CustomerJournalNumber"

                    ''' <summary>
                    ''' The three COPY_PREVIOUS_LINES flags cover description, reference and date
                    ''' separately. Each is bound on its own.
                    ''' </summary>
                    Public Const COPY_PREVIOUS_LINES_DESCRIPTION = "@CopyPreviousLinesDescription"

                    Public Const COPY_PREVIOUS_LINES_REFERENCE = "@CopyPreviousLinesReference"

                    Public Const COPY_PREVIOUS_LINES_DATE = "@CopyPreviousLinesDate"

                    Public Const INCREMENT_REFERENCE = "@IncrementReference"

                    Public Const USER_ID = "@UserId"

                    ''' <summary>
                    ''' IS_POSTED is sent as an ordinary parameter alongside the header fields.
                    ''' </summary>
                    Public Const IS_POSTED = "@IsPosted"

                    Public Const DESCRIPTION = "@Description"

                    ''' <summary>
                    ''' BATCH_NO and SEQUENCE_NO are two separate parameters.
                    ''' </summary>
                    Public Const BATCH_NO = "@BatchNo"

                    Public Const SEQUENCE_NO = "@SequenceNo"

                    Public Const LAST_MODIFIED_BY = "@LastModifiedBy"

                    Public Const LAST_MODIFIED_ON = "@LastModifiedOn"

                    Public Const APPLICATION_KEY = "@ApplicationKey"

                End Class

            End Class

            Public Class MERGE_CUSTOMER_JOURNAL_LINE

                ''' <summary>
                ''' Each line names its header through CUSTOMER_JOURNAL_ID, which has the same value
                ''' as the header routine's key.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[mergeCustomerJournalLine]"

                Public Class PARAMETERS

                    Public Const CUSTOMER_JOURNAL_LINE_ID = "@CustomerJournalLineId"

                    ''' <summary>
                    ''' The header id is the link between this line and MERGE_CUSTOMER_JOURNAL. A
                    ''' line bound with the wrong id belongs to a different journal.
                    ''' </summary>
                    Public Const CUSTOMER_JOURNAL_ID = "@CustomerJournalId"

                    Public Const TRANSACTION_DATE = "@TransactionDate"

                    Public Const CUSTOMER_ID = "@CustomerId"

                    Public Const ACCOUNT_ID = "@AccountId"

                    Public Const LINE_NO = "@LineNo"

                    Public Const REFERENCE = "@Reference"

                    Public Const DESCRIPTION = "@Description"

                    ''' <summary>
                    ''' DEBIT and CREDIT are separate parameters, as are FOREIGN_DEBIT and
                    ''' FOREIGN_CREDIT. Each of the four amounts is sent under its own name.
                    ''' </summary>
                    Public Const DEBIT = "@Debit"

                    Public Const CREDIT = "@Credit"

                    Public Const FOREIGN_DEBIT = "@ForeignDebit"

                    Public Const FOREIGN_CREDIT = "@ForeignCredit"

                    Public Const CURRENCY_ID = "@CurrencyId"

                    ''' <summary>
                    ''' EXCHANGE_RATE_IS_FIXED and EXCHANGE_RATE travel together with CURRENCY_ID
                    ''' for the foreign amounts.
                    ''' </summary>
                    Public Const EXCHANGE_RATE_IS_FIXED = "@ExchangeRateIsFixed"

                    Public Const EXCHANGE_RATE = "@ExchangeRate"

                    Public Const ANALYSIS_CODE_ID = "@AnalysisCodeId"

                    Public Const PROJECT_ID = "@ProjectId"

                    Public Const SALES_REPRESENTATIVE_ID = "@SalesRepresentativeId"

                    Public Const NOTES = "@Notes"

                    ''' <summary>
                    ''' Lines carry only APPLICATION_KEY, not the LAST_MODIFIED pair that the header
                    ''' takes.
                    ''' </summary>
                    Public Const APPLICATION_KEY = "@ApplicationKey"

                End Class

            End Class

            Public Class MERGE_CUSTOMER_JOURNAL_LINE_OFFSET

                ''' <summary>
                ''' An offset ties one journal line, through CUSTOMER_JOURNAL_LINE_ID, to one
                ''' transaction, through TRANSACTION_ID, for an AMOUNT.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[mergeCustomerJournalLineOffset]"

                Public Class PARAMETERS

                    Public Const CUSTOMER_JOURNAL_LINE_OFFSET_ID = "@CustomerJournalLineOffsetId"

                    Public Const CUSTOMER_JOURNAL_LINE_ID = "@CustomerJournalLineId"

                    Public Const AMOUNT = "@Amount"

                    Public Const TRANSACTION_ID = "@TransactionId"

                    Public Const APPLICATION_KEY = "@ApplicationKey"

                End Class

            End Class

            Public Class MERGE_CUSTOMER_DELIVERY_METHOD

                ''' <summary>
                ''' A delivery method row links one customer to one method, with an account number
                ''' and a priority.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[mergeCustomerDeliveryMethod]"

                Public Class PARAMETERS

                    Public Const CUSTOMER_DELIVERY_METHOD_ID = "@CustomerDeliveryMethodId"

                    Public Const CUSTOMER_ID = "@CustomerId"

                    Public Const ACCOUNT_NUMBER = "@AccountNumber"

                    Public Const DELIVERY_METHOD_ID = "@DeliveryMethodId"

                    ''' <summary>
                    ''' PRIORITY is passed as given; nothing here orders or ranks methods.
                    ''' </summary>
                    Public Const PRIORITY = "@Priority"

                End Class

            End Class

            Public Class MERGE_DEFAULT

                ''' <summary>
                ''' Defaults are stored as a key and value pair. Neither a row id nor an application
                ''' key is listed.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[mergeDefault]"

                Public Class PARAMETERS

                    Public Const OPTION_KEY = "@OptionKey"

                    Public Const OPTION_VALUE = "@OptionValue"

                End Class

            End Class

            Public Class MERGE_DELIVERY_ADDRESS

                Public Const ROUTINE_NAME = "[dr].[mergeDeliveryAddress]"

                Public Class PARAMETERS

                    ''' <summary>
                    ''' The address is named by ADDRESS_ID and linked through PARENT_ID and
                    ''' ADDRESS_TYPE_ID, not through a CUSTOMER_ID parameter.
                    ''' </summary>
                    Public Const ADDRESS_ID = "@AddressId"

                    Public Const PARENT_ID = "@ParentId"

                    Public Const ADDRESS_TYPE_ID = "@AddressTypeId"

                    Public Const STREET = "@Street"

                    Public Const SUBURB = "@Suburb"

                    Public Const STATE = "@State"

                    Public Const POST_CODE = "@PostCode"

                    Public Const COUNTRY = "@Country"

                    ''' <summary>
                    ''' DELIVERY_CODE and IS_PRIMARY follow the five address parts, which match the
                    ''' import class's delivery block without its prefix.
                    ''' </summary>
                    Public Const DELIVERY_CODE = "@DeliveryCode"

                    Public Const IS_PRIMARY = "@IsPrimary"

                End Class

            End Class

            Public Class MERGE_FINANCE_CHARGE_AUDIT_LOG

                ''' <summary>
                ''' Each log entry names both a TRANSACTION_ID and a SOURCE_TRANSACTION_ID, each a
                ''' separate parameter.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[mergeFinanceChargeAuditLog]"

                Public Class PARAMETERS

                    Public Const FINANCE_CHARGE_AUDIT_LOG_ID = "@FinanceChargeAuditLogId"

                    Public Const TRANSACTION_ID = "@TransactionId"

                    Public Const SOURCE_TRANSACTION_ID = "@SourceTransactionId"

                    ''' <summary>
                    ''' PERCENTAGE, OUTSTANDING_VALUE and FINANCE_CHARGE_VALUE are all sent as
                    ''' given. The constants only name them, so any link between the three values is
                    ''' not held here.
                    ''' </summary>
                    Public Const PERCENTAGE = "@Percentage"

                    Public Const OUTSTANDING_VALUE = "@OutstandingValue"

                    Public Const FINANCE_CHARGE_VALUE = "@FinanceChargeValue"

                    Public Const CUSTOMER_ID = "@CustomerId"

                    Public Const TRANSACTION_DATE = "@TransactionDate"

                    Public Const LAST_MODIFIED_BY = "@LastModifiedBy"

                    Public Const LAST_MODIFIED_ON = "@LastModifiedOn"

                    Public Const APPLICATION_KEY = "@ApplicationKey"

                End Class

            End Class

            Public Class MERGE_HEAD_OFFICE

                ''' <summary>
                ''' A head office merge takes two ids and the application key, with no audit pair.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[mergeHeadOffice]"

                Public Class PARAMETERS

                    Public Const HEAD_OFFICE_ID = "@HeadOfficeId"

                    Public Const CUSTOMER_ID = "@CustomerId"

                    Public Const APPLICATION_KEY = "@ApplicationKey"

                End Class

            End Class

            Public Class MERGE_INDUSTRY

                ''' <summary>
                ''' An industry is merged with code, description, an active flag and the audit trio.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[mergeIndustry]"

                Public Class PARAMETERS

                    Public Const INDUSTRY_ID = "@IndustryId"

                    Public Const CODE = "@Code"

                    Public Const DESCRIPTION = "@Description"

                    Public Const IS_ACTIVE = "@IsActive"

                    Public Const LAST_MODIFIED_BY = "@LastModifiedBy"

                    Public Const LAST_MODIFIED_ON = "@LastModifiedOn"

                    Public Const APPLICATION_KEY = "@ApplicationKey"

                End Class

            End Class

            Public Class MERGE_OFFSET_ADJUSTMENT

                ''' <summary>
                ''' An offset adjustment names two transactions, TRANSACTION_ID1 and
                ''' TRANSACTION_ID2, an amount and a date. Which transaction goes in which slot
                ''' depends on the routine's declaration.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[mergeOffsetAdjustment]"

                Public Class PARAMETERS

                    Public Const TRANSACTION_ID1 = "@TransactionId1"

                    Public Const TRANSACTION_ID2 = "@TransactionId2"

                    Public Const AMOUNT = "@Amount"

                    Public Const OFFSET_DATE = "@OffsetDate"

                    ''' <summary>
                    ''' This routine records the acting user as USER_NAME. The merge classes that
                    ''' carry the audit trio use LAST_MODIFIED_BY instead.
                    ''' </summary>
                    Public Const USER_NAME = "@UserName"

                    Public Const APPLICATION_KEY = "@ApplicationKey"

                End Class

            End Class

            Public Class MERGE_PAY_PROCESS_DEFAULT

                ''' <summary>
                ''' The pay process default lists neither APPLICATION_KEY nor the LAST_MODIFIED
                ''' pair.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[mergePayProcessDefault]"

                Public Class PARAMETERS

                    Public Const PAY_PROCESS_DEFAULT_ID = "@PayProcessDefaultId"

                    Public Const DESCRIPTION = "@Description"

                    Public Const ACCOUNT_ID = "@AccountId"

                    Public Const PAYMENT_TYPE = "@PaymentType"

                    Public Const IS_ACTIVE = "@IsActive"

                    ''' <summary>
                    ''' SURCHARGE_PERCENTAGE and SURCHARGE_CLEARING_ACCOUNT_ID are sent as separate
                    ''' values, beside ACCOUNT_ID.
                    ''' </summary>
                    Public Const SURCHARGE_PERCENTAGE = "@SurchargePercentage"

                    Public Const SURCHARGE_CLEARING_ACCOUNT_ID = "@SurchargeClearingAccountId"

                    Public Const CURRENCY_ID = "@CurrencyId"

                    ''' <summary>
                    ''' SORT_ORDER and PLUGIN_REQUIRED are the last two parameters, each sent as
                    ''' given.
                    ''' </summary>
                    Public Const SORT_ORDER = "@SortOrder"

                    Public Const PLUGIN_REQUIRED = "@PluginRequired"

                End Class

            End Class

            ''' <summary>
            ''' A periodic bill names three customer ids separately: order, delivery and invoice.
            ''' Each goes to its own parameter, and none is derived from another here.
            ''' </summary>
            Public Class MERGE_PERIODIC_BILL

                Public Const ROUTINE_NAME = "[dr].[mergePeriodicBill]"

                Public Class PARAMETERS

                    Public Const PERIODIC_BILL_ID = "@PeriodicBillId"

                    Public Const PERIODIC_BILL_NUMBER = "@PeriodicBillNumber"

                    Public Const ORDER_CUSTOMER_ID = "@OrderCustomerId"

                    Public Const DELIVERY_CUSTOMER_ID = "@DeliveryCustomerId"

                    Public Const INVOICE_CUSTOMER_ID = "@InvoiceCustomerId"

                    Public Const REFERENCE = "@Reference"

                    Public Const USER_ID = "@UserId"

                    ''' <summary>
                    ''' DISCOUNT_PERCENTAGE and TOTAL are both passed in. Neither is computed from
                    ''' the other in this class.
                    ''' </summary>
                    Public Const DISCOUNT_PERCENTAGE = "@DiscountPercentage"

                    Public Const TOTAL = "@Total"

                    Public Const ANALYSIS_CODE_ID = "@AnalysisCodeId"

                    Public Const SALES_REPRESENTATIVE_ID = "@SalesRepresentativeId"

                    Public Const PROJECT_ID = "@ProjectId"

                    Public Const LOCATION_ID = "@LocationId"

                    Public Const TAX_INCLUSIVE = "@TaxInclusive"

                    ''' <summary>
                    ''' DELIVERY_ADDRESS_ID names an address by id. MERGE_DELIVERY_ADDRESS uses the
                    ''' name ADDRESS_ID for its key.
                    ''' </summary>
                    Public Const DELIVERY_ADDRESS_ID = "@DeliveryAddressId"

                    Public Const DELIVERY_INSTRUCTIONS = "@DeliveryInstructions"

                    Public Const NOTES = "@Notes"

                    ''' <summary>
                    ''' The schedule is described by START_DATE, NEXT_DUE_ON and SCHEDULE_ID. Each
                    ''' is a separate named parameter.
                    ''' </summary>
                    Public Const START_DATE = "@StartDate"

                    Public Const NEXT_DUE_ON = "@NextDueOn"

                    Public Const SCHEDULE_ID = "@ScheduleId"

                    ''' <summary>
                    ''' EXPIRY_METHOD_ID, EXPIRY_DATE and the two occurrence counts are all listed,
                    ''' so a caller can bind any of them.
                    ''' </summary>
                    Public Const EXPIRY_METHOD_ID = "@ExpiryMethodId"

                    Public Const EXPIRY_DATE = "@ExpiryDate"

                    ''' <summary>
                    ''' OCCURENCES and REMAINING_OCCURENES are used as spelled. The values must
                    ''' match the routine's declared names character for character, so copy them
                    ''' rather than retyping.
                    ''' </summary>
                    Public Const OCCURENCES = "@Occurences"

                    Public Const REMAINING_OCCURENES = "@RemainingOccurenes"

                    ''' <summary>
                    ''' CREATE_AS_ORDER and IS_FIXED_PRICE are separate parameters that follow the
                    ''' schedule block.
                    ''' </summary>
                    Public Const CREATE_AS_ORDER = "@CreateAsOrder"

                    Public Const IS_FIXED_PRICE = "@IsFixedPrice"

                    Public Const LAST_MODIFIED_BY = "@LastModifiedBy"

                    Public Const LAST_MODIFIED_ON = "@LastModifiedOn"

                    Public Const APPLICATION_KEY = "@ApplicationKey"

                End Class

            End Class

            Partial Public Class MERGE_PERIODIC_BILL_LINE

                ''' <summary>
                ''' The class is declared Partial, so members declared in other Partial parts within
                ''' the same assembly and namespace join this class. ROUTINE_NAME is one of them.
                ''' </summary>
                Public Const ROUTINE_NAME = "[dr].[mergePeriodicBillLine]"

            End Class

        End Class

    End Class
End Namespace
