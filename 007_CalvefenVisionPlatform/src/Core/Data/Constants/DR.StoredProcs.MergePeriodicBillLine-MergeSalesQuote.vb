Namespace Core.Data.Constants
Partial Public Class DR

    Partial Public Class STORED_PROCS

        Partial Public Class MERGE_PERIODIC_BILL_LINE
            ''' <summary>
            ''' Each PARAMETERS class lists the exact names one procedure declares, and the trailing
            ''' comment repeats that declaration: SQL type, length or scale, and default. A name
            ''' that no longer matches the procedure makes the call fail, so a rename on the
            ''' database side needs the same rename here. These are Const values, which compilers
            ''' copy into every calling assembly, so a changed value only takes effect once those
            ''' callers are rebuilt.
            ''' </summary>
            Public Class PARAMETERS
                ' Key Properties
                Public Const PERIODIC_BILL_LINE_ID As String = "@PeriodicBillLineId" '	@PeriodicBillLineId int = null,
                ''' <summary>
                ''' A parameter declared "= null" or "= 0" may be left out, and the default applies.
                ''' With SqlClient, a parameter whose Value is Nothing is not sent at all and
                ''' behaves as omitted. DBNull.Value is sent as an explicit NULL. A parameter with
                ''' no default, such as LineNo or UnitCharge here, must carry a value or
                ''' DBNull.Value on every call.
                ''' </summary>
                Public Const PERIODIC_BILL_ID As String = "@PeriodicBillId" '	@PeriodicBillId int = null,
                ''' <summary>
                ''' SalesLineTypeId is nvarchar(1), so only a single character fits. It has no
                ''' default and must be sent on every line.
                ''' </summary>
                Public Const SALES_LINE_TYPE_ID As String = "@SalesLineTypeId" '	@SalesLineTypeId nvarchar(1),
                Public Const ACCOUNT_ID As String = "@AccountId" '	@AccountId int = null,
                Public Const PRODUCT_ID As String = "@ProductId" '	@ProductId int = null,
                Public Const JOB_ID As String = "@JobId" '	@JobId int = null,
                ''' <summary>
                ''' LineNo is smallint, so its range is -32768 to 32767. An Integer line number of
                ''' 40000 passes in .NET but fails with an arithmetic overflow when the procedure
                ''' receives it. The same range applies to every LineNo in this file.
                ''' </summary>
                Public Const LINE_NO As String = "@LineNo" '	@LineNo smallint,
                Public Const DESCRIPTION As String = "@Description" '	@Description nvarchar(max) = null,
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId" '	@AnalysisCodeId int = null,
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId" '	@SalesRepresentativeId int = null,
                Public Const PROJECT_ID As String = "@ProjectId" '	@ProjectId int = null,
                Public Const LOCATION_ID As String = "@LocationId" '	@LocationId int = null,
                ''' <summary>
                ''' PricingMethodId is nvarchar(1) with no default, so exactly one character is
                ''' expected on every line.
                ''' </summary>
                Public Const PRICING_METHOD_ID As String = "@PricingMethodId" '	@PricingMethodId nvarchar(1),
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId" '	@UnitOfMeasureId int = null,
                ''' <summary>
                ''' UnitOfMeasureFactor has no default, so it is required even when UnitOfMeasureId
                ''' is left null.
                ''' </summary>
                Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor" '	@UnitOfMeasureFactor decimal(18,7),
                Public Const QUANTITY As String = "@Quantity" '	@Quantity decimal(18,7) = null,
                ''' <summary>
                ''' decimal(18,7) leaves 11 digits before the point, so the largest value is
                ''' 99999999999.9999999. A larger unit cost or unit charge fails with an overflow
                ''' rather than being clipped.
                ''' </summary>
                Public Const UNIT_COST As String = "@UnitCost" '	@UnitCost decimal(18,7),
                Public Const UNIT_CHARGE As String = "@UnitCharge" '	@UnitCharge decimal(18,7),
                Public Const UNIT_CHARGE_INCL As String = "@UnitChargeIncl" '	@UnitChargeIncl decimal(18,7),
                ''' <summary>
                ''' Per-unit amounts are decimal(18,7) while line amounts are decimal(18,2). SQL
                ''' Server rounds a value to the declared scale: a unit charge of 1.23456789 arrives
                ''' as 1.2345679, and a charge of 3.456 arrives as 3.46. Sums that must match
                ''' exactly should be rounded to the same scale before they are sent.
                ''' </summary>
                Public Const CHARGE As String = "@Charge" '	@Charge decimal(18,2),
                Public Const CHARGE_INCL As String = "@ChargeIncl" '	@ChargeIncl decimal(18,2),
                ''' <summary>
                ''' Discount percentage, discount, tax and total default to 0 when omitted. They
                ''' keep 2 decimal places, so 12.345 is stored as 12.35.
                ''' </summary>
                Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage" '	@DiscountPercentage decimal(18,2) = 0,
                Public Const DISCOUNT As String = "@Discount" '	@Discount decimal(18,2) = 0,
                Public Const TAX_CODE_ID As String = "@TaxCodeId" '	@TaxCodeId int = null,
                Public Const TAX As String = "@Tax" '	@Tax decimal(18,2) = 0,
                ''' <summary>
                ''' decimal(18,2) leaves 16 digits before the point, so the largest value is
                ''' 9999999999999999.99. Totals beyond that fail with an overflow.
                ''' </summary>
                Public Const TOTAL As String = "@Total" '	@Total decimal(18,2) = 0,
                Public Const NOTES As String = "@Notes" '	@Notes nvarchar(max) = null,
                ''' <summary>
                ''' ApplicationKey is limited to 100 characters in every procedure here.
                ''' </summary>
                Public Const APPLICATION_KEY As String = "@ApplicationKey" '	@ApplicationKey nvarchar(100) = null

            End Class

        End Class

        ''' <summary>
        ''' The header and line procedures declare different parameter sets. Use the PARAMETERS
        ''' class that sits beside the ROUTINE_NAME being called, because SQL Server rejects a
        ''' parameter that the procedure does not declare.
        ''' </summary>
        Public Class MERGE_SALES_CREDIT
            ''' <summary>
            ''' ROUTINE_NAME is schema-qualified and bracket-quoted. It can be used as the command
            ''' text of a command whose type is StoredProcedure.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesCredit]"
            Public Class PARAMETERS
                ' Key Properties
                Public Const SALES_CREDIT_ID As String = "@SalesCreditId" '		@SalesCreditId int = null,
                ''' <summary>
                ''' The document number is nvarchar(max) with no default, so it must be supplied.
                ''' Any length fits.
                ''' </summary>
                Public Const SALES_CREDIT_NUMBER As String = "@SalesCreditNumber" '		@SalesCreditNumber nvarchar(max),
                ''' <summary>
                ''' OrderCustomerId, DeliveryCustomerId and InvoiceCustomerId are all int with no
                ''' default, so all three must be sent even when they name the same customer.
                ''' </summary>
                Public Const ORDER_CUSTOMER_ID As String = "@OrderCustomerId" '		@OrderCustomerId int,
                Public Const DELIVERY_CUSTOMER_ID As String = "@DeliveryCustomerId" '		@DeliveryCustomerId int,
                Public Const INVOICE_CUSTOMER_ID As String = "@InvoiceCustomerId" '		@InvoiceCustomerId int,
                Public Const REFERENCE As String = "@Reference" '		@Reference nvarchar(max) = null,
                ''' <summary>
                ''' datetime2(7) keeps 100-nanosecond precision, the same as a .NET DateTime tick.
                ''' It also covers the whole DateTime range, including DateTime.MinValue, which the
                ''' older SQL datetime type would reject. The parameter should be typed as DateTime2
                ''' so no precision or range is lost on the way.
                ''' </summary>
                Public Const TRANSACTION_DATE As String = "@TransactionDate" '		@TransactionDate datetime2(7),
                ''' <summary>
                ''' AgingDate is required on a credit. On an invoice the same parameter defaults to
                ''' null and may be omitted.
                ''' </summary>
                Public Const AGING_DATE As String = "@AgingDate" '		@AgingDate datetime2(7),
                Public Const USER_ID As String = "@UserId" '		@UserId int,
                Public Const IS_POSTED As String = "@IsPosted" '		@IsPosted bit = 0,
                Public Const TAX_INCLUSIVE As String = "@TaxInclusive" '		@TaxInclusive bit = 0,
                ''' <summary>
                ''' DiscountPercentage keeps 2 decimals, so 7.125 is stored as 7.13.
                ''' </summary>
                Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage" '		@DiscountPercentage decimal(18,2) = 0,
                Public Const TOTAL As String = "@Total" '		@Total decimal(18,2) = 0,
                ''' <summary>
                ''' ForeignTotal has no default even though Total defaults to 0. It must always be
                ''' supplied, while Total may be left out.
                ''' </summary>
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal" '		@ForeignTotal decimal(18,2),
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId" '		@AnalysisCodeId int = null,
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId" '		@SalesRepresentativeId int = null,
                Public Const PROJECT_ID As String = "@ProjectId" '		@ProjectId int = null,
                Public Const LOCATION_ID As String = "@LocationId" '		@LocationId int = null,
                ''' <summary>
                ''' DeliveryAddressId is required on credit, invoice and order headers alike.
                ''' </summary>
                Public Const DELIVERY_ADDRESS_ID As String = "@DeliveryAddressId" '		@DeliveryAddressId int,
                Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions" '		@DeliveryInstructions nvarchar(max) = null,
                ''' <summary>
                ''' The customer name and address text fields are nvarchar(max) and optional.
                ''' </summary>
                Public Const CUSTOMER_NAME As String = "@CustomerName" '		@CustomerName nvarchar(MAX) = null,
                Public Const STREET As String = "@Street" '		@Street nvarchar(MAX) = null,
                Public Const SUBURB As String = "@Suburb" '		@Suburb nvarchar(MAX) = null,
                Public Const STATE As String = "@State" '		@State nvarchar(MAX) = null,
                Public Const POST_CODE As String = "@PostCode" '		@PostCode nvarchar(MAX) = null,
                Public Const COUNTRY As String = "@Country" '		@Country nvarchar(MAX) = null,
                Public Const TAX_NUMBER As String = "@TaxNumber" '		@TaxNumber nvarchar(MAX) = null,
                Public Const NOTES As String = "@Notes" '		@Notes nvarchar(max) = null,
                Public Const CURRENCY_ID As String = "@CurrencyId" '		@CurrencyId int,
                ''' <summary>
                ''' ExchangeRateIsFixed defaults to 0 when omitted.
                ''' </summary>
                Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed" '		@ExchangeRateIsFixed bit = 0,
                ''' <summary>
                ''' ExchangeRate keeps 7 decimal places, so a rate of 0.123456789 arrives as
                ''' 0.1234568. Both ExchangeRate and CurrencyId have no default and must be sent.
                ''' </summary>
                Public Const EXCHANGE_RATE As String = "@ExchangeRate" '		@ExchangeRate decimal(18,7),
                Public Const BATCH_NO As String = "@BatchNo" '		@BatchNo nvarchar(max) = null,
                ''' <summary>
                ''' SequenceNo is optional, and BatchNo above it is unbounded nvarchar.
                ''' </summary>
                Public Const SEQUENCE_NO As String = "@SequenceNo" '		@SequenceNo int = null,
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy" '		@LastModifiedBy int = null,
                ''' <summary>
                ''' LastModifiedOn is optional and keeps datetime2(7) precision.
                ''' </summary>
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn" '		@LastModifiedOn datetime2(7) = null,
                Public Const APPLICATION_KEY As String = "@ApplicationKey" '		@ApplicationKey nvarchar(100) = null

            End Class

        End Class

        Public Class MERGE_SALES_CREDIT_LINE
            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesCreditLine]"
            Public Class PARAMETERS
                ' Key Properties
                Public Const SALES_CREDIT_LINE_ID As String = "@SalesCreditLineId" '		@SalesCreditLineId int = null,
                ''' <summary>
                ''' The parent SalesCreditId is required on a line, while the line's own
                ''' SalesCreditLineId may be omitted.
                ''' </summary>
                Public Const SALES_CREDIT_ID As String = "@SalesCreditId" '		@SalesCreditId int,
                Public Const SALES_LINE_TYPE_ID As String = "@SalesLineTypeId" '		@SalesLineTypeId nvarchar(1),
                Public Const ACCOUNT_ID As String = "@AccountId" '		@AccountId int = null,
                Public Const PRODUCT_ID As String = "@ProductId" '		@ProductId int = null,
                Public Const ASSEMBLY_ID As String = "@AssemblyId" '		@AssemblyId int = null,
                Public Const JOB_ID As String = "@JobId" '		@JobId int = null,
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId" '		@ServiceRequestId int = null,
                Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId" '		@StructuredProductId int = null,
                Public Const METER_BILLING_LINE_ID As String = "@MeterBillingLineId" '		@MeterBillingLineId int = null,
                Public Const LINE_NO As String = "@LineNo" '		@LineNo smallint,
                Public Const SOURCE_DOCUMENT_ID As String = "@SourceDocumentId" '		@SourceDocumentId int = null,
                ''' <summary>
                ''' SourceDocumentType holds at most two characters.
                ''' </summary>
                Public Const SOURCE_DOCUMENT_TYPE As String = "@SourceDocumentType" '		@SourceDocumentType nvarchar(2) = null,
                ''' <summary>
                ''' SourceDocumentNumber is limited to 255 characters, unlike the header document
                ''' numbers, which are nvarchar(max).
                ''' </summary>
                Public Const SOURCE_DOCUMENT_NUMBER As String = "@SourceDocumentNumber" '		@SourceDocumentNumber nvarchar(255) = null,
                Public Const SOURCE_LINE_ID As String = "@SourceLineId" '		@SourceLineId int = null,
                Public Const SOURCE_ORDER_ID As String = "@SourceOrderId" '		@SourceOrderId int = null,
                Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId" '		@SourceOrderLineId int = null,
                Public Const DESCRIPTION As String = "@Description" '		@Description nvarchar(max) = null,
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId" '		@AnalysisCodeId int = null,
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId" '		@SalesRepresentativeId int = null,
                Public Const PROJECT_ID As String = "@ProjectId" '		@ProjectId int = null,
                Public Const LOCATION_ID As String = "@LocationId" '		@LocationId int = null,
                Public Const PRICING_METHOD_ID As String = "@PricingMethodId" '		@PricingMethodId nvarchar(1),
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId" '		@UnitOfMeasureId int = null,
                Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor" '		@UnitOfMeasureFactor decimal(18,7),
                ''' <summary>
                ''' The four quantity parameters default to null and may each be omitted
                ''' independently.
                ''' </summary>
                Public Const QUANTITY_CREDIT As String = "@QuantityCredit" '		@QuantityCredit decimal(18,7) = null,
                Public Const QUANTITY_RETURN As String = "@QuantityReturn" '		@QuantityReturn decimal(18,7) = null,
                Public Const QUANTITY_BACKORDER As String = "@QuantityBackorder" '		@QuantityBackorder decimal(18,7) = null,
                Public Const QUANTITY_RETURNED As String = "@QuantityReturned" '		@QuantityReturned decimal(18,7) = null,
                ''' <summary>
                ''' CreditedCost and ReturnedCost default to 0, but their foreign counterparts below
                ''' have no default and must be supplied.
                ''' </summary>
                Public Const CREDITED_COST As String = "@CreditedCost" '		@CreditedCost decimal(18,2) = 0,
                Public Const RETURNED_COST As String = "@ReturnedCost" '		@ReturnedCost decimal(18,2) = 0,
                Public Const UNIT_CHARGE As String = "@UnitCharge" '		@UnitCharge decimal(18,7),
                Public Const UNIT_CHARGE_INCL As String = "@UnitChargeIncl" '		@UnitChargeIncl decimal(18,7),
                Public Const CHARGE As String = "@Charge" '		@Charge decimal(18,2),
                Public Const CHARGE_INCL As String = "@ChargeIncl" '		@ChargeIncl decimal(18,2),
                Public Const UNIT_COST As String = "@UnitCost" '		@UnitCost decimal(18,7),
                Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage" '		@DiscountPercentage decimal(18,2) = 0,
                Public Const DISCOUNT As String = "@Discount" '		@Discount decimal(18,2) = 0,
                Public Const TAX_CODE_ID As String = "@TaxCodeId" '		@TaxCodeId int = null,
                Public Const TAX As String = "@Tax" '		@Tax decimal(18,2) = 0,
                Public Const TOTAL As String = "@Total" '		@Total decimal(18,2) = 0,
                Public Const NOTES As String = "@Notes" '		@Notes nvarchar(max) = null,
                ''' <summary>
                ''' The foreign amounts use the same scales as the base amounts: 7 decimals per unit
                ''' and 2 per line. None of them has a default, so all must be supplied.
                ''' </summary>
                Public Const FOREIGN_UNIT_CHARGE As String = "@ForeignUnitCharge" '		@ForeignUnitCharge decimal(18,7),
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "@ForeignUnitChargeIncl" '		@ForeignUnitChargeIncl decimal(18,7),
                Public Const FOREIGN_CHARGE As String = "@ForeignCharge" '		@ForeignCharge decimal(18,2),
                Public Const FOREIGN_CHARGE_INCL As String = "@ForeignChargeIncl" '		@ForeignChargeIncl decimal(18,2),
                Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost" '		@ForeignUnitCost decimal(18,7),
                Public Const FOREIGN_CREDITED_COST As String = "@ForeignCreditedCost" '		@ForeignCreditedCost decimal(18,2),
                Public Const FOREIGN_RETURNED_COST As String = "@ForeignReturnedCost" '		@ForeignReturnedCost decimal(18,2),
                Public Const FOREIGN_DISCOUNT As String = "@ForeignDiscount" '		@ForeignDiscount decimal(18,2),
                Public Const FOREIGN_TAX As String = "@ForeignTax" '		@ForeignTax decimal(18,2),
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal" '		@ForeignTotal decimal(18,2),
                Public Const APPLICATION_KEY As String = "@ApplicationKey" '		@ApplicationKey nvarchar(100) = null

            End Class

        End Class

        Public Class MERGE_SALES_DELIVERY
            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesDelivery]"
            Public Class PARAMETERS
                ' Key Properties
                Public Const SALES_DELIVERY_ID As String = "@SalesDeliveryId" '		@SalesDeliveryId int = null,
                Public Const SALES_DELIVERY_NUMBER As String = "@SalesDeliveryNumber" '		@SalesDeliveryNumber nvarchar(max),
                Public Const DELIVERY_CUSTOMER_ID As String = "@DeliveryCustomerId" '		@DeliveryCustomerId int,
                Public Const ORDER_CUSTOMER_ID As String = "@OrderCustomerId" '		@OrderCustomerId int,
                Public Const INVOICE_CUSTOMER_ID As String = "@InvoiceCustomerId" '		@InvoiceCustomerId int,
                Public Const REFERENCE As String = "@Reference" '		@Reference nvarchar(max) = null,
                Public Const TRANSACTION_DATE As String = "@TransactionDate" '		@TransactionDate datetime2(7),
                Public Const DELIVERY_DATE As String = "@DeliveryDate" '		@DeliveryDate datetime2(7),
                Public Const USER_ID As String = "@UserId" '		@UserId int,
                Public Const IS_POSTED As String = "@IsPosted" '		@IsPosted bit = 0,
                Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage" '		@DiscountPercentage decimal(18,2) = 0,
                Public Const TOTAL As String = "@Total" '		@Total decimal(18,2) = 0,
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal" '		@ForeignTotal decimal(18,2),
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId" '		@AnalysisCodeId int = null,
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId" '		@SalesRepresentativeId int = null,
                Public Const PROJECT_ID As String = "@ProjectId" '		@ProjectId int = null,
                Public Const LOCATION_ID As String = "@LocationId" '		@LocationId int = null,
                Public Const DELIVERY_ADDRESS_ID As String = "@DeliveryAddressId" '		@DeliveryAddressId int,
                Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions" '		@DeliveryInstructions nvarchar(max) = null,
                Public Const DELIVERY_METHOD_ID As String = "@DeliveryMethodId" '		@DeliveryMethodId int = null,
                Public Const NOTES As String = "@Notes" '		@Notes nvarchar(max) = null,
                Public Const CURRENCY_ID As String = "@CurrencyId" '		@CurrencyId int,
                Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed" '		@ExchangeRateIsFixed bit = 0,
                Public Const EXCHANGE_RATE As String = "@ExchangeRate" '		@ExchangeRate decimal(18,7),
                Public Const AUTO_GENERATED As String = "@AutoGenerated" '		@AutoGenerated bit = 1,
                Public Const TAX_INCLUSIVE As String = "@TaxInclusive" '		@TaxInclusive bit = 0,
                Public Const BATCH_NO As String = "@BatchNo" '		@BatchNo nvarchar(max) = null,
                Public Const SEQUENCE_NO As String = "@SequenceNo" '		@SequenceNo int = null,
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy" '		@LastModifiedBy int = null,
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn" '		@LastModifiedOn datetime2(7) = null,
                Public Const APPLICATION_KEY As String = "@ApplicationKey" '		@ApplicationKey nvarchar(100) = null,
                ''' <summary>
                ''' Signature is declared as the SQL image type, so it takes a byte array. Leaving
                ''' it out stores null.
                ''' </summary>
                Public Const SIGNATURE As String = "@Signature" '		@Signature image = null

            End Class

        End Class

        Public Class MERGE_SALES_DELIVERY_LINE
            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesDeliveryLine]"
            Public Class PARAMETERS
                ' Key Properties
                Public Const SALES_DELIVERY_LINE_ID As String = "@SalesDeliveryLineId" '		@SalesDeliveryLineId int = null,
                ''' <summary>
                ''' SalesDeliveryId links the line to its header and has no default, so it is
                ''' required.
                ''' </summary>
                Public Const SALES_DELIVERY_ID As String = "@SalesDeliveryId" '		@SalesDeliveryId int,
                Public Const SALES_LINE_TYPE_ID As String = "@SalesLineTypeId" '		@SalesLineTypeId nvarchar(1),
                Public Const ACCOUNT_ID As String = "@AccountId" '		@AccountId int = null,
                Public Const PRODUCT_ID As String = "@ProductId" '		@ProductId int = null,
                Public Const ASSEMBLY_ID As String = "@AssemblyId" '		@AssemblyId int = null,
                Public Const JOB_ID As String = "@JobId" '		@JobId int = null,
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId" '		@ServiceRequestId int = null,
                Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId" '		@StructuredProductId int = null,
                Public Const METER_BILLING_LINE_ID As String = "@MeterBillingLineId" '		@MeterBillingLineId int = null,
                Public Const LINE_NO As String = "@LineNo" '		@LineNo smallint,
                Public Const SOURCE_DOCUMENT_ID As String = "@SourceDocumentId" '		@SourceDocumentId int = null,
                Public Const SOURCE_DOCUMENT_TYPE As String = "@SourceDocumentType" '		@SourceDocumentType nvarchar(2) = null,
                Public Const SOURCE_DOCUMENT_NUMBER As String = "@SourceDocumentNumber" '		@SourceDocumentNumber nvarchar(255) = null,
                Public Const SOURCE_LINE_ID As String = "@SourceLineId" '		@SourceLineId int = null,
                Public Const SOURCE_ORDER_ID As String = "@SourceOrderId" '		@SourceOrderId int = null,
                Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId" '		@SourceOrderLineId int = null,
                Public Const DESCRIPTION As String = "@Description" '		@Description nvarchar(max) = null,
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId" '		@AnalysisCodeId int = null,
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId" '		@SalesRepresentativeId int = null,
                Public Const PROJECT_ID As String = "@ProjectId" '		@ProjectId int = null,
                Public Const LOCATION_ID As String = "@LocationId" '		@LocationId int = null,
                Public Const PRICING_METHOD_ID As String = "@PricingMethodId" '		@PricingMethodId nvarchar(1),
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId" '		@UnitOfMeasureId int = null,
                Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor" '		@UnitOfMeasureFactor decimal(18,7),
                Public Const QUANTITY_ORDER As String = "@QuantityOrder" '		@QuantityOrder decimal(18,7) = null,
                Public Const QUANTITY_DELIVER As String = "@QuantityDeliver" '		@QuantityDeliver decimal(18,7) = null,
                ''' <summary>
                ''' Delivery lines take QuantityInvoiced, while invoice lines take QuantityInvoice
                ''' and QuantityDelivered. The names differ, so the constants are not
                ''' interchangeable between the two classes.
                ''' </summary>
                Public Const QUANTITY_INVOICED As String = "@QuantityInvoiced" '		@QuantityInvoiced decimal(18,7) = null,
                Public Const QUANTITY_RETURNED As String = "@QuantityReturned" '		@QuantityReturned decimal(18,7) = null,
                ''' <summary>
                ''' BaseQuantityManufacture defaults to 0 rather than null.
                ''' </summary>
                Public Const BASE_QUANTITY_MANUFACTURE As String = "@BaseQuantityManufacture" '		@BaseQuantityManufacture decimal(18,7) = 0,
                Public Const UNIT_CHARGE As String = "@UnitCharge" '		@UnitCharge decimal(18,7),
                Public Const UNIT_CHARGE_INCL As String = "@UnitChargeIncl" '		@UnitChargeIncl decimal(18,7),
                Public Const UNIT_COST As String = "@UnitCost" '		@UnitCost decimal(18,7),
                Public Const CHARGE As String = "@Charge" '		@Charge decimal(18,2),
                Public Const CHARGE_INCL As String = "@ChargeIncl" '		@ChargeIncl decimal(18,2),
                Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage" '		@DiscountPercentage decimal(18,2) = 0,
                Public Const DISCOUNT As String = "@Discount" '		@Discount decimal(18,2) = 0,
                Public Const TAX_CODE_ID As String = "@TaxCodeId" '		@TaxCodeId int = null,
                Public Const TAX As String = "@Tax" '		@Tax decimal(18,2) = 0,
                Public Const DELIVERY_DATE As String = "@DeliveryDate" '		@DeliveryDate datetime2(7) = null,
                Public Const TOTAL As String = "@Total" '		@Total decimal(18,2) = 0,
                Public Const NOTES As String = "@Notes" '		@Notes nvarchar(max) = null,
                ''' <summary>
                ''' Priority holds at most two characters and may be omitted.
                ''' </summary>
                Public Const PRIORITY As String = "@Priority" '		@Priority nvarchar(2) = null,
                ''' <summary>
                ''' The three SourceFrom parameters are optional and default to null.
                ''' </summary>
                Public Const SOURCE_FROM_LOCATION_ID As String = "@SourceFromLocationId" '		@SourceFromLocationId int = null,
                Public Const SOURCE_FROM_QUANTITY As String = "@SourceFromQuantity" '		@SourceFromQuantity decimal(18,7) = null,
                Public Const SOURCE_FROM_PRODUCT_CHOICE_ID As String = "@SourceFromProductChoiceId" '		@SourceFromProductChoiceId int = null,
                ''' <summary>
                ''' The delivery line's foreign amounts have no defaults and must all be sent.
                ''' </summary>
                Public Const FOREIGN_UNIT_CHARGE As String = "@ForeignUnitCharge" '		@ForeignUnitCharge decimal(18,7),
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "@ForeignUnitChargeIncl" '		@ForeignUnitChargeIncl decimal(18,7),
                Public Const FOREIGN_CHARGE As String = "@ForeignCharge" '		@ForeignCharge decimal(18,2),
                Public Const FOREIGN_CHARGE_INCL As String = "@ForeignChargeIncl" '		@ForeignChargeIncl decimal(18,2),
                Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost" '		@ForeignUnitCost decimal(18,7),
                Public Const FOREIGN_DISCOUNT As String = "@ForeignDiscount" '		@ForeignDiscount decimal(18,2),
                Public Const FOREIGN_TAX As String = "@ForeignTax" '		@ForeignTax decimal(18,2),
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal" '		@ForeignTotal decimal(18,2),
                Public Const APPLICATION_KEY As String = "@ApplicationKey" '		@ApplicationKey nvarchar(100) = null

            End Class

        End Class

        ''' <summary>
        ''' Invoice headers take DeliveryMethodId, the address text fields and a Signature.
        ''' </summary>
        Public Class MERGE_SALES_INVOICE
            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesInvoice]"
            Public Class PARAMETERS
                ' Key Properties
                Public Const SALES_INVOICE_ID As String = "@SalesInvoiceId" '		@SalesInvoiceId int = null,
                Public Const SALES_INVOICE_NUMBER As String = "@SalesInvoiceNumber" '		@SalesInvoiceNumber nvarchar(max),
                Public Const ORDER_CUSTOMER_ID As String = "@OrderCustomerId" '		@OrderCustomerId int,
                Public Const DELIVERY_CUSTOMER_ID As String = "@DeliveryCustomerId" '		@DeliveryCustomerId int,
                Public Const INVOICE_CUSTOMER_ID As String = "@InvoiceCustomerId" '		@InvoiceCustomerId int,
                Public Const REFERENCE As String = "@Reference" '		@Reference nvarchar(max) = null,
                Public Const TRANSACTION_DATE As String = "@TransactionDate" '		@TransactionDate datetime2(7),
                Public Const DELIVERY_DATE As String = "@DeliveryDate" '		@DeliveryDate datetime2(7),
                Public Const AGING_DATE As String = "@AgingDate" '		@AgingDate datetime2(7) = null,
                Public Const USER_ID As String = "@UserId" '		@UserId int,
                Public Const IS_POSTED As String = "@IsPosted" '		@IsPosted bit = 0,
                Public Const TAX_INCLUSIVE As String = "@TaxInclusive" '		@TaxInclusive bit = 0,
                Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage" '		@DiscountPercentage decimal(18,2) = 0,
                Public Const TOTAL As String = "@Total" '		@Total decimal(18,2) = 0,
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal" '		@ForeignTotal decimal(18,2),
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId" '		@AnalysisCodeId int = null,
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId" '		@SalesRepresentativeId int = null,
                Public Const PROJECT_ID As String = "@ProjectId" '		@ProjectId int = null,
                Public Const LOCATION_ID As String = "@LocationId" '		@LocationId int = null,
                Public Const DELIVERY_ADDRESS_ID As String = "@DeliveryAddressId" '		@DeliveryAddressId int,
                Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions" '		@DeliveryInstructions nvarchar(max) = null,
                Public Const DELIVERY_METHOD_ID As String = "@DeliveryMethodId" '		@DeliveryMethodId int = null,
                Public Const CUSTOMER_NAME As String = "@CustomerName" '		@CustomerName nvarchar(MAX) = null,
                Public Const STREET As String = "@Street" '		@Street nvarchar(MAX) = null,
                Public Const SUBURB As String = "@Suburb" '		@Suburb nvarchar(MAX) = null,
                Public Const STATE As String = "@State" '		@State nvarchar(MAX) = null,
                Public Const POST_CODE As String = "@PostCode" '		@PostCode nvarchar(MAX) = null,
                Public Const COUNTRY As String = "@Country" '		@Country nvarchar(MAX) = null,
                Public Const TAX_NUMBER As String = "@TaxNumber" '		@TaxNumber nvarchar(MAX) = null,
                Public Const NOTES As String = "@Notes" '		@Notes nvarchar(max) = null,
                Public Const CURRENCY_ID As String = "@CurrencyId" '		@CurrencyId int,
                Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed" '		@ExchangeRateIsFixed bit = 0,
                Public Const EXCHANGE_RATE As String = "@ExchangeRate" '		@ExchangeRate decimal(18,7),
                Public Const BATCH_NO As String = "@BatchNo" '		@BatchNo nvarchar(max) = null,
                Public Const SEQUENCE_NO As String = "@SequenceNo" '		@SequenceNo int = null,
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy" '		@LastModifiedBy int = null,
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn" '		@LastModifiedOn datetime2(7) = null,
                Public Const APPLICATION_KEY As String = "@ApplicationKey" '		@ApplicationKey nvarchar(100) = null,
                ''' <summary>
                ''' As on the delivery header, Signature is image and optional, and it takes a byte
                ''' array.
                ''' </summary>
                Public Const SIGNATURE As String = "@Signature" '		@Signature image = null

            End Class

        End Class

        Public Class MERGE_SALES_INVOICE_LINE
            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesInvoiceLine]"
            Public Class PARAMETERS
                ' Key Properties
                Public Const SALES_INVOICE_LINE_ID As String = "@SalesInvoiceLineId" '		@SalesInvoiceLineId int = null,
                ''' <summary>
                ''' SalesInvoiceId has no default and must be sent with every invoice line.
                ''' </summary>
                Public Const SALES_INVOICE_ID As String = "@SalesInvoiceId" '		@SalesInvoiceId int,
                Public Const SALES_LINE_TYPE_ID As String = "@SalesLineTypeId" '		@SalesLineTypeId nvarchar(1),
                Public Const ACCOUNT_ID As String = "@AccountId" '		@AccountId int = null,
                Public Const PRODUCT_ID As String = "@ProductId" '		@ProductId int = null,
                Public Const ASSEMBLY_ID As String = "@AssemblyId" '		@AssemblyId int = null,
                Public Const JOB_ID As String = "@JobId" '		@JobId int = null,
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId" '		@ServiceRequestId int = null,
                Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId" '		@StructuredProductId int = null,
                Public Const METER_BILLING_LINE_ID As String = "@MeterBillingLineId" '		@MeterBillingLineId int = null,
                Public Const LINE_NO As String = "@LineNo" '		@LineNo smallint,
                Public Const SOURCE_DOCUMENT_ID As String = "@SourceDocumentId" '		@SourceDocumentId int = null,
                Public Const SOURCE_DOCUMENT_TYPE As String = "@SourceDocumentType" '		@SourceDocumentType nvarchar(2) = null,
                Public Const SOURCE_DOCUMENT_NUMBER As String = "@SourceDocumentNumber" '		@SourceDocumentNumber nvarchar(255) = null,
                Public Const SOURCE_LINE_ID As String = "@SourceLineId" '		@SourceLineId int = null,
                Public Const SOURCE_ORDER_ID As String = "@SourceOrderId" '		@SourceOrderId int = null,
                Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId" '		@SourceOrderLineId int = null,
                Public Const DESCRIPTION As String = "@Description" '		@Description nvarchar(max) = null,
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId" '		@AnalysisCodeId int = null,
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId" '		@SalesRepresentativeId int = null,
                Public Const PROJECT_ID As String = "@ProjectId" '		@ProjectId int = null,
                Public Const LOCATION_ID As String = "@LocationId" '		@LocationId int = null,
                Public Const PRICING_METHOD_ID As String = "@PricingMethodId" '		@PricingMethodId nvarchar(1),
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId" '		@UnitOfMeasureId int = null,
                Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor" '		@UnitOfMeasureFactor decimal(18,7),
                Public Const QUANTITY_ORDER As String = "@QuantityOrder" '		@QuantityOrder decimal(18,7) = null,
                Public Const QUANTITY_DELIVER As String = "@QuantityDeliver" '		@QuantityDeliver decimal(18,7) = null,
                ''' <summary>
                ''' QuantityInvoice here is distinct from QuantityInvoiced on delivery lines.
                ''' </summary>
                Public Const QUANTITY_INVOICE As String = "@QuantityInvoice" '		@QuantityInvoice decimal(18,7) = null,
                Public Const QUANTITY_DELIVERED As String = "@QuantityDelivered" '		@QuantityDelivered decimal(18,7) = null,
                ''' <summary>
                ''' As on delivery lines, BaseQuantityManufacture defaults to 0 when omitted.
                ''' </summary>
                Public Const BASE_QUANTITY_MANUFACTURE As String = "@BaseQuantityManufacture" '		@BaseQuantityManufacture decimal(18,7) = 0,
                Public Const UNIT_CHARGE As String = "@UnitCharge" '		@UnitCharge decimal(18,7),
                Public Const UNIT_CHARGE_INCL As String = "@UnitChargeIncl" '		@UnitChargeIncl decimal(18,7),
                Public Const CHARGE As String = "@Charge" '		@Charge decimal(18,2),
                Public Const CHARGE_INCL As String = "@ChargeIncl" '		@ChargeIncl decimal(18,2),
                Public Const UNIT_COST As String = "@UnitCost" '		@UnitCost decimal(18,7),
                ''' <summary>
                ''' InvoicedCost and DeliveredCost default to 0, while ForeignInvoicedCost and
                ''' ForeignDeliveredCost have no default.
                ''' </summary>
                Public Const INVOICED_COST As String = "@InvoicedCost" '		@InvoicedCost decimal(18,2) = 0,
                Public Const DELIVERED_COST As String = "@DeliveredCost" '		@DeliveredCost decimal(18,2) = 0,
                Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage" '		@DiscountPercentage decimal(18,2) = 0,
                Public Const DISCOUNT As String = "@Discount" '		@Discount decimal(18,2) = 0,
                Public Const TAX_CODE_ID As String = "@TaxCodeId" '		@TaxCodeId int = null,
                Public Const TAX As String = "@Tax" '		@Tax decimal(18,2) = 0,
                Public Const DELIVERY_DATE As String = "@DeliveryDate" '		@DeliveryDate datetime2(7) = null,
                Public Const TOTAL As String = "@Total" '		@Total decimal(18,2) = 0,
                Public Const NOTES As String = "@Notes" '		@Notes nvarchar(max) = null,
                Public Const PRIORITY As String = "@Priority" '		@Priority nvarchar(2) = null,
                ''' <summary>
                ''' The SourceFrom parameters default to null on invoice lines as well.
                ''' </summary>
                Public Const SOURCE_FROM_LOCATION_ID As String = "@SourceFromLocationId" '		@SourceFromLocationId int = null,
                Public Const SOURCE_FROM_QUANTITY As String = "@SourceFromQuantity" '		@SourceFromQuantity decimal(18,7) = null,
                Public Const SOURCE_FROM_PRODUCT_CHOICE_ID As String = "@SourceFromProductChoiceId" '		@SourceFromProductChoiceId int = null,
                ''' <summary>
                ''' Every foreign amount on an invoice line is required.
                ''' </summary>
                Public Const FOREIGN_UNIT_CHARGE As String = "@ForeignUnitCharge" '		@ForeignUnitCharge decimal(18,7),
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "@ForeignUnitChargeIncl" '		@ForeignUnitChargeIncl decimal(18,7),
                Public Const FOREIGN_CHARGE As String = "@ForeignCharge" '		@ForeignCharge decimal(18,2),
                Public Const FOREIGN_CHARGE_INCL As String = "@ForeignChargeIncl" '		@ForeignChargeIncl decimal(18,2),
                Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost" '		@ForeignUnitCost decimal(18,7),
                Public Const FOREIGN_INVOICED_COST As String = "@ForeignInvoicedCost" '		@ForeignInvoicedCost decimal(18,2),
                Public Const FOREIGN_DELIVERED_COST As String = "@ForeignDeliveredCost" '		@ForeignDeliveredCost decimal(18,2),
                Public Const FOREIGN_DISCOUNT As String = "@ForeignDiscount" '		@ForeignDiscount decimal(18,2),
                Public Const FOREIGN_TAX As String = "@ForeignTax" '		@ForeignTax decimal(18,2),
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal" '		@ForeignTotal decimal(18,2),
                Public Const APPLICATION_KEY As String = "@ApplicationKey" '		@ApplicationKey nvarchar(100) = null

            End Class

        End Class

        ''' <summary>
        ''' Order headers take no BatchNo or SequenceNo, unlike credit, delivery and invoice
        ''' headers.
        ''' </summary>
        Public Class MERGE_SALES_ORDER
            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesOrder]"
            Public Class PARAMETERS
                ' Key Properties
                Public Const SALES_ORDER_ID As String = "@SalesOrderId" '		@SalesOrderId int = null,
                Public Const SALES_ORDER_NUMBER As String = "@SalesOrderNumber" '		@SalesOrderNumber nvarchar(max),
                Public Const ORDER_CUSTOMER_ID As String = "@OrderCustomerId" '		@OrderCustomerId int,
                Public Const DELIVERY_CUSTOMER_ID As String = "@DeliveryCustomerId" '		@DeliveryCustomerId int,
                Public Const INVOICE_CUSTOMER_ID As String = "@InvoiceCustomerId" '		@InvoiceCustomerId int,
                Public Const REFERENCE As String = "@Reference" '		@Reference nvarchar(max) = null,
                Public Const TRANSACTION_DATE As String = "@TransactionDate" '		@TransactionDate datetime2(7),
                ''' <summary>
                ''' DeliveryDate may be omitted on an order header. The delivery and invoice headers
                ''' declare it with no default, so it is required there.
                ''' </summary>
                Public Const DELIVERY_DATE As String = "@DeliveryDate" '		@DeliveryDate datetime2(7) = null,
                Public Const USER_ID As String = "@UserId" '		@UserId int,
                Public Const IS_POSTED As String = "@IsPosted" '		@IsPosted bit = 0,
                Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage" '		@DiscountPercentage decimal(18,2) = 0,
                Public Const TOTAL As String = "@Total" '		@Total decimal(18,2) = 0,
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal" '		@ForeignTotal decimal(18,2),
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId" '		@AnalysisCodeId int = null,
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId" '		@SalesRepresentativeId int = null,
                Public Const PROJECT_ID As String = "@ProjectId" '		@ProjectId int = null,
                Public Const LOCATION_ID As String = "@LocationId" '		@LocationId int = null,
                Public Const DELIVERY_ADDRESS_ID As String = "@DeliveryAddressId" '		@DeliveryAddressId int,
                Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions" '		@DeliveryInstructions nvarchar(max) = null,
                Public Const DELIVERY_METHOD_ID As String = "@DeliveryMethodId" '		@DeliveryMethodId int = null,
                Public Const NOTES As String = "@Notes" '		@Notes nvarchar(max) = null,
                Public Const CURRENCY_ID As String = "@CurrencyId" '		@CurrencyId int,
                Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed" '		@ExchangeRateIsFixed bit = 0,
                Public Const EXCHANGE_RATE As String = "@ExchangeRate" '		@ExchangeRate decimal(18,7),
                Public Const AUTO_GENERATED As String = "@AutoGenerated" '		@AutoGenerated bit = 1,
                Public Const TAX_INCLUSIVE As String = "@TaxInclusive" '		@TaxInclusive bit = 0,
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy" '		@LastModifiedBy int = null,
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn" '		@LastModifiedOn datetime2(7) = null,
                Public Const APPLICATION_KEY As String = "@ApplicationKey" '		@ApplicationKey nvarchar(100) = null,
                ''' <summary>
                ''' The order signature is also image and defaults to null when omitted.
                ''' </summary>
                Public Const SIGNATURE As String = "@Signature" '		@Signature image = null

            End Class

        End Class

        Public Class MERGE_SALES_ORDER_LINE
            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesOrderLine]"
            Public Class PARAMETERS
                ' Key Properties
                Public Const SALES_ORDER_LINE_ID As String = "@SalesOrderLineId" '		@SalesOrderLineId int = null,
                ''' <summary>
                ''' SalesOrderId has no default and must be sent with every order line.
                ''' </summary>
                Public Const SALES_ORDER_ID As String = "@SalesOrderId" '		@SalesOrderId int,
                Public Const SALES_LINE_TYPE_ID As String = "@SalesLineTypeId" '		@SalesLineTypeId nvarchar(1),
                Public Const ACCOUNT_ID As String = "@AccountId" '		@AccountId int = null,
                Public Const PRODUCT_ID As String = "@ProductId" '		@ProductId int = null,
                Public Const ASSEMBLY_ID As String = "@AssemblyId" '		@AssemblyId int = null,
                Public Const JOB_ID As String = "@JobId" '		@JobId int = null,
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId" '		@ServiceRequestId int = null,
                Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId" '		@StructuredProductId int = null,
                Public Const METER_BILLING_LINE_ID As String = "@MeterBillingLineId" '		@MeterBillingLineId int = null,
                Public Const LINE_NO As String = "@LineNo" '		@LineNo smallint,
                Public Const SOURCE_DOCUMENT_ID As String = "@SourceDocumentId" '		@SourceDocumentId int = null,
                Public Const SOURCE_DOCUMENT_TYPE As String = "@SourceDocumentType" '		@SourceDocumentType nvarchar(2) = null,
                Public Const SOURCE_DOCUMENT_NUMBER As String = "@SourceDocumentNumber" '		@SourceDocumentNumber nvarchar(255) = null,
                Public Const SOURCE_LINE_ID As String = "@SourceLineId" '		@SourceLineId int = null,
                Public Const DESCRIPTION As String = "@Description" '		@Description nvarchar(max) = null,
                Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId" '		@AnalysisCodeId int = null,
                Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId" '		@SalesRepresentativeId int = null,
                Public Const PROJECT_ID As String = "@ProjectId" '		@ProjectId int = null,
                Public Const LOCATION_ID As String = "@LocationId" '		@LocationId int = null,
                Public Const PRICING_METHOD_ID As String = "@PricingMethodId" '		@PricingMethodId nvarchar(1),
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId" '		@UnitOfMeasureId int = null,
                Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor" '		@UnitOfMeasureFactor decimal(18,7),
                Public Const QUANTITY_ORDER As String = "@QuantityOrder" '		@QuantityOrder decimal(18,7) = null,
                ''' <summary>
                ''' QuantityAllocated defaults to null and keeps 7 decimals.
                ''' </summary>
                Public Const QUANTITY_ALLOCATED As String = "@QuantityAllocated" '		@QuantityAllocated decimal(18,7) = null,
                ''' <summary>
                ''' ReserveDate is optional and keeps datetime2(7) precision.
                ''' </summary>
                Public Const RESERVE_DATE As String = "@ReserveDate" '		@ReserveDate datetime2(7) = null,
                Public Const UNIT_COST As String = "@UnitCost" '		@UnitCost decimal(18,7),
                Public Const UNIT_CHARGE As String = "@UnitCharge" '		@UnitCharge decimal(18,7),
                Public Const UNIT_CHARGE_INCL As String = "@UnitChargeIncl" '		@UnitChargeIncl decimal(18,7),
                Public Const CHARGE As String = "@Charge" '		@Charge decimal(18,2),
                Public Const CHARGE_INCL As String = "@ChargeIncl" '		@ChargeIncl decimal(18,2),
                Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage" '		@DiscountPercentage decimal(18,2) = 0,
                Public Const DISCOUNT As String = "@Discount" '		@Discount decimal(18,2) = 0,
                Public Const TAX_CODE_ID As String = "@TaxCodeId" '		@TaxCodeId int = null,
                Public Const TAX As String = "@Tax" '		@Tax decimal(18,2) = 0,
                Public Const DELIVERY_DATE As String = "@DeliveryDate" '		@DeliveryDate datetime2(7) = null,
                Public Const TOTAL As String = "@Total" '		@Total decimal(18,2) = 0,
                Public Const NOTES As String = "@Notes" '		@Notes nvarchar(max) = null,
                Public Const PRIORITY As String = "@Priority" '		@Priority nvarchar(2) = null,
                ''' <summary>
                ''' Order lines take the foreign charge, discount, tax and total, all required. They
                ''' take no foreign unit cost.
                ''' </summary>
                Public Const FOREIGN_UNIT_CHARGE As String = "@ForeignUnitCharge" '		@ForeignUnitCharge decimal(18,7),
                Public Const FOREIGN_UNIT_CHARGE_INCL As String = "@ForeignUnitChargeIncl" '		@ForeignUnitChargeIncl decimal(18,7),
                Public Const FOREIGN_CHARGE As String = "@ForeignCharge" '		@ForeignCharge decimal(18,2),
                Public Const FOREIGN_CHARGE_INCL As String = "@ForeignChargeIncl" '		@ForeignChargeIncl decimal(18,2),
                Public Const FOREIGN_DISCOUNT As String = "@ForeignDiscount" '		@ForeignDiscount decimal(18,2),
                Public Const FOREIGN_TAX As String = "@ForeignTax" '		@ForeignTax decimal(18,2),
                Public Const FOREIGN_TOTAL As String = "@ForeignTotal" '		@ForeignTotal decimal(18,2),
                Public Const APPLICATION_KEY As String = "@ApplicationKey" '		@ApplicationKey nvarchar(100) = null

            End Class

        End Class

        ''' <summary>
        ''' GENERATE_SALES_PICK declares both of its ids with no default, so both must be supplied.
        ''' </summary>
        Public Class GENERATE_SALES_PICK
            Public Const ROUTINE_NAME As String = "[dr].[generateSalesPick]"
            Public Class PARAMETERS
                Public Const SALES_ORDER_ID As String = "@SalesOrderId" '		@SalesOrderId int,
                Public Const SALES_ORDER_LINE_ID As String = "@SalesOrderLineId" '		@SalesOrderLineId int

            End Class

        End Class

        Public Class GENERATE_SALES_PICK_LINES
            Public Const ROUTINE_NAME As String = "[dr].[generateSalesPickLines]"
            Public Class PARAMETERS
                ''' <summary>
                ''' Both ids of GENERATE_SALES_PICK_LINES default to null, so either or both may be
                ''' left out.
                ''' </summary>
                Public Const SALES_ORDER_LINE_ID As String = "@SalesOrderLineId" '		@SalesOrderLineId int = null,
                Public Const SALES_PICK_LINE_ID As String = "@SalesPickLineId" '		@SalesPickLineId int = null

            End Class

        End Class

        Public Class MERGE_SALES_PICK
            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesPick]"
            Public Class PARAMETERS
                ' Key Properties
                Public Const SALES_PICK_ID As String = "@SalesPickId" '	@SalesPickId int = null,
                Public Const SALES_PICK_NUMBER As String = "@SalesPickNumber" '	@SalesPickNumber nvarchar(max),
                Public Const REFERENCE As String = "@Reference" '	@Reference nvarchar(max) = null,
                Public Const DESCRIPTION As String = "@Description" '	@Description nvarchar(max) = null,
                Public Const TRANSACTION_DATE As String = "@TransactionDate" '	@TransactionDate datetime2(7),
                ''' <summary>
                ''' StatusId is int with no default, so it is required on every pick header.
                ''' </summary>
                Public Const STATUS_ID As String = "@StatusId" '	@StatusId int,
                ''' <summary>
                ''' PickerId is optional.
                ''' </summary>
                Public Const PICKER_ID As String = "@PickerId" '	@PickerId int = null,
                Public Const DELIVERY_DATE As String = "@DeliveryDate" '	@DeliveryDate datetime2(7) = null,
                Public Const USER_ID As String = "@UserId" '	@UserId int,
                ''' <summary>
                ''' Unlike the credit, delivery, invoice and order headers, where IsPosted defaults
                ''' to 0, the pick procedure declares IsPosted with no default. It must be supplied
                ''' on every call, or SQL Server rejects the call for a missing parameter.
                ''' </summary>
                Public Const IS_POSTED As String = "@IsPosted" '	@IsPosted bit,
                Public Const NOTES As String = "@Notes" '	@Notes nvarchar(max) = null,
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy" '	@LastModifiedBy int = null,
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn" '	@LastModifiedOn datetime2(7) = null,
                Public Const APPLICATION_KEY As String = "@ApplicationKey" '	@ApplicationKey nvarchar(100) = null
            End Class
        End Class

        Public Class MERGE_SALES_PICK_LINE
            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesPickLine]"
            Public Class PARAMETERS
                ' Key Properties
                Public Const SALES_PICK_LINE_ID As String = "@SalesPickLineId" '	@SalesPickLineId int = null,
                ''' <summary>
                ''' SalesPickId has no default and must be sent with every pick line.
                ''' </summary>
                Public Const SALES_PICK_ID As String = "@SalesPickId" '	@SalesPickId int,
                Public Const LINE_NO As String = "@LineNo" '	@LineNo smallint,
                ''' <summary>
                ''' On pick lines SourceOrderId and SourceOrderLineId are plain int with no default,
                ''' so both are required. On credit, delivery and invoice lines the same parameters
                ''' default to null and may be left out.
                ''' </summary>
                Public Const SOURCE_ORDER_ID As String = "@SourceOrderId" '	@SourceOrderId int,
                Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId" '	@SourceOrderLineId int,
                ''' <summary>
                ''' QuantityToPick and QuantityPick have no default, so both must be sent. Each
                ''' keeps 7 decimals.
                ''' </summary>
                Public Const QUANTITY_TO_PICK As String = "@QuantityToPick" '	@QuantityToPick decimal(18,7),
                Public Const QUANTITY_PICK As String = "@QuantityPick" '	@QuantityPick decimal(18,7),
                ''' <summary>
                ''' Picked and Packed default to 0 when omitted.
                ''' </summary>
                Public Const PICKED As String = "@Picked" '	@Picked bit = 0,
                ''' <summary>
                ''' ShortageReason holds at most three characters and defaults to null.
                ''' </summary>
                Public Const SHORTAGE_REASON As String = "@ShortageReason" '	@ShortageReason nvarchar(3) = null,
                Public Const PACKED As String = "@Packed" '	@Packed bit = 0,
                Public Const NOTES As String = "@Notes" '	@Notes nvarchar(max) = null,
                ''' <summary>
                ''' QuantityAllocatedByPick may be omitted and defaults to null.
                ''' </summary>
                Public Const QUANTITY_ALLOCATED_BY_PICK As String = "@QuantityAllocatedByPick" '		@QuantityAllocatedByPick decimal(18,7) = null,
                Public Const APPLICATION_KEY As String = "@ApplicationKey" '	@ApplicationKey nvarchar(100) = null,
                Public Const BASE_QUANTITY_MANUFACTURE As String = "@BaseQuantityManufacture"

            End Class
        End Class

        Partial Public Class MERGE_SALES_QUOTE
            Public Const ROUTINE_NAME As String = "[dr].[mergeSalesQuote]"

        End Class

    End Class

End Class

End Namespace
