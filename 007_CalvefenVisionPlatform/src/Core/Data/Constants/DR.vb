Namespace Core.Data.Constants

    Partial Public Class DR

        ''' <summary>
        ''' Each routine is a nested class with ROUTINE_NAME and, where it takes arguments, a
        ''' PARAMETERS class of argument names. These are Public Const strings, and Visual Basic
        ''' copies a constant's value into each calling assembly when that assembly is compiled. A
        ''' changed value therefore reaches callers in other assemblies only after they are rebuilt.
        ''' </summary>
        Public Class FUNCTIONS

            ''' <summary>
            ''' The nesting gives each routine a path such as
            ''' DR.FUNCTIONS.EXPORT_SPECIAL_PRICE.ROUTINE_NAME. These classes hold only constants
            ''' and no instance state, so callers read the values through the class names and never
            ''' construct an object.
            ''' </summary>
            Public Class EXPORT_SPECIAL_PRICE

                ''' <summary>
                ''' The name includes the dr schema and T-SQL square brackets, so it can be used as
                ''' the command name as it stands. Code that compares it with, or builds it from, a
                ''' bare routine name has to allow for the brackets and the schema prefix.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[dr].[ExportSpecialPrice]"

                ''' <summary>
                ''' Each routine has its own PARAMETERS class, so a name such as CUSTOMER_ID can be
                ''' declared under many routines without clashing. A caller should take the name
                ''' from the routine it is actually calling, because the same constant name can hold
                ''' a different value under another routine.
                ''' </summary>
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Parameter names keep the leading @ that SQL Server parameter names use, so
                    ''' they can be assigned to a parameter's name without adding a prefix.
                    ''' </summary>
                    Public Const SPECIAL_PRICE_ID As String = "@SpecialPriceId"
                End Class

            End Class

            ''' <summary>
            ''' GET_CUSTOMER_DOCUMENT_OPTION_LIST takes a single customer argument. That argument's
            ''' value is spelled differently in case from the customer parameters in the other
            ''' lists.
            ''' </summary>
            Public Class GET_CUSTOMER_DOCUMENT_OPTION_LIST

                Public Const ROUTINE_NAME As String = "[dr].[getCustomerDocumentOptionList]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' This value ends in an upper-case D, while every other CUSTOMER_ID here ends
                    ''' in Id. An ordinal string comparison, or a dictionary keyed by parameter name
                    ''' with the default comparer, treats the two as different keys. Code that
                    ''' matches parameter names across these lists has to compare them without
                    ''' regard to case.
                    ''' </summary>
                    Public Const CUSTOMER_ID As String = "@CustomerID"
                End Class

            End Class

            Public Class GET_LAST_RECEIPT

                ''' <summary>
                ''' This name starts with an upper-case G, while most get routines here start in
                ''' lower case. Whether SQL Server resolves an identifier regardless of case depends
                ''' on the database collation. .NET string comparisons are case-sensitive unless a
                ''' comparer says otherwise.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[dr].[GetLastReceipt]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' GET_LAST_RECEIPT takes a customer and a date. When a command passes
                    ''' parameters by name, as stored procedure calls in ADO.NET do, the order of
                    ''' these two constants has no effect on binding.
                    ''' </summary>
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                End Class

            End Class

            ''' <summary>
            ''' GET_PERIODIC_BILL_PROCESS_COUNT pairs a periodic bill id with a processing date. Its
            ''' date parameter has the same value as the processing date in OFFSET_AGING_DIFFERENCE
            ''' and TRANSACTION_AGING.
            ''' </summary>
            Public Class GET_PERIODIC_BILL_PROCESS_COUNT

                Public Const ROUTINE_NAME As String = "[dr].[getPeriodicBillProcessCount]"

                Public Class PARAMETERS
                    Public Const PERIODIC_BILL_ID As String = "@PeriodicBillId"
                    Public Const PROCESSING_DATE As String = "@ProcessingDate"
                End Class

            End Class

            Public Class GET_SALES_CREDIT_COST

                Public Const ROUTINE_NAME As String = "[dr].[getSalesCreditCost]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' Each of those seven SOURCE_ORDER_LINE_ID constants is declared separately
                    ''' under its own routine, even though they share one value. Changing one of
                    ''' them leaves the others as they are.
                    ''' </summary>
                    Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"
                End Class

            End Class

            Public Class GET_SALES_DELIVERY_COST

                Public Const ROUTINE_NAME As String = "[dr].[getSalesDeliveryCost]"

                Public Class PARAMETERS
                    Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"
                End Class

            End Class

            Public Class GET_SALES_DELIVERY_RETURN_COST

                Public Const ROUTINE_NAME As String = "[dr].[getSalesDeliveryReturnCost]"

                Public Class PARAMETERS
                    Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"
                End Class

            End Class

            Public Class GET_SALES_INVOICE_COST

                Public Const ROUTINE_NAME As String = "[dr].[getSalesInvoiceCost]"

                Public Class PARAMETERS
                    Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"
                End Class

            End Class

            Public Class GET_SALES_INVOICE_CREDIT_COST

                Public Const ROUTINE_NAME As String = "[dr].[getSalesInvoiceCreditCost]"

                Public Class PARAMETERS
                    Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"
                End Class

            End Class

            Public Class GET_SALES_INVOICE_RETURN_COST

                Public Const ROUTINE_NAME As String = "[dr].[getSalesInvoiceReturnCost]"

                Public Class PARAMETERS
                    Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"
                End Class

            End Class

            Public Class GET_SALES_INVOICE_SOURCE_CREDIT_COST

                Public Const ROUTINE_NAME As String = "[dr].[getSalesInvoiceSourceCreditCost]"

                Public Class PARAMETERS
                    Public Const LINE_ID As String = "@LineId"
                End Class

            End Class

            Public Class GET_SALES_RETURN_COST

                Public Const ROUTINE_NAME As String = "[dr].[getSalesReturnCost]"

                Public Class PARAMETERS
                    Public Const SOURCE_ORDER_LINE_ID As String = "@SourceOrderLineId"
                End Class

            End Class

            ''' <summary>
            ''' OFFSET_AGING_DIFFERENCE takes a transaction and a processing date. Both names have
            ''' the same values as the matching entries in TRANSACTION_AGING.
            ''' </summary>
            Public Class OFFSET_AGING_DIFFERENCE

                Public Const ROUTINE_NAME As String = "[dr].[OffsetAgingDifference]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const PROCESSING_DATE As String = "@ProcessingDate"
                End Class

            End Class

            ''' <summary>
            ''' TRANSACTION_AGING takes four arguments: customer, trading term, processing date and
            ''' transaction. It is the largest list under FUNCTIONS.
            ''' </summary>
            Public Class TRANSACTION_AGING

                Public Const ROUTINE_NAME As String = "[dr].[TransactionAging]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const TRADING_TERM_ID As String = "@TradingTermId"
                    Public Const PROCESSING_DATE As String = "@ProcessingDate"
                    ''' <summary>
                    ''' TRANSACTION_ID comes last in this list but second in
                    ''' OFFSET_AGING_DIFFERENCE. Binding by name makes that order irrelevant,
                    ''' whereas positional binding would need each routine's own order.
                    ''' </summary>
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                End Class

            End Class

        End Class

        Partial Public Class STORED_PROCS

            ''' <summary>
            ''' The STORED_PROCS classes use the same ROUTINE_NAME and PARAMETERS layout as
            ''' FUNCTIONS, and each of their names also carries the bracketed dr schema. Code that
            ''' builds commands can treat both containers the same way and only needs to pick the
            ''' right nested class.
            ''' </summary>
            Public Class IMPORT_CUSTOMER_CONTRACT

                Public Const ROUTINE_NAME As String = "[dr].[importCustomerContract]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' CUSTOMER_CONTRACT_ID and CONTRACT_ID are separate arguments with separate
                    ''' values, as are CUSTOMER_ID and the contract ids. A caller supplies each of
                    ''' them on its own.
                    ''' </summary>
                    Public Const CUSTOMER_CONTRACT_ID As String = "@CustomerContractId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const CONTRACT_ID As String = "@ContractId"
                    ''' <summary>
                    ''' START_DATE and END_DATE here use the same values as the date range in the
                    ''' sales pick history routines. Nothing in this file relates one date to the
                    ''' other.
                    ''' </summary>
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const CODE As String = "@Code"
                End Class

            End Class

            ''' <summary>
            ''' IMPORT_CUSTOMER_DELIVERY_METHOD takes both a customer id and an account number as
            ''' separate arguments, along with the method, a priority and modification details.
            ''' </summary>
            Public Class IMPORT_CUSTOMER_DELIVERY_METHOD

                Public Const ROUTINE_NAME As String = "[dr].[importCustomerDeliveryMethod]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const ACCOUNT_NUMBER As String = "@AccountNumber"
                    Public Const DELIVERY_METHOD_ID As String = "@DeliveryMethodId"
                    Public Const PRIORITY As String = "@Priority"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            ''' <summary>
            ''' Each delete...Material routine takes only the material row id, which is also the
            ''' first parameter of the matching merge...Material routine.
            ''' </summary>
            Public Class DELETE_SALES_PICK_MATERIAL

                ''' <summary>
                ''' Each delete...Material routine in this class follows this shape: one argument
                ''' holding the material row id.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesPickMaterial]"

                Public Class PARAMETERS
                    Public Const SALES_PICK_MATERIAL_ID As String = "@SalesPickMaterialId"
                End Class

            End Class

            ''' <summary>
            ''' The five merge...Material lists, for pick, return, credit, delivery and invoice,
            ''' each hold seventeen names in the same order. They differ only in their first three
            ''' ids, which carry the document's name. Code that maps one material record onto any of
            ''' them needs to swap only those three names.
            ''' </summary>
            Public Class MERGE_SALES_PICK_MATERIAL

                Public Const ROUTINE_NAME As String = "[dr].[mergeSalesPickMaterial]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' This id has the same value as the single argument of
                    ''' DELETE_SALES_PICK_MATERIAL. A row id obtained from a merge call can
                    ''' therefore be bound under the same name when deleting.
                    ''' </summary>
                    Public Const SALES_PICK_MATERIAL_ID As String = "@SalesPickMaterialId"
                    Public Const SALES_PICK_ID As String = "@SalesPickId"
                    Public Const SALES_PICK_LINE_ID As String = "@SalesPickLineId"
                    Public Const LINE_NO As String = "@LineNo"
                    ''' <summary>
                    ''' TREE_LEVEL, COMPONENT_ITEM_TYPE_ID, ASSEMBLY_COMPONENT_ID and
                    ''' ASSEMBLY_PARENT_COMPONENT_ID are independent arguments. Nothing in this file
                    ''' derives one of them from another, so a caller supplies each value itself.
                    ''' </summary>
                    Public Const TREE_LEVEL As String = "@TreeLevel"
                    Public Const COMPONENT_ITEM_TYPE_ID As String = "@ComponentItemTypeId"
                    Public Const ASSEMBLY_COMPONENT_ID As String = "@AssemblyComponentId"
                    Public Const ASSEMBLY_PARENT_COMPONENT_ID As String = "@AssemblyParentComponentId"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                    ''' <summary>
                    ''' UNIT_OF_MEASURE_FACTOR, QUANTITY and BASE_QUANTITY are three separate
                    ''' arguments. No code here computes the base quantity from the other two, so
                    ''' the caller passes all three values and is responsible for keeping them
                    ''' consistent.
                    ''' </summary>
                    Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const QUANTITY As String = "@Quantity"
                    Public Const BASE_QUANTITY As String = "@BaseQuantity"
                    ''' <summary>
                    ''' UNIT_COST and COST are likewise passed separately. No arithmetic between
                    ''' them happens on this side of the call.
                    ''' </summary>
                    Public Const UNIT_COST As String = "@UnitCost"
                    Public Const COST As String = "@Cost"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            ''' <summary>
            ''' The header and lines routines take identical parameter names, so one set of customer
            ''' and date arguments can be bound to both.
            ''' </summary>
            Public Class GET_CUSTOMER_SALES_PICK_HISTORY_HEADER

                Public Const ROUTINE_NAME As String = "[dr].[getCustomerSalesPickHistoryHeader]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            Public Class GET_CUSTOMER_SALES_PICK_HISTORY_LINES

                ''' <summary>
                ''' This routine name differs from the header routine only in its final word. Its
                ''' three parameter values match the header's one for one.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[dr].[getCustomerSalesPickHistoryLines]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            ''' <summary>
            ''' CHECK_CONTACT_EXISTS takes a customer and a transaction type. Its
            ''' TRANSACTION_TYPE_ID value is the same as the one in
            ''' ADD_CUSTOMER_OFFSET_ALLOCATION_LINE.
            ''' </summary>
            Public Class CHECK_CONTACT_EXISTS

                Public Const ROUTINE_NAME As String = "[dr].[checkContactExists]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                End Class

            End Class

            ''' <summary>
            ''' DELETE_SALES_RETURN_MATERIAL and MERGE_SALES_RETURN_MATERIAL form a pair, like the
            ''' pick pair above. The delete routine's only argument equals the merge routine's first
            ''' argument.
            ''' </summary>
            Public Class DELETE_SALES_RETURN_MATERIAL

                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesReturnMaterial]"

                Public Class PARAMETERS
                    Public Const SALES_RETURN_MATERIAL_ID As String = "@SalesReturnMaterialId"
                End Class

            End Class

            ''' <summary>
            ''' The first three names here refer to sales return rows. The remaining fourteen are
            ''' identical to those in MERGE_SALES_PICK_MATERIAL.
            ''' </summary>
            Public Class MERGE_SALES_RETURN_MATERIAL

                Public Const ROUTINE_NAME As String = "[dr].[mergeSalesReturnMaterial]"

                Public Class PARAMETERS
                    Public Const SALES_RETURN_MATERIAL_ID As String = "@SalesReturnMaterialId"
                    Public Const SALES_RETURN_ID As String = "@SalesReturnId"
                    Public Const SALES_RETURN_LINE_ID As String = "@SalesReturnLineId"
                    Public Const LINE_NO As String = "@LineNo"
                    Public Const TREE_LEVEL As String = "@TreeLevel"
                    Public Const COMPONENT_ITEM_TYPE_ID As String = "@ComponentItemTypeId"
                    Public Const ASSEMBLY_COMPONENT_ID As String = "@AssemblyComponentId"
                    Public Const ASSEMBLY_PARENT_COMPONENT_ID As String = "@AssemblyParentComponentId"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                    Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const QUANTITY As String = "@Quantity"
                    Public Const BASE_QUANTITY As String = "@BaseQuantity"
                    Public Const UNIT_COST As String = "@UnitCost"
                    Public Const COST As String = "@Cost"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            ''' <summary>
            ''' DELETE_SALES_CREDIT_MATERIAL takes only the credit material row id, which is the
            ''' same name as the first argument of MERGE_SALES_CREDIT_MATERIAL.
            ''' </summary>
            Public Class DELETE_SALES_CREDIT_MATERIAL

                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesCreditMaterial]"

                Public Class PARAMETERS
                    Public Const SALES_CREDIT_MATERIAL_ID As String = "@SalesCreditMaterialId"
                End Class

            End Class

            ''' <summary>
            ''' Apart from its three credit ids, this list repeats the shared material arguments,
            ''' ending with the application key.
            ''' </summary>
            Public Class MERGE_SALES_CREDIT_MATERIAL

                Public Const ROUTINE_NAME As String = "[dr].[mergeSalesCreditMaterial]"

                Public Class PARAMETERS
                    Public Const SALES_CREDIT_MATERIAL_ID As String = "@SalesCreditMaterialId"
                    Public Const SALES_CREDIT_ID As String = "@SalesCreditId"
                    Public Const SALES_CREDIT_LINE_ID As String = "@SalesCreditLineId"
                    Public Const LINE_NO As String = "@LineNo"
                    Public Const TREE_LEVEL As String = "@TreeLevel"
                    Public Const COMPONENT_ITEM_TYPE_ID As String = "@ComponentItemTypeId"
                    Public Const ASSEMBLY_COMPONENT_ID As String = "@AssemblyComponentId"
                    Public Const ASSEMBLY_PARENT_COMPONENT_ID As String = "@AssemblyParentComponentId"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                    Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const QUANTITY As String = "@Quantity"
                    Public Const BASE_QUANTITY As String = "@BaseQuantity"
                    Public Const UNIT_COST As String = "@UnitCost"
                    Public Const COST As String = "@Cost"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            ''' <summary>
            ''' DELETE_SALES_DELIVERY_MATERIAL's single argument equals the first argument of
            ''' MERGE_SALES_DELIVERY_MATERIAL.
            ''' </summary>
            Public Class DELETE_SALES_DELIVERY_MATERIAL

                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesDeliveryMaterial]"

                Public Class PARAMETERS
                    Public Const SALES_DELIVERY_MATERIAL_ID As String = "@SalesDeliveryMaterialId"
                End Class

            End Class

            ''' <summary>
            ''' The delivery merge list follows the same seventeen-name layout. Only
            ''' SALES_DELIVERY_MATERIAL_ID, SALES_DELIVERY_ID and SALES_DELIVERY_LINE_ID are
            ''' specific to deliveries.
            ''' </summary>
            Public Class MERGE_SALES_DELIVERY_MATERIAL

                Public Const ROUTINE_NAME As String = "[dr].[mergeSalesDeliveryMaterial]"

                Public Class PARAMETERS
                    Public Const SALES_DELIVERY_MATERIAL_ID As String = "@SalesDeliveryMaterialId"
                    Public Const SALES_DELIVERY_ID As String = "@SalesDeliveryId"
                    Public Const SALES_DELIVERY_LINE_ID As String = "@SalesDeliveryLineId"
                    Public Const LINE_NO As String = "@LineNo"
                    Public Const TREE_LEVEL As String = "@TreeLevel"
                    Public Const COMPONENT_ITEM_TYPE_ID As String = "@ComponentItemTypeId"
                    Public Const ASSEMBLY_COMPONENT_ID As String = "@AssemblyComponentId"
                    Public Const ASSEMBLY_PARENT_COMPONENT_ID As String = "@AssemblyParentComponentId"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                    Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const QUANTITY As String = "@Quantity"
                    Public Const BASE_QUANTITY As String = "@BaseQuantity"
                    Public Const UNIT_COST As String = "@UnitCost"
                    Public Const COST As String = "@Cost"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            ''' <summary>
            ''' DELETE_SALES_INVOICE_MATERIAL takes only the invoice material row id, which matches
            ''' the first argument of the invoice merge routine.
            ''' </summary>
            Public Class DELETE_SALES_INVOICE_MATERIAL

                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesInvoiceMaterial]"

                Public Class PARAMETERS
                    Public Const SALES_INVOICE_MATERIAL_ID As String = "@SalesInvoiceMaterialId"
                End Class

            End Class

            ''' <summary>
            ''' The invoice merge list completes the set of five material merges. Its first three
            ''' names are invoice ids, and the rest match the other four lists.
            ''' </summary>
            Public Class MERGE_SALES_INVOICE_MATERIAL

                Public Const ROUTINE_NAME As String = "[dr].[mergeSalesInvoiceMaterial]"

                Public Class PARAMETERS
                    Public Const SALES_INVOICE_MATERIAL_ID As String = "@SalesInvoiceMaterialId"
                    Public Const SALES_INVOICE_ID As String = "@SalesInvoiceId"
                    Public Const SALES_INVOICE_LINE_ID As String = "@SalesInvoiceLineId"
                    Public Const LINE_NO As String = "@LineNo"
                    Public Const TREE_LEVEL As String = "@TreeLevel"
                    Public Const COMPONENT_ITEM_TYPE_ID As String = "@ComponentItemTypeId"
                    Public Const ASSEMBLY_COMPONENT_ID As String = "@AssemblyComponentId"
                    Public Const ASSEMBLY_PARENT_COMPONENT_ID As String = "@AssemblyParentComponentId"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                    Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const QUANTITY As String = "@Quantity"
                    Public Const BASE_QUANTITY As String = "@BaseQuantity"
                    Public Const UNIT_COST As String = "@UnitCost"
                    Public Const COST As String = "@Cost"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            ''' <summary>
            ''' ADD_CUSTOMER_OFFSET_ALLOCATION takes the allocation's identity, customer, reference,
            ''' date, user, posting flag and notes. These are followed by filter-like arguments and
            ''' batch, sequence and modification details.
            ''' </summary>
            Public Class ADD_CUSTOMER_OFFSET_ALLOCATION

                Public Const ROUTINE_NAME As String = "[dr].[addCustomerOffsetAllocation]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_OFFSET_ALLOCATION_ID As String = "@CustomerOffsetAllocationId"
                    ''' <summary>
                    ''' The allocation id and the allocation number are two distinct arguments. A
                    ''' caller passes both and cannot expect one to be filled in from the other by
                    ''' this list.
                    ''' </summary>
                    Public Const CUSTOMER_OFFSET_ALLOCATION_NUMBER As String = "@CustomerOffsetAllocationNumber"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const USER_ID As String = "@UserId"
                    Public Const IS_POSTED As String = "@IsPosted"
                    Public Const NOTES As String = "@Notes"
                    ''' <summary>
                    ''' The show flags and the allocated date range are parameters of this add
                    ''' routine as well as the allocation's own fields.
                    ''' </summary>
                    Public Const SHOW_UN_ALLOCATED As String = "@ShowUnAllocated"
                    Public Const SHOW_ALLOCATED As String = "@ShowAllocated"
                    Public Const ALLOCATED_START_DATE As String = "@AllocatedStartDate"
                    Public Const ALLOCATED_END_DATE As String = "@AllocatedEndDate"
                    ''' <summary>
                    ''' BATCH_NO and SEQUENCE_NO also appear, with the same values, in
                    ''' ADD_CUSTOMER_OFFSET_ALLOCATION_LINE and ADD_RECEIPT. One batch and sequence
                    ''' pair can therefore be bound under identical names to all three routines.
                    ''' </summary>
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    ''' <summary>
                    ''' LAST_MODIFIED_ON is an argument of this routine. The modification time is
                    ''' whatever value the caller binds, and nothing in this file supplies it.
                    ''' </summary>
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            ''' <summary>
            ''' ADD_CUSTOMER_OFFSET_ALLOCATION_LINE has the longest parameter list in this file. It
            ''' covers the line's transaction, its base and foreign amounts, its exchange rate, and
            ''' the offset and source links.
            ''' </summary>
            Public Class ADD_CUSTOMER_OFFSET_ALLOCATION_LINE

                Public Const ROUTINE_NAME As String = "[dr].[addCustomerOffsetAllocationLine]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_OFFSET_ALLOCATION_LINE_ID As String = "@CustomerOffsetAllocationLineId"
                    ''' <summary>
                    ''' This name equals the header routine's own id parameter. The value bound for
                    ''' the header can be bound here unchanged to tie each line to it.
                    ''' </summary>
                    Public Const CUSTOMER_OFFSET_ALLOCATION_ID As String = "@CustomerOffsetAllocationId"
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const LINE_NO As String = "@LineNo"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const EXTERNAL_REFERENCE As String = "@ExternalReference"
                    Public Const DESCRIPTION As String = "@Description"
                    ''' <summary>
                    ''' DEBIT, CREDIT and OUTSTANDING each have a FOREIGN_ counterpart further down.
                    ''' Each of the six is a separate argument, so a caller sets the base and
                    ''' foreign figures independently.
                    ''' </summary>
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    Public Const OUTSTANDING As String = "@Outstanding"
                    Public Const FOREIGN_DEBIT As String = "@ForeignDebit"
                    Public Const FOREIGN_CREDIT As String = "@ForeignCredit"
                    Public Const FOREIGN_OUTSTANDING As String = "@ForeignOutstanding"
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                    ''' <summary>
                    ''' EXCHANGE_RATE_IS_FIXED and EXCHANGE_RATE appear here with the same values as
                    ''' in ADD_RECEIPT_LINE. One pair of values can be bound to either routine.
                    ''' </summary>
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "@ExchangeRate"
                    ''' <summary>
                    ''' UN_REALISED_GAIN and UN_REALISED_LOSS are distinct from
                    ''' OFFSET_UN_REALISED_GAIN and OFFSET_UN_REALISED_LOSS below. A line therefore
                    ''' carries two separate gain and loss pairs.
                    ''' </summary>
                    Public Const UN_REALISED_GAIN As String = "@UnRealisedGain"
                    Public Const UN_REALISED_LOSS As String = "@UnRealisedLoss"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const PARENT_TRANSACTION_ID As String = "@ParentTransactionId"
                    Public Const OFFSET_ID As String = "@OffsetId"
                    Public Const OFFSET_AMOUNT As String = "@OffsetAmount"
                    Public Const OFFSET_BASE_AMOUNT As String = "@OffsetBaseAmount"
                    Public Const OFFSET_UN_REALISED_GAIN As String = "@OffsetUnRealisedGain"
                    Public Const OFFSET_UN_REALISED_LOSS As String = "@OffsetUnRealisedLoss"
                    Public Const OFFSET_DATE As String = "@OffsetDate"
                    ''' <summary>
                    ''' SOURCE_ID, PARENT_SOURCE_ID and PARENT_SOURCE_LINE_NO are independent
                    ''' arguments alongside PARENT_TRANSACTION_ID. This list does not relate one to
                    ''' another.
                    ''' </summary>
                    Public Const SOURCE_ID As String = "@SourceId"
                    Public Const PARENT_SOURCE_ID As String = "@ParentSourceId"
                    Public Const PARENT_SOURCE_LINE_NO As String = "@ParentSourceLineNo"
                    Public Const PARENT_HAS_DISCOUNT As String = "@ParentHasDiscount"
                    Public Const OFFSET_ADJUSTMENT As String = "@OffsetAdjustment"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            ''' <summary>
            ''' ADD_OFFSET identifies the caller by USER_NAME, whereas several other routines here
            ''' take USER_ID.
            ''' </summary>
            Public Class ADD_OFFSET
                Public Const ROUTINE_NAME As String = "[dr].[addOffset]"

                Public Class PARAMETERS
                    Public Const OFFSET_ID As String = "@OffsetId"
                    ''' <summary>
                    ''' The two transaction ids share a single set of amount, base amount, gain,
                    ''' loss and date parameters, and no per-transaction amounts are passed.
                    ''' </summary>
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

            Public Class ADD_RECEIPT

                Public Const ROUTINE_NAME As String = "[dr].[addReceipt]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' RECEIPT_ID here has the same value as RECEIPT_ID in ADD_RECEIPT_LINE. The
                    ''' receipt id bound for the header can be reused for each line.
                    ''' </summary>
                    Public Const RECEIPT_ID As String = "@ReceiptId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const RECEIPT_NUMBER As String = "@ReceiptNumber"
                    ''' <summary>
                    ''' SOURCE_ID and SOURCE_TRANSACTION_TYPE_ID are passed as a pair of separate
                    ''' arguments. The routine receives the type explicitly rather than from this
                    ''' list inferring it.
                    ''' </summary>
                    Public Const SOURCE_ID As String = "@SourceId"
                    Public Const SOURCE_TRANSACTION_TYPE_ID As String = "@SourceTransactionTypeId"
                    ''' <summary>
                    ''' The receipt takes the machine name, the user name and the user id as three
                    ''' separate arguments. A caller binds all three.
                    ''' </summary>
                    Public Const MACHINE_NAME As String = "@MachineName"
                    Public Const USER_NAME As String = "@UserName"
                    Public Const USER_ID As String = "@UserId"
                    ''' <summary>
                    ''' Each amount here comes in two forms, plain and Foreign, and the two are
                    ''' separate parameters. A routine that receives only one of the pair gets no
                    ''' value for the other from this list.
                    ''' </summary>
                    Public Const TOTAL As String = "@Total"
                    Public Const FOREIGN_TOTAL As String = "@ForeignTotal"
                    Public Const ROUNDING As String = "@Rounding"
                    Public Const FOREIGN_ROUNDING As String = "@ForeignRounding"
                    Public Const CHANGE As String = "@Change"
                    Public Const FOREIGN_CHANGE As String = "@ForeignChange"
                    Public Const SURCHARGE As String = "@Surcharge"
                    Public Const SURCHARGE_TAX As String = "@SurchargeTax"
                    Public Const FOREIGN_SURCHARGE As String = "@ForeignSurcharge"
                    Public Const FOREIGN_SURCHARGE_TAX As String = "@ForeignSurchargeTax"
                    Public Const REFRENCE As String = "@Reference"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            ''' <summary>
            ''' ADD_RECEIPT_LINE describes one payment within a receipt: its type, base and foreign
            ''' amounts, account, currency and rate, surcharges, and cheque, bank and authorization
            ''' details.
            ''' </summary>
            Public Class ADD_RECEIPT_LINE

                Public Const ROUTINE_NAME As String = "[dr].[addReceiptLine]"

                Public Class PARAMETERS
                    Public Const RECEIPT_LINE_ID As String = "@ReceiptLineId"
                    Public Const RECEIPT_ID As String = "@ReceiptId"
                    Public Const PAY_PROCESS_DEFAULT_ID As String = "@PayProcessDefaultId"
                    Public Const PAYMENT_TYPE_ID As String = "@PaymentTypeId"
                    ''' <summary>
                    ''' AMOUNT and FOREIGN_AMOUNT are separate arguments. A caller passes both,
                    ''' because nothing in this file converts one into the other using
                    ''' EXCHANGE_RATE.
                    ''' </summary>
                    Public Const AMOUNT As String = "@Amount"
                    Public Const FOREIGN_AMOUNT As String = "@ForeignAmount"
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                    ''' <summary>
                    ''' The fixed flag and the rate are separate parameters, so a caller sets both
                    ''' rather than implying one from the other.
                    ''' </summary>
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "@ExchangeRate"
                    Public Const SURCHARGE As String = "@Surcharge"
                    Public Const SURCHARGE_TAX As String = "@SurchargeTax"
                    Public Const FOREIGN_SURCHARGE As String = "@ForeignSurcharge"
                    Public Const FOREIGN_SURCHARGE_TAX As String = "@ForeignSurchargeTax"
                    ''' <summary>
                    ''' CHEQUE_NUMBER, PAYEE, BANK_ACCOUNT_NUMBER, BANK_BRANCH_NUMBER and
                    ''' AUTHORIZATION_NUMBER are each declared as an argument of the line routine. A
                    ''' caller binds whichever values it holds under these names.
                    ''' </summary>
                    Public Const CHEQUE_NUMBER As String = "@ChequeNumber"
                    Public Const PAYEE As String = "@Payee"
                    Public Const BANK_ACCOUNT_NUMBER As String = "@BankAccountNumber"
                    Public Const BANK_BRANCH_NUMBER As String = "@BankBranchNumber"
                    Public Const AUTHORIZATION_NUMBER As String = "@AuthorizationNumber"
                    ''' <summary>
                    ''' PLUGIN_PROCESSED is a separate argument. Its value comes from the caller,
                    ''' not from anything in this file.
                    ''' </summary>
                    Public Const PLUGIN_PROCESSED As String = "@PluginProcessed"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            ''' <summary>
            ''' ADD_SALES_ORDER_LINE_BATCH_RELEASE records one sales order line for a user with a
            ''' selection flag and a quantity to pick.
            ''' </summary>
            Public Class ADD_SALES_ORDER_LINE_BATCH_RELEASE

                Public Const ROUTINE_NAME As String = "[dr].[addSalesOrderLineBatchRelease]"

                Public Class PARAMETERS
                    Public Const SALES_ORDER_LINE_ID As String = "@SalesOrderLineId"
                    Public Const USER_ID As String = "@UserId"
                    Public Const SELECTED As String = "@Selected"
                    Public Const QUANTITY_TO_PICK As String = "@QuantityToPick"
                End Class

            End Class

            ''' <summary>
            ''' DELETE_SALES_ORDER_LINE_BATCH_RELEASE takes only a user id, which has the same value
            ''' as USER_ID in the add routine. No sales order line id is passed to it.
            ''' </summary>
            Public Class DELETE_SALES_ORDER_LINE_BATCH_RELEASE

                Public Const ROUTINE_NAME As String = "[dr].[deleteSalesOrderLineBatchRelease]"

                Public Class PARAMETERS
                    Public Const USER_ID As String = "@UserId"
                End Class

            End Class

            ''' <summary>
            ''' ADD_STATEMENT_ARCHIVE takes a customer, a statement date, the file content and
            ''' delivery details for one archived statement.
            ''' </summary>
            Public Class ADD_STATEMENT_ARCHIVE

                Public Const ROUTINE_NAME As String = "[dr].[addStatementArchive]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const STATEMENT_DATE As String = "@StatementDate"
                    ''' <summary>
                    ''' FILE_DATA carries the statement content as an argument. The type and size of
                    ''' the value are set by whoever creates the parameter, not by this constant.
                    ''' </summary>
                    Public Const FILE_DATA As String = "@FileData"
                    ''' <summary>
                    ''' PRINTED and EMAILED are separate arguments, each set by the caller, and
                    ''' EMAIL_ADDRESS is a third independent argument.
                    ''' </summary>
                    Public Const PRINTED As String = "@Printed"
                    Public Const EMAILED As String = "@Emailed"
                    Public Const EMAIL_ADDRESS As String = "@EmailAddress"
                End Class

            End Class

            ''' <summary>
            ''' The parameters are classification ids only, and no customer id is passed.
            ''' </summary>
            Public Class CUSTOMER_MASS_UPDATE_WIZARD

                ''' <summary>
                ''' This name begins with an upper-case C, like a few other routine names here.
                ''' Lookups that compare routine names as strings must match that case exactly
                ''' unless they ignore case.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[dr].[CustomerMassUpdateWizard]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' The ten ids, from group through sales representative, are independent
                    ''' arguments. Each is bound on its own, and their order here has no effect when
                    ''' binding by name.
                    ''' </summary>
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const PRICE_SCALE_ID As String = "@PriceScaleId"
                    Public Const ACCOUNTING_METHOD_ID As String = "@AccountingMethodId"
                    Public Const TRADING_TERM_ID As String = "@TradingTermId"
                    Public Const TAX_STATUS_ID As String = "@TaxStatusId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                End Class

            End Class

            ''' <summary>
            ''' DELETE_CONTACT_DOCUMENT_OPTION and the customer delete routines after it each take
            ''' exactly one id argument, which is named after the row they delete.
            ''' </summary>
            Public Class DELETE_CONTACT_DOCUMENT_OPTION

                Public Const ROUTINE_NAME As String = "[dr].[deleteContactDocumentOption]"

                Public Class PARAMETERS
                    Public Const CONTACT_DOCUMENT_OPTION_ID As String = "@ContactDocumentOptionId"
                End Class

            End Class

            Public Class DELETE_CUSTOMER

                Public Const ROUTINE_NAME As String = "[dr].[deleteCustomer]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                End Class

            End Class

            Public Class DELETE_CUSTOMER_DELIVERY_METHOD

                Public Const ROUTINE_NAME As String = "[dr].[deleteCustomerDeliveryMethod]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_DELIVERY_METHOD_ID As String = "@CustomerDeliveryMethodId"
                End Class

            End Class

            Public Class DELETE_CUSTOMER_GROUP

                Public Const ROUTINE_NAME As String = "[dr].[deleteCustomerGroup]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_GROUP_ID As String = "@CustomerGroupId"
                End Class

            End Class

            ''' <summary>
            ''' DELETE_CUSTOMER_JOURNAL and DELETE_CUSTOMER_JOURNAL_LINE are separate routines with
            ''' separate ids. Each is called with its own argument name.
            ''' </summary>
            Public Class DELETE_CUSTOMER_JOURNAL

                Public Const ROUTINE_NAME As String = "[dr].[deleteCustomerJournal]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_JOURNAL_ID As String = "@CustomerJournalId"
                End Class

            End Class

            Public Class DELETE_CUSTOMER_JOURNAL_LINE

                Public Const ROUTINE_NAME As String = "[dr].[deleteCustomerJournalLine]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' The journal line id is a separate name from the journal id above. A caller
                    ''' deleting a line passes the line's own id, not the journal's.
                    ''' </summary>
                    Public Const CUSTOMER_JOURNAL_LINE_ID As String = "@CustomerJournalLineId"
                End Class

            End Class

            Partial Public Class DELETE_DELIVERY_ADDRESS

                ''' <summary>
                ''' The name follows the same bracketed dr schema form as the other routines in
                ''' STORED_PROCS.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[dr].[deleteDeliveryAddress]"

            End Class

        End Class

    End Class

End Namespace
