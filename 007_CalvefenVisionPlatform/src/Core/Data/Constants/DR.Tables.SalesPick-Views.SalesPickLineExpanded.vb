' Gives every sales-side table and view in the [dr] schema a compile-time name, so data code can
' build SQL text without typing identifiers by hand. Each object is a nested class reached by a
' path such as DR.TABLES.SALES_QUOTE.FIELDS.TOTAL: TABLE_NAME or VIEW_NAME holds the
' bracket-quoted, schema-qualified object name, and a FIELDS class holds bare column names.
' Nothing here runs or keeps state; callers only read the strings. Because the members are Const,
' their values are copied into each calling assembly when it compiles, so a changed value reaches
' another assembly only after that assembly is rebuilt. The option lines force explicit
' declarations, strict conversions and explicit types.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Core.Data.Constants

Partial Public Class DR

    Partial Public Class TABLES

        Partial Public Class SALES_PICK

            ''' <summary>
            ''' Column names for the pick header table. SALES_PICK_EXPANDED below repeats most of
            ''' these with the same strings, so a column renamed in the database may need changing
            ''' in both classes.
            ''' </summary>
            Public Class FIELDS
                Public Const SALES_PICK_ID As String = "SalesPickId"
                Public Const SALES_PICK_NUMBER As String = "SalesPickNumber"
                Public Const REFERENCE As String = "Reference"
                Public Const DESCRIPTION As String = "Description"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                ''' <summary>
                ''' The expanded view keeps this id and also adds a SalesPickStatus column, so code
                ''' that lists picks can show the status without a separate join.
                ''' </summary>
                Public Const STATUS_ID As String = "StatusId"
                ''' <summary>
                ''' PickerId, PickedUserId and PackedUserId are three separate user columns; the
                ''' expanded view gives each one its own username column.
                ''' </summary>
                Public Const PICKER_ID As String = "PickerId"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const RELEASED_DATE As String = "ReleasedDate"
                ''' <summary>
                ''' Only the table lists this column; SALES_PICK_EXPANDED has ReleasedDate but no
                ''' ReleasedUserId, so queries on the view cannot select it by these constants.
                ''' </summary>
                Public Const RELEASED_USER_ID As String = "ReleasedUserId"
                Public Const PICKED_DATE As String = "PickedDate"
                Public Const PICKED_USER_ID As String = "PickedUserId"
                Public Const PACKED_DATE As String = "PackedDate"
                Public Const PACKED_USER_ID As String = "PackedUserId"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const NOTES As String = "Notes"

                ''' <summary>
                ''' The same five audit names appear in many classes below as separate constants, so
                ''' changing one class's value leaves the others as they are.
                ''' </summary>
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                ''' <summary>
                ''' SALES_PICK_EXPANDED lists no RecordStamp, so anything that needs this column for
                ''' a pick must read it through the table's constants.
                ''' </summary>
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class

        End Class

        ''' <summary>
        ''' Pick line table. TABLE_NAME already carries the schema and brackets and can go into SQL
        ''' text as it is; the FIELDS values carry no brackets, so any quoting of column names is
        ''' left to the code that builds the statement.
        ''' </summary>
        Public Class SALES_PICK_LINE
            Public Const TABLE_NAME As String = "[dr].[SalesPickLine]"

            Public Class FIELDS
                Public Const SALES_PICK_LINE_ID As String = "SalesPickLineId"
                ''' <summary>
                ''' Same string as the header's SALES_PICK_ID, which lets a join between the two
                ''' tables use one name on both sides.
                ''' </summary>
                Public Const SALES_PICK_ID As String = "SalesPickId"
                Public Const LINE_NO As String = "LineNo"
                Public Const SOURCE_ORDER_ID As String = "SourceOrderId"
                Public Const SOURCE_ORDER_LINE_ID As String = "SourceOrderLineId"
                ''' <summary>
                ''' Four quantity columns sit side by side; their values differ only in suffix, for
                ''' example "QuantityToPick" against "QuantityPick", so use the constant rather than
                ''' retyping the text.
                ''' </summary>
                Public Const QUANTITY_TO_PICK As String = "QuantityToPick"
                Public Const QUANTITY_PICK As String = "QuantityPick"
                Public Const QUANTITY_DELIVERED As String = "QuantityDelivered"
                Public Const QUANTITY_ALLOCATED_BY_PICK As String = "QuantityAllocatedByPick"
                ''' <summary>
                ''' Picked and Packed are columns of their own, separate from the quantity columns
                ''' above.
                ''' </summary>
                Public Const PICKED As String = "Picked"
                Public Const SHORTAGE_REASON As String = "ShortageReason"
                Public Const PACKED As String = "Packed"
                Public Const NOTES As String = "Notes"
                Public Const RECORD_STAMP As String = "RecordStamp"
                ''' <summary>
                ''' Declared after RECORD_STAMP. The order of constants has no effect, because each
                ''' one is used by name.
                ''' </summary>
                Public Const BASE_QUANTITY_MANUFACTURE As String = "BaseQuantityManufacture"
            End Class

        End Class

        ''' <summary>
        ''' Sales quote header. Its amounts come in pairs such as Total and ForeignTotal, next to
        ''' CurrencyId and exchange-rate columns, so code that reads an amount must pick the column
        ''' that matches the currency it wants.
        ''' </summary>
        Public Class SALES_QUOTE
            Public Const TABLE_NAME As String = "[dr].[SalesQuote]"

            Public Class FIELDS
                Public Const SALES_QUOTE_ID As String = "SalesQuoteId"
                Public Const SALES_QUOTE_NUMBER As String = "SalesQuoteNumber"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const SALES_QUOTE_STATUS_ID As String = "SalesQuoteStatusId"
                Public Const REFERENCE As String = "Reference"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                ''' <summary>
                ''' Total and ForeignTotal are separate columns; choosing one constant never selects
                ''' the other.
                ''' </summary>
                Public Const TOTAL As String = "Total"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const NOTES As String = "Notes"
                Public Const CURRENCY_ID As String = "CurrencyId"
                ''' <summary>
                ''' ExchangeRateIsFixed, ExchangeRate and SystemExchangeRate are three distinct
                ''' columns. The strings do not say how they relate, so code should name the one it
                ''' needs.
                ''' </summary>
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                ''' <summary>
                ''' The CustomFields column name; the strings give no shape for its content.
                ''' </summary>
                Public Const CUSTOM_FIELDS As String = "CustomFields"

                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class

        End Class

        ''' <summary>
        ''' Extended-property table for quotes. Its only named column is ObjectId, and the four
        ''' extended-property classes here all use that same string.
        ''' </summary>
        Public Class SALES_QUOTE_EXTENDED_PROPERTY

            Public Const TABLE_NAME As String = "[dr].[SalesQuoteExtendedProperty]"

            Public Class FIELDS

                Public Const OBJECT_ID As String = "ObjectId"

            End Class

        End Class

        ''' <summary>
        ''' Quote line table. SalesQuoteId links each row to its header, and the row has several
        ''' item key columns (account, product, assembly, job, service request, structured product)
        ''' beside SalesLineTypeId.
        ''' </summary>
        Public Class SALES_QUOTE_LINE
            Public Const TABLE_NAME As String = "[dr].[SalesQuoteLine]"

            Public Class FIELDS
                Public Const SALES_QUOTE_LINE_ID As String = "SalesQuoteLineId"
                Public Const SALES_QUOTE_ID As String = "SalesQuoteId"
                Public Const SALES_LINE_TYPE_ID As String = "SalesLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const ASSEMBLY_ID As String = "AssemblyId"
                Public Const JOB_ID As String = "JobId"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                Public Const LINE_NO As String = "LineNo"
                ''' <summary>
                ''' Four SourceDocument and SourceLine columns record where the line came from; the
                ''' return line table has the same four and adds SourceOrderId and
                ''' SourceOrderLineId.
                ''' </summary>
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
                ''' <summary>
                ''' UnitOfMeasureFactor is stored beside UnitOfMeasureId, so both columns are there
                ''' to read together.
                ''' </summary>
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                Public Const QUANTITY As String = "Quantity"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                ''' <summary>
                ''' Unit charge comes as UnitCharge and UnitChargeIncl. The foreign block below also
                ''' has ForeignChargeIncl, which has no base-currency partner among these constants.
                ''' </summary>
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
                ''' Foreign-currency amounts, one per base amount above, plus ForeignChargeIncl.
                ''' </summary>
                Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "ForeignUnitChargeIncl"
                Public Const FOREIGN_CHARGE As String = "ForeignCharge"
                Public Const FOREIGN_CHARGE_INCL As String = "ForeignChargeIncl"
                Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

        ''' <summary>
        ''' Extended-property table for quote lines; like its header version, it names only
        ''' ObjectId.
        ''' </summary>
        Public Class SALES_QUOTE_LINE_EXTENDED_PROPERTY

            Public Const TABLE_NAME As String = "[dr].[SalesQuoteLineExtendedProperty]"

            Public Class FIELDS

                Public Const OBJECT_ID As String = "ObjectId"

            End Class

        End Class

        ''' <summary>
        ''' Sales representative master table: code, name, active flag, commission method, and
        ''' address and contact columns.
        ''' </summary>
        Public Class SALES_REPRESENTATIVE
            Public Const TABLE_NAME As String = "[dr].[SalesRepresentative]"

            Public Class FIELDS
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const CODE As String = "Code"
                Public Const NAME As String = "Name"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const COMMISSION_METHOD_ID As String = "CommissionMethodId"
                Public Const STREET As String = "Street"
                Public Const SUBURB As String = "Suburb"
                ''' <summary>
                ''' The brackets around STATE only escape the Visual Basic identifier. The constant
                ''' is still named STATE and its value is "State".
                ''' </summary>
                Public Const [STATE] As String = "State"
                Public Const POST_CODE As String = "PostCode"
                Public Const COUNTRY As String = "Country"
                Public Const TELEPHONE1 As String = "Telephone1"
                Public Const TELEPHONE2 As String = "Telephone2"
                Public Const FAX As String = "Fax"
                Public Const EMAIL As String = "Email"

                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class
        End Class

        ''' <summary>
        ''' Commission rows: each has its own key plus SalesRepresentativeId, so one representative
        ''' can own several rows, each with a TargetAmount and CommissionPercentage.
        ''' </summary>
        Public Class SALES_REPRESENTATIVE_COMMISSION
            Public Const TABLE_NAME As String = "[dr].[SalesRepresentativeCommission]"

            Public Class FIELDS
                Public Const SALES_REPRESENTATIVE_COMMISSION_ID As String = "SalesRepresentativeCommissionId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const TARGET_AMOUNT As String = "TargetAmount"
                Public Const COMMISSION_PERCENTAGE As String = "CommissionPercentage"

            End Class

        End Class

        ''' <summary>
        ''' Receipt header. Rounding, change and surcharge amounts each come as a base column and a
        ''' Foreign column.
        ''' </summary>
        Public Class RECEIPT
            Public Const TABLE_NAME As String = "[dr].[Receipt]"

            Public Class FIELDS
                Public Const RECEIPT_ID As String = "ReceiptId"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const RECEIPT_NUMBER As String = "ReceiptNumber"
                Public Const REFERENCE As String = "Reference"
                ''' <summary>
                ''' SourceId and SourceTransactionTypeId are stored as a pair, so reading one
                ''' without the other gives an id without its type column.
                ''' </summary>
                Public Const SOURCE_ID As String = "SourceId"
                Public Const SOURCE_TRANSACTION_TYPE_ID As String = "SourceTransactionTypeId"
                ''' <summary>
                ''' MachineName and UserName are text columns stored beside the UserId key.
                ''' </summary>
                Public Const MACHINE_NAME As String = "MachineName"
                Public Const USER_NAME As String = "UserName"
                Public Const USER_ID As String = "UserId"
                Public Const TOTAL As String = "Total"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const ROUNDING As String = "Rounding"
                Public Const FOREIGN_ROUNDING As String = "ForeignRounding"
                Public Const CHANGE As String = "Change"
                Public Const FOREIGN_CHANGE As String = "ForeignChange"
                Public Const SURCHARGE As String = "Surcharge"
                Public Const FOREIGN_SURCHARGE As String = "ForeignSurcharge"
                Public Const SURCHARGE_TAX As String = "SurchargeTax"
                Public Const FOREIGN_SURCHARGE_TAX As String = "ForeignSurchargeTax"
                ''' <summary>
                ''' BatchNo, SequenceNo and AuditNo also appear in SALES_RETURN with the same
                ''' strings.
                ''' </summary>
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

        ''' <summary>
        ''' Receipt line table. Each row points to its header through ReceiptId and has its own
        ''' currency and exchange-rate columns beside the amount columns.
        ''' </summary>
        Public Class RECEIPT_LINE
            Public Const TABLE_NAME As String = "[dr].[ReceiptLine]"

            Public Class FIELDS
                Public Const RECEIPT_LINE_ID As String = "ReceiptLineId"
                Public Const RECEIPT_ID As String = "ReceiptId"
                Public Const PAY_PROCESS_DEFAULT_ID As String = "PayProcessDefaultId"
                Public Const PAYMENT_TYPE_ID As String = "PaymentTypeId"
                Public Const AMOUNT As String = "Amount"
                Public Const SURCHARGE As String = "Surcharge"
                Public Const SURCHARGE_TAX As String = "SurchargeTax"
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const FOREIGN_AMOUNT As String = "ForeignAmount"
                Public Const FOREIGN_SURCHARGE As String = "ForeignSurcharge"
                Public Const FOREIGN_SURCHARGE_TAX As String = "ForeignSurchargeTax"
                ''' <summary>
                ''' Cheque, payee, bank and authorization columns are all on the one line table,
                ''' beside PaymentTypeId.
                ''' </summary>
                Public Const CHEQUE_NUMBER As String = "ChequeNumber"
                Public Const PAYEE As String = "Payee"
                Public Const BANK_NAME As String = "BankName"
                Public Const BANK_BRANCH_NUMBER As String = "BankBranchNumber"
                Public Const AUTHORIZATION_NUMBER As String = "AuthorizationNumber"
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class

        End Class

        Public Class SALES_RETURN
            Public Const TABLE_NAME As String = "[dr].[SalesReturn]"

            Public Class FIELDS
                Public Const SALES_RETURN_ID As String = "SalesReturnId"
                Public Const SALES_RETURN_NUMBER As String = "SalesReturnNumber"
                ''' <summary>
                ''' Three customer columns for separate roles; a plain CustomerId is also declared
                ''' further down, after the audit block.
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
                Public Const LOCATION_ID As String = "LocationId"
                Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                Public Const NOTES As String = "Notes"
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                Public Const AUTO_GENERATED As String = "AutoGenerated"
                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const AUDIT_NO As String = "AuditNo"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"

                ''' <summary>
                ''' Declared after the audit block. Its value "CustomerId" is a column distinct from
                ''' the three role-specific customer columns above.
                ''' </summary>
                Public Const CUSTOMER_ID As String = "CustomerId"

            End Class

        End Class

        ''' <summary>
        ''' Extended-property table for returns, again with only ObjectId.
        ''' </summary>
        Public Class SALES_RETURN_EXTENDED_PROPERTY

            Public Const TABLE_NAME As String = "[dr].[SalesReturnExtendedProperty]"

            Public Class FIELDS

                Public Const OBJECT_ID As String = "ObjectId"

            End Class

        End Class

        ''' <summary>
        ''' Sales return line table. Beyond the quote line columns it has MeterBillingLineId, the
        ''' source order pair, three return quantities and ForeignUnitCost.
        ''' </summary>
        Public Class SALES_RETURN_LINE
            Public Const TABLE_NAME As String = "[dr].[SalesReturnLine]"

            Public Class FIELDS
                Public Const SALES_RETURN_LINE_ID As String = "SalesReturnLineId"
                Public Const SALES_RETURN_ID As String = "SalesReturnId"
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
                ''' QuantityReturn, QuantityBackorder and QuantityCredited take the place of the
                ''' single Quantity column used by quote and template lines.
                ''' </summary>
                Public Const QUANTITY_RETURN As String = "QuantityReturn"
                Public Const QUANTITY_BACKORDER As String = "QuantityBackorder"
                Public Const QUANTITY_CREDITED As String = "QuantityCredited"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const UNIT_CHARGE_INCL As String = "UnitChargeIncl"
                Public Const CHARGE As String = "Charge"
                ''' <summary>
                ''' UnitCost has a foreign partner, ForeignUnitCost, in this class only; the quote
                ''' line declares UnitCost with no foreign partner.
                ''' </summary>
                Public Const UNIT_COST As String = "UnitCost"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const DISCOUNT As String = "Discount"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const TAX As String = "Tax"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const NOTES As String = "Notes"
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

        ''' <summary>
        ''' Extended-property table for return lines, naming only ObjectId.
        ''' </summary>
        Public Class SALES_RETURN_LINE_EXTENDED_PROPERTY

            Public Const TABLE_NAME As String = "[dr].[SalesReturnLineExtendedProperty]"

            Public Class FIELDS

                Public Const OBJECT_ID As String = "ObjectId"

            End Class

        End Class

        ''' <summary>
        ''' Sales template header. It lists ForeignTotal with no Total and has no TransactionDate or
        ''' UserId, but it adds IsFixedPrice and IsActive.
        ''' </summary>
        Public Class SALES_TEMPLATE
            Public Const TABLE_NAME As String = "[dr].[SalesTemplate]"

            Public Class FIELDS
                Public Const SALES_TEMPLATE_ID As String = "SalesTemplateId"
                Public Const SALES_TEMPLATE_NUMBER As String = "SalesTemplateNumber"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const DESCRIPTION As String = "Description"
                Public Const REFERENCE As String = "Reference"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                Public Const NOTES As String = "Notes"
                Public Const CURRENCY_ID As String = "CurrencyId"
                ''' <summary>
                ''' IsFixedPrice is declared only in this class.
                ''' </summary>
                Public Const IS_FIXED_PRICE As String = "IsFixedPrice"
                Public Const IS_ACTIVE As String = "IsActive"

                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class

        End Class

        ''' <summary>
        ''' Template line table. Its amount columns all carry the Foreign prefix, and it has
        ''' DiscountPercentage and TaxCodeId but no Discount or Tax column.
        ''' </summary>
        Public Class SALES_TEMPLATE_LINE
            Public Const TABLE_NAME As String = "[dr].[SalesTemplateLine]"

            Public Class FIELDS
                Public Const SALES_TEMPLATE_LINE_ID As String = "SalesTemplateLineId"
                Public Const SALES_TEMPLATE_ID As String = "SalesTemplateId"
                Public Const SALES_LINE_TYPE_ID As String = "SalesLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const JOB_ID As String = "JobId"
                Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                Public Const LINE_NO As String = "LineNo"
                Public Const DESCRIPTION As String = "Description"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                ''' <summary>
                ''' Quantity is a single column here, as on quote lines.
                ''' </summary>
                Public Const QUANTITY As String = "Quantity"
                Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "ForeignUnitChargeIncl"
                Public Const FOREIGN_CHARGE As String = "ForeignCharge"
                Public Const FOREIGN_CHARGE_INCL As String = "ForeignChargeIncl"
                Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const NOTES As String = "Notes"
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class

        End Class

        ''' <summary>
        ''' Special price header. StartDate and EndDate are declared after the audit block, and that
        ''' order has no effect on use.
        ''' </summary>
        Public Class SPECIAL_PRICE
            Public Const TABLE_NAME As String = "[dr].[SpecialPrice]"

            Public Class FIELDS
                Public Const SPECIAL_PRICE_ID As String = "SpecialPriceId"
                Public Const TITLE As String = "Title"
                Public Const DESCRIPTION As String = "Description"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const SPECIAL_PRICE_TYPE_ID As String = "SpecialPriceTypeId"

                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"

                Public Const START_DATE As String = "StartDate"
                Public Const END_DATE As String = "EndDate"

            End Class

        End Class

        ''' <summary>
        ''' Detail rows of a special price. Each row has CustomerType and ProductType beside several
        ''' customer keys (customer, group, sort code) and product keys (product, group, sort code,
        ''' structure); these strings do not decide which key applies.
        ''' </summary>
        Public Class SPECIAL_PRICE_DETAIL
            Public Const TABLE_NAME As String = "[dr].[SpecialPriceDetail]"

            Public Class FIELDS
                Public Const SPECIAL_PRICE_DETAIL_ID As String = "SpecialPriceDetailId"
                Public Const SPECIAL_PRICE_ID As String = "SpecialPriceId"
                Public Const CUSTOMER_TYPE As String = "CustomerType"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const CUSTOMER_GROUP_ID As String = "CustomerGroupId"
                Public Const PRODUCT_TYPE As String = "ProductType"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const PRODUCT_GROUP_ID As String = "ProductGroupId"
                Public Const QUANTITY As String = "Quantity"
                ''' <summary>
                ''' The column names Quantity and Value appear together in this detail class.
                ''' </summary>
                Public Const VALUE As String = "Value"
                Public Const CUSTOMER_SORT_CODE_ID As String = "CustomerSortCodeId"
                Public Const PRODUCT_SORT_CODE_ID As String = "ProductSortCodeId"
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                ''' <summary>
                ''' StructureId and ProductStructureId are two separate columns next to
                ''' StructuredProductId.
                ''' </summary>
                Public Const STRUCTURE_ID As String = "StructureId"
                Public Const PRODUCT_STRUCTURE_ID As String = "ProductStructureId"

            End Class

        End Class

        ''' <summary>
        ''' Statement archive rows keyed by customer and statement date, with FileData and the
        ''' Printed, Emailed and EmailAddress columns.
        ''' </summary>
        Public Class STATEMENT_ARCHIVE
            Public Const TABLE_NAME As String = "[dr].[StatementArchive]"

            Public Class FIELDS
                Public Const STATEMENT_ARCHIVE_ID As String = "StatementArchiveId"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const STATEMENT_DATE As String = "StatementDate"
                Public Const FILE_DATA As String = "FileData"
                Public Const PRINTED As String = "Printed"
                Public Const EMAILED As String = "Emailed"
                Public Const EMAIL_ADDRESS As String = "EmailAddress"

            End Class

        End Class

        ''' <summary>
        ''' Territory table: code, description, active flag and the usual audit columns.
        ''' </summary>
        Public Class TERRITORY
            Public Const TABLE_NAME As String = "[dr].[Territory]"

            Public Class FIELDS
                Public Const TERRITORY_ID As String = "TerritoryId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const IS_ACTIVE As String = "IsActive"

                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"

            End Class

        End Class

    End Class

    Partial Public Class VIEWS

        ''' <summary>
        ''' Views use VIEW_NAME where tables use TABLE_NAME, so code that looks for one constant
        ''' name will not find the other. The fields pair each id with extra name columns, such as
        ''' CustomerId with Customer and CustomerName.
        ''' </summary>
        Public Class CUSTOMER_CONTRACT_EXPORT
            Public Const VIEW_NAME As String = "[dr].[CustomerContractExport]"

            Public Class FIELDS
                Public Const CUSTOMER_CONTRACT_ID As String = "CustomerContractId"
                Public Const CODE As String = "Code"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const CUSTOMER As String = "Customer"
                Public Const CUSTOMER_NAME As String = "CustomerName"
                Public Const CONTRACT_ID As String = "ContractId"
                Public Const CONTRACT As String = "Contract"
                Public Const CONTRACT_DESCRIPTION As String = "ContractDescription"

                ''' <summary>
                ''' StartDate and EndDate come last; these two strings are the same ones
                ''' SPECIAL_PRICE uses.
                ''' </summary>
                Public Const START_DATE As String = "StartDate"
                Public Const END_DATE As String = "EndDate"

            End Class

        End Class

        ''' <summary>
        ''' Export view for customer delivery methods. Each row pairs a customer with a delivery
        ''' method and carries AccountNumber and Priority.
        ''' </summary>
        Public Class CUSTOMER_DELIVERY_METHOD_EXPORT
            Public Const VIEW_NAME As String = "[dr].[CustomerDeliveryMethodExport]"

            Public Class FIELDS
                Public Const CUSTOMER_DELIVERY_METHOD_ID As String = "CustomerDeliveryMethodId"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const CUSTOMER As String = "Customer"
                Public Const CUSTOMER_NAME As String = "CustomerName"
                Public Const DELIVERY_METHOD_ID As String = "DeliveryMethodId"
                Public Const DELIVERY_METHOD As String = "DeliveryMethod"
                Public Const DELIVERY_METHOD_DESCRIPTION As String = "DeliveryMethodDescription"
                Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                Public Const PRIORITY As String = "Priority"

            End Class

        End Class

        ''' <summary>
        ''' Expanded pick view. It repeats most SALES_PICK header columns but lists no
        ''' ReleasedUserId or RecordStamp, and it adds a status column, three username columns and
        ''' HasDocument.
        ''' </summary>
        Public Class SALES_PICK_EXPANDED
            Public Const VIEW_NAME As String = "[dr].[SalesPickExpanded]"

            Public Class FIELDS
                Public Const SALES_PICK_ID As String = "SalesPickId"
                Public Const SALES_PICK_NUMBER As String = "SalesPickNumber"
                Public Const REFERENCE As String = "Reference"
                Public Const DESCRIPTION As String = "Description"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const STATUS_ID As String = "StatusId"
                Public Const PICKER_ID As String = "PickerId"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const RELEASED_DATE As String = "ReleasedDate"
                Public Const PICKED_DATE As String = "PickedDate"
                Public Const PICKED_USER_ID As String = "PickedUserId"
                Public Const PACKED_DATE As String = "PackedDate"
                Public Const PACKED_USER_ID As String = "PackedUserId"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const NOTES As String = "Notes"

                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"

                ''' <summary>
                ''' The columns from here down are declared only for the view. The table's FIELDS
                ''' class has none of them, so they can be selected only through VIEW_NAME.
                ''' </summary>
                Public Const SALES_PICK_STATUS As String = "SalesPickStatus"
                Public Const PICKER_USERNAME As String = "PickerUsername"
                Public Const PICKED_USERNAME As String = "PickedUsername"
                Public Const PACKED_USERNAME As String = "PackedUsername"
                ''' <summary>
                ''' HasDocument is declared only in this view class.
                ''' </summary>
                Public Const HAS_DOCUMENT As String = "HasDocument"

            End Class

        End Class

        Partial Public Class SALES_PICK_LINE_EXPANDED
            ''' <summary>
            ''' The view name for expanded pick lines. The class is Partial, so all of its
            ''' declarations compile into one type, and member names must be unique across them.
            ''' </summary>
            Public Const VIEW_NAME As String = "[dr].[SalesPickLineExpanded]"
        End Class

    End Class

End Class

End Namespace
