' Gathers the names of database routines in the cr schema, and the names of their parameters, into
' string constants. Calling code reaches them through nested class paths such as
' CR.STORED_PROCS.ADD_OFFSET.PARAMETERS.AMOUNT instead of typing literals. Each routine has its
' own class with a ROUTINE_NAME, a bracket-quoted, schema-qualified name. Most also nest a
' PARAMETERS class holding @-prefixed names. Routines are split between a FUNCTIONS group and a
' STORED_PROCS group. Nothing here runs: every member is a Const String, so the values are fixed
' at compile time and shared by all callers.
Namespace Core.Data.Constants
  Partial Public Class CR

    ''' <summary>
    ''' Routines grouped under FUNCTIONS. Unlike CR and STORED_PROCS, this class is not declared
    ''' Partial, so every member it has is the one listed below. Adding a routine to this group
    ''' means editing this block directly.
    ''' </summary>
    Public Class FUNCTIONS

      ''' <summary>
      ''' Each routine class follows the same two-part layout: ROUTINE_NAME for the routine itself,
      ''' and a PARAMETERS class for its argument names. Because the PARAMETERS classes are nested
      ''' per routine, identical constant names such as SUPPLIER_ID can repeat across routines
      ''' without clashing.
      ''' </summary>
      Public Class EXPORT_SPECIAL_PRICE

        ''' <summary>
        ''' The name is written as [schema].[routine], with both parts in square brackets. This lets
        ''' the string be used verbatim wherever a quoted, schema-qualified identifier is expected.
        ''' Letter case is kept exactly as written: this one begins with a capital, while most
        ''' routines in the file begin in lower case.
        ''' </summary>
        Public Const ROUTINE_NAME As String = "[cr].[ExportSpecialPrice]"

        Public Class PARAMETERS

          ''' <summary>
          ''' Parameter names keep the leading @ that SQL Server uses for parameters, so they can be
          ''' passed on as-is. Because this is a Const, referencing assemblies copy the value in
          ''' when they compile. Changing the literal therefore needs those assemblies rebuilt
          ''' before they see the new name.
          ''' </summary>
          Public Const SPECIAL_PRICE_ID As String = "@SpecialPriceId"

        End Class

      End Class

      ''' <summary>
      ''' Takes two arguments, a supplier and a transaction date. It is one of four routines in this
      ''' group with a capitalised name: ExportSpecialPrice, GetLastPayment, OffsetAgingDifference
      ''' and TransactionAging.
      ''' </summary>
      Public Class GET_LAST_PAYMENT

        Public Const ROUTINE_NAME As String = "[cr].[GetLastPayment]"

        Public Class PARAMETERS

          Public Const SUPPLIER_ID As String = "@SupplierId"
          Public Const TRANSACTION_DATE As String = "@TransactionDate"

        End Class

      End Class

      Public Class GET_PURCHASE_CREDIT_STOCK_VALUE

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseCreditStockValue]"

        Public Class PARAMETERS

          Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"

        End Class

      End Class

      Public Class GET_PURCHASE_DELIVERY_INVOICE_UNIT_COST

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseDeliveryInvoiceUnitCost]"

        Public Class PARAMETERS

          Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"

        End Class

      End Class

      Public Class GET_PURCHASE_RETURN_CREDIT_UNIT_COST

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseReturnCreditUnitCost]"

        Public Class PARAMETERS

          Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"

        End Class

      End Class

      Public Class GET_PURCHASE_DELIVERY_RETURN_STOCK_VALUE

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseDeliveryReturnStockValue]"

        Public Class PARAMETERS

          Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"

        End Class

      End Class

      Public Class GET_PURCHASE_DELIVERY_STOCK_VALUE

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseDeliveryStockValue]"

        Public Class PARAMETERS

          Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"

        End Class

      End Class

      Public Class GET_PURCHASE_INVOICE_CREDIT_STOCK_VALUE

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseInvoiceCreditStockValue]"

        Public Class PARAMETERS

          Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"

        End Class

      End Class

      Public Class GET_PURCHASE_INVOICE_RETURN_STOCK_VALUE

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseInvoiceReturnStockValue]"

        Public Class PARAMETERS

          Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"

        End Class

      End Class

      Public Class GET_PURCHASE_INVOICE_SOURCE_CREDIT_STOCK_VALUE

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseInvoiceSourceCreditStockValue]"

        Public Class PARAMETERS

          Public Const LINE_ID As String = "@LineId"

        End Class

      End Class

      Public Class GET_PURCHASE_INVOICE_STOCK_VALUE

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseInvoiceStockValue]"

        Public Class PARAMETERS

          Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"

        End Class

      End Class

      Public Class GET_PURCHASE_INVOICE_UNIT_COST

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseInvoiceUnitCost]"

        Public Class PARAMETERS

          Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"

        End Class

      End Class

      Public Class GET_PURCHASE_RETURN_STOCK_VALUE

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseReturnStockValue]"

        Public Class PARAMETERS

          Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"

        End Class

      End Class

      Public Class GET_SUPPLIER_DOCUMENT_OPTION_LIST

        Public Const ROUTINE_NAME As String = "[cr].[getSupplierDocumentOptionList]"

        Public Class PARAMETERS

          Public Const SUPPLIER_ID As String = "@SupplierID"

        End Class

      End Class

      ''' <summary>
      ''' Takes a transaction and a processing date, both of which also appear among
      ''' TRANSACTION_AGING's four parameters just below.
      ''' </summary>
      Public Class OFFSET_AGING_DIFFERENCE

        Public Const ROUTINE_NAME As String = "[cr].[OffsetAgingDifference]"

        Public Class PARAMETERS

          Public Const TRANSACTION_ID As String = "@TransactionId"
          Public Const PROCESSING_DATE As String = "@ProcessingDate"

        End Class

      End Class

      Public Class TRANSACTION_AGING

        Public Const ROUTINE_NAME As String = "[cr].[TransactionAging]"

        Public Class PARAMETERS

          Public Const SUPPLIER_ID As String = "@SupplierId"
          Public Const TRADING_TERM_ID As String = "@TradingTermId"
          Public Const PROCESSING_DATE As String = "@ProcessingDate"
          ''' <summary>
          ''' TRANSACTION_AGING is the largest parameter set in the FUNCTIONS group. It combines a
          ''' supplier, a trading term, a processing date and a transaction.
          ''' </summary>
          Public Const TRANSACTION_ID As String = "@TransactionId"

        End Class

      End Class

    End Class

    Partial Public Class STORED_PROCS

      ''' <summary>
      ''' This class opens STORED_PROCS, which is declared Partial. Other Partial declarations of
      ''' STORED_PROCS can add further routine classes that merge with these at compile time. This
      ''' routine takes no arguments, so its PARAMETERS class is left without members.
      ''' </summary>
      Public Class GET_PURCHASE_DELIVERIES_FOR_PROCESSING

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseDeliveriesForProcessing]"

        ''' <summary>
        ''' An empty PARAMETERS class still keeps the same access path as every other routine. Code
        ''' written against the pattern therefore compiles, but finds no names to bind here.
        ''' </summary>
        Public Class PARAMETERS

        End Class

      End Class

      ''' <summary>
      ''' Records an offset between two transactions: TRANSACTION_ID1 and TRANSACTION_ID2 carry the
      ''' pair. It also takes an amount, unrealised gain and loss figures, a base amount and a date.
      ''' </summary>
      Public Class ADD_OFFSET

        Public Const ROUTINE_NAME As String = "[cr].[addOffset]"

        Public Class PARAMETERS

          Public Const OFFSET_ID As String = "@OffsetId"
          Public Const TRANSACTION_ID1 As String = "@TransactionId1"
          Public Const TRANSACTION_ID2 As String = "@TransactionId2"
          Public Const AMOUNT As String = "@Amount"
          Public Const UN_REALISED_GAIN As String = "@UnRealisedGain"
          Public Const UN_REALISED_LOSS As String = "@UnRealisedLoss"
          Public Const BASE_AMOUNT As String = "@BaseAmount"
          Public Const OFFSET_DATE As String = "@OffsetDate"
          Public Const USER_NAME As String = "@UserName"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"

        End Class

      End Class

      ''' <summary>
      ''' Header-level parameters for an offset allocation, including its own id and number,
      ''' supplier, reference, dates, posting flag, and batch and sequence numbers.
      ''' </summary>
      Public Class ADD_SUPPLIER_OFFSET_ALLOCATION

        Public Const ROUTINE_NAME As String = "[cr].[addSupplierOffsetAllocation]"

        Public Class PARAMETERS

          Public Const SUPPLIER_OFFSET_ALLOCATION_ID As String = "@SupplierOffsetAllocationId"
          Public Const SUPPLIER_OFFSET_ALLOCATION_NUMBER As String = "@SupplierOffsetAllocationNumber"
          Public Const SUPPLIER_ID As String = "@SupplierId"
          Public Const REFERENCE As String = "@Reference"
          Public Const TRANSACTION_DATE As String = "@TransactionDate"
          Public Const USER_ID As String = "@UserId"
          Public Const IS_POSTED As String = "@IsPosted"
          Public Const NOTES As String = "@Notes"
          ''' <summary>
          ''' The four names SHOW_UN_ALLOCATED, SHOW_ALLOCATED, ALLOCATED_START_DATE and
          ''' ALLOCATED_END_DATE reappear with the same literals in
          ''' GET_PARENT_OFFSET_ALLOCATION_LINES. They are still declared separately in each class.
          ''' </summary>
          Public Const SHOW_UN_ALLOCATED As String = "@ShowUnAllocated"
          Public Const SHOW_ALLOCATED As String = "@ShowAllocated"
          Public Const ALLOCATED_START_DATE As String = "@AllocatedStartDate"
          Public Const ALLOCATED_END_DATE As String = "@AllocatedEndDate"
          Public Const BATCH_NO As String = "@BatchNo"
          Public Const SEQUENCE_NO As String = "@SequenceNo"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"

        End Class

      End Class

      ''' <summary>
      ''' This line routine has the longest parameter list in the file, with 35 names. It covers
      ''' local and foreign debit, credit and outstanding amounts, plus currency and exchange-rate
      ''' fields. It also covers offset figures and links to parent transactions and sources.
      ''' </summary>
      Public Class ADD_SUPPLIER_OFFSET_ALLOCATION_LINE

        Public Const ROUTINE_NAME As String = "[cr].[addSupplierOffsetAllocationLine]"

        Public Class PARAMETERS

          ''' <summary>
          ''' SUPPLIER_OFFSET_ALLOCATION_ID is shared with the header routine above. It is the name
          ''' that ties each line to its allocation header.
          ''' </summary>
          Public Const SUPPLIER_OFFSET_ALLOCATION_LINE_ID As String = "@SupplierOffsetAllocationLineId"
          Public Const SUPPLIER_OFFSET_ALLOCATION_ID As String = "@SupplierOffsetAllocationId"
          Public Const TRANSACTION_ID As String = "@TransactionId"
          Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
          Public Const TRANSACTION_DATE As String = "@TransactionDate"
          Public Const LINE_NO As String = "@LineNo"
          Public Const REFERENCE As String = "@Reference"
          Public Const EXTERNAL_REFERENCE As String = "@ExternalReference"
          Public Const DESCRIPTION As String = "@Description"
          Public Const DEBIT As String = "@Debit"
          Public Const CREDIT As String = "@Credit"
          Public Const OUTSTANDING As String = "@Outstanding"
          Public Const FOREIGN_DEBIT As String = "@ForeignDebit"
          Public Const FOREIGN_CREDIT As String = "@ForeignCredit"
          Public Const FOREIGN_OUTSTANDING As String = "@ForeignOutstanding"
          Public Const CURRENCY_ID As String = "@CurrencyId"
          Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
          Public Const EXCHANGE_RATE As String = "@ExchangeRate"
          Public Const UN_REALISED_GAIN As String = "@UnRealisedGain"
          Public Const UN_REALISED_LOSS As String = "@UnRealisedLoss"
          Public Const BATCH_NO As String = "@BatchNo"
          Public Const SEQUENCE_NO As String = "@SequenceNo"
          ''' <summary>
          ''' PARENT_TRANSACTION_ID, and later PARENT_SOURCE_ID and PARENT_SOURCE_LINE_NO, link a
          ''' line to a parent record. GET_CHILD_OFFSET_ALLOCATION_LINES and
          ''' GET_PARENT_OFFSET_ALLOCATION_LINES further down read lines by transaction and by
          ''' supplier respectively.
          ''' </summary>
          Public Const PARENT_TRANSACTION_ID As String = "@ParentTransactionId"
          Public Const OFFSET_ID As String = "@OffsetId"
          Public Const OFFSET_AMOUNT As String = "@OffsetAmount"
          Public Const OFFSET_BASE_AMOUNT As String = "@OffsetBaseAmount"
          Public Const OFFSET_UN_REALISED_GAIN As String = "@OffsetUnRealisedGain"
          Public Const OFFSET_UN_REALISED_LOSS As String = "@OffsetUnRealisedLoss"
          Public Const OFFSET_DATE As String = "@OffsetDate"
          Public Const SOURCE_ID As String = "@SourceId"
          Public Const PARENT_SOURCE_ID As String = "@ParentSourceId"
          Public Const PARENT_SOURCE_LINE_NO As String = "@ParentSourceLineNo"
          Public Const PARENT_HAS_DISCOUNT As String = "@ParentHasDiscount"
          Public Const OFFSET_ADJUSTMENT As String = "@OffsetAdjustment"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"

        End Class

      End Class

      ''' <summary>
      ''' The delete routines that follow mostly take exactly one id parameter, named after the
      ''' record type in the routine's name.
      ''' </summary>
      Public Class DELETE_APPROVAL_GROUP

        Public Const ROUTINE_NAME As String = "[cr].[deleteApprovalGroup]"

        Public Class PARAMETERS

          Public Const APPROVAL_GROUP_ID As String = "@ApprovalGroupId"

        End Class

      End Class

      Public Class DELETE_APPROVAL_GROUP_LIMIT

        Public Const ROUTINE_NAME As String = "[cr].[deleteApprovalGroupLimit]"

        Public Class PARAMETERS

          Public Const APPROVAL_GROUP_LIMIT_ID As String = "@ApprovalGroupLimitId"

        End Class

      End Class

      Public Class DELETE_APPROVAL_GROUP_USER

        Public Const ROUTINE_NAME As String = "[cr].[deleteApprovalGroupUser]"

        Public Class PARAMETERS

          Public Const APPROVAL_GROUP_USER_ID As String = "@ApprovalGroupUserId"

        End Class

      End Class

      Public Class DELETE_CONTACT_DOCUMENT_OPTION

        Public Const ROUTINE_NAME As String = "[cr].[deleteContactDocumentOption]"

        Public Class PARAMETERS

          Public Const CONTACT_DOCUMENT_OPTION_ID As String = "@ContactDocumentOptionId"

        End Class

      End Class

      Public Class DELETE_PURCHASE_CREDIT

        Public Const ROUTINE_NAME As String = "[cr].[deletePurchaseCredit]"

        Public Class PARAMETERS

          Public Const PURCHASE_CREDIT_ID As String = "@PurchaseCreditId"

        End Class

      End Class

      Public Class DELETE_PURCHASE_CREDIT_LINE

        Public Const ROUTINE_NAME As String = "[cr].[deletePurchaseCreditLine]"

        Public Class PARAMETERS

          Public Const PURCHASE_CREDIT_LINE_ID As String = "@PurchaseCreditLineId"

        End Class

      End Class

      Public Class DELETE_PURCHASE_DELIVERY

        Public Const ROUTINE_NAME As String = "[cr].[deletePurchaseDelivery]"

        Public Class PARAMETERS

          Public Const PURCHASE_DELIVERY_ID As String = "@PurchaseDeliveryId"

        End Class

      End Class

      Public Class DELETE_PURCHASE_DELIVERY_LINE

        Public Const ROUTINE_NAME As String = "[cr].[deletePurchaseDeliveryLine]"

        Public Class PARAMETERS

          Public Const PURCHASE_DELIVERY_LINE_ID As String = "@PurchaseDeliveryLineId"

        End Class

      End Class

      Public Class DELETE_PURCHASE_INVOICE

        Public Const ROUTINE_NAME As String = "[cr].[deletePurchaseInvoice]"

        Public Class PARAMETERS

          Public Const PURCHASE_INVOICE_ID As String = "@PurchaseInvoiceId"

        End Class

      End Class

      Public Class DELETE_PURCHASE_INVOICE_LINE

        Public Const ROUTINE_NAME As String = "[cr].[deletePurchaseInvoiceLine]"

        Public Class PARAMETERS

          Public Const PURCHASE_INVOICE_LINE_ID As String = "@PurchaseInvoiceLineId"

        End Class

      End Class

      Public Class DELETE_PURCHASE_ORDER

        Public Const ROUTINE_NAME As String = "[cr].[deletePurchaseOrder]"

        Public Class PARAMETERS

          Public Const PURCHASE_ORDER_ID As String = "@PurchaseOrderId"

        End Class

      End Class

      ''' <summary>
      ''' Unlike the other single-record deletes in this group, this one takes a second argument,
      ''' APPLICATION_KEY, alongside the line id.
      ''' </summary>
      Public Class DELETE_PURCHASE_ORDER_LINE

        Public Const ROUTINE_NAME As String = "[cr].[deletePurchaseOrderLine]"

        Public Class PARAMETERS

          Public Const PURCHASE_ORDER_LINE_ID As String = "@PurchaseOrderLineId"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"

        End Class

      End Class

      ''' <summary>
      ''' Adds a suggest-state row using seven values: supplier, product, location, unit of measure,
      ''' user, quantity to order and unit cost.
      ''' </summary>
      Public Class ADD_PURCHASE_ORDER_SUGGEST_STATE

        Public Const ROUTINE_NAME As String = "[cr].[addPurchaseOrderSuggestState]"

        Public Class PARAMETERS

          Public Const SUPPLIER_ID As String = "@SupplierId"
          Public Const PRODUCT_ID As String = "@ProductId"
          Public Const LOCATION_ID As String = "@LocationId"
          Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
          Public Const USER_ID As String = "@UserId"
          Public Const QUANTITY_TO_ORDER As String = "@QuantityToOrder"
          Public Const UNIT_COST_EXCLUSIVE As String = "@UnitCostExclusive"

        End Class

      End Class

      ''' <summary>
      ''' Takes only supplier, location and user, a subset of the seven values the add routine above
      ''' receives.
      ''' </summary>
      Public Class DELETE_SINGLE_PURCHASE_ORDER_SUGGEST_STATE

        Public Const ROUTINE_NAME As String = "[cr].[deleteSinglePurchaseOrderSuggestState]"

        Public Class PARAMETERS

          Public Const SUPPLIER_ID As String = "@SupplierId"
          Public Const LOCATION_ID As String = "@LocationId"
          Public Const USER_ID As String = "@UserId"

        End Class

      End Class

      ''' <summary>
      ''' Takes only a user id, the narrowest argument set of the three suggest-state routines.
      ''' </summary>
      Public Class DELETE_PURCHASE_ORDER_SUGGEST_STATE

        Public Const ROUTINE_NAME As String = "[cr].[deletePurchaseOrderSuggestState]"

        Public Class PARAMETERS

          Public Const USER_ID As String = "@UserId"

        End Class

      End Class

      ''' <summary>
      ''' Three arguments named after order states: delivered-not-invoiced, invoiced-not-delivered,
      ''' and saved.
      ''' </summary>
      Public Class GET_PURCHASE_ORDERS_FOR_PROCESSING

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseOrdersForProcessing]"

        Public Class PARAMETERS

          Public Const DELIVERED_NOT_INVOICED As String = "@DeliveredNotInvoiced"
          Public Const INVOICED_NOT_DELIVERED As String = "@InvoicedNotDelivered"
          Public Const SAVED As String = "@Saved"

        End Class

      End Class

      ''' <summary>
      ''' The requisition, return, template and special-price pairs below each split into a header
      ''' delete and a line or detail delete. Each takes only its own id.
      ''' </summary>
      Public Class DELETE_PURCHASE_REQUISITION

        Public Const ROUTINE_NAME As String = "[cr].[deletePurchaseRequisition]"

        Public Class PARAMETERS

          Public Const PURCHASE_REQUISITION_ID As String = "@PurchaseRequisitionId"

        End Class

      End Class

      Public Class DELETE_PURCHASE_REQUISITION_LINE

        Public Const ROUTINE_NAME As String = "[cr].[deletePurchaseRequisitionLine]"

        Public Class PARAMETERS

          Public Const PURCHASE_REQUISITION_LINE_ID As String = "@PurchaseRequisitionLineId"

        End Class

      End Class

      Public Class DELETE_PURCHASE_RETURN

        Public Const ROUTINE_NAME As String = "[cr].[deletePurchaseReturn]"

        Public Class PARAMETERS

          Public Const PURCHASE_RETURN_ID As String = "@PurchaseReturnId"

        End Class

      End Class

      Public Class DELETE_PURCHASE_RETURN_LINE

        Public Const ROUTINE_NAME As String = "[cr].[deletePurchaseReturnLine]"

        Public Class PARAMETERS

          Public Const PURCHASE_RETURN_LINE_ID As String = "@PurchaseReturnLineId"

        End Class

      End Class

      Public Class DELETE_PURCHASE_TEMPLATE

        Public Const ROUTINE_NAME As String = "[cr].[deletePurchaseTemplate]"

        Public Class PARAMETERS

          Public Const PURCHASE_TEMPLATE_ID As String = "@PurchaseTemplateId"

        End Class

      End Class

      Public Class DELETE_PURCHASE_TEMPLATE_LINE

        Public Const ROUTINE_NAME As String = "[cr].[deletePurchaseTemplateLine]"

        Public Class PARAMETERS

          Public Const PURCHASE_TEMPLATE_LINE_ID As String = "@PurchaseTemplateLineId"

        End Class

      End Class

      Public Class DELETE_SPECIAL_PRICE

        Public Const ROUTINE_NAME As String = "[cr].[deleteSpecialPrice]"

        Public Class PARAMETERS

          Public Const SPECIAL_PRICE_ID As String = "@SpecialPriceId"

        End Class

      End Class

      Public Class DELETE_SPECIAL_PRICE_DETAIL

        Public Const ROUTINE_NAME As String = "[cr].[deleteSpecialPriceDetail]"

        Public Class PARAMETERS

          Public Const SPECIAL_PRICE_DETAIL_ID As String = "@SpecialPriceDetailId"

        End Class

      End Class

      Public Class DELETE_SUPPLIER

        Public Const ROUTINE_NAME As String = "[cr].[deleteSupplier]"

        Public Class PARAMETERS

          Public Const SUPPLIER_ID As String = "@SupplierId"

        End Class

      End Class

      Public Class DELETE_SUPPLIER_DELIVERY_METHOD

        Public Const ROUTINE_NAME As String = "[cr].[deleteSupplierDeliveryMethod]"

        Public Class PARAMETERS

          Public Const SUPPLIER_DELIVERY_METHOD_ID As String = "@SupplierDeliveryMethodId"

        End Class

      End Class

      Public Class DELETE_SUPPLIER_GROUP

        Public Const ROUTINE_NAME As String = "[cr].[deleteSupplierGroup]"

        Public Class PARAMETERS

          Public Const SUPPLIER_GROUP_ID As String = "@SupplierGroupId"

        End Class

      End Class

      Public Class DELETE_SUPPLIER_JOURNAL

        Public Const ROUTINE_NAME As String = "[cr].[deleteSupplierJournal]"

        Public Class PARAMETERS

          Public Const SUPPLIER_JOURNAL_ID As String = "@SupplierJournalId"

        End Class

      End Class

      Public Class DELETE_SUPPLIER_JOURNAL_LINE

        Public Const ROUTINE_NAME As String = "[cr].[deleteSupplierJournalLine]"

        Public Class PARAMETERS

          Public Const SUPPLIER_JOURNAL_LINE_ID As String = "@SupplierJournalLineId"

        End Class

      End Class

      ''' <summary>
      ''' Stands as written: the routine name refers to a transaction document option, but its one
      ''' parameter constant is SUPPLIER_DOCUMENT_OPTION_ID.
      ''' </summary>
      Public Class DELETE_TRANSACTION_DOCUMENT_OPTION

        Public Const ROUTINE_NAME As String = "[cr].[deleteTransactionDocumentOption]"

        Public Class PARAMETERS

          Public Const SUPPLIER_DOCUMENT_OPTION_ID As String = "@SupplierDocumentOptionId"

        End Class

      End Class

      Public Class GET_APPROVAL_GROUP_LIMITS

        Public Const ROUTINE_NAME As String = "[cr].[getApprovalGroupLimits]"

        Public Class PARAMETERS

          Public Const APPROVAL_GROUP_ID As String = "@ApprovalGroupId"

        End Class

      End Class

      Public Class GET_APPROVAL_GROUP_USERS

        Public Const ROUTINE_NAME As String = "[cr].[getApprovalGroupUsers]"

        Public Class PARAMETERS

          Public Const APPROVAL_GROUP_ID As String = "@ApprovalGroupId"

        End Class

      End Class

      Public Class GET_CHILD_OFFSET_ALLOCATION_LINES

        Public Const ROUTINE_NAME As String = "[cr].[getChildOffsetAllocationLines]"

        Public Class PARAMETERS

          Public Const TRANSACTION_ID As String = "@TransactionId"

        End Class

      End Class

      Public Class GET_OFFSET_HEADERS

        Public Const ROUTINE_NAME As String = "[cr].[getOffsetHeaders]"

        Public Class PARAMETERS

          Public Const SUPPLIER_ID As String = "@SupplierId"
          Public Const START_DATE As String = "@StartDate"
          Public Const END_DATE As String = "@EndDate"

        End Class

      End Class

      Public Class GET_OFFSET_LINES

        Public Const ROUTINE_NAME As String = "[cr].[getOffsetLines]"

        Public Class PARAMETERS

          Public Const TRANSACTION_ID As String = "@TransactionId"

        End Class

      End Class

      ''' <summary>
      ''' Six selection arguments: supplier, group, sort code, a date type, an end date and an order
      ''' status. There is no start date among them.
      ''' </summary>
      Public Class GET_ORDERS_TO_CLEANSE

        Public Const ROUTINE_NAME As String = "[cr].[getOrdersToCleanse]"

        Public Class PARAMETERS

          Public Const SUPPLIER_ID As String = "@SupplierId"
          Public Const GROUP_ID As String = "@GroupId"
          Public Const SORT_CODE_ID As String = "@SortCodeId"
          Public Const DATE_TYPE As String = "@DateType"
          Public Const END_DATE As String = "@EndDate"
          Public Const ORDER_STATUS As String = "@OrderStatus"

        End Class

      End Class

      ''' <summary>
      ''' Selects by supplier, with the same four show/date-range names that
      ''' ADD_SUPPLIER_OFFSET_ALLOCATION declares.
      ''' </summary>
      Public Class GET_PARENT_OFFSET_ALLOCATION_LINES

        Public Const ROUTINE_NAME As String = "[cr].[getParentOffsetAllocationLines]"

        Public Class PARAMETERS

          Public Const SUPPLIER_ID As String = "@SupplierId"
          Public Const SHOW_UN_ALLOCATED As String = "@ShowUnAllocated"
          Public Const SHOW_ALLOCATED As String = "@ShowAllocated"
          Public Const ALLOCATED_START_DATE As String = "@AllocatedStartDate"
          Public Const ALLOCATED_END_DATE As String = "@AllocatedEndDate"

        End Class

      End Class

      Public Class GET_PURCHASE_CREDIT

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseCredit]"

        Public Class PARAMETERS

          Public Const PURCHASE_CREDIT_ID As String = "@PurchaseCreditId"

        End Class

      End Class

      Public Class GET_PURCHASE_DELIVERY

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseDelivery]"

        Public Class PARAMETERS

          Public Const PURCHASE_DELIVERY_ID As String = "@PurchaseDeliveryId"

        End Class

      End Class

      Public Class GET_PURCHASE_INVOICE

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseInvoice]"

        Public Class PARAMETERS

          Public Const PURCHASE_INVOICE_ID As String = "@PurchaseInvoiceId"

        End Class

      End Class

      Public Class GET_PURCHASE_OFFSET

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseOffset]"

        Public Class PARAMETERS

          Public Const PURCHASE_INVOICE_ID As String = "@PurchaseInvoiceId"

        End Class

      End Class

      Public Class GET_PURCHASE_ORDER

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseOrder]"

        Public Class PARAMETERS

          Public Const PURCHASE_ORDER_ID As String = "@PurchaseOrderId"

        End Class

      End Class

      Public Class GET_PURCHASE_REQUISITION

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseRequisition]"

        Public Class PARAMETERS

          Public Const PURCHASE_REQUISITION_ID As String = "@PurchaseRequisitionId"

        End Class

      End Class

      ''' <summary>
      ''' GET_PURCHASE_REQUISITION_FOR_APPROVAL reads one requisition by its id. The plural
      ''' GET_PURCHASE_REQUISITIONS_FOR_APPROVAL takes a user, a system date and a purchase-order
      ''' creation flag instead.
      ''' </summary>
      Public Class GET_PURCHASE_REQUISITION_FOR_APPROVAL

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseRequisitionForApproval]"

        Public Class PARAMETERS

          Public Const PURCHASE_REQUISITION_ID As String = "@PurchaseRequisitionId"

        End Class

      End Class

      Public Class GET_PURCHASE_REQUISITIONS_FOR_APPROVAL

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseRequisitionsForApproval]"

        Public Class PARAMETERS

          Public Const USER_ID As String = "@UserId"
          Public Const SYSTEM_DATE As String = "@SystemDate"
          Public Const CAN_CREATE_PURCHASE_ORDERS As String = "@CanCreatePurchaseOrders"

        End Class

      End Class

      ''' <summary>
      ''' Combines a user id with a requisition id, so it takes both the key used by the plural
      ''' routine above and the key used by the single one.
      ''' </summary>
      Public Class GET_PURCHASE_REQUISITIONS_AWAITING_APPROVAL

        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseRequisitionsAwaitingApproval]"

        Public Class PARAMETERS

          Public Const USER_ID As String = "@UserId"
          Public Const PURCHASE_REQUISITION_ID As String = "@PurchaseRequisitionId"

        End Class

      End Class

      Partial Public Class GET_PURCHASE_RETURN

        ''' <summary>
        ''' GET_PURCHASE_RETURN is declared Partial, so other Partial declarations can merge further
        ''' members into this class at compile time. Here it contributes only the routine name.
        ''' </summary>
        Public Const ROUTINE_NAME As String = "[cr].[getPurchaseReturn]"

      End Class

    End Class

  End Class

End Namespace
