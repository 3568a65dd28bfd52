' Gathers the names of stored routines in the cr schema, and the names of the parameters each
' accepts, as string constants under CR.STORED_PROCS, so data-access code can build routine calls
' from named members instead of literal strings. Each routine gets its own nested class holding
' ROUTINE_NAME, and every routine class here except UPDATE_PURCHASE_ORDER_LINE_QUANTITIES also
' nests a PARAMETERS class of "@"-prefixed names. There are no methods and no mutable state; the
' only coupling is that each string must match the database definition exactly, or the call fails
' when it reaches the database. Because these are Const members, .NET compiles their values into
' every assembly that references them, so changing a value means rebuilding those callers as well.
' CR and STORED_PROCS are declared Partial, so these nested classes join whatever other Partial
' declarations of the same classes add.
Namespace Core.Data.Constants
Partial Public Class CR

    Partial Public Class STORED_PROCS

        Public Class MERGE_PURCHASE_RETURN_LINE
            ''' <summary>
            ''' Schema-qualified, bracket-quoted routine name; it is passed as written, so it must
            ''' match the routine's name in the cr schema.
            ''' </summary>
            Public Const ROUTINE_NAME = "[cr].[mergePurchaseReturnLine]"

            ''' <summary>
            ''' Lists the parameter names for this routine only; sibling classes reuse member names
            ''' such as DESCRIPTION or NOTES, but their sets differ (QUANTITY_RETURN here, QUANTITY
            ''' in the template line routine), so names should come from the class of the routine
            ''' actually being called.
            ''' </summary>
            Public Class PARAMETERS
                ''' <summary>
                ''' Every value keeps the leading "@" that T-SQL parameter names carry, so it can be
                ''' used directly as a parameter name without adding a prefix.
                ''' </summary>
                Public Const PURCHASE_RETURN_LINE_ID = "@PurchaseReturnLineId"
                Public Const PURCHASE_RETURN_ID = "@PurchaseReturnId"
                Public Const PURCHASE_LINE_TYPE_ID = "@PurchaseLineTypeId"
                Public Const ACCOUNT_ID = "@AccountId"
                Public Const PRODUCT_ID = "@ProductId"
                Public Const JOB_ID = "@JobId"
                Public Const SERVICE_REQUEST_ID = "@ServiceRequestId"
                Public Const STRUCTURED_PRODUCT_ID = "@StructuredProductId"
                Public Const LINE_NO = "@LineNo"

                ''' <summary>
                ''' Six source names describe the document and line a return comes from: a document
                ''' id, type and number, a line id, and an order id with its order line id.
                ''' </summary>
                Public Const SOURCE_DOCUMENT_ID = "@SourceDocumentId"
                Public Const SOURCE_DOCUMENT_TYPE = "@SourceDocumentType"
                Public Const SOURCE_DOCUMENT_NUMBER = "@SourceDocumentNumber"
                Public Const SOURCE_LINE_ID = "@SourceLineId"
                Public Const SOURCE_ORDER_ID = "@SourceOrderId"
                Public Const SOURCE_ORDER_LINE_ID = "@SourceOrderLineId"
                Public Const DESCRIPTION = "@Description"
                Public Const ANALYSIS_CODE_ID = "@AnalysisCodeId"
                Public Const PROJECT_ID = "@ProjectId"
                Public Const LOCATION_ID = "@LocationId"
                Public Const PRICING_METHOD_ID = "@PricingMethodId"
                Public Const UNIT_OF_MEASURE_ID = "@UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR = "@UnitOfMeasureFactor"
                ''' <summary>
                ''' Three separate quantity names are carried per return line: returned, backordered
                ''' and credited.
                ''' </summary>
                Public Const QUANTITY_RETURN = "@QuantityReturn"
                Public Const QUANTITY_BACKORDER = "@QuantityBackorder"
                Public Const QUANTITY_CREDITED = "@QuantityCredited"
                ''' <summary>
                ''' From here to TOTAL, each money amount has a FOREIGN_ counterpart further down;
                ''' DISCOUNT_PERCENTAGE and TAX_CODE_ID have none.
                ''' </summary>
                Public Const STOCK_VALUE = "@StockValue"
                Public Const UNIT_COST = "@UnitCost"
                Public Const UNIT_COST_INCL = "@UnitCostIncl"
                Public Const COST = "@Cost"
                Public Const COST_INCL = "@CostIncl"
                Public Const DISCOUNT_PERCENTAGE = "@DiscountPercentage"
                Public Const DISCOUNT = "@Discount"
                Public Const TAX_CODE_ID = "@TaxCodeId"
                Public Const TAX = "@Tax"
                Public Const TOTAL = "@Total"
                Public Const NOTES = "@Notes"


                ''' <summary>
                ''' The eight FOREIGN_ names pair one to one with STOCK_VALUE, UNIT_COST,
                ''' UNIT_COST_INCL, COST, COST_INCL, DISCOUNT, TAX and TOTAL above, so a value added
                ''' to one side usually needs its partner considered too.
                ''' </summary>
                Public Const FOREIGN_UNIT_COST = "@ForeignUnitCost"
                Public Const FOREIGN_UNIT_COST_INCL = "@ForeignUnitCostIncl"
                Public Const FOREIGN_COST = "@ForeignCost"
                Public Const FOREIGN_COST_INCL = "@ForeignCostIncl"
                Public Const FOREIGN_STOCK_VALUE = "@ForeignStockValue"
                Public Const FOREIGN_DISCOUNT = "@ForeignDiscount"
                Public Const FOREIGN_TAX = "@ForeignTax"
                Public Const FOREIGN_TOTAL = "@ForeignTotal"
                ''' <summary>
                ''' Cost centre, stage, cost category, charge and fixed asset names complete the
                ''' line's costing fields after the currency pairs.
                ''' </summary>
                Public Const COST_CENTRE_ID = "@CostCentreId"
                Public Const STAGE_ID = "@StageId"
                Public Const COST_CATEGORY_ID = "@CostCategoryId"
                Public Const CHARGE = "@Charge"
                Public Const FIXED_ASSET_ID = "@FixedAssetId"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Header-level merge for a purchase template; it carries LAST_MODIFIED_BY and
        ''' LAST_MODIFIED_ON, which the template line routine below does not.
        ''' </summary>
        Public Class MERGE_PURCHASE_TEMPLATE
            Public Const ROUTINE_NAME = "[cr].[mergePurchaseTemplate]"

            Public Class PARAMETERS
                Public Const PURCHASE_TEMPLATE_ID = "@PurchaseTemplateId"
                Public Const PURCHASE_TEMPLATE_NUMBER = "@PurchaseTemplateNumber"
                Public Const SUPPLIER_ID = "@SupplierId"
                Public Const IS_ACTIVE = "@IsActive"
                Public Const REFERENCE = "@Reference"
                Public Const DESCRIPTION = "@Description"
                Public Const ANALYSIS_CODE_ID = "@AnalysisCodeId"
                Public Const PROJECT_ID = "@ProjectId"
                Public Const NOTES = "@Notes"

                ''' <summary>
                ''' CURRENCY_ID sits on the template header, while template lines carry only
                ''' FOREIGN_ amounts and no currency of their own.
                ''' </summary>
                Public Const CURRENCY_ID = "@CurrencyId"
                Public Const DISCOUNT_PERCENTAGE = "@DiscountPercentage"
                Public Const IS_FIXED_PRICE = "@IsFixedPrice"
                Public Const FOREIGN_TOTAL = "@ForeignTotal"
                Public Const DELIVERY_INSTRUCTIONS = "@DeliveryInstructions"
                Public Const LAST_MODIFIED_BY = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON = "@LastModifiedOn"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Template lines take one QUANTITY and only FOREIGN_ amounts, with no home-currency cost,
        ''' stock value or total names, unlike MERGE_PURCHASE_RETURN_LINE.
        ''' </summary>
        Public Class MERGE_PURCHASE_TEMPLATE_LINE
            Public Const ROUTINE_NAME = "[cr].[mergePurchaseTemplateLine]"

            Public Class PARAMETERS
                Public Const PURCHASE_TEMPLATE_LINE_ID = "@PurchaseTemplateLineId"
                Public Const PURCHASE_TEMPLATE_ID = "@PurchaseTemplateId"
                Public Const PURCHASE_LINE_TYPE_ID = "@PurchaseLineTypeId"
                Public Const ACCOUNT_ID = "@AccountId"
                Public Const PRODUCT_ID = "@ProductId"
                Public Const JOB_ID = "@JobId"
                Public Const STRUCTURED_PRODUCT_ID = "@StructuredProductId"

                Public Const LINE_NO = "@LineNo"
                Public Const DESCRIPTION = "@Description"
                Public Const ANALYSIS_CODE_ID = "@AnalysisCodeId"
                Public Const PROJECT_ID = "@ProjectId"
                Public Const LOCATION_ID = "@LocationId"
                Public Const UNIT_OF_MEASURE_ID = "@UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR = "@UnitOfMeasureFactor"
                ''' <summary>
                ''' A single quantity name, in contrast to the returned, backordered and credited
                ''' quantities of the return line routine.
                ''' </summary>
                Public Const QUANTITY = "@Quantity"
                Public Const DISCOUNT_PERCENTAGE = "@DiscountPercentage"
                Public Const TAX_CODE_ID = "@TaxCodeId"

                Public Const NOTES = "@Notes"

                ''' <summary>
                ''' Seven FOREIGN_ names; there is no FOREIGN_STOCK_VALUE here, unlike the return
                ''' line set.
                ''' </summary>
                Public Const FOREIGN_UNIT_COST = "@ForeignUnitCost"
                Public Const FOREIGN_UNIT_COST_INCL = "@ForeignUnitCostIncl"
                Public Const FOREIGN_COST = "@ForeignCost"
                Public Const FOREIGN_COST_INCL = "@ForeignCostIncl"
                Public Const FOREIGN_DISCOUNT = "@ForeignDiscount"
                Public Const FOREIGN_TAX = "@ForeignTax"
                Public Const FOREIGN_TOTAL = "@ForeignTotal"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        Public Class MERGE_SPECIAL_PRICE
            Public Const ROUTINE_NAME = "[cr].[mergeSpecialPrice]"

            Public Class PARAMETERS
                Public Const SPECIAL_PRICE_ID = "@SpecialPriceId"
                Public Const TITLE = "@Title"
                Public Const DESCRIPTION = "@Description"
                Public Const IS_ACTIVE = "@IsActive"
                Public Const SPECIAL_PRICE_TYPE_ID = "@SpecialPriceTypeId"
                Public Const START_DATE = "@StartDate"
                Public Const END_DATE = "@EndDate"
                Public Const LAST_MODIFIED_BY = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON = "@LastModifiedOn"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Detail merge for a special price; it takes audit names but no APPLICATION_KEY.
        ''' </summary>
        Public Class MERGE_SPECIAL_PRICE_DETAIL
            Public Const ROUTINE_NAME = "[cr].[mergeSpecialPriceDetail]"

            Public Class PARAMETERS
                Public Const SPECIAL_PRICE_DETAIL_ID = "@SpecialPriceDetailId"
                Public Const SPECIAL_PRICE_ID = "@SpecialPriceId"
                ''' <summary>
                ''' SUPPLIER_TYPE sits beside both SUPPLIER_ID and SUPPLIER_GROUP_ID, as
                ''' PRODUCT_TYPE does beside PRODUCT_ID and PRODUCT_GROUP_ID; these constants fix
                ''' only the names, and how the routine uses each id is set by the routine.
                ''' </summary>
                Public Const SUPPLIER_TYPE = "@SupplierType"
                Public Const SUPPLIER_ID = "@SupplierId"
                Public Const SUPPLIER_GROUP_ID = "@SupplierGroupId"
                Public Const PRODUCT_TYPE = "@ProductType"
                Public Const PRODUCT_ID = "@ProductId"
                Public Const PRODUCT_GROUP_ID = "@ProductGroupId"
                Public Const QUANTITY = "@Quantity"
                ''' <summary>
                ''' VALUE and CURRENCY_ID are separate names, so a value is sent alongside the
                ''' currency it is expressed in.
                ''' </summary>
                Public Const VALUE = "@Value"
                Public Const CURRENCY_ID = "@CurrencyId"
                ''' <summary>
                ''' STRUCTURED_PRODUCT_ID, STRUCTURE_ID and PRODUCT_STRUCTURE_ID are three distinct
                ''' strings, and each must be bound to its own value.
                ''' </summary>
                Public Const STRUCTURED_PRODUCT_ID = "@StructuredProductId"
                Public Const STRUCTURE_ID = "@StructureId"
                Public Const PRODUCT_STRUCTURE_ID = "@ProductStructureId"
                Public Const LAST_MODIFIED_BY = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON = "@LastModifiedOn"
            End Class

        End Class

        ''' <summary>
        ''' Supplier master merge, covering identity, grouping, credit, tax, withholding, terms,
        ''' contact and ordering names.
        ''' </summary>
        Public Class MERGE_SUPPLIER
            Public Const ROUTINE_NAME = "[cr].[mergeSupplier]"

            Public Class PARAMETERS
                Public Const SUPPLIER_ID = "@SupplierId"
                Public Const CODE = "@Code"
                Public Const NAME = "@Name"
                Public Const TRADING_NAME = "@TradingName"
                Public Const HEAD_OFFICE_ID = "@HeadOfficeId"
                Public Const SORT_CODE_ID = "@SortCodeId"
                Public Const IS_ACTIVE = "@IsActive"
                Public Const GROUP_ID = "@GroupId"
                Public Const CREDIT_LIMIT = "@CreditLimit"
                Public Const TAX_NUMBER = "@TaxNumber"
                Public Const ACCOUNTING_METHOD = "@AccountingMethod"
                Public Const WITHHOLDING_METHOD = "@WithholdingMethod"
                Public Const WITHHOLDING_RATE = "@WithholdingRate"
                Public Const WITHHOLDING_MINIMUM_THRESHOLD = "@WithholdingMinimumThreshold"
                Public Const WITHHOLDING_MAXIMUM_THRESHOLD = "@WithholdingMaximumThreshold"
                ''' <summary>
                ''' The VOLUNTARY_ names mirror the withholding group: VOLUNTARY_USED stands where
                ''' WITHHOLDING_METHOD does, followed by a rate and minimum and maximum thresholds.
                ''' </summary>
                Public Const VOLUNTARY_USED = "@VoluntaryUsed"
                Public Const VOLUNTARY_RATE = "@VoluntaryRate"
                Public Const VOLUNTARY_MINIMUM_THRESHOLD = "@VoluntaryMinimumThreshold"
                Public Const VOLUNTARY_MAXIMUM_THRESHOLD = "@VoluntaryMaximumThreshold"
                Public Const TRADING_TERM_ID = "@TradingTermId"
                Public Const PROMPT_PAYMENT_DISCOUNT = "@PromptPaymentDiscount"
                Public Const PROMPT_PAYMENT_TEXT = "@PromptPaymentText"
                Public Const REMARKS = "@Remarks"
                Public Const OUTLOOK_FOLDER = "@OutlookFolder"
                Public Const DOCUMENT_FOLDER = "@DocumentFolder"
                Public Const WEBSITE = "@Website"
                Public Const TELEPHONE1 = "@Telephone1"
                Public Const TELEPHONE2 = "@Telephone2"
                Public Const FAX = "@Fax"
                Public Const ANALYSIS_CODE_ID = "@AnalysisCodeId"
                Public Const PURCHASE_LOCATION_ID = "@PurchaseLocationId"
                Public Const EMAIL = "@Email"
                Public Const TAX_STATUS_ID = "@TaxStatusId"
                Public Const TAX_CODE_ID = "@TaxCodeId"
                Public Const REFERENCE_NUMBER_REQUIRED = "@ReferenceNumberRequired"
                Public Const DELIVERY_INSTRUCTIONS = "@DeliveryInstructions"
                Public Const BLOCK_INVOICE_PAYMENTS = "@BlockInvoicePayments"
                Public Const MINIMUM_ORDER = "@MinimumOrder"
                Public Const MINIMUM_FREE_FRIEGHT_ORDER = "@MinimumFreeFreightOrder"
                Public Const LAST_MODIFIED_BY = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON = "@LastModifiedOn"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Per-supplier delivery method entry with an account number and a priority; no
        ''' APPLICATION_KEY is named.
        ''' </summary>
        Public Class MERGE_SUPPLIER_DELIVERY_METHOD
            Public Const ROUTINE_NAME = "[cr].[mergeSupplierDeliveryMethod]"

            Public Class PARAMETERS
                Public Const SUPPLIER_DELIVERY_METHOD_ID = "@SupplierDeliveryMethodId"
                Public Const SUPPLIER_ID = "@SupplierId"
                Public Const ACCOUNT_NUMBER = "@AccountNumber"
                Public Const DELIVERY_METHOD_ID = "@DeliveryMethodId"
                Public Const PRIORITY = "@Priority"
            End Class

        End Class

        ''' <summary>
        ''' Takes only a head office id, a supplier id and the application key.
        ''' </summary>
        Public Class MERGE_HEAD_OFFICE
            Public Const ROUTINE_NAME = "[cr].[mergeHeadOffice]"

            Public Class PARAMETERS
                Public Const HEAD_OFFICE_ID = "@HeadOfficeId"
                Public Const SUPPLIER_ID = "@SupplierId"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Supplier group merge with a currency and five account ids: creditors, discounts,
        ''' withholding, tax on invoice and voluntary.
        ''' </summary>
        Public Class MERGE_SUPPLIER_GROUP
            Public Const ROUTINE_NAME = "[cr].[mergeSupplierGroup]"

            Public Class PARAMETERS
                Public Const SUPPLIER_GROUP_ID = "@SupplierGroupId"
                Public Const CODE = "@Code"
                Public Const DESCRIPTION = "@Description"
                Public Const CURRENCY_ID = "@CurrencyId"
                ''' <summary>
                ''' The five account names line up with supplier-level settings: withholding and
                ''' voluntary here match the WITHHOLDING_ and VOLUNTARY_ groups on MERGE_SUPPLIER.
                ''' </summary>
                Public Const CREDITORS_ACCOUNT_ID = "@CreditorsAccountId"
                Public Const DISCOUNTS_ACCOUNT_ID = "@DiscountsAccountId"
                Public Const WITHHOLDING_ACCOUNT_ID = "@WithholdingAccountId"
                Public Const TAX_ON_INVOICE_ACCOUNT_ID = "@TaxOnInvoiceAccountId"
                Public Const VOLUNTARY_ACCOUNT_ID = "@VoluntaryAccountId"
                Public Const IS_ACTIVE = "@IsActive"
                Public Const LAST_MODIFIED_BY = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON = "@LastModifiedOn"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Supplier journal header merge; the three COPY_PREVIOUS_LINES_ names and
        ''' INCREMENT_REFERENCE sit beside the user, posted state and description.
        ''' </summary>
        Public Class MERGE_SUPPLIER_JOURNAL
            Public Const ROUTINE_NAME = "[cr].[mergeSupplierJournal]"

            Public Class PARAMETERS
                Public Const SUPPLIER_JOURNAL_ID = "@SupplierJournalId"
                Public Const SUPPLIER_JOURNAL_NUMBER = "@SupplierJournalNumber"
                Public Const COPY_PREVIOUS_LINES_DESCRIPTION = "@CopyPreviousLinesDescription"
                Public Const COPY_PREVIOUS_LINES_REFERENCE = "@CopyPreviousLinesReference"
                Public Const COPY_PREVIOUS_LINES_DATE = "@CopyPreviousLinesDate"
                Public Const INCREMENT_REFERENCE = "@IncrementReference"
                Public Const USER_ID = "@UserId"
                Public Const IS_POSTED = "@IsPosted"
                Public Const DESCRIPTION = "@Description"
                Public Const BATCH_NO = "@BatchNo"
                Public Const SEQUENCE_NO = "@SequenceNo"
                Public Const LAST_MODIFIED_BY = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON = "@LastModifiedOn"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Journal line merge with DEBIT and CREDIT, their FOREIGN_ counterparts, and the currency
        ''' and exchange rate that relate the two.
        ''' </summary>
        Public Class MERGE_SUPPLIER_JOURNAL_LINE
            Public Const ROUTINE_NAME = "[cr].[mergeSupplierJournalLine]"

            Public Class PARAMETERS
                Public Const SUPPLIER_JOURNAL_LINE_ID = "@SupplierJournalLineId"
                Public Const SUPPLIER_JOURNAL_ID = "@SupplierJournalId"
                Public Const TRANSACTION_DATE = "@TransactionDate"
                Public Const SUPPLIER_ID = "@SupplierId"
                Public Const ACCOUNT_ID = "@AccountId"
                Public Const LINE_NO = "@LineNo"
                Public Const REFERENCE = "@Reference"
                Public Const DESCRIPTION = "@Description"
                Public Const DEBIT = "@Debit"
                Public Const CREDIT = "@Credit"
                Public Const FOREIGN_DEBIT = "@ForeignDebit"
                Public Const FOREIGN_CREDIT = "@ForeignCredit"
                Public Const CURRENCY_ID = "@CurrencyId"
                ''' <summary>
                ''' EXCHANGE_RATE_IS_FIXED is sent as its own parameter beside EXCHANGE_RATE, not
                ''' folded into it.
                ''' </summary>
                Public Const EXCHANGE_RATE_IS_FIXED = "@ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE = "@ExchangeRate"
                Public Const ANALYSIS_CODE_ID = "@AnalysisCodeId"
                Public Const PROJECT_ID = "@ProjectId"
                Public Const NOTES = "@Notes"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Offset merge linking a journal line, by SUPPLIER_JOURNAL_LINE_ID, to a TRANSACTION_ID
        ''' with an AMOUNT.
        ''' </summary>
        Public Class MERGE_SUPPLIER_JOURNAL_LINE_OFFSET
            Public Const ROUTINE_NAME = "[cr].[mergeSupplierJournalLineOffset]"

            Public Class PARAMETERS
                Public Const SUPPLIER_JOURNAL_LINE_OFFSET_ID = "@SupplierJournalLineOffsetId"
                Public Const SUPPLIER_JOURNAL_LINE_ID = "@SupplierJournalLineId"
                Public Const AMOUNT = "@Amount"
                Public Const TRANSACTION_ID = "@TransactionId"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        Public Class MERGE_TRANSACTION_DOCUMENT_OPTION
            Public Const ROUTINE_NAME = "[cr].[mergeTransactionDocumentOption]"

            Public Class PARAMETERS
                Public Const SUPPLIER_DOCUMENT_OPTION_ID = "@SupplierDocumentOptionId"
                Public Const SUPPLIER_ID = "@SupplierId"
                Public Const TRANSACTION_TYPE_ID = "@TransactionTypeId"
                Public Const OUTPUT_METHOD_ID = "@OutputMethodId"
                Public Const REPORT_DATA = "@ReportData"
            End Class

        End Class

        ''' <summary>
        ''' Takes only the purchase order id and the application key.
        ''' </summary>
        Public Class UPDATE_PURCHASE_ORDER_STATUS
            Public Const ROUTINE_NAME = "[cr].[updatePurchaseOrderStatus]"

            Public Class PARAMETERS
                Public Const PURCHASE_ORDER_ID = "@PurchaseOrderId"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Quick-search routines all take SEARCH_CRITERIA; the purchase credit, delivery, invoice
        ''' and return searches and the supplier journal search also take BATCH_NO.
        ''' </summary>
        Public Class QUICK_SEARCH_PURCHASE_CREDIT
            Public Const ROUTINE_NAME = "[cr].[quickSearchPurchaseCredit]"

            Public Class PARAMETERS
                Public Const SEARCH_CRITERIA = "@SearchCriteria"
                Public Const BATCH_NO = "@BatchNo"
            End Class

        End Class

        Public Class QUICK_SEARCH_PURCHASE_DELIVERY
            Public Const ROUTINE_NAME = "[cr].[quickSearchPurchaseDelivery]"

            Public Class PARAMETERS
                Public Const SEARCH_CRITERIA = "@SearchCriteria"
                Public Const BATCH_NO = "@BatchNo"
            End Class

        End Class

        Public Class QUICK_SEARCH_PURCHASE_INVOICE
            Public Const ROUTINE_NAME = "[cr].[quickSearchPurchaseInvoice]"

            Public Class PARAMETERS
                Public Const SEARCH_CRITERIA = "@SearchCriteria"
                Public Const BATCH_NO = "@BatchNo"
            End Class

        End Class

        ''' <summary>
        ''' Takes SEARCH_CRITERIA only, with no BATCH_NO, unlike the other purchase document
        ''' searches.
        ''' </summary>
        Public Class QUICK_SEARCH_PURCHASE_ORDER
            Public Const ROUTINE_NAME = "[cr].[quickSearchPurchaseOrder]"

            Public Class PARAMETERS
                Public Const SEARCH_CRITERIA = "@SearchCriteria"
            End Class

        End Class

        Public Class QUICK_SEARCH_PURCHASE_RETURN
            Public Const ROUTINE_NAME = "[cr].[quickSearchPurchaseReturn]"

            Public Class PARAMETERS
                Public Const SEARCH_CRITERIA = "@SearchCriteria"
                Public Const BATCH_NO = "@BatchNo"
            End Class

        End Class

        ''' <summary>
        ''' Takes SEARCH_CRITERIA only, like the purchase order search.
        ''' </summary>
        Public Class QUICK_SEARCH_SUPPLIER
            Public Const ROUTINE_NAME = "[cr].[quickSearchSupplier]"

            Public Class PARAMETERS
                Public Const SEARCH_CRITERIA = "@SearchCriteria"
            End Class

        End Class

        Public Class QUICK_SEARCH_SUPPLIER_JOURNAL
            Public Const ROUTINE_NAME = "[cr].[quickSearchSupplierJournal]"

            Public Class PARAMETERS
                Public Const SEARCH_CRITERIA = "@SearchCriteria"
                Public Const BATCH_NO = "@BatchNo"
            End Class

        End Class

        ''' <summary>
        ''' Takes seven id names and no APPLICATION_KEY; several cover the same supplier attributes
        ''' as MERGE_SUPPLIER but with different strings.
        ''' </summary>
        Public Class SUPPLIER_MASS_UPDATE_WIZARD
            Public Const ROUTINE_NAME = "[cr].[SupplierMassUpdateWizard]"

            Public Class PARAMETERS
                Public Const GROUP_ID = "@GroupId"
                Public Const SORT_CODE_ID = "@SortCodeId"
                Public Const ACCOUNTING_METHOD_ID = "@AccountingMethodId"
                Public Const TRADING_TERM_ID = "@TradingTermId"
                Public Const WITHHOLDING_METHOD_ID = "@WithholdingMethodId"
                Public Const ANALYSIS_CODE_ID = "@AnalysisCodeId"
                Public Const TAX_STATUS_ID = "@TaxStatusId"
            End Class

        End Class

        ''' <summary>
        ''' Takes PRODUCT_VALUES, CURRENCY_DECIMALS, a location id and the application key.
        ''' </summary>
        Public Class UPDATE_OUTSTANDING_DELIVERY_STANDARD_COST
            Public Const ROUTINE_NAME = "[cr].[updateOutstandingDeliveryStandardCost]"

            Public Class PARAMETERS
                ''' <summary>
                ''' The constant fixes only the parameter name; the type and shape of the value
                ''' bound to it are set by the routine.
                ''' </summary>
                Public Const PRODUCT_VALUES = "@ProductValues"
                Public Const CURRENCY_DECIMALS = "@CurrencyDecimals"
                Public Const LOCATION_ID = "@LocationId"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Credit line update with a returned quantity and a home and foreign stock value pair.
        ''' </summary>
        Public Class UPDATE_PURCHASE_CREDIT_LINE
            Public Const ROUTINE_NAME = "[cr].[updatePurchaseCreditLine]"

            Public Class PARAMETERS
                Public Const PURCHASE_CREDIT_LINE_ID = "@PurchaseCreditLineId"
                Public Const QUANTITY_RETURNED = "@QuantityReturned"
                Public Const STOCK_VALUE = "@StockValue"
                Public Const FOREIGN_STOCK_VALUE = "@ForeignStockValue"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Five routines take the identical LINE_ID, QUANTITY and APPLICATION_KEY strings: this
        ''' one, the delivery invoiced and returned ones, and the invoice delivered and returned
        ''' ones. Only ROUTINE_NAME tells them apart, so using the wrong class calls the wrong
        ''' routine with no compile-time error.
        ''' </summary>
        Public Class UPDATE_PURCHASE_CREDIT_RETURNED_QUANTITY
            Public Const ROUTINE_NAME = "[cr].[updatePurchaseCreditReturnedQuantity]"

            Public Class PARAMETERS
                Public Const LINE_ID = "@LineId"
                Public Const QUANTITY = "@Quantity"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        Public Class UPDATE_PURCHASE_DELIVERY_INVOICED_QUANTITY
            Public Const ROUTINE_NAME = "[cr].[updatePurchaseDeliveryInvoicedQuantity]"

            Public Class PARAMETERS
                Public Const LINE_ID = "@LineId"
                Public Const QUANTITY = "@Quantity"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Delivery line update with an invoiced quantity, an invoice adjustment quantity, and a
        ''' home and foreign stock value pair.
        ''' </summary>
        Public Class UPDATE_PURCHASE_DELIVERY_LINE
            Public Const ROUTINE_NAME = "[cr].[updatePurchaseDeliveryLine]"

            Public Class PARAMETERS
                Public Const PURCHASE_DELIVERY_LINE_ID = "@PurchaseDeliveryLineId"
                Public Const QUANTITY_INVOICED = "@QuantityInvoiced"
                Public Const QUANTITY_INVOICE_ADJUSTMENT = "@QuantityInvoiceAdjustment"
                Public Const STOCK_VALUE = "@StockValue"
                Public Const FOREIGN_STOCK_VALUE = "@ForeignStockValue"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        Public Class UPDATE_PURCHASE_DELIVERY_RETURNED_QUANTITY
            Public Const ROUTINE_NAME = "[cr].[updatePurchaseDeliveryReturnedQuantity]"

            Public Class PARAMETERS
                Public Const LINE_ID = "@LineId"
                Public Const QUANTITY = "@Quantity"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Sets an invoice's payment block with audit names and the application key.
        ''' </summary>
        Public Class UPDATE_PURCHASE_INVOICE_BLOCKED_STATUS
            Public Const ROUTINE_NAME = "[cr].[updatePurchaseInvoiceBlockedStatus]"

            Public Class PARAMETERS
                Public Const PURCHASE_INVOICE_ID = "@PurchaseInvoiceId"
                Public Const BLOCK_INVOICE_PAYMENT = "@BlockInvoicePayment"
                Public Const LAST_MODIFIED_BY = "@LastModifiedBy"
                Public Const LATS_MODIFIED_ON = "@LastModifiedOn"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        Public Class UPDATE_PURCHASE_INVOICE_DELIVERED_QUANTITY
            Public Const ROUTINE_NAME = "[cr].[updatePurchaseInvoiceDeliveredQuantity]"

            Public Class PARAMETERS
                Public Const LINE_ID = "@LineId"
                Public Const QUANTITY = "@Quantity"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Invoice line update with a delivered quantity and a home and foreign stock value pair.
        ''' </summary>
        Public Class UPDATE_PURCHASE_INVOICE_LINE
            Public Const ROUTINE_NAME = "[cr].[updatePurchaseInvoiceLine]"

            Public Class PARAMETERS
                Public Const PURCHASE_INVOICE_LINE_ID = "@PurchaseInvoiceLineId"
                Public Const QUANTITY_DELIVERED = "@QuantityDelivered"
                Public Const STOCK_VALUE = "@StockValue"
                Public Const FOREIGN_STOCK_VALUE = "@ForeignStockValue"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Sets returned and credited quantities together on one invoice line in a single call.
        ''' </summary>
        Public Class UPDATE_PURCHASE_INVOICE_LINE_QUANTITIES
            Public Const ROUTINE_NAME = "[cr].[updatePurchaseInvoiceLineQuantities]"

            Public Class PARAMETERS
                Public Const PURCHASE_INVOICE_LINE_ID = "@PurchaseInvoiceLineId"
                Public Const QUANTITY_RETURNED = "@QuantityReturned"
                Public Const QUANTITY_CREDITED = "@QuantityCredited"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        Public Class UPDATE_PURCHASE_INVOICE_RETURNED_QUANTITY
            Public Const ROUTINE_NAME = "[cr].[updatePurchaseInvoiceReturnedQuantity]"

            Public Class PARAMETERS
                Public Const LINE_ID = "@LineId"
                Public Const QUANTITY = "@Quantity"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' Accrual balance update for one purchase order line, sending an AMOUNT alongside an
        ''' INCREASE_VALUE name.
        ''' </summary>
        Public Class UPDATE_PURCHASE_ORDER_ACCRUAL_BALANCE
            Public Const ROUTINE_NAME = "[cr].[updatePurchaseOrderAccrualBalance]"

            Public Class PARAMETERS
                Public Const PURCHASE_ORDER_LINE_ID = "@PurchaseOrderLineId"
                Public Const AMOUNT = "@Amount"
                Public Const INCREASE_VALUE = "@IncreaseValue"
                Public Const APPLICATION_KEY = "@ApplicationKey"
            End Class

        End Class

        Partial Public Class UPDATE_PURCHASE_ORDER_LINE_QUANTITIES
            ''' <summary>
            ''' The class is declared Partial, so members from other Partial declarations of it
            ''' share one qualified name with this ROUTINE_NAME.
            ''' </summary>
            Public Const ROUTINE_NAME = "[cr].[updatePurchaseOrderLineQuantities]"

        End Class


    End Class

End Class
End Namespace
