Option Strict On
Option Explicit On

Namespace Core.Data.Constants
Partial Public Class CR

    Partial Public Class VIEWS

        Partial Public Class PURCHASE_ORDER_LINE_EXPANDED

            '************************************************************************************************
            ' All the field names for this view
            '************************************************************************************************
            Public Class FIELDS
                ''' <summary>
                ''' These values must equal the column names the view returns. The compiler cannot
                ''' check that, so a mismatched string only fails when a query runs or a column is
                ''' read. Because they are Const, each value is copied into every assembly that uses
                ''' it at compile time. A changed value takes effect there only after that assembly
                ''' is rebuilt.
                ''' </summary>
                Public Const PURCHASE_ORDER_LINE_ID As String = "PurchaseOrderLineId"
                ''' <summary>
                ''' PurchaseOrderLineId and PurchaseOrderId are two ID columns side by side, with
                ''' different strings. A filter written with one does not filter on the other, so
                ''' pick the constant that matches the key actually in hand.
                ''' </summary>
                Public Const PURCHASE_ORDER_ID As String = "PurchaseOrderId"
                ''' <summary>
                ''' PurchaseLineTypeId and PurchaseLineType are separate columns. Both strings
                ''' appear, with the same values, in all three line classes of this file, so code
                ''' that reads the line type works against any of these views by name.
                ''' </summary>
                Public Const PURCHASE_LINE_TYPE_ID As String = "PurchaseLineTypeId"
                Public Const PURCHASE_LINE_TYPE As String = "PurchaseLineType"
                ''' <summary>
                ''' AccountId, ProductId and JobId have their code and description companions in the
                ''' lower block that starts at ACCOUNT_CODE. FixedAssetId keeps its companions right
                ''' beside it. When tracing an ID's related columns, look in both places.
                ''' </summary>
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const JOB_ID As String = "JobId"
                Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                ''' <summary>
                ''' FixedAssetCode and FixedAssetDescription sit next to FixedAssetId rather than in
                ''' the lower lookup block. The requisition line and return line classes use the
                ''' same placement and the same strings.
                ''' </summary>
                Public Const FIXED_ASSET_CODE As String = "FixedAssetCode"
                Public Const FIXED_ASSET_DESCRIPTION As String = "FixedAssetDescription"
                ''' <summary>
                ''' In Transact-SQL, LineNo is a reserved word. These field values carry no
                ''' brackets, unlike the VIEW_NAME constants, so SQL text that names this column has
                ''' to quote it.
                ''' </summary>
                Public Const LINE_NO As String = "LineNo"
                ''' <summary>
                ''' SourceDocumentId, SourceDocumentType, SourceDocumentNumber and SourceLineId form
                ''' one group. The four strings are identical in every line class here, so a helper
                ''' that takes column names as strings can be given any class's values and read the
                ''' same columns.
                ''' </summary>
                Public Const SOURCE_DOCUMENT_ID As String = "SourceDocumentId"
                Public Const SOURCE_DOCUMENT_TYPE As String = "SourceDocumentType"
                Public Const SOURCE_DOCUMENT_NUMBER As String = "SourceDocumentNumber"
                Public Const SOURCE_LINE_ID As String = "SourceLineId"
                ''' <summary>
                ''' Description is the line's own column. The many names ending in Description
                ''' further down, such as AccountDescription or ProductDescription, are separate
                ''' columns, and reading Description never returns any of them.
                ''' </summary>
                Public Const DESCRIPTION As String = "Description"
                ''' <summary>
                ''' AnalysisCodeId, ProjectId and LocationId each get a code and a description name
                ''' in the lower block. PricingMethodId is the odd one: its single companion is
                ''' PricingMethod, with no code or description variant.
                ''' </summary>
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const PRICING_METHOD_ID As String = "PricingMethodId"
                ''' <summary>
                ''' UnitOfMeasureId and UnitOfMeasureFactor are listed here, while UnitOfMeasureCode
                ''' and UnitOfMeasureDescription sit near the end of this class. Only the strings
                ''' matter to queries, so the split placement changes nothing at run time, but both
                ''' spots need editing together.
                ''' </summary>
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                ''' <summary>
                ''' Order lines carry five quantity columns: ordered, delivered, invoiced, returned
                ''' and credited. Of these, only QuantityCredited is shared by exact string with the
                ''' return line class. The requisition line class has none of the five.
                ''' </summary>
                Public Const QUANTITY_ORDERED As String = "QuantityOrdered"
                Public Const QUANTITY_DELIVERED As String = "QuantityDelivered"
                Public Const QUANTITY_INVOICED As String = "QuantityInvoiced"
                Public Const QUANTITY_RETURNED As String = "QuantityReturned"
                Public Const QUANTITY_CREDITED As String = "QuantityCredited"
                ''' <summary>
                ''' UnitCost, UnitCostIncl and Cost are three distinct columns; the Incl suffix
                ''' alone separates the first two. This class holds names only, so no relation
                ''' between the three values is defined or checked here.
                ''' </summary>
                Public Const UNIT_COST As String = "UnitCost"
                Public Const UNIT_COST_INCL As String = "UnitCostIncl"
                Public Const COST As String = "Cost"
                ''' <summary>
                ''' DiscountPercentage and Discount are two columns. Using one name where the other
                ''' is meant still compiles and still reads a real column, so the mistake surfaces
                ''' only as a wrong value.
                ''' </summary>
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const DISCOUNT As String = "Discount"
                ''' <summary>
                ''' TaxCodeId and Tax are separate columns. TaxCodeId's companions, TaxCodeCode and
                ''' TaxCodeDescription, are in the lower block, spelled with the word Code twice.
                ''' </summary>
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const TAX As String = "Tax"
                ''' <summary>
                ''' DeliveryDate appears in the order line and requisition line classes and in the
                ''' requisition header, but in neither return class. Code shared with return lines
                ''' therefore cannot rely on this column.
                ''' </summary>
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const NOTES As String = "Notes"
                ''' <summary>
                ''' Total also appears in both header classes of this file. Header and line columns
                ''' share the string Total but belong to different views, so the view being queried
                ''' decides which total comes back.
                ''' </summary>
                Public Const TOTAL As String = "Total"
                ''' <summary>
                ''' Each FOREIGN_ name here has a counterpart without the prefix above (UnitCost,
                ''' UnitCostIncl, Cost, Discount, Tax, Total). They are separate columns, so a new
                ''' amount column normally needs both names.
                ''' </summary>
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_UNIT_COST_INCL As String = "ForeignUnitCostIncl"
                Public Const FOREIGN_COST As String = "ForeignCost"
                Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                ''' <summary>
                ''' PurchaseAccrualBalance is listed here and on the return header, but not in the
                ''' requisition line or return line classes.
                ''' </summary>
                Public Const PURCHASE_ACCRUAL_BALANCE As String = "PurchaseAccrualBalance"
                ''' <summary>
                ''' CustomFields appears in every class of this file under the same string.
                ''' </summary>
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                ''' <summary>
                ''' CostCentreId, StageId and CostCategoryId are listed in all three line classes
                ''' and in neither header class. Their code and description names sit in the lower
                ''' block of each line class.
                ''' </summary>
                Public Const COST_CENTRE_ID As String = "CostCentreId"
                Public Const STAGE_ID As String = "StageId"
                Public Const COST_CATEGORY_ID As String = "CostCategoryId"
                ''' <summary>
                ''' Charge is listed for order lines and return lines. The requisition line class
                ''' has no Charge name.
                ''' </summary>
                Public Const CHARGE As String = "Charge"
                ''' <summary>
                ''' RecordStamp appears in every class of this file with the same string.
                ''' </summary>
                Public Const RECORD_STAMP As String = "RecordStamp"
                ''' <summary>
                ''' IsLineOutstanding is listed in this class only, among all the classes in the
                ''' file.
                ''' </summary>
                Public Const IS_LINE_OUTSTANDING As String = "IsLineOutstanding"
                ''' <summary>
                ''' Most names from here on pair with an ID constant above, for example PROJECT_ID
                ''' with PROJECT_CODE and PROJECT_DESCRIPTION. Keep the pair in step with its ID
                ''' when a column is added or renamed.
                ''' </summary>
                Public Const ACCOUNT_CODE As String = "AccountCode"
                ''' <summary>
                ''' Account is the one ID with four companions: AccountCode, AccountName,
                ''' AccountNumber and AccountDescription. These are four columns, so picking the
                ''' wrong one compiles and reads a real column, and the error shows up only in the
                ''' data.
                ''' </summary>
                Public Const ACCOUNT_NAME As String = "AccountName"
                Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                Public Const PRODUCT_CODE As String = "ProductCode"
                Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                Public Const JOB_CODE As String = "JobCode"
                Public Const JOB_DESCRIPTION As String = "JobDescription"
                ''' <summary>
                ''' ServiceRequestId breaks the pairing pattern of this block. The ID itself sits
                ''' down here with ServiceRequestNumber and ServiceRequestDescription, and its
                ''' companion is a number rather than a code.
                ''' </summary>
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const SERVICE_REQUEST_NUMBER As String = "ServiceRequestNumber"
                Public Const SERVICE_REQUEST_DESCRIPTION As String = "ServiceRequestDescription"
                ''' <summary>
                ''' Both the constant name and its string double the word Code, as AnalysisCodeCode.
                ''' TaxCodeCode below follows the same form. Shortening either string to tidy the
                ''' name would stop it matching the view's column.
                ''' </summary>
                Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                Public Const PROJECT_CODE As String = "ProjectCode"
                Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                Public Const LOCATION_CODE As String = "LocationCode"
                Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                ''' <summary>
                ''' PricingMethod is the sole companion of PricingMethodId. No class in this file
                ''' lists a pricing method code or description.
                ''' </summary>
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
                ''' PurchaseOrderNumber and PurchaseOrderReference close every line class in this
                ''' file under the same strings. Of the three line classes, only this one also lists
                ''' PurchaseOrderId.
                ''' </summary>
                Public Const PURCHASE_ORDER_NUMBER As String = "PurchaseOrderNumber"
                Public Const PURCHASE_ORDER_REFERENCE As String = "PurchaseOrderReference"
            End Class

        End Class

        ''' <summary>
        ''' Column names and the schema-qualified view name for purchase requisition headers. The
        ''' line view below shares the PurchaseRequisitionId column with it.
        ''' </summary>
        Public Class PURCHASE_REQUISITION_EXPANDED
            ''' <summary>
            ''' The value is already schema-qualified and bracketed, so it goes into SQL text as it
            ''' stands. Wrapping it in brackets again would no longer name this view.
            ''' </summary>
            Public Const VIEW_NAME As String = "[cr].[PurchaseRequisitionExpanded]"

            ''' <summary>
            ''' Each view class here nests its own class named FIELDS, five in all, and they are
            ''' distinct types. Inside its view class, FIELDS means that class's own nested one.
            ''' From outside, it must be reached through the view class, as in
            ''' PURCHASE_REQUISITION_EXPANDED.FIELDS.TOTAL.
            ''' </summary>
            Public Class FIELDS
                ''' <summary>
                ''' PurchaseRequisitionId and PurchaseRequisitionNumber are separate columns. A
                ''' search written against one never matches values held in the other.
                ''' </summary>
                Public Const PURCHASE_REQUISITION_ID As String = "PurchaseRequisitionId"
                Public Const PURCHASE_REQUISITION_NUMBER As String = "PurchaseRequisitionNumber"
                ''' <summary>
                ''' SupplierId's companions are SupplierCode and SupplierName further down. There is
                ''' no supplier description name, unlike the code and description pairs used for
                ''' most other IDs.
                ''' </summary>
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const REFERENCE As String = "Reference"
                ''' <summary>
                ''' TransactionDate and DeliveryDate are two date columns on this header. The return
                ''' header lists TransactionDate but has no DeliveryDate.
                ''' </summary>
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                ''' <summary>
                ''' UserId is a different column from CreatedBy and LastModifiedBy further down.
                ''' Reading one does not give the others.
                ''' </summary>
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                ''' <summary>
                ''' The header carries its own AnalysisCodeId and ProjectId, spelled the same as in
                ''' the line class. Because they belong to separate views, a join of header and line
                ''' views must prefix each with its view; otherwise SQL Server reports an ambiguous
                ''' column name.
                ''' </summary>
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const NOTES As String = "Notes"
                ''' <summary>
                ''' Among amount columns this header lists only Total and ForeignTotal, with no
                ''' cost, discount or tax names, unlike the line classes.
                ''' </summary>
                Public Const TOTAL As String = "Total"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                ''' <summary>
                ''' CurrencyId pairs with CurrencyCode and CurrencyDescription below. Currency names
                ''' appear only in the two header classes; the line classes carry Foreign amounts
                ''' but no currency column.
                ''' </summary>
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                ''' <summary>
                ''' ExchangeRate and SystemExchangeRate are two columns with different strings,
                ''' listed beside ExchangeRateIsFixed. Code that reads the rate must name the one it
                ''' means.
                ''' </summary>
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                ''' <summary>
                ''' DeliveryInstructions is a different column from DeliveryDate, and both header
                ''' classes list it.
                ''' </summary>
                Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                ''' <summary>
                ''' CreatedBy, CreatedOn, LastModifiedBy and LastModifiedOn appear in both header
                ''' classes and in none of the line classes.
                ''' </summary>
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
                Public Const SUPPLIER_CODE As String = "SupplierCode"
                Public Const SUPPLIER_NAME As String = "SupplierName"
                Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                Public Const PROJECT_CODE As String = "ProjectCode"
                Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                Public Const CURRENCY_CODE As String = "CurrencyCode"
                Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                ''' <summary>
                ''' LocationCode and LocationDescription are listed on this header without a
                ''' LocationId name, and the return header is the same. Each line class does list
                ''' LocationId.
                ''' </summary>
                Public Const LOCATION_CODE As String = "LocationCode"
                Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                ''' <summary>
                ''' StatusId has no code or description companion in this class.
                ''' </summary>
                Public Const STATUS_ID As String = "StatusId"
                ''' <summary>
                ''' AssessedById and AssessedBy are two columns, and NextAssessor is a third.
                ''' Together with StatusId and the approval group pair, these names appear only in
                ''' this class within the file.
                ''' </summary>
                Public Const ASSESSED_BY_ID As String = "AssessedById"
                Public Const ASSESSED_BY As String = "AssessedBy"
                Public Const NEXT_ASSESSOR As String = "NextAssessor"
                ''' <summary>
                ''' The approval group has code and description names here but no ApprovalGroupId
                ''' name.
                ''' </summary>
                Public Const APPROVAL_GROUP_CODE As String = "ApprovalGroupCode"
                Public Const APPROVAL_GROUP_DESCRIPTION As String = "ApprovalGroupDescription"
                ''' <summary>
                ''' HasDocument appears in both header classes under the same string.
                ''' </summary>
                Public Const HAS_DOCUMENT As String = "HasDocument"
            End Class


        End Class

        ''' <summary>
        ''' Column names and view name for purchase requisition lines. Each row refers to its header
        ''' through PurchaseRequisitionId.
        ''' </summary>
        Public Class PURCHASE_REQUISITION_LINE_EXPANDED
            ''' <summary>
            ''' Each VIEW_NAME sits beside the FIELDS class of the same outer type. Pairing a
            ''' VIEW_NAME with another class's FIELDS still compiles and only fails, or reads the
            ''' wrong column, when the query runs.
            ''' </summary>
            Public Const VIEW_NAME As String = "[cr].[PurchaseRequisitionLineExpanded]"

            ''' <summary>
            ''' These names are written out again rather than taken from the header's FIELDS class.
            ''' A column both views share is therefore spelled twice and has to be changed in both
            ''' places.
            ''' </summary>
            Public Class FIELDS
                ''' <summary>
                ''' PurchaseRequisitionLineId identifies one line, while PurchaseRequisitionId on
                ''' the next line is the header's key. Filtering by the wrong one of the two returns
                ''' either no rows or every line of a requisition.
                ''' </summary>
                Public Const PURCHASE_REQUISITION_LINE_ID As String = "PurchaseRequisitionLineId"
                Public Const PURCHASE_REQUISITION_ID As String = "PurchaseRequisitionId"
                ''' <summary>
                ''' The names from here on repeat in the order and return line classes with the same
                ''' values. Each class holds its own copy, so renaming a column in one view means
                ''' editing that class alone, and the others keep the old string.
                ''' </summary>
                Public Const PURCHASE_LINE_TYPE_ID As String = "PurchaseLineTypeId"
                Public Const PURCHASE_LINE_TYPE As String = "PurchaseLineType"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const JOB_ID As String = "JobId"
                Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                Public Const FIXED_ASSET_CODE As String = "FixedAssetCode"
                Public Const FIXED_ASSET_DESCRIPTION As String = "FixedAssetDescription"
                ''' <summary>
                ''' This is the same LineNo string as in the order line and return line classes, so
                ''' the quoting noted on the order line constant applies here too.
                ''' </summary>
                Public Const LINE_NO As String = "LineNo"
                Public Const SOURCE_DOCUMENT_ID As String = "SourceDocumentId"
                Public Const SOURCE_DOCUMENT_TYPE As String = "SourceDocumentType"
                Public Const SOURCE_DOCUMENT_NUMBER As String = "SourceDocumentNumber"
                Public Const SOURCE_LINE_ID As String = "SourceLineId"
                Public Const DESCRIPTION As String = "Description"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const PRICING_METHOD_ID As String = "PricingMethodId"
                ''' <summary>
                ''' Requisition lines carry a single Quantity column, while order lines split
                ''' quantity into ordered, delivered, invoiced, returned and credited columns. Code
                ''' shared between line kinds cannot read quantity through one name.
                ''' </summary>
                Public Const QUANTITY As String = "Quantity"
                ''' <summary>
                ''' From here the amount names, both the base set and the Foreign set, match the
                ''' order line class string for string. The requisition line simply has no
                ''' PurchaseAccrualBalance or Charge.
                ''' </summary>
                Public Const UNIT_COST As String = "UnitCost"
                Public Const UNIT_COST_INCL As String = "UnitCostIncl"
                Public Const COST As String = "Cost"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const DISCOUNT As String = "Discount"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const TAX As String = "Tax"
                ''' <summary>
                ''' This is the same string as the header's DeliveryDate but a column of a different
                ''' view. A query joining both views must prefix each with its view name to keep
                ''' them apart.
                ''' </summary>
                Public Const DELIVERY_DATE As String = "DeliveryDate"
                Public Const NOTES As String = "Notes"
                Public Const TOTAL As String = "Total"
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_UNIT_COST_INCL As String = "ForeignUnitCostIncl"
                Public Const FOREIGN_COST As String = "ForeignCost"
                Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const COST_CENTRE_ID As String = "CostCentreId"
                Public Const STAGE_ID As String = "StageId"
                Public Const COST_CATEGORY_ID As String = "CostCategoryId"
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
                ''' <summary>
                ''' All four unit of measure names sit together here. The order and return line
                ''' classes list the Id and Factor higher up and the Code and Description near the
                ''' end, but the strings are the same in all three.
                ''' </summary>
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
                Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                ''' <summary>
                ''' A requisition line lists PurchaseOrderNumber and PurchaseOrderReference but no
                ''' PurchaseOrderId name, so this class offers no order key to filter or join on.
                ''' </summary>
                Public Const PURCHASE_ORDER_NUMBER As String = "PurchaseOrderNumber"
                Public Const PURCHASE_ORDER_REFERENCE As String = "PurchaseOrderReference"

            End Class
        End Class

        ''' <summary>
        ''' Column names and view name for purchase return headers. The return line view shares the
        ''' PurchaseReturnId column with it.
        ''' </summary>
        Public Class PURCHASE_RETURN_EXPANDED
            Public Const VIEW_NAME As String = "[cr].[PurchaseReturnExpanded]"

            Public Class FIELDS
                ''' <summary>
                ''' A second constant with an existing name in one FIELDS class fails to compile. A
                ''' second name with an existing value compiles, so check the string itself when
                ''' adding a column.
                ''' </summary>
                Public Const PURCHASE_RETURN_ID As String = "PurchaseReturnId"
                Public Const PURCHASE_RETURN_NUMBER As String = "PurchaseReturnNumber"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const REFERENCE As String = "Reference"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                ''' <summary>
                ''' TaxInclusive appears only in this class within the file; the requisition header
                ''' has no matching name.
                ''' </summary>
                Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const NOTES As String = "Notes"
                Public Const AUTO_GENERATED As String = "AutoGenerated"
                Public Const TOTAL As String = "Total"
                Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                ''' <summary>
                ''' This is the same string as the order line class's PurchaseAccrualBalance, but
                ''' here it names a header column of the return view.
                ''' </summary>
                Public Const PURCHASE_ACCRUAL_BALANCE As String = "PurchaseAccrualBalance"
                ''' <summary>
                ''' BatchNo, SequenceNo and AuditNo further down are listed only in this class
                ''' within the file.
                ''' </summary>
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
                ''' <summary>
                ''' SupplierCode, OrderSupplierCode and InvoiceSupplierCode, each with its own name
                ''' column, are three distinct columns. Reading one does not give the value of
                ''' another.
                ''' </summary>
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
                ''' <summary>
                ''' SourceOrderId is listed on this header and, with the same string, on the return
                ''' line class next to SourceOrderLineId. The header-level and line-level columns
                ''' live in different views.
                ''' </summary>
                Public Const SOURCE_ORDER_ID As String = "SourceOrderId"

            End Class
        End Class

        ''' <summary>
        ''' Column names and view name for purchase return lines. Each row refers to its header
        ''' through PurchaseReturnId.
        ''' </summary>
        Public Class PURCHASE_RETURN_LINE_EXPANDED
            ''' <summary>
            ''' This differs from the header's VIEW_NAME only by the word Line. Swapping the two
            ''' still compiles and queries the other view, so header rows come back where line rows
            ''' were expected.
            ''' </summary>
            Public Const VIEW_NAME As String = "[cr].[PurchaseReturnLineExpanded]"

            Public Class FIELDS
                ''' <summary>
                ''' PurchaseReturnLineId is this view's line key. The next name, PurchaseReturnId,
                ''' has the same string as the header's key.
                ''' </summary>
                Public Const PURCHASE_RETURN_LINE_ID As String = "PurchaseReturnLineId"
                Public Const PURCHASE_RETURN_ID As String = "PurchaseReturnId"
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
                ''' <summary>
                ''' SourceOrderId and SourceOrderLineId are separate columns from SourceDocumentId
                ''' and SourceLineId above. A lookup by one pair does not read the other.
                ''' </summary>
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
                ''' The value is QuantityReturn, not QuantityReturned as on order lines. The two
                ''' strings name different columns in different views, so one cannot stand in for
                ''' the other.
                ''' </summary>
                Public Const QUANTITY_RETURN As String = "QuantityReturn"
                ''' <summary>
                ''' QuantityBackOrder is listed only for return lines. With QuantityReturn and
                ''' QuantityCredited, it makes three quantity columns here, against five on order
                ''' lines and one on requisition lines.
                ''' </summary>
                Public Const QUANTITY_BACK_ORDER As String = "QuantityBackOrder"
                Public Const QUANTITY_CREDITED As String = "QuantityCredited"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const UNIT_COST_INCL As String = "UnitCostIncl"
                Public Const COST As String = "Cost"
                Public Const STOCK_VALUE As String = "StockValue"
                Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                Public Const DISCOUNT As String = "Discount"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const TAX As String = "Tax"
                Public Const NOTES As String = "Notes"
                Public Const TOTAL As String = "Total"
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_UNIT_COST_INCL As String = "ForeignUnitCostIncl"
                Public Const FOREIGN_COST As String = "ForeignCost"
                ''' <summary>
                ''' ForeignStockValue pairs with StockValue. Among the line classes in this file,
                ''' only the return line view lists these two.
                ''' </summary>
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
                ''' <summary>
                ''' The lookup block from here to PurchaseOrderReference matches the order line
                ''' class name for name and string for string, in the same order.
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
                ''' Return lines list these two beside SourceOrderId and SourceOrderLineId, but this
                ''' class has no PurchaseOrderId name.
                ''' </summary>
                Public Const PURCHASE_ORDER_NUMBER As String = "PurchaseOrderNumber"
                Public Const PURCHASE_ORDER_REFERENCE As String = "PurchaseOrderReference"

            End Class
        End Class

    End Class

End Class
End Namespace
