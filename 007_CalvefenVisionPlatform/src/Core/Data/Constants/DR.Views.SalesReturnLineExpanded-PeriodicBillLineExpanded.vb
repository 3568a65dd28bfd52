' Supplies the column names of three database views, and the qualified view names of two of them,
' as string constants, so callers can use a nested path such as
' DR.VIEWS.PERIODIC_BILL_EXPANDED.FIELDS.TOTAL instead of typing a literal. Each view has its own
' nested class with a FIELDS class under it. Because of that, one constant name such as TOTAL,
' NOTES or RECORD_STAMP can appear under several views without clashing. Every class here is
' Partial, so other files in the same namespace can add members, but a name declared twice across
' those parts will not compile. These are Const values, so the compiler copies them into each
' caller, and a changed value reaches a caller only after that caller is rebuilt.
Namespace Core.Data.Constants

#Region " DR "

    Partial Public Class DR

#Region " VIEWS "

        Partial Public Class VIEWS

            Partial Public Class SALES_RETURN_LINE_EXPANDED
                Partial Public Class FIELDS
                    ''' <summary>
                    ''' Each value is the exact column name, with no brackets and no '@' prefix. It
                    ''' can be matched against result-set column names or placed in query text.
                    ''' Nothing checks a value against the view at compile time, so a misspelling
                    ''' only shows up when the name is used against the database.
                    ''' </summary>
                    Public Const SALES_RETURN_LINE_ID As String = "SalesReturnLineId"
                    Public Const SALES_RETURN_ID As String = "SalesReturnId"
                    Public Const SALES_LINE_TYPE_ID As String = "SalesLineTypeId"
                    ''' <summary>
                    ''' SALES_LINE_TYPE_ID and SALES_LINE_TYPE are two separate columns, one holding
                    ''' the id and one holding its text. PERIODIC_BILL_LINE_EXPANDED.FIELDS declares
                    ''' the same pair with the same values.
                    ''' </summary>
                    Public Const SALES_LINE_TYPE As String = "SalesLineType"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const JOB_ID As String = "JobId"
                    Public Const LINE_NO As String = "LineNo"
                    ''' <summary>
                    ''' SOURCE_DOCUMENT_ID, SOURCE_DOCUMENT_TYPE and SOURCE_DOCUMENT_NUMBER name
                    ''' three distinct columns, so pick the one whose kind of value the caller
                    ''' needs.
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
                    ''' This view has three quantity columns: QuantityReturn, QuantityBackorder and
                    ''' QuantityCredited. The periodic bill line view has one column, "Quantity".
                    ''' Code that handles both views therefore cannot read quantity through a single
                    ''' shared constant.
                    ''' </summary>
                    Public Const QUANTITY_RETURN As String = "QuantityReturn"
                    Public Const QUANTITY_BACKORDER As String = "QuantityBackorder"
                    Public Const QUANTITY_CREDITED As String = "QuantityCredited"
                    Public Const UNIT_CHARGE As String = "UnitCharge"
                    ''' <summary>
                    ''' UNIT_CHARGE and UNIT_CHARGE_INCL are different columns with different
                    ''' values. Swapping one for the other still compiles but reads the other
                    ''' column.
                    ''' </summary>
                    Public Const UNIT_CHARGE_INCL As String = "UnitChargeIncl"
                    Public Const CHARGE As String = "Charge"
                    Public Const UNIT_COST As String = "UnitCost"
                    Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                    Public Const DISCOUNT As String = "Discount"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const TAX As String = "Tax"
                    Public Const DELIVERY_DATE As String = "DeliveryDate"
                    Public Const NOTES As String = "Notes"
                    Public Const TOTAL As String = "Total"
                    ''' <summary>
                    ''' Each of the seven Foreign constants from here to FOREIGN_TOTAL has a
                    ''' counterpart above with the same name minus the prefix. For example,
                    ''' FOREIGN_TAX "ForeignTax" pairs with TAX "Tax". DiscountPercentage has no
                    ''' Foreign counterpart.
                    ''' </summary>
                    Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
                    Public Const FOREIGN_UNIT_CHARGE_INCL As String = "ForeignUnitChargeIncl"
                    Public Const FOREIGN_CHARGE As String = "ForeignCharge"
                    Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                    Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                    Public Const FOREIGN_TAX As String = "ForeignTax"
                    Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                    Public Const CUSTOM_FIELDS As String = "CustomFields"
                    ''' <summary>
                    ''' RECORD_STAMP has the same value "RecordStamp" in all three FIELDS classes in
                    ''' this file.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"

                    ''' <summary>
                    ''' From here on, the constants name the text columns that sit beside the id
                    ''' columns above. For example, ACCOUNT_ID is followed by ACCOUNT_CODE,
                    ''' ACCOUNT_NAME, ACCOUNT_NUMBER and ACCOUNT_DESCRIPTION.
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
                    ''' The doubled word is kept because the value must equal the column name
                    ''' "AnalysisCodeCode". TAX_CODE_CODE follows the same pattern, giving
                    ''' "TaxCodeCode".
                    ''' </summary>
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const LOCATION_CODE As String = "LocationCode"
                    Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                    ''' <summary>
                    ''' PricingMethod is a single text column beside PRICING_METHOD_ID, not a code
                    ''' and description pair like the others.
                    ''' </summary>
                    Public Const PRICING_METHOD As String = "PricingMethod"
                    Public Const TAX_CODE_CODE As String = "TaxCodeCode"
                    Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
                    Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
                    Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
                    Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
                    Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"

                    ''' <summary>
                    ''' No order id constant is declared beside these two in this class.
                    ''' SOURCE_ORDER_ID is the only order id column listed above.
                    ''' </summary>
                    Public Const SALES_ORDER_NUMBER As String = "SalesOrderNumber"
                    Public Const SALES_ORDER_REFERENCE As String = "SalesOrderReference"

                End Class
            End Class


            Partial Public Class PERIODIC_BILL_EXPANDED

                ''' <summary>
                ''' VIEW_NAME is schema-qualified and wrapped in T-SQL square brackets, so it can go
                ''' into query text as is. The FIELDS values below carry no brackets.
                ''' </summary>
                Public Const VIEW_NAME As String = "[dr].[PeriodicBillExpanded]"

                Partial Public Class FIELDS
                    Public Const PERIODIC_BILL_ID As String = "PeriodicBillId"
                    Public Const PERIODIC_BILL_NUMBER As String = "PeriodicBillNumber"
                    ''' <summary>
                    ''' Three customer roles, order, delivery and invoice, each get an Id, Code and
                    ''' Name column. The role is part of every name, for example
                    ''' "DeliveryCustomerCode".
                    ''' </summary>
                    Public Const ORDER_CUSTOMER_ID As String = "OrderCustomerId"
                    Public Const ORDER_CUSTOMER_CODE As String = "OrderCustomerCode"
                    Public Const ORDER_CUSTOMER_NAME As String = "OrderCustomerName"
                    Public Const DELIVERY_CUSTOMER_ID As String = "DeliveryCustomerId"
                    Public Const DELIVERY_CUSTOMER_CODE As String = "DeliveryCustomerCode"
                    Public Const DELIVERY_CUSTOMER_NAME As String = "DeliveryCustomerName"
                    Public Const INVOICE_CUSTOMER_ID As String = "InvoiceCustomerId"
                    Public Const INVOICE_CUSTOMER_CODE As String = "InvoiceCustomerCode"
                    Public Const INVOICE_CUSTOMER_NAME As String = "InvoiceCustomerName"
                    Public Const REFERENCE As String = "Reference"
                    Public Const USER_ID As String = "UserId"
                    ''' <summary>
                    ''' DiscountPercentage and Total share their names and values with constants in
                    ''' the two line views. They are still separate constants, so editing one leaves
                    ''' the others unchanged.
                    ''' </summary>
                    Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                    Public Const TOTAL As String = "Total"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const TAX_INCLUSIVE As String = "TaxInclusive"
                    Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                    Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                    Public Const NOTES As String = "Notes"
                    ''' <summary>
                    ''' StartDate, NextDueOn, ScheduleId, ExpiryMethodId, ExpiryDate, Occurrences
                    ''' and RemainingOccurrences are seven separate columns. These constants only
                    ''' name them and set no relation between their values.
                    ''' </summary>
                    Public Const START_DATE As String = "StartDate"
                    Public Const NEXT_DUE_ON As String = "NextDueOn"
                    Public Const SCHEDULE_ID As String = "ScheduleId"
                    Public Const EXPIRY_METHOD_ID As String = "ExpiryMethodId"
                    Public Const EXPIRY_DATE As String = "ExpiryDate"
                    Public Const OCCURRENCES As String = "Occurrences"
                    Public Const REMAINING_OCCURRENCES As String = "RemainingOccurrences"
                    Public Const CREATE_AS_ORDER As String = "CreateAsOrder"
                    ''' <summary>
                    ''' CREATED_BY, CREATED_ON, LAST_MODIFIED_BY and LAST_MODIFIED_ON appear in this
                    ''' class but not in either line view's FIELDS.
                    ''' </summary>
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                    ''' <summary>
                    ''' CustomerId is a separate column from the three role-specific ids above. The
                    ''' value "CustomerId" will not match "OrderCustomerId", "DeliveryCustomerId" or
                    ''' "InvoiceCustomerId".
                    ''' </summary>
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
                    Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    ''' <summary>
                    ''' SCHEDULE_CODE and SCHEDULE_DESCRIPTION are the text columns for SCHEDULE_ID
                    ''' above.
                    ''' </summary>
                    Public Const SCHEDULE_CODE As String = "ScheduleCode"
                    Public Const SCHEDULE_DESCRIPTION As String = "ScheduleDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    ''' <summary>
                    ''' HasDocument has no id or text partner among these constants.
                    ''' </summary>
                    Public Const HAS_DOCUMENT As String = "HasDocument"
                End Class
            End Class

            Partial Public Class PERIODIC_BILL_LINE_EXPANDED

                ''' <summary>
                ''' This view shares the [dr] schema with PERIODIC_BILL_EXPANDED, and its name
                ''' differs only by the word "Line".
                ''' </summary>
                Public Const VIEW_NAME As String = "[dr].[PeriodicBillLineExpanded]"

                Partial Public Class FIELDS
                    ''' <summary>
                    ''' Unlike the sales return line view, here the code and description columns for
                    ''' account, product and job come right after each id. The remaining text
                    ''' columns are grouped after RECORD_STAMP.
                    ''' </summary>
                    Public Const PERIODIC_BILL_LINE_ID As String = "PeriodicBillLineId"
                    ''' <summary>
                    ''' PERIODIC_BILL_ID has the value "PeriodicBillId" both here and in
                    ''' PERIODIC_BILL_EXPANDED.FIELDS, so the two constants are interchangeable as
                    ''' strings.
                    ''' </summary>
                    Public Const PERIODIC_BILL_ID As String = "PeriodicBillId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const ACCOUNT_NAME As String = "AccountName"
                    Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                    Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const PRODUCT_CODE As String = "ProductCode"
                    Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                    Public Const JOB_ID As String = "JobId"
                    Public Const JOB_CODE As String = "JobCode"
                    Public Const JOB_DESCRIPTION As String = "JobDescription"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const PRICING_METHOD_ID As String = "PricingMethodId"
                    Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                    Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                    ''' <summary>
                    ''' There is one quantity column here, compared with the three quantity columns
                    ''' of SALES_RETURN_LINE_EXPANDED.
                    ''' </summary>
                    Public Const QUANTITY As String = "Quantity"
                    Public Const UNIT_CHARGE As String = "UnitCharge"
                    Public Const UNIT_CHARGE_INCL As String = "UnitChargeIncl"
                    Public Const CHARGE As String = "Charge"
                    Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                    Public Const DISCOUNT As String = "Discount"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const TAX As String = "Tax"
                    Public Const NOTES As String = "Notes"
                    Public Const TOTAL As String = "Total"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                    ''' <summary>
                    ''' The text columns that match ANALYSIS_CODE_ID, PROJECT_ID, LOCATION_ID,
                    ''' TAX_CODE_ID, SALES_REPRESENTATIVE_ID and UNIT_OF_MEASURE_ID are declared
                    ''' from here. Their values equal those of the same-named constants in
                    ''' SALES_RETURN_LINE_EXPANDED.FIELDS.
                    ''' </summary>
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const LOCATION_CODE As String = "LocationCode"
                    Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                    Public Const TAX_CODE_CODE As String = "TaxCodeCode"
                    Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
                    Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
                    Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
                    Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
                    Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"

                    ''' <summary>
                    ''' These values equal SALES_RETURN_LINE_EXPANDED.FIELDS.SALES_LINE_TYPE_ID and
                    ''' SALES_LINE_TYPE.
                    ''' </summary>
                    Public Const SALES_LINE_TYPE_ID As String = "SalesLineTypeId"
                    Public Const SALES_LINE_TYPE As String = "SalesLineType"
                End Class
            End Class

        End Class

#End Region

    End Class

#End Region

End Namespace
