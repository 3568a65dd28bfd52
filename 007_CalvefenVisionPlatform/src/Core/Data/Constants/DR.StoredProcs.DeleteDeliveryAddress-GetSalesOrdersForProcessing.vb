' Holds, as string constants, the names of stored procedures in the dr schema and the names of the
' parameters each one takes, with one nested class per procedure under DR.STORED_PROCS. Each
' procedure class pairs a ROUTINE_NAME, holding the bracketed schema-qualified name, with a nested
' PARAMETERS class whose constants hold the @-prefixed parameter names. A caller reads both from
' one path, for example DR.STORED_PROCS.GET_SALES_ORDER.ROUTINE_NAME gives "[dr].[getSalesOrder]"
' and DR.STORED_PROCS.GET_SALES_ORDER.PARAMETERS.SALES_ORDER_ID gives "@SalesOrderId". Nothing
' here holds state or needs calls in any order. DR, STORED_PROCS and two of the procedure classes
' are Partial, so same-named declarations elsewhere in the namespace merge into them.
Namespace Core.Data.Constants

    Partial Public Class DR

#Region " Stored Procs "

        Partial Public Class STORED_PROCS

            Partial Public Class DELETE_DELIVERY_ADDRESS

                ''' <summary>
                ''' Every procedure class nests its own class named PARAMETERS. These names do not
                ''' clash, because each is reached through a different parent, as in
                ''' DELETE_DELIVERY_ADDRESS.PARAMETERS versus DELETE_INDUSTRY.PARAMETERS.
                ''' DELETE_DELIVERY_ADDRESS is Partial, so these constants join any other members
                ''' declared for it in other parts of the namespace.
                ''' </summary>
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Each value is the full T-SQL parameter name, leading @ included, so it can
                    ''' be used as the parameter name without any prefix being added.
                    ''' </summary>
                    Public Const ADDRESS_ID As String = "@AddressId"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            Public Class DELETE_INDUSTRY
                ''' <summary>
                ''' ROUTINE_NAME is a VB Const, so its value is compiled into every place that reads
                ''' it. A changed value reaches other compiled assemblies only once they are
                ''' rebuilt.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[dr].[deleteIndustry]"
                Public Class PARAMETERS
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                End Class
            End Class

            Public Class DELETE_PAY_PROCESS_DEFAULT
                ''' <summary>
                ''' The square brackets are T-SQL quoted identifiers, and the string carries schema
                ''' and object together. In "[dr].[deletePayProcessDefault]", the schema is dr and
                ''' the object is deletePayProcessDefault.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[dr].[deletePayProcessDefault]"
                Public Class PARAMETERS
                    Public Const PAY_PROCESS_DEFAULT_ID As String = "@PayProcessDefaultId"
                End Class
            End Class

            ''' <summary>
            ''' Header and line deletes come in pairs, such as DELETE_PERIODIC_BILL and
            ''' DELETE_PERIODIC_BILL_LINE. Each member of a pair has its own routine name and its
            ''' own id parameter, so the two cannot be swapped.
            ''' </summary>
            Public Class DELETE_PERIODIC_BILL
                Public Const ROUTINE_NAME As String = "[dr].[deletePeriodicBill]"
                Public Class PARAMETERS
                    Public Const PERIODIC_BILL_ID As String = "@PeriodicBillId"
                End Class
            End Class

            Public Class DELETE_PERIODIC_BILL_LINE
                Public Const ROUTINE_NAME As String = "[dr].[deletePeriodicBillLine]"
                Public Class PARAMETERS
                    Public Const PERIODIC_BILL_LINE_ID As String = "@PeriodicBillLineId"
                End Class
            End Class

            ''' <summary>
            ''' The sales document deletes (credit, delivery, invoice, order, pick, quote, return,
            ''' template) each name a header routine and a line routine. Each routine's id parameter
            ''' matches its own document type.
            ''' </summary>
            Public Class DELETE_SALES_CREDIT
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesCredit]"
                Public Class PARAMETERS
                    Public Const SALES_CREDIT_ID As String = "@SalesCreditId"
                End Class
            End Class

            Public Class DELETE_SALES_CREDIT_LINE
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesCreditLine]"
                Public Class PARAMETERS
                    Public Const SALES_CREDIT_LINE_ID As String = "@SalesCreditLineId"
                End Class
            End Class

            Public Class DELETE_SALES_DELIVERY
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesDelivery]"
                Public Class PARAMETERS
                    Public Const SALES_DELIVERY_ID As String = "@SalesDeliveryId"
                End Class
            End Class

            Public Class DELETE_SALES_DELIVERY_LINE
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesDeliveryLine]"
                Public Class PARAMETERS
                    Public Const SALES_DELIVERY_LINE_ID As String = "@SalesDeliveryLineId"
                End Class
            End Class

            Public Class DELETE_SALES_INVOICE
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesInvoice]"
                Public Class PARAMETERS
                    Public Const SALES_INVOICE_ID As String = "@SalesInvoiceId"
                End Class
            End Class

            Public Class DELETE_SALES_INVOICE_LINE
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesInvoiceLine]"
                Public Class PARAMETERS
                    Public Const SALES_INVOICE_LINE_ID As String = "@SalesInvoiceLineId"
                End Class
            End Class

            Public Class DELETE_SALES_ORDER
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesOrder]"
                Public Class PARAMETERS
                    Public Const SALES_ORDER_ID As String = "@SalesOrderId"
                End Class
            End Class

            Public Class DELETE_SALES_ORDER_LINE
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesOrderLine]"
                Public Class PARAMETERS
                    Public Const SALES_ORDER_LINE_ID As String = "@SalesOrderLineId"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            Public Class DELETE_SALES_PICK
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesPick]"
                Public Class PARAMETERS
                    Public Const SALES_PICK_ID As String = "@SalesPickId"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            Public Class DELETE_SALES_PICK_LINE
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesPickLine]"
                Public Class PARAMETERS
                    Public Const SALES_PICK_LINE_ID As String = "@SalesPickLineId"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            Public Class DELETE_SALES_QUOTE
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesQuote]"
                Public Class PARAMETERS
                    Public Const SALES_QUOTE_ID As String = "@SalesQuoteId"
                End Class
            End Class

            Public Class DELETE_SALES_QUOTE_LINE
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesQuoteLine]"
                Public Class PARAMETERS
                    Public Const SALES_QUOTE_LINE_ID As String = "@SalesQuoteLineId"
                End Class
            End Class

            Public Class DELETE_SALES_REPRESENTATIVE
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesRepresentative]"
                Public Class PARAMETERS
                    Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                End Class
            End Class

            Public Class DELETE_SALES_REPRESENTATIVE_COMMISSION
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesRepresentativeCommission]"
                Public Class PARAMETERS
                    Public Const SALES_REPRESENTATIVE_COMMISSION_ID As String = "@SalesRepresentativeCommissionId"
                End Class
            End Class

            Public Class DELETE_SALES_RETURN
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesReturn]"
                Public Class PARAMETERS
                    Public Const SALES_RETURN_ID As String = "@SalesReturnId"
                End Class
            End Class

            Public Class DELETE_SALES_RETURN_LINE
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesReturnLine]"
                Public Class PARAMETERS
                    Public Const SALES_RETURN_LINE_ID As String = "@SalesReturnLineId"
                End Class
            End Class

            Public Class DELETE_SALES_TEMPLATE
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesTemplate]"
                Public Class PARAMETERS
                    Public Const SALES_TEMPLATE_ID As String = "@SalesTemplateId"
                End Class
            End Class

            Public Class DELETE_SALES_TEMPLATE_LINE
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesTemplateLine]"
                Public Class PARAMETERS
                    Public Const SALES_TEMPLATE_LINE_ID As String = "@SalesTemplateLineId"
                End Class
            End Class

            Public Class DELETE_SPECIAL_PRICE
                Public Const ROUTINE_NAME As String = "[dr].[deleteSpecialPrice]"
                Public Class PARAMETERS
                    Public Const SPECIAL_PRICE_ID As String = "@SpecialPriceId"
                End Class
            End Class

            Public Class DELETE_SPECIAL_PRICE_DETAIL
                Public Const ROUTINE_NAME As String = "[dr].[deleteSpecialPriceDetail]"
                Public Class PARAMETERS
                    Public Const SPECIAL_PRICE_DETAIL_ID As String = "@SpecialPriceDetailId"
                End Class
            End Class

            Public Class DELETE_TERRITORY
                Public Const ROUTINE_NAME As String = "[dr].[deleteTerritory]"
                Public Class PARAMETERS
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                End Class
            End Class

            Public Class DELETE_TRANSACTION_DOCUMENT_OPTION
                Public Const ROUTINE_NAME As String = "[dr].[deleteTransactionDocumentOption]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_DOCUMENT_OPTION_ID As String = "@CustomerDocumentOptionId"
                End Class
            End Class

            Public Class GET_CHILD_OFFSET_ALLOCATION_LINES

                Public Const ROUTINE_NAME As String = "[dr].[getChildOffsetAllocationLines]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                End Class

            End Class

            Public Class GET_CUSTOMER_CHANGE_LOG
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerChangeLog]"
                Public Class PARAMETERS
                    Public Const PK_VALUE As String = "@PKValue"
                End Class
            End Class

            Public Class GET_CUSTOMER_ENQUIRY
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerEnquiry]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                End Class
            End Class

            Public Class GET_CUSTOMER_FINANCIAL
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerFinancial]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const PROCESSING_DATE As String = "@ProcessingDate"
                End Class
            End Class

            ''' <summary>
            ''' This is the only get routine here whose parameters include an address type. Its
            ''' other parameter is a last-retrieval date, and it declares no customer id.
            ''' </summary>
            Public Class GET_CUSTOMER_INFO
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerInfo]"
                Public Class PARAMETERS
                    Public Const ADDRESS_TYPE_ID As String = "@AddressTypeId"
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                End Class
            End Class

            Public Class GET_CUSTOMER_DELIVERY_METHOD_ENQUIRY
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerDeliveryMethodEnquiry]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                End Class
            End Class

            Public Class GET_CUSTOMER_QUOTE_HISTORY_HEADER
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerQuoteHistoryHeader]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    ''' <summary>
                    ''' START_DATE and END_DATE come as a pair here and in each history class. The
                    ''' later classes that declare only END_DATE, or an
                    ''' ALLOCATED_START_DATE/ALLOCATED_END_DATE pair, use different constant names.
                    ''' </summary>
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' Header and line routines for the same history share an identical parameter set. For
            ''' example, GET_CUSTOMER_QUOTE_HISTORY_HEADER and GET_CUSTOMER_QUOTE_HISTORY_LINES both
            ''' take customer, start date and end date.
            ''' </summary>
            Public Class GET_CUSTOMER_QUOTE_HISTORY_LINES
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerQuoteHistoryLines]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Public Class GET_CUSTOMER_ORDER_HISTORY_HEADER
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerOrderHistoryHeader]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Public Class GET_CUSTOMER_ORDER_HISTORY_LINES
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerOrderHistoryLines]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Public Class GET_CUSTOMER_DELIVERY_HISTORY_HEADER
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerDeliveryHistoryHeader]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Public Class GET_CUSTOMER_DELIVERY_HISTORY_LINES
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerDeliveryHistoryLines]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Public Class GET_CUSTOMER_RETURN_HISTORY_HEADER
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerReturnHistoryHeader]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Public Class GET_CUSTOMER_INVOICE_HISTORY_HEADER
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerInvoiceHistoryHeader]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Public Class GET_CUSTOMER_INVOICE_HISTORY_LINES
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerInvoiceHistoryLines]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Public Class GET_CUSTOMER_PERIODIC_BILL_HEADER
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerPeriodicBillHeader]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                End Class
            End Class

            Public Class GET_CUSTOMER_PERIODIC_BILL_LINES
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerPeriodicBillLines]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                End Class
            End Class

            ''' <summary>
            ''' GET_CUSTOMER_JOURNAL is keyed by a journal id, while GET_CUSTOMER_JOURNAL_LINES,
            ''' just below, is keyed by customer and date range. The two are looked up by different
            ''' keys.
            ''' </summary>
            Public Class GET_CUSTOMER_JOURNAL
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerJournal]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_JOURNAL_ID As String = "@CustomerJournalId"
                End Class
            End Class

            Public Class GET_CUSTOMER_JOURNAL_LINES
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerJournalLines]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' Both a customer id and a journal line id are declared here, so this lookup names two
            ''' keys, not one.
            ''' </summary>
            Public Class GET_CUSTOMER_JOURNAL_LINE_OFFSETS
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerJournalLineOffsets]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const CUSTOMER_JOURNAL_LINE_ID As String = "@CustomerJournalLineId"
                End Class
            End Class

            Public Class GET_CUSTOMER_OFFSET_ALLOCATION
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerOffsetAllocation]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_OFFSET_ALLOCATION_ID As String = "@CustomerOffsetAllocationId"
                End Class
            End Class

            Public Class GET_CUSTOMER_PRICE_ENQUIRY
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerPriceEnquiry]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const PROCESSING_DATE As String = "@ProcessingDate"
                    Public Const USE_STRUCTURED_STOCK As String = "@UseStructuredStock"
                End Class
            End Class

            Public Class GET_CUSTOMER_PRODUCT_ENQUIRY
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerProductEnquiry]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                End Class
            End Class

            Public Class GET_CUSTOMER_SALES_CHART
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerSalesChart]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SYSTEM_DATE As String = "@SystemDate"
                End Class
            End Class

            Public Class GET_CUSTOMER_STATEMENT_ARCHIVE
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerStatementArchive]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Public Class GET_CUSTOMERS_FOR_STATEMENT_RUN
                Public Const ROUTINE_NAME As String = "[dr].[getCustomersForStatementRun]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const TRADING_TERMS_ID As String = "@TradingTermsId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const AGE_BALANCE As String = "@AgeBalance"
                    Public Const IGNORE_NEGATIVE_BALANCES As String = "@IgnoreNegativeBalances"
                End Class
            End Class

            Public Class GET_CUSTOMER_SAVED_TRANSACTION_HEADER
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerSavedTransactionHeader]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Public Class GET_CUSTOMER_SAVED_TRANSACTION_LINES
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerSavedTransactionLines]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' This shares the filter set of GET_CUSTOMERS_FOR_STATEMENT_RUN, so a new filter added
            ''' to one class must also be added to the other if both are to accept it.
            ''' </summary>
            Public Class GET_FINANCE_CHARGE_WIZARD
                Public Const ROUTINE_NAME As String = "[dr].[getFinanceChargeWizard]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const TRADING_TERMS_ID As String = "@TradingTermsId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const AGE_BALANCE As String = "@AgeBalance"
                    Public Const FINANCE_CHARGE_METHOD As String = "@FinanceChargeMethod"
                End Class
            End Class

            ''' <summary>
            ''' Offset headers are looked up by customer and date range, while GET_OFFSET_LINES
            ''' below is keyed by a single transaction id.
            ''' </summary>
            Public Class GET_OFFSET_HEADERS
                Public Const ROUTINE_NAME As String = "[dr].[getOffsetHeaders]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            Public Class GET_OFFSET_LINES
                Public Const ROUTINE_NAME As String = "[dr].[getOffsetLines]"
                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                End Class
            End Class

            Public Class GET_ORDERS_TO_CLEANSE
                Public Const ROUTINE_NAME As String = "[dr].[getOrdersToCleanse]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const DATE_TYPE As String = "@DateType"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const ORDER_STATUS As String = "@OrderStatus"
                End Class
            End Class

            Public Class GET_OUTSTANDING_SALES_ORDER_LINES
                Public Const ROUTINE_NAME As String = "[dr].[getOutstandingSalesOrderLines]"
                Public Class PARAMETERS
                    Public Const EXCLUDED_SALES_ORDER_IDS As String = "@ExcludedSalesOrderIds"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const JOB_ID As String = "@JobId"
                    Public Const STRUCTURED_PRODUCT_ID As String = "@StructuredProductId"
                    Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                    Public Const SALES_LINE_TYPE_ID As String = "@SalesLineTypeId"
                End Class
            End Class

            Partial Public Class GET_SALES_ORDER_LINES_FOR_ORDER_RELEASE

                ''' <summary>
                ''' GET_SALES_ORDER_LINES_FOR_ORDER_RELEASE is Partial, so this ROUTINE_NAME
                ''' combines with any other members declared for the class in the namespace.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[dr].[getSalesOrderLinesForOrderRelease]"

            End Class

            Public Class GET_PARENT_OFFSET_ALLOCATION_LINES
                Public Const ROUTINE_NAME As String = "[dr].[getParentOffsetAllocationLines]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SHOW_UN_ALLOCATED As String = "@ShowUnAllocated"
                    Public Const SHOW_ALLOCATED As String = "@ShowAllocated"
                    Public Const ALLOCATED_START_DATE As String = "@AllocatedStartDate"
                    Public Const ALLOCATED_END_DATE As String = "@AllocatedEndDate"
                End Class
            End Class

            Public Class GET_PERIODIC_BILL
                Public Const ROUTINE_NAME As String = "[dr].[getPeriodicBill]"
                Public Class PARAMETERS
                    Public Const PERIODIC_BILL_ID As String = "@PeriodicBillId"
                End Class
            End Class

            ''' <summary>
            ''' GET_PERIODIC_BILL_INFO declares only ROUTINE_NAME and has no PARAMETERS class, so
            ''' code that refers to GET_PERIODIC_BILL_INFO.PARAMETERS will not compile.
            ''' </summary>
            Public Class GET_PERIODIC_BILL_INFO
                Public Const ROUTINE_NAME As String = "[dr].[getPeriodicBillInfo]"
            End Class

            Public Class GET_PERIODIC_BILL_WIZARD
                Public Const ROUTINE_NAME As String = "[dr].[getPeriodicBillWizard]"
                Public Class PARAMETERS
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const SCHEDULE_ID As String = "@ScheduleId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                End Class
            End Class

            Public Class GET_PERIODIC_PROCESSING
                Public Const ROUTINE_NAME As String = "[dr].[getPeriodicProcessing]"
                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SCHEDULES As String = "@Schedules"
                    Public Const PROCESSING_DATE As String = "@ProcessingDate"
                End Class
            End Class

            Public Class GET_SALES_CREDIT
                Public Const ROUTINE_NAME As String = "[dr].[getSalesCredit]"
                Public Class PARAMETERS
                    Public Const SALES_CREDIT_ID As String = "@SalesCreditId"
                End Class
            End Class

            Public Class GET_SALES_DELIVERY
                Public Const ROUTINE_NAME As String = "[dr].[getSalesDelivery]"
                Public Class PARAMETERS
                    Public Const SALES_DELIVERY_ID As String = "@SalesDeliveryId"
                End Class
            End Class

            Public Class GET_SALES_INVOICE
                Public Const ROUTINE_NAME As String = "[dr].[getSalesInvoice]"
                Public Class PARAMETERS
                    Public Const SALES_INVOICE_ID As String = "@SalesInvoiceId"
                End Class
            End Class

            Public Class GET_SALES_OFFSET
                Public Const ROUTINE_NAME As String = "[dr].[getSalesOffset]"
                Public Class PARAMETERS
                    Public Const SALES_INVOICE_ID As String = "@SalesInvoiceId"
                End Class
            End Class

            Public Class GET_SALES_ORDER
                Public Const ROUTINE_NAME As String = "[dr].[getSalesOrder]"
                Public Class PARAMETERS
                    Public Const SALES_ORDER_ID As String = "@SalesOrderId"
                End Class
            End Class

            Public Class GET_SALES_PICK
                Public Const ROUTINE_NAME As String = "[dr].[getSalesPick]"
                Public Class PARAMETERS
                    Public Const SALES_PICK_ID As String = "@SalesPickId"
                End Class
            End Class

            Public Class GET_SALES_QUOTES_FOR_PROCESSING
                Public Const ROUTINE_NAME As String = "[dr].[getSalesQuotesForProcessing]"
                Public Class PARAMETERS
                    Public Const SAVED As String = "@Saved"
                End Class
            End Class

            Public Class GET_SALES_DELIVERIES_FOR_PROCESSING
                Public Const ROUTINE_NAME As String = "[dr].[getSalesDeliveriesForProcessing]"
                Public Class PARAMETERS
                End Class
            End Class

            Public Class GET_SALES_ORDERS_FOR_PROCESSING
                Public Const ROUTINE_NAME As String = "[dr].[getSalesOrdersForProcessing]"
                Public Class PARAMETERS
                    Public Const DELIVERED_NOT_INVOICED As String = "@DeliveredNotInvoiced"
                    Public Const INVOICED_NOT_DELIVERED As String = "@InvoicedNotDelivered"
                    Public Const SAVED As String = "@Saved"
                End Class
            End Class

        End Class

#End Region

    End Class

End Namespace
