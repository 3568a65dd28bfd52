' Gives C# and VB callers one place for the SQL Server object and column names of the job-costing
' views, so code that builds queries or reads result columns can use named constants instead of
' repeating raw strings. Each nested class stands for one view: VIEW_NAME holds its
' schema-qualified name, and a nested FIELDS class holds one string constant per column. The
' values are Public Const, so the compiler copies them into every assembly that uses them;
' changing a value means rebuilding those callers too. Importing JC.VIEWS lets code in this
' namespace reach the view classes without writing the full path each time.
Imports Calvefen.Vision.Platform.Core.Data.Constants.JC.VIEWS

Namespace Core.Data.Constants
Partial Public Class JC

#Region " Views / Queries"

    Partial Public Class VIEWS

        Partial Public Class JOB_COST_LINE_EXPANDED
            ''' <summary>
            ''' This part of JOB_COST_LINE_EXPANDED adds only its column names. Each constant's
            ''' value must match the view's column name exactly, because a literal is never checked
            ''' against the database when it compiles. A wrong value only shows up at run time, when
            ''' the query or column lookup fails.
            ''' </summary>
            Public Class FIELDS
                ''' <summary>
                ''' The key and foreign-key columns come first, and the joined code, name and
                ''' description columns come after CUSTOM_FIELDS. Keeping that grouping makes it
                ''' easy to match an id column with the lookup text columns that go with it, such as
                ''' STAGE_ID with STAGE_CODE and STAGE_DESCRIPTION.
                ''' </summary>
                Public Const JOB_COST_LINE_ID = "JobCostLineId"
                Public Const JOB_COST_ID = "JobCostId"
                Public Const JOB_LINE_TYPE_ID = "JobLineTypeId"
                Public Const ACCOUNT_ID = "AccountId"
                Public Const PRODUCT_ID = "ProductId"
                Public Const SUPPLIER_ID = "SupplierId"
                Public Const STAFF_ID = "StaffId"
                Public Const LINE_NO = "LineNo"
                Public Const TRANSACTION_NUMBER = "TransactionNumber"
                Public Const GROUP_REFERENCE = "GroupReference"
                Public Const REFERENCE = "Reference"
                Public Const DESCRIPTION = "Description"
                Public Const LOCATION_ID = "LocationId"
                Public Const UNIT_OF_MEASURE_ID = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR = "UnitOfMeasureFactor"
                Public Const LABOUR_TYPE_ID = "LabourTypeId"
                Public Const LABOUR_RATE_ID = "LabourRateId"
                Public Const STAGE_ID = "StageId"
                Public Const COST_CENTRE_ID = "CostCentreId"
                Public Const QUANTITY = "Quantity"
                Public Const UNIT_COST = "UnitCost"
                Public Const COST = "Cost"
                Public Const UNIT_CHARGE = "UnitCharge"
                Public Const CHARGE = "Charge"
                Public Const COST_CATEGORY_ID = "CostCategoryId"
                Public Const TAX = "Tax"
                Public Const TAX_CODE_ID = "TaxCodeId"
                ''' <summary>
                ''' The Foreign columns sit beside CURRENCY_ID and the three exchange-rate columns.
                ''' A caller that reads both amounts of a row uses pairs such as UNIT_COST and
                ''' FOREIGN_UNIT_COST, which resolve to "UnitCost" and "ForeignUnitCost".
                ''' </summary>
                Public Const FOREIGN_UNIT_COST = "ForeignUnitCost"
                Public Const FOREIGN_COST = "ForeignCost"
                Public Const FOREIGN_TAX = "ForeignTax"
                Public Const CURRENCY_ID = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE = "SystemExchangeRate"
                Public Const NOTES = "Notes"
                ''' <summary>
                ''' RECORD_STAMP and CUSTOM_FIELDS have the same values, "RecordStamp" and
                ''' "CustomFields", in every line and header view here. Shared code can therefore
                ''' read them by the same string whichever view a row came from.
                ''' </summary>
                Public Const RECORD_STAMP = "RecordStamp"
                Public Const CUSTOM_FIELDS = "CustomFields"
                ''' <summary>
                ''' The joined lookup columns start here. The staff name comes back as two columns,
                ''' StaffFirstName and StaffLastName. The credit line view instead exposes a single
                ''' StaffName, so code that shows staff for both kinds of line has to handle each
                ''' shape.
                ''' </summary>
                Public Const ACCOUNT_CODE = "AccountCode"
                Public Const ACCOUNT_NAME = "AccountName"
                Public Const ACCOUNT_NUMBER = "AccountNumber"
                Public Const ACCOUNT_DESCRIPTION = "AccountDescription"
                Public Const PRODUCT_CODE = "ProductCode"
                Public Const PRODUCT_DESCRIPTION = "ProductDescription"
                Public Const STAFF_CODE = "StaffCode"
                Public Const STAFF_FIRST_NAME = "StaffFirstName"
                Public Const STAFF_LAST_NAME = "StaffLastName"
                Public Const LOCATION_CODE = "LocationCode"
                Public Const LOCATION_DESCRIPTION = "LocationDescription"
                Public Const PROJECT_CODE = "ProjectCode"
                Public Const PROJECT_DESCRIPTION = "ProjectDescription"
                Public Const TAX_CODE_CODE = "TaxCodeCode"
                Public Const TAX_CODE_DESCRIPTION = "TaxCodeDescription"
                Public Const LABOUR_TYPE = "LabourType"
                Public Const LABOUR_RATE_CODE = "LabourRateCode"
                Public Const LABOUR_RATE_DESCRIPTION = "LabourRateDescription"
                Public Const COST_CENTRE_CODE = "CostCentreCode"
                Public Const COST_CENTRE_DESCRIPTION = "CostCentreDescription"
                Public Const STAGE_CODE = "StageCode"
                Public Const STAGE_DESCRIPTION = "StageDescription"
                Public Const COST_CATEGORY_CODE = "CostCategoryCode"
                Public Const COST_CATEGORY_DESCRIPTION = "CostCategoryDescription"
                Public Const CURRENCY_CODE = "CurrencyCode"
                Public Const CURRENCY_DESCRIPTION = "CurrencyDescription"
                Public Const UNIT_OF_MEASURE_CODE = "UnitOfMeasureCode"
                Public Const UNIT_OF_MEASURE_DESCRIPTION = "UnitOfMeasureDescription"

            End Class
        End Class

        ''' <summary>
        ''' The credit line view sits under JC.VIEWS like the others. Its FIELDS class reuses many
        ''' names from the cost and estimate line views, such as DESCRIPTION and LINE_NO, with the
        ''' same values. Callers therefore need the full path, for example
        ''' JOB_CREDIT_LINE_EXPANDED.FIELDS.DESCRIPTION, to show which view they mean.
        ''' </summary>
        Public Class JOB_CREDIT_LINE_EXPANDED
            ''' <summary>
            ''' The name is already in square brackets and includes the jc schema. It can be put
            ''' straight into SQL text: "SELECT * FROM " &amp; VIEW_NAME becomes "SELECT * FROM
            ''' [jc].[JobCreditLineExpanded]". Column values are bare, so any bracketing of columns
            ''' is left to the code that builds the query.
            ''' </summary>
            Public Const VIEW_NAME = "[jc].[JobCreditLineExpanded]"

            Public Class FIELDS
                Public Const JOB_CREDIT_LINE_ID = "JobCreditLineId"
                Public Const JOB_CREDIT_ID = "JobCreditId"
                ''' <summary>
                ''' SourceLineId, JobEstimateLineId and PostCostLineId are separate id columns on a
                ''' credit line, each pointing at another line record. Code that follows a credit
                ''' line back to where it came from reads these by their constants.
                ''' </summary>
                Public Const SOURCE_LINE_ID = "SourceLineId"
                Public Const LINE_NO = "LineNo"
                Public Const DESCRIPTION = "Description"
                Public Const ANALYSIS_CODE_ID = "AnalysisCodeId"
                Public Const SALES_REPRESENTATIVE_ID = "SalesRepresentativeId"
                Public Const JOB_ESTIMATE_LINE_ID = "JobEstimateLineId"
                Public Const POST_COST_LINE_ID = "PostCostLineId"
                Public Const QUANTITY = "Quantity"
                ''' <summary>
                ''' In this view each quantity and money amount comes in up to four forms: the base
                ''' column, a Claimed form, an Estimated form and, for money, a Foreign version of
                ''' each. For example, CHARGE, CLAIMED_CHARGE, ESTIMATED_CHARGE, FOREIGN_CHARGE,
                ''' FOREIGN_CLAIMED_CHARGE and FOREIGN_ESTIMATED_CHARGE resolve to six distinct
                ''' column names.
                ''' </summary>
                Public Const CLAIMED_QUANTITY = "ClaimedQuantity"
                Public Const ESTIMATED_QUANTITY = "EstimatedQuantity"
                Public Const UNIT_COST = "UnitCost"
                Public Const COST = "Cost"
                Public Const CLAIMED_COST = "ClaimedCost"
                Public Const ESTIMATED_COST = "EstimatedCost"
                Public Const FOREIGN_UNIT_COST = "ForeignUnitCost"
                Public Const FOREIGN_COST = "ForeignCost"
                Public Const FOREIGN_CLAIMED_COST = "ForeignClaimedCost"
                Public Const FOREIGN_ESTIMATED_COST = "ForeignEstimatedCost"
                Public Const UNIT_CHARGE = "UnitCharge"
                Public Const CHARGE = "Charge"
                Public Const CLAIMED_CHARGE = "ClaimedCharge"
                Public Const ESTIMATED_CHARGE = "EstimatedCharge"
                Public Const FOREIGN_UNIT_CHARGE = "ForeignUnitCharge"
                Public Const FOREIGN_CHARGE = "ForeignCharge"
                Public Const FOREIGN_CLAIMED_CHARGE = "ForeignClaimedCharge"
                Public Const FOREIGN_ESTIMATED_CHARGE = "ForeignEstimatedCharge"
                Public Const TAX_CODE_ID = "TaxCodeId"
                Public Const TAX = "Tax"
                Public Const FOREIGN_TAX = "ForeignTax"
                ''' <summary>
                ''' TOTAL and FOREIGN_TOTAL belong only to the credit line view among the line views
                ''' here. Code shared with the cost or estimate line views cannot assume a "Total"
                ''' column is present.
                ''' </summary>
                Public Const TOTAL = "Total"
                Public Const FOREIGN_TOTAL = "ForeignTotal"
                Public Const NOTES = "Notes"
                Public Const CUSTOM_FIELDS = "CustomFields"
                Public Const RECORD_STAMP = "RecordStamp"
                Public Const JOB_LINE_TYPE_ID = "JobLineTypeId"
                Public Const ACCOUNT_ID = "AccountId"
                Public Const ACCOUNT_CODE = "AccountCode"
                Public Const ACCOUNT_DESCRIPTION = "AccountDescription"
                Public Const PRODUCT_ID = "ProductId"
                Public Const PRODUCT_CODE = "ProductCode"
                Public Const PRODUCT_DESCRIPTION = "ProductDescription"
                Public Const SUPPLIER_ID = "SupplierId"
                Public Const SUPPLIER_CODE = "SupplierCode"
                Public Const SUPPLIER_NAME = "SupplierName"
                Public Const STAFF_ID = "StaffId"
                Public Const STAFF_CODE = "StaffCode"
                ''' <summary>
                ''' StaffName is one column here, unlike the first and last name pair in the other
                ''' line views.
                ''' </summary>
                Public Const STAFF_NAME = "StaffName"
                Public Const LABOUR_RATE_ID = "LabourRateId"
                Public Const LABOUR_RATE_CODE = "LabourRateCode"
                Public Const LABOUR_RATE_DESCRIPTION = "LabourRateDescription"
                Public Const STAGE_ID = "StageId"
                Public Const STAGE_CODE = "StageCode"
                Public Const STAGE_DESCRIPTION = "StageDescription"
                Public Const COST_CENTRE_ID = "CostCentreId"
                Public Const COST_CENTRE_CODE = "CostCentreCode"
                Public Const COST_CENTRE_DESCRIPTION = "CostCentreDescription"
                Public Const COST_CATEGORY_ID = "CostCategoryId"
                Public Const COST_CATEGORY_CODE = "CostCategoryCode"
                Public Const COST_CATEGORY_DESCRIPTION = "CostCategoryDescription"
                Public Const TRANSACTION_DATE = "TransactionDate"
                Public Const TRANSACTION_NUMBER = "TransactionNumber"
                Public Const REFERENCE = "Reference"
                Public Const JOB_ESTIMATE_ID = "JobEstimateId"
                Public Const LABOUR_TYPE_ID = "LabourTypeId"
                ''' <summary>
                ''' The credit line carries its estimate's number and reference as joined columns,
                ''' JobEstimateNumber and EstimateReference. These can be shown without a second
                ''' query against JOB_ESTIMATE_EXPANDED.
                ''' </summary>
                Public Const JOB_ESTIMATE_NUMBER = "JobEstimateNumber"
                Public Const ESTIMATE_REFERENCE = "EstimateReference"
                Public Const SALES_REPRESENTATIVE_CODE = "SalesRepresentativeCode"
                Public Const SALES_REPRESENTATIVE_NAME = "SalesRepresentativeName"
                Public Const TAX_CODE_CODE = "TaxCodeCode"
                Public Const TAX_CODE_DESCRIPTION = "TaxCodeDescription"
                Public Const ANALYSIS_CODE_CODE = "AnalysisCodeCode"
                Public Const ANALYSIS_CODE_DESCRIPTION = "AnalysisCodeDescription"
                Public Const UNIT_OF_MEASURE_ID = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_CODE = "UnitOfMeasureCode"
                Public Const UNIT_OF_MEASURE_DESCRIPTION = "UnitOfMeasureDescription"
            End Class
        End Class

        ''' <summary>
        ''' Header-level view for estimates. Its columns are totals, status, audit fields and
        ''' project lookups, not per-line amounts; the lines are read through
        ''' JOB_ESTIMATE_LINE_EXPANDED and linked by JobEstimateId.
        ''' </summary>
        Public Class JOB_ESTIMATE_EXPANDED
            Public Const VIEW_NAME = "[jc].[JobEstimateExpanded]"

            Public Class FIELDS
                Public Const JOB_ESTIMATE_ID = "JobEstimateId"
                Public Const JOB_ID = "JobId"
                Public Const JOB_ESTIMATE_NUMBER = "JobEstimateNumber"
                Public Const REFERENCE = "Reference"
                Public Const TRANSACTION_DATE = "TransactionDate"
                Public Const USER_ID = "UserId"
                ''' <summary>
                ''' IS_POSTED and JOB_ESTIMATE_STATUS_ID are separate columns. ESTIMATE_STATUS is
                ''' the joined text that goes with the status id.
                ''' </summary>
                Public Const IS_POSTED = "IsPosted"
                Public Const TOTAL_COST = "TotalCost"
                Public Const TOTAL_OUTSTANDING = "TotalOutstanding"
                Public Const TOTAL_CHARGE = "TotalCharge"
                Public Const FOREIGN_TOTAL = "ForeignTotal"
                Public Const JOB_ESTIMATE_STATUS_ID = "JobEstimateStatusId"
                Public Const NOTES = "Notes"
                Public Const ESTIMATE_STATUS = "EstimateStatus"
                ''' <summary>
                ''' CreatedBy, CreatedOn, LastModifiedBy and LastModifiedOn appear with the same
                ''' values in the estimate, estimate template and job views. Audit display code can
                ''' use one set of strings for all three.
                ''' </summary>
                Public Const CREATED_BY = "CreatedBy"
                Public Const CREATED_ON = "CreatedOn"
                Public Const LAST_MODIFIED_BY = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON = "LastModifiedOn"
                Public Const RECORD_STAMP = "RecordStamp"
                Public Const CUSTOM_FIELDS = "CustomFields"
                Public Const PROJECT_CODE = "ProjectCode"
                Public Const PROJECT_NAME = "ProjectName"
                Public Const PROJECT_DESCRIPTION = "ProjectDescription"
                ''' <summary>
                ''' HasDocument appears only in this view among those named here.
                ''' </summary>
                Public Const HAS_DOCUMENT = "HasDocument"
            End Class
        End Class

        ''' <summary>
        ''' The estimate line view has the same column set as the cost line view. It adds
        ''' OUTSTANDING and the supplier code and name, so code written against one can mostly be
        ''' pointed at the other by switching the view class prefix.
        ''' </summary>
        Public Class JOB_ESTIMATE_LINE_EXPANDED
            Public Const VIEW_NAME = "[jc].[JobEstimateLineExpanded]"

            Public Class FIELDS
                Public Const JOB_ESTIMATE_LINE_ID = "JobEstimateLineId"
                Public Const JOB_ESTIMATE_ID = "JobEstimateId"
                Public Const JOB_LINE_TYPE_ID = "JobLineTypeId"
                Public Const ACCOUNT_ID = "AccountId"
                Public Const PRODUCT_ID = "ProductId"
                Public Const SUPPLIER_ID = "SupplierId"
                Public Const STAFF_ID = "StaffId"
                Public Const LINE_NO = "LineNo"
                Public Const TRANSACTION_NUMBER = "TransactionNumber"
                Public Const GROUP_REFERENCE = "GroupReference"
                Public Const REFERENCE = "Reference"
                Public Const DESCRIPTION = "Description"
                Public Const LOCATION_ID = "LocationId"
                Public Const UNIT_OF_MEASURE_ID = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR = "UnitOfMeasureFactor"
                Public Const LABOUR_TYPE_ID = "LabourTypeId"
                Public Const LABOUR_RATE_ID = "LabourRateId"
                Public Const STAGE_ID = "StageId"
                Public Const COST_CENTRE_ID = "CostCentreId"
                Public Const QUANTITY = "Quantity"
                ''' <summary>
                ''' "Outstanding" is the per-line column that exists in this line view and not in
                ''' the cost line view.
                ''' </summary>
                Public Const OUTSTANDING = "Outstanding"
                Public Const UNIT_COST = "UnitCost"
                Public Const COST = "Cost"
                Public Const UNIT_CHARGE = "UnitCharge"
                Public Const CHARGE = "Charge"
                Public Const COST_CATEGORY_ID = "CostCategoryId"
                Public Const TAX = "Tax"
                Public Const TAX_CODE_ID = "TaxCodeId"
                Public Const FOREIGN_UNIT_COST = "ForeignUnitCost"
                Public Const FOREIGN_COST = "ForeignCost"
                Public Const FOREIGN_TAX = "ForeignTax"
                Public Const CURRENCY_ID = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE = "SystemExchangeRate"
                Public Const NOTES = "Notes"
                Public Const RECORD_STAMP = "RecordStamp"
                Public Const CUSTOM_FIELDS = "CustomFields"
                Public Const SUPPLIER_CODE = "SupplierCode"
                Public Const SUPPLIER_NAME = "SupplierName"
                Public Const ACCOUNT_CODE = "AccountCode"
                Public Const ACCOUNT_NAME = "AccountName"
                Public Const ACCOUNT_NUMBER = "AccountNumber"
                Public Const ACCOUNT_DESCRIPTION = "AccountDescription"
                Public Const PRODUCT_CODE = "ProductCode"
                Public Const PRODUCT_DESCRIPTION = "ProductDescription"
                Public Const STAFF_CODE = "StaffCode"
                Public Const STAFF_FIRST_NAME = "StaffFirstName"
                Public Const STAFF_LAST_NAME = "StaffLastName"
                Public Const LOCATION_CODE = "LocationCode"
                Public Const LOCATION_DESCRIPTION = "LocationDescription"
                Public Const PROJECT_CODE = "ProjectCode"
                Public Const PROJECT_DESCRIPTION = "ProjectDescription"
                Public Const TAX_CODE_CODE = "TaxCodeCode"
                Public Const TAX_CODE_DESCRIPTION = "TaxCodeDescription"
                Public Const LABOUR_TYPE = "LabourType"
                Public Const LABOUR_RATE_CODE = "LabourRateCode"
                Public Const LABOUR_RATE_DESCRIPTION = "LabourRateDescription"
                Public Const COST_CENTRE_CODE = "CostCentreCode"
                Public Const COST_CENTRE_DESCRIPTION = "CostCentreDescription"
                Public Const STAGE_CODE = "StageCode"
                Public Const STAGE_DESCRIPTION = "StageDescription"
                Public Const COST_CATEGORY_CODE = "CostCategoryCode"
                Public Const COST_CATEGORY_DESCRIPTION = "CostCategoryDescription"
                Public Const CURRENCY_CODE = "CurrencyCode"
                Public Const CURRENCY_DESCRIPTION = "CurrencyDescription"
                Public Const UNIT_OF_MEASURE_CODE = "UnitOfMeasureCode"
                Public Const UNIT_OF_MEASURE_DESCRIPTION = "UnitOfMeasureDescription"
            End Class
        End Class

        ''' <summary>
        ''' Template headers share several columns with the estimate header, such as Reference, the
        ''' totals and the audit fields. They have IsActive and the fixed cost and charge flags
        ''' instead of a posting flag or status.
        ''' </summary>
        Public Class JOB_ESTIMATE_TEMPLATE_EXPANDED
            Public Const VIEW_NAME = "[jc].[JobEstimateTemplateExpanded]"

            Public Class FIELDS
                Public Const JOB_ESTIMATE_TEMPLATE_ID = "JobEstimateTemplateId"
                Public Const JOB_ID = "JobId"
                Public Const JOB_ESTIMATE_TEMPLATE_NUMBER = "JobEstimateTemplateNumber"
                Public Const REFERENCE = "Reference"
                Public Const USER_ID = "UserId"
                Public Const TOTAL_COST = "TotalCost"
                Public Const TOTAL_CHARGE = "TotalCharge"
                Public Const FOREIGN_TOTAL = "ForeignTotal"
                Public Const NOTES = "Notes"
                Public Const IS_ACTIVE = "IsActive"
                ''' <summary>
                ''' IsFixedCost and IsFixedCharge are two independent columns, so a template row can
                ''' have either, both or neither set.
                ''' </summary>
                Public Const IS_FIXED_COST = "IsFixedCost"
                Public Const IS_FIXED_CHARGE = "IsFixedCharge"
                Public Const CREATED_BY = "CreatedBy"
                Public Const CREATED_ON = "CreatedOn"
                Public Const LAST_MODIFIED_BY = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON = "LastModifiedOn"
                Public Const RECORD_STAMP = "RecordStamp"
                Public Const CUSTOM_FIELDS = "CustomFields"
                Public Const PROJECT_ID = "ProjectId"
                Public Const PROJECT_CODE = "ProjectCode"
                Public Const PROJECT_NAME = "ProjectName"
                Public Const PROJECT_DESCRIPTION = "ProjectDescription"
            End Class
        End Class

        ''' <summary>
        ''' The template line view mirrors the estimate line view, without OUTSTANDING and with
        ''' PROJECT_ID. Stage and cost-centre ids are listed before the labour ids here. The order
        ''' of Const declarations has no effect on column order in a query.
        ''' </summary>
        Public Class JOB_ESTIMATE_TEMPLATE_LINE_EXPANDED
            Public Const VIEW_NAME = "[jc].[JobEstimateTemplateLineExpanded]"

            Public Class FIELDS
                Public Const JOB_ESTIMATE_TEMPLATE_LINE_ID = "JobEstimateTemplateLineId"
                Public Const JOB_ESTIMATE_TEMPLATE_ID = "JobEstimateTemplateId"
                Public Const JOB_LINE_TYPE_ID = "JobLineTypeId"
                Public Const ACCOUNT_ID = "AccountId"
                Public Const PRODUCT_ID = "ProductId"
                Public Const SUPPLIER_ID = "SupplierId"
                Public Const STAFF_ID = "StaffId"
                Public Const LINE_NO = "LineNo"
                Public Const TRANSACTION_NUMBER = "TransactionNumber"
                Public Const GROUP_REFERENCE = "GroupReference"
                Public Const REFERENCE = "Reference"
                Public Const DESCRIPTION = "Description"
                Public Const LOCATION_ID = "LocationId"
                Public Const UNIT_OF_MEASURE_ID = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR = "UnitOfMeasureFactor"
                Public Const STAGE_ID = "StageId"
                Public Const COST_CENTRE_ID = "CostCentreId"
                Public Const LABOUR_TYPE_ID = "LabourTypeId"
                Public Const LABOUR_RATE_ID = "LabourRateId"
                Public Const QUANTITY = "Quantity"
                Public Const UNIT_COST = "UnitCost"
                Public Const COST = "Cost"
                Public Const UNIT_CHARGE = "UnitCharge"
                Public Const CHARGE = "Charge"
                Public Const COST_CATEGORY_ID = "CostCategoryId"
                Public Const TAX = "Tax"
                Public Const TAX_CODE_ID = "TaxCodeId"
                Public Const FOREIGN_UNIT_COST = "ForeignUnitCost"
                Public Const FOREIGN_COST = "ForeignCost"
                Public Const FOREIGN_TAX = "ForeignTax"
                Public Const CURRENCY_ID = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE = "SystemExchangeRate"
                Public Const NOTES = "Notes"
                Public Const RECORD_STAMP = "RecordStamp"
                Public Const CUSTOM_FIELDS = "CustomFields"
                Public Const SUPPLIER_CODE = "SupplierCode"
                Public Const SUPPLIER_NAME = "SupplierName"
                Public Const ACCOUNT_CODE = "AccountCode"
                Public Const ACCOUNT_NAME = "AccountName"
                Public Const ACCOUNT_NUMBER = "AccountNumber"
                Public Const ACCOUNT_DESCRIPTION = "AccountDescription"
                Public Const PRODUCT_CODE = "ProductCode"
                Public Const PRODUCT_DESCRIPTION = "ProductDescription"
                Public Const STAFF_CODE = "StaffCode"
                Public Const STAFF_FIRST_NAME = "StaffFirstName"
                Public Const STAFF_LAST_NAME = "StaffLastName"
                Public Const LOCATION_CODE = "LocationCode"
                Public Const LOCATION_DESCRIPTION = "LocationDescription"
                ''' <summary>
                ''' PROJECT_ID sits with the project lookup columns rather than with the other id
                ''' columns near the top.
                ''' </summary>
                Public Const PROJECT_ID = "ProjectId"
                Public Const PROJECT_CODE = "ProjectCode"
                Public Const PROJECT_DESCRIPTION = "ProjectDescription"
                Public Const TAX_CODE_CODE = "TaxCodeCode"
                Public Const TAX_CODE_DESCRIPTION = "TaxCodeDescription"
                Public Const LABOUR_TYPE = "LabourType"
                Public Const LABOUR_RATE_CODE = "LabourRateCode"
                Public Const LABOUR_RATE_DESCRIPTION = "LabourRateDescription"
                Public Const COST_CENTRE_CODE = "CostCentreCode"
                Public Const COST_CENTRE_DESCRIPTION = "CostCentreDescription"
                Public Const STAGE_CODE = "StageCode"
                Public Const STAGE_DESCRIPTION = "StageDescription"
                Public Const COST_CATEGORY_CODE = "CostCategoryCode"
                Public Const COST_CATEGORY_DESCRIPTION = "CostCategoryDescription"
                Public Const CURRENCY_CODE = "CurrencyCode"
                Public Const CURRENCY_DESCRIPTION = "CurrencyDescription"
                Public Const UNIT_OF_MEASURE_CODE = "UnitOfMeasureCode"
                Public Const UNIT_OF_MEASURE_DESCRIPTION = "UnitOfMeasureDescription"
            End Class
        End Class

        ''' <summary>
        ''' The widest header view, holding the job's own settings plus joined lookups for group,
        ''' priority, sort code, status, project, tax, template, customer, retention policy,
        ''' analysis code and sales representative.
        ''' </summary>
        Public Class JOB_EXPANDED
            Public Const VIEW_NAME = "[jc].[JobExpanded]"

            Public Class FIELDS
                Public Const JOB_ID = "JobId"
                Public Const CODE = "Code"
                Public Const DESCRIPTION = "Description"
                Public Const EXTENDED_DESCRIPTION = "ExtendedDescription"
                Public Const REMARKS = "Remarks"
                Public Const IS_ACTIVE = "IsActive"
                Public Const DOCUMENT_FOLDER = "DocumentFolder"
                Public Const CUSTOMER_ORDER_NUMBER = "CustomerOrderNumber"
                Public Const ADVANCED_JOB = "AdvancedJob"
                Public Const DAYS_QUOTE_APPLIES_FOR = "DaysQuoteAppliesFor"
                Public Const START_DATE = "StartDate"
                Public Const TARGET_COMPLETION_DATE = "TargetCompletionDate"
                Public Const ACTUAL_COMPLETION_DATE = "ActualCompletionDate"
                ''' <summary>
                ''' The job's own markup columns are spelled "MarkUp", as in "LabourMarkUp". The
                ''' template copies use "Markup", as in "JobTemplateLabourMarkup". Any comparison
                ''' that is case-sensitive has to use the constant values as written.
                ''' </summary>
                Public Const LABOUR_MARK_UP = "LabourMarkUp"
                Public Const MATERIAL_MARK_UP = "MaterialMarkUp"
                Public Const PURCHASE_MARK_UP = "PurchaseMarkUp"
                Public Const SUB_CONTRACT_MARK_UP = "SubContractMarkUp"
                Public Const EQUIPMENT_MARK_UP = "EquipmentMarkUp"
                Public Const CONTRACT_VALUE = "ContractValue"
                Public Const NOTES = "Notes"
                ''' <summary>
                ''' StopCosts, StopEstimates, StopInvoices and StopOrders are four separate columns,
                ''' with HoldReason beside them.
                ''' </summary>
                Public Const STOP_COSTS = "StopCosts"
                Public Const STOP_ESTIMATES = "StopEstimates"
                Public Const STOP_INVOICES = "StopInvoices"
                Public Const STOP_ORDERS = "StopOrders"
                Public Const HOLD_REASON = "HoldReason"
                Public Const JOB_INVOICING_METHOD = "JobInvoicingMethod"
                Public Const IS_STATUS_CLOSED = "IsStatusClosed"
                Public Const GROUP_CODE = "GroupCode"
                Public Const GROUP_DESCRIPTION = "GroupDescription"
                Public Const PRIORITY_CODE = "PriorityCode"
                Public Const PRIORITY_DESCRIPTION = "PriorityDescription"
                Public Const SORT_CODE_CODE = "SortCodeCode"
                Public Const SORT_CODE_DESCRIPTION = "SortCodeDescription"
                Public Const STATUS_CODE = "StatusCode"
                Public Const STATUS_DESCRIPTION = "StatusDescription"
                Public Const PROJECT_CODE = "ProjectCode"
                Public Const PROJECT_NAME = "ProjectName"
                Public Const PROJECT_DESCRIPTION = "ProjectDescription"
                ''' <summary>
                ''' For the job view the tax lookup columns are "TaxCode" and "TaxDescription", plus
                ''' "TaxRate". The line views name theirs "TaxCodeCode" and "TaxCodeDescription", so
                ''' tax column names cannot be shared between header and line code.
                ''' </summary>
                Public Const TAX_CODE = "TaxCode"
                Public Const TAX_DESCRIPTION = "TaxDescription"
                Public Const TAX_RATE = "TaxRate"
                ''' <summary>
                ''' Columns prefixed JobTemplate come from the job's template and sit beside the
                ''' job's own columns of the same kind. For example, ADVANCED_JOB and
                ''' JOB_TEMPLATE_ADVANCED_JOB resolve to "AdvancedJob" and "JobTemplateAdvancedJob",
                ''' so both values can be read from one row.
                ''' </summary>
                Public Const JOB_TEMPLATE_CODE = "JobTemplateCode"
                Public Const JOB_TEMPLATE_DESCRIPTION = "JobTemplateDescription"
                Public Const JOB_TEMPLATE_ADVANCED_JOB = "JobTemplateAdvancedJob"
                Public Const JOB_TEMPLATE_LABOUR_MARKUP = "JobTemplateLabourMarkup"
                Public Const JOB_TEMPLATE_MATERIAL_MARKUP = "JobTemplateMaterialMarkup"
                Public Const JOB_TEMPLATE_PURCHASE_MARKUP = "JobTemplatePurchaseMarkup"
                Public Const JOB_TEMPLATE_SUB_CONTRACT_MARKUP = "JobTemplateSubContractMarkup"
                Public Const JOB_TEMPLATE_EQUIPMENT_MARKUP = "JobTemplateEquipmentMarkup"
                Public Const JOB_TEMPLATE_DAYS_QUOTE_APPLIES_FOR = "JobTemplateDaysQuoteAppliesFor"
                Public Const CUSTOMER_ID = "CustomerId"
                Public Const CUSTOMER_CODE = "CustomerCode"
                Public Const CUSTOMER_NAME = "CustomerName"
                Public Const JOB_POST_BY_METHOD = "JobPostByMethod"
                Public Const JOB_TEMPLATE_JOB_POST_BY_METHOD = "JobTemplateJobPostByMethod"
                Public Const RETENTION_POLICY_CODE = "RetentionPolicyCode"
                Public Const RETENTION_POLICY_DESCRIPTION = "RetentionPolicyDescription"
                Public Const CEILING_TYPE_ID = "CeilingTypeId"
                Public Const RETENTION_RATE = "RetentionRate"
                Public Const CEILING = "Ceiling"
                Public Const ANALYSIS_CODE = "AnalysisCode"
                Public Const ANALYSIS_CODE_DESCRIPTION = "AnalysisCodeDescription"
                ''' <summary>
                ''' The constant is named SALES_REPRESENTATIVE but its value is
                ''' "SalesRepresentativeCode". Callers get the code column by this name, and the
                ''' credit line view names the same column SALES_REPRESENTATIVE_CODE.
                ''' </summary>
                Public Const SALES_REPRESENTATIVE = "SalesRepresentativeCode"
                Public Const SALES_REPRESENTATIVE_NAME = "SalesRepresentativeName"
                Public Const CREATED_BY = "CreatedBy"
                Public Const CREATED_ON = "CreatedOn"
                Public Const LAST_MODIFIED_BY = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON = "LastModifiedOn"
            End Class
        End Class

        Partial Public Class JOB_EXPORT
            ''' <summary>
            ''' This part of JOB_EXPORT gives only the bracketed view name, which can be dropped
            ''' straight into SQL text in the same way as the other VIEW_NAME constants.
            ''' </summary>
            Public Const VIEW_NAME = "[jc].[JobExport]"

        End Class
    End Class

#End Region

End Class
End Namespace
