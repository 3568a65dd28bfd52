' Holds string constants that name database tables and their columns for the sales tables declared
' below: credit, delivery, invoice and order, their lines, their extended-property tables, a batch
' release table and pick. The names are reached as DR.TABLES.<table>.TABLE_NAME and
' DR.TABLES.<table>.FIELDS.<column>, and VB prefixes this namespace with the project's root
' namespace. The classes hold no state and no methods; they only group Const values, which VB
' treats as Shared. The compiler copies each value into every caller at build time, so other
' projects see a changed value only after they are rebuilt. A mistyped constant name fails to
' compile, while a wrong string value shows only when the column or table is looked up at run
' time.
Namespace Core.Data.Constants
Partial Public Class DR


    Partial Public Class TABLES

        Partial Public Class SALES_CREDIT

            ''' <summary>
            ''' Column-name constants for the SALES_CREDIT table. In this declaration SALES_CREDIT
            ''' holds only this FIELDS class. Because the class is Partial, the compiler merges it
            ''' with any other declaration of SALES_CREDIT in the project into one type, so a member
            ''' added there must not reuse a name declared here.
            ''' </summary>
            Public Class FIELDS
                ''' <summary>
                ''' Holds the same string, "SalesCreditId", as
                ''' SALES_CREDIT_LINE.FIELDS.SALES_CREDIT_ID. The two are separate constants, so
                ''' renaming the column means editing both to keep them equal.
                ''' </summary>
                Public Const SALES_CREDIT_ID As String = "SalesCreditId"
                Public Const SALES_CREDIT_NUMBER As String = "SalesCreditNumber"
                ''' <summary>
                ''' ORDER_CUSTOMER_ID, DELIVERY_CUSTOMER_ID, INVOICE_CUSTOMER_ID and CUSTOMER_ID
                ''' further down are four distinct column names. Choosing the wrong one still
                ''' compiles and simply addresses a different column.
                ''' </summary>
                Public Const ORDER_CUSTOMER_ID As String = "OrderCustomerId"
                Public Const DELIVERY_CUSTOMER_ID As String = "DeliveryCustomerId"
                Public Const INVOICE_CUSTOMER_ID As String = "InvoiceCustomerId"
                Public Const REFERENCE As String = "Reference"
                ''' <summary>
                ''' TRANSACTION_DATE and AGING_DATE name two separate date columns. The invoice
                ''' header has both of them as well; the delivery and order headers have
                ''' TRANSACTION_DATE with DELIVERY_DATE instead.
                ''' </summary>
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const AGING_DATE As String = "AgingDate"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                ''' <summary>
                ''' This value, "DiscountPercentage", matches the line-level DISCOUNT_PERCENTAGE in
                ''' SALES_CREDIT_LINE.FIELDS. Many values here repeat across classes in the same way
                ''' (TOTAL, NOTES, LOCATION_ID and others). If two FIELDS classes are both brought
                ''' in with Imports, an unqualified TOTAL becomes ambiguous and will not compile, so
                ''' write the table class in front of the constant.
                ''' </summary>
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const TOTAL As String = "Total"
                ''' <summary>
                ''' Pairs with TOTAL above as a second column: "Total" and "ForeignTotal" are
                ''' separate names, and each needs its own constant.
                ''' </summary>
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                Public Const CUSTOMER_NAME As String = "CustomerName"
                ''' <summary>
                ''' STREET through COUNTRY, with CUSTOMER_NAME and TAX_NUMBER, form a block of
                ''' address-style columns. The same block, with the same string values, appears in
                ''' SALES_INVOICE.FIELDS.
                ''' </summary>
                Public Const STREET As String = "Street"
                Public Const SUBURB As String = "Suburb"
                Public Const STATE As String = "State"
                Public Const POST_CODE As String = "PostCode"
                Public Const COUNTRY As String = "Country"
                Public Const TAX_NUMBER As String = "TaxNumber"
                Public Const NOTES As String = "Notes"
                Public Const CURRENCY_ID As String = "CurrencyId"
                ''' <summary>
                ''' EXCHANGE_RATE_IS_FIXED, EXCHANGE_RATE and SYSTEM_EXCHANGE_RATE are three
                ''' separate columns. Identical trios appear in the delivery, invoice and order
                ''' header classes.
                ''' </summary>
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                ''' <summary>
                ''' "CustomFields" is one column name, not a prefix for a group of columns.
                ''' </summary>
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const AUDIT_NO As String = "AuditNo"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                ''' <summary>
                ''' RECORD_STAMP with the value "RecordStamp" appears in each header and line FIELDS
                ''' class in this file. Only the extended-property classes and the batch release
                ''' class lack it.
                ''' </summary>
                Public Const RECORD_STAMP As String = "RecordStamp"
                Public Const CUSTOMER_ID As String = "CustomerId"
            End Class
        End Class

        ''' <summary>
        ''' The extended-property classes all follow this shape: a TABLE_NAME plus a FIELDS class
        ''' with the single OBJECT_ID constant, whose value is "ObjectId" in every one. Eight such
        ''' classes are declared here, one for each of the credit, delivery, invoice and order
        ''' headers and their lines.
        ''' </summary>
        Public Class SALES_CREDIT_EXTENDED_PROPERTY
            ''' <summary>
            ''' The value is schema-qualified as dr and bracket-delimited in T-SQL style, so it can
            ''' go into SQL text as it is. Wrapping it in brackets a second time would produce a
            ''' different, invalid identifier.
            ''' </summary>
            Public Const TABLE_NAME As String = "[dr].[SalesCreditExtendedProperty]"
            Public Class FIELDS
                ''' <summary>
                ''' Unlike TABLE_NAME, field constants carry no brackets and no schema or table
                ''' prefix. Any code that builds SQL text from them has to add its own quoting or
                ''' qualification.
                ''' </summary>
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class

        ''' <summary>
        ''' Column names for the credit line table, alongside its bracketed, schema-qualified
        ''' TABLE_NAME.
        ''' </summary>
        Public Class SALES_CREDIT_LINE
            Public Const TABLE_NAME As String = "[dr].[SalesCreditLine]"
            Public Class FIELDS
                Public Const SALES_CREDIT_LINE_ID As String = "SalesCreditLineId"
                Public Const SALES_CREDIT_ID As String = "SalesCreditId"
                ''' <summary>
                ''' SALES_LINE_TYPE_ID is followed by a run of separate reference columns: account,
                ''' product, assembly, job, service request, structured product and meter billing
                ''' line. The same run, in the same order, appears in the delivery, invoice and
                ''' order line classes.
                ''' </summary>
                Public Const SALES_LINE_TYPE_ID As String = "SalesLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const ASSEMBLY_ID As String = "AssemblyId"
                Public Const JOB_ID As String = "JobId"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                Public Const METER_BILLING_LINE_ID As String = "MeterBillingLineId"
                ''' <summary>
                ''' The value is "LineNo", a bare column name like every other FIELDS constant here.
                ''' </summary>
                Public Const LINE_NO As String = "LineNo"
                ''' <summary>
                ''' Credit, delivery and invoice lines each declare six source columns: document id,
                ''' type and number, line id, order id and order line id. The order line class
                ''' declares only the first four.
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
                ''' QUANTITY_RETURN and QUANTITY_RETURNED differ by two letters but name different
                ''' columns ("QuantityReturn" and "QuantityReturned"). Check the constant name
                ''' carefully before using it.
                ''' </summary>
                Public Const QUANTITY_CREDIT As String = "QuantityCredit"
                Public Const QUANTITY_RETURN As String = "QuantityReturn"
                Public Const QUANTITY_BACKORDER As String = "QuantityBackorder"
                Public Const QUANTITY_RETURNED As String = "QuantityReturned"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const UNIT_CHARGE_INCL As String = "UnitChargeIncl"
                Public Const CHARGE As String = "Charge"
                Public Const UNIT_COST As String = "UnitCost"
                ''' <summary>
                ''' CREDITED_COST and RETURNED_COST have Foreign-prefixed partners further down,
                ''' FOREIGN_CREDITED_COST and FOREIGN_RETURNED_COST.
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
                ''' The Foreign-prefixed block largely repeats the base money column names with
                ''' "Foreign" in front. For example, UNIT_CHARGE "UnitCharge" pairs with
                ''' FOREIGN_UNIT_CHARGE "ForeignUnitCharge".
                ''' </summary>
                Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "ForeignUnitChargeIncl"
                Public Const FOREIGN_CHARGE As String = "ForeignCharge"
                ''' <summary>
                ''' FOREIGN_CHARGE_INCL has no CHARGE_INCL partner in this class. Code that pairs
                ''' base and Foreign names one to one has to handle this constant separately; the
                ''' delivery, invoice and order line classes have the same pattern.
                ''' </summary>
                Public Const FOREIGN_CHARGE_INCL As String = "ForeignChargeIncl"
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_CREDITED_COST As String = "ForeignCreditedCost"
                Public Const FOREIGN_RETURNED_COST As String = "ForeignReturnedCost"
                Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

        Public Class SALES_CREDIT_LINE_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[dr].[SalesCreditLineExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class

        ''' <summary>
        ''' Column names for the delivery header table. Beside the common header columns it adds
        ''' DELIVERY_METHOD_ID, AUTO_GENERATED and SIGNATURE.
        ''' </summary>
        Public Class SALES_DELIVERY
            Public Const TABLE_NAME As String = "[dr].[SalesDelivery]"
            Public Class FIELDS
                Public Const SALES_DELIVERY_ID As String = "SalesDeliveryId"
                Public Const SALES_DELIVERY_NUMBER As String = "SalesDeliveryNumber"
                Public Const ORDER_CUSTOMER_ID As String = "OrderCustomerId"
                Public Const DELIVERY_CUSTOMER_ID As String = "DeliveryCustomerId"
                Public Const INVOICE_CUSTOMER_ID As String = "InvoiceCustomerId"
                Public Const REFERENCE As String = "Reference"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const TOTAL As String = "Total"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                Public Const DELIVERY_METHOD_ID As String = "DeliveryMethodId"
                Public Const NOTES As String = "Notes"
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
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const CUSTOMER_ID As String = "CustomerId"
                ''' <summary>
                ''' The value is "Signature". The invoice and order header classes declare the same
                ''' constant with the same value.
                ''' </summary>
                Public Const SIGNATURE As String = "Signature"
            End Class
        End Class

        Public Class SALES_DELIVERY_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[dr].[SalesDeliveryExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class

        ''' <summary>
        ''' Column names for the delivery line table. Its SALES_DELIVERY_ID value matches
        ''' SALES_DELIVERY.FIELDS.SALES_DELIVERY_ID ("SalesDeliveryId"), and the two must be changed
        ''' together.
        ''' </summary>
        Public Class SALES_DELIVERY_LINE
            Public Const TABLE_NAME As String = "[dr].[SalesDeliveryLine]"
            Public Class FIELDS
                Public Const SALES_DELIVERY_LINE_ID As String = "SalesDeliveryLineId"
                Public Const SALES_DELIVERY_ID As String = "SalesDeliveryId"
                Public Const SALES_LINE_TYPE_ID As String = "SalesLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const ASSEMBLY_ID As String = "AssemblyId"
                Public Const JOB_ID As String = "JobId"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                Public Const METER_BILLING_LINE_ID As String = "MeterBillingLineId"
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
                ''' QUANTITY_ORDER, QUANTITY_DELIVER, QUANTITY_RETURNED and QUANTITY_INVOICED mix
                ''' present and past forms. Each is a distinct column, so the exact form matters
                ''' when picking one.
                ''' </summary>
                Public Const QUANTITY_ORDER As String = "QuantityOrder"
                Public Const QUANTITY_DELIVER As String = "QuantityDeliver"
                Public Const QUANTITY_RETURNED As String = "QuantityReturned"
                Public Const QUANTITY_INVOICED As String = "QuantityInvoiced"
                ''' <summary>
                ''' The value is "BaseQuantityManufacture". The invoice line class declares it too.
                ''' </summary>
                Public Const BASE_QUANTITY_MANUFACTURE As String = "BaseQuantityManufacture"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const UNIT_CHARGE_INCL As String = "UnitChargeIncl"
                Public Const CHARGE As String = "Charge"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const DISCOUNT As String = "Discount"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const TAX As String = "Tax"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const NOTES As String = "Notes"
                Public Const PRIORITY As String = "Priority"
                ''' <summary>
                ''' SOURCE_FROM_LOCATION_ID, SOURCE_FROM_QUANTITY and SOURCE_FROM_PRODUCT_CHOICE_ID
                ''' are distinct from the SOURCE_* document columns above. The invoice line class
                ''' repeats this trio with the same values.
                ''' </summary>
                Public Const SOURCE_FROM_LOCATION_ID As String = "SourceFromLocationId"
                Public Const SOURCE_FROM_QUANTITY As String = "SourceFromQuantity"
                Public Const SOURCE_FROM_PRODUCT_CHOICE_ID As String = "SourceFromProductChoiceId"
                Public Const TOTAL As String = "Total"
                Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "ForeignUnitChargeIncl"
                Public Const FOREIGN_CHARGE As String = "ForeignCharge"
                Public Const FOREIGN_CHARGE_INCL As String = "ForeignChargeIncl"
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

        Public Class SALES_DELIVERY_LINE_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[dr].[SalesDeliveryLineExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class

        ''' <summary>
        ''' Column names for the invoice header table. It has DELIVERY_DATE and AGING_DATE,
        ''' DELIVERY_METHOD_ID, the address-style block shared with SALES_CREDIT, and SIGNATURE.
        ''' </summary>
        Public Class SALES_INVOICE
            Public Const TABLE_NAME As String = "[dr].[SalesInvoice]"
            Public Class FIELDS
                Public Const SALES_INVOICE_ID As String = "SalesInvoiceId"
                Public Const SALES_INVOICE_NUMBER As String = "SalesInvoiceNumber"
                Public Const ORDER_CUSTOMER_ID As String = "OrderCustomerId"
                Public Const DELIVERY_CUSTOMER_ID As String = "DeliveryCustomerId"
                Public Const INVOICE_CUSTOMER_ID As String = "InvoiceCustomerId"
                Public Const REFERENCE As String = "Reference"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const AGING_DATE As String = "AgingDate"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const TOTAL As String = "Total"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                Public Const DELIVERY_METHOD_ID As String = "DeliveryMethodId"
                ''' <summary>
                ''' Same values as the CUSTOMER_NAME to TAX_NUMBER run in SALES_CREDIT.FIELDS. These
                ''' are separate constants, so a change to one class does not reach the other.
                ''' </summary>
                Public Const CUSTOMER_NAME As String = "CustomerName"
                Public Const STREET As String = "Street"
                Public Const SUBURB As String = "Suburb"
                Public Const STATE As String = "State"
                Public Const POST_CODE As String = "PostCode"
                Public Const COUNTRY As String = "Country"
                Public Const TAX_NUMBER As String = "TaxNumber"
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
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const SIGNATURE As String = "Signature"
            End Class
        End Class

        Public Class SALES_INVOICE_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[dr].[SalesInvoiceExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class

        ''' <summary>
        ''' Column names for the invoice line table. Its SALES_INVOICE_ID value, "SalesInvoiceId",
        ''' matches the header's SALES_INVOICE_ID and must stay equal to it.
        ''' </summary>
        Public Class SALES_INVOICE_LINE
            Public Const TABLE_NAME As String = "[dr].[SalesInvoiceLine]"
            Public Class FIELDS
                Public Const SALES_INVOICE_LINE_ID As String = "SalesInvoiceLineId"
                Public Const SALES_INVOICE_ID As String = "SalesInvoiceId"
                Public Const SALES_LINE_TYPE_ID As String = "SalesLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const ASSEMBLY_ID As String = "AssemblyId"
                Public Const JOB_ID As String = "JobId"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                Public Const METER_BILLING_LINE_ID As String = "MeterBillingLineId"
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
                ''' This class has both present and past forms of the same word as separate columns:
                ''' QUANTITY_DELIVER and QUANTITY_DELIVERED. It also has QUANTITY_INVOICE, whereas
                ''' the delivery and order line classes use QUANTITY_INVOICED.
                ''' </summary>
                Public Const QUANTITY_ORDER As String = "QuantityOrder"
                Public Const QUANTITY_DELIVER As String = "QuantityDeliver"
                Public Const QUANTITY_INVOICE As String = "QuantityInvoice"
                Public Const QUANTITY_DELIVERED As String = "QuantityDelivered"
                Public Const QUANTITY_CREDITED As String = "QuantityCredited"
                Public Const QUANTITY_RETURNED As String = "QuantityReturned"
                Public Const BASE_QUANTITY_MANUFACTURE As String = "BaseQuantityManufacture"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const UNIT_CHARGE_INCL As String = "UnitChargeIncl"
                Public Const CHARGE As String = "Charge"
                Public Const UNIT_COST As String = "UnitCost"
                ''' <summary>
                ''' INVOICED_COST and DELIVERED_COST pair with FOREIGN_INVOICED_COST and
                ''' FOREIGN_DELIVERED_COST further down.
                ''' </summary>
                Public Const INVOICED_COST As String = "InvoicedCost"
                Public Const DELIVERED_COST As String = "DeliveredCost"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const DISCOUNT As String = "Discount"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const TAX As String = "Tax"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const NOTES As String = "Notes"
                Public Const PRIORITY As String = "Priority"
                Public Const SOURCE_FROM_LOCATION_ID As String = "SourceFromLocationId"
                Public Const SOURCE_FROM_QUANTITY As String = "SourceFromQuantity"
                Public Const SOURCE_FROM_PRODUCT_CHOICE_ID As String = "SourceFromProductChoiceId"
                Public Const TOTAL As String = "Total"
                Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "ForeignUnitChargeIncl"
                Public Const FOREIGN_CHARGE As String = "ForeignCharge"
                Public Const FOREIGN_CHARGE_INCL As String = "ForeignChargeIncl"
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_INVOICED_COST As String = "ForeignInvoicedCost"
                Public Const FOREIGN_DELIVERED_COST As String = "ForeignDeliveredCost"
                Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

        Public Class SALES_INVOICE_LINE_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[dr].[SalesInvoiceLineExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class

        ''' <summary>
        ''' Column names for the order header table. Besides the common header columns it has
        ''' ORDER_STATUS, AUTO_GENERATED and SIGNATURE.
        ''' </summary>
        Public Class SALES_ORDER
            Public Const TABLE_NAME As String = "[dr].[SalesOrder]"
            Public Class FIELDS
                Public Const SALES_ORDER_ID As String = "SalesOrderId"
                Public Const SALES_ORDER_NUMBER As String = "SalesOrderNumber"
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
                Public Const LOCATION_ID As String = "LocationId"
                Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                Public Const DELIVERY_METHOD_ID As String = "DeliveryMethodId"
                Public Const NOTES As String = "Notes"
                Public Const AUTO_GENERATED As String = "AutoGenerated"
                Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                ''' <summary>
                ''' The value is "OrderStatus", and this constant is declared only in the order
                ''' header class.
                ''' </summary>
                Public Const ORDER_STATUS As String = "OrderStatus"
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
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const SIGNATURE As String = "Signature"
            End Class
        End Class

        Public Class SALES_ORDER_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[dr].[SalesOrderExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class

        ''' <summary>
        ''' Column names for the order line table. It carries the most quantity columns in the file,
        ''' in plain and Base-prefixed forms.
        ''' </summary>
        Public Class SALES_ORDER_LINE
            Public Const TABLE_NAME As String = "[dr].[SalesOrderLine]"
            Public Class FIELDS
                Public Const SALES_ORDER_LINE_ID As String = "SalesOrderLineId"
                Public Const SALES_ORDER_ID As String = "SalesOrderId"
                Public Const SALES_LINE_TYPE_ID As String = "SalesLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const ASSEMBLY_ID As String = "AssemblyId"
                Public Const JOB_ID As String = "JobId"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                Public Const METER_BILLING_LINE_ID As String = "MeterBillingLineId"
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
                ''' Every quantity name here is in past form: ordered, delivered, invoiced,
                ''' returned, credited, allocated. QUANTITY_ALLOCATE on the next line breaks that
                ''' pattern.
                ''' </summary>
                Public Const QUANTITY_ORDERED As String = "QuantityOrdered"
                Public Const QUANTITY_DELIVERED As String = "QuantityDelivered"
                Public Const QUANTITY_INVOICED As String = "QuantityInvoiced"
                Public Const QUANTITY_RETURNED As String = "QuantityReturned"
                Public Const QUANTITY_CREDITED As String = "QuantityCredited"
                ''' <summary>
                ''' QUANTITY_ALLOCATED ("QuantityAllocated") and QUANTITY_ALLOCATE
                ''' ("QuantityAllocate") differ by one letter yet name two separate columns. A slip
                ''' between them still compiles.
                ''' </summary>
                Public Const QUANTITY_ALLOCATED As String = "QuantityAllocated"
                Public Const QUANTITY_ALLOCATE As String = "QuantityAllocate"
                ''' <summary>
                ''' Six Base-prefixed constants mirror QUANTITY_ORDERED, DELIVERED, INVOICED,
                ''' RETURNED, CREDITED and ALLOCATED. No BASE_QUANTITY_ALLOCATE is declared to go
                ''' with QUANTITY_ALLOCATE.
                ''' </summary>
                Public Const BASE_QUANTITY_ORDERED As String = "BaseQuantityOrdered"
                Public Const BASE_QUANTITY_DELIVERED As String = "BaseQuantityDelivered"
                Public Const BASE_QUANTITY_INVOICED As String = "BaseQuantityInvoiced"
                Public Const BASE_QUANTITY_RETURNED As String = "BaseQuantityReturned"
                Public Const BASE_QUANTITY_CREDITED As String = "BaseQuantityCredited"
                Public Const BASE_QUANTITY_ALLOCATED As String = "BaseQuantityAllocated"
                ''' <summary>
                ''' The value is "ReserveDate", and this constant is declared only in the order line
                ''' class.
                ''' </summary>
                Public Const RESERVE_DATE As String = "ReserveDate"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const UNIT_CHARGE_INCL As String = "UnitChargeIncl"
                Public Const CHARGE As String = "Charge"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const DISCOUNT As String = "Discount"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const TAX As String = "Tax"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const NOTES As String = "Notes"
                Public Const PRIORITY As String = "Priority"
                Public Const TOTAL As String = "Total"
                Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "ForeignUnitChargeIncl"
                Public Const FOREIGN_CHARGE As String = "ForeignCharge"
                Public Const FOREIGN_CHARGE_INCL As String = "ForeignChargeIncl"
                Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const RECORD_STAMP As String = "RecordStamp"
                ''' <summary>
                ''' SALES_ACCRUAL_BALANCE and IS_LINE_OUTSTANDING are the last two constants in this
                ''' class, and only this class declares them.
                ''' </summary>
                Public Const SALES_ACCRUAL_BALANCE As String = "SalesAccrualBalance"
                Public Const IS_LINE_OUTSTANDING As String = "IsLineOutstanding"
            End Class
        End Class

        Public Class SALES_ORDER_LINE_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[dr].[SalesOrderLineExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class

        ''' <summary>
        ''' The batch release table class has four columns: USER_ID, SALES_ORDER_LINE_ID,
        ''' QUANTITY_TO_PICK and SELECTED. Its SALES_ORDER_LINE_ID value matches
        ''' SALES_ORDER_LINE.FIELDS.SALES_ORDER_LINE_ID ("SalesOrderLineId").
        ''' </summary>
        Public Class SALES_ORDER_LINE_BATCH_RELEASE
            Public Const TABLE_NAME As String = "[dr].[SalesOrderLineBatchRelease]"
            Public Class FIELDS
                Public Const USER_ID As String = "UserId"
                Public Const SALES_ORDER_LINE_ID As String = "SalesOrderLineId"
                Public Const QUANTITY_TO_PICK As String = "QuantityToPick"
                Public Const SELECTED As String = "Selected"
            End Class
        End Class

        Partial Public Class SALES_PICK
            ''' <summary>
            ''' In this declaration SALES_PICK holds only its bracketed, schema-qualified table
            ''' name. Being Partial, it merges with any other SALES_PICK declaration in the project,
            ''' so no member there may reuse the name TABLE_NAME.
            ''' </summary>
            Public Const TABLE_NAME As String = "[dr].[SalesPick]"
        End Class

    End Class

End Class
End Namespace
