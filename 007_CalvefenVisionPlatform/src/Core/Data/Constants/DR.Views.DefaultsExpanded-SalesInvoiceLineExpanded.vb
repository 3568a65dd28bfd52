' Holds string constants for database views in the dr schema and for their columns. The constants
' are grouped so that DR.VIEWS.<view>.VIEW_NAME gives the bracketed, schema-qualified view name
' and DR.VIEWS.<view>.FIELDS.<column> gives a bare column name. There is no logic, state or
' required call order, and nothing here checks the strings against a database, so a mismatch only
' shows up where a string is used. Every member is a Const, so its value is embedded in each
' compiled caller, and those callers must be rebuilt after a value changes. The enclosing classes
' are Partial, so members of the same class declared elsewhere merge into one type.
Namespace Core.Data.Constants

  Partial Public Class DR

    Partial Public Class VIEWS

      Partial Public Class DEFAULTS_EXPANDED

        ''' <summary>
        ''' Column names for the expanded defaults view. Several entries form sets of a level column
        ''' and a force flag for the same dimension: project, analysis code and sales rep. A
        ''' parallel Journal-prefixed set repeats the pattern. Each is its own column, so reading
        ''' one never implies the value of its partner.
        ''' </summary>
        Public Class FIELDS

          ''' <summary>
          ''' Three separate tax code id columns that differ only by prefix. The caller must pick
          ''' the one it needs by constant, because no shared column holds all three.
          ''' </summary>
          Public Const TAXABLE_TAX_CODE_ID As String = "TaxableTaxCodeId"
          Public Const NON_TAXABLE_TAX_CODE_ID As String = "NonTaxableTaxCodeId"
          Public Const EXPORT_TAX_CODE_ID As String = "ExportTaxCodeId"
          Public Const PROJECT_LEVEL As String = "ProjectLevel"
          Public Const FORCE_PROJECT As String = "ForceProject"
          Public Const SHOW_AUTO_POSTING_SCREEN As String = "ShowAutoPostingScreen"
          ''' <summary>
          ''' TRADING_TERM and the two PromptPayment entries are distinct columns.
          ''' PROMPT_PAYMENT_DISCOUNT and PROMPT_PAYMENT_TEXT differ only in their last word, so
          ''' check the suffix when copying one.
          ''' </summary>
          Public Const TRADING_TERM As String = "TradingTerm"
          Public Const PROMPT_PAYMENT_DISCOUNT As String = "PromptPaymentDiscount"
          Public Const PROMPT_PAYMENT_TEXT As String = "PromptPaymentText"
          Public Const PRICE_SCALE As String = "PriceScale"
          Public Const INTEREST_RATE As String = "InterestRate"
          Public Const ANALYSIS_CODE_LEVEL As String = "AnalysisCodeLevel"
          Public Const FORCE_ANALYSIS_CODE As String = "ForceAnalysisCode"
          Public Const SALES_REP_LEVEL As String = "SalesRepLevel"
          Public Const FORCE_SALES_REP As String = "ForceSalesRep"
          Public Const RETRIEVE_DATE As String = "RetrieveDate"
          ''' <summary>
          ''' The four withholding columns share the full prefix WithholdingAmountWithheld. A
          ''' shortened form such as "WithholdingRate" would not match, so use these constants
          ''' rather than retyped strings.
          ''' </summary>
          Public Const WITHHOLDING_AMOUNT_WITHHELD_METHOD As String = "WithholdingAmountWithheldMethod"
          Public Const WITHHOLDING_AMOUNT_WITHHELD_RATE As String = "WithholdingAmountWithheldRate"
          Public Const WITHHOLDING_AMOUNT_WITHHELD_MINIMUM_THRESHOLD As String = "WithholdingAmountWithheldMinimumThreshold"
          Public Const WITHHOLDING_AMOUNT_WITHHELD_MAXIMUM_THRESHOLD As String = "WithholdingAmountWithheldMaximumThreshold"
          ''' <summary>
          ''' The Journal-prefixed level and force columns mirror the three pairs above
          ''' (ProjectLevel/ForceProject and so on) one for one. They are still separate columns
          ''' with their own values.
          ''' </summary>
          Public Const JOURNAL_PROJECT_LEVEL As String = "JournalProjectLevel"
          Public Const FORCE_JOURNAL_PROJECT As String = "ForceJournalProject"
          Public Const JOURNAL_ANALYSIS_CODE_LEVEL As String = "JournalAnalysisCodeLevel"
          Public Const FORCE_JOURNAL_ANALYSIS_CODE As String = "ForceJournalAnalysisCode"
          Public Const JOURNAL_SALES_REP_LEVEL As String = "JournalSalesRepLevel"
          Public Const FORCE_JOURNAL_SALES_REP As String = "ForceJournalSalesRep"
          ''' <summary>
          ''' Margin and markup warnings are two columns whose names differ by one word. Swapping
          ''' the constants compiles fine but reads the wrong value.
          ''' </summary>
          Public Const ACCEPTABLE_MINIMUM_SALES_MARGIN_WARNING As String = "AcceptableMinimumSalesMarginWarning"
          Public Const ACCEPTABLE_MINIMUM_SALES_MARKUP_WARNING As String = "AcceptableMinimumSalesMarkupWarning"
          Public Const STOCK_ALLOCATION_ON_ORDERS As String = "StockAllocationOnOrders"
          ''' <summary>
          ''' The nine BACK_TO_BACK_ORDERING constants (this line through
          ''' BACK_TO_BACK_ORDERING_USE_ALT_LOCATION) all start with "BackToBackOrdering". Only the
          ''' bare one names a column without a further suffix.
          ''' </summary>
          Public Const BACK_TO_BACK_ORDERING As String = "BackToBackOrdering"
          Public Const BACK_TO_BACK_ORDERING_SAVE_ORDERS As String = "BackToBackOrderingSaveOrders"
          Public Const BACK_TO_BACK_ORDERING_ANALYSIS_CODE As String = "BackToBackOrderingAnalysisCode"
          Public Const BACK_TO_BACK_ORDERING_PROJECT As String = "BackToBackOrderingProject"
          Public Const BACK_TO_BACK_ORDERING_PRODUCE_DOCUMENTS As String = "BackToBackOrderingProduceDocuments"
          ''' <summary>
          ''' The stored value spells "OverRide" with a capital R, unlike the constant name.
          ''' Building column names by recasing constant names would produce
          ''' "BackToBackOrderingOverridePreview" and miss this column, so always reference the
          ''' constant.
          ''' </summary>
          Public Const BACK_TO_BACK_ORDERING_OVERRIDE_PREVIEW As String = "BackToBackOrderingOverRidePreview"
          Public Const BACK_TO_BACK_ORDERING_REMINDER_USERS As String = "BackToBackOrderingReminderUsers"
          Public Const BACK_TO_BACK_ORDERING_CREATE_REMINDERS As String = "BackToBackOrderingCreateReminders"
          Public Const BACK_TO_BACK_ORDERING_USE_ALT_LOCATION As String = "BackToBackOrderingUseAltLocation"
          Public Const ALWAYS_USE_SPECIAL_PRICES As String = "AlwaysUseSpecialPrices"
          Public Const WARN_ON_TRADING_TERMS_EXCEEDED As String = "WarnOnTradingTermsExceeded"
          Public Const WARN_ON_CREDIT_LIMIT_EXCEEDED As String = "WarnOnCreditLimitExceeded"
          ''' <summary>
          ''' PAY_AND_PROCESS_ENABLED and USE_PICKING_SLIPS are flag-style columns kept separate
          ''' from the payment-type group that follows.
          ''' </summary>
          Public Const PAY_AND_PROCESS_ENABLED As String = "PayAndProcessEnabled"
          Public Const USE_PICKING_SLIPS As String = "UsePickingSlips"
          ''' <summary>
          ''' Eight columns, one per payment type, each ending in "PaymentExists". Adding a payment
          ''' type means adding its own constant here, because no single column lists them.
          ''' </summary>
          Public Const CASH_PAYMENT_EXISTS As String = "CashPaymentExists"
          Public Const CHEQUE_PAYMENT_EXISTS As String = "ChequePaymentExists"
          Public Const CREDIT_PAYMENT_EXISTS As String = "CreditPaymentExists"
          Public Const EFTPOS_PAYMENT_EXISTS As String = "EftposPaymentExists"
          Public Const OTHER_PAYMENT_EXISTS As String = "OtherPaymentExists"
          Public Const ACCOUNT_PAYMENT_EXISTS As String = "AccountPaymentExists"
          Public Const GIFT_CARD_PAYMENT_EXISTS As String = "GiftCardPaymentExists"
          Public Const DEPOSIT_PAYMENT_EXISTS As String = "DepositPaymentExists"

        End Class

      End Class

      ''' <summary>
      ''' Names for the expanded receipt header view. RECEIPT_LINE_EXPANDED holds the matching line
      ''' view.
      ''' </summary>
      Public Class RECEIPT_EXPANDED

        ''' <summary>
        ''' The value already carries schema and square brackets, so it can go into SQL text as is.
        ''' Wrapping it in brackets again would give "[[dr].[ReceiptExpanded]]", which is not a
        ''' valid identifier.
        ''' </summary>
        Public Const VIEW_NAME As String = "[dr].[ReceiptExpanded]"

        ''' <summary>
        ''' Column names are bare, without brackets or a view prefix, unlike VIEW_NAME above.
        ''' </summary>
        Public Class FIELDS

          ''' <summary>
          ''' "ReceiptId" is also the value of RECEIPT_LINE_EXPANDED.FIELDS.RECEIPT_ID, so the
          ''' header and line views can be matched on columns named by these two constants.
          ''' </summary>
          Public Const RECEIPT_ID As String = "ReceiptId"
          Public Const TRANSACTION_DATE As String = "TransactionDate"
          Public Const CUSTOMER_ID As String = "CustomerId"
          Public Const RECEIPT_NUMBER As String = "ReceiptNumber"
          Public Const REFERENCE As String = "Reference"
          ''' <summary>
          ''' SOURCE_ID and SOURCE_TRANSACTION_TYPE_ID are separate columns; the id alone does not
          ''' name the source type.
          ''' </summary>
          Public Const SOURCE_ID As String = "SourceId"
          Public Const SOURCE_TRANSACTION_TYPE_ID As String = "SourceTransactionTypeId"
          Public Const MACHINE_NAME As String = "MachineName"
          Public Const USER_NAME As String = "UserName"
          Public Const USER_ID As String = "UserId"
          ''' <summary>
          ''' Amounts come in three pairs with a Base-prefixed partner: Total/BaseTotal,
          ''' Rounding/BaseRounding and Change/BaseChange. Each pair is two columns, so pick the
          ''' prefix deliberately.
          ''' </summary>
          Public Const TOTAL As String = "Total"
          Public Const BASE_TOTAL As String = "BaseTotal"
          Public Const ROUNDING As String = "Rounding"
          Public Const BASE_ROUNDING As String = "BaseRounding"
          Public Const CHANGE As String = "Change"
          Public Const BASE_CHANGE As String = "BaseChange"
          ''' <summary>
          ''' BATCH_NO, SEQUENCE_NO and AUDIT_NO appear with the same values in every header view
          ''' class in this file.
          ''' </summary>
          Public Const BATCH_NO As String = "BatchNo"
          Public Const SEQUENCE_NO As String = "SequenceNo"
          Public Const AUDIT_NO As String = "AuditNo"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
          ''' <summary>
          ''' "RecordStamp" is repeated as a separate constant in each view class here rather than
          ''' shared. Changing one class's value leaves the others untouched.
          ''' </summary>
          Public Const RECORD_STAMP As String = "RecordStamp"
          ''' <summary>
          ''' CUSTOMER_CODE and CUSTOMER_NAME come after the audit columns and sit beside
          ''' CUSTOMER_ID as separate columns.
          ''' </summary>
          Public Const CUSTOMER_CODE As String = "CustomerCode"
          Public Const CUSTOMER_NAME As String = "CustomerName"

        End Class

      End Class

      ''' <summary>
      ''' Names for the expanded receipt line view, which is keyed to receipts through RECEIPT_ID.
      ''' </summary>
      Public Class RECEIPT_LINE_EXPANDED

        ''' <summary>
        ''' Bracketed and schema-qualified in the same way as the other VIEW_NAME constants, so it
        ''' is used unquoted by the caller.
        ''' </summary>
        Public Const VIEW_NAME As String = "[dr].[ReceiptLineExpanded]"

        Public Class FIELDS

          Public Const RECEIPT_LINE_ID As String = "ReceiptLineId"
          Public Const RECEIPT_ID As String = "ReceiptId"
          ''' <summary>
          ''' PAY_PROCESS_DEFAULT_ID pairs with PAY_PROCESS_DEFAULT_DESCRIPTION near the end of this
          ''' list. The id and its text are two columns.
          ''' </summary>
          Public Const PAY_PROCESS_DEFAULT_ID As String = "PayProcessDefaultId"
          Public Const PAYMENT_TYPE_ID As String = "PaymentTypeId"
          ''' <summary>
          ''' AMOUNT sits beside FOREIGN_AMOUNT, with CURRENCY_ID, EXCHANGE_RATE_IS_FIXED and
          ''' EXCHANGE_RATE between them. All five are distinct columns.
          ''' </summary>
          Public Const AMOUNT As String = "Amount"
          Public Const CURRENCY_ID As String = "CurrencyId"
          Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
          Public Const EXCHANGE_RATE As String = "ExchangeRate"
          Public Const FOREIGN_AMOUNT As String = "ForeignAmount"
          ''' <summary>
          ''' The cheque and bank detail columns, down to AUTHORIZATION_NUMBER, are independent
          ''' entries. No constant here combines them.
          ''' </summary>
          Public Const CHEQUE_NUMBER As String = "ChequeNumber"
          Public Const PAYEE As String = "Payee"
          Public Const BANK_NAME As String = "BankName"
          Public Const BANK_BRANCH_NUMBER As String = "BankBranchNumber"
          Public Const AUTHORIZATION_NUMBER As String = "AuthorizationNumber"
          Public Const RECORD_STAMP As String = "RecordStamp"
          Public Const PAY_PROCESS_DEFAULT_DESCRIPTION As String = "PayProcessDefaultDescription"
          ''' <summary>
          ''' "PaymentType" is a different column from "PaymentTypeId" above, though the names
          ''' differ only by the Id suffix.
          ''' </summary>
          Public Const PAYMENT_TYPE As String = "PaymentType"

        End Class

      End Class

      ''' <summary>
      ''' Names for the expanded sales credit header view. Its column set overlaps the delivery and
      ''' invoice headers but is not the same: it has AGING_DATE, and it has no AUTO_GENERATED,
      ''' LOCATION_CODE, LOCATION_DESCRIPTION or SOURCE_ORDER_ID.
      ''' </summary>
      Public Class SALES_CREDIT_EXPANDED

        ''' <summary>
        ''' Bracketed, schema-qualified view name, following the same pattern as its siblings.
        ''' </summary>
        Public Const VIEW_NAME As String = "[dr].[SalesCreditExpanded]"

        Public Class FIELDS

          Public Const SALES_CREDIT_ID As String = "SalesCreditId"
          Public Const SALES_CREDIT_NUMBER As String = "SalesCreditNumber"
          ''' <summary>
          ''' There are three role-specific customer id columns here, plus CUSTOMER_ID further down,
          ''' making four distinct columns. Choose the one matching the customer role needed.
          ''' </summary>
          Public Const ORDER_CUSTOMER_ID As String = "OrderCustomerId"
          Public Const DELIVERY_CUSTOMER_ID As String = "DeliveryCustomerId"
          Public Const INVOICE_CUSTOMER_ID As String = "InvoiceCustomerId"
          Public Const REFERENCE As String = "Reference"
          Public Const TRANSACTION_DATE As String = "TransactionDate"
          Public Const AGING_DATE As String = "AgingDate"
          Public Const USER_ID As String = "UserId"
          Public Const IS_POSTED As String = "IsPosted"
          Public Const TAX_INCLUSIVE As String = "TaxInclusive"
          ''' <summary>
          ''' DISCOUNT_PERCENTAGE exists at header level here and again per line in
          ''' SALES_CREDIT_LINE_EXPANDED, with the same value in both.
          ''' </summary>
          Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
          Public Const TOTAL As String = "Total"
          ''' <summary>
          ''' FOREIGN_TOTAL is the only Foreign-prefixed amount in this header class; the line class
          ''' carries the fuller Foreign set.
          ''' </summary>
          Public Const FOREIGN_TOTAL As String = "ForeignTotal"
          Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
          Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
          Public Const PROJECT_ID As String = "ProjectId"
          Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
          Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
          Public Const NOTES As String = "Notes"
          Public Const CURRENCY_ID As String = "CurrencyId"
          Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
          ''' <summary>
          ''' EXCHANGE_RATE and SYSTEM_EXCHANGE_RATE are separate columns, with
          ''' EXCHANGE_RATE_IS_FIXED alongside them.
          ''' </summary>
          Public Const EXCHANGE_RATE As String = "ExchangeRate"
          Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
          Public Const BATCH_NO As String = "BatchNo"
          Public Const SEQUENCE_NO As String = "SequenceNo"
          ''' <summary>
          ''' "CustomFields" is a single column name. Any structure inside it is not described by
          ''' these constants.
          ''' </summary>
          Public Const CUSTOM_FIELDS As String = "CustomFields"
          Public Const AUDIT_NO As String = "AuditNo"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
          Public Const RECORD_STAMP As String = "RecordStamp"
          ''' <summary>
          ''' CUSTOMER_ID is listed after RECORD_STAMP and is separate from the three role-specific
          ''' customer ids above.
          ''' </summary>
          Public Const CUSTOMER_ID As String = "CustomerId"
          Public Const ORDER_CUSTOMER_CODE As String = "OrderCustomerCode"
          Public Const ORDER_CUSTOMER_NAME As String = "OrderCustomerName"
          Public Const DELIVERY_CUSTOMER_CODE As String = "DeliveryCustomerCode"
          Public Const DELIVERY_CUSTOMER_NAME As String = "DeliveryCustomerName"
          Public Const INVOICE_CUSTOMER_CODE As String = "InvoiceCustomerCode"
          Public Const INVOICE_CUSTOMER_NAME As String = "InvoiceCustomerName"
          ''' <summary>
          ''' The doubled word in "AnalysisCodeCode" is part of the column name. Shortening it to
          ''' "AnalysisCode" would not match.
          ''' </summary>
          Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
          Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
          Public Const PROJECT_CODE As String = "ProjectCode"
          Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
          Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
          Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
          Public Const CURRENCY_CODE As String = "CurrencyCode"
          Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
          ''' <summary>
          ''' HAS_DOCUMENT appears in the credit, delivery and invoice header classes with the same
          ''' value.
          ''' </summary>
          Public Const HAS_DOCUMENT As String = "HasDocument"

        End Class

      End Class

      ''' <summary>
      ''' Names for the expanded sales credit line view, linked to the header through
      ''' SALES_CREDIT_ID.
      ''' </summary>
      Public Class SALES_CREDIT_LINE_EXPANDED

        ''' <summary>
        ''' Bracketed, schema-qualified view name in the same form as the other VIEW_NAME constants.
        ''' </summary>
        Public Const VIEW_NAME As String = "[dr].[SalesCreditLineExpanded]"

        Public Class FIELDS

          Public Const SALES_CREDIT_LINE_ID As String = "SalesCreditLineId"
          Public Const SALES_CREDIT_ID As String = "SalesCreditId"
          ''' <summary>
          ''' SALES_LINE_TYPE_ID and SALES_LINE_TYPE are an id column and a separate text column.
          ''' </summary>
          Public Const SALES_LINE_TYPE_ID As String = "SalesLineTypeId"
          Public Const SALES_LINE_TYPE As String = "SalesLineType"
          Public Const ACCOUNT_ID As String = "AccountId"
          Public Const PRODUCT_ID As String = "ProductId"
          Public Const JOB_ID As String = "JobId"
          Public Const LINE_NO As String = "LineNo"
          ''' <summary>
          ''' The six Source-prefixed columns, down to SOURCE_ORDER_LINE_ID, each name a different
          ''' reference. The same six values recur in the delivery line class.
          ''' </summary>
          Public Const SOURCE_DOCUMENT_ID As String = "SourceDocumentId"
          Public Const SOURCE_DOCUMENT_TYPE As String = "SourceDocumentType"
          Public Const SOURCE_DOCUMENT_NUMBER As String = "SourceDocumentNumber"
          Public Const SOURCE_LINE_ID As String = "SourceLineId"
          Public Const SOURCE_ORDER_ID As String = "SourceOrderId"
          Public Const SOURCE_ORDER_LINE_ID As String = "SourceOrderLineId"
          Public Const DESCRIPTION As String = "Description"
          Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
          Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
          Public Const PROJECT_ID As String = "ProjectId"
          Public Const LOCATION_ID As String = "LocationId"
          Public Const PRICING_METHOD_ID As String = "PricingMethodId"
          Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
          Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
          ''' <summary>
          ''' Four quantity columns. QUANTITY_RETURN ("QuantityReturn") and QUANTITY_RETURNED
          ''' ("QuantityReturned") differ only by "ed", so take care to pick the right one.
          ''' </summary>
          Public Const QUANTITY_CREDIT As String = "QuantityCredit"
          Public Const QUANTITY_RETURN As String = "QuantityReturn"
          Public Const QUANTITY_BACKORDER As String = "QuantityBackorder"
          Public Const QUANTITY_RETURNED As String = "QuantityReturned"
          ''' <summary>
          ''' UNIT_CHARGE and UNIT_CHARGE_INCL are separate columns, matched by a Foreign-prefixed
          ''' pair below.
          ''' </summary>
          Public Const UNIT_CHARGE As String = "UnitCharge"
          Public Const UNIT_CHARGE_INCL As String = "UnitChargeIncl"
          Public Const CHARGE As String = "Charge"
          Public Const UNIT_COST As String = "UnitCost"
          ''' <summary>
          ''' CREDITED_COST and RETURNED_COST appear only in this line class, not in the delivery
          ''' line class.
          ''' </summary>
          Public Const CREDITED_COST As String = "CreditedCost"
          Public Const RETURNED_COST As String = "ReturnedCost"
          Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
          Public Const DISCOUNT As String = "Discount"
          Public Const TAX_CODE_ID As String = "TaxCodeId"
          Public Const TAX As String = "Tax"
          Public Const NOTES As String = "Notes"
          Public Const TOTAL As String = "Total"
          ''' <summary>
          ''' Each of the nine Foreign-prefixed columns, down to FOREIGN_TOTAL, has an unprefixed
          ''' counterpart above. For example, ForeignCreditedCost pairs with CreditedCost.
          ''' DISCOUNT_PERCENTAGE has no Foreign partner.
          ''' </summary>
          Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
          Public Const FOREIGN_UNIT_CHARGE_INCL As String = "ForeignUnitChargeIncl"
          Public Const FOREIGN_CHARGE As String = "ForeignCharge"
          Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
          Public Const FOREIGN_CREDITED_COST As String = "ForeignCreditedCost"
          Public Const FOREIGN_RETURNED_COST As String = "ForeignReturnedCost"
          Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
          Public Const FOREIGN_TAX As String = "ForeignTax"
          Public Const FOREIGN_TOTAL As String = "ForeignTotal"
          Public Const CUSTOM_FIELDS As String = "CustomFields"
          Public Const RECORD_STAMP As String = "RecordStamp"
          ''' <summary>
          ''' The account code, name, number and description are four separate columns tied to
          ''' ACCOUNT_ID.
          ''' </summary>
          Public Const ACCOUNT_CODE As String = "AccountCode"
          Public Const ACCOUNT_NAME As String = "AccountName"
          Public Const ACCOUNT_NUMBER As String = "AccountNumber"
          Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
          Public Const PRODUCT_CODE As String = "ProductCode"
          Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
          Public Const JOB_CODE As String = "JobCode"
          Public Const JOB_DESCRIPTION As String = "JobDescription"
          Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
          Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
          Public Const PROJECT_CODE As String = "ProjectCode"
          Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
          Public Const LOCATION_CODE As String = "LocationCode"
          Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
          Public Const PRICING_METHOD As String = "PricingMethod"
          ''' <summary>
          ''' "TaxCodeCode" repeats a word in the same way as "AnalysisCodeCode". The repetition is
          ''' part of the name.
          ''' </summary>
          Public Const TAX_CODE_CODE As String = "TaxCodeCode"
          Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
          Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
          Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
          Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
          Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"
          ''' <summary>
          ''' SALES_ORDER_NUMBER and SALES_ORDER_REFERENCE appear on the credit and delivery line
          ''' classes in this file.
          ''' </summary>
          Public Const SALES_ORDER_NUMBER As String = "SalesOrderNumber"
          Public Const SALES_ORDER_REFERENCE As String = "SalesOrderReference"

        End Class

      End Class

      ''' <summary>
      ''' Names for the expanded sales delivery header view. Its list matches the invoice header
      ''' except that it has AUTO_GENERATED and no AGING_DATE.
      ''' </summary>
      Public Class SALES_DELIVERY_EXPANDED

        ''' <summary>
        ''' Bracketed, schema-qualified view name in the usual form.
        ''' </summary>
        Public Const VIEW_NAME As String = "[dr].[SalesDeliveryExpanded]"

        Public Class FIELDS

          Public Const SALES_DELIVERY_ID As String = "SalesDeliveryId"
          Public Const SALES_DELIVERY_NUMBER As String = "SalesDeliveryNumber"
          ''' <summary>
          ''' Like the other headers, it has three role-specific customer ids here and a separate
          ''' CUSTOMER_ID below.
          ''' </summary>
          Public Const ORDER_CUSTOMER_ID As String = "OrderCustomerId"
          Public Const DELIVERY_CUSTOMER_ID As String = "DeliveryCustomerId"
          Public Const INVOICE_CUSTOMER_ID As String = "InvoiceCustomerId"
          Public Const REFERENCE As String = "Reference"
          Public Const TRANSACTION_DATE As String = "TransactionDate"
          Public Const USER_ID As String = "UserId"
          Public Const IS_POSTED As String = "IsPosted"
          Public Const TAX_INCLUSIVE As String = "TaxInclusive"
          Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
          Public Const TOTAL As String = "Total"
          Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
          Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
          Public Const PROJECT_ID As String = "ProjectId"
          Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
          Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
          Public Const NOTES As String = "Notes"
          ''' <summary>
          ''' Among the header classes here, only this one declares AUTO_GENERATED.
          ''' </summary>
          Public Const AUTO_GENERATED As String = "AutoGenerated"
          Public Const BATCH_NO As String = "BatchNo"
          Public Const SEQUENCE_NO As String = "SequenceNo"
          Public Const AUDIT_NO As String = "AuditNo"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
          Public Const RECORD_STAMP As String = "RecordStamp"
          Public Const CURRENCY_ID As String = "CurrencyId"
          Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
          Public Const EXCHANGE_RATE As String = "ExchangeRate"
          Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
          ''' <summary>
          ''' FOREIGN_TOTAL here follows the currency columns, while the credit header lists it
          ''' right after TOTAL. Only the value matters, not the position.
          ''' </summary>
          Public Const FOREIGN_TOTAL As String = "ForeignTotal"
          Public Const CUSTOM_FIELDS As String = "CustomFields"
          Public Const CUSTOMER_ID As String = "CustomerId"
          Public Const ORDER_CUSTOMER_CODE As String = "OrderCustomerCode"
          Public Const ORDER_CUSTOMER_NAME As String = "OrderCustomerName"
          Public Const DELIVERY_CUSTOMER_CODE As String = "DeliveryCustomerCode"
          Public Const DELIVERY_CUSTOMER_NAME As String = "DeliveryCustomerName"
          Public Const INVOICE_CUSTOMER_CODE As String = "InvoiceCustomerCode"
          Public Const INVOICE_CUSTOMER_NAME As String = "InvoiceCustomerName"
          Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
          Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
          Public Const PROJECT_CODE As String = "ProjectCode"
          Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
          Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
          Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
          Public Const CURRENCY_CODE As String = "CurrencyCode"
          Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
          ''' <summary>
          ''' LOCATION_CODE and LOCATION_DESCRIPTION are header-level columns here and in the
          ''' invoice header, but not in the credit header.
          ''' </summary>
          Public Const LOCATION_CODE As String = "LocationCode"
          Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
          Public Const HAS_DOCUMENT As String = "HasDocument"
          ''' <summary>
          ''' SOURCE_ORDER_ID is a header column in the delivery and invoice classes. The line
          ''' classes have it too, with the same value.
          ''' </summary>
          Public Const SOURCE_ORDER_ID As String = "SourceOrderId"

        End Class

      End Class

      ''' <summary>
      ''' Names for the expanded sales delivery line view, linked to its header through
      ''' SALES_DELIVERY_ID.
      ''' </summary>
      Public Class SALES_DELIVERY_LINE_EXPANDED

        ''' <summary>
        ''' Bracketed, schema-qualified view name in the same form as its siblings.
        ''' </summary>
        Public Const VIEW_NAME As String = "[dr].[SalesDeliveryLineExpanded]"

        Public Class FIELDS

          Public Const SALES_DELIVERY_LINE_ID As String = "SalesDeliveryLineId"
          Public Const SALES_DELIVERY_ID As String = "SalesDeliveryId"
          Public Const SALES_LINE_TYPE_ID As String = "SalesLineTypeId"
          Public Const SALES_LINE_TYPE As String = "SalesLineType"
          Public Const ACCOUNT_ID As String = "AccountId"
          Public Const PRODUCT_ID As String = "ProductId"
          Public Const JOB_ID As String = "JobId"
          Public Const LINE_NO As String = "LineNo"
          Public Const SOURCE_DOCUMENT_ID As String = "SourceDocumentId"
          Public Const SOURCE_DOCUMENT_TYPE As String = "SourceDocumentType"
          Public Const SOURCE_DOCUMENT_NUMBER As String = "SourceDocumentNumber"
          Public Const SOURCE_LINE_ID As String = "SourceLineId"
          Public Const SOURCE_ORDER_ID As String = "SourceOrderId"
          Public Const SOURCE_ORDER_LINE_ID As String = "SourceOrderLineId"
          Public Const DESCRIPTION As String = "Description"
          Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
          Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
          Public Const PROJECT_ID As String = "ProjectId"
          Public Const LOCATION_ID As String = "LocationId"
          Public Const PRICING_METHOD_ID As String = "PricingMethodId"
          Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
          Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
          ''' <summary>
          ''' Four quantity columns that differ from the credit line's set. Only QUANTITY_RETURNED
          ''' has the same value in both classes.
          ''' </summary>
          Public Const QUANTITY_ORDER As String = "QuantityOrder"
          Public Const QUANTITY_DELIVER As String = "QuantityDeliver"
          Public Const QUANTITY_RETURNED As String = "QuantityReturned"
          Public Const QUANTITY_INVOICED As String = "QuantityInvoiced"
          Public Const UNIT_COST As String = "UnitCost"
          Public Const UNIT_CHARGE As String = "UnitCharge"
          Public Const UNIT_CHARGE_INCL As String = "UnitChargeIncl"
          Public Const CHARGE As String = "Charge"
          Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
          Public Const DISCOUNT As String = "Discount"
          Public Const TAX_CODE_ID As String = "TaxCodeId"
          Public Const TAX As String = "Tax"
          ''' <summary>
          ''' DELIVERY_DATE is held per line. No header class in this file declares it.
          ''' </summary>
          Public Const DELIVERY_DATE As String = "DeliveryDate"
          Public Const NOTES As String = "Notes"
          Public Const TOTAL As String = "Total"
          ''' <summary>
          ''' Seven Foreign-prefixed columns, each mirroring an unprefixed one above. This is the
          ''' credit line's set without the credited and returned cost pair.
          ''' </summary>
          Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
          Public Const FOREIGN_UNIT_CHARGE_INCL As String = "ForeignUnitChargeIncl"
          Public Const FOREIGN_CHARGE As String = "ForeignCharge"
          Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
          Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
          Public Const FOREIGN_TAX As String = "ForeignTax"
          Public Const FOREIGN_TOTAL As String = "ForeignTotal"
          Public Const CUSTOM_FIELDS As String = "CustomFields"
          Public Const RECORD_STAMP As String = "RecordStamp"
          Public Const ACCOUNT_CODE As String = "AccountCode"
          Public Const ACCOUNT_NAME As String = "AccountName"
          Public Const ACCOUNT_NUMBER As String = "AccountNumber"
          Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
          Public Const PRODUCT_CODE As String = "ProductCode"
          Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
          Public Const JOB_CODE As String = "JobCode"
          Public Const JOB_DESCRIPTION As String = "JobDescription"
          ''' <summary>
          ''' The three ServiceRequest columns appear only in this line class among those in this
          ''' file.
          ''' </summary>
          Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
          Public Const SERVICE_REQUEST_NUMBER As String = "ServiceRequestNumber"
          Public Const SERVICE_REQUEST_DESCRIPTION As String = "ServiceRequestDescription"
          Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
          Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
          Public Const PROJECT_CODE As String = "ProjectCode"
          Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
          Public Const LOCATION_CODE As String = "LocationCode"
          Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
          Public Const PRICING_METHOD As String = "PricingMethod"
          Public Const TAX_CODE_CODE As String = "TaxCodeCode"
          Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
          Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
          Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
          Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
          Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"
          Public Const SALES_ORDER_NUMBER As String = "SalesOrderNumber"
          Public Const SALES_ORDER_REFERENCE As String = "SalesOrderReference"

        End Class

      End Class

      ''' <summary>
      ''' Names for the expanded sales invoice header view. It carries AGING_DATE like the credit
      ''' header, and LOCATION and SOURCE_ORDER_ID columns like the delivery header.
      ''' </summary>
      Public Class SALES_INVOICE_EXPANDED

        ''' <summary>
        ''' Bracketed, schema-qualified view name in the usual form.
        ''' </summary>
        Public Const VIEW_NAME As String = "[dr].[SalesInvoiceExpanded]"

        Public Class FIELDS

          Public Const SALES_INVOICE_ID As String = "SalesInvoiceId"
          Public Const SALES_INVOICE_NUMBER As String = "SalesInvoiceNumber"
          Public Const ORDER_CUSTOMER_ID As String = "OrderCustomerId"
          Public Const DELIVERY_CUSTOMER_ID As String = "DeliveryCustomerId"
          Public Const INVOICE_CUSTOMER_ID As String = "InvoiceCustomerId"
          Public Const REFERENCE As String = "Reference"
          Public Const TRANSACTION_DATE As String = "TransactionDate"
          ''' <summary>
          ''' AGING_DATE is a separate column from TRANSACTION_DATE above.
          ''' </summary>
          Public Const AGING_DATE As String = "AgingDate"
          Public Const USER_ID As String = "UserId"
          Public Const IS_POSTED As String = "IsPosted"
          Public Const TAX_INCLUSIVE As String = "TaxInclusive"
          Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
          Public Const TOTAL As String = "Total"
          Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
          Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
          Public Const PROJECT_ID As String = "ProjectId"
          Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
          Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
          Public Const NOTES As String = "Notes"
          Public Const BATCH_NO As String = "BatchNo"
          Public Const SEQUENCE_NO As String = "SequenceNo"
          Public Const AUDIT_NO As String = "AuditNo"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
          Public Const RECORD_STAMP As String = "RecordStamp"
          Public Const CURRENCY_ID As String = "CurrencyId"
          Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
          Public Const EXCHANGE_RATE As String = "ExchangeRate"
          Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
          Public Const FOREIGN_TOTAL As String = "ForeignTotal"
          Public Const CUSTOM_FIELDS As String = "CustomFields"
          ''' <summary>
          ''' CUSTOMER_ID is a fourth customer column beside the order, delivery and invoice
          ''' customer ids.
          ''' </summary>
          Public Const CUSTOMER_ID As String = "CustomerId"
          Public Const ORDER_CUSTOMER_CODE As String = "OrderCustomerCode"
          Public Const ORDER_CUSTOMER_NAME As String = "OrderCustomerName"
          Public Const DELIVERY_CUSTOMER_CODE As String = "DeliveryCustomerCode"
          Public Const DELIVERY_CUSTOMER_NAME As String = "DeliveryCustomerName"
          Public Const INVOICE_CUSTOMER_CODE As String = "InvoiceCustomerCode"
          Public Const INVOICE_CUSTOMER_NAME As String = "InvoiceCustomerName"
          Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
          Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
          Public Const PROJECT_CODE As String = "ProjectCode"
          Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
          Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
          Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
          Public Const CURRENCY_CODE As String = "CurrencyCode"
          Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
          Public Const LOCATION_CODE As String = "LocationCode"
          Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
          Public Const HAS_DOCUMENT As String = "HasDocument"
          ''' <summary>
          ''' Same value as the delivery header's SOURCE_ORDER_ID, so either class's constant names
          ''' the same column text.
          ''' </summary>
          Public Const SOURCE_ORDER_ID As String = "SourceOrderId"

        End Class

      End Class

      Partial Public Class SALES_INVOICE_LINE_EXPANDED

        ''' <summary>
        ''' Only this constant is declared in this Partial block of SALES_INVOICE_LINE_EXPANDED. As
        ''' with the other views, the value is already bracketed and schema-qualified, giving
        ''' "[dr].[SalesInvoiceLineExpanded]" when used as is.
        ''' </summary>
        Public Const VIEW_NAME As String = "[dr].[SalesInvoiceLineExpanded]"

      End Class

    End Class

  End Class

End Namespace
