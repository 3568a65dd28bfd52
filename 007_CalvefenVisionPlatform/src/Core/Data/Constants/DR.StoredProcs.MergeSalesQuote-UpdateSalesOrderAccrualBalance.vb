' Holds the names of stored-procedure routines in the dr schema, and the names of their
' parameters, as compile-time string constants grouped under DR.STORED_PROCS. Each routine class
' has a ROUTINE_NAME written as a bracketed, schema-qualified T-SQL identifier. It also has a
' nested PARAMETERS class whose constants are parameter names with the @ prefix that T-SQL
' parameters carry. There is no method, field or runtime state: code reads a value by its type
' path, so DR.STORED_PROCS.MERGE_TERRITORY.PARAMETERS.CODE yields "@Code". VB copies Const values
' into the code that reads them, so a changed value reaches another assembly only after that
' assembly is rebuilt.
Namespace Core.Data.Constants
Partial Public Class DR

    Partial Public Class STORED_PROCS

        Partial Public Class MERGE_SALES_QUOTE

            ''' <summary>
            ''' Parameter names for the sales quote merge. Renaming a constant changes only source
            ''' code, while editing its string changes the parameter name it denotes. Only the
            ''' string text, never the VB identifier, has to agree with the routine's declared
            ''' parameter.
            ''' </summary>
            Public Class PARAMETERS

                Public Const SALES_QUOTE_ID As String = "@SalesQuoteId"
                Public Const SALES_QUOTE_NUMBER As String = "@SalesQuoteNumber"
                Public Const CUSTOMER_ID As String = "@CustomerId"
                Public Const SALES_QUOTE_STATUS_ID As String = "@SalesQuoteStatusId"
                Public Const REFERENCE As String = "@Reference"
                ''' <summary>
                ''' TRANSACTION_DATE and DELIVERY_DATE are both plain strings like every other
                ''' constant here. The type of value bound to each name is decided wherever the
                ''' parameter is built, not by this declaration.
                ''' </summary>
                Public Const TRANSACTION_DATE As String = "@TransactionDate"
                Public Const DELIVERY_DATE As String = "@DeliveryDate"
                Public Const USER_ID As String = "@UserId"
                Public Const IS_POSTED As String = "@IsPosted"
                Public Const TAX_INCLUSIVE As String = "@TaxInclusive"
                Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
                Public Const TOTAL As String = "@Total"
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                Public Const PROJECT_ID As String = "@ProjectId"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const DELIVERY_ADDRESS_ID As String = "@DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions"
                Public Const NOTES As String = "@Notes"
                Public Const CURRENCY_ID As String = "@CurrencyId"
                ''' <summary>
                ''' EXCHANGE_RATE_IS_FIXED and EXCHANGE_RATE sit next to CURRENCY_ID. The quote,
                ''' return and template headers all list CURRENCY_ID, but only the quote and return
                ''' headers also list the two exchange-rate parameters.
                ''' </summary>
                Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "@ExchangeRate"
                ''' <summary>
                ''' LAST_MODIFIED_BY, LAST_MODIFIED_ON and APPLICATION_KEY close many of the merge
                ''' lists in this file with identical values. Each list declares its own copy, so
                ''' changing the text in one class does not carry over to the others.
                ''' </summary>
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        ''' <summary>
        ''' Merge routine for a single quote line. Its parameter list carries the line's own id and
        ''' the quote id, along with product, job, assembly, service and structured-product ids,
        ''' plus source-document references.
        ''' </summary>
        Public Class MERGE_SALES_QUOTE_LINE

            ''' <summary>
            ''' Every ROUTINE_NAME in this file takes the form [dr].[routineName]. The square
            ''' brackets are T-SQL quoted identifiers, and the dr schema part is the same for all of
            ''' them.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesQuoteLine]"

            Public Class PARAMETERS

                Public Const SALES_QUOTE_LINE_ID As String = "@SalesQuoteLineId"
                Public Const SALES_QUOTE_ID As String = "@SalesQuoteId"
                Public Const SALES_LINE_TYPE_ID As String = "@SalesLineTypeId"
                Public Const ACCOUNT_ID As String = "@AccountId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const ASSEMBLY_ID As String = "@AssemblyId"
                Public Const JOB_ID As String = "@JobId"
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
                Public Const LINE_NO As String = "@LineNo"
                ''' <summary>
                ''' The four SOURCE_ constants name a source document by id, type and number, plus a
                ''' source line id. The return line list adds SOURCE_ORDER_ID and
                ''' SOURCE_ORDER_LINE_ID to this set.
                ''' </summary>
                Public Const SOURCE_DOCUMENT_ID As String = "@SourceDocumentId"
                Public Const SOURCE_DOCUMENT_TYPE As String = "@SourceDocumentType"
                Public Const SOURCE_DOCUMENT_NUMBER As String = "@SourceDocumentNumber"
                Public Const SOURCE_LINE_ID As String = "@SourceLineId"
                Public Const DESCRIPTION As String = "@Description"
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                Public Const PROJECT_ID As String = "@ProjectId"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const PRICING_METHOD_ID As String = "@PricingMethodId"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                ''' <summary>
                ''' UNIT_OF_MEASURE_FACTOR sits beside UNIT_OF_MEASURE_ID. The quote, return and
                ''' template line lists all carry this same pair.
                ''' </summary>
                Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
                Public Const QUANTITY As String = "@Quantity"
                Public Const UNIT_COST As String = "@UnitCost"
                ''' <summary>
                ''' The charge parameters come in plain and _INCL forms: UNIT_CHARGE and
                ''' UNIT_CHARGE_INCL, CHARGE and CHARGE_INCL. The FOREIGN_ block below repeats both
                ''' forms.
                ''' </summary>
                Public Const UNIT_CHARGE As String = "@UnitCharge"
                Public Const UNIT_CHARGE_INCL As String = "@UnitChargeIncl"
                Public Const CHARGE As String = "@Charge"
                Public Const CHARGE_INCL As String = "@ChargeIncl"
                Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
                Public Const DISCOUNT As String = "@Discount"
                Public Const TAX_CODE_ID As String = "@TaxCodeId"
                Public Const TAX As String = "@Tax"
                Public Const DELIVERY_DATE As String = "@DeliveryDate"
                Public Const TOTAL As String = "@Total"
                Public Const NOTES As String = "@Notes"
                Public Const FOREIGN_UNIT_CHARGE As String = "@ForeignUnitCharge"
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "@ForeignUnitChargeIncl"
                Public Const FOREIGN_CHARGE As String = "@ForeignCharge"
                Public Const FOREIGN_CHARGE_INCL As String = "@ForeignChargeIncl"
                Public Const FOREIGN_DISCOUNT As String = "@ForeignDiscount"
                Public Const FOREIGN_TAX As String = "@ForeignTax"
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        Public Class MERGE_SALES_REPRESENTATIVE

            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesRepresentative]"

            Public Class PARAMETERS

                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                Public Const CODE As String = "@Code"
                Public Const NAME As String = "@Name"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const COMMISSION_METHOD As String = "@CommissionMethod"
                Public Const TELEPHONE1 As String = "@Telephone1"
                Public Const TELEPHONE2 As String = "@Telephone2"
                Public Const FAX As String = "@Fax"
                Public Const EMAIL As String = "@Email"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        Public Class MERGE_SALES_REPRESENTATIVE_ADDRESS

            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesRepresentativeAddress]"

            Public Class PARAMETERS

                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                Public Const STREET As String = "@Street"
                Public Const SUBURB As String = "@Suburb"
                Public Const STATE As String = "@State"
                Public Const POST_CODE As String = "@PostCode"
                Public Const COUNTRY As String = "@Country"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        ''' <summary>
        ''' Commission merge. It lists exactly four parameters: its own id, the representative id, a
        ''' target amount and a commission percentage. None of the audit or application-key names
        ''' appear in this list.
        ''' </summary>
        Public Class MERGE_SALES_REPRESENTATIVE_COMMISSION

            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesRepresentativeCommission]"

            Public Class PARAMETERS

                Public Const SALES_REPRESENTATIVE_COMMISSION_ID As String = "@SalesRepresentativeCommissionId"
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                Public Const TARGET_AMOUNT As String = "@TargetAmount"
                Public Const COMMISSION_PERCENTAGE As String = "@CommissionPercentage"

            End Class

        End Class

        ''' <summary>
        ''' Header merge for a sales return. Where the quote header has a single CUSTOMER_ID, this
        ''' list has three customer ids (order, delivery, invoice). It also adds AUTO_GENERATED,
        ''' BATCH_NO and SEQUENCE_NO.
        ''' </summary>
        Public Class MERGE_SALES_RETURN

            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesReturn]"

            Public Class PARAMETERS

                Public Const SALES_RETURN_ID As String = "@SalesReturnId"
                Public Const SALES_RETURN_NUMBER As String = "@SalesReturnNumber"
                Public Const ORDER_CUSTOMER_ID As String = "@OrderCustomerId"
                Public Const DELIVERY_CUSTOMER_ID As String = "@DeliveryCustomerId"
                Public Const INVOICE_CUSTOMER_ID As String = "@InvoiceCustomerId"
                Public Const REFERENCE As String = "@Reference"
                Public Const TRANSACTION_DATE As String = "@TransactionDate"
                Public Const USER_ID As String = "@UserId"
                Public Const IS_POSTED As String = "@IsPosted"
                Public Const TAX_INCLUSIVE As String = "@TaxInclusive"
                Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
                Public Const TOTAL As String = "@Total"
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                Public Const PROJECT_ID As String = "@ProjectId"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const DELIVERY_ADDRESS_ID As String = "@DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions"
                Public Const NOTES As String = "@Notes"
                Public Const CURRENCY_ID As String = "@CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "@ExchangeRate"
                Public Const AUTO_GENERATED As String = "@AutoGenerated"
                Public Const BATCH_NO As String = "@BatchNo"
                Public Const SEQUENCE_NO As String = "@SequenceNo"

                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        ''' <summary>
        ''' Merge routine for one return line. It adds METER_BILLING_LINE_ID, the two SOURCE_ORDER
        ''' ids and three quantity parameters, in place of the single QUANTITY that the quote line
        ''' uses.
        ''' </summary>
        Public Class MERGE_SALES_RETURN_LINE

            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesReturnLine]"

            Public Class PARAMETERS

                Public Const SALES_RETURN_LINE_ID As String = "@SalesReturnLineId"
                Public Const SALES_RETURN_ID As String = "@SalesReturnId"
                Public Const SALES_LINE_TYPE_ID As String = "@SalesLineTypeId"
                Public Const ACCOUNT_ID As String = "@AccountId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const ASSEMBLY_ID As String = "@AssemblyId"
                Public Const JOB_ID As String = "@JobId"
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
                Public Const METER_BILLING_LINE_ID As String = "@MeterBillingLineId"
                Public Const LINE_NO As String = "@LineNo"
                Public Const SOURCE_DOCUMENT_ID As String = "@SourceDocumentId"
                Public Const SOURCE_DOCUMENT_TYPE As String = "@SourceDocumentType"
                Public Const SOURCE_DOCUMENT_NUMBER As String = "@SourceDocumentNumber"
                Public Const SOURCE_LINE_ID As String = "@SourceLineId"
                Public Const SOURCE_ORDER_ID As String = "@SourceOrderId"
                Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"
                Public Const DESCRIPTION As String = "@Description"
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                Public Const PROJECT_ID As String = "@ProjectId"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const PRICING_METHOD_ID As String = "@PricingMethodId"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
                ''' <summary>
                ''' QUANTITY_RETURN, QUANTITY_BACKORDER and QUANTITY_CREDITED are three separate
                ''' parameters. Note the name and value use "Return", not "Returned", unlike the
                ''' update routines further down.
                ''' </summary>
                Public Const QUANTITY_RETURN As String = "@QuantityReturn"
                Public Const QUANTITY_BACKORDER As String = "@QuantityBackorder"
                Public Const QUANTITY_CREDITED As String = "@QuantityCredited"
                Public Const UNIT_CHARGE As String = "@UnitCharge"
                Public Const UNIT_CHARGE_INCL As String = "@UnitChargeIncl"
                Public Const CHARGE As String = "@Charge"
                Public Const CHARGE_INCL As String = "@ChargeIncl"
                Public Const UNIT_COST As String = "@UnitCost"
                Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
                Public Const DISCOUNT As String = "@Discount"
                Public Const TAX_CODE_ID As String = "@TaxCodeId"
                Public Const TAX As String = "@Tax"
                Public Const TOTAL As String = "@Total"
                Public Const NOTES As String = "@Notes"
                Public Const FOREIGN_UNIT_CHARGE As String = "@ForeignUnitCharge"
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "@ForeignUnitChargeIncl"
                Public Const FOREIGN_CHARGE As String = "@ForeignCharge"
                Public Const FOREIGN_CHARGE_INCL As String = "@ForeignChargeIncl"
                ''' <summary>
                ''' FOREIGN_UNIT_COST is part of this list but not the quote line list, so the
                ''' FOREIGN_ sets differ between line kinds. Check each class before assuming its
                ''' parameters match another's.
                ''' </summary>
                Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
                Public Const FOREIGN_DISCOUNT As String = "@ForeignDiscount"
                Public Const FOREIGN_TAX As String = "@ForeignTax"
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        ''' <summary>
        ''' Header merge for a sales template. It lists FOREIGN_TOTAL but no TOTAL, and no
        ''' transaction or delivery date. It adds a DESCRIPTION, IS_FIXED_PRICE and IS_ACTIVE.
        ''' </summary>
        Public Class MERGE_SALES_TEMPLATE

            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesTemplate]"

            Public Class PARAMETERS

                Public Const SALES_TEMPLATE_ID As String = "@SalesTemplateId"
                Public Const SALES_TEMPLATE_NUMBER As String = "@SalesTemplateNumber"
                Public Const CUSTOMER_ID As String = "@CustomerId"
                Public Const DESCRIPTION As String = "@Description"
                Public Const REFERENCE As String = "@Reference"
                Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                Public Const PROJECT_ID As String = "@ProjectId"
                Public Const DELIVERY_ADDRESS_ID As String = "@DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions"
                Public Const NOTES As String = "@Notes"
                Public Const CURRENCY_ID As String = "@CurrencyId"
                Public Const IS_FIXED_PRICE As String = "@IsFixedPrice"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        ''' <summary>
        ''' Template line merge. Its amount parameters are FOREIGN_ ones only; there are no local
        ''' unit charge, charge, tax or total names. QUANTITY, DISCOUNT_PERCENTAGE and TAX_CODE_ID
        ''' are listed.
        ''' </summary>
        Public Class MERGE_SALES_TEMPLATE_LINE

            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesTemplateLine]"

            Public Class PARAMETERS

                Public Const SALES_TEMPLATE_LINE_ID As String = "@SalesTemplateLineId"
                Public Const SALES_TEMPLATE_ID As String = "@SalesTemplateId"
                Public Const SALES_LINE_TYPE_ID As String = "@SalesLineTypeId"
                Public Const ACCOUNT_ID As String = "@AccountId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const JOB_ID As String = "@JobId"
                Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
                Public Const LINE_NO As String = "@LineNo"
                Public Const DESCRIPTION As String = "@Description"
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                Public Const PROJECT_ID As String = "@ProjectId"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
                Public Const QUANTITY As String = "@Quantity"
                Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
                Public Const TAX_CODE_ID As String = "@TaxCodeId"
                Public Const NOTES As String = "@Notes"
                Public Const FOREIGN_UNIT_CHARGE As String = "@ForeignUnitCharge"
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "@ForeignUnitChargeIncl"
                Public Const FOREIGN_CHARGE As String = "@ForeignCharge"
                Public Const FOREIGN_CHARGE_INCL As String = "@ForeignChargeIncl"
                Public Const FOREIGN_DISCOUNT As String = "@ForeignDiscount"
                Public Const FOREIGN_TAX As String = "@ForeignTax"
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        ''' <summary>
        ''' Merge routine for a special price header, holding title, description, active flag, a
        ''' type id, and start and end dates.
        ''' </summary>
        Public Class MERGE_SPECIAL_PRICE

            Public Const ROUTINE_NAME As String = "[dr].[mergeSpecialPrice]"

            Public Class PARAMETERS

                Public Const SPECIAL_PRICE_ID As String = "@SpecialPriceId"
                Public Const TITLE As String = "@Title"
                Public Const DESCRIPTION As String = "@Description"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const SPECIAL_PRICE_TYPE_ID As String = "@SpecialPriceTypeId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        Public Class MERGE_SPECIAL_PRICE_DETAIL

            Public Const ROUTINE_NAME As String = "[dr].[mergeSpecialPriceDetail]"

            Public Class PARAMETERS

                Public Const SPECIAL_PRICE_DETAIL_ID As String = "@SpecialPriceDetailId"
                Public Const SPECIAL_PRICE_ID As String = "@SpecialPriceId"
                Public Const CUSTOMER_TYPE As String = "@CustomerType"
                Public Const CUSTOMER_ID As String = "@CustomerId"
                Public Const CUSTOMER_GROUP_ID As String = "@CustomerGroupId"
                Public Const CUSTOMER_SORT_CODE_ID As String = "@CustomerSortCodeId"
                Public Const PRODUCT_TYPE As String = "@ProductType"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
                Public Const PRODUCT_SORT_CODE_ID As String = "@ProductSortCodeId"
                Public Const QUANTITY As String = "@Quantity"
                Public Const VALUE As String = "@Value"
                Public Const CURRENCY_ID As String = "@CurrencyId"
                Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
                Public Const STRUCTURE_ID As String = "@StructureId"
                Public Const PRODUCT_STRUCTURE_ID As String = "@ProductStructureId"
                ''' <summary>
                ''' This list ends with the two LAST_MODIFIED names and has no APPLICATION_KEY
                ''' entry.
                ''' </summary>
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"

            End Class

        End Class

        ''' <summary>
        ''' Territory merge. It has the same layout as other simple lookup merges: id, code,
        ''' description, active flag, audit pair and application key.
        ''' </summary>
        Public Class MERGE_TERRITORY

            Public Const ROUTINE_NAME As String = "[dr].[mergeTerritory]"

            Public Class PARAMETERS

                Public Const TERRITORY_ID As String = "@TerritoryId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        Public Class MERGE_TRANSACTION_DOCUMENT_OPTION

            Public Const ROUTINE_NAME As String = "[dr].[mergeTransactionDocumentOption]"

            Public Class PARAMETERS

                Public Const CUSTOMER_DOCUMENT_OPTION_ID As String = "@CustomerDocumentOptionId"
                Public Const CUSTOMER_ID As String = "@CustomerId"
                Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                Public Const OUTPUT_METHOD_ID As String = "@OutputMethodId"
                Public Const REPORT_DATA As String = "@ReportData"

            End Class

        End Class

        ''' <summary>
        ''' Status update for a sales order. It needs only the order id and APPLICATION_KEY.
        ''' </summary>
        Public Class UPDATE_SALES_ORDER_STATUS

            Public Const ROUTINE_NAME As String = "[dr].[updateSalesOrderStatus]"

            Public Class PARAMETERS

                Public Const SALES_ORDER_ID As String = "@SalesOrderId"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        Public Class QUICK_SEARCH_CUSTOMER

            Public Const ROUTINE_NAME As String = "[dr].[quickSearchCustomer]"

            Public Class PARAMETERS

                Public Const SEARCH_CRITERA As String = "@SearchCritera"

            End Class

        End Class

        Public Class QUICK_SEARCH_CUSTOMER_JOURNAL

            Public Const ROUTINE_NAME As String = "[dr].[quickSearchCustomerJournal]"

            Public Class PARAMETERS

                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
                Public Const BATCH_NO As String = "@BatchNo"

            End Class

        End Class

        Public Class QUICK_SEARCH_SALES_CREDIT

            Public Const ROUTINE_NAME As String = "[dr].[quickSearchSalesCredit]"

            Public Class PARAMETERS

                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
                Public Const BATCH_NO As String = "@BatchNo"

            End Class

        End Class

        Public Class QUICK_SEARCH_SALES_DELIVERY

            Public Const ROUTINE_NAME As String = "[dr].[quickSearchSalesDelivery]"

            Public Class PARAMETERS

                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
                Public Const BATCH_NO As String = "@BatchNo"

            End Class

        End Class

        Public Class QUICK_SEARCH_SALES_INVOICE

            Public Const ROUTINE_NAME As String = "[dr].[quickSearchSalesInvoice]"

            Public Class PARAMETERS

                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
                Public Const BATCH_NO As String = "@BatchNo"

            End Class

        End Class

        Public Class QUICK_SEARCH_SALES_ORDER

            Public Const ROUTINE_NAME As String = "[dr].[quickSearchSalesOrder]"

            Public Class PARAMETERS

                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"

            End Class

        End Class

        Public Class QUICK_SEARCH_SALES_QUOTE

            Public Const ROUTINE_NAME As String = "[dr].[quickSearchSalesQuote]"

            Public Class PARAMETERS

                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"

            End Class

        End Class

        Public Class QUICK_SEARCH_SALES_RETURN

            Public Const ROUTINE_NAME As String = "[dr].[quickSearchSalesReturn]"

            Public Class PARAMETERS

                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
                Public Const BATCH_NO As String = "@BatchNo"

            End Class

        End Class

        ''' <summary>
        ''' Periodic bill update with three values besides APPLICATION_KEY: the bill id, the next
        ''' due date and the number of remaining occurrences.
        ''' </summary>
        Public Class UPDATE_PERIODIC_BILL

            Public Const ROUTINE_NAME As String = "[dr].[updatePeriodicBill]"

            Public Class PARAMETERS

                Public Const PERIODIC_BILL_ID As String = "@PeriodicBillId"
                Public Const NEXT_DUE_ON As String = "@NextDueOn"
                Public Const REMAINING_OCCURRENCES As String = "@RemainingOccurrences"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        ''' <summary>
        ''' Update for a sales credit line. The cost parameters come as unit, credited and returned
        ''' costs, each with a FOREIGN_ counterpart, alongside QUANTITY_RETURNED.
        ''' </summary>
        Public Class UPDATE_SALES_CREDIT_LINE

            Public Const ROUTINE_NAME As String = "[dr].[updateSalesCreditLine]"

            Public Class PARAMETERS

                Public Const SALES_CREDIT_LINE_ID As String = "@SalesCreditLineId"
                Public Const QUANTITY_RETURNED As String = "@QuantityReturned"
                Public Const CREDITED_COST As String = "@CreditedCost"
                Public Const RETURNED_COST As String = "@ReturnedCost"
                Public Const UNIT_COST As String = "@UnitCost"
                Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
                Public Const FOREIGN_CREDITED_COST As String = "@ForeignCreditedCost"
                Public Const FOREIGN_RETURNED_COST As String = "@ForeignReturnedCost"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
                ''' <summary>
                ''' This empty public constructor acts just like the default one VB would supply.
                ''' Every member is a Const, reached through the type name without creating an
                ''' instance.
                ''' </summary>
                Public Sub New()
                End Sub
            End Class

        End Class

        ''' <summary>
        ''' Quantity update that takes COST and DECIMAL_ROUNDING along with LINE_ID and QUANTITY.
        ''' Only this routine and UPDATE_SALES_INVOICE_DELIVERED_QUANTITY add those two names.
        ''' </summary>
        Public Class UPDATE_SALES_CREDIT_RETURNED_QUANTITY

            Public Const ROUTINE_NAME As String = "[dr].[updateSalesCreditReturnedQuantity]"

            Public Class PARAMETERS

                Public Const LINE_ID As String = "@LineId"
                Public Const QUANTITY As String = "@Quantity"
                Public Const COST As String = "@Cost"
                Public Const DECIMAL_ROUNDING As String = "@DecimalRounding"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        ''' <summary>
        ''' Sets the invoiced quantity on a delivery line, using only LINE_ID, QUANTITY and
        ''' APPLICATION_KEY.
        ''' </summary>
        Public Class UPDATE_SALES_DELIVERY_INVOICED_QUANTITY

            Public Const ROUTINE_NAME As String = "[dr].[updateSalesDeliveryInvoicedQuantity]"

            Public Class PARAMETERS

                Public Const LINE_ID As String = "@LineId"
                Public Const QUANTITY As String = "@Quantity"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        Public Class UPDATE_SALES_DELIVERY_LINE

            Public Const ROUTINE_NAME As String = "[dr].[updateSalesDeliveryLine]"

            Public Class PARAMETERS

                Public Const SALES_DELIVERY_LINE_ID As String = "@SalesDeliveryLineId"
                Public Const QUANTITY_INVOICED As String = "@QuantityInvoiced"
                Public Const UNIT_COST As String = "@UnitCost"
                Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        Public Class UPDATE_SALES_DELIVERY_RETURNED_QUANTITY

            Public Const ROUTINE_NAME As String = "[dr].[updateSalesDeliveryReturnedQuantity]"

            Public Class PARAMETERS

                Public Const LINE_ID As String = "@LineId"
                Public Const QUANTITY As String = "@Quantity"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        Public Class UPDATE_SALES_INVOICE_CREDITED_QUANTITY

            Public Const ROUTINE_NAME As String = "[dr].[updateSalesInvoiceCreditedQuantity]"

            Public Class PARAMETERS

                Public Const LINE_ID As String = "@LineId"
                Public Const QUANTITY As String = "@Quantity"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        ''' <summary>
        ''' Like the credit returned-quantity routine, this one adds COST and DECIMAL_ROUNDING to
        ''' the shared three-name set.
        ''' </summary>
        Public Class UPDATE_SALES_INVOICE_DELIVERED_QUANTITY

            Public Const ROUTINE_NAME As String = "[dr].[updateSalesInvoiceDeliveredQuantity]"

            Public Class PARAMETERS

                Public Const LINE_ID As String = "@LineId"
                Public Const QUANTITY As String = "@Quantity"
                Public Const COST As String = "@Cost"
                Public Const DECIMAL_ROUNDING As String = "@DecimalRounding"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        ''' <summary>
        ''' Invoice line update. It carries QUANTITY_DELIVERED, then the unit, invoiced and
        ''' delivered costs, each paired with a FOREIGN_ counterpart.
        ''' </summary>
        Public Class UPDATE_SALES_INVOICE_LINE

            Public Const ROUTINE_NAME As String = "[dr].[updateSalesInvoiceLine]"

            Public Class PARAMETERS

                Public Const SALES_INVOICE_LINE_ID As String = "@SalesInvoiceLineId"
                Public Const QUANTITY_DELIVERED As String = "@QuantityDelivered"
                Public Const UNIT_COST As String = "@UnitCost"
                Public Const INVOICED_COST As String = "@InvoicedCost"
                Public Const DELIVERED_COST As String = "@DeliveredCost"
                Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
                Public Const FOREIGN_INVOICED_COST As String = "@ForeignInvoicedCost"
                Public Const FOREIGN_DELIVERED_COST As String = "@ForeignDeliveredCost"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
                ''' <summary>
                ''' This empty public constructor behaves the same as VB's implicit default. The
                ''' constants are still read through the type name.
                ''' </summary>
                Public Sub New()
                End Sub
            End Class

        End Class

        Public Class UPDATE_SALES_INVOICE_LINE_QUANTITIES

            Public Const ROUTINE_NAME As String = "[dr].[updateSalesInvoiceLineQuantities]"

            Public Class PARAMETERS

                Public Const SALES_INVOICE_LINE_ID As String = "@SalesInvoiceLineId"
                Public Const QUANTITY_RETURNED As String = "@QuantityReturned"
                Public Const QUANTITY_CREDITED As String = "@QuantityCredited"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        Public Class UPDATE_SALES_INVOICE_RETURNED_QUANTITY

            Public Const ROUTINE_NAME As String = "[dr].[updateSalesInvoiceReturnedQuantity]"

            Public Class PARAMETERS

                Public Const LINE_ID As String = "@LineId"
                Public Const QUANTITY As String = "@Quantity"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"

            End Class

        End Class

        Partial Public Class UPDATE_SALES_ORDER_ACCRUAL_BALANCE

            ''' <summary>
            ''' Gives the routine name "[dr].[updateSalesOrderAccrualBalance]". This class is
            ''' declared Partial, the same as MERGE_SALES_QUOTE.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[dr].[updateSalesOrderAccrualBalance]"
End Class

    End Class

End Class
End Namespace
