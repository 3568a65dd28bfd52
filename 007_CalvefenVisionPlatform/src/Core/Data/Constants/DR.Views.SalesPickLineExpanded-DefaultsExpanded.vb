' Constant strings for a set of database views: each nested class gives one view's
' schema-qualified name in VIEW_NAME and its column names in a nested FIELDS class. Callers reach
' a value through the full nesting path, for example DR.VIEWS.CUSTOMER_EXPANDED.FIELDS.CODE, so
' the nesting is part of every reference and renaming a class breaks all its callers. The classes
' hold only constants and have no shared state, no methods and no order of use. Because these are
' Const values, the compiler copies each string into the code that uses it, so any assembly that
' reads them must be rebuilt after a value changes.
Namespace Core.Data.Constants
 Partial Public Class DR

   Partial Public Class VIEWS

     Partial Public Class SALES_PICK_LINE_EXPANDED

       ''' <summary>
       ''' Column names for the sales pick line view, used as text keys. Each value must match the
       ''' view's column name exactly, because a misspelt string still compiles and only fails when
       ''' the name is looked up at run time.
       ''' </summary>
       Public Class FIELDS
         ''' <summary>
         ''' Sales pick line constants start here, and the names in this class have no brackets.
         ''' Bracketed names appear only in the VIEW_NAME constants.
         ''' </summary>
         Public Const SALES_PICK_LINE_ID As String = "SalesPickLineId"
         Public Const SALES_PICK_ID As String = "SalesPickId"
         ''' <summary>
         ''' The same column name also appears in other views, for example
         ''' CUSTOMER_JOURNAL_LINE_EXPANDED.FIELDS.LINE_NO. Each copy is its own constant, so
         ''' changing one leaves the others as they are.
         ''' </summary>
         Public Const LINE_NO As String = "LineNo"
         ''' <summary>
         ''' SourceOrderId and SourceOrderLineId are separate columns from SalesOrderId and
         ''' SalesOrderLineId, which come further down. Don't use one pair in place of the other.
         ''' </summary>
         Public Const SOURCE_ORDER_ID As String = "SourceOrderId"
         Public Const SOURCE_ORDER_LINE_ID As String = "SourceOrderLineId"
         ''' <summary>
         ''' QuantityToPick and QuantityPick differ only by the word To. Check the exact name before
         ''' reading or writing either column.
         ''' </summary>
         Public Const QUANTITY_TO_PICK As String = "QuantityToPick"
         Public Const QUANTITY_PICK As String = "QuantityPick"
         Public Const PICKED As String = "Picked"
         Public Const SHORTAGE_REASON As String = "ShortageReason"
         Public Const PACKED As String = "Packed"
         Public Const NOTES As String = "Notes"
         ''' <summary>
         ''' These four quantity column names sit beside the pick quantities above. Each one is read
         ''' under its own name, and nothing here links them together.
         ''' </summary>
         Public Const QUANTITY_ORDERED As String = "QuantityOrdered"
         Public Const QUANTITY_DELIVERED As String = "QuantityDelivered"
         Public Const QUANTITY_OUTSTANDING As String = "QuantityOutstanding"
         Public Const QUANTITY_RETURNED As String = "QuantityReturned"
         ''' <summary>
         ''' From here on, the names cover columns the view takes from the pick header, the order,
         ''' the customer, the product, the unit and the location.
         ''' </summary>
         Public Const SALES_PICK_NUMBER As String = "SalesPickNumber"
         Public Const REFERENCE As String = "Reference"
         Public Const DESCRIPTION As String = "Description"
         Public Const DELIVERY_DATE As String = "DeliveryDate"
         Public Const TRANSACTION_DATE As String = "TransactionDate"
         Public Const IS_POSTED As String = "IsPosted"
         Public Const CREATED_BY As String = "CreatedBy"
         Public Const CREATED_ON As String = "CreatedOn"
         Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
         Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
         ''' <summary>
         ''' For the delivery customer, Id, Code and Name are three separate columns. Use the Id
         ''' name when matching records and the Code or Name when showing them.
         ''' </summary>
         Public Const DELIVERY_CUSTOMER_ID As String = "DeliveryCustomerId"
         Public Const DELIVERY_CUSTOMER_CODE As String = "DeliveryCustomerCode"
         Public Const DELIVERY_CUSTOMER_NAME As String = "DeliveryCustomerName"
         Public Const SALES_ORDER_NUMBER As String = "SalesOrderNumber"
         Public Const PRODUCT_ID As String = "ProductId"
         Public Const PRODUCT_CODE As String = "ProductCode"
         Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
         Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
         Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
         Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"
         Public Const LOCATION_ID As String = "LocationId"
         Public Const LOCATION_CODE As String = "LocationCode"
         Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
         Public Const BIN_NO As String = "BinNo"
         ''' <summary>
         ''' Diminishing and Priority are plain column names; this class gives no meaning to their
         ''' values.
         ''' </summary>
         Public Const DIMINISHING As String = "Diminishing"
         Public Const PRIORITY As String = "Priority"
         Public Const SALES_ORDER_ID As String = "SalesOrderId"
         Public Const SALES_ORDER_LINE_ID As String = "SalesOrderLineId"
         Public Const DELIVERY_METHOD_CODE As String = "DeliveryMethodCode"
         Public Const DELIVERY_METHOD_DESCRIPTION As String = "DeliveryMethodDescription"
         ''' <summary>
         ''' Last column name in the pick line list. A new column in the view needs its own constant
         ''' here before callers can refer to it through this class.
         ''' </summary>
         Public Const DELIVERY_METHOD_CUT_OFF_TIME As String = "DeliveryMethodCutOffTime"
       End Class

     End Class

     ''' <summary>
     ''' Constants for the customer analytic view: the view name and its column names.
     ''' </summary>
     Public Class CUSTOMER_ANALYTIC

       ''' <summary>
       ''' Schema-qualified view name that already contains its square brackets. Put it into SQL
       ''' text as it stands, because wrapping it in brackets again would give an invalid
       ''' identifier.
       ''' </summary>
       Public Const VIEW_NAME As String = "[dr].[CustomerAnalytic]"

       ''' <summary>
       ''' Column names for the analytic view. Several columns, such as TransactionDate and
       ''' ProductCode, share names with columns of other views, but each view's constant stays
       ''' separate.
       ''' </summary>
       Public Class FIELDS
         ''' <summary>
         ''' ObjectId, ObjectTypeId, TransactionId and TransactionTypeId are four distinct columns,
         ''' each read under its own name.
         ''' </summary>
         Public Const OBJECT_ID As String = "ObjectId"
         Public Const OBJECT_TYPE_ID As String = "ObjectTypeId"
         Public Const TRANSACTION_ID As String = "TransactionId"
         Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
         Public Const CUSTOMER_ID As String = "CustomerId"
         Public Const CUSTOMER_CODE As String = "CustomerCode"
         Public Const CUSTOMER_NAME As String = "CustomerName"
         Public Const CUSTOMER_GROUP_CODE As String = "CustomerGroupCode"
         Public Const CUSTOMER_GROUP_DESCRIPTION As String = "CustomerGroupDescription"
         Public Const CUSTOMER_SORT_CODE As String = "CustomerSortCode"
         Public Const CUSTOMER_SORT_CODE_DESCRIPTION As String = "CustomerSortCodeDescription"
         Public Const TRANSACTION_DATE As String = "TransactionDate"
         Public Const SALES_ID As String = "SalesId"
         Public Const DESCRIPTION As String = "Description"
         ''' <summary>
         ''' UnitCharge, Charge, ChargeInclDiscount, Total and Profit are separate columns, each
         ''' read under its own name; this class holds only their names, not how they are worked
         ''' out.
         ''' </summary>
         Public Const UNIT_CHARGE As String = "UnitCharge"
         Public Const CHARGE As String = "Charge"
         Public Const CHARGE_INCL_DISCOUNT As String = "ChargeInclDiscount"
         Public Const TOTAL As String = "Total"
         Public Const PROFIT As String = "Profit"
         Public Const ACCOUNT_ID As String = "AccountId"
         Public Const ACCOUNT_CODE As String = "AccountCode"
         Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
         Public Const PRODUCT_ID As String = "ProductId"
         Public Const PRODUCT_CODE As String = "ProductCode"
         Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
         ''' <summary>
         ''' This view names the sort code columns twice: once with a Customer prefix
         ''' (CustomerSortCode) and once without (SortCode). Pick the constant that matches the
         ''' column you mean.
         ''' </summary>
         Public Const ACCOUNT_TYPE As String = "AccountType"
         Public Const SORT_CODE As String = "SortCode"
         Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
         Public Const JOB_ID As String = "JobId"
         Public Const ANALYSIS_CODE As String = "AnalysisCode"
         Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
         Public Const PROJECT_CODE As String = "ProjectCode"
         Public Const PROJECT_NAME As String = "ProjectName"
         Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
         Public Const LOCATION_CODE As String = "LocationCode"
         Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
         Public Const TAX_CODE As String = "TaxCode"
         Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
         Public Const SALES_TYPE As String = "SalesType"
         ''' <summary>
         ''' Quantity here is a single column, unlike the several quantity columns in the sales pick
         ''' line view.
         ''' </summary>
         Public Const QUANTITY As String = "Quantity"
         Public Const SALES_REP_CODE As String = "SalesRepCode"
         Public Const SALES_REP_NAME As String = "SalesRepName"
         Public Const CUSTOMER_INDUSTRY_CODE As String = "CustomerIndustryCode"
         Public Const CUSTOMER_INDUSTRY_DESCRIPTION As String = "CustomerIndustryDescription"
         Public Const CUSTOMER_TERRITORY_CODE As String = "CustomerTerritoryCode"
         Public Const CUSTOMER_TERRITORY_DESCRIPTION As String = "CustomerTerritoryDescription"
       End Class

     End Class

     ''' <summary>
     ''' Constants for the expanded customer journal line view: the view name and its column names.
     ''' </summary>
     Public Class CUSTOMER_JOURNAL_LINE_EXPANDED

       ''' <summary>
       ''' Already bracketed and schema-qualified, like the other VIEW_NAME values, so it can go
       ''' straight into SQL text.
       ''' </summary>
       Public Const VIEW_NAME As String = "[dr].[CustomerJournalLineExpanded]"

       Public Class FIELDS
         ''' <summary>
         ''' CustomerJournalLineId and CustomerJournalId are separate columns, one for the line and
         ''' one for its journal.
         ''' </summary>
         Public Const CUSTOMER_JOURNAL_LINE_ID As String = "CustomerJournalLineId"
         Public Const CUSTOMER_JOURNAL_ID As String = "CustomerJournalId"
         Public Const TRANSACTION_DATE As String = "TransactionDate"
         Public Const CUSTOMER_ID As String = "CustomerId"
         Public Const ACCOUNT_ID As String = "AccountId"
         Public Const LINE_NO As String = "LineNo"
         Public Const REFERENCE As String = "Reference"
         Public Const DESCRIPTION As String = "Description"
         ''' <summary>
         ''' Debit, Credit, ForeignDebit and ForeignCredit are four separate amount columns, read
         ''' one by one.
         ''' </summary>
         Public Const DEBIT As String = "Debit"
         Public Const CREDIT As String = "Credit"
         Public Const FOREIGN_DEBIT As String = "ForeignDebit"
         Public Const FOREIGN_CREDIT As String = "ForeignCredit"
         Public Const CURRENCY_ID As String = "CurrencyId"
         ''' <summary>
         ''' ExchangeRateIsFixed, ExchangeRate and SystemExchangeRate are three separate columns.
         ''' Each name must be used in full, because ExchangeRate is also the start of the
         ''' fixed-rate column's name.
         ''' </summary>
         Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
         Public Const EXCHANGE_RATE As String = "ExchangeRate"
         Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
         Public Const PROJECT_ID As String = "ProjectId"
         Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
         Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
         Public Const NOTES As String = "Notes"
         ''' <summary>
         ''' RecordStamp is a plain column name like the rest; this class does not say how its value
         ''' is used.
         ''' </summary>
         Public Const RECORD_STAMP As String = "RecordStamp"
         ''' <summary>
         ''' Code and Name carry no prefix in this view, while the account, project and currency
         ''' columns below are prefixed. Use the exact form given here.
         ''' </summary>
         Public Const CODE As String = "Code"
         Public Const NAME As String = "Name"
         Public Const ACCOUNT_CODE As String = "AccountCode"
         Public Const ACCOUNT_NAME As String = "AccountName"
         Public Const ACCOUNT_NUMBER As String = "AccountNumber"
         Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
         ''' <summary>
         ''' The doubled word in AnalysisCodeCode is the real column name: the Code column of the
         ''' analysis code. Keep both words.
         ''' </summary>
         Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
         Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
         Public Const PROJECT_CODE As String = "ProjectCode"
         Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
         Public Const PROJECT_NAME As String = "ProjectName"
         Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
         Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
         Public Const CURRENCY_CODE As String = "CurrencyCode"
         Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
       End Class

     End Class

     ''' <summary>
     ''' Constants for the expanded customer view, the widest list in this file: it covers identity,
     ''' addresses, contacts, bank details, holds and withholding settings.
     ''' </summary>
     Public Class CUSTOMER_EXPANDED

       ''' <summary>
       ''' Bracketed, schema-qualified view name, used as it stands.
       ''' </summary>
       Public Const VIEW_NAME As String = "[dr].[CustomerExpanded]"

       Public Class FIELDS
         ''' <summary>
         ''' CustomerId is the identifier column. The Code and Name columns that follow are the
         ''' customer's own fields in this view.
         ''' </summary>
         Public Const CUSTOMER_ID As String = "CustomerId"
         Public Const CODE As String = "Code"
         Public Const NAME As String = "Name"
         Public Const TRADING_NAME As String = "TradingName"
         Public Const SORT_CODE_ID As String = "SortCodeId"
         Public Const IS_ACTIVE As String = "IsActive"
         Public Const PROMPT_PAYMENT_DISCOUNT As String = "PromptPaymentDiscount"
         Public Const PROMPT_PAYMENT_TEXT As String = "PromptPaymentText"
         Public Const PRICE_SCALE_CODE As String = "PriceScaleCode"
         Public Const PRICE_SCALE_DESCRIPTION As String = "PriceScaleDescription"
         Public Const IS_PROSPECTIVE As String = "IsProspective"
         Public Const REFERENCE_NUMBER_REQUIRED As String = "ReferenceNumberRequired"
         Public Const GROUP_ID As String = "GroupId"
         Public Const CREDIT_LIMIT As String = "CreditLimit"
         Public Const INTEREST_RATE As String = "InterestRate"
         Public Const TAX_NUMBER As String = "TaxNumber"
         Public Const REMARKS As String = "Remarks"
         Public Const OUTLOOK_FOLDER As String = "OutlookFolder"
         Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
         Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
         Public Const WEBSITE As String = "Website"
         Public Const NOTES As String = "Notes"
         ''' <summary>
         ''' Telephone1 and Telephone2 end in digits with no underscore, and the constant names do
         ''' the same.
         ''' </summary>
         Public Const TELEPHONE1 As String = "Telephone1"
         Public Const TELEPHONE2 As String = "Telephone2"
         Public Const FAX As String = "Fax"
         Public Const EMAIL As String = "Email"
         Public Const CREATED_BY As String = "CreatedBy"
         Public Const CREATED_ON As String = "CreatedOn"
         Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
         Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
         Public Const GROUP_CODE As String = "GroupCode"
         Public Const GROUP_DESCRIPTION As String = "GroupDescription"
         Public Const TERRITORY_ID As String = "TerritoryId"
         Public Const INDUSTRY_ID As String = "IndustryId"
         Public Const TRADING_TERM_DESCRIPTION As String = "TradingTermDescription"
         Public Const TRADING_TERM_TYPE As String = "TradingTermType"
         Public Const TRADING_TERM_DAYS As String = "TradingTermDays"
         Public Const CURRENCY_CODE As String = "CurrencyCode"
         Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
         Public Const CURRENCY_SYMBOL As String = "CurrencySymbol"
         Public Const CURRENCY_DECIMALS As String = "CurrencyDecimals"
         Public Const CURRENCY_MAJOR_UNIT As String = "CurrencyMajorUnit"
         Public Const CURRENCY_MINOR_UNIT As String = "CurrencyMinorUnit"
         Public Const CURRENCY_DECIMAL_SEPARATOR As String = "CurrencyDecimalSeparator"
         Public Const CURRENCY_THOUSAND_SEPARATOR As String = "CurrencyThousandSeparator"
         Public Const INDUSTRY_DESCRIPTION As String = "IndustryDescription"
         Public Const TERRITORY_DESCRIPTION As String = "TerritoryDescription"
         ''' <summary>
         ''' The physical, postal and delivery addresses each use the same five column suffixes
         ''' (Street, Suburb, State, PostCode, Country). Code that builds these names from a prefix
         ''' must keep to exactly these five.
         ''' </summary>
         Public Const PHYSICAL_STREET As String = "PhysicalStreet"
         Public Const PHYSICAL_SUBURB As String = "PhysicalSuburb"
         Public Const PHYSICAL_STATE As String = "PhysicalState"
         Public Const PHYSICAL_POST_CODE As String = "PhysicalPostCode"
         Public Const PHYSICAL_COUNTRY As String = "PhysicalCountry"
         Public Const POSTAL_STREET As String = "PostalStreet"
         Public Const POSTAL_SUBURB As String = "PostalSuburb"
         Public Const POSTAL_STATE As String = "PostalState"
         Public Const POSTAL_POST_CODE As String = "PostalPostCode"
         Public Const POSTAL_COUNTRY As String = "PostalCountry"
         Public Const DELIVERY_STREET As String = "DeliveryStreet"
         Public Const DELIVERY_SUBURB As String = "DeliverySuburb"
         Public Const DELIVERY_STATE As String = "DeliveryState"
         Public Const DELIVERY_POST_CODE As String = "DeliveryPostCode"
         Public Const DELIVERY_COUNTRY As String = "DeliveryCountry"
         ''' <summary>
         ''' SortCodeCode, like AnalysisCodeCode, is the real column name.
         ''' </summary>
         Public Const SORT_CODE_CODE As String = "SortCodeCode"
         Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
         Public Const ACCOUNTING_METHOD As String = "AccountingMethod"
         Public Const TAX_STATUS As String = "TaxStatus"
         Public Const CONTACT_SALUTATION As String = "ContactSalutation"
         Public Const CONTACT_FIRST_NAME As String = "ContactFirstName"
         Public Const CONTACT_LAST_NAME As String = "ContactLastName"
         Public Const CONTACT_POSITION As String = "ContactPosition"
         Public Const CONTACT_TELEPHONE As String = "ContactTelephone"
         Public Const CONTACT_MOBILE As String = "ContactMobile"
         Public Const CONTACT_FAX As String = "ContactFax"
         Public Const CONTACT_EMAIL As String = "ContactEmail"
         ''' <summary>
         ''' The bank account columns all start with BankAccount. IBAN and SWIFT follow without that
         ''' prefix.
         ''' </summary>
         Public Const BANK_ACCOUNT_BANK_NAME As String = "BankAccountBankName"
         Public Const BANK_ACCOUNT_BRANCH_NAME As String = "BankAccountBranchName"
         Public Const BANK_ACCOUNT_BANK_BRANCH_NUMBER As String = "BankAccountBankBranchNumber"
         Public Const BANK_ACCOUNT_ACCOUNT_NUMBER As String = "BankAccountAccountNumber"
         Public Const BANK_ACCOUNT_PAYEE_REFERENCE As String = "BankAccountPayeeReference"
         Public Const BANK_ACCOUNT_ACCOUNT_NAME As String = "BankAccountAccountName"
         Public Const IBAN As String = "IBAN"
         Public Const SWIFT As String = "SWIFT"
         Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
         Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
         Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
         Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
         Public Const SALES_LOCATION_CODE As String = "SalesLocationCode"
         Public Const SALES_LOCATION_DESCRIPTION As String = "SalesLocationDescription"
         ''' <summary>
         ''' CreditHoldReason comes before five separate Stop columns (invoices, jobs, service,
         ''' deliveries, orders); each is read under its own name.
         ''' </summary>
         Public Const CREDIT_HOLD_REASON As String = "CreditHoldReason"
         Public Const STOP_INVOICES As String = "StopInvoices"
         Public Const STOP_JOBS As String = "StopJobs"
         Public Const STOP_SERVICE As String = "StopService"
         Public Const STOP_DELIVERIES As String = "StopDeliveries"
         Public Const STOP_ORDERS As String = "StopOrders"
         ''' <summary>
         ''' These identifier columns sit beside the code and description columns listed earlier for
         ''' the same items. The view exposes both forms, so use the Id names for matching and the
         ''' others for display.
         ''' </summary>
         Public Const PRICE_SCALE_ID As String = "PriceScaleId"
         Public Const TRADING_TERM_ID As String = "TradingTermId"
         Public Const ACCOUNTING_METHOD_ID As String = "AccountingMethodId"
         Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
         Public Const TAX_STATUS_ID As String = "TaxStatusId"
         Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
         Public Const SALES_LOCATION_ID As String = "SalesLocationId"
         Public Const HEAD_OFFICE_ID As String = "HeadOfficeId"
         Public Const HEAD_OFFICE_CODE As String = "HeadOfficeCode"
         Public Const HEAD_OFFICE_NAME As String = "HeadOfficeName"
         ''' <summary>
         ''' ReminderCount is a plain column name; this class does not say what counts it.
         ''' </summary>
         Public Const REMINDER_COUNT As String = "ReminderCount"
         ''' <summary>
         ''' In this view the withholding method columns are WithholdingMethodId and
         ''' WithholdingMethod. The export view uses WithholdingAmountWithheldMethodId and
         ''' WithholdingAmountWithheldMethod instead, so the two sets cannot be swapped.
         ''' </summary>
         Public Const WITHHOLDING_METHOD_ID As String = "WithholdingMethodId"
         Public Const WITHHOLDING_RATE As String = "WithholdingRate"
         Public Const WITHHOLDING_MINIMUM_THRESHOLD As String = "WithholdingMinimumThreshold"
         Public Const WITHHOLDING_MAXIMUM_THRESHOLD As String = "WithholdingMaximumThreshold"
         ''' <summary>
         ''' Each voluntary column matches a withholding column of the same suffix (Rate,
         ''' MinimumThreshold, MaximumThreshold), with VoluntaryUsed added on its own.
         ''' </summary>
         Public Const VOLUNTARY_USED As String = "VoluntaryUsed"
         Public Const VOLUNTARY_RATE As String = "VoluntaryRate"
         Public Const VOLUNTARY_MINIMUM_THRESHOLD As String = "VoluntaryMinimumThreshold"
         Public Const VOLUNTARY_MAXIMUM_THRESHOLD As String = "VoluntaryMaximumThreshold"
         Public Const WITHHOLDING_METHOD As String = "WithholdingMethod"
         Public Const DELIVERY_ACCOUNT_REQUIRED As String = "DeliveryAccountRequired"
         Public Const INVOICE_ACCOUNT_REQUIRED As String = "InvoiceAccountRequired"
         ''' <summary>
         ''' TaxCodeId, TaxCode and TaxDescription are the last columns; this view uses
         ''' TaxDescription rather than a TaxCodeDescription name.
         ''' </summary>
         Public Const TAX_CODE_ID As String = "TaxCodeId"
         Public Const TAX_CODE As String = "TaxCode"
         Public Const TAX_DESCRIPTION As String = "TaxDescription"
       End Class

     End Class

     ''' <summary>
     ''' Constants for the customer contact export view: one row of contact columns tied to a
     ''' customer.
     ''' </summary>
     Public Class CUSTOMER_CONTACT_EXPORT

       ''' <summary>
       ''' Bracketed, schema-qualified view name, ready to use as SQL text.
       ''' </summary>
       Public Const VIEW_NAME As String = "[dr].[CustomerContactExport]"

       Public Class FIELDS
         ''' <summary>
         ''' Customer and CustomerId are two separate columns. The view also has its own Code
         ''' column.
         ''' </summary>
         Public Const CUSTOMER As String = "Customer"
         Public Const CUSTOMER_ID As String = "CustomerId"
         Public Const CODE As String = "Code"
         Public Const IS_PRIMARY As String = "IsPrimary"
         Public Const SALUTATION As String = "Salutation"
         Public Const FIRST_NAME As String = "FirstName"
         Public Const LAST_NAME As String = "LastName"
         Public Const EMAIL As String = "Email"
         Public Const TELEPHONE As String = "Telephone"
         Public Const FAX As String = "Fax"
         Public Const MOBILE As String = "Mobile"
         Public Const POSITION As String = "Position"
         ''' <summary>
         ''' SendStatement and the thirteen document-type columns after it, from SalesQuote to
         ''' ServiceQuote, use the same names in the same order as the thirteen OutputMethod columns
         ''' of CUSTOMER_EXPORT, minus the OutputMethod suffix.
         ''' </summary>
         Public Const SEND_STATEMENT As String = "SendStatement"
         Public Const SALES_QUOTE As String = "SalesQuote"
         Public Const SALES_ORDER As String = "SalesOrder"
         Public Const SALES_DELIVERY As String = "SalesDelivery"
         Public Const SALES_INVOICE As String = "SalesInvoice"
         Public Const SALES_RETURN As String = "SalesReturn"
         Public Const SALES_CREDIT As String = "SalesCredit"
         Public Const PAYMENT As String = "Payment"
         Public Const RECEIPT As String = "Receipt"
         Public Const JOB_COSTED_INVOICE As String = "JobCostedInvoice"
         Public Const JOB_CREDIT As String = "JobCredit"
         Public Const JOB_ESTIMATE As String = "JobEstimate"
         Public Const JOB_PRE_INVOICE As String = "JobPreInvoice"
         Public Const SERVICE_QUOTE As String = "ServiceQuote"
       End Class

     End Class

     ''' <summary>
     ''' Constants for the customer export view. Many of its names match CUSTOMER_EXPANDED, but
     ''' several related columns have different names here.
     ''' </summary>
     Public Class CUSTOMER_EXPORT

       ''' <summary>
       ''' Bracketed, schema-qualified view name, used as it stands.
       ''' </summary>
       Public Const VIEW_NAME As String = "[dr].[CustomerExport]"

       Public Class FIELDS
         ''' <summary>
         ''' Thirteen output-method columns, one for each document type in the same order as the
         ''' matching columns of CUSTOMER_CONTACT_EXPORT. The name is the document-type name
         ''' followed by OutputMethod.
         ''' </summary>
         Public Const SALES_QUOTE_OUTPUT_METHOD As String = "SalesQuoteOutputMethod"
         Public Const SALES_ORDER_OUTPUT_METHOD As String = "SalesOrderOutputMethod"
         Public Const SALES_DELIVERY_OUTPUT_METHOD As String = "SalesDeliveryOutputMethod"
         Public Const SALES_INVOICE_OUTPUT_METHOD As String = "SalesInvoiceOutputMethod"
         Public Const SALES_RETURN_OUTPUT_METHOD As String = "SalesReturnOutputMethod"
         Public Const SALES_CREDIT_OUTPUT_METHOD As String = "SalesCreditOutputMethod"
         Public Const PAYMENT_OUTPUT_METHOD As String = "PaymentOutputMethod"
         Public Const RECEIPT_OUTPUT_METHOD As String = "ReceiptOutputMethod"
         Public Const JOB_COSTED_INVOICE_OUTPUT_METHOD As String = "JobCostedInvoiceOutputMethod"
         Public Const JOB_CREDIT_OUTPUT_METHOD As String = "JobCreditOutputMethod"
         Public Const JOB_ESTIMATE_OUTPUT_METHOD As String = "JobEstimateOutputMethod"
         Public Const JOB_PRE_INVOICE_OUTPUT_METHOD As String = "JobPreInvoiceOutputMethod"
         Public Const SERVICE_QUOTE_OUTPUT_METHOD As String = "ServiceQuoteOutputMethod"
         ''' <summary>
         ''' The customer identity and status columns begin here.
         ''' </summary>
         Public Const CUSTOMER_ID As String = "CustomerId"
         Public Const CODE As String = "Code"
         Public Const NAME As String = "Name"
         Public Const TRADING_NAME As String = "TradingName"
         Public Const IS_ACTIVE As String = "IsActive"
         Public Const IS_PROSPECTIVE As String = "IsProspective"
         Public Const STOP_ORDERS As String = "StopOrders"
         Public Const STOP_DELIVERIES As String = "StopDeliveries"
         Public Const STOP_INVOICES As String = "StopInvoices"
         Public Const STOP_JOBS As String = "StopJobs"
         Public Const STOP_SERVICE As String = "StopService"
         Public Const CREDIT_HOLD_REASON As String = "CreditHoldReason"
         Public Const CREDIT_LIMIT As String = "CreditLimit"
         Public Const INTEREST_RATE As String = "InterestRate"
         Public Const TAX_NUMBER As String = "TaxNumber"
         Public Const REMARKS As String = "Remarks"
         Public Const NOTES As String = "Notes"
         Public Const OUTLOOK_FOLDER As String = "OutlookFolder"
         Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
         Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
         Public Const WEBSITE As String = "Website"
         Public Const TELEPHONE1 As String = "Telephone1"
         Public Const TELEPHONE2 As String = "Telephone2"
         Public Const FAX As String = "Fax"
         Public Const EMAIL As String = "Email"
         Public Const PROMPT_PAYMENT_DISCOUNT As String = "PromptPaymentDiscount"
         Public Const PROMPT_PAYMENT_TEXT As String = "PromptPaymentText"
         Public Const REFERENCE_NUMBER_REQUIRED As String = "ReferenceNumberRequired"
         ''' <summary>
         ''' From here the view mostly gives each related item as an Id column followed by a code or
         ''' name column, and for some items a description column too.
         ''' </summary>
         Public Const HEAD_OFFICE_ID As String = "HeadOfficeId"
         Public Const TAX_STATUS_ID As String = "TaxStatusId"
         Public Const TAX_STATUS As String = "TaxStatus"
         Public Const TAX_CODE_ID As String = "TaxCodeId"
         Public Const TAX_CODE As String = "TaxCode"
         Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
         Public Const ANALYSIS_CODE As String = "AnalysisCode"
         Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
         Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
         ''' <summary>
         ''' In this view the sales representative column is SalesRepresentative, not
         ''' SalesRepresentativeCode as in the expanded view. A constant from one view's FIELDS
         ''' class must not be used to read another view.
         ''' </summary>
         Public Const SALES_REPRESENTATIVE As String = "SalesRepresentative"
         Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
         Public Const ACCOUNTING_METHOD_ID As String = "AccountingMethodId"
         Public Const ACCOUNTING_METHOD As String = "AccountingMethod"
         Public Const POSTAL_STREET As String = "PostalStreet"
         Public Const POSTAL_SUBURB As String = "PostalSuburb"
         Public Const POSTAL_STATE As String = "PostalState"
         Public Const POSTAL_POST_CODE As String = "PostalPostCode"
         Public Const POSTAL_COUNTRY As String = "PostalCountry"
         Public Const PHYSICAL_STREET As String = "PhysicalStreet"
         Public Const PHYSICAL_SUBURB As String = "PhysicalSuburb"
         Public Const PHYSICAL_STATE As String = "PhysicalState"
         Public Const PHYSICAL_POST_CODE As String = "PhysicalPostCode"
         Public Const PHYSICAL_COUNTRY As String = "PhysicalCountry"
         Public Const DELIVERY_STREET As String = "DeliveryStreet"
         Public Const DELIVERY_SUBURB As String = "DeliverySuburb"
         Public Const DELIVERY_STATE As String = "DeliveryState"
         Public Const DELIVERY_POST_CODE As String = "DeliveryPostCode"
         Public Const DELIVERY_COUNTRY As String = "DeliveryCountry"
         ''' <summary>
         ''' SortCode is a plain column here, whereas CUSTOMER_EXPANDED names the same kind of
         ''' column SortCodeCode.
         ''' </summary>
         Public Const SORT_CODE_ID As String = "SortCodeId"
         Public Const SORT_CODE As String = "SortCode"
         Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
         ''' <summary>
         ''' The group columns have a Customer prefix in this view (CustomerGroupId, CustomerGroup),
         ''' while the expanded view uses GroupId and GroupCode.
         ''' </summary>
         Public Const CUSTOMER_GROUP_ID As String = "CustomerGroupId"
         Public Const CUSTOMER_GROUP As String = "CustomerGroup"
         Public Const CUSTOMER_GROUP_DESCRIPTION As String = "CustomerGroupDescription"
         Public Const TERRITORY_ID As String = "TerritoryId"
         Public Const TERRITORY As String = "Territory"
         Public Const INDUSTRY_ID As String = "IndustryId"
         Public Const INDUSTRY As String = "Industry"
         Public Const PRICE_SCALE_ID As String = "PriceScaleId"
         Public Const PRICE_SCALE_CODE As String = "PriceScaleCode"
         Public Const PRICE_SCALE_DESCRIPTION As String = "PriceScaleDescription"
         Public Const TRADING_TERM_ID As String = "TradingTermId"
         Public Const TRADING_TERM As String = "TradingTerm"
         Public Const BANK_ACCOUNT_BANK_NAME As String = "BankAccountBankName"
         Public Const BANK_ACCOUNT_BRANCH_NAME As String = "BankAccountBranchName"
         Public Const BANK_ACCOUNT_BANK_BRANCH_NUMBER As String = "BankAccountBankBranchNumber"
         Public Const BANK_ACCOUNT_ACCOUNT_NUMBER As String = "BankAccountAccountNumber"
         Public Const BANK_ACCOUNT_ACCOUNT_NAME As String = "BankAccountAccountName"
         Public Const BANK_ACCOUNT_PAYEE_REFERENCE As String = "BankAccountPayeeReference"
         Public Const IBAN As String = "IBAN"
         Public Const SWIFT As String = "SWIFT"
         ''' <summary>
         ''' The withholding method columns have longer names here than in CUSTOMER_EXPANDED. The
         ''' rate and threshold columns that follow share the expanded view's names.
         ''' </summary>
         Public Const WITHHOLDING_AMOUNT_WITHHELD_METHOD_ID As String = "WithholdingAmountWithheldMethodId"
         Public Const WITHHOLDING_AMOUNT_WITHHELD_METHOD As String = "WithholdingAmountWithheldMethod"
         Public Const WITHHOLDING_RATE As String = "WithholdingRate"
         Public Const WITHHOLDING_MINIMUM_THRESHOLD As String = "WithholdingMinimumThreshold"
         Public Const WITHHOLDING_MAXIMUM_THRESHOLD As String = "WithholdingMaximumThreshold"
         Public Const VOLUNTARY_USED As String = "VoluntaryUsed"
         Public Const VOLUNTARY_RATE As String = "VoluntaryRate"
         Public Const VOLUNTARY_MINIMUM_THRESHOLD As String = "VoluntaryMinimumThreshold"
         Public Const VOLUNTARY_MAXIMUM_THRESHOLD As String = "VoluntaryMaximumThreshold"
         ''' <summary>
         ''' The four audit column names match those in the sales pick line and expanded customer
         ''' views.
         ''' </summary>
         Public Const CREATED_BY As String = "CreatedBy"
         Public Const CREATED_ON As String = "CreatedOn"
         Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
         Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
         Public Const SALES_LOCATION_ID As String = "SalesLocationId"
         Public Const SALES_LOCATION As String = "SalesLocation"
         Public Const SALES_LOCATION_DESCRIPTION As String = "SalesLocationDescription"
         Public Const DELIVERY_ACCOUNT_REQUIRED As String = "DeliveryAccountRequired"
         Public Const INVOICE_ACCOUNT_REQUIRED As String = "InvoiceAccountRequired"
         ''' <summary>
         ''' HeadOfficeCode and HeadOfficeName come last, after the HeadOfficeId column listed
         ''' further up.
         ''' </summary>
         Public Const HEAD_OFFICE_CODE As String = "HeadOfficeCode"
         Public Const HEAD_OFFICE_NAME As String = "HeadOfficeName"
       End Class

     End Class

     Partial Public Class DEFAULTS_EXPANDED

       ''' <summary>
       ''' View name for the defaults view, written in the same bracketed, schema-qualified form as
       ''' the other VIEW_NAME constants.
       ''' </summary>
       Public Const VIEW_NAME As String = "[dr].[DefaultsExpanded]"

     End Class

   End Class

 End Class

End Namespace
