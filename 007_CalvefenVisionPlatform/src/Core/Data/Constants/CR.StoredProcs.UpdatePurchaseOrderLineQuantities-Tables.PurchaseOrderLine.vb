' Holds SQL Server identifiers as string constants under CR, grouped by what they name.
' STORED_PROCS has routine and parameter names, and TABLES has table and column names, with one
' nested class per procedure or table. A caller gets a value by its full path:
' CR.TABLES.PURCHASE_ORDER.FIELDS.RECORD_STAMP gives "RecordStamp". Table and routine names carry
' the schema and square brackets, as in "[cr].[PurchaseOrder]". Column names are bare, and
' parameter names start with @. Nothing here holds state or runs code; the nested classes only
' scope the constants so that equal names in different tables or procedures do not clash.
Namespace Core.Data.Constants
Partial Public Class CR
    Partial Public Class STORED_PROCS
        Partial Public Class UPDATE_PURCHASE_ORDER_LINE_QUANTITIES
            ''' <summary>
            ''' Parameter names for the quantity-update procedure. Each value keeps the leading @
            ''' because T-SQL uses that marker for a procedure's parameters, so the strings match
            ''' the names the procedure declares. A caller can use them as the ParameterName of each
            ''' command parameter.
            ''' </summary>
            Public Class PARAMETERS
                ''' <summary>
                ''' These are Const strings, so the compiler copies their values into every place
                ''' that uses them. If a value changes here, code in another assembly keeps the old
                ''' string until that assembly is rebuilt.
                ''' </summary>
                Public Const PURCHASE_ORDER_LINE_ID As String = "@PurchaseOrderLineId"
                ''' <summary>
                ''' The quantity parameters are named after the PurchaseInvoiceLine columns
                ''' QuantityDelivered, QuantityInvoiced and QuantityReturned, and the
                ''' PurchaseCreditLine column QuantityCredit. Tying them together is left to the
                ''' procedure.
                ''' </summary>
                Public Const QUANTITY_DELIVERED As String = "@QuantityDelivered"
                Public Const QUANTITY_INVOICED As String = "@QuantityInvoiced"
                Public Const QUANTITY_RETURNED As String = "@QuantityReturned"
                Public Const QUANTITY_CREDITED As String = "@QuantityCredited"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' Routine name and parameters for the purchase-return-line update. Because the routine
        ''' name and its parameters sit in one class, code that calls the procedure can take
        ''' everything from one path, CR.STORED_PROCS.UPDATE_PURCHASE_RETURN_LINE.
        ''' </summary>
        Public Class UPDATE_PURCHASE_RETURN_LINE
            ''' <summary>
            ''' Written as schema and routine, both bracketed, so it can go straight into a
            ''' command's text or be used as a stored-procedure command name without quoting. Square
            ''' brackets are SQL Server's quoting for identifiers.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[cr].[updatePurchaseReturnLine]"

            ''' <summary>
            ''' This PARAMETERS class has the same name as the one above but is a different nested
            ''' type. Qualify it through its procedure class, or an Imports of the wrong parent will
            ''' pick the other one.
            ''' </summary>
            Public Class PARAMETERS
                Public Const PURCHASE_RETURN_LINE_ID As String = "@PurchaseReturnLineId"
                Public Const QUANTITY_CREDITED As String = "@QuantityCredited"
                ''' <summary>
                ''' STOCK_VALUE and FOREIGN_STOCK_VALUE are passed as two parameters. The procedure
                ''' receives both values and does not derive one from the other through any name
                ''' here.
                ''' </summary>
                Public Const STOCK_VALUE As String = "@StockValue"
                Public Const FOREIGN_STOCK_VALUE As String = "@ForeignStockValue"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

    End Class

    Partial Public Class TABLES
        ''' <summary>
        ''' Constants for the Address table. TABLE_NAME includes schema and brackets, and FIELDS
        ''' holds the bare column names. Each table class below follows this pattern, so a query
        ''' builder can join TABLE_NAME with FIELDS values in the same way for any table.
        ''' </summary>
        Public Class ADDRESS
            Public Const TABLE_NAME As String = "[cr].[Address]"
            ''' <summary>
            ''' FIELDS values have no brackets or table prefix. Any quoting or aliasing a query
            ''' needs must be added where the string is used, not here.
            ''' </summary>
            Public Class FIELDS
                Public Const ADDRESS_ID As String = "AddressId"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const ADDRESS_TYPE_ID As String = "AddressTypeId"
                Public Const STREET As String = "Street"
                Public Const SUBURB As String = "Suburb"
                ''' <summary>
                ''' The square brackets only escape the VB identifier. Callers write
                ''' ADDRESS.FIELDS.STATE, and the value is the plain column name "State" with no
                ''' brackets.
                ''' </summary>
                Public Const [STATE] As String = "State"
                Public Const POST_CODE As String = "PostCode"
                Public Const COUNTRY As String = "Country"
            End Class
        End Class

        ''' <summary>
        ''' Column names for ApprovalGroup. It has the
        ''' CreatedBy/CreatedOn/LastModifiedBy/LastModifiedOn audit set, which also appears on the
        ''' purchase document headers below.
        ''' </summary>
        Public Class APPROVAL_GROUP
            Public Const TABLE_NAME As String = "[cr].[ApprovalGroup]"
            Public Class FIELDS
                Public Const APPROVAL_GROUP_ID As String = "ApprovalGroupId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const IS_ACTIVE As String = "IsActive"
                ''' <summary>
                ''' MINIMUM_THRESHOLD names the group's threshold column. Only the column name lives
                ''' here; no value or comparison is defined.
                ''' </summary>
                Public Const MINIMUM_THRESHOLD As String = "MinimumThreshold"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
            End Class
        End Class

        ''' <summary>
        ''' Column names for ApprovalGroupLimit. APPROVAL_GROUP_ID has the same value,
        ''' "ApprovalGroupId", as the key column in APPROVAL_GROUP.FIELDS, so a join can use one
        ''' constant for both sides.
        ''' </summary>
        Public Class APPROVAL_GROUP_LIMIT
            Public Const TABLE_NAME As String = "[cr].[ApprovalGroupLimit]"

            Public Class FIELDS
                Public Const APPROVAL_GROUP_LIMIT_ID As String = "ApprovalGroupLimitId"
                Public Const APPROVAL_GROUP_ID As String = "ApprovalGroupId"
                Public Const IS_REQUIRED As String = "IsRequired"
                Public Const LIMIT As String = "Limit"
                Public Const USER_ID As String = "UserId"
            End Class
        End Class

        ''' <summary>
        ''' Column names for ApprovalGroupUser, a table holding an ApprovalGroupId and a UserId
        ''' under its own ApprovalGroupUserId key. Both foreign columns share their names with
        ''' ApprovalGroupLimit.
        ''' </summary>
        Public Class APPROVAL_GROUP_USER
            Public Const TABLE_NAME As String = "[cr].[ApprovalGroupUser]"
            Public Class FIELDS
                Public Const APPROVAL_GROUP_USER_ID As String = "ApprovalGroupUserId"
                Public Const APPROVAL_GROUP_ID As String = "ApprovalGroupId"
                Public Const USER_ID As String = "UserId"
            End Class
        End Class

        ''' <summary>
        ''' Column names for BankAccount. No id column of its own is listed; the only id column
        ''' given is SupplierId, with the same value as the SupplierId constants in other tables.
        ''' </summary>
        Public Class BANK_ACCOUNT
            Public Const TABLE_NAME As String = "[cr].[BankAccount]"
            Public Class FIELDS
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const BANK_NAME As String = "BankName"
                Public Const BRANCH_NAME As String = "BranchName"
                Public Const BANK_BRANCH_NUMBER As String = "BankBranchNumber"
                Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                Public Const ACCOUNT_NAME As String = "AccountName"
                Public Const PAYEE_REFERENCE As String = "PayeeReference"
                ''' <summary>
                ''' IBAN and SWIFT keep the all-capital names used for the columns, unlike the
                ''' mixed-case names around them. Column-name matching that is case-sensitive must
                ''' use these exact strings.
                ''' </summary>
                Public Const IBAN As String = "IBAN"
                Public Const SWIFT As String = "SWIFT"
            End Class
        End Class

        ''' <summary>
        ''' Column names for Contact. It is linked by SupplierId, and flags such as SendStatement
        ''' and IsPrimary appear as separate columns.
        ''' </summary>
        Public Class CONTACT
            Public Const TABLE_NAME As String = "[cr].[Contact]"
            Public Class FIELDS
                Public Const CONTACT_ID As String = "ContactId"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const SALUTATION As String = "Salutation"
                Public Const FIRST_NAME As String = "FirstName"
                Public Const LAST_NAME As String = "LastName"
                ''' <summary>
                ''' Bracketed for the same reason as STATE above: the brackets escape the identifier
                ''' in VB, and the value stays "Position".
                ''' </summary>
                Public Const [POSITION] As String = "Position"
                Public Const TELEPHONE As String = "Telephone"
                Public Const MOBILE As String = "Mobile"
                Public Const FAX As String = "Fax"
                Public Const EMAIL As String = "Email"
                Public Const SEND_STATEMENT As String = "SendStatement"
                Public Const IS_PRIMARY As String = "IsPrimary"
            End Class
        End Class

        ''' <summary>
        ''' Column names for ContactDocumentOption, which pairs a ContactId with a TransactionTypeId
        ''' under its own id column.
        ''' </summary>
        Public Class CONTACT_DOCUMENT_OPTION
            Public Const TABLE_NAME As String = "[cr].[ContactDocumentOption]"
            Public Class FIELDS
                Public Const CONTACT_DOCUMENT_OPTION_ID As String = "ContactDocumentOptionId"
                Public Const CONTACT_ID As String = "ContactId"
                Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
            End Class
        End Class

        ''' <summary>
        ''' Column names for the Defaults table, which stores option key/value pairs rather than one
        ''' column per setting, plus a RecordStamp.
        ''' </summary>
        Public Class DEFAULTS
            Public Const TABLE_NAME As String = "[cr].[Defaults]"
            Public Class FIELDS
                ''' <summary>
                ''' OPTION_KEY and OPTION_VALUE are the only data columns listed, so a lookup here
                ''' selects by key and reads the value as stored.
                ''' </summary>
                Public Const OPTION_KEY As String = "OptionKey"
                Public Const OPTION_VALUE As String = "OptionValue"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

        ''' <summary>
        ''' Column names for Offset. Each row refers to two transaction ids and records Amount,
        ''' BaseAmount and separate UnRealisedGain and UnRealisedLoss columns.
        ''' </summary>
        Public Class OFFSET
            Public Const TABLE_NAME As String = "[cr].[Offset]"

            Public Class FIELDS
                Public Const OFFSET_ID As String = "OffsetId"
                ''' <summary>
                ''' TRANSACTION_ID1 and TRANSACTION_ID2 differ only by the trailing digit, and the
                ''' values keep that digit. Swapping them changes which column a query reads.
                ''' </summary>
                Public Const TRANSACTION_ID1 As String = "TransactionId1"
                Public Const TRANSACTION_ID2 As String = "TransactionId2"
                Public Const AMOUNT As String = "Amount"
                Public Const BASE_AMOUNT As String = "BaseAmount"
                ''' <summary>
                ''' The UN_REALISED_ prefix follows the column spelling "UnRealised" exactly.
                ''' Building the name from a different spelling would not match.
                ''' </summary>
                Public Const UN_REALISED_GAIN As String = "UnRealisedGain"
                Public Const UN_REALISED_LOSS As String = "UnRealisedLoss"
                Public Const OFFSET_DATE As String = "OffsetDate"
                Public Const USER_NAME As String = "UserName"
                Public Const ENTRY_TIME As String = "EntryTime"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

        ''' <summary>
        ''' Column names for the PurchaseCredit header. It shares most columns with the other
        ''' purchase document headers below, such as SupplierId, TransactionDate, Total/ForeignTotal
        ''' and the exchange-rate columns, but it also has AgingDate.
        ''' </summary>
        Public Class PURCHASE_CREDIT
            Public Const TABLE_NAME As String = "[cr].[PurchaseCredit]"
            Public Class FIELDS
                Public Const PURCHASE_CREDIT_ID As String = "PurchaseCreditId"
                Public Const PURCHASE_CREDIT_NUMBER As String = "PurchaseCreditNumber"
                Public Const SUPPLIER_ID As String = "SupplierId"
                ''' <summary>
                ''' SUPPLIER_ID, ORDER_SUPPLIER_ID and INVOICE_SUPPLIER_ID are three distinct
                ''' columns on the same row. They recur with the same values on the delivery,
                ''' invoice and order headers.
                ''' </summary>
                Public Const ORDER_SUPPLIER_ID As String = "OrderSupplierId"
                Public Const INVOICE_SUPPLIER_ID As String = "InvoiceSupplierId"
                Public Const REFERENCE As String = "Reference"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const AGING_DATE As String = "AgingDate"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const NOTES As String = "Notes"
                Public Const TOTAL As String = "Total"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CURRENCY_ID As String = "CurrencyId"
                ''' <summary>
                ''' EXCHANGE_RATE_IS_FIXED, EXCHANGE_RATE and SYSTEM_EXCHANGE_RATE are separate
                ''' columns, so a row can store an entered rate beside the system rate.
                ''' </summary>
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                ''' <summary>
                ''' CUSTOM_FIELDS is a single column name. Any structure inside that column is not
                ''' defined by these constants.
                ''' </summary>
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const AUDIT_NO As String = "AuditNo"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                ''' <summary>
                ''' RECORD_STAMP closes the header's column list. The same "RecordStamp" name is
                ''' used by Defaults, Offset and each purchase header and line table here.
                ''' </summary>
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

        ''' <summary>
        ''' The extended-property table for purchase credits lists only ObjectId. The four other
        ''' *_EXTENDED_PROPERTY classes list the same single column.
        ''' </summary>
        Public Class PURCHASE_CREDIT_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[cr].[PurchaseCreditExtendedProperty]"
            Public Class FIELDS
                ''' <summary>
                ''' Each ObjectId constant has the same value, but it is reached through its own
                ''' table class, so code stays tied to the table it queries.
                ''' </summary>
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class

        ''' <summary>
        ''' Column names for PurchaseCreditLine. The line refers back to its header through
        ''' PurchaseCreditId and records its source through the SourceDocument*, SourceLine*,
        ''' SourceOrder* columns.
        ''' </summary>
        Public Class PURCHASE_CREDIT_LINE
            Public Const TABLE_NAME As String = "[cr].[PurchaseCreditLine]"
            Public Class FIELDS
                Public Const PURCHASE_CREDIT_LINE_ID As String = "PurchaseCreditLineId"
                Public Const PURCHASE_CREDIT_ID As String = "PurchaseCreditId"
                ''' <summary>
                ''' PURCHASE_LINE_TYPE_ID sits beside several optional target ids (AccountId,
                ''' ProductId, JobId, FixedAssetId, ServiceRequestId, StructuredProductId). The same
                ''' set appears on the delivery and invoice lines.
                ''' </summary>
                Public Const PURCHASE_LINE_TYPE_ID As String = "PurchaseLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const JOB_ID As String = "JobId"
                Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                ''' <summary>
                ''' The value "LineNo" is also a BASIC keyword, but as a string it has no effect in
                ''' VB. Any quoting it needs in SQL must be applied where it is used, since FIELDS
                ''' values carry no brackets.
                ''' </summary>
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
                ''' This credit line uses QuantityCredit, QuantityReturn, QuantityBackorder and
                ''' QuantityReturned. The two return names differ by a trailing "ed" and are
                ''' separate columns, so pick the one the query needs.
                ''' </summary>
                Public Const QUANTITY_CREDIT As String = "QuantityCredit"
                Public Const QUANTITY_RETURN As String = "QuantityReturn"
                Public Const QUANTITY_BACKORDER As String = "QuantityBackorder"
                Public Const QUANTITY_RETURNED As String = "QuantityReturned"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const UNIT_COST_INCL As String = "UnitCostIncl"
                Public Const COST As String = "Cost"
                Public Const COST_INCL As String = "CostIncl"
                ''' <summary>
                ''' Amount columns here come in base and foreign pairs: UnitCost/ForeignUnitCost,
                ''' UnitCostIncl/ForeignUnitCostIncl, Cost/ForeignCost, CostIncl/ForeignCostIncl,
                ''' StockValue/ForeignStockValue, Discount/ForeignDiscount, Tax/ForeignTax and
                ''' Total/ForeignTotal. A change to one column name usually means checking its pair.
                ''' </summary>
                Public Const STOCK_VALUE As String = "StockValue"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const DISCOUNT As String = "Discount"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const TAX As String = "Tax"
                Public Const NOTES As String = "Notes"
                Public Const TOTAL As String = "Total"
                ''' <summary>
                ''' The FOREIGN_ constants start the foreign half of the pairs listed at STOCK_VALUE
                ''' above. Their order matches the base columns, except that no foreign column is
                ''' listed for DiscountPercentage.
                ''' </summary>
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_UNIT_COST_INCL As String = "ForeignUnitCostIncl"
                Public Const FOREIGN_COST As String = "ForeignCost"
                Public Const FOREIGN_COST_INCL As String = "ForeignCostIncl"
                Public Const FOREIGN_STOCK_VALUE As String = "ForeignStockValue"
                Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const COST_CENTRE_ID As String = "CostCentreId"
                Public Const STAGE_ID As String = "StageId"
                Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                ''' <summary>
                ''' CHARGE has no foreign counterpart in this list, unlike the amount columns above
                ''' it.
                ''' </summary>
                Public Const CHARGE As String = "Charge"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

        ''' <summary>
        ''' Extended-property table for purchase credit lines. Like the header version, it lists
        ''' only ObjectId.
        ''' </summary>
        Public Class PURCHASE_CREDIT_LINE_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[cr].[PurchaseCreditLineExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class

        Public Class PURCHASE_DELIVERY
            Public Const TABLE_NAME As String = "[cr].[PurchaseDelivery]"
            Public Class FIELDS
                Public Const PURCHASE_DELIVERY_ID As String = "PurchaseDeliveryId"
                Public Const PURCHASE_DELIVERY_NUMBER As String = "PurchaseDeliveryNumber"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const ORDER_SUPPLIER_ID As String = "OrderSupplierId"
                Public Const INVOICE_SUPPLIER_ID As String = "InvoiceSupplierId"
                Public Const REFERENCE As String = "Reference"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const AUTO_GENERATED As String = "AutoGenerated"
                Public Const NOTES As String = "Notes"
                Public Const TOTAL As String = "Total"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                ''' <summary>
                ''' The landed-cost columns come as a calculation method id, a currency id and a
                ''' base/foreign pair. The PurchaseInvoice header below repeats all four with the
                ''' same values.
                ''' </summary>
                Public Const LANDED_COST_CALCULATION_METHOD_ID As String = "LandedCostCalculationMethodId"
                Public Const LANDED_COST_CURRENCY_ID As String = "LandedCostCurrencyId"
                Public Const BASE_LANDED_COST As String = "BaseLandedCost"
                Public Const FOREIGN_LANDED_COST As String = "ForeignLandedCost"
                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                Public Const DELIVERY_METHOD_ID As String = "DeliveryMethodId"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const AUDIT_NO As String = "AuditNo"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                ''' <summary>
                ''' Unlike most headers, this list puts RECORD_STAMP before DISCOUNT_PERCENTAGE,
                ''' ORDER_NUMBER and ORDER_REFERENCE. Order here has no effect; callers select
                ''' columns by name.
                ''' </summary>
                Public Const RECORD_STAMP As String = "RecordStamp"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const ORDER_NUMBER As String = "OrderNumber"
                Public Const ORDER_REFERENCE As String = "OrderReference"
            End Class
        End Class

        ''' <summary>
        ''' Extended-property table for deliveries, again with ObjectId as its only listed column.
        ''' </summary>
        Public Class PURCHASE_DELIVERY_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[cr].[PurchaseDeliveryExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class

        ''' <summary>
        ''' Column names for PurchaseDeliveryLine. It shares the target ids, source columns and
        ''' base/foreign amount pairs with the credit and invoice lines, and adds landed-cost and
        ''' adjustment columns.
        ''' </summary>
        Public Class PURCHASE_DELIVERY_LINE
            Public Const TABLE_NAME As String = "[cr].[PurchaseDeliveryLine]"
            Public Class FIELDS
                Public Const PURCHASE_DELIVERY_LINE_ID As String = "PurchaseDeliveryLineId"
                Public Const PURCHASE_DELIVERY_ID As String = "PurchaseDeliveryId"
                Public Const PURCHASE_LINE_TYPE_ID As String = "PurchaseLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
                Public Const JOB_ID As String = "JobId"
                Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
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
                ''' The delivery line tracks QuantityOrder and QuantityDeliver alongside
                ''' QuantityInvoiced and QuantityReturned. The past-tense names are separate columns
                ''' from the present-tense ones.
                ''' </summary>
                Public Const QUANTITY_ORDER As String = "QuantityOrder"
                Public Const QUANTITY_DELIVER As String = "QuantityDeliver"
                Public Const QUANTITY_INVOICED As String = "QuantityInvoiced"
                Public Const QUANTITY_RETURNED As String = "QuantityReturned"
                ''' <summary>
                ''' QUANTITY_INVOICE_ADJUSTMENT appears only on the delivery line among the tables
                ''' here.
                ''' </summary>
                Public Const QUANTITY_INVOICE_ADJUSTMENT As String = "QuantityInvoiceAdjustment"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const UNIT_COST_INCL As String = "UnitCostIncl"
                Public Const COST As String = "Cost"
                Public Const COST_INCL As String = "CostIncl"
                Public Const STOCK_VALUE As String = "StockValue"
                ''' <summary>
                ''' BaseLandedCost and ForeignLandedCost repeat the header's landed-cost pair at
                ''' line level, and LandedCharge is a single column with no foreign pair.
                ''' </summary>
                Public Const BASE_LANDED_COST As String = "BaseLandedCost"
                Public Const FOREIGN_LANDED_COST As String = "ForeignLandedCost"
                Public Const LANDED_CHARGE As String = "LandedCharge"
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
                Public Const FOREIGN_COST_INCL As String = "ForeignCostIncl"
                Public Const FOREIGN_STOCK_VALUE As String = "ForeignStockValue"
                Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const COST_CENTRE_ID As String = "CostCentreId"
                Public Const STAGE_ID As String = "StageId"
                Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                ''' <summary>
                ''' CHARGE here and LANDED_CHARGE above are different columns, "Charge" and
                ''' "LandedCharge". Code that reads charges must name the one it means.
                ''' </summary>
                Public Const CHARGE As String = "Charge"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

        ''' <summary>
        ''' Extended-property table for delivery lines, listing only ObjectId.
        ''' </summary>
        Public Class PURCHASE_DELIVERY_LINE_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[cr].[PurchaseDeliveryLineExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class

        ''' <summary>
        ''' Column names for the PurchaseInvoice header. It combines the delivery header's
        ''' DeliveryDate and landed-cost columns with the credit header's AgingDate, and adds
        ''' BlockInvoicePayment.
        ''' </summary>
        Public Class PURCHASE_INVOICE
            Public Const TABLE_NAME As String = "[cr].[PurchaseInvoice]"
            Public Class FIELDS
                Public Const PURCHASE_INVOICE_ID As String = "PurchaseInvoiceId"
                Public Const PURCHASE_INVOICE_NUMBER As String = "PurchaseInvoiceNumber"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const ORDER_SUPPLIER_ID As String = "OrderSupplierId"
                Public Const INVOICE_SUPPLIER_ID As String = "InvoiceSupplierId"
                Public Const REFERENCE As String = "Reference"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const AGING_DATE As String = "AgingDate"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const LOCATION_ID As String = "LocationId"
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
                Public Const DELIVERY_METHOD_ID As String = "DeliveryMethodId"
                ''' <summary>
                ''' BLOCK_INVOICE_PAYMENT appears only on this header among the tables here.
                ''' </summary>
                Public Const BLOCK_INVOICE_PAYMENT As String = "BlockInvoicePayment"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const AUDIT_NO As String = "AuditNo"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const ORDER_NUMBER As String = "OrderNumber"
                Public Const ORDER_REFERENCE As String = "OrderReference"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

        ''' <summary>
        ''' Extended-property table for invoices; ObjectId is its only listed column.
        ''' </summary>
        Public Class PURCHASE_INVOICE_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[cr].[PurchaseInvoiceExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class

        ''' <summary>
        ''' Column names for PurchaseInvoiceLine. It carries both present-tense quantities
        ''' (QuantityOrder, QuantityDeliver, QuantityInvoice) and past-tense totals
        ''' (QuantityDelivered, QuantityCredited, QuantityReturned).
        ''' </summary>
        Public Class PURCHASE_INVOICE_LINE
            Public Const TABLE_NAME As String = "[cr].[PurchaseInvoiceLine]"
            Public Class FIELDS
                Public Const PURCHASE_INVOICE_LINE_ID As String = "PurchaseInvoiceLineId"
                Public Const PURCHASE_INVOICE_ID As String = "PurchaseInvoiceId"
                Public Const PURCHASE_LINE_TYPE_ID As String = "PurchaseLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const JOB_ID As String = "JobId"
                Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const STRUCTURED_PRODUCT_ID As String = "StructuredProductId"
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
                ''' As on the delivery line, QUANTITY_ORDER and QUANTITY_DELIVER have the same
                ''' values, "QuantityOrder" and "QuantityDeliver", so the same constant names work
                ''' on either line table.
                ''' </summary>
                Public Const QUANTITY_ORDER As String = "QuantityOrder"
                Public Const QUANTITY_DELIVER As String = "QuantityDeliver"
                Public Const QUANTITY_INVOICE As String = "QuantityInvoice"
                ''' <summary>
                ''' QuantityDelivered, QuantityCredited and QuantityReturned have the same names as
                ''' the quantity-update parameters at the top, without their @ prefix.
                ''' </summary>
                Public Const QUANTITY_DELIVERED As String = "QuantityDelivered"
                Public Const QUANTITY_CREDITED As String = "QuantityCredited"
                Public Const QUANTITY_RETURNED As String = "QuantityReturned"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const COST As String = "Cost"
                Public Const COST_INCL As String = "CostIncl"
                Public Const STOCK_VALUE As String = "StockValue"
                ''' <summary>
                ''' UNIT_COST_INCL comes after STOCK_VALUE here rather than next to UNIT_COST. The
                ''' position does not matter, since each constant is used by name.
                ''' </summary>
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
                Public Const FOREIGN_COST_INCL As String = "ForeignCostIncl"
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
            End Class
        End Class

        ''' <summary>
        ''' Extended-property table for invoice lines, with only ObjectId listed.
        ''' </summary>
        Public Class PURCHASE_INVOICE_LINE_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[cr].[PurchaseInvoiceLineExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class

        Public Class PURCHASE_ORDER
            Public Const TABLE_NAME As String = "[cr].[PurchaseOrder]"
            Public Class FIELDS
                Public Const PURCHASE_ORDER_ID As String = "PurchaseOrderId"
                Public Const PURCHASE_ORDER_NUMBER As String = "PurchaseOrderNumber"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const ORDER_SUPPLIER_ID As String = "OrderSupplierId"
                Public Const INVOICE_SUPPLIER_ID As String = "InvoiceSupplierId"
                Public Const REFERENCE As String = "Reference"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const NOTES As String = "Notes"
                Public Const AUTO_GENERATED As String = "AutoGenerated"
                Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                ''' <summary>
                ''' ORDER_STATUS names the status column only; the values that column may hold are
                ''' not defined by any constant here.
                ''' </summary>
                Public Const ORDER_STATUS As String = "OrderStatus"
                Public Const TOTAL As String = "Total"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                Public Const DELIVERY_METHOD_ID As String = "DeliveryMethodId"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

        ''' <summary>
        ''' Extended-property table for purchase orders, listing only ObjectId.
        ''' </summary>
        Public Class PURCHASE_ORDER_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[cr].[PurchaseOrderExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class

        Partial Public Class PURCHASE_ORDER_LINE

            Public Const TABLE_NAME As String = "[cr].[PurchaseOrderLine]"


        End Class


    End Class

End Class
End Namespace
