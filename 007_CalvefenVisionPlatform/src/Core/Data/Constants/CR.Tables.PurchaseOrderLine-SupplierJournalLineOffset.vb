' Holds the exact names of tables and columns in the cr schema for purchase documents, suppliers,
' supplier journals and special prices, so data-access code can use members instead of repeating
' string literals. Names are reached as CR.TABLES.<table>.TABLE_NAME and
' CR.TABLES.<table>.FIELDS.<column>. Each FIELDS class is its own scope, so the same column name
' can recur across tables without a clash. CR, TABLES, PURCHASE_ORDER_LINE and
' SUPPLIER_JOURNAL_LINE_OFFSET are Partial, so the compiler merges them with any other Partial
' declaration of the same class. Every member is a Const, so each value is fixed at compile time
' and copied into the code that uses it.
Namespace Core.Data.Constants

    Partial Public Class CR

        Partial Public Class TABLES

            Partial Public Class PURCHASE_ORDER_LINE

                ''' <summary>
                ''' Each constant is a bare column name, with no brackets and no schema or table
                ''' prefix. Const values are copied into calling code at compile time. If a column
                ''' is renamed in the database, the string here must change, and every assembly that
                ''' references it must be rebuilt; otherwise it keeps the old name.
                ''' </summary>
                Public Class FIELDS

                    ''' <summary>
                    ''' The string "PurchaseOrderLineId" belongs only to this class. The next
                    ''' constant, PURCHASE_ORDER_ID, uses a different string, so the two are not
                    ''' interchangeable even though both end in Id.
                    ''' </summary>
                    Public Const PURCHASE_ORDER_LINE_ID = "PurchaseOrderLineId"
                    Public Const PURCHASE_ORDER_ID = "PurchaseOrderId"
                    Public Const PURCHASE_LINE_TYPE_ID = "PurchaseLineTypeId"
                    ''' <summary>
                    ''' The ACCOUNT_ID, PRODUCT_ID and JOB_ID strings are identical in the
                    ''' requisition line, return line and template line classes below. Code written
                    ''' against one line type's FIELDS therefore produces the same column text for
                    ''' these three on the others.
                    ''' </summary>
                    Public Const ACCOUNT_ID = "AccountId"
                    Public Const PRODUCT_ID = "ProductId"
                    Public Const JOB_ID = "JobId"
                    ''' <summary>
                    ''' FIXED_ASSET_ID and SERVICE_REQUEST_ID appear on the order, requisition and
                    ''' return lines but not on the template line. A loop that applies one field
                    ''' list to every line table would name a column the template line class does
                    ''' not declare.
                    ''' </summary>
                    Public Const FIXED_ASSET_ID = "FixedAssetId"
                    Public Const SERVICE_REQUEST_ID = "ServiceRequestId"
                    Public Const STRUCTURED_PRODUCT_ID = "StructuredProductId"
                    ''' <summary>
                    ''' "LineNo" is shared, with the same string, by the order, requisition, return,
                    ''' template and supplier journal line classes.
                    ''' </summary>
                    Public Const LINE_NO = "LineNo"
                    ''' <summary>
                    ''' The four SOURCE_DOCUMENT_ID, SOURCE_DOCUMENT_TYPE, SOURCE_DOCUMENT_NUMBER
                    ''' and SOURCE_LINE_ID strings are repeated exactly in the requisition line and
                    ''' return line classes. Only this class adds SOURCE_SALES_ORDER_LINE_ID. The
                    ''' return line instead adds SOURCE_ORDER_ID and SOURCE_ORDER_LINE_ID.
                    ''' </summary>
                    Public Const SOURCE_DOCUMENT_ID = "SourceDocumentId"
                    Public Const SOURCE_DOCUMENT_TYPE = "SourceDocumentType"
                    Public Const SOURCE_DOCUMENT_NUMBER = "SourceDocumentNumber"
                    Public Const SOURCE_LINE_ID = "SourceLineId"
                    Public Const SOURCE_SALES_ORDER_LINE_ID = "SourceSalesOrderLineId"
                    Public Const DESCRIPTION = "Description"
                    Public Const ANALYSIS_CODE_ID = "AnalysisCodeId"
                    Public Const PROJECT_ID = "ProjectId"
                    Public Const LOCATION_ID = "LocationId"
                    Public Const PRICING_METHOD_ID = "PricingMethodId"
                    ''' <summary>
                    ''' UNIT_OF_MEASURE_ID and UNIT_OF_MEASURE_FACTOR appear together on every line
                    ''' class in this file that has a quantity column: the order, requisition,
                    ''' return and template lines.
                    ''' </summary>
                    Public Const UNIT_OF_MEASURE_ID = "UnitOfMeasureId"
                    Public Const UNIT_OF_MEASURE_FACTOR = "UnitOfMeasureFactor"
                    ''' <summary>
                    ''' The five QUANTITY_ columns from here to QUANTITY_CREDITED are paired one to
                    ''' one with the five BASE_QUANTITY_ columns that follow. For example,
                    ''' QUANTITY_RETURNED pairs with BASE_QUANTITY_RETURNED. Adding a quantity
                    ''' column here therefore calls for its BASE_ partner too if the pairing is to
                    ''' hold.
                    ''' </summary>
                    Public Const QUANTITY_ORDERED = "QuantityOrdered"
                    Public Const QUANTITY_DELIVERED = "QuantityDelivered"
                    Public Const QUANTITY_INVOICED = "QuantityInvoiced"
                    Public Const QUANTITY_RETURNED = "QuantityReturned"
                    Public Const QUANTITY_CREDITED = "QuantityCredited"
                    ''' <summary>
                    ''' The BASE_QUANTITY_ set exists only in this class. The requisition and
                    ''' template lines have a single QUANTITY column, and the return line has its
                    ''' own three quantity columns.
                    ''' </summary>
                    Public Const BASE_QUANTITY_ORDERED = "BaseQuantityOrdered"
                    Public Const BASE_QUANTITY_DELIVERED = "BaseQuantityDelivered"
                    Public Const BASE_QUANTITY_INVOICED = "BaseQuantityInvoiced"
                    Public Const BASE_QUANTITY_RETURNED = "BaseQuantityReturned"
                    Public Const BASE_QUANTITY_CREDITED = "BaseQuantityCredited"
                    ''' <summary>
                    ''' The amount columns from UNIT_COST to TOTAL each have a FOREIGN_ counterpart
                    ''' further down, except DISCOUNT_PERCENTAGE. That gives seven pairs: UNIT_COST,
                    ''' UNIT_COST_INCL, COST, COST_INCL, DISCOUNT, TAX and TOTAL.
                    ''' </summary>
                    Public Const UNIT_COST = "UnitCost"
                    Public Const UNIT_COST_INCL = "UnitCostIncl"
                    Public Const COST = "Cost"
                    Public Const COST_INCL = "CostIncl"
                    Public Const DISCOUNT_PERCENTAGE = "DiscountPercentage"
                    Public Const DISCOUNT = "Discount"
                    Public Const TAX_CODE_ID = "TaxCodeId"
                    Public Const TAX = "Tax"
                    Public Const DELIVERY_DATE = "DeliveryDate"
                    Public Const NOTES = "Notes"
                    Public Const TOTAL = "Total"
                    ''' <summary>
                    ''' Each FOREIGN_ name is the local name with "Foreign" prefixed, for example
                    ''' "Cost" and "ForeignCost". Any code that builds one name from the other by
                    ''' string concatenation depends on that pattern holding for every pair.
                    ''' </summary>
                    Public Const FOREIGN_UNIT_COST = "ForeignUnitCost"
                    Public Const FOREIGN_UNIT_COST_INCL = "ForeignUnitCostIncl"
                    Public Const FOREIGN_COST = "ForeignCost"
                    Public Const FOREIGN_COST_INCL = "ForeignCostIncl"
                    Public Const FOREIGN_DISCOUNT = "ForeignDiscount"
                    Public Const FOREIGN_TAX = "ForeignTax"
                    Public Const FOREIGN_TOTAL = "ForeignTotal"
                    ''' <summary>
                    ''' "PurchaseAccrualBalance" also appears on the PURCHASE_RETURN header. It does
                    ''' not appear on the return line or the requisition classes.
                    ''' </summary>
                    Public Const PURCHASE_ACCRUAL_BALANCE = "PurchaseAccrualBalance"
                    ''' <summary>
                    ''' The CUSTOM_FIELDS string is identical across the order line, requisition,
                    ''' requisition line, return and return line classes. The template and template
                    ''' line classes do not declare it.
                    ''' </summary>
                    Public Const CUSTOM_FIELDS = "CustomFields"
                    ''' <summary>
                    ''' The COST_CENTRE_ID, STAGE_ID, COST_CATEGORY_ID and CHARGE strings recur
                    ''' unchanged in the requisition line and return line classes. The template line
                    ''' class declares none of the four.
                    ''' </summary>
                    Public Const COST_CENTRE_ID = "CostCentreId"
                    Public Const STAGE_ID = "StageId"
                    Public Const COST_CATEGORY_ID = "CostCategoryId"
                    Public Const CHARGE = "Charge"
                    ''' <summary>
                    ''' "RecordStamp" is declared by most tables in this file. SPECIAL_PRICE_DETAIL,
                    ''' SUPPLIER_DELIVERY_METHOD and SUPPLIER_DOCUMENT_OPTION do not declare it.
                    ''' </summary>
                    Public Const RECORD_STAMP = "RecordStamp"
                    ' Derived/External
                    Public Const IS_LINE_OUTSTANDING = "IsLineOutstanding"

                End Class

            End Class

            ''' <summary>
            ''' This class sits beside PURCHASE_ORDER_LINE under TABLES, not inside it, so its path
            ''' is CR.TABLES.PURCHASE_ORDER_LINE_EXTENDED_PROPERTY. The other extended-property
            ''' classes here follow the same pattern: a table name and a FIELDS class holding only
            ''' OBJECT_ID.
            ''' </summary>
            Public Class PURCHASE_ORDER_LINE_EXTENDED_PROPERTY

                ''' <summary>
                ''' Schema and table are each wrapped in square brackets, the SQL Server
                ''' quoted-identifier form, so the value can be placed into SQL text as it is.
                ''' Wrapping it in brackets a second time would produce a different identifier.
                ''' </summary>
                Public Const TABLE_NAME = "[cr].[PurchaseOrderLineExtendedProperty]"

                Public Class FIELDS

                    ''' <summary>
                    ''' The same "ObjectId" string is declared in every extended-property class in
                    ''' this file.
                    ''' </summary>
                    Public Const OBJECT_ID = "ObjectId"

                End Class

            End Class

            ''' <summary>
            ''' Header table for requisitions. Unlike PURCHASE_RETURN, it declares no BATCH_NO,
            ''' SEQUENCE_NO or AUDIT_NO columns.
            ''' </summary>
            Public Class PURCHASE_REQUISITION

                Public Const TABLE_NAME = "[cr].[PurchaseRequisition]"

                Public Class FIELDS

                    ''' <summary>
                    ''' "PurchaseRequisitionId" is the same string as
                    ''' PURCHASE_REQUISITION_LINE.FIELDS.PURCHASE_REQUISITION_ID. Either constant
                    ''' produces identical column text when comparing a header to its lines.
                    ''' </summary>
                    Public Const PURCHASE_REQUISITION_ID = "PurchaseRequisitionId"
                    Public Const PURCHASE_REQUISITION_NUMBER = "PurchaseRequisitionNumber"
                    Public Const SUPPLIER_ID = "SupplierId"
                    Public Const REFERENCE = "Reference"
                    Public Const TRANSACTION_DATE = "TransactionDate"
                    Public Const USER_ID = "UserId"
                    ''' <summary>
                    ''' "IsPosted" is shared verbatim by the requisition, return and supplier
                    ''' journal headers.
                    ''' </summary>
                    Public Const IS_POSTED = "IsPosted"
                    Public Const ANALYSIS_CODE_ID = "AnalysisCodeId"
                    Public Const PROJECT_ID = "ProjectId"
                    Public Const LOCATION_ID = "LocationId"
                    Public Const NOTES = "Notes"
                    Public Const TOTAL = "Total"
                    Public Const FOREIGN_TOTAL = "ForeignTotal"
                    ''' <summary>
                    ''' The four columns CURRENCY_ID, EXCHANGE_RATE_IS_FIXED, EXCHANGE_RATE and
                    ''' SYSTEM_EXCHANGE_RATE appear with identical strings on PURCHASE_RETURN and on
                    ''' each SUPPLIER_JOURNAL_LINE row. The SUPPLIER_JOURNAL header does not declare
                    ''' them.
                    ''' </summary>
                    Public Const CURRENCY_ID = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE = "SystemExchangeRate"
                    Public Const DELIVERY_INSTRUCTIONS = "DeliveryInstructions"
                    Public Const CUSTOM_FIELDS = "CustomFields"
                    ''' <summary>
                    ''' The four audit names CreatedBy, CreatedOn, LastModifiedBy and LastModifiedOn
                    ''' repeat with identical strings across every header and master table here that
                    ''' carries them. SPECIAL_PRICE_DETAIL has only the LastModified pair.
                    ''' </summary>
                    Public Const CREATED_BY = "CreatedBy"
                    Public Const CREATED_ON = "CreatedOn"
                    Public Const LAST_MODIFIED_BY = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON = "LastModifiedOn"
                    Public Const RECORD_STAMP = "RecordStamp"
                    ' External / Derived
                    Public Const TAX_INCLUSIVE = "@TaxInclusive"
                    ''' <summary>
                    ''' DELIVERY_DATE and DISCOUNT_PERCENTAGE below use the same strings as the
                    ''' stored columns on PURCHASE_REQUISITION_LINE.
                    ''' </summary>
                    Public Const STATUS_ID = "StatusId"
                    Public Const APPROVAL_GROUP_ID = "ApprovalGroupId"
                    Public Const ASSESSED_BY_ID = "AssessedById"
                    Public Const DELIVERY_DATE = "DeliveryDate"
                    Public Const DISCOUNT_PERCENTAGE = "DiscountPercentage"
                    Public Const NEXT_ASSESSOR_ID = "NextAssessorId"

                End Class

            End Class

            ''' <summary>
            ''' Requisition lines carry one QUANTITY column, plus the same local and FOREIGN_ amount
            ''' pairs as the order line.
            ''' </summary>
            Public Class PURCHASE_REQUISITION_LINE

                Public Const TABLE_NAME = "[cr].[PurchaseRequisitionLine]"

                Public Class FIELDS

                    ''' <summary>
                    ''' This class's own identifier column. The next constant uses the same string
                    ''' as the header class's PURCHASE_REQUISITION_ID.
                    ''' </summary>
                    Public Const PURCHASE_REQUISITION_LINE_ID = "PurchaseRequisitionLineId"
                    Public Const PURCHASE_REQUISITION_ID = "PurchaseRequisitionId"
                    Public Const PURCHASE_LINE_TYPE_ID = "PurchaseLineTypeId"
                    Public Const ACCOUNT_ID = "AccountId"
                    Public Const PRODUCT_ID = "ProductId"
                    Public Const JOB_ID = "JobId"
                    Public Const FIXED_ASSET_ID = "FixedAssetId"
                    Public Const SERVICE_REQUEST_ID = "ServiceRequestId"
                    Public Const STRUCTURED_PRODUCT_ID = "StructuredProductId"
                    Public Const LINE_NO = "LineNo"
                    Public Const SOURCE_DOCUMENT_ID = "SourceDocumentId"
                    Public Const SOURCE_DOCUMENT_TYPE = "SourceDocumentType"
                    Public Const SOURCE_DOCUMENT_NUMBER = "SourceDocumentNumber"
                    Public Const SOURCE_LINE_ID = "SourceLineId"
                    Public Const DESCRIPTION = "Description"
                    Public Const ANALYSIS_CODE_ID = "AnalysisCodeId"
                    Public Const PROJECT_ID = "ProjectId"
                    Public Const LOCATION_ID = "LocationId"
                    Public Const PRICING_METHOD_ID = "PricingMethodId"
                    Public Const UNIT_OF_MEASURE_ID = "UnitOfMeasureId"
                    Public Const UNIT_OF_MEASURE_FACTOR = "UnitOfMeasureFactor"
                    ''' <summary>
                    ''' A single quantity column, where the order line splits quantities into
                    ''' ordered, delivered, invoiced, returned and credited columns, each with a
                    ''' base counterpart.
                    ''' </summary>
                    Public Const QUANTITY = "Quantity"
                    Public Const UNIT_COST = "UnitCost"
                    Public Const UNIT_COST_INCL = "UnitCostIncl"
                    Public Const COST = "Cost"
                    Public Const COST_INCL = "CostIncl"
                    Public Const DISCOUNT_PERCENTAGE = "DiscountPercentage"
                    Public Const DISCOUNT = "Discount"
                    Public Const TAX_CODE_ID = "TaxCodeId"
                    Public Const TAX = "Tax"
                    Public Const DELIVERY_DATE = "DeliveryDate"
                    Public Const NOTES = "Notes"
                    Public Const TOTAL = "Total"
                    Public Const FOREIGN_UNIT_COST = "ForeignUnitCost"
                    Public Const FOREIGN_UNIT_COST_INCL = "ForeignUnitCostIncl"
                    Public Const FOREIGN_COST = "ForeignCost"
                    Public Const FOREIGN_COST_INCL = "ForeignCostIncl"
                    Public Const FOREIGN_DISCOUNT = "ForeignDiscount"
                    Public Const FOREIGN_TAX = "ForeignTax"
                    Public Const FOREIGN_TOTAL = "ForeignTotal"
                    Public Const CUSTOM_FIELDS = "CustomFields"
                    Public Const COST_CENTRE_ID = "CostCentreId"
                    Public Const STAGE_ID = "StageId"
                    Public Const COST_CATEGORY_ID = "CostCategoryId"
                    Public Const CHARGE = "Charge"
                    Public Const RECORD_STAMP = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Return header. It is the only class in this file with three supplier columns:
            ''' SUPPLIER_ID, ORDER_SUPPLIER_ID and INVOICE_SUPPLIER_ID.
            ''' </summary>
            Public Class PURCHASE_RETURN

                Public Const TABLE_NAME = "[cr].[PurchaseReturn]"

                Public Class FIELDS

                    Public Const PURCHASE_RETURN_ID = "PurchaseReturnId"
                    Public Const PURCHASE_RETURN_NUMBER = "PurchaseReturnNumber"
                    ''' <summary>
                    ''' "SupplierId" is the same string used by SUPPLIER, SUPPLIER_JOURNAL_LINE,
                    ''' SPECIAL_PRICE_DETAIL and the other supplier-linked classes.
                    ''' ORDER_SUPPLIER_ID and INVOICE_SUPPLIER_ID are separate columns with their
                    ''' own names.
                    ''' </summary>
                    Public Const SUPPLIER_ID = "SupplierId"
                    Public Const ORDER_SUPPLIER_ID = "OrderSupplierId"
                    Public Const INVOICE_SUPPLIER_ID = "InvoiceSupplierId"
                    Public Const REFERENCE = "Reference"
                    Public Const TRANSACTION_DATE = "TransactionDate"
                    Public Const USER_ID = "UserId"
                    Public Const IS_POSTED = "IsPosted"
                    Public Const TAX_INCLUSIVE = "TaxInclusive"
                    Public Const ANALYSIS_CODE_ID = "AnalysisCodeId"
                    Public Const PROJECT_ID = "ProjectId"
                    Public Const LOCATION_ID = "LocationId"
                    Public Const NOTES = "Notes"
                    Public Const AUTO_GENERATED = "AutoGenerated"
                    Public Const TOTAL = "Total"
                    Public Const FOREIGN_TOTAL = "ForeignTotal"
                    Public Const CURRENCY_ID = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE = "SystemExchangeRate"
                    Public Const PURCHASE_ACCRUAL_BALANCE = "PurchaseAccrualBalance"
                    ''' <summary>
                    ''' BATCH_NO, SEQUENCE_NO and the later AUDIT_NO use the same three strings as
                    ''' SUPPLIER_JOURNAL.
                    ''' </summary>
                    Public Const BATCH_NO = "BatchNo"
                    Public Const SEQUENCE_NO = "SequenceNo"
                    Public Const DELIVERY_INSTRUCTIONS = "DeliveryInstructions"
                    Public Const CUSTOM_FIELDS = "CustomFields"
                    Public Const AUDIT_NO = "AuditNo"
                    Public Const DISCOUNT_PERCENTAGE = "DiscountPercentage"
                    Public Const CREATED_BY = "CreatedBy"
                    Public Const CREATED_ON = "CreatedOn"
                    Public Const LAST_MODIFIED_BY = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON = "LastModifiedOn"
                    Public Const RECORD_STAMP = "RecordStamp"

                End Class

            End Class

            Public Class PURCHASE_RETURN_EXTENDED_PROPERTY

                Public Const TABLE_NAME = "[cr].[PurchaseReturnExtendedProperty]"

                Public Class FIELDS

                    Public Const OBJECT_ID = "ObjectId"

                End Class

            End Class

            ''' <summary>
            ''' Return line columns. They keep the shared line-level set and add return-specific
            ''' quantities, stock values and an order reference.
            ''' </summary>
            Public Class PURCHASE_RETURN_LINE

                Public Const TABLE_NAME = "[cr].[PurchaseReturnLine]"

                Public Class FIELDS

                    Public Const PURCHASE_RETURN_LINE_ID = "PurchaseReturnLineId"
                    Public Const PURCHASE_RETURN_ID = "PurchaseReturnId"
                    Public Const PURCHASE_LINE_TYPE_ID = "PurchaseLineTypeId"
                    Public Const ACCOUNT_ID = "AccountId"
                    Public Const PRODUCT_ID = "ProductId"
                    Public Const JOB_ID = "JobId"
                    Public Const FIXED_ASSET_ID = "FixedAssetId"
                    Public Const SERVICE_REQUEST_ID = "ServiceRequestId"
                    Public Const STRUCTURED_PRODUCT_ID = "StructuredProductId"
                    Public Const LINE_NO = "LineNo"
                    Public Const SOURCE_DOCUMENT_ID = "SourceDocumentId"
                    Public Const SOURCE_DOCUMENT_TYPE = "SourceDocumentType"
                    Public Const SOURCE_DOCUMENT_NUMBER = "SourceDocumentNumber"
                    Public Const SOURCE_LINE_ID = "SourceLineId"
                    ''' <summary>
                    ''' SOURCE_ORDER_ID and SOURCE_ORDER_LINE_ID are separate from the
                    ''' SOURCE_DOCUMENT_ group above. Filling one group does not populate the other.
                    ''' </summary>
                    Public Const SOURCE_ORDER_ID = "SourceOrderId"
                    Public Const SOURCE_ORDER_LINE_ID = "SourceOrderLineId"
                    Public Const DESCRIPTION = "Description"
                    Public Const ANALYSIS_CODE_ID = "AnalysisCodeId"
                    Public Const PROJECT_ID = "ProjectId"
                    Public Const LOCATION_ID = "LocationId"
                    Public Const PRICING_METHOD_ID = "PricingMethodId"
                    Public Const UNIT_OF_MEASURE_ID = "UnitOfMeasureId"
                    Public Const UNIT_OF_MEASURE_FACTOR = "UnitOfMeasureFactor"
                    ''' <summary>
                    ''' The three quantity columns here are QuantityReturn, QuantityBackOrder and
                    ''' QuantityCredited. None has a BASE_ counterpart. Note "QuantityReturn", not
                    ''' "QuantityReturned" as on the order line.
                    ''' </summary>
                    Public Const QUANTITY_RETURN = "QuantityReturn"
                    Public Const QUANTITY_BACK_ORDER = "QuantityBackOrder"
                    Public Const QUANTITY_CREDITED = "QuantityCredited"
                    Public Const UNIT_COST = "UnitCost"
                    Public Const UNIT_COST_INCL = "UnitCostIncl"
                    Public Const COST = "Cost"
                    Public Const COST_INCL = "CostIncl"
                    ''' <summary>
                    ''' STOCK_VALUE is paired with FOREIGN_STOCK_VALUE below. Only the return line
                    ''' declares this pair.
                    ''' </summary>
                    Public Const STOCK_VALUE = "StockValue"
                    Public Const DISCOUNT_PERCENTAGE = "DiscountPercentage"
                    Public Const DISCOUNT = "Discount"
                    Public Const TAX_CODE_ID = "TaxCodeId"
                    Public Const TAX = "Tax"
                    Public Const DELIVERY_DATE = "DeliveryDate"
                    Public Const NOTES = "Notes"
                    Public Const TOTAL = "Total"
                    Public Const FOREIGN_UNIT_COST = "ForeignUnitCost"
                    Public Const FOREIGN_UNIT_COST_INCL = "ForeignUnitCostIncl"
                    Public Const FOREIGN_COST = "ForeignCost"
                    Public Const FOREIGN_COST_INCL = "ForeignCostIncl"
                    Public Const FOREIGN_STOCK_VALUE = "ForeignStockValue"
                    Public Const FOREIGN_DISCOUNT = "ForeignDiscount"
                    Public Const FOREIGN_TAX = "ForeignTax"
                    Public Const FOREIGN_TOTAL = "ForeignTotal"
                    Public Const CUSTOM_FIELDS = "CustomFields"
                    Public Const COST_CENTRE_ID = "CostCentreId"
                    Public Const STAGE_ID = "StageId"
                    Public Const COST_CATEGORY_ID = "CostCategoryId"
                    Public Const CHARGE = "Charge"
                    Public Const RECORD_STAMP = "RecordStamp"

                End Class

            End Class

            Public Class PURCHASE_RETURN_LINE_EXTENDED_PROPERTY

                Public Const TABLE_NAME = "[cr].[PurchaseReturnLineExtendedProperty]"

                Public Class FIELDS

                    Public Const OBJECT_ID = "ObjectId"

                End Class

            End Class

            ''' <summary>
            ''' Template header. It declares FOREIGN_TOTAL but no local TOTAL and no exchange-rate
            ''' columns.
            ''' </summary>
            Public Class PURCHASE_TEMPLATE

                Public Const TABLE_NAME = "[cr].[PurchaseTemplate]"

                Public Class FIELDS

                    Public Const PURCHASE_TEMPLATE_ID = "PurchaseTemplateId"
                    Public Const PURCHASE_TEMPLATE_NUMBER = "PurchaseTemplateNumber"
                    Public Const SUPPLIER_ID = "SupplierId"
                    Public Const REFERENCE = "Reference"
                    Public Const DESCRIPTION = "Description"
                    Public Const ANALYSIS_CODE_ID = "AnalysisCodeId"
                    Public Const PROJECT_ID = "ProjectId"
                    Public Const NOTES = "Notes"
                    Public Const FOREIGN_TOTAL = "ForeignTotal"
                    Public Const CURRENCY_ID = "CurrencyId"
                    ''' <summary>
                    ''' IS_FIXED_PRICE is declared only here. IS_ACTIVE uses the same "IsActive"
                    ''' string as SPECIAL_PRICE, SUPPLIER and SUPPLIER_GROUP.
                    ''' </summary>
                    Public Const IS_FIXED_PRICE = "IsFixedPrice"
                    Public Const IS_ACTIVE = "IsActive"
                    Public Const DELIVERY_INSTRUCTIONS = "DeliveryInstructions"
                    Public Const DISCOUNT_PERCENTAGE = "DiscountPercentage"
                    Public Const CREATED_BY = "CreatedBy"
                    Public Const CREATED_ON = "CreatedOn"
                    Public Const LAST_MODIFIED_BY = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON = "LastModifiedOn"
                    Public Const RECORD_STAMP = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Template line columns. Amounts appear only in their FOREIGN_ form, with no local
            ''' UNIT_COST, COST, TAX or TOTAL.
            ''' </summary>
            Public Class PURCHASE_TEMPLATE_LINE

                Public Const TABLE_NAME = "[cr].[PurchaseTemplateLine]"

                Public Class FIELDS

                    Public Const PURCHASE_TEMPLATE_LINE_ID = "PurchaseTemplateLineId"
                    Public Const PURCHASE_TEMPLATE_ID = "PurchaseTemplateId"
                    Public Const PURCHASE_LINE_TYPE_ID = "PurchaseLineTypeId"
                    Public Const ACCOUNT_ID = "AccountId"
                    Public Const PRODUCT_ID = "ProductId"
                    Public Const JOB_ID = "JobId"
                    Public Const STRUCTURED_PRODUCT_ID = "StructuredProductId"
                    Public Const LINE_NO = "LineNo"
                    Public Const DESCRIPTION = "Description"
                    Public Const ANALYSIS_CODE_ID = "AnalysisCodeId"
                    Public Const PROJECT_ID = "ProjectId"
                    Public Const LOCATION_ID = "LocationId"
                    Public Const UNIT_OF_MEASURE_ID = "UnitOfMeasureId"
                    Public Const UNIT_OF_MEASURE_FACTOR = "UnitOfMeasureFactor"
                    Public Const QUANTITY = "Quantity"
                    Public Const DISCOUNT_PERCENTAGE = "DiscountPercentage"
                    Public Const TAX_CODE_ID = "TaxCodeId"
                    Public Const NOTES = "Notes"
                    ''' <summary>
                    ''' The seven FOREIGN_ amount names match those on the order, requisition and
                    ''' return lines exactly.
                    ''' </summary>
                    Public Const FOREIGN_UNIT_COST = "ForeignUnitCost"
                    Public Const FOREIGN_UNIT_COST_INCL = "ForeignUnitCostIncl"
                    Public Const FOREIGN_COST = "ForeignCost"
                    Public Const FOREIGN_COST_INCL = "ForeignCostIncl"
                    Public Const FOREIGN_DISCOUNT = "ForeignDiscount"
                    Public Const FOREIGN_TAX = "ForeignTax"
                    Public Const FOREIGN_TOTAL = "ForeignTotal"
                    Public Const RECORD_STAMP = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Special price header. It has a title, an activity flag, a type and a START_DATE and
            ''' END_DATE pair.
            ''' </summary>
            Public Class SPECIAL_PRICE

                Public Const TABLE_NAME = "[cr].[SpecialPrice]"

                Public Class FIELDS

                    Public Const SPECIAL_PRICE_ID = "SpecialPriceId"
                    Public Const TITLE = "Title"
                    Public Const DESCRIPTION = "Description"
                    Public Const IS_ACTIVE = "IsActive"
                    Public Const SPECIAL_PRICE_TYPE_ID = "SpecialPriceTypeId"
                    Public Const CREATED_BY = "CreatedBy"
                    Public Const CREATED_ON = "CreatedOn"
                    Public Const LAST_MODIFIED_BY = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON = "LastModifiedOn"
                    Public Const RECORD_STAMP = "RecordStamp"
                    ''' <summary>
                    ''' START_DATE and END_DATE follow RECORD_STAMP in declaration order. The order
                    ''' of Const declarations has no effect on their values.
                    ''' </summary>
                    Public Const START_DATE = "StartDate"
                    Public Const END_DATE = "EndDate"

                End Class

            End Class

            ''' <summary>
            ''' Detail rows for a special price. They hold a quantity and a value, a currency, and
            ''' supplier and product columns, each with a companion type column.
            ''' </summary>
            Public Class SPECIAL_PRICE_DETAIL

                Public Const TABLE_NAME = "[cr].[SpecialPriceDetail]"

                Public Class FIELDS

                    Public Const SPECIAL_PRICE_DETAIL_ID = "SpecialPriceDetailId"
                    ''' <summary>
                    ''' "SpecialPriceId" is the same string as
                    ''' SPECIAL_PRICE.FIELDS.SPECIAL_PRICE_ID.
                    ''' </summary>
                    Public Const SPECIAL_PRICE_ID = "SpecialPriceId"
                    ''' <summary>
                    ''' SUPPLIER_TYPE is declared alongside both SUPPLIER_ID and SUPPLIER_GROUP_ID,
                    ''' and PRODUCT_TYPE alongside both PRODUCT_ID and PRODUCT_GROUP_ID.
                    ''' </summary>
                    Public Const SUPPLIER_TYPE = "SupplierType"
                    Public Const SUPPLIER_ID = "SupplierId"
                    ''' <summary>
                    ''' "SupplierGroupId" matches SUPPLIER_GROUP's identifier column. The SUPPLIER
                    ''' table names its group column "GroupId", so SUPPLIER.FIELDS.GROUP_ID and this
                    ''' constant produce different text.
                    ''' </summary>
                    Public Const SUPPLIER_GROUP_ID = "SupplierGroupId"
                    Public Const PRODUCT_TYPE = "ProductType"
                    Public Const PRODUCT_ID = "ProductId"
                    Public Const PRODUCT_GROUP_ID = "ProductGroupId"
                    Public Const QUANTITY = "Quantity"
                    Public Const VALUE = "Value"
                    Public Const CURRENCY_ID = "CurrencyId"
                    ''' <summary>
                    ''' STRUCTURED_PRODUCT_ID, STRUCTURE_ID and PRODUCT_STRUCTURE_ID are three
                    ''' distinct columns. Only STRUCTURED_PRODUCT_ID also appears on the purchase
                    ''' line classes.
                    ''' </summary>
                    Public Const STRUCTURED_PRODUCT_ID = "StructuredProductId"
                    Public Const STRUCTURE_ID = "StructureId"
                    Public Const PRODUCT_STRUCTURE_ID = "ProductStructureId"
                    ''' <summary>
                    ''' Only the LastModified pair is declared here: no CreatedBy, CreatedOn or
                    ''' RecordStamp.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON = "LastModifiedOn"

                End Class

            End Class

            ''' <summary>
            ''' Supplier master columns: contact, trading, tax, withholding, voluntary and document
            ''' settings, plus the shared audit columns.
            ''' </summary>
            Public Class SUPPLIER

                Public Const TABLE_NAME = "[cr].[Supplier]"

                Public Class FIELDS

                    Public Const SUPPLIER_ID = "SupplierId"
                    Public Const CODE = "Code"
                    Public Const NAME = "Name"
                    Public Const TRADING_NAME = "TradingName"
                    Public Const SORT_CODE_ID = "SortCodeId"
                    Public Const IS_ACTIVE = "IsActive"
                    ''' <summary>
                    ''' "GroupId", not "SupplierGroupId". See
                    ''' SPECIAL_PRICE_DETAIL.FIELDS.SUPPLIER_GROUP_ID, which uses the longer form.
                    ''' </summary>
                    Public Const GROUP_ID = "GroupId"
                    Public Const CREDIT_LIMIT = "CreditLimit"
                    Public Const TAX_NUMBER = "TaxNumber"
                    Public Const REMARKS = "Remarks"
                    Public Const TRADING_TERM_ID = "TradingTermId"
                    Public Const ACCOUNTING_METHOD_ID = "AccountingMethodId"
                    Public Const PROMPT_PAYMENT_DISCOUNT = "PromptPaymentDiscount"
                    Public Const PROMPT_PAYMENT_TEXT = "PromptPaymentText"
                    ''' <summary>
                    ''' The withholding columns and the voluntary columns from VOLUNTARY_USED onward
                    ''' each include a rate, a minimum threshold and a maximum threshold under
                    ''' parallel names. The withholding group has a method id where the voluntary
                    ''' group has a flag.
                    ''' </summary>
                    Public Const WITHHOLDING_METHOD_ID = "WithholdingMethodId"
                    Public Const WITHHOLDING_RATE = "WithholdingRate"
                    Public Const WITHHOLDING_MINIMUM_THRESHOLD = "WithholdingMinimumThreshold"
                    Public Const WITHHOLDING_MAXIMUM_THRESHOLD = "WithholdingMaximumThreshold"
                    Public Const VOLUNTARY_USED = "VoluntaryUsed"
                    Public Const VOLUNTARY_RATE = "VoluntaryRate"
                    Public Const VOLUNTARY_MINIMUM_THRESHOLD = "VoluntaryMinimumThreshold"
                    Public Const VOLUNTARY_MAXIMUM_THRESHOLD = "VoluntaryMaximumThreshold"
                    Public Const OUTLOOK_FOLDER = "OutlookFolder"
                    Public Const DOCUMENT_FOLDER = "DocumentFolder"
                    Public Const WEBSITE = "Website"
                    Public Const NOTES = "Notes"
                    Public Const TELEPHONE1 = "Telephone1"
                    Public Const TELEPHONE2 = "Telephone2"
                    Public Const FAX = "Fax"
                    Public Const EMAIL = "Email"
                    Public Const ANALYSIS_CODE_ID = "AnalysisCodeId"
                    ''' <summary>
                    ''' "PurchaseLocationId" differs from the "LocationId" used on purchase
                    ''' documents and lines, so the two constants are not interchangeable.
                    ''' </summary>
                    Public Const PURCHASE_LOCATION_ID = "PurchaseLocationId"
                    Public Const PURCHASE_DOCUMENT_OUTPUT = "PurchaseDocumentOutput"
                    Public Const REFERENCE_NUMBER_REQUIRED = "ReferenceNumberRequired"
                    Public Const CREATED_BY = "CreatedBy"
                    Public Const CREATED_ON = "CreatedOn"
                    Public Const LAST_MODIFIED_BY = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON = "LastModifiedOn"
                    Public Const RECORD_STAMP = "RecordStamp"
                    Public Const TAX_STATUS_ID = "TaxStatusId"
                    Public Const TAX_CODE_ID = "TaxCodeId"
                    Public Const DELIVERY_INSTRUCTIONS = "DeliveryInstructions"
                    Public Const BLOCK_INVOICE_PAYMENTS = "BlockInvoicePayments"
                    Public Const RENBEVIK_SELECTED = "RENBEVIKSelected"
                    Public Const HEAD_OFFICE_ID = "HeadOfficeId"
                    ' Derived
                    Public Const MINIMUM_ORDER = "MinimumOrder"
                    ''' <summary>
                    ''' MINIMUM_FREE_FREIGHT_ORDER continues the group that starts after the Derived
                    ''' marker with MINIMUM_ORDER.
                    ''' </summary>
                    Public Const MINIMUM_FREE_FREIGHT_ORDER = "MinimumFreeFreightOrder"

                End Class

            End Class

            ''' <summary>
            ''' Each row links a supplier to a delivery method with an account number and a PRIORITY
            ''' value. The name string alone does not show how priority is ordered.
            ''' </summary>
            Public Class SUPPLIER_DELIVERY_METHOD

                Public Const TABLE_NAME = "[cr].[SupplierDeliveryMethod]"

                Public Class FIELDS

                    Public Const SUPPLIER_DELIVERY_METHOD_ID = "SupplierDeliveryMethodId"
                    Public Const SUPPLIER_ID = "SupplierId"
                    Public Const ACCOUNT_NUMBER = "AccountNumber"
                    Public Const DELIVERY_METHOD_ID = "DeliveryMethodId"
                    Public Const PRIORITY = "Priority"

                End Class

            End Class

            ''' <summary>
            ''' Each row links a supplier to a transaction type, an output method and REPORT_DATA.
            ''' </summary>
            Public Class SUPPLIER_DOCUMENT_OPTION

                Public Const TABLE_NAME = "[cr].[SupplierDocumentOption]"

                Public Class FIELDS

                    Public Const SUPPLIER_DOCUMENT_OPTION_ID = "SupplierDocumentOptionId"
                    Public Const SUPPLIER_ID = "SupplierId"
                    Public Const TRANSACTION_TYPE_ID = "TransactionTypeId"
                    Public Const OUTPUT_METHOD_ID = "OutputMethodId"
                    Public Const REPORT_DATA = "ReportData"

                End Class

            End Class

            Public Class SUPPLIER_EXTENDED_PROPERTY

                Public Const TABLE_NAME = "[cr].[SupplierExtendedProperty]"

                Public Class FIELDS

                    Public Const OBJECT_ID = "ObjectId"

                End Class

            End Class

            ''' <summary>
            ''' Supplier group master. It carries a currency and five account id columns.
            ''' </summary>
            Public Class SUPPLIER_GROUP

                Public Const TABLE_NAME = "[cr].[SupplierGroup]"

                Public Class FIELDS

                    Public Const SUPPLIER_GROUP_ID = "SupplierGroupId"
                    Public Const CODE = "Code"
                    Public Const DESCRIPTION = "Description"
                    Public Const CURRENCY_ID = "CurrencyId"
                    ''' <summary>
                    ''' CREDITORS, DISCOUNTS, WITHHOLDING, TAX_ON_INVOICE and VOLUNTARY account
                    ''' columns each use a distinct name ending in "AccountId".
                    ''' SUPPLIER_JOURNAL_LINE has a single plain "AccountId".
                    ''' </summary>
                    Public Const CREDITORS_ACCOUNT_ID = "CreditorsAccountId"
                    Public Const DISCOUNTS_ACCOUNT_ID = "DiscountsAccountId"
                    Public Const WITHHOLDING_ACCOUNT_ID = "WithholdingAccountId"
                    Public Const TAX_ON_INVOICE_ACCOUNT_ID = "TaxOnInvoiceAccountId"
                    Public Const VOLUNTARY_ACCOUNT_ID = "VoluntaryAccountId"
                    Public Const IS_ACTIVE = "IsActive"
                    Public Const CREATED_BY = "CreatedBy"
                    Public Const CREATED_ON = "CreatedOn"
                    Public Const LAST_MODIFIED_BY = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON = "LastModifiedOn"
                    Public Const RECORD_STAMP = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Journal header. It holds the copy and increment options, posting state and batch,
            ''' sequence and audit numbers. Dates, suppliers and amounts sit on
            ''' SUPPLIER_JOURNAL_LINE instead.
            ''' </summary>
            Public Class SUPPLIER_JOURNAL

                Public Const TABLE_NAME = "[cr].[SupplierJournal]"

                Public Class FIELDS

                    Public Const SUPPLIER_JOURNAL_ID = "SupplierJournalId"
                    Public Const SUPPLIER_JOURNAL_NUMBER = "SupplierJournalNumber"
                    ''' <summary>
                    ''' COPY_PREVIOUS_LINES_DESCRIPTION, COPY_PREVIOUS_LINES_REFERENCE,
                    ''' COPY_PREVIOUS_LINES_DATE and INCREMENT_REFERENCE are header columns. The
                    ''' description, reference and date they name are stored per line in
                    ''' SUPPLIER_JOURNAL_LINE.
                    ''' </summary>
                    Public Const COPY_PREVIOUS_LINES_DESCRIPTION = "CopyPreviousLinesDescription"
                    Public Const COPY_PREVIOUS_LINES_REFERENCE = "CopyPreviousLinesReference"
                    Public Const COPY_PREVIOUS_LINES_DATE = "CopyPreviousLinesDate"
                    Public Const INCREMENT_REFERENCE = "IncrementReference"
                    Public Const USER_ID = "UserId"
                    Public Const IS_POSTED = "IsPosted"
                    Public Const DESCRIPTION = "Description"
                    Public Const BATCH_NO = "BatchNo"
                    Public Const SEQUENCE_NO = "SequenceNo"
                    Public Const AUDIT_NO = "AuditNo"
                    Public Const CREATED_BY = "CreatedBy"
                    Public Const CREATED_ON = "CreatedOn"
                    Public Const LAST_MODIFIED_BY = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON = "LastModifiedOn"
                    Public Const RECORD_STAMP = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' Journal line columns. Each line carries its own date, supplier, account and currency
            ''' settings, plus a debit and credit pair in both local and foreign form.
            ''' </summary>
            Public Class SUPPLIER_JOURNAL_LINE

                Public Const TABLE_NAME = "[cr].[SupplierJournalLine]"

                Public Class FIELDS

                    Public Const SUPPLIER_JOURNAL_LINE_ID = "SupplierJournalLineId"
                    ''' <summary>
                    ''' "SupplierJournalId" is the same string as
                    ''' SUPPLIER_JOURNAL.FIELDS.SUPPLIER_JOURNAL_ID.
                    ''' </summary>
                    Public Const SUPPLIER_JOURNAL_ID = "SupplierJournalId"
                    Public Const TRANSACTION_DATE = "TransactionDate"
                    Public Const SUPPLIER_ID = "SupplierId"
                    Public Const ACCOUNT_ID = "AccountId"
                    Public Const LINE_NO = "LineNo"
                    Public Const REFERENCE = "Reference"
                    Public Const DESCRIPTION = "Description"
                    ''' <summary>
                    ''' DEBIT and CREDIT are separate columns, not one signed amount. FOREIGN_DEBIT
                    ''' and FOREIGN_CREDIT below follow the same split.
                    ''' </summary>
                    Public Const DEBIT = "Debit"
                    Public Const CREDIT = "Credit"
                    Public Const FOREIGN_DEBIT = "ForeignDebit"
                    Public Const FOREIGN_CREDIT = "ForeignCredit"
                    Public Const CURRENCY_ID = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE = "SystemExchangeRate"
                    Public Const PROJECT_ID = "ProjectId"
                    Public Const ANALYSIS_CODE_ID = "AnalysisCodeId"
                    Public Const NOTES = "Notes"
                    Public Const RECORD_STAMP = "RecordStamp"

                End Class

            End Class

            Partial Public Class SUPPLIER_JOURNAL_LINE_OFFSET

                ''' <summary>
                ''' In this declaration SUPPLIER_JOURNAL_LINE_OFFSET declares only its table name
                ''' and no FIELDS class. Because the class is Partial, any other Partial declaration
                ''' of it merges with this one.
                ''' </summary>
                Public Const TABLE_NAME = "[cr].[SupplierJournalLineOffset]"

            End Class

        End Class

    End Class

End Namespace
