' Holds the SQL Server view names and column names for sales documents (quotes, orders, invoices
' and returns, at header and line level), so callers can use named constants instead of typing
' strings. Each nested class stands for one view: VIEW_NAME gives the schema-qualified, bracketed
' view name, and the nested FIELDS class gives one string constant per column. A caller reaches a
' column as DR.VIEWS.<view class>.FIELDS.<column>, so columns with the same name in different
' views, such as DeliveryDate, stay apart because the view class qualifies them. VB Const values
' are copied into the code that uses them at compile time, so changing a string here only reaches
' other assemblies once they are rebuilt.
Namespace Core.Data.Constants
Partial Public Class DR

    Partial Public Class VIEWS

        Partial Public Class SALES_INVOICE_LINE_EXPANDED

            ''' <summary>
            ''' Column names for the expanded sales invoice line view. Each value must match the
            ''' column name the view returns, because a lookup by a stale or misspelled string finds
            ''' no column. Constant names follow the upper-case, underscore form of the column
            ''' string, so SALES_INVOICE_LINE_ID holds "SalesInvoiceLineId".
            ''' </summary>
            Public Class FIELDS

                ''' <summary>
                ''' Key columns come first: the line's own id, then the id of the invoice header it
                ''' belongs to, which joins to the invoice header.
                ''' </summary>
                Public Const SALES_INVOICE_LINE_ID As String = "SalesInvoiceLineId"
                Public Const SALES_INVOICE_ID As String = "SalesInvoiceId"
                ''' <summary>
                ''' The line type appears both as an id and as a text column, so a caller can filter
                ''' on the id and display the text without a second lookup.
                ''' </summary>
                Public Const SALES_LINE_TYPE_ID As String = "SalesLineTypeId"
                Public Const SALES_LINE_TYPE As String = "SalesLineType"
                ''' <summary>
                ''' Account, product and job ids each come paired further down with readable code
                ''' and description columns, such as ACCOUNT_CODE and PRODUCT_DESCRIPTION, in the
                ''' same row.
                ''' </summary>
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const JOB_ID As String = "JobId"
                Public Const LINE_NO As String = "LineNo"
                ''' <summary>
                ''' The source document columns link this line to the document and line it was
                ''' created from, giving its id, type, display number and source line id.
                ''' </summary>
                Public Const SOURCE_DOCUMENT_ID As String = "SourceDocumentId"
                Public Const SOURCE_DOCUMENT_TYPE As String = "SourceDocumentType"
                Public Const SOURCE_DOCUMENT_NUMBER As String = "SourceDocumentNumber"
                Public Const SOURCE_LINE_ID As String = "SourceLineId"
                ''' <summary>
                ''' Unlike the order line view, this view also carries the originating order and
                ''' order line ids. SALES_ORDER_NUMBER and SALES_ORDER_REFERENCE near the end of the
                ''' list give the readable order details that go with them.
                ''' </summary>
                Public Const SOURCE_ORDER_ID As String = "SourceOrderId"
                Public Const SOURCE_ORDER_LINE_ID As String = "SourceOrderLineId"
                Public Const DESCRIPTION As String = "Description"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const PRICING_METHOD_ID As String = "PricingMethodId"
                ''' <summary>
                ''' The unit of measure id and its factor travel together. The factor column sits
                ''' next to the quantities, so any conversion to base units can be done from this
                ''' row alone.
                ''' </summary>
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                ''' <summary>
                ''' These strings are "QuantityOrder", "QuantityDeliver" and "QuantityInvoice",
                ''' without the "-ed" ending used by the order line view's "QuantityOrdered" and
                ''' "QuantityInvoiced". The constants of one view can't be swapped for the other's
                ''' even where the meaning looks the same.
                ''' </summary>
                Public Const QUANTITY_ORDER As String = "QuantityOrder"
                Public Const QUANTITY_DELIVER As String = "QuantityDeliver"
                Public Const QUANTITY_INVOICE As String = "QuantityInvoice"
                ''' <summary>
                ''' The past-tense quantity columns (delivered, credited, returned) sit beside the
                ''' present-tense ones above, so the row exposes both the quantities on this line
                ''' and the running totals under similar names.
                ''' </summary>
                Public Const QUANTITY_DELIVERED As String = "QuantityDelivered"
                Public Const QUANTITY_CREDITED As String = "QuantityCredited"
                Public Const QUANTITY_RETURNED As String = "QuantityReturned"
                ''' <summary>
                ''' Charges come in a tax-exclusive unit form, an "Incl" unit form and a line
                ''' charge, so a caller that picks one column can't assume it holds the other's
                ''' value.
                ''' </summary>
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const UNIT_CHARGE_INCL As String = "UnitChargeIncl"
                Public Const CHARGE As String = "Charge"
                ''' <summary>
                ''' Cost columns appear in this view but not in the order line or quote line lists
                ''' below: a unit cost plus separate invoiced and delivered cost totals.
                ''' </summary>
                Public Const UNIT_COST As String = "UnitCost"
                Public Const INVOICED_COST As String = "InvoicedCost"
                Public Const DELIVERED_COST As String = "DeliveredCost"
                ''' <summary>
                ''' The discount is stored both as a percentage and as an amount, so reading one
                ''' column doesn't give the other without calculation.
                ''' </summary>
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const DISCOUNT As String = "Discount"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const TAX As String = "Tax"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const NOTES As String = "Notes"
                Public Const TOTAL As String = "Total"
                ''' <summary>
                ''' Each money column above from UNIT_CHARGE through TOTAL, except
                ''' DISCOUNT_PERCENTAGE, has a counterpart with a "Foreign" prefix. Code that edits
                ''' one amount column usually has a matching foreign column to keep in step.
                ''' </summary>
                Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "ForeignUnitChargeIncl"
                Public Const FOREIGN_CHARGE As String = "ForeignCharge"
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_INVOICED_COST As String = "ForeignInvoicedCost"
                Public Const FOREIGN_DELIVERED_COST As String = "ForeignDeliveredCost"
                Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                ''' <summary>
                ''' CustomFields and RecordStamp also appear in every other view's list in this
                ''' file, always under the same strings.
                ''' </summary>
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const RECORD_STAMP As String = "RecordStamp"
                ''' <summary>
                ''' From here on the columns hold descriptive text joined to the ids above: code,
                ''' name, number and description for the account, then the same pattern for product,
                ''' job and the other references.
                ''' </summary>
                Public Const ACCOUNT_CODE As String = "AccountCode"
                Public Const ACCOUNT_NAME As String = "AccountName"
                Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                Public Const PRODUCT_CODE As String = "ProductCode"
                Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                Public Const JOB_CODE As String = "JobCode"
                Public Const JOB_DESCRIPTION As String = "JobDescription"
                ''' <summary>
                ''' The service request has only an id, a number and a description in this view, and
                ''' the id column has no matching id field earlier in the list.
                ''' </summary>
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const SERVICE_REQUEST_NUMBER As String = "ServiceRequestNumber"
                Public Const SERVICE_REQUEST_DESCRIPTION As String = "ServiceRequestDescription"
                ''' <summary>
                ''' The meter billing columns appear only in this invoice line list. They have a
                ''' number and a description but no id column.
                ''' </summary>
                Public Const METER_BILLING_NUMBER As String = "MeterBillingNumber"
                Public Const METER_BILLING_DESCRIPTION As String = "MeterBillingDescription"
                Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                Public Const PROJECT_CODE As String = "ProjectCode"
                Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                Public Const LOCATION_CODE As String = "LocationCode"
                Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                ''' <summary>
                ''' PRICING_METHOD is the text partner of PRICING_METHOD_ID, following the pattern
                ''' where the id constant ends in _ID and the readable one drops it.
                ''' </summary>
                Public Const PRICING_METHOD As String = "PricingMethod"
                Public Const TAX_CODE_CODE As String = "TaxCodeCode"
                Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
                Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
                Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
                Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
                Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"
                ''' <summary>
                ''' Readable details of the originating sales order, matching SOURCE_ORDER_ID above.
                ''' </summary>
                Public Const SALES_ORDER_NUMBER As String = "SalesOrderNumber"
                Public Const SALES_ORDER_REFERENCE As String = "SalesOrderReference"

            End Class

        End Class

        ''' <summary>
        ''' Header-level view for sales orders. It declares both a bracketed view name and a column
        ''' list, so a query against the view needs nothing outside this class.
        ''' </summary>
        Public Class SALES_ORDER_EXPANDED

            ''' <summary>
            ''' The value is already schema-qualified and square-bracketed, SQL Server's quoted
            ''' identifier form, so it can go into SQL text as it is without extra quoting.
            ''' </summary>
            Public Const VIEW_NAME = "[dr].[SalesOrderExpanded]"

            ''' <summary>
            ''' Column names for the expanded sales order header view.
            ''' </summary>
            Public Class FIELDS

                Public Const SALES_ORDER_ID As String = "SalesOrderId"
                Public Const SALES_ORDER_NUMBER As String = "SalesOrderNumber"
                ''' <summary>
                ''' An order has three customer roles (order, delivery, invoice), each with its own
                ''' id and, further down, its own code and name columns. CUSTOMER_ID below is a
                ''' further, separate column with a different string.
                ''' </summary>
                Public Const ORDER_CUSTOMER_ID As String = "OrderCustomerId"
                Public Const DELIVERY_CUSTOMER_ID As String = "DeliveryCustomerId"
                Public Const INVOICE_CUSTOMER_ID As String = "InvoiceCustomerId"
                Public Const REFERENCE As String = "Reference"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const TOTAL As String = "Total"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                Public Const NOTES As String = "Notes"
                Public Const AUTO_GENERATED As String = "AutoGenerated"
                ''' <summary>
                ''' TaxInclusive on the header shows whether prices are entered tax-inclusive. It
                ''' pairs with the UnitCharge and UnitChargeIncl columns on the line views.
                ''' </summary>
                Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                Public Const ORDER_STATUS As String = "OrderStatus"
                ''' <summary>
                ''' Audit columns record who created and last changed the row and when, following
                ''' the same four names in every header view here.
                ''' </summary>
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
                ''' <summary>
                ''' The currency id, whether the exchange rate is fixed, the exchange rate used and
                ''' a system rate are kept as separate columns. FOREIGN_TOTAL sits next to them,
                ''' alongside TOTAL above.
                ''' </summary>
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                ''' <summary>
                ''' CustomerId is its own column, distinct from the three role-specific customer ids
                ''' above, so changing one doesn't redirect the others.
                ''' </summary>
                Public Const CUSTOMER_ID As String = "CustomerId"
                ''' <summary>
                ''' The readable code and name for each customer role follow the order of the role
                ''' ids: order, then delivery, then invoice.
                ''' </summary>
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
                ''' The location id sits here in the descriptive block with its code and
                ''' description, instead of among the reference ids near the top of this list.
                ''' </summary>
                Public Const LOCATION_ID As String = "LocationId"
                Public Const LOCATION_CODE As String = "LocationCode"
                Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                Public Const HAS_DOCUMENT As String = "HasDocument"
                ''' <summary>
                ''' Delivery method columns appear only in this header view. They give its id, code,
                ''' description and a cut-off time column.
                ''' </summary>
                Public Const DELIVERY_METHOD_ID As String = "DeliveryMethodId"
                Public Const DELIVERY_METHOD_CODE As String = "DeliveryMethodCode"
                Public Const DELIVERY_METHOD_DESCRIPTION As String = "DeliveryMethodDescription"
                Public Const DELIVERY_METHOD_CUT_OFF_TIME As String = "DeliveryMethodCutOffTime"

            End Class

        End Class

        ''' <summary>
        ''' Line-level view for sales orders, with its own bracketed view name and full column list.
        ''' </summary>
        Public Class SALES_ORDER_LINE_EXPANDED

            ''' <summary>
            ''' Schema-qualified, bracketed view name, ready to embed in SQL text.
            ''' </summary>
            Public Const VIEW_NAME = "[dr].[SalesOrderLineExpanded]"

            ''' <summary>
            ''' Column names for the expanded sales order line view. Key columns come first, with
            ''' the parent order id second.
            ''' </summary>
            Public Class FIELDS

                Public Const SALES_ORDER_LINE_ID As String = "SalesOrderLineId"
                Public Const SALES_ORDER_ID As String = "SalesOrderId"
                Public Const SALES_LINE_TYPE_ID As String = "SalesLineTypeId"
                Public Const SALES_LINE_TYPE As String = "SalesLineType"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                ''' <summary>
                ''' AssemblyId is only in the order line list, next to the product id.
                ''' </summary>
                Public Const ASSEMBLY_ID As String = "AssemblyId"
                Public Const JOB_ID As String = "JobId"
                Public Const LINE_NO As String = "LineNo"
                Public Const SOURCE_DOCUMENT_ID As String = "SourceDocumentId"
                Public Const SOURCE_DOCUMENT_TYPE As String = "SourceDocumentType"
                Public Const SOURCE_DOCUMENT_NUMBER As String = "SourceDocumentNumber"
                Public Const SOURCE_LINE_ID As String = "SourceLineId"
                Public Const DESCRIPTION As String = "Description"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const PRICING_METHOD_ID As String = "PricingMethodId"
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                ''' <summary>
                ''' Order line quantities are the past-tense forms "QuantityOrdered" and
                ''' "QuantityInvoiced", while the invoice line view uses "QuantityOrder" and
                ''' "QuantityInvoice". An allocated quantity appears only here.
                ''' </summary>
                Public Const QUANTITY_ORDERED As String = "QuantityOrdered"
                Public Const QUANTITY_ALLOCATED As String = "QuantityAllocated"
                Public Const QUANTITY_DELIVERED As String = "QuantityDelivered"
                Public Const QUANTITY_INVOICED As String = "QuantityInvoiced"
                Public Const QUANTITY_RETURNED As String = "QuantityReturned"
                Public Const QUANTITY_CREDITED As String = "QuantityCredited"
                ''' <summary>
                ''' Charges follow the same exclusive, inclusive and line-charge trio as the invoice
                ''' line view, with no cost columns in this list.
                ''' </summary>
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const UNIT_CHARGE_INCL As String = "UnitChargeIncl"
                Public Const CHARGE As String = "Charge"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const DISCOUNT As String = "Discount"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const TAX As String = "Tax"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const NOTES As String = "Notes"
                Public Const TOTAL As String = "Total"
                ''' <summary>
                ''' The foreign amount columns mirror the base amounts above one for one: unit
                ''' charge, inclusive unit charge, charge, discount, tax and total.
                ''' </summary>
                Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "ForeignUnitChargeIncl"
                Public Const FOREIGN_CHARGE As String = "ForeignCharge"
                Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const RECORD_STAMP As String = "RecordStamp"
                ''' <summary>
                ''' SalesAccrualBalance and IsLineOutstanding are read-side columns found only in
                ''' this order line list.
                ''' </summary>
                Public Const SALES_ACCRUAL_BALANCE As String = "SalesAccrualBalance"
                Public Const IS_LINE_OUTSTANDING As String = "IsLineOutstanding"
                Public Const ACCOUNT_CODE As String = "AccountCode"
                Public Const ACCOUNT_NAME As String = "AccountName"
                Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                Public Const PRODUCT_CODE As String = "ProductCode"
                Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                Public Const JOB_CODE As String = "JobCode"
                Public Const JOB_DESCRIPTION As String = "JobDescription"
                ''' <summary>
                ''' The service request columns repeat the invoice line pattern: an id, a number and
                ''' a description with no earlier id field.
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
                ''' <summary>
                ''' Priority sits among the descriptive columns, between the pricing method and tax
                ''' code text.
                ''' </summary>
                Public Const PRIORITY As String = "Priority"
                Public Const TAX_CODE_CODE As String = "TaxCodeCode"
                Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
                Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
                Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
                Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
                Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"
                ''' <summary>
                ''' ReserveDate and the purchase order id and number appear only here. They link an
                ''' order line to a purchase order by both id and readable number.
                ''' </summary>
                Public Const RESERVE_DATE As String = "ReserveDate"
                Public Const PURCHASE_ORDER_ID As String = "PurchaseOrderId"
                Public Const PURCHASE_ORDER_NUMBER As String = "PurchaseOrderNumber"

            End Class

        End Class

        ''' <summary>
        ''' Header-level view for sales quotes.
        ''' </summary>
        Public Class SALES_QUOTE_EXPANDED

            ''' <summary>
            ''' Schema-qualified, bracketed view name used to query the quote header view.
            ''' </summary>
            Public Const VIEW_NAME = "[dr].[SalesQuoteExpanded]"
            ''' <summary>
            ''' Column names for the expanded sales quote header view.
            ''' </summary>
            Public Class FIELDS

                Public Const SALES_QUOTE_ID As String = "SalesQuoteId"
                Public Const SALES_QUOTE_NUMBER As String = "SalesQuoteNumber"
                ''' <summary>
                ''' A quote has a single CustomerId. Unlike the order and return headers, this list
                ''' has no order, delivery or invoice customer id columns, yet it still declares the
                ''' role-specific code and name columns further down.
                ''' </summary>
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const REFERENCE As String = "Reference"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const TOTAL As String = "Total"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const PROJECT_ID As String = "ProjectId"
                ''' <summary>
                ''' Delivery date, address id and instructions are carried on the quote header in
                ''' the same form as on the order header.
                ''' </summary>
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                Public Const NOTES As String = "Notes"
                ''' <summary>
                ''' Currency and exchange-rate columns match the order header's four names, with
                ''' FOREIGN_TOTAL listed earlier beside TOTAL.
                ''' </summary>
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
                ''' <summary>
                ''' Readable code and name pairs for the order, delivery and invoice customer roles,
                ''' in that order.
                ''' </summary>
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
                Public Const HAS_DOCUMENT As String = "HasDocument"
                ''' <summary>
                ''' Quote status is given both as text and as an id, with the text constant declared
                ''' first.
                ''' </summary>
                Public Const SALES_QUOTE_STATUS As String = "SalesQuoteStatus"
                Public Const SALES_QUOTE_STATUS_ID As String = "SalesQuoteStatusId"

            End Class

        End Class

        ''' <summary>
        ''' Line-level view for sales quotes.
        ''' </summary>
        Public Class SALES_QUOTE_LINE_EXPANDED

            ''' <summary>
            ''' Schema-qualified, bracketed view name for the quote line view.
            ''' </summary>
            Public Const VIEW_NAME = "[dr].[SalesQuoteLineExpanded]"
            ''' <summary>
            ''' Column names for the expanded sales quote line view. The parent quote id comes
            ''' second.
            ''' </summary>
            Public Class FIELDS

                Public Const SALES_QUOTE_LINE_ID As String = "SalesQuoteLineId"
                Public Const SALES_QUOTE_ID As String = "SalesQuoteId"
                Public Const SALES_LINE_TYPE_ID As String = "SalesLineTypeId"
                Public Const SALES_LINE_TYPE As String = "SalesLineType"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const JOB_ID As String = "JobId"
                Public Const LINE_NO As String = "LineNo"
                ''' <summary>
                ''' Source document link columns use the same four names as on the invoice and order
                ''' lines.
                ''' </summary>
                Public Const SOURCE_DOCUMENT_ID As String = "SourceDocumentId"
                Public Const SOURCE_DOCUMENT_TYPE As String = "SourceDocumentType"
                Public Const SOURCE_DOCUMENT_NUMBER As String = "SourceDocumentNumber"
                Public Const SOURCE_LINE_ID As String = "SourceLineId"
                Public Const DESCRIPTION As String = "Description"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const PRICING_METHOD_ID As String = "PricingMethodId"
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                ''' <summary>
                ''' A quote line has a single "Quantity" column instead of the ordered, delivered
                ''' and invoiced set on order and invoice lines, so quantity constants don't carry
                ''' over between these views.
                ''' </summary>
                Public Const QUANTITY As String = "Quantity"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const UNIT_CHARGE_INCL As String = "UnitChargeIncl"
                Public Const CHARGE As String = "Charge"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const DISCOUNT As String = "Discount"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const TAX As String = "Tax"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const NOTES As String = "Notes"
                Public Const TOTAL As String = "Total"
                ''' <summary>
                ''' Foreign amounts mirror the base unit charge, inclusive unit charge, charge,
                ''' discount, tax and total.
                ''' </summary>
                Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "ForeignUnitChargeIncl"
                Public Const FOREIGN_CHARGE As String = "ForeignCharge"
                Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const RECORD_STAMP As String = "RecordStamp"
                ''' <summary>
                ''' Descriptive columns follow the same code, name, number and description pattern
                ''' as the other line views.
                ''' </summary>
                Public Const ACCOUNT_CODE As String = "AccountCode"
                Public Const ACCOUNT_NAME As String = "AccountName"
                Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                Public Const PRODUCT_CODE As String = "ProductCode"
                Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                Public Const JOB_CODE As String = "JobCode"
                Public Const JOB_DESCRIPTION As String = "JobDescription"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const SERVICE_REQUEST_NUMBER As String = "ServiceRequestNumber"
                Public Const SERVICE_REQUEST_DESCRIPTION As String = "ServiceRequestDescription"
                Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                Public Const PROJECT_CODE As String = "ProjectCode"
                Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                Public Const PRICING_METHOD As String = "PricingMethod"
                Public Const TAX_CODE_CODE As String = "TaxCodeCode"
                Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
                Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
                Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
                Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
                Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"
                ''' <summary>
                ''' Location code and description are listed, but this list declares no LocationId
                ''' constant.
                ''' </summary>
                Public Const LOCATION_CODE As String = "LocationCode"
                Public Const LOCATION_DESCRIPTION As String = "LocationDescription"

            End Class

        End Class


        ''' <summary>
        ''' Header-level view for sales returns.
        ''' </summary>
        Public Class SALES_RETURN_EXPANDED

            ''' <summary>
            ''' Schema-qualified, bracketed view name for the return header view.
            ''' </summary>
            Public Const VIEW_NAME = "[dr].[SalesReturnExpanded]"
            ''' <summary>
            ''' Column names for the expanded sales return header view.
            ''' </summary>
            Public Class FIELDS

                Public Const SALES_RETURN_ID As String = "SalesReturnId"
                Public Const SALES_RETURN_NUMBER As String = "SalesReturnNumber"
                ''' <summary>
                ''' Like the order header, a return has order, delivery and invoice customer ids,
                ''' plus a separate CustomerId column further down.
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
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                Public Const NOTES As String = "Notes"
                ''' <summary>
                ''' Currency and exchange-rate columns use the same four names as the order and
                ''' quote headers.
                ''' </summary>
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                Public Const AUTO_GENERATED As String = "AutoGenerated"
                ''' <summary>
                ''' BatchNo, SequenceNo and AuditNo appear only in this return header list, among
                ''' the other header columns.
                ''' </summary>
                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const AUDIT_NO As String = "AuditNo"
                ''' <summary>
                ''' Audit columns for who created and last changed the return, and when.
                ''' </summary>
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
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
                ''' Location code and description are present, but this list declares no LocationId
                ''' constant.
                ''' </summary>
                Public Const LOCATION_CODE As String = "LocationCode"
                Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                Public Const HAS_DOCUMENT As String = "HasDocument"
                ''' <summary>
                ''' SourceOrderId links the return to an order, under the same string the invoice
                ''' line view uses.
                ''' </summary>
                Public Const SOURCE_ORDER_ID As String = "SourceOrderId"

            End Class

        End Class

        Partial Public Class SALES_RETURN_LINE_EXPANDED

            ''' <summary>
            ''' Schema-qualified, bracketed view name for the return line view, in the same form as
            ''' the other VIEW_NAME constants.
            ''' </summary>
            Public Const VIEW_NAME = "[dr].[SalesReturnLineExpanded]"

        End Class


    End Class

End Class
End Namespace
