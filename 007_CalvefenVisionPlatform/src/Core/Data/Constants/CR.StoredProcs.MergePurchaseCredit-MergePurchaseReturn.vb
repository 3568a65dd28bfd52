Namespace Core.Data.Constants

  Partial Public Class CR

    Partial Public Class STORED_PROCS

      Partial Public Class MERGE_PURCHASE_CREDIT

        ''' <summary>
        ''' Parameter names of the credit merge routine. Each value must spell the routine's
        ''' parameter exactly, including the leading @. Renaming a constant only touches its
        ''' callers, but changing a value breaks the call unless the routine changes with it.
        ''' </summary>
        Public Class PARAMETERS
          ''' <summary>
          ''' Public Const values are copied at compile time into every assembly that reads them. A
          ''' project built against an older value keeps sending the old name until it is rebuilt.
          ''' This holds for every constant in this file.
          ''' </summary>
          Public Const PURCHASE_CREDIT_ID As String = "@PurchaseCreditId"
          Public Const PURCHASE_CREDIT_NUMBER As String = "@PurchaseCreditNumber"
          ''' <summary>
          ''' All six header classes except the requisition take both ORDER_SUPPLIER_ID and
          ''' INVOICE_SUPPLIER_ID. Code that fills this pair works unchanged for the credit,
          ''' delivery, invoice, order and return headers, but not for the requisition header.
          ''' </summary>
          Public Const ORDER_SUPPLIER_ID As String = "@OrderSupplierId"
          Public Const INVOICE_SUPPLIER_ID As String = "@InvoiceSupplierId"
          Public Const REFERENCE As String = "@Reference"
          Public Const TRANSACTION_DATE As String = "@TransactionDate"
          ''' <summary>
          ''' Only the credit and invoice headers declare AGING_DATE. The invoice header also takes
          ''' DELIVERY_DATE. The return header has no date parameter besides TRANSACTION_DATE, so a
          ''' date mapping copied from here must drop AGING_DATE for it.
          ''' </summary>
          Public Const AGING_DATE As String = "@AgingDate"
          Public Const USER_ID As String = "@UserId"
          ''' <summary>
          ''' USER_ID, IS_POSTED, TAX_INCLUSIVE, REFERENCE and TRANSACTION_DATE are declared on all
          ''' six header classes with identical strings. Code that sets only these can take any
          ''' header's PARAMETERS class without changing a name.
          ''' </summary>
          Public Const IS_POSTED As String = "@IsPosted"
          Public Const TAX_INCLUSIVE As String = "@TaxInclusive"
          ''' <summary>
          ''' ANALYSIS_CODE_ID, PROJECT_ID, LOCATION_ID and NOTES appear on all eleven PARAMETERS
          ''' classes in this file, each time with the same string. A header call and a line call
          ''' therefore each send their own value under the same parameter name.
          ''' </summary>
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
          Public Const PROJECT_ID As String = "@ProjectId"
          Public Const LOCATION_ID As String = "@LocationId"
          Public Const NOTES As String = "@Notes"
          ''' <summary>
          ''' Every header class declares TOTAL, FOREIGN_TOTAL, CURRENCY_ID, EXCHANGE_RATE_IS_FIXED
          ''' and EXCHANGE_RATE. The two totals are separate parameters, so a call carries both
          ''' amounts side by side rather than one amount and a rate alone.
          ''' </summary>
          Public Const TOTAL As String = "@Total"
          Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
          Public Const CURRENCY_ID As String = "@CurrencyId"
          Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
          Public Const EXCHANGE_RATE As String = "@ExchangeRate"
          ''' <summary>
          ''' Besides the order header, the requisition header also lacks BATCH_NO and SEQUENCE_NO.
          ''' Shared code that references these two constants compiles only against the credit,
          ''' delivery, invoice and return classes.
          ''' </summary>
          Public Const BATCH_NO As String = "@BatchNo"
          Public Const SEQUENCE_NO As String = "@SequenceNo"
          ''' <summary>
          ''' DELIVERY_INSTRUCTIONS is on all six headers, but DELIVERY_METHOD_ID is only on the
          ''' delivery, invoice and order headers. The credit, return and requisition headers take
          ''' instructions without a method parameter.
          ''' </summary>
          Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions"
          Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
          ''' <summary>
          ''' LAST_MODIFIED_BY and LAST_MODIFIED_ON are declared on every header class and on no
          ''' line class. Line calls built from these constants never carry them.
          ''' </summary>
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class

      End Class

      ''' <summary>
      ''' Line routine for credits. It is a sibling of MERGE_PURCHASE_CREDIT under STORED_PROCS, not
      ''' nested inside it. Callers reach its constants as
      ''' CR.STORED_PROCS.MERGE_PURCHASE_CREDIT_LINE.PARAMETERS rather than through the header
      ''' class.
      ''' </summary>
      Public Class MERGE_PURCHASE_CREDIT_LINE
        ''' <summary>
        ''' The name is schema-qualified and bracket-delimited, so the call names the cr schema
        ''' itself and does not depend on the login's default schema. Every ROUTINE_NAME in this
        ''' file has the same form.
        ''' </summary>
        Public Const ROUTINE_NAME As String = "[cr].[mergePurchaseCreditLine]"

        Public Class PARAMETERS
          Public Const PURCHASE_CREDIT_LINE_ID As String = "@PurchaseCreditLineId"
          Public Const PURCHASE_CREDIT_ID As String = "@PurchaseCreditId"
          ''' <summary>
          ''' PURCHASE_LINE_TYPE_ID, ACCOUNT_ID, PRODUCT_ID, JOB_ID, FIXED_ASSET_ID,
          ''' SERVICE_REQUEST_ID and STRUCTURED_PRODUCT_ID are present on all five line classes with
          ''' the same strings. None of them appears on a header class.
          ''' </summary>
          Public Const PURCHASE_LINE_TYPE_ID As String = "@PurchaseLineTypeId"
          Public Const ACCOUNT_ID As String = "@AccountId"
          Public Const PRODUCT_ID As String = "@ProductId"
          Public Const JOB_ID As String = "@JobId"
          Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
          Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
          ''' <summary>
          ''' LINE_NO appears on every line class and on no header class.
          ''' </summary>
          Public Const LINE_NO As String = "@LineNo"
          ''' <summary>
          ''' SOURCE_DOCUMENT_ID, SOURCE_DOCUMENT_TYPE, SOURCE_DOCUMENT_NUMBER and SOURCE_LINE_ID
          ''' form a group found on every line class. Only the credit, delivery and invoice lines
          ''' add the SOURCE_ORDER_ID and SOURCE_ORDER_LINE_ID pair that follows.
          ''' </summary>
          Public Const SOURCE_DOCUMENT_ID As String = "@SourceDocumentId"
          Public Const SOURCE_DOCUMENT_TYPE As String = "@SourceDocumentType"
          Public Const SOURCE_DOCUMENT_NUMBER As String = "@SourceDocumentNumber"
          Public Const SOURCE_LINE_ID As String = "@SourceLineId"
          Public Const SOURCE_ORDER_ID As String = "@SourceOrderId"
          Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"
          Public Const DESCRIPTION As String = "@Description"
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
          Public Const PROJECT_ID As String = "@ProjectId"
          Public Const LOCATION_ID As String = "@LocationId"
          ''' <summary>
          ''' PRICING_METHOD_ID, UNIT_OF_MEASURE_ID and UNIT_OF_MEASURE_FACTOR appear on all five
          ''' line classes, each time in this same relative order and with the same strings.
          ''' </summary>
          Public Const PRICING_METHOD_ID As String = "@PricingMethodId"
          Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
          Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
          ''' <summary>
          ''' A credit line takes four quantity parameters: credit, return, backorder and returned.
          ''' None of these names appears on any other line routine in this file.
          ''' </summary>
          Public Const QUANTITY_CREDIT As String = "@QuantityCredit"
          Public Const QUANTITY_RETURN As String = "@QuantityReturn"
          Public Const QUANTITY_BACKORDER As String = "@QuantityBackorder"
          ''' <summary>
          ''' QUANTITY_RETURN and QUANTITY_RETURNED differ by two letters but name separate
          ''' parameters. Map values by the constant, not by a glance at the string.
          ''' </summary>
          Public Const QUANTITY_RETURNED As String = "@QuantityReturned"
          ''' <summary>
          ''' STOCK_VALUE and its FOREIGN_STOCK_VALUE counterpart exist only on the credit, delivery
          ''' and invoice lines. The order and requisition lines declare neither, so a stock value
          ''' mapping cannot be shared with them.
          ''' </summary>
          Public Const STOCK_VALUE As String = "@StockValue"
          ''' <summary>
          ''' UNIT_COST pairs with UNIT_COST_INCL and COST pairs with COST_INCL. Each of these four
          ''' has a FOREIGN_ counterpart further down, so every line class in this file carries
          ''' exactly eight cost parameters.
          ''' </summary>
          Public Const UNIT_COST As String = "@UnitCost"
          Public Const UNIT_COST_INCL As String = "@UnitCostIncl"
          Public Const COST As String = "@Cost"
          Public Const COST_INCL As String = "@CostIncl"
          Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
          Public Const DISCOUNT As String = "@Discount"
          ''' <summary>
          ''' TAX_CODE_ID has no foreign counterpart. TAX pairs with FOREIGN_TAX and TOTAL with
          ''' FOREIGN_TOTAL on every line class.
          ''' </summary>
          Public Const TAX_CODE_ID As String = "@TaxCodeId"
          Public Const TAX As String = "@Tax"
          Public Const TOTAL As String = "@Total"
          Public Const NOTES As String = "@Notes"
          ''' <summary>
          ''' Each of the eight FOREIGN_ constants in this class mirrors a base constant declared
          ''' above with the same suffix: unit cost, unit cost incl, cost, cost incl, stock value,
          ''' discount, tax and total.
          ''' </summary>
          Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
          Public Const FOREIGN_UNIT_COST_INCL As String = "@ForeignUnitCostIncl"
          Public Const FOREIGN_COST As String = "@ForeignCost"
          Public Const FOREIGN_COST_INCL As String = "@ForeignCostIncl"
          Public Const FOREIGN_STOCK_VALUE As String = "@ForeignStockValue"
          Public Const FOREIGN_DISCOUNT As String = "@ForeignDiscount"
          Public Const FOREIGN_TAX As String = "@ForeignTax"
          Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
          ''' <summary>
          ''' COST_CENTRE_ID, STAGE_ID, COST_CATEGORY_ID and CHARGE sit on all five line classes and
          ''' on no header class.
          ''' </summary>
          Public Const COST_CENTRE_ID As String = "@CostCentreId"
          Public Const STAGE_ID As String = "@StageId"
          Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
          Public Const CHARGE As String = "@Charge"
          Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class

      End Class

      ''' <summary>
      ''' Delivery header routine. Only this header and the invoice header take the landed cost
      ''' parameters; credit, return, order and requisition headers do not.
      ''' </summary>
      Public Class MERGE_PURCHASE_DELIVERY
        ''' <summary>
        ''' Each routine class keeps its ROUTINE_NAME next to its PARAMETERS class. Shared names
        ''' such as TOTAL exist with identical strings in many PARAMETERS classes, so pairing this
        ''' routine with another class's parameters still compiles for them. Only a name unique to
        ''' one class, such as LANDED_COST_CALCULATION_METHOD_ID, fails to compile when taken from
        ''' the wrong class.
        ''' </summary>
        Public Const ROUTINE_NAME As String = "[cr].[mergePurchaseDelivery]"

        Public Class PARAMETERS
          Public Const PURCHASE_DELIVERY_ID As String = "@PurchaseDeliveryId"
          ''' <summary>
          ''' PURCHASE_DELIVERY_NUMBER and ORDER_NUMBER further down are both parameters of this
          ''' routine, with different strings.
          ''' </summary>
          Public Const PURCHASE_DELIVERY_NUMBER As String = "@PurchaseDeliveryNumber"
          Public Const ORDER_SUPPLIER_ID As String = "@OrderSupplierId"
          Public Const INVOICE_SUPPLIER_ID As String = "@InvoiceSupplierId"
          Public Const REFERENCE As String = "@Reference"
          Public Const TRANSACTION_DATE As String = "@TransactionDate"
          Public Const DELIVERY_DATE As String = "@DeliveryDate"
          Public Const USER_ID As String = "@UserId"
          Public Const IS_POSTED As String = "@IsPosted"
          Public Const TAX_INCLUSIVE As String = "@TaxInclusive"
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
          Public Const PROJECT_ID As String = "@ProjectId"
          Public Const LOCATION_ID As String = "@LocationId"
          ''' <summary>
          ''' AUTO_GENERATED is declared only on the delivery, order and return headers. The credit,
          ''' invoice and requisition classes have no constant of that name.
          ''' </summary>
          Public Const AUTO_GENERATED As String = "@AutoGenerated"
          Public Const NOTES As String = "@Notes"
          Public Const CURRENCY_ID As String = "@CurrencyId"
          Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
          Public Const EXCHANGE_RATE As String = "@ExchangeRate"
          Public Const TOTAL As String = "@Total"
          Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
          ''' <summary>
          ''' The landed cost values come as a group of four: a method id, a base amount, a currency
          ''' id and a foreign amount. The group appears unchanged on both the delivery and invoice
          ''' headers.
          ''' </summary>
          Public Const LANDED_COST_CALCULATION_METHOD_ID As String = "@LandedCostCalculationMethodId"
          Public Const BASE_LANDED_COST As String = "@BaseLandedCost"
          Public Const LANDED_COST_CURRENCY_ID As String = "@LandedCostCurrencyId"
          ''' <summary>
          ''' LANDED_COST_CURRENCY_ID and CURRENCY_ID are distinct parameters with different
          ''' strings. Each is set under its own name in the delivery call.
          ''' </summary>
          Public Const FOREIGN_LANDED_COST As String = "@ForeignLandedCost"
          Public Const BATCH_NO As String = "@BatchNo"
          Public Const SEQUENCE_NO As String = "@SequenceNo"
          Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions"
          Public Const DELIVERY_METHOD_ID As String = "@DeliveryMethodId"
          Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
          ''' <summary>
          ''' ORDER_NUMBER and ORDER_REFERENCE appear only on the delivery and invoice headers. The
          ''' order header names its own number PURCHASE_ORDER_NUMBER, a different string.
          ''' </summary>
          Public Const ORDER_NUMBER As String = "@OrderNumber"
          Public Const ORDER_REFERENCE As String = "@OrderReference"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class

      End Class

      Public Class MERGE_PURCHASE_DELIVERY_LINE
        Public Const ROUTINE_NAME As String = "[cr].[mergePurchaseDeliveryLine]"

        Public Class PARAMETERS
          ''' <summary>
          ''' PURCHASE_DELIVERY_LINE_ID names this line. PURCHASE_DELIVERY_ID, with the same string
          ''' as the delivery header's id constant, names the parent.
          ''' </summary>
          Public Const PURCHASE_DELIVERY_LINE_ID As String = "@PurchaseDeliveryLineId"
          Public Const PURCHASE_DELIVERY_ID As String = "@PurchaseDeliveryId"
          Public Const PURCHASE_LINE_TYPE_ID As String = "@PurchaseLineTypeId"
          Public Const ACCOUNT_ID As String = "@AccountId"
          Public Const PRODUCT_ID As String = "@ProductId"
          Public Const JOB_ID As String = "@JobId"
          ''' <summary>
          ''' Declaration order inside these classes has no effect, because callers refer to each
          ''' constant by name. For example, FIXED_ASSET_ID sits at a different position in each
          ''' line class.
          ''' </summary>
          Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
          Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
          Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
          Public Const LINE_NO As String = "@LineNo"
          Public Const SOURCE_DOCUMENT_ID As String = "@SourceDocumentId"
          Public Const SOURCE_DOCUMENT_TYPE As String = "@SourceDocumentType"
          Public Const SOURCE_DOCUMENT_NUMBER As String = "@SourceDocumentNumber"
          Public Const SOURCE_LINE_ID As String = "@SourceLineId"
          Public Const SOURCE_ORDER_ID As String = "@SourceOrderId"
          Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"
          Public Const DESCRIPTION As String = "@Description"
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
          Public Const PROJECT_ID As String = "@ProjectId"
          Public Const LOCATION_ID As String = "@LocationId"
          Public Const PRICING_METHOD_ID As String = "@PricingMethodId"
          Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
          Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
          ''' <summary>
          ''' Delivery lines take QuantityInvoiced and QuantityInvoiceAdjustment, which no other
          ''' line routine here accepts. Code copied from another line type needs its quantity
          ''' parameters replaced.
          ''' </summary>
          Public Const QUANTITY_ORDER As String = "@QuantityOrder"
          Public Const QUANTITY_DELIVER As String = "@QuantityDeliver"
          ''' <summary>
          ''' QUANTITY_INVOICED here and QUANTITY_INVOICE on the invoice line differ by one letter
          ''' and belong to different routines. Neither constant exists on the other class, so a
          ''' mix-up shows up as a compile error only when the class name is changed too.
          ''' </summary>
          Public Const QUANTITY_INVOICED As String = "@QuantityInvoiced"
          Public Const QUANTITY_INVOICE_ADJUSTMENT As String = "@QuantityInvoiceAdjustment"
          Public Const UNIT_COST As String = "@UnitCost"
          Public Const UNIT_COST_INCL As String = "@UnitCostIncl"
          Public Const COST As String = "@Cost"
          Public Const COST_INCL As String = "@CostIncl"
          Public Const STOCK_VALUE As String = "@StockValue"
          Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
          Public Const DISCOUNT As String = "@Discount"
          Public Const TAX_CODE_ID As String = "@TaxCodeId"
          Public Const TAX As String = "@Tax"
          ''' <summary>
          ''' A line-level DELIVERY_DATE is declared on the delivery, invoice, order and requisition
          ''' lines. The credit line class has none.
          ''' </summary>
          Public Const DELIVERY_DATE As String = "@DeliveryDate"
          Public Const TOTAL As String = "@Total"
          Public Const NOTES As String = "@Notes"
          Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
          Public Const FOREIGN_UNIT_COST_INCL As String = "@ForeignUnitCostIncl"
          Public Const FOREIGN_COST As String = "@ForeignCost"
          Public Const FOREIGN_COST_INCL As String = "@ForeignCostIncl"
          Public Const FOREIGN_STOCK_VALUE As String = "@ForeignStockValue"
          Public Const FOREIGN_DISCOUNT As String = "@ForeignDiscount"
          Public Const FOREIGN_TAX As String = "@ForeignTax"
          Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
          ''' <summary>
          ''' BASE_LANDED_COST and FOREIGN_LANDED_COST reuse the strings of the delivery and invoice
          ''' header constants, but here they belong to the line routine. No other line class
          ''' declares any landed cost parameter.
          ''' </summary>
          Public Const BASE_LANDED_COST As String = "@BaseLandedCost"
          Public Const FOREIGN_LANDED_COST As String = "@ForeignLandedCost"
          Public Const LANDED_CHARGE As String = "@LandedCharge"
          Public Const COST_CENTRE_ID As String = "@CostCentreId"
          Public Const STAGE_ID As String = "@StageId"
          Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
          ''' <summary>
          ''' CHARGE and LANDED_CHARGE are separate parameters of this routine with different
          ''' strings. Of the two, only CHARGE exists on the other line classes.
          ''' </summary>
          Public Const CHARGE As String = "@Charge"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class

      End Class

      ''' <summary>
      ''' Invoice header routine. It carries DELIVERY_DATE and AGING_DATE together, the landed cost
      ''' group, DELIVERY_METHOD_ID, ORDER_NUMBER, ORDER_REFERENCE and BLOCK_INVOICE_PAYMENT. No
      ''' other header class in this file has all of these.
      ''' </summary>
      Public Class MERGE_PURCHASE_INVOICE
        Public Const ROUTINE_NAME As String = "[cr].[mergePurchaseInvoice]"

        Public Class PARAMETERS
          Public Const PURCHASE_INVOICE_ID As String = "@PurchaseInvoiceId"
          Public Const PURCHASE_INVOICE_NUMBER As String = "@PurchaseInvoiceNumber"
          Public Const ORDER_SUPPLIER_ID As String = "@OrderSupplierId"
          Public Const INVOICE_SUPPLIER_ID As String = "@InvoiceSupplierId"
          Public Const REFERENCE As String = "@Reference"
          Public Const TRANSACTION_DATE As String = "@TransactionDate"
          Public Const DELIVERY_DATE As String = "@DeliveryDate"
          Public Const AGING_DATE As String = "@AgingDate"
          Public Const USER_ID As String = "@UserId"
          Public Const IS_POSTED As String = "@IsPosted"
          Public Const TAX_INCLUSIVE As String = "@TaxInclusive"
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
          Public Const PROJECT_ID As String = "@ProjectId"
          Public Const LOCATION_ID As String = "@LocationId"
          Public Const NOTES As String = "@Notes"
          Public Const CURRENCY_ID As String = "@CurrencyId"
          Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
          Public Const EXCHANGE_RATE As String = "@ExchangeRate"
          Public Const TOTAL As String = "@Total"
          Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
          Public Const LANDED_COST_CALCULATION_METHOD_ID As String = "@LandedCostCalculationMethodId"
          Public Const BASE_LANDED_COST As String = "@BaseLandedCost"
          Public Const LANDED_COST_CURRENCY_ID As String = "@LandedCostCurrencyId"
          Public Const FOREIGN_LANDED_COST As String = "@ForeignLandedCost"
          Public Const BATCH_NO As String = "@BatchNo"
          Public Const SEQUENCE_NO As String = "@SequenceNo"
          Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions"
          Public Const DELIVERY_METHOD_ID As String = "@DeliveryMethodId"
          ''' <summary>
          ''' BLOCK_INVOICE_PAYMENT exists only on this class. Code that sets it must name
          ''' MERGE_PURCHASE_INVOICE.PARAMETERS and cannot be shared with another header type.
          ''' </summary>
          Public Const BLOCK_INVOICE_PAYMENT As String = "@BlockInvoicePayment"
          Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
          Public Const ORDER_NUMBER As String = "@OrderNumber"
          Public Const ORDER_REFERENCE As String = "@OrderReference"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class

      End Class

      ''' <summary>
      ''' Invoice line routine. It takes four quantities (invoice, order, deliver and delivered) and
      ''' declares no landed cost parameters, unlike the delivery line.
      ''' </summary>
      Public Class MERGE_PURCHASE_INVOICE_LINE
        Public Const ROUTINE_NAME As String = "[cr].[mergePurchaseInvoiceLine]"

        Public Class PARAMETERS
          ''' <summary>
          ''' PURCHASE_INVOICE_LINE_ID names this line. PURCHASE_INVOICE_ID, identical to the
          ''' invoice header's id string, names the parent.
          ''' </summary>
          Public Const PURCHASE_INVOICE_LINE_ID As String = "@PurchaseInvoiceLineId"
          Public Const PURCHASE_INVOICE_ID As String = "@PurchaseInvoiceId"
          Public Const PURCHASE_LINE_TYPE_ID As String = "@PurchaseLineTypeId"
          Public Const ACCOUNT_ID As String = "@AccountId"
          Public Const PRODUCT_ID As String = "@ProductId"
          Public Const JOB_ID As String = "@JobId"
          Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
          Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
          Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
          Public Const LINE_NO As String = "@LineNo"
          Public Const SOURCE_DOCUMENT_ID As String = "@SourceDocumentId"
          Public Const SOURCE_DOCUMENT_TYPE As String = "@SourceDocumentType"
          Public Const SOURCE_DOCUMENT_NUMBER As String = "@SourceDocumentNumber"
          Public Const SOURCE_LINE_ID As String = "@SourceLineId"
          Public Const SOURCE_ORDER_ID As String = "@SourceOrderId"
          Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"
          Public Const DESCRIPTION As String = "@Description"
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
          Public Const PROJECT_ID As String = "@ProjectId"
          Public Const LOCATION_ID As String = "@LocationId"
          Public Const PRICING_METHOD_ID As String = "@PricingMethodId"
          Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
          Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
          Public Const QUANTITY_INVOICE As String = "@QuantityInvoice"
          Public Const QUANTITY_ORDER As String = "@QuantityOrder"
          Public Const QUANTITY_DELIVER As String = "@QuantityDeliver"
          ''' <summary>
          ''' QUANTITY_DELIVER and QUANTITY_DELIVERED are separate parameters that differ only in
          ''' the trailing "ed". Keep them apart when mapping line values.
          ''' </summary>
          Public Const QUANTITY_DELIVERED As String = "@QuantityDelivered"
          Public Const STOCK_VALUE As String = "@StockValue"
          Public Const UNIT_COST As String = "@UnitCost"
          Public Const UNIT_COST_INCL As String = "@UnitCostIncl"
          Public Const COST As String = "@Cost"
          Public Const COST_INCL As String = "@CostIncl"
          Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
          Public Const DISCOUNT As String = "@Discount"
          Public Const TAX_CODE_ID As String = "@TaxCodeId"
          Public Const TAX As String = "@Tax"
          Public Const DELIVERY_DATE As String = "@DeliveryDate"
          Public Const TOTAL As String = "@Total"
          Public Const NOTES As String = "@Notes"
          Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
          Public Const FOREIGN_UNIT_COST_INCL As String = "@ForeignUnitCostIncl"
          Public Const FOREIGN_COST As String = "@ForeignCost"
          Public Const FOREIGN_COST_INCL As String = "@ForeignCostIncl"
          Public Const FOREIGN_STOCK_VALUE As String = "@ForeignStockValue"
          Public Const FOREIGN_DISCOUNT As String = "@ForeignDiscount"
          Public Const FOREIGN_TAX As String = "@ForeignTax"
          Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
          Public Const COST_CENTRE_ID As String = "@CostCentreId"
          Public Const STAGE_ID As String = "@StageId"
          Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
          Public Const CHARGE As String = "@Charge"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class

      End Class

      ''' <summary>
      ''' Order header routine. Unlike the credit, delivery, invoice and return headers, it has no
      ''' batch or sequence number parameters.
      ''' </summary>
      Public Class MERGE_PURCHASE_ORDER
        Public Const ROUTINE_NAME As String = "[cr].[mergePurchaseOrder]"

        Public Class PARAMETERS
          Public Const PURCHASE_ORDER_ID As String = "@PurchaseOrderId"
          Public Const PURCHASE_ORDER_NUMBER As String = "@PurchaseOrderNumber"
          Public Const ORDER_SUPPLIER_ID As String = "@OrderSupplierId"
          Public Const INVOICE_SUPPLIER_ID As String = "@InvoiceSupplierId"
          Public Const REFERENCE As String = "@Reference"
          Public Const TRANSACTION_DATE As String = "@TransactionDate"
          Public Const DELIVERY_DATE As String = "@DeliveryDate"
          Public Const USER_ID As String = "@UserId"
          Public Const IS_POSTED As String = "@IsPosted"
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
          Public Const PROJECT_ID As String = "@ProjectId"
          Public Const LOCATION_ID As String = "@LocationId"
          Public Const AUTO_GENERATED As String = "@AutoGenerated"
          Public Const TAX_INCLUSIVE As String = "@TaxInclusive"
          Public Const NOTES As String = "@Notes"
          Public Const CURRENCY_ID As String = "@CurrencyId"
          Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
          Public Const EXCHANGE_RATE As String = "@ExchangeRate"
          Public Const TOTAL As String = "@Total"
          Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
          Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions"
          ''' <summary>
          ''' The order header has DELIVERY_METHOD_ID but no ORDER_NUMBER or ORDER_REFERENCE. Its
          ''' own document number is passed as PURCHASE_ORDER_NUMBER.
          ''' </summary>
          Public Const DELIVERY_METHOD_ID As String = "@DeliveryMethodId"
          Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class

      End Class

      ''' <summary>
      ''' Order line routine. Its only quantity parameter is QUANTITY_ORDER. It has neither
      ''' STOCK_VALUE nor the SOURCE_ORDER_ID and SOURCE_ORDER_LINE_ID pair that the credit,
      ''' delivery and invoice lines take.
      ''' </summary>
      Public Class MERGE_PURCHASE_ORDER_LINE
        Public Const ROUTINE_NAME As String = "[cr].[mergePurchaseOrderLine]"

        Public Class PARAMETERS
          ''' <summary>
          ''' PURCHASE_ORDER_LINE_ID names this line. PURCHASE_ORDER_ID, the same string as on the
          ''' order header, names the parent.
          ''' </summary>
          Public Const PURCHASE_ORDER_LINE_ID As String = "@PurchaseOrderLineId"
          Public Const PURCHASE_ORDER_ID As String = "@PurchaseOrderId"
          Public Const PURCHASE_LINE_TYPE_ID As String = "@PurchaseLineTypeId"
          Public Const ACCOUNT_ID As String = "@AccountId"
          Public Const PRODUCT_ID As String = "@ProductId"
          Public Const JOB_ID As String = "@JobId"
          Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
          Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
          Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
          Public Const LINE_NO As String = "@LineNo"
          Public Const SOURCE_DOCUMENT_ID As String = "@SourceDocumentId"
          Public Const SOURCE_DOCUMENT_TYPE As String = "@SourceDocumentType"
          Public Const SOURCE_DOCUMENT_NUMBER As String = "@SourceDocumentNumber"
          Public Const SOURCE_LINE_ID As String = "@SourceLineId"
          Public Const SOURCE_SALES_ORDER_LINE_ID As String = "SourceSalesOrderLineId"
          Public Const DESCRIPTION As String = "@Description"
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
          Public Const PROJECT_ID As String = "@ProjectId"
          Public Const LOCATION_ID As String = "@LocationId"
          Public Const PRICING_METHOD_ID As String = "@PricingMethodId"
          Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
          Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
          Public Const QUANTITY_ORDER As String = "@QuantityOrder"
          Public Const UNIT_COST As String = "@UnitCost"
          Public Const UNIT_COST_INCL As String = "@UnitCostIncl"
          Public Const COST As String = "@Cost"
          Public Const COST_INCL As String = "@CostIncl"
          Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
          Public Const DISCOUNT As String = "@Discount"
          Public Const TAX_CODE_ID As String = "@TaxCodeId"
          Public Const TAX As String = "@Tax"
          Public Const DELIVERY_DATE As String = "@DeliveryDate"
          Public Const TOTAL As String = "@Total"
          Public Const NOTES As String = "@Notes"
          Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
          Public Const FOREIGN_UNIT_COST_INCL As String = "@ForeignUnitCostIncl"
          Public Const FOREIGN_COST As String = "@ForeignCost"
          Public Const FOREIGN_COST_INCL As String = "@ForeignCostIncl"
          Public Const FOREIGN_DISCOUNT As String = "@ForeignDiscount"
          Public Const FOREIGN_TAX As String = "@ForeignTax"
          Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
          Public Const COST_CENTRE_ID As String = "@CostCentreId"
          Public Const STAGE_ID As String = "@StageId"
          Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
          Public Const CHARGE As String = "@Charge"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class

      End Class

      Public Class MERGE_PURCHASE_REQUISITION
        ''' <summary>
        ''' Requisition header routine. Its parameter set differs most from the other headers: one
        ''' supplier id, plus status and approval parameters.
        ''' </summary>
        Public Const ROUTINE_NAME As String = "[cr].[mergePurchaseRequisition]"

        Public Class PARAMETERS
          Public Const PURCHASE_REQUISITION_ID As String = "@PurchaseRequisitionId"
          Public Const PURCHASE_REQUISITION_NUMBER As String = "@PurchaseRequisitionNumber"
          Public Const SUPPLIER_ID As String = "@SupplierId"
          Public Const REFERENCE As String = "@Reference"
          Public Const TRANSACTION_DATE As String = "@TransactionDate"
          Public Const DELIVERY_DATE As String = "@DeliveryDate"
          Public Const USER_ID As String = "@UserId"
          ''' <summary>
          ''' The requisition header keeps IS_POSTED, USER_ID and TAX_INCLUSIVE like the other
          ''' headers. It declares no AUTO_GENERATED or DELIVERY_METHOD_ID, and no BATCH_NO or
          ''' SEQUENCE_NO.
          ''' </summary>
          Public Const IS_POSTED As String = "@IsPosted"
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
          Public Const PROJECT_ID As String = "@ProjectId"
          Public Const LOCATION_ID As String = "@LocationId"
          Public Const NOTES As String = "@Notes"
          Public Const CURRENCY_ID As String = "@CurrencyId"
          Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
          Public Const EXCHANGE_RATE As String = "@ExchangeRate"
          Public Const TOTAL As String = "@Total"
          Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
          Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
          Public Const TAX_INCLUSIVE As String = "@TaxInclusive"
          ''' <summary>
          ''' Status, approval group and assessed-by parameters exist only on the requisition
          ''' header. No other routine in this file accepts them.
          ''' </summary>
          Public Const STATUS_ID As String = "@StatusId"
          Public Const APPROVAL_GROUP_ID As String = "@ApprovalGroupId"
          Public Const ASSESSED_BY_ID As String = "@AssessedById"
          Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
        End Class

      End Class

      Public Class MERGE_PURCHASE_REQUISITION_LINE
        Public Const ROUTINE_NAME As String = "[cr].[mergePurchaseRequisitionLine]"

        Public Class PARAMETERS
          ''' <summary>
          ''' PURCHASE_REQUISITION_LINE_ID names this line. PURCHASE_REQUISITION_ID repeats the
          ''' requisition header's id string to name the parent.
          ''' </summary>
          Public Const PURCHASE_REQUISITION_LINE_ID As String = "@PurchaseRequisitionLineId"
          Public Const PURCHASE_REQUISITION_ID As String = "@PurchaseRequisitionId"
          Public Const PURCHASE_LINE_TYPE_ID As String = "@PurchaseLineTypeId"
          Public Const ACCOUNT_ID As String = "@AccountId"
          Public Const PRODUCT_ID As String = "@ProductId"
          Public Const JOB_ID As String = "@JobId"
          Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
          Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
          Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
          Public Const LINE_NO As String = "@LineNo"
          Public Const SOURCE_DOCUMENT_ID As String = "@SourceDocumentId"
          Public Const SOURCE_DOCUMENT_TYPE As String = "@SourceDocumentType"
          Public Const SOURCE_DOCUMENT_NUMBER As String = "@SourceDocumentNumber"
          Public Const SOURCE_LINE_ID As String = "@SourceLineId"
          Public Const DESCRIPTION As String = "@Description"
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
          Public Const PROJECT_ID As String = "@ProjectId"
          Public Const LOCATION_ID As String = "@LocationId"
          Public Const PRICING_METHOD_ID As String = "@PricingMethodId"
          Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
          Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
          Public Const QUANTITY As String = "@Quantity"
          Public Const UNIT_COST As String = "@UnitCost"
          Public Const UNIT_COST_INCL As String = "@UnitCostIncl"
          Public Const COST As String = "@Cost"
          Public Const COST_INCL As String = "@CostIncl"
          Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
          Public Const DISCOUNT As String = "@Discount"
          Public Const TAX_CODE_ID As String = "@TaxCodeId"
          Public Const TAX As String = "@Tax"
          Public Const DELIVERY_DATE As String = "@DeliveryDate"
          Public Const TOTAL As String = "@Total"
          Public Const NOTES As String = "@Notes"
          Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
          Public Const FOREIGN_UNIT_COST_INCL As String = "@ForeignUnitCostIncl"
          Public Const FOREIGN_COST As String = "@ForeignCost"
          Public Const FOREIGN_COST_INCL As String = "@ForeignCostIncl"
          Public Const FOREIGN_DISCOUNT As String = "@ForeignDiscount"
          Public Const FOREIGN_TAX As String = "@ForeignTax"
          Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
          Public Const COST_CENTRE_ID As String = "@CostCentreId"
          Public Const STAGE_ID As String = "@StageId"
          Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
          Public Const CHARGE As String = "@Charge"
        End Class

      End Class

      ''' <summary>
      ''' Return header routine. Its PARAMETERS class matches the credit header's name for name,
      ''' except that it takes AUTO_GENERATED where the credit header takes AGING_DATE, and its id
      ''' and number constants are named for returns.
      ''' </summary>
      Public Class MERGE_PURCHASE_RETURN
        Public Const ROUTINE_NAME As String = "[cr].[mergePurchaseReturn]"

        Public Class PARAMETERS
          ''' <summary>
          ''' PURCHASE_RETURN_ID and PURCHASE_RETURN_NUMBER are the only return-specific names here.
          ''' All other constants in this class share their strings with the credit header.
          ''' </summary>
          Public Const PURCHASE_RETURN_ID As String = "@PurchaseReturnId"
          Public Const PURCHASE_RETURN_NUMBER As String = "@PurchaseReturnNumber"
          Public Const ORDER_SUPPLIER_ID As String = "@OrderSupplierId"
          Public Const INVOICE_SUPPLIER_ID As String = "@InvoiceSupplierId"
          Public Const REFERENCE As String = "@Reference"
          Public Const TRANSACTION_DATE As String = "@TransactionDate"
          Public Const USER_ID As String = "@UserId"
          Public Const IS_POSTED As String = "@IsPosted"
          Public Const TAX_INCLUSIVE As String = "@TaxInclusive"
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
          Public Const PROJECT_ID As String = "@ProjectId"
          Public Const LOCATION_ID As String = "@LocationId"
          Public Const AUTO_GENERATED As String = "@AutoGenerated"
          Public Const NOTES As String = "@Notes"
          Public Const CURRENCY_ID As String = "@CurrencyId"
          Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
          Public Const EXCHANGE_RATE As String = "@ExchangeRate"
          Public Const TOTAL As String = "@Total"
          Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
          ''' <summary>
          ''' BATCH_NO and SEQUENCE_NO are declared here as on the credit, delivery and invoice
          ''' headers, with the same strings.
          ''' </summary>
          Public Const BATCH_NO As String = "@BatchNo"
          Public Const SEQUENCE_NO As String = "@SequenceNo"
          Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions"
          Public Const DISCOUNT_PERCENTAGE As String = "@DiscountPercentage"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class

      End Class

    End Class

  End Class

End Namespace
