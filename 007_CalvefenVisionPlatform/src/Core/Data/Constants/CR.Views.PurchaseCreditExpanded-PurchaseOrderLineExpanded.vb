' Holds compile-time string constants for the column names and object names of several
' schema-qualified database views covering purchase credits, deliveries, invoices and orders, each
' as a header view and a line view. Every view gets its own nested class under CR.VIEWS, and its
' column names sit in a nested FIELDS class, so callers write
' CR.VIEWS.PURCHASE_INVOICE_EXPANDED.FIELDS.TOTAL instead of a bare literal. The classes hold no
' state and no methods, and nothing here runs at run time. Several classes are Partial, so members
' from other declarations with the same full name merge into the same type.
Namespace Core.Data.Constants

    Partial Public Class CR

        Partial Public Class VIEWS

            Partial Public Class PURCHASE_CREDIT_EXPANDED

                ''' <summary>
                ''' Column names for the credit header view, reached as
                ''' CR.VIEWS.PURCHASE_CREDIT_EXPANDED.FIELDS; the enclosing class is Partial, so
                ''' other declarations of it combine with this one.
                ''' </summary>
                Public Class FIELDS

                    ''' <summary>
                    ''' Because these are Public Const Strings, the compiler copies each value into
                    ''' every assembly that references it, so changing a value means rebuilding
                    ''' those assemblies as well as this one.
                    ''' </summary>
                    Public Const PURCHASE_CREDIT_ID As String = "PurchaseCreditId"
                    ''' <summary>
                    ''' The readable document number, kept apart from the id above; lookups by key
                    ''' use PURCHASE_CREDIT_ID, not this column.
                    ''' </summary>
                    Public Const PURCHASE_CREDIT_NUMBER As String = "PurchaseCreditNumber"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const REFERENCE As String = "Reference"
                    ''' <summary>
                    ''' The header carries both a transaction date and an aging date; the delivery
                    ''' and order headers in this file declare only TRANSACTION_DATE.
                    ''' </summary>
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const AGING_DATE As String = "AgingDate"
                    Public Const USER_ID As String = "UserId"
                    ''' <summary>
                    ''' Holds the posting flag; the delivery, invoice and order headers below
                    ''' declare the same "IsPosted" value.
                    ''' </summary>
                    Public Const IS_POSTED As String = "IsPosted"
                    ''' <summary>
                    ''' The tax-inclusive flag sits on the header, while the line class carries
                    ''' UNIT_COST and UNIT_COST_INCL side by side, so a reader of line values must
                    ''' pick the column that matches this flag.
                    ''' </summary>
                    Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const NOTES As String = "Notes"
                    ''' <summary>
                    ''' Header amounts come in pairs: TOTAL and FOREIGN_TOTAL name two separate
                    ''' columns, and code that shows or sums money must choose one consistently.
                    ''' </summary>
                    Public Const TOTAL As String = "Total"
                    Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    ''' <summary>
                    ''' Three exchange-rate columns: a fixed flag, the rate used on the document and
                    ''' a separate system rate; they are distinct column names and must not be
                    ''' swapped.
                    ''' </summary>
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                    ''' <summary>
                    ''' BATCH_NO, SEQUENCE_NO and AUDIT_NO appear on the credit, delivery and
                    ''' invoice headers, but the order header below declares none of the three.
                    ''' </summary>
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                    ''' <summary>
                    ''' The same "CustomFields" value appears in every FIELDS class in this file,
                    ''' headers and lines alike.
                    ''' </summary>
                    Public Const CUSTOM_FIELDS As String = "CustomFields"
                    Public Const AUDIT_NO As String = "AuditNo"
                    ''' <summary>
                    ''' Created and last-modified audit columns; the order header shares these four
                    ''' names but not AUDIT_NO.
                    ''' </summary>
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    ''' <summary>
                    ''' "RecordStamp" is declared in all seven FIELDS classes in this file, so any
                    ''' code that reads it generically can rely on that name in each of these views.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    ''' <summary>
                    ''' The view exposes three distinct supplier code and name pairs (plain, order
                    ''' and invoice); each is its own column, and picking the wrong constant
                    ''' silently shows a different supplier's details.
                    ''' </summary>
                    Public Const SUPPLIER_CODE As String = "SupplierCode"
                    Public Const SUPPLIER_NAME As String = "SupplierName"
                    Public Const ORDER_SUPPLIER_CODE As String = "OrderSupplierCode"
                    Public Const ORDER_SUPPLIER_NAME As String = "OrderSupplierName"
                    Public Const INVOICE_SUPPLIER_CODE As String = "InvoiceSupplierCode"
                    Public Const INVOICE_SUPPLIER_NAME As String = "InvoiceSupplierName"
                    ''' <summary>
                    ''' Each id column above has a code and description pair further down, for
                    ''' example ANALYSIS_CODE_ID with ANALYSIS_CODE_CODE and
                    ''' ANALYSIS_CODE_DESCRIPTION, PROJECT_ID with PROJECT_CODE and
                    ''' PROJECT_DESCRIPTION, CURRENCY_ID with CURRENCY_CODE and
                    ''' CURRENCY_DESCRIPTION.
                    ''' </summary>
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                    ''' <summary>
                    ''' "HasDocument" is declared on every header class in this file and on none of
                    ''' the line classes.
                    ''' </summary>
                    Public Const HAS_DOCUMENT As String = "HasDocument"
                    ''' <summary>
                    ''' "SourceOrderId" is declared on the header here and also on the credit line
                    ''' class, so the same column name exists at both levels.
                    ''' </summary>
                    Public Const SOURCE_ORDER_ID As String = "SourceOrderId"

                End Class

            End Class

            ''' <summary>
            ''' Credit line view: VIEW_NAME names the object to select from, and FIELDS names its
            ''' columns.
            ''' </summary>
            Public Class PURCHASE_CREDIT_LINE_EXPANDED

                ''' <summary>
                ''' The value is bracket-delimited and schema-qualified in SQL Server style, so it
                ''' can be placed directly after FROM; the FIELDS values below carry no brackets.
                ''' </summary>
                Public Const VIEW_NAME As String = "[cr].[PurchaseCreditLineExpanded]"

                ''' <summary>
                ''' Line-level columns; PURCHASE_CREDIT_ID here holds the same string as the
                ''' header's key, so one name serves both sides when matching lines to their credit.
                ''' </summary>
                Public Class FIELDS

                    ''' <summary>
                    ''' The line's own key, distinct from the parent key on the next line.
                    ''' </summary>
                    Public Const PURCHASE_CREDIT_LINE_ID As String = "PurchaseCreditLineId"
                    Public Const PURCHASE_CREDIT_ID As String = "PurchaseCreditId"
                    ''' <summary>
                    ''' PURCHASE_LINE_TYPE_ID is the id column and PURCHASE_LINE_TYPE a separate
                    ''' readable column; filters should use the id.
                    ''' </summary>
                    Public Const PURCHASE_LINE_TYPE_ID As String = "PurchaseLineTypeId"
                    Public Const PURCHASE_LINE_TYPE As String = "PurchaseLineType"
                    ''' <summary>
                    ''' Four separate target ids (account, product, job, fixed asset) sit side by
                    ''' side as distinct columns.
                    ''' </summary>
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const JOB_ID As String = "JobId"
                    Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                    ''' <summary>
                    ''' Fixed-asset code and description sit next to their id rather than in the
                    ''' code and description block at the end.
                    ''' </summary>
                    Public Const FIXED_ASSET_CODE As String = "FixedAssetCode"
                    Public Const FIXED_ASSET_DESCRIPTION As String = "FixedAssetDescription"
                    ''' <summary>
                    ''' LINENO is a reserved word in T-SQL, so SQL text built from this unbracketed
                    ''' value needs it written as [LineNo].
                    ''' </summary>
                    Public Const LINE_NO As String = "LineNo"
                    ''' <summary>
                    ''' Source document columns: id, type and number of the document a line came
                    ''' from, plus its source line, order and order line ids.
                    ''' </summary>
                    Public Const SOURCE_DOCUMENT_ID As String = "SourceDocumentId"
                    Public Const SOURCE_DOCUMENT_TYPE As String = "SourceDocumentType"
                    Public Const SOURCE_DOCUMENT_NUMBER As String = "SourceDocumentNumber"
                    ''' <summary>
                    ''' SOURCE_LINE_ID and SOURCE_ORDER_LINE_ID are different columns; the first
                    ''' pairs with SOURCE_DOCUMENT_ID, the second with SOURCE_ORDER_ID.
                    ''' </summary>
                    Public Const SOURCE_LINE_ID As String = "SourceLineId"
                    Public Const SOURCE_ORDER_ID As String = "SourceOrderId"
                    Public Const SOURCE_ORDER_LINE_ID As String = "SourceOrderLineId"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const PRICING_METHOD_ID As String = "PricingMethodId"
                    ''' <summary>
                    ''' UNIT_OF_MEASURE_FACTOR is its own column beside UNIT_OF_MEASURE_ID, whose
                    ''' code and description appear near the end.
                    ''' </summary>
                    Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                    Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                    ''' <summary>
                    ''' Credit lines carry four quantity columns; QUANTITY_RETURN and
                    ''' QUANTITY_RETURNED differ by one suffix and name different columns, so check
                    ''' which one a caller means.
                    ''' </summary>
                    Public Const QUANTITY_CREDIT As String = "QuantityCredit"
                    Public Const QUANTITY_RETURN As String = "QuantityReturn"
                    Public Const QUANTITY_BACKORDER As String = "QuantityBackorder"
                    Public Const QUANTITY_RETURNED As String = "QuantityReturned"
                    ''' <summary>
                    ''' Base-currency cost columns; each has a FOREIGN_ counterpart further down:
                    ''' UNIT_COST with FOREIGN_UNIT_COST, COST with FOREIGN_COST, STOCK_VALUE with
                    ''' FOREIGN_STOCK_VALUE.
                    ''' </summary>
                    Public Const UNIT_COST As String = "UnitCost"
                    Public Const UNIT_COST_INCL As String = "UnitCostIncl"
                    Public Const COST As String = "Cost"
                    Public Const STOCK_VALUE As String = "StockValue"
                    ''' <summary>
                    ''' DISCOUNT_PERCENTAGE and DISCOUNT name two columns, a rate and an amount;
                    ''' only the amount has a FOREIGN_DISCOUNT partner.
                    ''' </summary>
                    Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                    Public Const DISCOUNT As String = "Discount"
                    ''' <summary>
                    ''' TAX_CODE_ID links to TAX_CODE_CODE and TAX_CODE_DESCRIPTION below, while TAX
                    ''' and FOREIGN_TAX are amounts.
                    ''' </summary>
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const TAX As String = "Tax"
                    Public Const NOTES As String = "Notes"
                    Public Const TOTAL As String = "Total"
                    ''' <summary>
                    ''' Foreign-currency amount columns, each pairing with a base column of the same
                    ''' stem declared above.
                    ''' </summary>
                    Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                    Public Const FOREIGN_UNIT_COST_INCL As String = "ForeignUnitCostIncl"
                    Public Const FOREIGN_COST As String = "ForeignCost"
                    Public Const FOREIGN_STOCK_VALUE As String = "ForeignStockValue"
                    Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                    Public Const FOREIGN_TAX As String = "ForeignTax"
                    Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                    Public Const CUSTOM_FIELDS As String = "CustomFields"
                    ''' <summary>
                    ''' Cost centre, stage and cost category ids, each with a code and description
                    ''' column near the end of this class.
                    ''' </summary>
                    Public Const COST_CENTRE_ID As String = "CostCentreId"
                    Public Const STAGE_ID As String = "StageId"
                    Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                    ''' <summary>
                    ''' CHARGE appears on every line class in this file.
                    ''' </summary>
                    Public Const CHARGE As String = "Charge"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    ''' <summary>
                    ''' Account lookup columns: code, name, number and description are four separate
                    ''' columns.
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
                    ''' SERVICE_REQUEST_ID sits with the lookup columns, not next to JOB_ID, and
                    ''' comes with its own number and description columns.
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
                    Public Const COST_CENTRE_CODE As String = "CostCentreCode"
                    Public Const COST_CENTRE_DESCRIPTION As String = "CostCentreDescription"
                    Public Const STAGE_CODE As String = "StageCode"
                    Public Const STAGE_DESCRIPTION As String = "StageDescription"
                    Public Const COST_CATEGORY_CODE As String = "CostCategoryCode"
                    Public Const COST_CATEGORY_DESCRIPTION As String = "CostCategoryDescription"
                    Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
                    Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"
                    ''' <summary>
                    ''' Order number and reference on a line column; "PurchaseOrderNumber" is also
                    ''' the value of PURCHASE_ORDER_EXPANDED.FIELDS.PURCHASE_ORDER_NUMBER.
                    ''' </summary>
                    Public Const PURCHASE_ORDER_NUMBER As String = "PurchaseOrderNumber"
                    Public Const PURCHASE_ORDER_REFERENCE As String = "PurchaseOrderReference"

                End Class

            End Class

            ''' <summary>
            ''' Delivery header view; compared with the credit header it adds AUTO_GENERATED,
            ''' landed-cost columns and a location code and description, and declares no AGING_DATE.
            ''' </summary>
            Public Class PURCHASE_DELIVERY_EXPANDED

                ''' <summary>
                ''' Same [cr] schema and bracketed form as the other VIEW_NAME values in this file.
                ''' </summary>
                Public Const VIEW_NAME As String = "[cr].[PurchaseDeliveryExpanded]"

                ''' <summary>
                ''' Column names for the delivery header; keys are scoped by class, so SUPPLIER_ID
                ''' here and in other FIELDS classes can share one value without a naming clash.
                ''' </summary>
                Public Class FIELDS

                    ''' <summary>
                    ''' Key of the delivery header; the delivery line class declares the same
                    ''' "PurchaseDeliveryId" value for matching lines to it.
                    ''' </summary>
                    Public Const PURCHASE_DELIVERY_ID As String = "PurchaseDeliveryId"
                    Public Const PURCHASE_DELIVERY_NUMBER As String = "PurchaseDeliveryNumber"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    ''' <summary>
                    ''' AUTO_GENERATED appears only on the delivery and order headers in this file.
                    ''' </summary>
                    Public Const AUTO_GENERATED As String = "AutoGenerated"
                    Public Const NOTES As String = "Notes"
                    Public Const TOTAL As String = "Total"
                    Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                    ''' <summary>
                    ''' Landed-cost settings on the header: a calculation method id, a currency id,
                    ''' and base and foreign amounts; the line class repeats the two amount names.
                    ''' </summary>
                    Public Const LANDED_COST_CALCULATION_METHOD_ID As String = "LandedCostCalculationMethodId"
                    Public Const LANDED_COST_CURRENCY_ID As String = "LandedCostCurrencyId"
                    Public Const BASE_LANDED_COST As String = "BaseLandedCost"
                    Public Const FOREIGN_LANDED_COST As String = "ForeignLandedCost"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                    Public Const CUSTOM_FIELDS As String = "CustomFields"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    Public Const SUPPLIER_CODE As String = "SupplierCode"
                    Public Const SUPPLIER_NAME As String = "SupplierName"
                    Public Const ORDER_SUPPLIER_CODE As String = "OrderSupplierCode"
                    Public Const ORDER_SUPPLIER_NAME As String = "OrderSupplierName"
                    Public Const INVOICE_SUPPLIER_CODE As String = "InvoiceSupplierCode"
                    Public Const INVOICE_SUPPLIER_NAME As String = "InvoiceSupplierName"
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                    ''' <summary>
                    ''' Location code and description are declared here without a LOCATION_ID
                    ''' constant in this class.
                    ''' </summary>
                    Public Const LOCATION_CODE As String = "LocationCode"
                    Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                    Public Const HAS_DOCUMENT As String = "HasDocument"
                    Public Const SOURCE_ORDER_ID As String = "SourceOrderId"

                End Class

            End Class

            ''' <summary>
            ''' Delivery line view; it shares most column names with the credit and invoice line
            ''' classes but has its own quantity and landed-cost set.
            ''' </summary>
            Public Class PURCHASE_DELIVERY_LINE_EXPANDED

                ''' <summary>
                ''' Object name for the delivery line view, used the same way as the other VIEW_NAME
                ''' constants.
                ''' </summary>
                Public Const VIEW_NAME As String = "[cr].[PurchaseDeliveryLineExpanded]"

                ''' <summary>
                ''' Line-level columns of deliveries.
                ''' </summary>
                Public Class FIELDS

                    ''' <summary>
                    ''' Line key; PURCHASE_DELIVERY_ID on the next line holds the parent header key.
                    ''' </summary>
                    Public Const PURCHASE_DELIVERY_LINE_ID As String = "PurchaseDeliveryLineId"
                    Public Const PURCHASE_DELIVERY_ID As String = "PurchaseDeliveryId"
                    Public Const PURCHASE_LINE_TYPE_ID As String = "PurchaseLineTypeId"
                    Public Const PURCHASE_LINE_TYPE As String = "PurchaseLineType"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const JOB_ID As String = "JobId"
                    Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                    Public Const FIXED_ASSET_CODE As String = "FixedAssetCode"
                    Public Const FIXED_ASSET_DESCRIPTION As String = "FixedAssetDescription"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const SOURCE_DOCUMENT_ID As String = "SourceDocumentId"
                    Public Const SOURCE_DOCUMENT_TYPE As String = "SourceDocumentType"
                    Public Const SOURCE_DOCUMENT_NUMBER As String = "SourceDocumentNumber"
                    Public Const SOURCE_LINE_ID As String = "SourceLineId"
                    Public Const SOURCE_ORDER_ID As String = "SourceOrderId"
                    Public Const SOURCE_ORDER_LINE_ID As String = "SourceOrderLineId"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const PRICING_METHOD_ID As String = "PricingMethodId"
                    Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                    Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                    ''' <summary>
                    ''' Delivery line quantities: ordered, delivered, invoiced, returned and an
                    ''' invoice adjustment, each its own column.
                    ''' </summary>
                    Public Const QUANTITY_ORDER As String = "QuantityOrder"
                    Public Const QUANTITY_DELIVER As String = "QuantityDeliver"
                    Public Const QUANTITY_INVOICED As String = "QuantityInvoiced"
                    Public Const QUANTITY_RETURNED As String = "QuantityReturned"
                    Public Const QUANTITY_INVOICE_ADJUSTMENT As String = "QuantityInvoiceAdjustment"
                    Public Const UNIT_COST As String = "UnitCost"
                    Public Const UNIT_COST_INCL As String = "UnitCostIncl"
                    Public Const COST As String = "Cost"
                    Public Const STOCK_VALUE As String = "StockValue"
                    ''' <summary>
                    ''' BASE_LANDED_COST and FOREIGN_LANDED_COST reuse the header's column names, so
                    ''' the same constant text names a header column in one view and a line column
                    ''' in another.
                    ''' </summary>
                    Public Const BASE_LANDED_COST As String = "BaseLandedCost"
                    Public Const FOREIGN_LANDED_COST As String = "ForeignLandedCost"
                    Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                    Public Const DISCOUNT As String = "Discount"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const TAX As String = "Tax"
                    ''' <summary>
                    ''' DELIVERY_DATE is a line column here and on invoice lines; credit lines
                    ''' declare none.
                    ''' </summary>
                    Public Const DELIVERY_DATE As String = "DeliveryDate"
                    Public Const NOTES As String = "Notes"
                    Public Const TOTAL As String = "Total"
                    Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                    Public Const FOREIGN_UNIT_COST_INCL As String = "ForeignUnitCostIncl"
                    Public Const FOREIGN_COST As String = "ForeignCost"
                    Public Const FOREIGN_STOCK_VALUE As String = "ForeignStockValue"
                    Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                    Public Const FOREIGN_TAX As String = "ForeignTax"
                    Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                    Public Const CUSTOM_FIELDS As String = "CustomFields"
                    Public Const COST_CENTRE_ID As String = "CostCentreId"
                    Public Const STAGE_ID As String = "StageId"
                    Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                    Public Const CHARGE As String = "Charge"
                    Public Const RECORD_STAMP As String = "RecordStamp"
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
                    Public Const LOCATION_CODE As String = "LocationCode"
                    Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                    Public Const PRICING_METHOD As String = "PricingMethod"
                    Public Const TAX_CODE_CODE As String = "TaxCodeCode"
                    Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
                    Public Const COST_CENTRE_CODE As String = "CostCentreCode"
                    Public Const COST_CENTRE_DESCRIPTION As String = "CostCentreDescription"
                    Public Const STAGE_CODE As String = "StageCode"
                    Public Const STAGE_DESCRIPTION As String = "StageDescription"
                    Public Const COST_CATEGORY_CODE As String = "CostCategoryCode"
                    Public Const COST_CATEGORY_DESCRIPTION As String = "CostCategoryDescription"
                    Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
                    Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"
                    Public Const PURCHASE_ORDER_NUMBER As String = "PurchaseOrderNumber"
                    Public Const PURCHASE_ORDER_REFERENCE As String = "PurchaseOrderReference"

                End Class

            End Class

            ''' <summary>
            ''' Invoice header view; it matches the credit header's columns, adds the landed-cost
            ''' set and BLOCK_INVOICE_PAYMENT.
            ''' </summary>
            Public Class PURCHASE_INVOICE_EXPANDED

                ''' <summary>
                ''' Object name for the invoice header view.
                ''' </summary>
                Public Const VIEW_NAME As String = "[cr].[PurchaseInvoiceExpanded]"

                ''' <summary>
                ''' Column names for the invoice header.
                ''' </summary>
                Public Class FIELDS

                    ''' <summary>
                    ''' Invoice key; the invoice line class declares the same value for its parent
                    ''' reference.
                    ''' </summary>
                    Public Const PURCHASE_INVOICE_ID As String = "PurchaseInvoiceId"
                    Public Const PURCHASE_INVOICE_NUMBER As String = "PurchaseInvoiceNumber"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    ''' <summary>
                    ''' As on credits, invoices carry an AGING_DATE separate from TRANSACTION_DATE.
                    ''' </summary>
                    Public Const AGING_DATE As String = "AgingDate"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const NOTES As String = "Notes"
                    Public Const TOTAL As String = "Total"
                    Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                    Public Const LANDED_COST_CALCULATION_METHOD_ID As String = "LandedCostCalculationMethodId"
                    Public Const LANDED_COST_CURRENCY_ID As String = "LandedCostCurrencyId"
                    Public Const BASE_LANDED_COST As String = "BaseLandedCost"
                    Public Const FOREIGN_LANDED_COST As String = "ForeignLandedCost"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                    Public Const CUSTOM_FIELDS As String = "CustomFields"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    Public Const SUPPLIER_CODE As String = "SupplierCode"
                    Public Const SUPPLIER_NAME As String = "SupplierName"
                    Public Const ORDER_SUPPLIER_CODE As String = "OrderSupplierCode"
                    Public Const ORDER_SUPPLIER_NAME As String = "OrderSupplierName"
                    Public Const INVOICE_SUPPLIER_CODE As String = "InvoiceSupplierCode"
                    Public Const INVOICE_SUPPLIER_NAME As String = "InvoiceSupplierName"
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                    ''' <summary>
                    ''' BLOCK_INVOICE_PAYMENT is declared only in this class.
                    ''' </summary>
                    Public Const BLOCK_INVOICE_PAYMENT As String = "BlockInvoicePayment"
                    Public Const HAS_DOCUMENT As String = "HasDocument"
                    Public Const SOURCE_ORDER_ID As String = "SourceOrderId"

                End Class

            End Class

            ''' <summary>
            ''' Invoice line view, sharing the line layout used by credits and deliveries with its
            ''' own quantity set.
            ''' </summary>
            Public Class PURCHASE_INVOICE_LINE_EXPANDED

                ''' <summary>
                ''' Object name for the invoice line view.
                ''' </summary>
                Public Const VIEW_NAME As String = "[cr].[PurchaseInvoiceLineExpanded]"

                ''' <summary>
                ''' Column names for invoice lines; their order here differs a little from the other
                ''' line classes, which has no effect because each constant is looked up by name.
                ''' </summary>
                Public Class FIELDS

                    Public Const PURCHASE_INVOICE_LINE_ID As String = "PurchaseInvoiceLineId"
                    Public Const PURCHASE_INVOICE_ID As String = "PurchaseInvoiceId"
                    Public Const PURCHASE_LINE_TYPE_ID As String = "PurchaseLineTypeId"
                    Public Const PURCHASE_LINE_TYPE As String = "PurchaseLineType"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const JOB_ID As String = "JobId"
                    Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                    Public Const FIXED_ASSET_CODE As String = "FixedAssetCode"
                    Public Const FIXED_ASSET_DESCRIPTION As String = "FixedAssetDescription"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const SOURCE_DOCUMENT_ID As String = "SourceDocumentId"
                    Public Const SOURCE_DOCUMENT_TYPE As String = "SourceDocumentType"
                    Public Const SOURCE_DOCUMENT_NUMBER As String = "SourceDocumentNumber"
                    Public Const SOURCE_LINE_ID As String = "SourceLineId"
                    Public Const SOURCE_ORDER_ID As String = "SourceOrderId"
                    Public Const SOURCE_ORDER_LINE_ID As String = "SourceOrderLineId"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const PRICING_METHOD_ID As String = "PricingMethodId"
                    Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                    Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                    ''' <summary>
                    ''' Invoice line quantities: ordered, to deliver, to invoice, already delivered,
                    ''' credited and returned; QUANTITY_DELIVER and QUANTITY_DELIVERED are different
                    ''' columns.
                    ''' </summary>
                    Public Const QUANTITY_ORDER As String = "QuantityOrder"
                    Public Const QUANTITY_DELIVER As String = "QuantityDeliver"
                    Public Const QUANTITY_INVOICE As String = "QuantityInvoice"
                    Public Const QUANTITY_DELIVERED As String = "QuantityDelivered"
                    Public Const QUANTITY_CREDITED As String = "QuantityCredited"
                    Public Const QUANTITY_RETURNED As String = "QuantityReturned"
                    Public Const UNIT_COST As String = "UnitCost"
                    Public Const COST As String = "Cost"
                    Public Const STOCK_VALUE As String = "StockValue"
                    Public Const UNIT_COST_INCL As String = "UnitCostIncl"
                    Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                    Public Const DISCOUNT As String = "Discount"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const TAX As String = "Tax"
                    Public Const DELIVERY_DATE As String = "DeliveryDate"
                    Public Const NOTES As String = "Notes"
                    Public Const TOTAL As String = "Total"
                    Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                    Public Const FOREIGN_UNIT_COST_INCL As String = "ForeignUnitCostIncl"
                    Public Const FOREIGN_COST As String = "ForeignCost"
                    Public Const FOREIGN_STOCK_VALUE As String = "ForeignStockValue"
                    Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                    Public Const FOREIGN_TAX As String = "ForeignTax"
                    Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                    Public Const CUSTOM_FIELDS As String = "CustomFields"
                    Public Const COST_CENTRE_ID As String = "CostCentreId"
                    Public Const STAGE_ID As String = "StageId"
                    Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                    Public Const CHARGE As String = "Charge"
                    Public Const RECORD_STAMP As String = "RecordStamp"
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
                    Public Const LOCATION_CODE As String = "LocationCode"
                    Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                    Public Const PRICING_METHOD As String = "PricingMethod"
                    Public Const TAX_CODE_CODE As String = "TaxCodeCode"
                    Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
                    Public Const COST_CENTRE_CODE As String = "CostCentreCode"
                    Public Const COST_CENTRE_DESCRIPTION As String = "CostCentreDescription"
                    Public Const STAGE_CODE As String = "StageCode"
                    Public Const STAGE_DESCRIPTION As String = "StageDescription"
                    Public Const COST_CATEGORY_CODE As String = "CostCategoryCode"
                    Public Const COST_CATEGORY_DESCRIPTION As String = "CostCategoryDescription"
                    Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
                    Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"
                    Public Const PURCHASE_ORDER_NUMBER As String = "PurchaseOrderNumber"
                    Public Const PURCHASE_ORDER_REFERENCE As String = "PurchaseOrderReference"

                End Class

            End Class

            ''' <summary>
            ''' Order header view; it adds ORDER_STATUS and declares neither AGING_DATE nor the
            ''' BATCH_NO, SEQUENCE_NO or AUDIT_NO columns of the other headers.
            ''' </summary>
            Public Class PURCHASE_ORDER_EXPANDED

                ''' <summary>
                ''' Object name for the order header view.
                ''' </summary>
                Public Const VIEW_NAME As String = "[cr].[PurchaseOrderExpanded]"

                ''' <summary>
                ''' Column names for the order header.
                ''' </summary>
                Public Class FIELDS

                    ''' <summary>
                    ''' Order key, and the order number next to it, which carries the same
                    ''' "PurchaseOrderNumber" value used on the line classes.
                    ''' </summary>
                    Public Const PURCHASE_ORDER_ID As String = "PurchaseOrderId"
                    Public Const PURCHASE_ORDER_NUMBER As String = "PurchaseOrderNumber"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const NOTES As String = "Notes"
                    Public Const AUTO_GENERATED As String = "AutoGenerated"
                    Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                    ''' <summary>
                    ''' ORDER_STATUS is declared only in this class.
                    ''' </summary>
                    Public Const ORDER_STATUS As String = "OrderStatus"
                    Public Const TOTAL As String = "Total"
                    Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                    Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                    Public Const CUSTOM_FIELDS As String = "CustomFields"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    Public Const SUPPLIER_CODE As String = "SupplierCode"
                    Public Const SUPPLIER_NAME As String = "SupplierName"
                    Public Const ORDER_SUPPLIER_CODE As String = "OrderSupplierCode"
                    Public Const ORDER_SUPPLIER_NAME As String = "OrderSupplierName"
                    Public Const INVOICE_SUPPLIER_CODE As String = "InvoiceSupplierCode"
                    Public Const INVOICE_SUPPLIER_NAME As String = "InvoiceSupplierName"
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                    Public Const LOCATION_CODE As String = "LocationCode"
                    Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                    Public Const HAS_DOCUMENT As String = "HasDocument"

                End Class

            End Class

            Partial Public Class PURCHASE_ORDER_LINE_EXPANDED

                ''' <summary>
                ''' This class is Partial, so any other declaration of
                ''' CR.VIEWS.PURCHASE_ORDER_LINE_EXPANDED merges with it, and VIEW_NAME must be
                ''' declared in only one of those parts or the build fails.
                ''' </summary>
                Public Const VIEW_NAME As String = "[cr].[PurchaseOrderLineExpanded]"

            End Class

        End Class

    End Class

End Namespace
