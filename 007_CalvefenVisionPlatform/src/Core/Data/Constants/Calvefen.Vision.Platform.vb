Namespace Core.Data.Constants
''' <summary>
''' Contains all the Table Names, Field Names, Stored Procedures 
''' that are used to interact with the Core database. 
''' </summary>
Public Class SV

    ''' <summary>
    ''' Routines grouped here are kept apart from STORED_PROCS but follow the same conventions. Each
    ''' has an [sv]-qualified, bracket-quoted ROUTINE_NAME and a nested PARAMETERS class, and every
    ''' parameter value carries its leading @. The shape of a call is therefore the same whichever
    ''' group a routine sits in.
    ''' </summary>
    Public Class FUNCTIONS

        ''' <summary>
        ''' Each routine gets a class of its own holding ROUTINE_NAME and PARAMETERS. A caller
        ''' writes a full path such as
        ''' SV.FUNCTIONS.SERVICE_REQUEST_SCHEDULER_NEEDS_REFRESH.PARAMETERS.START_DATE, so a
        ''' mistyped path fails at compile time rather than at the database.
        ''' </summary>
        Public Class SERVICE_REQUEST_SCHEDULER_NEEDS_REFRESH
            ''' <summary>
            ''' This routine name starts with a capital letter, while most procedure names below
            ''' start in lower case. When searching database scripts or catalogs for the routine,
            ''' search for this exact value rather than guessing the casing from the constant name.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[sv].[ServiceRequestSchedulerNeedsRefresh]"

            Public Class PARAMETERS
                Public Const LAST_READ_DATE As String = "@LastReadDate"
                ''' <summary>
                ''' START_DATE and END_DATE repeat values that many PARAMETERS classes below also
                ''' declare. Every class holds its own copy, so editing the value here leaves the
                ''' procedure classes untouched, and each copy has to match its own routine.
                ''' </summary>
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

    End Class

    ''' <summary>
    ''' Every ROUTINE_NAME below is qualified with the [sv] schema and bracket-quoted, and every
    ''' parameter value includes its leading @. Callers can use these values as written wherever
    ''' T-SQL expects a routine name or a named parameter. All members are Const, so the compiler
    ''' copies each value into every assembly that uses it. After changing a value, rebuild those
    ''' assemblies too, or they keep sending the old name. A wrong value still compiles and only
    ''' fails when the routine is called.
    ''' </summary>
    Public Class STORED_PROCS

        ''' <summary>
        ''' Takes a transaction line id and a transaction type id rather than any service request,
        ''' item or action key. TABLES lists no stock table to go with it, so this routine's
        ''' parameters are the only names declared for it.
        ''' </summary>
        Public Class UPDATE_STOCK_VALUE
            Public Const ROUTINE_NAME As String = "[sv].[updateStockValue]"

            Public Class PARAMETERS
                Public Const TRANSACTION_LINE_ID As String = "@TransactionLineId"
                Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
                Public Const STOCK_VALUE As String = "@StockValue"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        Public Class DELETE_SERVICE_ACTION_MATERIAL
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceActionMaterial]"

            Public Class PARAMETERS
                Public Const SERVICE_ACTION_MATERIAL_ID As String = "@ServiceActionMaterialId"
            End Class
        End Class

        ''' <summary>
        ''' Material rows point at both a service action and one of its lines. TABLES has no
        ''' ServiceActionMaterial class, so this routine's parameters are the only names for such
        ''' rows declared in SV.
        ''' </summary>
        Public Class MERGE_SERVICE_ACTION_MATERIAL
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceActionMaterial]"

            Public Class PARAMETERS
                Public Const SERVICE_ACTION_MATERIAL_ID As String = "@ServiceActionMaterialId"
                Public Const SERVICE_ACTION_ID As String = "@ServiceActionId"
                Public Const SERVICE_ACTION_LINE_ID As String = "@ServiceActionLineId"
                Public Const LINE_NO As String = "@LineNo"
                Public Const TREE_LEVEL As String = "@TreeLevel"
                Public Const COMPONENT_ITEM_TYPE_ID As String = "@ComponentItemTypeId"
                Public Const ASSEMBLY_COMPONENT_ID As String = "@AssemblyComponentId"
                Public Const ASSEMBLY_PARENT_COMPONENT_ID As String = "@AssemblyParentComponentId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                ''' <summary>
                ''' UNIT_OF_MEASURE_FACTOR is sent together with UNIT_OF_MEASURE_ID, as in the quote
                ''' line and action line routines. The action template line routine takes the unit
                ''' of measure id without any factor.
                ''' </summary>
                Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const QUANTITY As String = "@Quantity"
                ''' <summary>
                ''' BASE_QUANTITY is the only base-quantity parameter in STORED_PROCS. It is passed
                ''' beside QUANTITY and UNIT_OF_MEASURE_FACTOR, so the caller sends both quantities
                ''' rather than one.
                ''' </summary>
                Public Const BASE_QUANTITY As String = "@BaseQuantity"
                Public Const UNIT_COST As String = "@UnitCost"
                ''' <summary>
                ''' Only costs are passed, per unit and in total. Unlike the quote line and action
                ''' line routines, there is no charge, tax, tax code or currency parameter for
                ''' material.
                ''' </summary>
                Public Const COST As String = "@Cost"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class


        ''' <summary>
        ''' [sv].[deleteServiceQuote].
        ''' </summary>
        Public Class DELETE_SERVICE_QUOTE
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceQuote]"

            Public Class PARAMETERS
                Public Const SERVICE_QUOTE_ID As String = "@ServiceQuoteId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceQuoteLine].
        ''' </summary>
        Public Class DELETE_SERVICE_QUOTE_LINE
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceQuoteLine]"

            Public Class PARAMETERS
                Public Const SERVICE_QUOTE_LINE_ID As String = "@ServiceQuoteLineId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceQuote].
        ''' </summary>
        Public Class GET_SERVICE_QUOTE
            Public Const ROUTINE_NAME As String = "[sv].[getServiceQuote]"

            Public Class PARAMETERS
                Public Const SERVICE_QUOTE_ID As String = "@ServiceQuoteId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceQuote].
        ''' </summary>
        Public Class MERGE_SERVICE_QUOTE
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceQuote]"

            ''' <summary>
            ''' T-SQL binds these by name, so the order of the constants has no effect on a call.
            ''' The order also differs from TABLES.SERVICE_QUOTE, where TransactionDate comes before
            ''' the status column.
            ''' </summary>
            Public Class PARAMETERS
                Public Const SERVICE_QUOTE_ID As String = "@ServiceQuoteId"
                Public Const SERVICE_QUOTE_NUMBER As String = "@ServiceQuoteNumber"
                Public Const SERVICE_QUOTE_STATUS_ID As String = "@ServiceQuoteStatusId"
                ''' <summary>
                ''' A quote links to a service request, a service item and a customer at once.
                ''' MERGE_SERVICE_ACTION, whose header is otherwise similar, links only to the
                ''' service request.
                ''' </summary>
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const CUSTOMER_ID As String = "@CustomerId"
                Public Const TRANSACTION_DATE As String = "@TransactionDate"
                Public Const REFERENCE As String = "@Reference"
                Public Const NOTES As String = "@Notes"
                Public Const USER_ID As String = "@UserId"
                Public Const PROJECT_ID As String = "@ProjectId"
                ''' <summary>
                ''' IS_POSTED, BATCH_NO and SEQUENCE_NO form a group that the action, meter billing,
                ''' meter servicing, meter reading and journal header merges also take under the
                ''' same names.
                ''' </summary>
                Public Const IS_POSTED As String = "@IsPosted"
                Public Const BATCH_NO As String = "@BatchNo"
                Public Const SEQUENCE_NO As String = "@SequenceNo"
                ''' <summary>
                ''' The caller supplies both LAST_MODIFIED_BY and LAST_MODIFIED_ON. There is no
                ''' created-by or created-on parameter for this routine.
                ''' </summary>
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceQuoteLine].
        ''' </summary>
        Public Class MERGE_SERVICE_QUOTE_LINE
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceQuoteLine]"

            Public Class PARAMETERS
                Public Const SERVICE_QUOTE_LINE_ID As String = "@ServiceQuoteLineId"
                Public Const SERVICE_QUOTE_ID As String = "@ServiceQuoteId"
                Public Const SERVICE_LINE_TYPE_ID As String = "@ServiceLineTypeId"
                Public Const ACCOUNT_ID As String = "@AccountId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const ASSEMBLY_ID As String = "@AssemblyId"
                Public Const SUPPLIER_ID As String = "@SupplierId"
                Public Const STAFF_ID As String = "@StaffId"
                Public Const SERVICE_ITEM_METER_ID As String = "@ServiceItemMeterId"
                Public Const LINE_NO As String = "@LineNo"
                Public Const TRANSACTION_NUMBER As String = "@TransactionNumber"
                Public Const REFERENCE As String = "@Reference"
                Public Const DESCRIPTION As String = "@Description"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
                Public Const LABOUR_RATE_ID As String = "@LabourRateId"
                Public Const LABOUR_TYPE_ID As String = "@LabourTypeId"
                Public Const QUANTITY_UNITS As String = "@QuantityUnits"
                Public Const START_DATE_TIME As String = "@StartDateTime"
                Public Const END_DATE_TIME As String = "@EndDateTime"
                Public Const READING As String = "@Reading"
                Public Const READING_DATE As String = "@ReadingDate"
                Public Const QUANTITY As String = "@Quantity"
                ''' <summary>
                ''' Unit and total values are passed side by side for cost (UNIT_COST and COST) and
                ''' for charge (UNIT_CHARGE and CHARGE). The caller sends both members of each pair.
                ''' </summary>
                Public Const UNIT_COST As String = "@UnitCost"
                Public Const UNIT_CHARGE As String = "@UnitCharge"
                Public Const CHARGE As String = "@Charge"
                Public Const COST As String = "@Cost"
                Public Const TAX As String = "@Tax"
                Public Const TAX_CODE_ID As String = "@TaxCodeId"
                Public Const CURRENCY_ID As String = "@CurrencyId"
                ''' <summary>
                ''' Foreign amounts cover unit cost, cost and tax only. There is no foreign charge
                ''' or foreign unit charge parameter, and CURRENCY_ID and EXCHANGE_RATE accompany
                ''' the three foreign values.
                ''' </summary>
                Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
                Public Const FOREIGN_COST As String = "@ForeignCost"
                Public Const FOREIGN_TAX As String = "@ForeignTax"
                Public Const EXCHANGE_RATE As String = "@ExchangeRate"
                ''' <summary>
                ''' EXCHANGE_RATE_IS_FIXED follows EXCHANGE_RATE here but precedes it in
                ''' TABLES.SERVICE_QUOTE_LINE. With named binding the order makes no difference.
                ''' </summary>
                Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                Public Const NOTES As String = "@Notes"
                Public Const PROJECT_ID As String = "@ProjectId"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' Header history and line history for a request are separate routines with identical
        ''' parameter lists. Service items and service models have the same pair of routines further
        ''' down.
        ''' </summary>
        Public Class GET_SERVICE_REQUEST_SERVICE_ACTION_HEADER_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestServiceActionHeaderHistory]"

            Public Class PARAMETERS
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                ''' <summary>
                ''' The request key is followed by a StartDate and EndDate pair. The same
                ''' three-parameter shape recurs in the request delivery, invoice, order, quote and
                ''' requisition line routines.
                ''' </summary>
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        Public Class GET_SERVICE_REQUEST_SERVICE_ACTION_LINE_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestServiceActionLineHistory]"

            Public Class PARAMETERS
                ''' <summary>
                ''' These are the same three names as in the header history routine above. The two
                ''' PARAMETERS classes are separate, so a rename has to be made in both.
                ''' </summary>
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceRequestTemplate].
        ''' </summary>
        Public Class DELETE_SERVICE_REQUEST_TEMPLATE
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceRequestTemplate]"

            Public Class PARAMETERS
                Public Const SERVICE_REQUEST_TEMPLATE_ID As String = "@ServiceRequestTemplateId"
            End Class
        End Class

        ''' <summary>
        ''' Takes one transaction date plus a set of filter ids and two Include… parameters. With
        ''' fifteen names it has the longest parameter list of any get routine here.
        ''' </summary>
        Public Class GET_SERVICE_INVOICE_RUN
            Public Const ROUTINE_NAME As String = "[sv].[getServiceInvoiceRun]"

            Public Class PARAMETERS
                Public Const TRANSACTION_DATE As String = "@TransactionDate"
                Public Const CUSTOMER_ID As String = "@CustomerId"
                Public Const GROUP_ID As String = "@GroupId"
                Public Const SORT_CODE_ID As String = "@SortCodeId"
                Public Const INDUSTRY_ID As String = "@IndustryId"
                Public Const TERRITORY_ID As String = "@TerritoryId"
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const SERVICE_METER_ID As String = "@ServiceMeterId"
                Public Const REQUEST_TYPE_ID As String = "@RequestTypeId"
                Public Const DEPARTMENT_ID As String = "@DepartmentId"
                Public Const AREA_ID As String = "@AreaId"
                Public Const PRIORITY_ID As String = "@PriorityId"
                Public Const STATUS_ID As String = "@StatusId"
                ''' <summary>
                ''' INCLUDE_METERS and INCLUDE_SERVICE_REQUESTS occur only in this routine.
                ''' </summary>
                Public Const INCLUDE_METERS As String = "@IncludeMeters"
                Public Const INCLUDE_SERVICE_REQUESTS As String = "@IncludeServiceRequests"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceRequestTemplate].
        ''' </summary>
        Public Class GET_SERVICE_REQUEST_TEMPLATE
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestTemplate]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Single-key read. The key name matches DELETE_SERVICE_REQUEST_TEMPLATE and
                ''' MERGE_SERVICE_REQUEST_TEMPLATE, each of which declares its own copy.
                ''' </summary>
                Public Const SERVICE_REQUEST_TEMPLATE_ID As String = "@ServiceRequestTemplateId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceRequestTemplateInfo].
        ''' </summary>
        Public Class GET_SERVICE_REQUEST_TEMPLATE_INFO
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestTemplateInfo]"

            Public Class PARAMETERS
                Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceActionTemplateInfo].
        ''' </summary>
        Public Class GET_SERVICE_ACTION_TEMPLATE_INFO
            Public Const ROUTINE_NAME As String = "[sv].[getServiceActionTemplateInfo]"

            Public Class PARAMETERS
                Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
            End Class
        End Class

        Public Class GET_SERVICE_REQUEST_APPOINTMENT_SCHEDULER
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestAppointmentScheduler]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Takes only a date range, with no request or staff key.
                ''' </summary>
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceRequestTemplate].
        ''' </summary>
        Public Class MERGE_SERVICE_REQUEST_TEMPLATE
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceRequestTemplate]"

            Public Class PARAMETERS
                Public Const SERVICE_REQUEST_TEMPLATE_ID As String = "@ServiceRequestTemplateId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const SERVICE_ACTION_TEMPLATE_ID As String = "@ServiceActionTemplateId"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const REQUEST_TYPE_ID As String = "@RequestTypeId"
                Public Const STATUS_ID As String = "@StatusId"
                Public Const PRIORITY_ID As String = "@PriorityId"
                Public Const AREA_ID As String = "@AreaId"
                Public Const DEPARTMENT_ID As String = "@DepartmentId"
                Public Const ISSUE As String = "@Issue"
                Public Const RESOLUTION As String = "@Resolution"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[addOffset].
        ''' </summary>
        Public Class ADD_OFFSET
            Public Const ROUTINE_NAME As String = "[sv].[addOffset]"

            Public Class PARAMETERS
                Public Const OFFSET_ID As String = "@OffsetId"
                ''' <summary>
                ''' TRANSACTION_ID1 and TRANSACTION_ID2 keep their digit suffix in both the constant
                ''' and its value, as the OFFSET table columns do.
                ''' </summary>
                Public Const TRANSACTION_ID1 As String = "@TransactionId1"
                Public Const TRANSACTION_ID2 As String = "@TransactionId2"
                Public Const QUANTITY As String = "@Quantity"
                Public Const OFFSET_DATE As String = "@OffsetDate"
                Public Const USER_NAME As String = "@UserName"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceResourcesInfo].
        ''' </summary>
        Public Class GET_SERVICE_RESOURCES_INFO
            Public Const ROUTINE_NAME As String = "[sv].[getServiceResourcesInfo]"

            Public Class PARAMETERS
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteArea].
        ''' </summary>
        Public Class DELETE_AREA
            Public Const ROUTINE_NAME As String = "[sv].[deleteArea]"

            Public Class PARAMETERS
                Public Const AREA_ID As String = "@AreaId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceResource].
        ''' </summary>
        Public Class DELETE_SERVICE_RESOURCE
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceResource]"

            Public Class PARAMETERS
                Public Const SERVICE_RESOURCE_ID As String = "@ServiceResourceId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceItemHistory].
        ''' </summary>
        Public Class GET_SERVICE_ITEM_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceItemHistory]"

            Public Class PARAMETERS
                Public Const OBJECT_ID As String = "@ObjectId"
                Public Const OBJECT_TYPE_ID As String = "@ObjectTypeId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelSavedTransactionLines].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_SAVED_TRANSACTION_LINES
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelSavedTransactionLines]"

            Public Class PARAMETERS
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelServiceItems].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_SERVICE_ITEMS
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelServiceItems]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Takes the model key alone with no date range, as do the two …SERVICE_REQUESTS
                ''' routines that follow.
                ''' </summary>
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelServiceRequests].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_SERVICE_REQUESTS
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelServiceRequests]"

            Public Class PARAMETERS
                ''' <summary>
                ''' The model key name here is shared with every model-level routine, such as
                ''' GET_SERVICE_MODEL and DELETE_SERVICE_MODEL. Each declares it separately.
                ''' </summary>
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceItemServiceRequests].
        ''' </summary>
        Public Class GET_SERVICE_ITEM_SERVICE_REQUESTS
            Public Const ROUTINE_NAME As String = "[sv].[getServiceItemServiceRequests]"

            Public Class PARAMETERS
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelDeliveryHistory].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_DELIVERY_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelDeliveryHistory]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Model history comes as five routines, for delivery, invoice, order, quote and
                ''' requisition, with the same three parameters. The service item routines further
                ''' down follow the same pattern with the item key.
                ''' </summary>
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelInvoiceHistory].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_INVOICE_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelInvoiceHistory]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Same key and date range as the delivery history routine. Among these model
                ''' history classes only ROUTINE_NAME differs.
                ''' </summary>
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelOrderHistory].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_ORDER_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelOrderHistory]"

            Public Class PARAMETERS
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelQuoteHistory].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_QUOTE_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelQuoteHistory]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Quote history for a model. For a single request, GET_SERVICE_REQUEST_QUOTE_LINES
                ''' takes the request key with the same date range.
                ''' </summary>
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelRequisitionHistory].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_REQUISITION_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelRequisitionHistory]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Requisition history for a model. It keeps the same three-parameter shape as the
                ''' other model history routines.
                ''' </summary>
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelServiceActionLineHistory].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_SERVICE_ACTION_LINE_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelServiceActionLineHistory]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Line history for a model. Its header counterpart,
                ''' GET_SERVICE_MODEL_SERVICE_ACTION_HEADER_HISTORY, is declared further down with
                ''' the same parameters.
                ''' </summary>
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        Public Class GET_SERVICE_ITEM_SERVICE_ACTION_HEADER_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceItemServiceActionHeaderHistory]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Item-level header history. The item key replaces the request key of
                ''' GET_SERVICE_REQUEST_SERVICE_ACTION_HEADER_HISTORY, and the date range is
                ''' unchanged.
                ''' </summary>
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        Public Class GET_SERVICE_ITEM_SERVICE_ACTION_LINE_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceItemServiceActionLineHistory]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Item-level line history, paired with the header routine just above.
                ''' </summary>
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceRequestHistory].
        ''' </summary>
        Public Class GET_SERVICE_REQUEST_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestHistory]"

            Public Class PARAMETERS
                Public Const OBJECT_ID As String = "@ObjectId"
                Public Const OBJECT_TYPE_ID As String = "@ObjectTypeId"
                ''' <summary>
                ''' The object id and type pair is followed here by a date range, which
                ''' GET_SERVICE_ITEM_HISTORY does not take.
                ''' </summary>
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceResource].
        ''' </summary>
        Public Class MERGE_SERVICE_RESOURCE
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceResource]"

            Public Class PARAMETERS
                Public Const SERVICE_RESOURCE_ID As String = "@ServiceResourceId"
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const STAFF_ID As String = "@StaffId"
                Public Const START_DATE_TIME As String = "@StartDateTime"
                Public Const END_DATE_TIME As String = "@EndDateTime"
                Public Const HOURS As String = "@Hours"
                ''' <summary>
                ''' IS_ACCEPTED and IS_COMPLETED are two separate values, both stored as columns of
                ''' TABLES.SERVICE_RESOURCE.
                ''' </summary>
                Public Const IS_ACCEPTED As String = "@IsAccepted"
                Public Const IS_COMPLETED As String = "@IsCompleted"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceItemSavedTransactionLines].
        ''' </summary>
        Public Class GET_SERVICE_ITEM_SAVED_TRANSACTION_LINES
            Public Const ROUTINE_NAME As String = "[sv].[getServiceItemSavedTransactionLines]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Item variant of the saved transaction lines routine, with the same date range
                ''' and the item key.
                ''' </summary>
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceRequestSavedTransactionLines].
        ''' </summary>
        Public Class GET_SERVICE_REQUEST_SAVED_TRANSACTION_LINES
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestSavedTransactionLines]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Request variant of the saved transaction lines routine, with the same date range
                ''' and the request key.
                ''' </summary>
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceItemMeterList].
        ''' </summary>
        Public Class GET_SERVICE_ITEM_METER_LIST
            Public Const ROUTINE_NAME As String = "[sv].[getServiceItemMeterList]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Meter lists are fetched per item or per model. Each routine takes only its
                ''' parent key.
                ''' </summary>
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelMeterList].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_METER_LIST
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelMeterList]"

            Public Class PARAMETERS
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteDepartment].
        ''' </summary>
        Public Class DELETE_DEPARTMENT
            Public Const ROUTINE_NAME As String = "[sv].[deleteDepartment]"

            Public Class PARAMETERS
                Public Const DEPARTMENT_ID As String = "@DepartmentId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteRequestType].
        ''' </summary>
        Public Class DELETE_REQUEST_TYPE
            Public Const ROUTINE_NAME As String = "[sv].[deleteRequestType]"

            Public Class PARAMETERS
                Public Const REQUEST_TYPE_ID As String = "@RequestTypeId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceAction].
        ''' </summary>
        Public Class DELETE_SERVICE_ACTION
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceAction]"

            Public Class PARAMETERS
                Public Const SERVICE_ACTION_ID As String = "@ServiceActionId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceActionLine].
        ''' </summary>
        Public Class DELETE_SERVICE_ACTION_LINE
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceActionLine]"

            Public Class PARAMETERS
                Public Const SERVICE_ACTION_LINE_ID As String = "@ServiceActionLineId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceActionTemplate].
        ''' </summary>
        Public Class DELETE_SERVICE_ACTION_TEMPLATE
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceActionTemplate]"

            Public Class PARAMETERS
                Public Const SERVICE_ACTION_TEMPLATE_ID As String = "@ServiceActionTemplateId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceActionTemplateLine].
        ''' </summary>
        Public Class DELETE_SERVICE_ACTION_TEMPLATE_LINE
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceActionTemplateLine]"

            Public Class PARAMETERS
                ''' <summary>
                ''' MERGE_SERVICE_ACTION_TEMPLATE_LINE declares this same value under the constant
                ''' name SERVICE_ACTION_LINE_ID, so the two classes use different constant names for
                ''' one parameter.
                ''' </summary>
                Public Const SERVICE_ACTION_TEMPLATE_LINE_ID As String = "@ServiceActionTemplateLineId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceGroup].
        ''' </summary>
        Public Class DELETE_SERVICE_GROUP
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceGroup]"

            Public Class PARAMETERS
                Public Const SERVICE_GROUP_ID As String = "@ServiceGroupId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceItem].
        ''' </summary>
        Public Class DELETE_SERVICE_ITEM
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceItem]"

            Public Class PARAMETERS
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceModel].
        ''' </summary>
        Public Class DELETE_SERVICE_MODEL
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceModel]"

            Public Class PARAMETERS
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceModelBulletin].
        ''' </summary>
        Public Class DELETE_SERVICE_MODEL_BULLETIN
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceModelBulletin]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Bulletin, error and product rows under a model each have delete, merge and
                ''' detail info routines. The delete takes the child key, while the detail info
                ''' routine takes the model key.
                ''' </summary>
                Public Const SERVICE_MODEL_BULLETIN_ID As String = "@ServiceModelBulletinId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceModelError].
        ''' </summary>
        Public Class DELETE_SERVICE_MODEL_ERROR
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceModelError]"

            Public Class PARAMETERS
                Public Const SERVICE_MODEL_ERROR_ID As String = "@ServiceModelErrorId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceModelProduct].
        ''' </summary>
        Public Class DELETE_SERVICE_MODEL_PRODUCT
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceModelProduct]"

            Public Class PARAMETERS
                Public Const SERVICE_MODEL_PRODUCT_ID As String = "@ServiceModelProductId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceRequest].
        ''' </summary>
        Public Class DELETE_SERVICE_REQUEST
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceRequest]"

            Public Class PARAMETERS
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getArea].
        ''' </summary>
        Public Class GET_AREA
            Public Const ROUTINE_NAME As String = "[sv].[getArea]"

            Public Class PARAMETERS
                Public Const AREA_ID As String = "@AreaId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceItemChangeLog].
        ''' </summary>
        Public Class GET_SERVICE_ITEM_CHANGE_LOG
            Public Const ROUTINE_NAME As String = "[sv].[getServiceItemChangeLog]"

            Public Class PARAMETERS
                Public Const PK_VALUE As String = "@PKValue"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelChangeLog].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_CHANGE_LOG
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelChangeLog]"

            Public Class PARAMETERS
                Public Const PK_VALUE As String = "@PKValue"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceRequestChangeLog].
        ''' </summary>
        Public Class GET_SERVICE_REQUEST_CHANGE_LOG
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestChangeLog]"

            Public Class PARAMETERS
                Public Const PK_VALUE As String = "@PKValue"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getDepartment].
        ''' </summary>
        Public Class GET_DEPARTMENT
            Public Const ROUTINE_NAME As String = "[sv].[getDepartment]"

            Public Class PARAMETERS
                Public Const DEPARTMENT_ID As String = "@DepartmentId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getRequestType].
        ''' </summary>
        Public Class GET_REQUEST_TYPE
            Public Const ROUTINE_NAME As String = "[sv].[getRequestType]"

            Public Class PARAMETERS
                Public Const REQUEST_TYPE_ID As String = "@RequestTypeId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceAction].
        ''' </summary>
        Public Class GET_SERVICE_ACTION
            Public Const ROUTINE_NAME As String = "[sv].[getServiceAction]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Takes the action header key only. Lines are not read through a separate
                ''' single-line routine in this class.
                ''' </summary>
                Public Const SERVICE_ACTION_ID As String = "@ServiceActionId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelServiceActionHeaderHistory].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_SERVICE_ACTION_HEADER_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelServiceActionHeaderHistory]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Header history for a model, with the same three parameters as the model line
                ''' history routine declared earlier.
                ''' </summary>
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceActionTemplate].
        ''' </summary>
        Public Class GET_SERVICE_ACTION_TEMPLATE
            Public Const ROUTINE_NAME As String = "[sv].[getServiceActionTemplate]"

            Public Class PARAMETERS
                Public Const SERVICE_ACTION_TEMPLATE_ID As String = "@ServiceActionTemplateId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceItem].
        ''' </summary>
        Public Class GET_SERVICE_ITEM
            Public Const ROUTINE_NAME As String = "[sv].[getServiceItem]"

            Public Class PARAMETERS
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
            End Class
        End Class

        Public Class GET_SERVICE_ITEM_ENQUIRY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceItemEnquiry]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Enquiry routines exist for items, models and requests. Each takes only the key
                ''' of its own entity.
                ''' </summary>
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
            End Class
        End Class

        Public Class GET_SERVICE_MODEL_ENQUIRY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelEnquiry]"

            Public Class PARAMETERS
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceRequestFinancial].
        ''' </summary>
        Public Class GET_SERVICE_REQUEST_FINANCIAL
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestFinancial]"

            Public Class PARAMETERS
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const PROCESSING_DATE As String = "@ProcessingDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelInfo].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_INFO
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelInfo]"

            Public Class PARAMETERS
                Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceItemInfo].
        ''' </summary>
        Public Class GET_SERVICE_ITEM_INFO
            Public Const ROUTINE_NAME As String = "[sv].[getServiceItemInfo]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Item variant of the date-only …INFO routines.
                ''' </summary>
                Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceRequest].
        ''' </summary>
        Public Class GET_SERVICE_REQUEST
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequest]"

            Public Class PARAMETERS
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceRequestDeliveryLines].
        ''' </summary>
        Public Class GET_SERVICE_REQUEST_DELIVERY_LINES
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestDeliveryLines]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Delivery, invoice, order, quote and requisition lines for a request each have
                ''' their own routine with this key and date range.
                ''' </summary>
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        Public Class GET_SERVICE_REQUEST_ENQUIRY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestEnquiry]"

            Public Class PARAMETERS
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceRequestInfo].
        ''' </summary>
        Public Class GET_SERVICE_REQUEST_INFO
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestInfo]"

            Public Class PARAMETERS
                Public Const ONLY_OPEN_SERVICE_REQUESTS As String = "@OnlyOpenServiceRequests"
                Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceRequestInvoiceLines].
        ''' </summary>
        Public Class GET_SERVICE_REQUEST_INVOICE_LINES
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestInvoiceLines]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Invoice lines for a request, with the same key and date range as the delivery
                ''' lines routine.
                ''' </summary>
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceRequestOrderLines].
        ''' </summary>
        Public Class GET_SERVICE_REQUEST_ORDER_LINES
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestOrderLines]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Order lines for a request, with the same key and date range.
                ''' </summary>
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceRequestQuoteLines].
        ''' </summary>
        Public Class GET_SERVICE_REQUEST_QUOTE_LINES
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestQuoteLines]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Quote lines for a request, with the same key and date range.
                ''' </summary>
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceJournalLines].
        ''' </summary>
        Public Class GET_SERVICE_JOURNAL_LINES
            Public Const ROUTINE_NAME As String = "[sv].[getServiceJournalLines]"

            Public Class PARAMETERS
                Public Const ID As String = "@Id"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
                Public Const OBJECT_TYPE As String = "@ObjectType"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceRequestRequisitionLines].
        ''' </summary>
        Public Class GET_SERVICE_REQUEST_REQUISITION_LINES
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestRequisitionLines]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Requisition lines for a request, completing the set of five request line
                ''' routines.
                ''' </summary>
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getTransactionHistory].
        ''' </summary>
        Public Class GET_TRANSACTION_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getTransactionHistory]"

            Public Class PARAMETERS
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getModelTransactionHistory].
        ''' </summary>
        Public Class GET_MODEL_TRANSACTION_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getModelTransactionHistory]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Model variant of the transaction history routine, with the same date range.
                ''' </summary>
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceRequestTransactionHistory].
        ''' </summary>
        Public Class GET_SERVICE_REQUEST_TRANSACTION_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceRequestTransactionHistory]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Request variant of the transaction history routine.
                ''' </summary>
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getMeterReadingHistoryLines].
        ''' </summary>
        Public Class GET_METER_READING_HISTORY_LINES
            Public Const ROUTINE_NAME As String = "[sv].[getMeterReadingHistoryLines]"

            Public Class PARAMETERS
                Public Const ID As String = "@Id"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
                Public Const OBJECT_TYPE As String = "@ObjectType"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getMeterBillingHistoryLines].
        ''' </summary>
        Public Class GET_METER_BILLING_HISTORY_LINES
            Public Const ROUTINE_NAME As String = "[sv].[getMeterBillingHistoryLines]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Billing history lines use the same four-parameter shape.
                ''' </summary>
                Public Const ID As String = "@Id"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
                Public Const OBJECT_TYPE As String = "@ObjectType"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getMeterServicingHistoryLines].
        ''' </summary>
        Public Class GET_METER_SERVICING_HISTORY_LINES
            Public Const ROUTINE_NAME As String = "[sv].[getMeterServicingHistoryLines]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Servicing history lines use the same four-parameter shape.
                ''' </summary>
                Public Const ID As String = "@Id"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
                Public Const OBJECT_TYPE As String = "@ObjectType"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceActionHistoryLines].
        ''' </summary>
        Public Class GET_SERVICE_ACTION_HISTORY_LINES
            Public Const ROUTINE_NAME As String = "[sv].[getServiceActionHistoryLines]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Service action history lines use the same four-parameter shape as the meter
                ''' history routines.
                ''' </summary>
                Public Const ID As String = "@Id"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
                Public Const OBJECT_TYPE As String = "@ObjectType"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[ImportServiceItem].
        ''' </summary>
        Public Class IMPORT_SERVICE_ITEM
            ''' <summary>
            ''' This routine name starts with a capital I, while [sv].[importServiceItemContract]
            ''' starts in lower case. Use the exact value when searching the database.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[sv].[ImportServiceItem]"

            Public Class PARAMETERS
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const EXTENDED_DESCRIPTION As String = "@ExtendedDescription"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const SORT_CODE_ID As String = "@SortCodeId"
                Public Const SERVICE_GROUP_ID As String = "@ServiceGroupId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const CUSTOMER_ID As String = "@CustomerId"
                Public Const INVOICE_CUSTOMER_ID As String = "@InvoiceCustomerId"
                Public Const SERIAL_NUMBER_ID As String = "@SerialNumberId"
                Public Const UNIQUE_IDENTIFIER As String = "@UniqueIdentifier"
                Public Const DOCUMENT_FOLDER As String = "@DocumentFolder"
                Public Const OUTLOOK_FOLDER As String = "@OutlookFolder"
                Public Const NOTES As String = "@Notes"
                Public Const CONTACT_NAME As String = "@ContactName"
                Public Const STREET As String = "@Street"
                Public Const SUBURB As String = "@Suburb"
                Public Const [STATE] As String = "@State"
                Public Const POST_CODE As String = "@PostCode"
                Public Const COUNTRY As String = "@Country"
                Public Const TELEPHONE As String = "@Telephone"
                Public Const MOBILE As String = "@Mobile"
                Public Const EMAIL_ADDRESS As String = "@EmailAddress"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
                ''' <summary>
                ''' CREATED_BY is passed here, whereas the merge routines pass only last-modified
                ''' values.
                ''' </summary>
                Public Const CREATED_BY As String = "@CreatedBy"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeArea].
        ''' </summary>
        Public Class MERGE_AREA
            Public Const ROUTINE_NAME As String = "[sv].[mergeArea]"

            Public Class PARAMETERS
                Public Const AREA_ID As String = "@AreaId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeDefault].
        ''' </summary>
        Public Class MERGE_DEFAULT
            Public Const ROUTINE_NAME As String = "[sv].[mergeDefault]"

            Public Class PARAMETERS
                Public Const OPTION_KEY As String = "@OptionKey"
                Public Const OPTION_VALUE As String = "@OptionValue"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeDepartment].
        ''' </summary>
        Public Class MERGE_DEPARTMENT
            Public Const ROUTINE_NAME As String = "[sv].[mergeDepartment]"

            Public Class PARAMETERS
                Public Const DEPARTMENT_ID As String = "@DepartmentId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeRequestType].
        ''' </summary>
        Public Class MERGE_REQUEST_TYPE
            Public Const ROUTINE_NAME As String = "[sv].[mergeRequestType]"

            Public Class PARAMETERS
                Public Const REQUEST_TYPE_ID As String = "@RequestTypeId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceAction].
        ''' </summary>
        Public Class MERGE_SERVICE_ACTION
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceAction]"

            ''' <summary>
            ''' Same header shape as MERGE_SERVICE_QUOTE without the status, service item and
            ''' customer parameters. The action links only to a service request.
            ''' </summary>
            Public Class PARAMETERS
                Public Const SERVICE_ACTION_ID As String = "@ServiceActionId"
                Public Const SERVICE_ACTION_NUMBER As String = "@ServiceActionNumber"
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                ''' <summary>
                ''' The columns of TABLES.SERVICE_ACTION match these parameters, apart from the
                ''' created columns, AuditNo, RecordStamp and CustomFields.
                ''' </summary>
                Public Const TRANSACTION_DATE As String = "@TransactionDate"
                Public Const REFERENCE As String = "@Reference"
                Public Const NOTES As String = "@Notes"
                Public Const USER_ID As String = "@UserId"
                Public Const PROJECT_ID As String = "@ProjectId"
                Public Const IS_POSTED As String = "@IsPosted"
                Public Const BATCH_NO As String = "@BatchNo"
                Public Const SEQUENCE_NO As String = "@SequenceNo"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceActionLine].
        ''' </summary>
        Public Class MERGE_SERVICE_ACTION_LINE
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceActionLine]"

            Public Class PARAMETERS
                Public Const SERVICE_ACTION_LINE_ID As String = "@ServiceActionLineId"
                Public Const SERVICE_ACTION_ID As String = "@ServiceActionId"
                Public Const SERVICE_ACTION_LINE_TYPE_ID As String = "@ServiceActionLineTypeId"
                ''' <summary>
                ''' SOURCE_ID, SOURCE_LINE_ID and SOURCE_DOCUMENT_TYPE are taken only by the action
                ''' line routine, and TABLES.SERVICE_ACTION_LINE stores all three.
                ''' VIEWS.SERVICE_ACTION_LINE_EXPANDED lists none of them.
                ''' </summary>
                Public Const SOURCE_ID As String = "@SourceId"
                Public Const SOURCE_LINE_ID As String = "@SourceLineId"
                Public Const SOURCE_DOCUMENT_TYPE As String = "@SourceDocumentType"
                Public Const ACCOUNT_ID As String = "@AccountId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const ASSEMBLY_ID As String = "@AssemblyId"
                Public Const SUPPLIER_ID As String = "@SupplierId"
                Public Const STAFF_ID As String = "@StaffId"
                Public Const SERVICE_ITEM_METER_ID As String = "@ServiceItemMeterId"
                Public Const LINE_NO As String = "@LineNo"
                Public Const TRANSACTION_NUMBER As String = "@TransactionNumber"
                Public Const REFERENCE As String = "@Reference"
                Public Const DESCRIPTION As String = "@Description"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "@UnitOfMeasureFactor"
                Public Const LABOUR_RATE_ID As String = "@LabourRateId"
                Public Const LABOUR_TYPE_ID As String = "@LabourTypeId"
                Public Const QUANTITY_UNITS As String = "@QuantityUnits"
                Public Const START_DATE_TIME As String = "@StartDateTime"
                Public Const END_DATE_TIME As String = "@EndDateTime"
                Public Const READING As String = "@Reading"
                Public Const READING_DATE As String = "@ReadingDate"
                Public Const QUANTITY As String = "@Quantity"
                Public Const UNIT_COST As String = "@UnitCost"
                Public Const UNIT_CHARGE As String = "@UnitCharge"
                Public Const CHARGE As String = "@Charge"
                Public Const COST As String = "@Cost"
                Public Const TAX As String = "@Tax"
                Public Const TAX_CODE_ID As String = "@TaxCodeId"
                Public Const CURRENCY_ID As String = "@CurrencyId"
                Public Const FOREIGN_UNIT_COST As String = "@ForeignUnitCost"
                Public Const FOREIGN_COST As String = "@ForeignCost"
                Public Const FOREIGN_TAX As String = "@ForeignTax"
                Public Const EXCHANGE_RATE As String = "@ExchangeRate"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "@ExchangeRateIsFixed"
                Public Const NOTES As String = "@Notes"
                Public Const PROJECT_ID As String = "@ProjectId"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceActionTemplate].
        ''' </summary>
        Public Class MERGE_SERVICE_ACTION_TEMPLATE
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceActionTemplate]"

            ''' <summary>
            ''' Parameters match TABLES.SERVICE_ACTION_TEMPLATE column for column, apart from the
            ''' created columns and RecordStamp. Unlike MERGE_SERVICE_ACTION there is no posting,
            ''' batch or sequence parameter.
            ''' </summary>
            Public Class PARAMETERS
                Public Const SERVICE_ACTION_TEMPLATE_ID As String = "@ServiceActionTemplateId"
                Public Const SERVICE_ACTION_TEMPLATE_NUMBER As String = "@ServiceActionTemplateNumber"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const DESCRIPTION As String = "@Description"
                Public Const REFERENCE As String = "@Reference"
                Public Const NOTES As String = "@Notes"
                Public Const USER_ID As String = "@UserId"
                Public Const PROJECT_ID As String = "@ProjectId"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceActionTemplateLine].
        ''' </summary>
        Public Class MERGE_SERVICE_ACTION_TEMPLATE_LINE
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceActionTemplateLine]"

            Public Class PARAMETERS
                Public Const SERVICE_ACTION_LINE_ID As String = "@ServiceActionTemplateLineId"
                Public Const SERVICE_ACTION_ID As String = "@ServiceActionTemplateId"
                Public Const SERVICE_ACTION_LINE_TYPE_ID As String = "@ServiceActionLineTypeId"
                ''' <summary>
                ''' The list matches TABLES.SERVICE_ACTION_TEMPLATE_LINE. Compared with
                ''' MERGE_SERVICE_ACTION_LINE it has no assembly, meter, time, reading, unit factor,
                ''' quantity units, source or currency parameter.
                ''' </summary>
                Public Const ACCOUNT_ID As String = "@AccountId"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const SUPPLIER_ID As String = "@SupplierId"
                Public Const STAFF_ID As String = "@StaffId"
                Public Const LINE_NO As String = "@LineNo"
                Public Const TRANSACTION_NUMBER As String = "@TransactionNumber"
                Public Const REFERENCE As String = "@Reference"
                Public Const DESCRIPTION As String = "@Description"
                Public Const LOCATION_ID As String = "@LocationId"
                Public Const UNIT_OF_MEASURE_ID As String = "@UnitOfMeasureId"
                Public Const LABOUR_RATE_ID As String = "@LabourRateId"
                Public Const LABOUR_TYPE_ID As String = "@LabourTypeId"
                Public Const QUANTITY As String = "@Quantity"
                Public Const UNIT_COST As String = "@UnitCost"
                Public Const UNIT_CHARGE As String = "@UnitCharge"
                Public Const CHARGE As String = "@Charge"
                Public Const COST As String = "@Cost"
                Public Const TAX As String = "@Tax"
                Public Const TAX_CODE_ID As String = "@TaxCodeId"
                Public Const NOTES As String = "@Notes"
                Public Const PROJECT_ID As String = "@ProjectId"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceGroup].
        ''' </summary>
        Public Class MERGE_SERVICE_GROUP
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceGroup]"

            Public Class PARAMETERS
                Public Const SERVICE_GROUP_ID As String = "@ServiceGroupId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                ''' <summary>
                ''' Four account ids are passed: sales, purchases, closing WIP and balance sheet
                ''' WIP. Each is also a column of TABLES.SERVICE_GROUP.
                ''' </summary>
                Public Const SALES_ACCOUNT_ID As String = "@SalesAccountId"
                Public Const PURCHASES_ACCOUNT_ID As String = "@PurchasesAccountId"
                Public Const CLOSING_WIP_ACCOUNT_ID As String = "@ClosingWIPAccountId"
                Public Const BALANCE_SHEET_WIP_ACCOUNT_ID As String = "@BalanceSheetWIPAccountId"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceItem].
        ''' </summary>
        Public Class MERGE_SERVICE_ITEM
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceItem]"

            ''' <summary>
            ''' Parameters follow TABLES.SERVICE_ITEM, except that Notes, the created columns and
            ''' RecordStamp are not passed.
            ''' </summary>
            Public Class PARAMETERS
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const EXTENDED_DESCRIPTION As String = "@ExtendedDescription"
                Public Const PRODUCT_ID As String = "@ProductId"
                Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const SERVICE_GROUP_ID As String = "@ServiceGroupId"
                Public Const SORT_CODE_ID As String = "@SortCodeId"
                Public Const CUSTOMER_ID As String = "@CustomerId"
                Public Const INVOICE_CUSTOMER_ID As String = "@InvoiceCustomerId"
                Public Const UNIQUE_IDENTIFIER As String = "@UniqueIdentifier"
                Public Const SERIAL_NUMBER_ID As String = "@SerialNumberId"
                ''' <summary>
                ''' The two folder parameters are plain values here and plain columns in the item
                ''' table and both item views.
                ''' </summary>
                Public Const DOCUMENT_FOLDER As String = "@DocumentFolder"
                Public Const OUTLOOK_FOLDER As String = "@OutlookFolder"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const CONTACT_NAME As String = "@ContactName"
                Public Const STREET As String = "@Street"
                Public Const SUBURB As String = "@Suburb"
                Public Const [STATE] As String = "@State"
                Public Const POST_CODE As String = "@PostCode"
                Public Const COUNTRY As String = "@Country"
                Public Const TELEPHONE As String = "@Telephone"
                Public Const MOBILE As String = "@Mobile"
                Public Const EMAIL_ADDRESS As String = "@EmailAddress"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceModel].
        ''' </summary>
        Public Class MERGE_SERVICE_MODEL
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceModel]"

            ''' <summary>
            ''' The list matches TABLES.SERVICE_MODEL, apart from the created columns and
            ''' RecordStamp.
            ''' </summary>
            Public Class PARAMETERS
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const EXTENDED_DESCRIPTION As String = "@ExtendedDescription"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const REMARKS As String = "@Remarks"
                Public Const MAKE As String = "@Make"
                Public Const [YEAR] As String = "@Year"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceModelBulletin].
        ''' </summary>
        Public Class MERGE_SERVICE_MODEL_BULLETIN
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceModelBulletin]"

            Public Class PARAMETERS
                Public Const SERVICE_MODEL_BULLETIN_ID As String = "@ServiceModelBulletinId"
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const REMARKS As String = "@Remarks"
                Public Const ACTIVATION_DATE As String = "@ActivationDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceModelError].
        ''' </summary>
        Public Class MERGE_SERVICE_MODEL_ERROR
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceModelError]"

            ''' <summary>
            ''' Error rows follow the same pattern: parameters match TABLES.SERVICE_MODEL_ERROR one
            ''' for one, with no application key.
            ''' </summary>
            Public Class PARAMETERS
                Public Const SERVICE_MODEL_ERROR_ID As String = "@ServiceModelErrorId"
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const ISSUE As String = "@Issue"
                Public Const RESOLUTION As String = "@Resolution"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceModelProduct].
        ''' </summary>
        Public Class MERGE_SERVICE_MODEL_PRODUCT
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceModelProduct]"

            ''' <summary>
            ''' Links a model to a product with nothing besides the three keys, which match
            ''' TABLES.SERVICE_MODEL_PRODUCT.
            ''' </summary>
            Public Class PARAMETERS
                Public Const SERVICE_MODEL_PRODUCT_ID As String = "@ServiceModelProductId"
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const PRODUCT_ID As String = "@ProductId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceRequest].
        ''' </summary>
        Public Class MERGE_SERVICE_REQUEST
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceRequest]"

            Public Class PARAMETERS
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const SERVICE_REQUEST_NUMBER As String = "@ServiceRequestNumber"
                Public Const DESCRIPTION As String = "@Description"
                Public Const SERVICE_REQUEST_TEMPLATE_ID As String = "@ServiceRequestTemplateId"
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const SERVICE_ITEM_METER_ID As String = "@ServiceItemMeterId"
                Public Const CUSTOMER_ID As String = "@CustomerId"
                Public Const INVOICE_CUSTOMER_ID As String = "@InvoiceCustomerId"
                Public Const REQUEST_TYPE_ID As String = "@RequestTypeId"
                Public Const STATUS_ID As String = "@StatusId"
                Public Const PRIORITY_ID As String = "@PriorityId"
                Public Const AREA_ID As String = "@AreaId"
                Public Const DEPARTMENT_ID As String = "@DepartmentId"
                Public Const ISSUE As String = "@Issue"
                Public Const RESOLUTION As String = "@Resolution"
                Public Const REFERENCE As String = "@Reference"
                Public Const ESTIMATED_CHARGE As String = "@EstimatedCharge"
                Public Const CONTACT_NAME As String = "@ContactName"
                Public Const STREET As String = "@Street"
                Public Const SUBURB As String = "@Suburb"
                Public Const [STATE] As String = "@State"
                Public Const POST_CODE As String = "@PostCode"
                Public Const COUNTRY As String = "@Country"
                Public Const TELEPHONE As String = "@Telephone"
                Public Const MOBILE As String = "@Mobile"
                Public Const EMAIL_ADDRESS As String = "@EmailAddress"
                ''' <summary>
                ''' The four timestamps LoggedOn, StartedOn, CompletedOn and CancelledOn are all
                ''' caller-supplied parameters and columns.
                ''' </summary>
                Public Const LOGGED_ON As String = "@LoggedOn"
                Public Const STARTED_ON As String = "@StartedOn"
                Public Const COMPLETED_ON As String = "@CompletedOn"
                Public Const CANCELLED_ON As String = "@CancelledOn"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[quickSearchServiceAction].
        ''' </summary>
        Public Class QUICK_SEARCH_SERVICE_ACTION
            Public Const ROUTINE_NAME As String = "[sv].[quickSearchServiceAction]"

            Public Class PARAMETERS
                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[quickSearchMeterBilling].
        ''' </summary>
        Public Class QUICK_SEARCH_METER_BILLING
            Public Const ROUTINE_NAME As String = "[sv].[quickSearchMeterBilling]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Quick search for meter billing, with the same single parameter.
                ''' </summary>
                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[quickSearchMeterReading].
        ''' </summary>
        Public Class QUICK_SEARCH_METER_READING
            Public Const ROUTINE_NAME As String = "[sv].[quickSearchMeterReading]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Quick search for meter reading, with the same single parameter.
                ''' </summary>
                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[quickSearchServiceItem].
        ''' </summary>
        Public Class QUICK_SEARCH_SERVICE_ITEM
            Public Const ROUTINE_NAME As String = "[sv].[quickSearchServiceItem]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Quick search for service items, with the same single parameter.
                ''' </summary>
                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[quickSearchServiceRequest].
        ''' </summary>
        Public Class QUICK_SEARCH_SERVICE_REQUEST
            Public Const ROUTINE_NAME As String = "[sv].[quickSearchServiceRequest]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Quick search for service requests, with the same single parameter.
                ''' </summary>
                Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[updateServiceRequestStatus].
        ''' </summary>
        Public Class UPDATE_SERVICE_REQUEST_STATUS
            Public Const ROUTINE_NAME As String = "[sv].[updateServiceRequestStatus]"

            Public Class PARAMETERS
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const STATUS_ID As String = "@StatusId"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        Public Class IMPORT_SERVICE_ITEM_CONTRACT
            ''' <summary>
            ''' This routine name starts in lower case, unlike [sv].[ImportServiceItem].
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[sv].[importServiceItemContract]"

            Public Class PARAMETERS
                Public Const SERVICE_ITEM_CONTRACT_ID As String = "@ServiceItemContractId"
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const CONTRACT_ID As String = "@ContractId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
                Public Const CODE As String = "@Code"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceItemContract].
        ''' </summary>
        Public Class MERGE_SERVICE_ITEM_CONTRACT
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceItemContract]"

            Public Class PARAMETERS
                Public Const SERVICE_ITEM_CONTRACT_ID As String = "@ServiceItemContractId"
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const CONTRACT_ID As String = "@ContractId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceItemContract].
        ''' </summary>
        Public Class DELETE_SERVICE_ITEM_CONTRACT
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceItemContract]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Deletes an item contract by its own key, the first parameter of the merge and
                ''' import routines above.
                ''' </summary>
                Public Const SERVICE_ITEM_CONTRACT_ID As String = "@ServiceItemContractId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteMeter].
        ''' </summary>
        Public Class DELETE_METER
            Public Const ROUTINE_NAME As String = "[sv].[deleteMeter]"

            Public Class PARAMETERS
                Public Const METER_ID As String = "@MeterId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteMeterChargeBreak].
        ''' </summary>
        Public Class DELETE_METER_CHARGE_BREAK
            Public Const ROUTINE_NAME As String = "[sv].[deleteMeterChargeBreak]"

            Public Class PARAMETERS
                Public Const METER_CHARGE_BREAK_ID As String = "@MeterChargeBreakId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeMeter].
        ''' </summary>
        Public Class MERGE_METER
            Public Const ROUTINE_NAME As String = "[sv].[mergeMeter]"

            Public Class PARAMETERS
                ''' <summary>
                ''' A meter carries two parallel groups of settings, Service… and Billing…. Most of
                ''' these names recur in MERGE_SERVICE_MODEL_METER, MERGE_SERVICE_ITEM_METER and the
                ''' matching tables and views. Each copy must still match its own routine or column.
                ''' The meter itself has no BillingUseMeterChargeBreaks setting; only model and item
                ''' meters do.
                ''' </summary>
                Public Const METER_ID As String = "@MeterId"
                Public Const CODE As String = "@Code"
                Public Const DESCRIPTION As String = "@Description"
                ''' <summary>
                ''' Meter type, direction and usage are passed as ids. VIEWS.METER_EXPANDED lists
                ''' each id beside a text column named MeterType, MeterDirection or MeterUsage.
                ''' </summary>
                Public Const METER_TYPE_ID As String = "@MeterTypeId"
                Public Const METER_DIRECTION_ID As String = "@MeterDirectionId"
                Public Const METER_USAGE_ID As String = "@MeterUsageId"
                ''' <summary>
                ''' QUANTITY_MEASURE and QUANTITY_PRECISION belong to the meter merge alone. The
                ''' item and model meter merges do not take them, though their expanded views list
                ''' both columns.
                ''' </summary>
                Public Const QUANTITY_MEASURE As String = "@QuantityMeasure"
                Public Const QUANTITY_PRECISION As String = "@QuantityPrecision"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const SERVICE_SCHEDULE_ID As String = "@ServiceScheduleId"
                ''' <summary>
                ''' SERVICE_SETTINGS_ENFORCED and BILLING_SETTINGS_ENFORCED exist only at meter
                ''' level. The item and model meter merges have no enforced parameters.
                ''' </summary>
                Public Const SERVICE_SETTINGS_ENFORCED As String = "@ServiceSettingsEnforced"
                ''' <summary>
                ''' SERVICE_USE_TEMPLATE comes before SERVICE_REQUEST_TEMPLATE_ID, and the same pair
                ''' appears in all three meter merges.
                ''' </summary>
                Public Const SERVICE_USE_TEMPLATE As String = "@ServiceUseTemplate"
                Public Const SERVICE_REQUEST_TEMPLATE_ID As String = "@ServiceRequestTemplateId"
                Public Const SERVICE_REQUEST_TYPE_ID As String = "@ServiceRequestTypeId"
                Public Const SERVICE_PRIORITY_ID As String = "@ServicePriorityId"
                Public Const SERVICE_STATUS_ID As String = "@ServiceStatusId"
                Public Const SERVICE_AREA_ID As String = "@ServiceAreaId"
                Public Const SERVICE_DEPARTMENT_ID As String = "@ServiceDepartmentId"
                Public Const SERVICE_ISSUE As String = "@ServiceIssue"
                Public Const BILLING_SCHEDULE_ID As String = "@BillingScheduleId"
                Public Const BILLING_SETTINGS_ENFORCED As String = "@BillingSettingsEnforced"
                ''' <summary>
                ''' The billing money values are a minimum charge, a charge and a reporting unit
                ''' cost. The item and model meter merges take the same three names.
                ''' </summary>
                Public Const BILLING_MINIMUM_CHARGE As String = "@BillingMinimumCharge"
                Public Const BILLING_REPORTING_UNIT_COST As String = "@BillingReportingUnitCost"
                Public Const BILLING_CHARGE As String = "@BillingCharge"
                Public Const BILLING_SALES_CONTROL_ID As String = "@BillingSalesControlId"
                ''' <summary>
                ''' Unlike the item and model meter merges, the meter merge takes the last-modified
                ''' pair.
                ''' </summary>
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeMeterChargeBreak].
        ''' </summary>
        Public Class MERGE_METER_CHARGE_BREAK
            Public Const ROUTINE_NAME As String = "[sv].[mergeMeterChargeBreak]"

            Public Class PARAMETERS
                Public Const METER_CHARGE_BREAK_ID As String = "@MeterChargeBreakId"
                Public Const METER_ID As String = "@MeterId"
                ''' <summary>
                ''' SORT_ORDER is caller supplied, so the position value of each break is set by the
                ''' caller rather than left out of the call.
                ''' </summary>
                Public Const SORT_ORDER As String = "@SortOrder"
                Public Const QUANTITY As String = "@Quantity"
                Public Const CHARGE As String = "@Charge"
                Public Const VARIANCE As String = "@Variance"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getMeterInfo].
        ''' </summary>
        Public Class GET_METER_INFO
            Public Const ROUTINE_NAME As String = "[sv].[getMeterInfo]"

            Public Class PARAMETERS
                Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceItemMeter].
        ''' </summary>
        Public Class DELETE_SERVICE_ITEM_METER
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceItemMeter]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Deleting an item meter and deleting one of its charge breaks are separate
                ''' routines with separate keys.
                ''' </summary>
                Public Const SERVICE_ITEM_METER_ID As String = "@ServiceItemMeterId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceItemMeterChargeBreak].
        ''' </summary>
        Public Class DELETE_SERVICE_ITEM_METER_CHARGE_BREAK
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceItemMeterChargeBreak]"

            Public Class PARAMETERS
                Public Const SERVICE_ITEM_METER_CHARGE_BREAK_ID As String = "@ServiceItemMeterChargeBreakId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceItemMeter].
        ''' </summary>
        Public Class MERGE_SERVICE_ITEM_METER
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceItemMeter]"

            Public Class PARAMETERS
                Public Const SERVICE_ITEM_METER_ID As String = "@ServiceItemMeterId"
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const METER_ID As String = "@MeterId"
                Public Const INITIAL_READING As String = "@InitialReading"
                Public Const INITIAL_READING_DATE As String = "@InitialReadingDate"
                Public Const IS_ACTIVE As String = "@IsActive"
                ''' <summary>
                ''' The service schedule is passed as six values: start date, next due date, expiry
                ''' method, expiry date, occurrences and remaining occurrences. The billing group
                ''' below repeats the same six names with a Billing prefix.
                ''' </summary>
                Public Const SERVICE_START_DATE As String = "@ServiceStartDate"
                Public Const SERVICE_NEXT_DUE_DATE As String = "@ServiceNextDueDate"
                Public Const SERVICE_EXPIRY_METHOD_ID As String = "@ServiceExpiryMethodId"
                Public Const SERVICE_EXPIRY_DATE As String = "@ServiceExpiryDate"
                Public Const SERVICE_OCCURRENCES As String = "@ServiceOccurrences"
                Public Const SERVICE_REMAINING_OCCURRENCES As String = "@ServiceRemainingOccurrences"
                Public Const SERVICE_USE_TEMPLATE As String = "@ServiceUseTemplate"
                Public Const SERVICE_REQUEST_TEMPLATE_ID As String = "@ServiceRequestTemplateId"
                Public Const SERVICE_REQUEST_TYPE_ID As String = "@ServiceRequestTypeId"
                Public Const SERVICE_PRIORITY_ID As String = "@ServicePriorityId"
                Public Const SERVICE_STATUS_ID As String = "@ServiceStatusId"
                Public Const SERVICE_AREA_ID As String = "@ServiceAreaId"
                Public Const SERVICE_DEPARTMENT_ID As String = "@ServiceDepartmentId"
                Public Const SERVICE_ISSUE As String = "@ServiceIssue"
                ''' <summary>
                ''' Each side carries a warning, a warning level and a warning message plus an order
                ''' reference. The model meter merge takes the same eight names.
                ''' </summary>
                Public Const SERVICE_WARNING As String = "@ServiceWarning"
                Public Const SERVICE_WARNING_LEVEL As String = "@ServiceWarningLevel"
                Public Const SERVICE_WARNING_MESSAGE As String = "@ServiceWarningMessage"
                Public Const SERVICE_ORDER_REFERENCE As String = "@ServiceOrderReference"
                Public Const BILLING_START_DATE As String = "@BillingStartDate"
                Public Const BILLING_NEXT_DUE_DATE As String = "@BillingNextDueDate"
                Public Const BILLING_EXPIRY_METHOD_ID As String = "@BillingExpiryMethodId"
                Public Const BILLING_EXPIRY_DATE As String = "@BillingExpiryDate"
                Public Const BILLING_OCCURRENCES As String = "@BillingOccurrences"
                Public Const BILLING_REMAINING_OCCURRENCES As String = "@BillingRemainingOccurrences"
                Public Const BILLING_MINIMUM_CHARGE As String = "@BillingMinimumCharge"
                Public Const BILLING_CHARGE As String = "@BillingCharge"
                Public Const BILLING_REPORTING_UNIT_COST As String = "@BillingReportingUnitCost"
                Public Const BILLING_SALES_CONTROL_ID As String = "@BillingSalesControlId"
                ''' <summary>
                ''' BILLING_USE_METER_CHARGE_BREAKS appears on item and model meters. Each of those
                ''' has its own charge break merge and delete routines.
                ''' </summary>
                Public Const BILLING_USE_METER_CHARGE_BREAKS As String = "@BillingUseMeterChargeBreaks"
                Public Const BILLING_WARNING As String = "@BillingWarning"
                Public Const BILLING_WARNING_LEVEL As String = "@BillingWarningLevel"
                Public Const BILLING_WARNING_MESSAGE As String = "@BillingWarningMessage"
                Public Const BILLING_ORDER_REFERENCE As String = "@BillingOrderReference"
                Public Const USER_NAME As String = "@UserName"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceItemMeterChargeBreak].
        ''' </summary>
        Public Class MERGE_SERVICE_ITEM_METER_CHARGE_BREAK
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceItemMeterChargeBreak]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Same shape as MERGE_METER_CHARGE_BREAK, with the item meter key as parent.
                ''' </summary>
                Public Const SERVICE_ITEM_METER_CHARGE_BREAK_ID As String = "@ServiceItemMeterChargeBreakId"
                Public Const SERVICE_ITEM_METER_ID As String = "@ServiceItemMeterId"
                Public Const SORT_ORDER As String = "@SortOrder"
                Public Const QUANTITY As String = "@Quantity"
                Public Const CHARGE As String = "@Charge"
                Public Const VARIANCE As String = "@Variance"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceModelMeter].
        ''' </summary>
        Public Class DELETE_SERVICE_MODEL_METER
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceModelMeter]"

            Public Class PARAMETERS
                Public Const SERVICE_MODEL_METER_ID As String = "@ServiceModelMeterId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceModelMeterChargeBreak].
        ''' </summary>
        Public Class DELETE_SERVICE_MODEL_METER_CHARGE_BREAK
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceModelMeterChargeBreak]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Model meter charge breaks are deleted by their own key.
                ''' </summary>
                Public Const SERVICE_MODEL_METER_CHARGE_BREAK_ID As String = "@ServiceModelMeterChargeBreakId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModel].
        ''' </summary>
        Public Class GET_SERVICE_MODEL
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModel]"

            Public Class PARAMETERS
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelDetailInfo].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_DETAIL_INFO
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelDetailInfo]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Detail info for a model takes the model key. The bulletin, error and product
                ''' detail info routines also take the model key, not a child key.
                ''' </summary>
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelBulletinDetailInfo].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_BULLETIN_DETAIL_INFO
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelBulletinDetailInfo]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Bulletin detail info for a model.
                ''' </summary>
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelErrorDetailInfo].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_ERROR_DETAIL_INFO
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelErrorDetailInfo]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Error detail info for a model.
                ''' </summary>
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceModelProductDetailInfo].
        ''' </summary>
        Public Class GET_SERVICE_MODEL_PRODUCT_DETAIL_INFO
            Public Const ROUTINE_NAME As String = "[sv].[getServiceModelProductDetailInfo]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Product detail info for a model.
                ''' </summary>
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceModelMeter].
        ''' </summary>
        Public Class MERGE_SERVICE_MODEL_METER
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceModelMeter]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Parameters match TABLES.SERVICE_MODEL_METER one for one. The routine takes no
                ''' user name, application key or last-modified value.
                ''' </summary>
                Public Const SERVICE_MODEL_METER_ID As String = "@ServiceModelMeterId"
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const METER_ID As String = "@MeterId"
                Public Const INITIAL_READING As String = "@InitialReading"
                Public Const IS_ACTIVE As String = "@IsActive"
                Public Const SERVICE_EXPIRY_METHOD_ID As String = "@ServiceExpiryMethodId"
                ''' <summary>
                ''' SERVICE_MONTHS and BILLING_MONTHS stand where the item meter has start, next due
                ''' and expiry dates. The model meter table stores months, not dates.
                ''' </summary>
                Public Const SERVICE_MONTHS As String = "@ServiceMonths"
                Public Const SERVICE_OCCURRENCES As String = "@ServiceOccurrences"
                Public Const SERVICE_USE_TEMPLATE As String = "@ServiceUseTemplate"
                Public Const SERVICE_REQUEST_TEMPLATE_ID As String = "@ServiceRequestTemplateId"
                Public Const SERVICE_REQUEST_TYPE_ID As String = "@ServiceRequestTypeId"
                Public Const SERVICE_PRIORITY_ID As String = "@ServicePriorityId"
                Public Const SERVICE_STATUS_ID As String = "@ServiceStatusId"
                Public Const SERVICE_AREA_ID As String = "@ServiceAreaId"
                Public Const SERVICE_DEPARTMENT_ID As String = "@ServiceDepartmentId"
                Public Const SERVICE_ISSUE As String = "@ServiceIssue"
                Public Const SERVICE_WARNING As String = "@ServiceWarning"
                Public Const SERVICE_WARNING_LEVEL As String = "@ServiceWarningLevel"
                Public Const SERVICE_WARNING_MESSAGE As String = "@ServiceWarningMessage"
                Public Const SERVICE_ORDER_REFERENCE As String = "@ServiceOrderReference"
                Public Const BILLING_EXPIRY_METHOD_ID As String = "@BillingExpiryMethodId"
                Public Const BILLING_MONTHS As String = "@BillingMonths"
                Public Const BILLING_OCCURRENCES As String = "@BillingOccurrences"
                Public Const BILLING_MINIMUM_CHARGE As String = "@BillingMinimumCharge"
                Public Const BILLING_CHARGE As String = "@BillingCharge"
                Public Const BILLING_REPORTING_UNIT_COST As String = "@BillingReportingUnitCost"
                Public Const BILLING_SALES_CONTROL_ID As String = "@BillingSalesControlId"
                Public Const BILLING_USE_METER_CHARGE_BREAKS As String = "@BillingUseMeterChargeBreaks"
                Public Const BILLING_WARNING As String = "@BillingWarning"
                Public Const BILLING_WARNING_LEVEL As String = "@BillingWarningLevel"
                Public Const BILLING_WARNING_MESSAGE As String = "@BillingWarningMessage"
                Public Const BILLING_ORDER_REFERENCE As String = "@BillingOrderReference"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceModelMeterChargeBreak].
        ''' </summary>
        Public Class MERGE_SERVICE_MODEL_METER_CHARGE_BREAK
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceModelMeterChargeBreak]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Same shape as the other charge break merges, with the model meter key as parent.
                ''' </summary>
                Public Const SERVICE_MODEL_METER_CHARGE_BREAK_ID As String = "@ServiceModelMeterChargeBreakId"
                Public Const SERVICE_MODEL_METER_ID As String = "@ServiceModelMeterId"
                Public Const SORT_ORDER As String = "@SortOrder"
                Public Const QUANTITY As String = "@Quantity"
                Public Const CHARGE As String = "@Charge"
                Public Const VARIANCE As String = "@Variance"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceModelContract].
        ''' </summary>
        Public Class DELETE_SERVICE_MODEL_CONTRACT
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceModelContract]"

            Public Class PARAMETERS
                Public Const SERVICE_MODEL_CONTRACT_ID As String = "@ServiceModelContractId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeServiceModelContract].
        ''' </summary>
        Public Class MERGE_SERVICE_MODEL_CONTRACT
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceModelContract]"

            Public Class PARAMETERS
                Public Const SERVICE_MODEL_CONTRACT_ID As String = "@ServiceModelContractId"
                Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                Public Const CONTRACT_ID As String = "@ContractId"
                Public Const MONTHS As String = "@Months"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteMeterBilling].
        ''' </summary>
        Public Class DELETE_METER_BILLING
            Public Const ROUTINE_NAME As String = "[sv].[deleteMeterBilling]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Meter billing, servicing and reading each have a header and lines, and every
                ''' level has a delete routine keyed by its own id.
                ''' </summary>
                Public Const METER_BILLING_ID As String = "@MeterBillingId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteMeterBillingLine].
        ''' </summary>
        Public Class DELETE_METER_BILLING_LINE
            Public Const ROUTINE_NAME As String = "[sv].[deleteMeterBillingLine]"

            Public Class PARAMETERS
                Public Const METER_BILLING_LINE_ID As String = "@MeterBillingLineId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteMeterServicing].
        ''' </summary>
        Public Class DELETE_METER_SERVICING
            Public Const ROUTINE_NAME As String = "[sv].[deleteMeterServicing]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Servicing header delete.
                ''' </summary>
                Public Const METER_SERVICING_ID As String = "@MeterServicingId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteMeterServicingLine].
        ''' </summary>
        Public Class DELETE_METER_SERVICING_LINE
            Public Const ROUTINE_NAME As String = "[sv].[deleteMeterServicingLine]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Servicing line delete.
                ''' </summary>
                Public Const METER_SERVICING_LINE_ID As String = "@MeterServicingLineId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteMeterReading].
        ''' </summary>
        Public Class DELETE_METER_READING
            Public Const ROUTINE_NAME As String = "[sv].[deleteMeterReading]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Reading header delete.
                ''' </summary>
                Public Const METER_READING_ID As String = "@MeterReadingId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteMeterReadingLine].
        ''' </summary>
        Public Class DELETE_METER_READING_LINE
            Public Const ROUTINE_NAME As String = "[sv].[deleteMeterReadingLine]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Reading line delete.
                ''' </summary>
                Public Const METER_READING_LINE_ID As String = "@MeterReadingLineId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[addServiceItemMeterReading].
        ''' </summary>
        Public Class ADD_SERVICE_ITEM_METER_READING
            Public Const ROUTINE_NAME As String = "[sv].[addServiceItemMeterReading]"

            Public Class PARAMETERS
                Public Const SERVICE_ITEM_METER_READING_ID As String = "@ServiceItemMeterReadingId"
                Public Const SERVICE_ITEM_METER_ID As String = "@ServiceItemMeterId"
                Public Const DESCRIPTION As String = "@Description"
                Public Const REFERENCE As String = "@Reference"
                ''' <summary>
                ''' IS_INITIAL_READING and IS_ESTIMATED_READING are two separate Is… values.
                ''' MERGE_INITIAL_SERVICE_ITEM_METER_READING is a separate routine with a shorter
                ''' list.
                ''' </summary>
                Public Const IS_INITIAL_READING As String = "@IsInitialReading"
                Public Const READING_DATE As String = "@ReadingDate"
                Public Const READING As String = "@Reading"
                ''' <summary>
                ''' The reading line and billing line ids match by name the keys of
                ''' TABLES.METER_READING_LINE and TABLES.METER_BILLING_LINE. There is no servicing
                ''' line id parameter.
                ''' </summary>
                Public Const METER_READING_LINE_ID As String = "@MeterReadingLineId"
                Public Const METER_BILLING_LINE_ID As String = "@MeterBillingLineId"
                ''' <summary>
                ''' Billing and service readings and their dates are passed separately from READING
                ''' and READING_DATE, so one row carries up to three reading values.
                ''' </summary>
                Public Const BILLING_READING_DATE As String = "@BillingReadingDate"
                Public Const BILLING_READING As String = "@BillingReading"
                Public Const SERVICE_READING_DATE As String = "@ServiceReadingDate"
                Public Const SERVICE_READING As String = "@ServiceReading"
                Public Const IS_ESTIMATED_READING As String = "@IsEstimatedReading"
                Public Const USER_NAME As String = "@UserName"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getMeterBillingLineDetail].
        ''' </summary>
        Public Class GET_METER_BILLING_LINE_DETAIL
            Public Const ROUTINE_NAME As String = "[sv].[getMeterBillingLineDetail]"

            Public Class PARAMETERS
                Public Const METER_BILLING_LINE_ID As String = "@MeterBillingLineId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getMeterBilling].
        ''' </summary>
        Public Class GET_METER_BILLING
            Public Const ROUTINE_NAME As String = "[sv].[getMeterBilling]"

            Public Class PARAMETERS
                Public Const METER_BILLING_ID As String = "@MeterBillingId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getMeterServicing].
        ''' </summary>
        Public Class GET_METER_SERVICING
            Public Const ROUTINE_NAME As String = "[sv].[getMeterServicing]"

            Public Class PARAMETERS
                Public Const METER_SERVICING_ID As String = "@MeterServicingId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[calculateMeterBilling].
        ''' </summary>
        Public Class CALCULATE_METER_BILLING
            Public Const ROUTINE_NAME As String = "[sv].[calculateMeterBilling]"

            Public Class PARAMETERS
                Public Const METER_BILLING_TO As String = "@MeterBillingTo"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[calculateMeterServicing].
        ''' </summary>
        Public Class CALCULATE_METER_SERVICING
            Public Const ROUTINE_NAME As String = "[sv].[calculateMeterServicing]"

            Public Class PARAMETERS
                Public Const METER_SERVICING_TO As String = "@MeterServicingTo"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getMeterReading].
        ''' </summary>
        Public Class GET_METER_READING
            Public Const ROUTINE_NAME As String = "[sv].[getMeterReading]"

            Public Class PARAMETERS
                Public Const METER_READING_ID As String = "@MeterReadingId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeInitialServiceItemMeterReading].
        ''' </summary>
        Public Class MERGE_INITIAL_SERVICE_ITEM_METER_READING
            Public Const ROUTINE_NAME As String = "[sv].[mergeInitialServiceItemMeterReading]"

            Public Class PARAMETERS
                Public Const SERVICE_ITEM_METER_ID As String = "@ServiceItemMeterId"
                Public Const READING_DATE As String = "@ReadingDate"
                Public Const READING As String = "@Reading"
                Public Const USER_NAME As String = "@UserName"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[updateBillingMeterWarning].
        ''' </summary>
        Public Class UPDATE_METER_BILLING_WARNING
            ''' <summary>
            ''' In the routine name the words run as BillingMeter, unlike the constant name, so
            ''' search the database by the value rather than by the constant.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[sv].[updateBillingMeterWarning]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Takes the billing header key. Warning columns are listed on
                ''' TABLES.METER_BILLING_LINE and TABLES.SERVICE_ITEM_METER, not on
                ''' TABLES.METER_BILLING.
                ''' </summary>
                Public Const METER_BILLING_ID As String = "@MeterBillingId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeMeterBilling].
        ''' </summary>
        Public Class MERGE_METER_BILLING
            Public Const ROUTINE_NAME As String = "[sv].[mergeMeterBilling]"

            ''' <summary>
            ''' Parameters match TABLES.METER_BILLING except AuditNo, the created columns and
            ''' RecordStamp. The servicing header merge has the same shape with Servicing in place
            ''' of Billing.
            ''' </summary>
            Public Class PARAMETERS
                Public Const METER_BILLING_ID As String = "@MeterBillingId"
                Public Const METER_BILLING_NUMBER As String = "@MeterBillingNumber"
                Public Const USER_ID As String = "@UserId"
                Public Const IS_POSTED As String = "@IsPosted"
                Public Const METER_BILLING_TO As String = "@MeterBillingTo"
                Public Const DESCRIPTION As String = "@Description"
                Public Const NOTES As String = "@Notes"
                Public Const BATCH_NO As String = "@BatchNo"
                Public Const SEQUENCE_NO As String = "@SequenceNo"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeMeterBillingLine].
        ''' </summary>
        Public Class MERGE_METER_BILLING_LINE
            Public Const ROUTINE_NAME As String = "[sv].[mergeMeterBillingLine]"

            Public Class PARAMETERS
                Public Const METER_BILLING_LINE_ID As String = "@MeterBillingLineId"
                Public Const METER_BILLING_ID As String = "@MeterBillingId"
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const SERVICE_ITEM_METER_ID As String = "@ServiceItemMeterId"
                Public Const LINE_NO As String = "@LineNo"
                Public Const DESCRIPTION As String = "@Description"
                Public Const CUSTOMER_ID As String = "@CustomerId"
                ''' <summary>
                ''' Charge values come in several forms here (per quantity, minimum, charge, actual
                ''' and due) plus a cost per quantity. Each is its own parameter and its own column.
                ''' </summary>
                Public Const CHARGE_PER_QUANTITY As String = "@ChargePerQuantity"
                Public Const MINIMUM_CHARGE As String = "@MinimumCharge"
                Public Const CHARGE As String = "@Charge"
                Public Const DUE_DATE As String = "@DueDate"
                ''' <summary>
                ''' IS_WARNING, IS_WARNING_FROM_LEVEL, WARNING_LEVEL and WARNING_MESSAGE recur
                ''' unchanged in MERGE_METER_SERVICING_LINE.
                ''' </summary>
                Public Const IS_WARNING As String = "@IsWarning"
                Public Const IS_WARNING_FROM_LEVEL As String = "@IsWarningFromLevel"
                Public Const WARNING_LEVEL As String = "@WarningLevel"
                Public Const WARNING_MESSAGE As String = "@WarningMessage"
                Public Const READING As String = "@Reading"
                Public Const READING_DATE As String = "@ReadingDate"
                Public Const COST_PER_QUANTITY As String = "@CostPerQuantity"
                Public Const ESTIMATED_READING As String = "@EstimatedReading"
                Public Const INVOICE As String = "@Invoice"
                Public Const LAST_BILLING_READING As String = "@LastBillingReading"
                Public Const LAST_BILLING_READING_DATE As String = "@LastBillingReadingDate"
                Public Const ACTUAL_CHARGE As String = "@ActualCharge"
                Public Const DUE_CHARGE As String = "@DueCharge"
                Public Const NOTES As String = "@Notes"
                Public Const USER_NAME As String = "@UserName"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[updateServiceMeterWarning].
        ''' </summary>
        Public Class UPDATE_METER_SERVICE_WARNING
            ''' <summary>
            ''' In the routine name the words run as ServiceMeter, unlike the constant name, so
            ''' search the database by the value rather than by the constant.
            ''' </summary>
            Public Const ROUTINE_NAME As String = "[sv].[updateServiceMeterWarning]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Takes the servicing header key, as the billing warning routine takes its header
                ''' key.
                ''' </summary>
                Public Const METER_SERVICING_ID As String = "@MeterServicingId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeMeterServicing].
        ''' </summary>
        Public Class MERGE_METER_SERVICING
            Public Const ROUTINE_NAME As String = "[sv].[mergeMeterServicing]"

            Public Class PARAMETERS
                Public Const METER_SERVICING_ID As String = "@MeterServicingId"
                Public Const METER_SERVICING_NUMBER As String = "@MeterServicingNumber"
                Public Const USER_ID As String = "@UserId"
                Public Const IS_POSTED As String = "@IsPosted"
                Public Const METER_SERVICING_TO As String = "@MeterServicingTo"
                Public Const DESCRIPTION As String = "@Description"
                Public Const NOTES As String = "@Notes"
                Public Const BATCH_NO As String = "@BatchNo"
                Public Const SEQUENCE_NO As String = "@SequenceNo"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeMeterServicingLine].
        ''' </summary>
        Public Class MERGE_METER_SERVICING_LINE
            Public Const ROUTINE_NAME As String = "[sv].[mergeMeterServicingLine]"

            Public Class PARAMETERS
                Public Const METER_SERVICING_LINE_ID As String = "@MeterServicingLineId"
                Public Const METER_SERVICING_ID As String = "@MeterServicingId"
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const SERVICE_ITEM_METER_ID As String = "@ServiceItemMeterId"
                Public Const LINE_NO As String = "@LineNo"
                Public Const DESCRIPTION As String = "@Description"
                Public Const DUE_DATE As String = "@DueDate"
                Public Const IS_WARNING As String = "@IsWarning"
                Public Const IS_WARNING_FROM_LEVEL As String = "@IsWarningFromLevel"
                Public Const WARNING_LEVEL As String = "@WarningLevel"
                Public Const WARNING_MESSAGE As String = "@WarningMessage"
                Public Const READING As String = "@Reading"
                Public Const READING_DATE As String = "@ReadingDate"
                Public Const ESTIMATED_READING As String = "@EstimatedReading"
                Public Const CREATE_SERVICE_REQUEST As String = "@CreateServiceRequest"
                Public Const LAST_SERVICE_READING As String = "@LastServiceReading"
                Public Const LAST_SERVICE_READING_DATE As String = "@LastServiceReadingDate"
                Public Const NOTES As String = "@Notes"
                Public Const USER_NAME As String = "@UserName"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeMeterReading].
        ''' </summary>
        Public Class MERGE_METER_READING
            Public Const ROUTINE_NAME As String = "[sv].[mergeMeterReading]"

            Public Class PARAMETERS
                Public Const METER_READING_ID As String = "@MeterReadingId"
                Public Const METER_READING_NUMBER As String = "@MeterReadingNumber"
                Public Const USER_ID As String = "@UserId"
                Public Const IS_POSTED As String = "@IsPosted"
                Public Const DESCRIPTION As String = "@Description"
                Public Const BATCH_NO As String = "@BatchNo"
                Public Const SEQUENCE_NO As String = "@SequenceNo"
                Public Const COPY_PREVIOUS_LINES_DESCRIPTION As String = "@CopyPreviousLinesDescription"
                Public Const COPY_PREVIOUS_LINES_REFERENCE As String = "@CopyPreviousLinesReference"
                Public Const COPY_PREVIOUS_LINES_DATE As String = "@CopyPreviousLinesDate"
                Public Const INCREMENT_REFERENCE As String = "@IncrementReference"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[mergeMeterReadingLine].
        ''' </summary>
        Public Class MERGE_METER_READING_LINE
            Public Const ROUTINE_NAME As String = "[sv].[mergeMeterReadingLine]"

            Public Class PARAMETERS
                Public Const METER_READING_LINE_ID As String = "@MeterReadingLineId"
                Public Const METER_READING_ID As String = "@MeterReadingId"
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const SERVICE_ITEM_METER_ID As String = "@ServiceItemMeterId"
                Public Const LINE_NO As String = "@LineNo"
                Public Const REFERENCE As String = "@Reference"
                Public Const DESCRIPTION As String = "@Description"
                Public Const READING As String = "@Reading"
                Public Const READING_DATE As String = "@ReadingDate"
                Public Const NOTES As String = "@Notes"
                Public Const USER_NAME As String = "@UserName"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceItemDeliveryHistory].
        ''' </summary>
        Public Class GET_SERVICE_ITEM_DELIVERY_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceItemDeliveryHistory]"

            Public Class PARAMETERS
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceItemInvoiceHistory].
        ''' </summary>
        Public Class GET_SERVICE_ITEM_INVOICE_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceItemInvoiceHistory]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Item invoice history, with the same three parameters.
                ''' </summary>
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceItemOrderHistory].
        ''' </summary>
        Public Class GET_SERVICE_ITEM_ORDER_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceItemOrderHistory]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Item order history, with the same three parameters.
                ''' </summary>
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceItemQuoteHistory].
        ''' </summary>
        Public Class GET_SERVICE_ITEM_QUOTE_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceItemQuoteHistory]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Item quote history, with the same three parameters.
                ''' </summary>
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceItemRequisitionHistory].
        ''' </summary>
        Public Class GET_SERVICE_ITEM_REQUISITION_HISTORY
            Public Const ROUTINE_NAME As String = "[sv].[getServiceItemRequisitionHistory]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Item requisition history, with the same three parameters.
                ''' </summary>
                Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                Public Const START_DATE As String = "@StartDate"
                Public Const END_DATE As String = "@EndDate"
            End Class
        End Class


        ''' <summary>
        ''' [sv].[mergeServiceJournalLineOffset].
        ''' </summary>
        Public Class MERGE_SERVICE_JOURNAL_LINE_OFFSET
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceJournalLineOffset]"

            Public Class PARAMETERS
                Public Const SERVICE_JOURNAL_LINE_OFFSET_ID As String = "@ServiceJournalLineOffsetId"
                Public Const SERVICE_JOURNAL_LINE_ID As String = "@ServiceJournalLineId"
                Public Const AMOUNT As String = "@Amount"
                Public Const TRANSACTION_ID As String = "@TransactionId"

                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class
        ''' <summary>
        ''' [sv].[mergeServiceJournal].
        ''' </summary>
        Public Class MERGE_SERVICE_JOURNAL
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceJournal]"

            Public Class PARAMETERS
                Public Const SERVICE_JOURNAL_ID As String = "@ServiceJournalId"
                Public Const SERVICE_JOURNAL_NUMBER As String = "@ServiceJournalNumber"
                Public Const COPY_PREVIOUS_LINES_DESCRIPTION As String = "@CopyPreviousLinesDescription"
                Public Const COPY_PREVIOUS_LINES_REFERENCE As String = "@CopyPreviousLinesReference"
                Public Const COPY_PREVIOUS_LINES_DATE As String = "@CopyPreviousLinesDate"
                Public Const INCREMENT_REFERENCE As String = "@IncrementReference"
                Public Const USER_ID As String = "@UserId"
                Public Const IS_POSTED As String = "@IsPosted"
                Public Const DESCRIPTION As String = "@Description"
                Public Const BATCH_NO As String = "@BatchNo"
                Public Const SEQUENCE_NO As String = "@SequenceNo"
                Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        Public Class MERGE_SERVICE_JOURNAL_LINE
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceJournalLine]"

            Public Class PARAMETERS
                Public Const SERVICE_JOURNAL_LINE_ID As String = "@ServiceJournalLineId"
                Public Const SERVICE_JOURNAL_ID As String = "@ServiceJournalId"
                Public Const TRANSACTION_DATE As String = "@TransactionDate"
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const LINE_NO As String = "@LineNo"
                Public Const REFERENCE As String = "@Reference"
                Public Const DESCRIPTION As String = "@Description"
                ''' <summary>
                ''' Debit and credit are two separate values, not one signed amount.
                ''' </summary>
                Public Const DEBIT As String = "@Debit"
                Public Const CREDIT As String = "@Credit"
                Public Const PROJECT_ID As String = "@ProjectId"
                Public Const NOTES As String = "@Notes"
                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class
        End Class

        Public Class MERGE_CUSTOMER_JOURNAL_LINE_OFFSET
            Public Const ROUTINE_NAME As String = "[sv].[mergeServiceJournalLineOffset]"

            Public Class PARAMETERS
                Public Const SERVICE_JOURNAL_LINE_OFFSET_ID As String = "@ServiceJournalLineOffsetId"
                Public Const SERVICE_JOURNAL_LINE_ID As String = "@ServiceJournalLineId"
                Public Const AMOUNT As String = "@Amount"
                Public Const TRANSACTION_ID As String = "@TransactionId"

                Public Const APPLICATION_KEY As String = "@ApplicationKey"
            End Class

        End Class

        ''' <summary>
        ''' [sv].[deleteServiceJournal].
        ''' </summary>
        Public Class DELETE_SERVICE_JOURNAL
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceJournal]"

            Public Class PARAMETERS
                Public Const SERVICE_JOURNAL_ID As String = "@ServiceJournalId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[deleteServiceJournalLine].
        ''' </summary>
        Public Class DELETE_SERVICE_JOURNAL_LINE
            Public Const ROUTINE_NAME As String = "[sv].[deleteServiceJournalLine]"

            Public Class PARAMETERS
                Public Const SERVICE_JOURNAL_LINE_ID As String = "@ServiceJournalLineId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceJournal].
        ''' </summary>
        Public Class GET_SERVICE_JOURNAL
            Public Const ROUTINE_NAME As String = "[sv].[getServiceJournal]"

            Public Class PARAMETERS
                Public Const SERVICE_JOURNAL_ID As String = "@ServiceJournalId"
            End Class
        End Class

        ''' <summary>
        ''' [sv].[getServiceJournalLineOffsets].
        ''' </summary>
        Public Class GET_SERVICE_JOURNAL_LINE_OFFSETS
            Public Const ROUTINE_NAME As String = "[sv].[getServiceJournalLineOffsets]"

            Public Class PARAMETERS
                ''' <summary>
                ''' Takes both the service request and the service journal line keys.
                ''' </summary>
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const SERVICE_JOURNAL_LINE_ID As String = "@ServiceJournalLineId"
            End Class
        End Class

        Public Class GET_SALES_LINE_OFFSETS
            Public Const ROUTINE_NAME As String = "[sv].[getSalesLineOffsets]"

            Public Class PARAMETERS
                Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                Public Const SALES_INVOICE_ID As String = "@SalesInvoiceId"
                Public Const SALES_INVOICE_RATIO As String = "@SalesInvoiceRatio"
                Public Const SALES_TRANSACTION_TYPE As String = "@SalesTransactionType"
            End Class
        End Class


    End Class

    ''' <summary>
    ''' Field values here are bare column names without the @ prefix. Use them to read or write row
    ''' columns, not to bind routine parameters. A column and the parameter that feeds it mostly
    ''' share a name and differ only by that prefix.
    ''' </summary>
    Public Class TABLES

        Public Class SERVICE_QUOTE
            ''' <summary>
            ''' TABLE_NAME values use the same [sv]-qualified, bracketed form as ROUTINE_NAME, so
            ''' they can go into T-SQL text as written. Only FIELDS values are bare.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceQuote]"
            Public Class FIELDS
                ''' <summary>
                ''' CreatedBy, CreatedOn, AuditNo, RecordStamp and CustomFields have no matching
                ''' parameter in MERGE_SERVICE_QUOTE. They can be read by these names but are not
                ''' passed through that routine. The same holds for the created and audit columns of
                ''' the other tables here.
                ''' </summary>
                Public Const SERVICE_QUOTE_ID As String = "ServiceQuoteId"
                Public Const SERVICE_QUOTE_NUMBER As String = "ServiceQuoteNumber"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const SERVICE_QUOTE_STATUS_ID As String = "ServiceQuoteStatusId"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const SERVICE_ITEM_ID As String = "ServiceItemId"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const REFERENCE As String = "Reference"
                Public Const NOTES As String = "Notes"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"

                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                ''' <summary>
                ''' AuditNo is listed for six tables, the ones that also list IsPosted: quote,
                ''' action, meter billing, meter servicing, meter reading and journal.
                ''' </summary>
                Public Const AUDIT_NO As String = "AuditNo"
                Public Const RECORD_STAMP As String = "RecordStamp"
                ''' <summary>
                ''' CustomFields is listed for the quote, quote line, action and action line tables
                ''' and for VIEWS.SERVICE_ACTION_EXPANDED.
                ''' </summary>
                Public Const CUSTOM_FIELDS As String = "CustomFields"
            End Class
        End Class
        Public Class SERVICE_QUOTE_LINE
            ''' <summary>
            ''' The line table lists no created or last-modified columns, unlike its header
            ''' TABLES.SERVICE_QUOTE.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceQuoteLine]"
            Public Class FIELDS
                ''' <summary>
                ''' Quote lines carry SystemExchangeRate beside ExchangeRate and
                ''' ExchangeRateIsFixed, but MERGE_SERVICE_QUOTE_LINE has no parameter for
                ''' SystemExchangeRate. Service action lines have the same arrangement.
                ''' </summary>
                Public Const SERVICE_QUOTE_LINE_ID As String = "ServiceQuoteLineId"
                Public Const SERVICE_QUOTE_ID As String = "ServiceQuoteId"
                Public Const SERVICE_LINE_TYPE_ID As String = "ServiceLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const ASSEMBLY_ID As String = "AssemblyId"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const STAFF_ID As String = "StaffId"
                Public Const SERVICE_ITEM_METER_ID As String = "ServiceItemMeterId"
                Public Const LINE_NO As String = "LineNo"
                Public Const TRANSACTION_NUMBER As String = "TransactionNumber"
                Public Const REFERENCE As String = "Reference"
                Public Const DESCRIPTION As String = "Description"
                Public Const LABOUR_TYPE_ID As String = "LabourTypeId"
                Public Const LABOUR_RATE_ID As String = "LabourRateId"
                Public Const START_DATE_TIME As String = "StartDateTime"
                Public Const END_DATE_TIME As String = "EndDateTime"
                Public Const READING As String = "Reading"
                Public Const READING_DATE As String = "ReadingDate"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                Public Const QUANTITY As String = "Quantity"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const COST As String = "Cost"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const CHARGE As String = "Charge"
                Public Const TAX As String = "Tax"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_COST As String = "ForeignCost"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const CURRENCY_ID As String = "CurrencyId"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                Public Const NOTES As String = "Notes"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const RECORD_STAMP As String = "RecordStamp"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
            End Class
        End Class
        Public Class SERVICE_REQUEST_TEMPLATE
            Public Const TABLE_NAME As String = "[sv].[ServiceRequestTemplate]"
            Public Class FIELDS
                ''' <summary>
                ''' From the key through LastModifiedOn, these columns match the parameters of
                ''' MERGE_SERVICE_REQUEST_TEMPLATE, except the created pair.
                ''' </summary>
                Public Const SERVICE_REQUEST_TEMPLATE_ID As String = "ServiceRequestTemplateId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const SERVICE_ACTION_TEMPLATE_ID As String = "ServiceActionTemplateId"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const REQUEST_TYPE_ID As String = "RequestTypeId"
                Public Const STATUS_ID As String = "StatusId"
                Public Const PRIORITY_ID As String = "PriorityId"
                Public Const AREA_ID As String = "AreaId"
                Public Const DEPARTMENT_ID As String = "DepartmentId"
                Public Const ISSUE As String = "Issue"
                Public Const RESOLUTION As String = "Resolution"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STATMP As String = "RecordStatmp"
            End Class
        End Class
        Public Class REQUEST_TEMPLATE_LINE
            Public Const TABLE_NAME As String = "[sv].[RequestTemplateLine]"
            Public Class FIELDS
                Public Const REQUEST_TEMPLATE_LINE_ID As String = "RequestTemplateLineId"
                ''' <summary>
                ''' The parent key here is RequestTemplateId, while TABLES.SERVICE_REQUEST_TEMPLATE
                ''' names its key ServiceRequestTemplateId. A join or row lookup must use each
                ''' table's own name.
                ''' </summary>
                Public Const REQUEST_TEMPLATE_ID As String = "RequestTemplateId"
                Public Const SERVICE_ACTION_LINE_TYPE_ID As String = "ServiceActionLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const STAFF_ID As String = "StaffId"
                Public Const LABOUR_TYPE_ID As String = "LabourTypeId"
                Public Const LABOUR_RATE_ID As String = "LabourRateId"
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const QUANTITY As String = "Quantity"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const UNIT_CHARGE As String = "UnitCharge"
            End Class
        End Class
        Public Class AREA
            ''' <summary>
            ''' Area, department and request type tables share one column layout: key, Code,
            ''' Description, IsActive, the created and last-modified pairs, and RecordStamp.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[Area]"
            Public Class FIELDS
                Public Const AREA_ID As String = "AreaId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"

                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class DEFAULTS
            Public Const TABLE_NAME As String = "[sv].[Defaults]"
            Public Class FIELDS
                Public Const OPTION_KEY As String = "OptionKey"
                Public Const OPTION_VALUE As String = "OptionValue"

                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class DEPARTMENT
            ''' <summary>
            ''' Same layout as TABLES.AREA, keyed by DepartmentId.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[Department]"
            Public Class FIELDS
                Public Const DEPARTMENT_ID As String = "DepartmentId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"

                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class METER
            Public Const TABLE_NAME As String = "[sv].[Meter]"
            Public Class FIELDS
                ''' <summary>
                ''' Columns match the MERGE_METER parameters, apart from the created columns and
                ''' RecordStamp.
                ''' </summary>
                Public Const METER_ID As String = "MeterId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const METER_TYPE_ID As String = "MeterTypeId"
                Public Const METER_USAGE_ID As String = "MeterUsageId"
                Public Const METER_DIRECTION_ID As String = "MeterDirectionId"
                Public Const QUANTITY_MEASURE As String = "QuantityMeasure"
                Public Const QUANTITY_PRECISION As String = "QuantityPrecision"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const SERVICE_SCHEDULE_ID As String = "ServiceScheduleId"
                Public Const SERVICE_SETTINGS_ENFORCED As String = "ServiceSettingsEnforced"
                Public Const SERVICE_USE_TEMPLATE As String = "ServiceUseTemplate"
                Public Const SERVICE_REQUEST_TEMPLATE_ID As String = "ServiceRequestTemplateId"
                Public Const SERVICE_REQUEST_TYPE_ID As String = "ServiceRequestTypeId"
                Public Const SERVICE_PRIORITY_ID As String = "ServicePriorityId"
                Public Const SERVICE_STATUS_ID As String = "ServiceStatusId"
                Public Const SERVICE_AREA_ID As String = "ServiceAreaId"
                Public Const SERVICE_DEPARTMENT_ID As String = "ServiceDepartmentId"
                Public Const SERVICE_ISSUE As String = "ServiceIssue"
                Public Const BILLING_SCHEDULE_ID As String = "BillingScheduleId"
                Public Const BILLING_SETTINGS_ENFORCED As String = "BillingSettingsEnforced"
                Public Const BILLING_MINIMUM_CHARGE As String = "BillingMinimumCharge"
                Public Const BILLING_REPORTING_UNIT_COST As String = "BillingReportingUnitCost"
                Public Const BILLING_CHARGE As String = "BillingCharge"
                Public Const BILLING_SALES_CONTROL_ID As String = "BillingSalesControlId"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"

                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class METER_CHARGE_BREAK
            ''' <summary>
            ''' The charge break tables, for meters, item meters and model meters, list no
            ''' RecordStamp, unlike OFFSET and most other tables here.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[MeterChargeBreak]"
            Public Class FIELDS
                Public Const METER_CHARGE_BREAK_ID As String = "MeterChargeBreakId"
                Public Const METER_ID As String = "MeterId"
                Public Const SORT_ORDER As String = "SortOrder"
                Public Const QUANTITY As String = "Quantity"
                Public Const CHARGE As String = "Charge"
                Public Const VARIANCE As String = "Variance"

            End Class
        End Class
        Public Class OFFSET
            Public Const TABLE_NAME As String = "[sv].[Offset]"
            Public Class FIELDS
                Public Const OFFSET_ID As String = "OffsetId"
                Public Const TRANSACTION_ID1 As String = "TransactionId1"
                Public Const TRANSACTION_ID2 As String = "TransactionId2"
                Public Const QUANTITY As String = "Quantity"
                Public Const OFFSET_DATE As String = "OffsetDate"
                Public Const USER_NAME As String = "UserName"
                ''' <summary>
                ''' EntryTime is a column with no ADD_OFFSET parameter.
                ''' TABLES.SERVICE_ITEM_METER_READING also lists an EntryTime column with no
                ''' matching parameter.
                ''' </summary>
                Public Const ENTRY_TIME As String = "EntryTime"

                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class REQUEST_TYPE
            ''' <summary>
            ''' Same layout as TABLES.AREA, keyed by RequestTypeId.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[RequestType]"
            Public Class FIELDS
                Public Const REQUEST_TYPE_ID As String = "RequestTypeId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"

                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class SERVICE_ACTION
            ''' <summary>
            ''' Action header columns. VIEWS.SERVICE_ACTION_EXPANDED lists the same names plus
            ''' HasDocument.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceAction]"
            Public Class FIELDS
                Public Const SERVICE_ACTION_ID As String = "ServiceActionId"
                Public Const SERVICE_ACTION_NUMBER As String = "ServiceActionNumber"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const REFERENCE As String = "Reference"
                Public Const NOTES As String = "Notes"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"

                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const AUDIT_NO As String = "AuditNo"
                Public Const RECORD_STAMP As String = "RecordStamp"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
            End Class
        End Class
        Public Class SERVICE_ACTION_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[sv].[ServiceActionExtendedProperty]"
            Public Class FIELDS
                ''' <summary>
                ''' Five extended property tables, for action, action line, item, model and request,
                ''' each list ObjectId alone.
                ''' </summary>
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class
        Public Class SERVICE_ACTION_LINE
            ''' <summary>
            ''' RecordStamp and CustomFields are listed here but not passed to
            ''' MERGE_SERVICE_ACTION_LINE.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceActionLine]"
            Public Class FIELDS
                Public Const SERVICE_ACTION_LINE_ID As String = "ServiceActionLineId"
                Public Const SERVICE_ACTION_ID As String = "ServiceActionId"
                Public Const SERVICE_ACTION_LINE_TYPE_ID As String = "ServiceActionLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const ASSEMBLY_ID As String = "AssemblyId"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const STAFF_ID As String = "StaffId"
                Public Const SERVICE_ITEM_METER_ID As String = "ServiceItemMeterId"
                Public Const LINE_NO As String = "LineNo"
                Public Const TRANSACTION_NUMBER As String = "TransactionNumber"
                Public Const REFERENCE As String = "Reference"
                Public Const DESCRIPTION As String = "Description"
                Public Const LABOUR_TYPE_ID As String = "LabourTypeId"
                Public Const LABOUR_RATE_ID As String = "LabourRateId"
                Public Const START_DATE_TIME As String = "StartDateTime"
                Public Const END_DATE_TIME As String = "EndDateTime"
                Public Const READING As String = "Reading"
                Public Const READING_DATE As String = "ReadingDate"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                Public Const QUANTITY As String = "Quantity"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const COST As String = "Cost"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const CHARGE As String = "Charge"
                Public Const TAX As String = "Tax"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_COST As String = "ForeignCost"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const CURRENCY_ID As String = "CurrencyId"
                ''' <summary>
                ''' SourceId, SourceLineId and SourceDocumentType are listed after CurrencyId here,
                ''' not after the line type as in the merge parameters. Column order has no effect
                ''' on lookups by name.
                ''' </summary>
                Public Const SOURCE_ID As String = "SourceId"
                Public Const SOURCE_LINE_ID As String = "SourceLineId"
                Public Const SOURCE_DOCUMENT_TYPE As String = "SourceDocumentType"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                Public Const NOTES As String = "Notes"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const RECORD_STAMP As String = "RecordStamp"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
            End Class
        End Class
        Public Class SERVICE_ACTION_LINE_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[sv].[ServiceActionLineExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class
        Public Class SERVICE_ACTION_TEMPLATE
            ''' <summary>
            ''' Columns match MERGE_SERVICE_ACTION_TEMPLATE apart from the created columns and
            ''' RecordStamp.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceActionTemplate]"
            Public Class FIELDS
                Public Const SERVICE_ACTION_TEMPLATE_ID As String = "ServiceActionTemplateId"
                Public Const SERVICE_ACTION_TEMPLATE_NUMBER As String = "ServiceActionTemplateNumber"
                Public Const DESCRIPTION As String = "Description"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const REFERENCE As String = "Reference"
                Public Const NOTES As String = "Notes"
                Public Const USER_ID As String = "UserId"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"

                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class SERVICE_ACTION_TEMPLATE_LINE
            ''' <summary>
            ''' Template line columns have no UnitOfMeasureFactor, unlike the quote line and action
            ''' line tables.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceActionTemplateLine]"
            Public Class FIELDS
                Public Const SERVICE_ACTION_TEMPLATE_LINE_ID As String = "ServiceActionTemplateLineId"
                Public Const SERVICE_ACTION_TEMPLATE_ID As String = "ServiceActionTemplateId"
                Public Const SERVICE_ACTION_LINE_TYPE_ID As String = "ServiceActionLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const STAFF_ID As String = "StaffId"
                Public Const LINE_NO As String = "LineNo"
                Public Const TRANSACTION_NUMBER As String = "TransactionNumber"
                Public Const REFERENCE As String = "Reference"
                Public Const DESCRIPTION As String = "Description"
                Public Const LABOUR_TYPE_ID As String = "LabourTypeId"
                Public Const LABOUR_RATE_ID As String = "LabourRateId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const QUANTITY As String = "Quantity"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const COST As String = "Cost"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const CHARGE As String = "Charge"
                Public Const TAX As String = "Tax"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const NOTES As String = "Notes"
                Public Const PROJECT_ID As String = "ProjectId"

                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class SERVICE_GROUP
            ''' <summary>
            ''' Group columns, including the four account ids passed by MERGE_SERVICE_GROUP.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceGroup]"
            Public Class FIELDS
                Public Const SERVICE_GROUP_ID As String = "ServiceGroupId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const SALES_ACCOUNT_ID As String = "SalesAccountId"
                Public Const PURCHASES_ACCOUNT_ID As String = "PurchasesAccountId"
                Public Const CLOSING_WIP_ACCOUNT_ID As String = "ClosingWIPAccountId"
                Public Const BALANCE_SHEET_WIP_ACCOUNT_ID As String = "BalanceSheetWIPAccountId"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"

                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class SERVICE_ITEM
            ''' <summary>
            ''' Item columns. VIEWS.SERVICE_ITEM_EXPANDED and VIEWS.SERVICE_ITEM_EXPORT repeat most
            ''' of them and add code and description columns for linked records.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceItem]"
            Public Class FIELDS
                Public Const SERVICE_ITEM_ID As String = "ServiceItemId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                Public Const SERVICE_MODEL_ID As String = "ServiceModelId"
                Public Const SERVICE_GROUP_ID As String = "ServiceGroupId"
                Public Const SORT_CODE_ID As String = "SortCodeId"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const INVOICE_CUSTOMER_ID As String = "InvoiceCustomerId"
                Public Const UNIQUE_IDENTIFIER As String = "UniqueIdentifier"
                Public Const SERIAL_NUMBER_ID As String = "SerialNumberId"
                Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                Public Const OUTLOOK_FOLDER As String = "OutlookFolder"
                Public Const NOTES As String = "Notes"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const CONTACT_NAME As String = "ContactName"
                Public Const STREET As String = "Street"
                Public Const SUBURB As String = "Suburb"
                ''' <summary>
                ''' Bracketed only to escape the identifier, as in the parameter classes; the value
                ''' is State.
                ''' </summary>
                Public Const [STATE] As String = "State"
                Public Const POST_CODE As String = "PostCode"
                Public Const COUNTRY As String = "Country"
                Public Const TELEPHONE As String = "Telephone"
                Public Const MOBILE As String = "Mobile"
                Public Const EMAIL_ADDRESS As String = "EmailAddress"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"

                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class SERVICE_ITEM_METER
            Public Const TABLE_NAME As String = "[sv].[ServiceItemMeter]"
            Public Class FIELDS
                ''' <summary>
                ''' No RecordStamp or created and modified columns are listed for this table, unlike
                ''' most tables here.
                ''' </summary>
                Public Const SERVICE_ITEM_METER_ID As String = "ServiceItemMeterId"
                ''' <summary>
                ''' Service and billing column groups here match the MERGE_SERVICE_ITEM_METER
                ''' parameters without their @ prefix.
                ''' </summary>
                Public Const SERVICE_ITEM_ID As String = "ServiceItemId"
                Public Const METER_ID As String = "MeterId"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const SERVICE_START_DATE As String = "ServiceStartDate"
                Public Const SERVICE_NEXT_DUE_DATE As String = "ServiceNextDueDate"
                Public Const SERVICE_EXPIRY_METHOD_ID As String = "ServiceExpiryMethodId"
                Public Const SERVICE_EXPIRY_DATE As String = "ServiceExpiryDate"
                Public Const SERVICE_OCCURRENCES As String = "ServiceOccurrences"
                Public Const SERVICE_REMAINING_OCCURRENCES As String = "ServiceRemainingOccurrences"
                Public Const SERVICE_USE_TEMPLATE As String = "ServiceUseTemplate"
                Public Const SERVICE_REQUEST_TEMPLATE_ID As String = "ServiceRequestTemplateId"
                Public Const SERVICE_REQUEST_TYPE_ID As String = "ServiceRequestTypeId"
                Public Const SERVICE_PRIORITY_ID As String = "ServicePriorityId"
                Public Const SERVICE_STATUS_ID As String = "ServiceStatusId"
                Public Const SERVICE_AREA_ID As String = "ServiceAreaId"
                Public Const SERVICE_DEPARTMENT_ID As String = "ServiceDepartmentId"
                Public Const SERVICE_ISSUE As String = "ServiceIssue"
                Public Const SERVICE_WARNING As String = "ServiceWarning"
                Public Const SERVICE_WARNING_LEVEL As String = "ServiceWarningLevel"
                Public Const SERVICE_WARNING_MESSAGE As String = "ServiceWarningMessage"
                Public Const SERVICE_ORDER_REFERENCE As String = "ServiceOrderReference"
                Public Const BILLING_START_DATE As String = "BillingStartDate"
                Public Const BILLING_NEXT_DUE_DATE As String = "BillingNextDueDate"
                Public Const BILLING_EXPIRY_METHOD_ID As String = "BillingExpiryMethodId"
                Public Const BILLING_EXPIRY_DATE As String = "BillingExpiryDate"
                Public Const BILLING_OCCURRENCES As String = "BillingOccurrences"
                Public Const BILLING_REMAINING_OCCURRENCES As String = "BillingRemainingOccurrences"
                Public Const BILLING_MINIMUM_CHARGE As String = "BillingMinimumCharge"
                Public Const BILLING_REPORTING_UNIT_COST As String = "BillingReportingUnitCost"
                Public Const BILLING_CHARGE As String = "BillingCharge"
                Public Const BILLING_SALES_CONTROL_ID As String = "BillingSalesControlId"
                Public Const BILLING_USE_METER_CHARGE_BREAKS As String = "BillingUseMeterChargeBreaks"
                Public Const BILLING_WARNING As String = "BillingWarning"
                Public Const BILLING_WARNING_LEVEL As String = "BillingWarningLevel"
                Public Const BILLING_WARNING_MESSAGE As String = "BillingWarningMessage"
                Public Const BILLING_ORDER_REFERENCE As String = "BillingOrderReference"
            End Class
        End Class
        Public Class SERVICE_ITEM_METER_CHARGE_BREAK
            Public Const TABLE_NAME As String = "[sv].[ServiceItemMeterChargeBreak]"
            Public Class FIELDS
                ''' <summary>
                ''' Same layout as the other charge break tables, with ServiceItemMeterId as parent.
                ''' </summary>
                Public Const SERVICE_ITEM_METER_CHARGE_BREAK_ID As String = "ServiceItemMeterChargeBreakId"
                Public Const SERVICE_ITEM_METER_ID As String = "ServiceItemMeterId"
                Public Const SORT_ORDER As String = "SortOrder"
                Public Const QUANTITY As String = "Quantity"
                Public Const CHARGE As String = "Charge"
                Public Const VARIANCE As String = "Variance"

            End Class
        End Class
        Public Class SERVICE_ITEM_METER_READING
            Public Const TABLE_NAME As String = "[sv].[ServiceItemMeterReading]"
            Public Class FIELDS
                ''' <summary>
                ''' Columns match the ADD_SERVICE_ITEM_METER_READING parameters, apart from
                ''' EntryTime and RecordStamp.
                ''' </summary>
                Public Const SERVICE_ITEM_METER_READING_ID As String = "ServiceItemMeterReadingId"
                Public Const SERVICE_ITEM_METER_ID As String = "ServiceItemMeterId"
                Public Const REFERENCE As String = "Reference"
                Public Const DESCRIPTION As String = "Description"
                Public Const IS_INITIAL_READING As String = "IsInitialReading"
                Public Const READING_DATE As String = "ReadingDate"
                Public Const READING As String = "Reading"
                Public Const METER_READING_LINE_ID As String = "MeterReadingLineId"
                Public Const METER_BILLING_LINE_ID As String = "MeterBillingLineId"
                Public Const BILLING_READING_DATE As String = "BillingReadingDate"
                Public Const BILLING_READING As String = "BillingReading"
                Public Const SERVICE_READING_DATE As String = "ServiceReadingDate"
                Public Const SERVICE_READING As String = "ServiceReading"
                Public Const IS_ESTIMATED_READING As String = "IsEstimatedReading"
                Public Const USER_NAME As String = "UserName"
                Public Const ENTRY_TIME As String = "EntryTime"

                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class SERVICE_MODEL_METER
            Public Const TABLE_NAME As String = "[sv].[ServiceModelMeter]"
            Public Class FIELDS
                ''' <summary>
                ''' Columns match MERGE_SERVICE_MODEL_METER one for one, with IsActive listed last
                ''' here.
                ''' </summary>
                Public Const SERVICE_MODEL_METER_ID As String = "ServiceModelMeterId"
                Public Const SERVICE_MODEL_ID As String = "ServiceModelId"
                Public Const METER_ID As String = "MeterId"
                Public Const INITIAL_READING As String = "InitialReading"
                Public Const SERVICE_EXPIRY_METHOD_ID As String = "ServiceExpiryMethodId"
                Public Const SERVICE_MONTHS As String = "ServiceMonths"
                Public Const SERVICE_OCCURRENCES As String = "ServiceOccurrences"
                Public Const SERVICE_USE_TEMPLATE As String = "ServiceUseTemplate"
                Public Const SERVICE_REQUEST_TEMPLATE_ID As String = "ServiceRequestTemplateId"
                Public Const SERVICE_REQUEST_TYPE_ID As String = "ServiceRequestTypeId"
                Public Const SERVICE_PRIORITY_ID As String = "ServicePriorityId"
                Public Const SERVICE_STATUS_ID As String = "ServiceStatusId"
                Public Const SERVICE_AREA_ID As String = "ServiceAreaId"
                Public Const SERVICE_DEPARTMENT_ID As String = "ServiceDepartmentId"
                Public Const SERVICE_ISSUE As String = "ServiceIssue"
                Public Const SERVICE_WARNING As String = "ServiceWarning"
                Public Const SERVICE_WARNING_LEVEL As String = "ServiceWarningLevel"
                Public Const SERVICE_WARNING_MESSAGE As String = "ServiceWarningMessage"
                Public Const SERVICE_ORDER_REFERENCE As String = "ServiceOrderReference"
                Public Const BILLING_EXPIRY_METHOD_ID As String = "BillingExpiryMethodId"
                Public Const BILLING_MONTHS As String = "BillingMonths"
                Public Const BILLING_OCCURRENCES As String = "BillingOccurrences"
                Public Const BILLING_MINIMUM_CHARGE As String = "BillingMinimumCharge"
                Public Const BILLING_CHARGE As String = "BillingCharge"
                Public Const BILLING_REPORTING_UNIT_COST As String = "BillingReportingUnitCost"
                Public Const BILLING_SALES_CONTROL_ID As String = "BillingSalesControlId"
                Public Const BILLING_USE_METER_CHARGE_BREAKS As String = "BillingUseMeterChargeBreaks"
                Public Const BILLING_ORDER_REFERENCE As String = "BillingOrderReference"
                Public Const BILLING_WARNING As String = "BillingWarning"
                Public Const BILLING_WARNING_LEVEL As String = "BillingWarningLevel"
                Public Const BILLING_WARNING_MESSAGE As String = "BillingWarningMessage"
                Public Const IS_ACTIVE As String = "IsActive"
            End Class
        End Class
        Public Class SERVICE_MODEL_METER_CHARGE_BREAK
            Public Const TABLE_NAME As String = "[sv].[ServiceModelMeterChargeBreak]"
            Public Class FIELDS
                ''' <summary>
                ''' Same layout as the other charge break tables, with ServiceModelMeterId as
                ''' parent.
                ''' </summary>
                Public Const SERVICE_MODEL_METER_CHARGE_BREAK_ID As String = "ServiceModelMeterChargeBreakId"
                Public Const SERVICE_MODEL_METER_ID As String = "ServiceModelMeterId"
                Public Const SORT_ORDER As String = "SortOrder"
                Public Const QUANTITY As String = "Quantity"
                Public Const CHARGE As String = "Charge"
                Public Const VARIANCE As String = "Variance"

            End Class
        End Class
        Public Class SERVICE_ITEM_CONTRACT
            Public Const TABLE_NAME As String = "[sv].[ServiceItemContract]"
            Public Class FIELDS
                Public Const SERVICE_ITEM_CONTRACT_ID As String = "ServiceItemContractId"
                Public Const SERVICE_ITEM_ID As String = "ServiceItemId"
                Public Const CONTRACT_ID As String = "ContractId"
                Public Const START_DATE As String = "StartDate"
                Public Const END_DATE As String = "EndDate"
            End Class
        End Class
        Public Class SERVICE_ITEM_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[sv].[ServiceItemExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class
        Public Class SERVICE_MODEL
            ''' <summary>
            ''' Model columns, matching MERGE_SERVICE_MODEL apart from the created columns and
            ''' RecordStamp.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceModel]"
            Public Class FIELDS
                Public Const SERVICE_MODEL_ID As String = "ServiceModelId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const REMARKS As String = "Remarks"
                Public Const MAKE As String = "Make"
                ''' <summary>
                ''' Bracketed only to escape the identifier; the value is Year.
                ''' </summary>
                Public Const [YEAR] As String = "Year"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"

                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class SERVICE_MODEL_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[sv].[ServiceModelExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class
        Public Class SERVICE_MODEL_CONTRACT
            ''' <summary>
            ''' Months is the only term column; no start or end date is listed, unlike item
            ''' contracts.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceModelContract]"
            Public Class FIELDS
                Public Const SERVICE_MODEL_CONTRACT_ID As String = "ServiceModelContractId"
                Public Const SERVICE_MODEL_ID As String = "ServiceModelId"
                Public Const CONTRACT_ID As String = "ContractId"
                Public Const MONTHS As String = "Months"
            End Class
        End Class
        Public Class SERVICE_MODEL_BULLETIN
            ''' <summary>
            ''' Bulletin columns list no RecordStamp or audit columns, and the merge routine takes
            ''' none.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceModelBulletin]"
            Public Class FIELDS
                Public Const SERVICE_MODEL_BULLETIN_ID As String = "ServiceModelBulletinId"
                Public Const SERVICE_MODEL_ID As String = "ServiceModelId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const ACTIVATION_DATE As String = "ActivationDate"
                Public Const REMARKS As String = "Remarks"

            End Class
        End Class
        Public Class SERVICE_MODEL_ERROR
            ''' <summary>
            ''' Error columns likewise list no RecordStamp or audit columns.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceModelError]"
            Public Class FIELDS
                Public Const SERVICE_MODEL_ERROR_ID As String = "ServiceModelErrorId"
                Public Const SERVICE_MODEL_ID As String = "ServiceModelId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const ISSUE As String = "Issue"
                Public Const RESOLUTION As String = "Resolution"

            End Class
        End Class
        Public Class SERVICE_MODEL_PRODUCT
            ''' <summary>
            ''' Product links list only the three keys.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceModelProduct]"
            Public Class FIELDS
                Public Const SERVICE_MODEL_PRODUCT_ID As String = "ServiceModelProductId"
                Public Const SERVICE_MODEL_ID As String = "ServiceModelId"
                Public Const PRODUCT_ID As String = "ProductId"
            End Class
        End Class
        Public Class SERVICE_REQUEST
            Public Const TABLE_NAME As String = "[sv].[ServiceRequest]"
            Public Class FIELDS

                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const SERVICE_REQUEST_NUMBER As String = "ServiceRequestNumber"
                Public Const DESCRIPTION As String = "Description"
                Public Const SERVICE_ITEM_ID As String = "ServiceItemId"
                Public Const METER_ID As String = "MeterId"
                Public Const SERVICE_ITEM_METER_ID As String = "ServiceItemMeterId"
                Public Const SERVICE_REQUEST_TEMPLATE_ID As String = "ServiceRequestTemplateId"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const INVOICE_CUSTOMER_ID As String = "InvoiceCustomerId"
                Public Const REQUEST_TYPE_ID As String = "RequestTypeId"
                Public Const STATUS_ID As String = "StatusId"
                Public Const PRIORITY_ID As String = "PriorityId"
                Public Const AREA_ID As String = "AreaId"
                Public Const DEPARTMENT_ID As String = "DepartmentId"
                Public Const ISSUE As String = "Issue"
                Public Const RESOLUTION As String = "Resolution"
                Public Const REFERENCE As String = "Reference"
                Public Const ESTIMATED_CHARGE As String = "EstimatedCharge"
                Public Const CONTACT_NAME As String = "ContactName"
                Public Const STREET As String = "Street"
                Public Const SUBURB As String = "Suburb"
                Public Const [STATE] As String = "State"
                Public Const POST_CODE As String = "PostCode"
                Public Const COUNTRY As String = "Country"
                Public Const TELEPHONE As String = "Telephone"
                Public Const MOBILE As String = "Mobile"
                Public Const EMAIL_ADDRESS As String = "EmailAddress"
                Public Const LOGGED_ON As String = "LoggedOn"
                Public Const STARTED_ON As String = "StartedOn"
                Public Const COMPLETED_ON As String = "CompletedOn"
                Public Const CANCELLED_ON As String = "CancelledOn"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"

                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class SERVICE_REQUEST_EXTENDED_PROPERTY
            Public Const TABLE_NAME As String = "[sv].[ServiceRequestExtendedProperty]"
            Public Class FIELDS
                Public Const OBJECT_ID As String = "ObjectId"
            End Class
        End Class
        Public Class SERVICE_RESOURCE
            ''' <summary>
            ''' No RecordStamp or audit columns are listed for resources.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceResource]"
            Public Class FIELDS
                Public Const SERVICE_RESOURCE_ID As String = "ServiceResourceId"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const STAFF_ID As String = "StaffId"
                Public Const START_DATE_TIME As String = "StartDateTime"
                Public Const END_DATE_TIME As String = "EndDateTime"
                Public Const HOURS As String = "Hours"
                Public Const IS_ACCEPTED As String = "IsAccepted"
                Public Const IS_COMPLETED As String = "IsCompleted"
            End Class
        End Class
        Public Class METER_BILLING
            ''' <summary>
            ''' Billing header columns. The servicing header table below has the same layout with
            ''' Servicing in place of Billing.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[MeterBilling]"
            Public Class FIELDS
                Public Const METER_BILLING_ID As String = "MeterBillingId"
                Public Const METER_BILLING_NUMBER As String = "MeterBillingNumber"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const METER_BILLING_TO As String = "MeterBillingTo"
                Public Const DESCRIPTION As String = "Description"
                Public Const NOTES As String = "Notes"
                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const AUDIT_NO As String = "AuditNo"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class METER_BILLING_LINE
            Public Const TABLE_NAME As String = "[sv].[MeterBillingLine]"
            Public Class FIELDS
                Public Const METER_BILLING_LINE_ID As String = "MeterBillingLineId"
                Public Const METER_BILLING_ID As String = "MeterBillingId"
                Public Const SERVICE_ITEM_ID As String = "ServiceItemId"
                Public Const SERVICE_ITEM_METER_ID As String = "ServiceItemMeterId"
                Public Const LINE_NO As String = "LineNo"
                Public Const DESCRIPTION As String = "Description"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const CHARGE_PER_QUANTITY As String = "ChargePerQuantity"
                Public Const MINIMUM_CHARGE As String = "MinimumCharge"
                Public Const CHARGE As String = "Charge"
                Public Const DUE_DATE As String = "DueDate"
                Public Const IS_WARNING As String = "IsWarning"
                Public Const IS_WARNING_FROM_LEVEL As String = "IsWarningFromLevel"
                Public Const WARNING_LEVEL As String = "WarningLevel"
                Public Const WARNING_MESSAGE As String = "WarningMessage"
                Public Const READING As String = "Reading"
                Public Const READING_DATE As String = "ReadingDate"
                Public Const COST_PER_QUANTITY As String = "CostPerQuantity"
                Public Const ESTIMATED_READING As String = "EstimatedReading"
                Public Const INVOICE As String = "Invoice"
                Public Const LAST_BILLING_READING As String = "LastBillingReading"
                Public Const LAST_BILLING_READING_DATE As String = "LastBillingReadingDate"
                Public Const ACTUAL_CHARGE As String = "ActualCharge"
                Public Const DUE_CHARGE As String = "DueCharge"
                Public Const NOTES As String = "Notes"
                ''' <summary>
                ''' SalesInvoiceLineId is a column of both billing and servicing lines, and neither
                ''' line merge takes it.
                ''' </summary>
                Public Const SALES_INVOICE_LINE_ID As String = "SalesInvoiceLineId"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class METER_SERVICING
            ''' <summary>
            ''' Servicing header columns, matching MERGE_METER_SERVICING apart from AuditNo, the
            ''' created columns and RecordStamp.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[MeterServicing]"
            Public Class FIELDS
                Public Const METER_SERVICING_ID As String = "MeterServicingId"
                Public Const METER_SERVICING_NUMBER As String = "MeterServicingNumber"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const METER_SERVICING_TO As String = "MeterServicingTo"
                Public Const DESCRIPTION As String = "Description"
                Public Const NOTES As String = "Notes"
                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const AUDIT_NO As String = "AuditNo"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class METER_SERVICING_LINE
            ''' <summary>
            ''' Servicing line columns, matching MERGE_METER_SERVICING_LINE apart from
            ''' SalesInvoiceLineId and RecordStamp.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[MeterServicingLine]"
            Public Class FIELDS
                Public Const METER_SERVICING_LINE_ID As String = "MeterServicingLineId"
                Public Const METER_SERVICING_ID As String = "MeterServicingId"
                Public Const SERVICE_ITEM_ID As String = "ServiceItemId"
                Public Const SERVICE_ITEM_METER_ID As String = "ServiceItemMeterId"
                Public Const LINE_NO As String = "LineNo"
                Public Const DESCRIPTION As String = "Description"
                Public Const DUE_DATE As String = "DueDate"
                Public Const IS_WARNING As String = "IsWarning"
                Public Const IS_WARNING_FROM_LEVEL As String = "IsWarningFromLevel"
                Public Const WARNING_LEVEL As String = "WarningLevel"
                Public Const WARNING_MESSAGE As String = "WarningMessage"
                Public Const READING As String = "Reading"
                Public Const READING_DATE As String = "ReadingDate"
                Public Const ESTIMATED_READING As String = "EstimatedReading"
                Public Const CREATE_SERVICE_REQUEST As String = "CreateServiceRequest"
                Public Const LAST_SERVICE_READING As String = "LastServiceReading"
                Public Const LAST_SERVICE_READING_DATE As String = "LastServiceReadingDate"
                Public Const NOTES As String = "Notes"
                Public Const SALES_INVOICE_LINE_ID As String = "SalesInvoiceLineId"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class METER_READING
            ''' <summary>
            ''' Reading header columns, including the copy and increment settings that
            ''' MERGE_METER_READING passes.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[MeterReading]"
            Public Class FIELDS
                Public Const METER_READING_ID As String = "MeterReadingId"
                Public Const METER_READING_NUMBER As String = "MeterReadingNumber"
                Public Const COPY_PREVIOUS_LINES_DESCRIPTION As String = "CopyPreviousLinesDescription"
                Public Const COPY_PREVIOUS_LINES_REFERENCE As String = "CopyPreviousLinesReference"
                Public Const COPY_PREVIOUS_LINES_DATE As String = "CopyPreviousLinesDate"
                Public Const INCREMENT_REFERENCE As String = "IncrementReference"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const DESCRIPTION As String = "Description"
                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const AUDIT_NO As String = "AuditNo"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class METER_READING_LINE
            ''' <summary>
            ''' Reading line columns, matching MERGE_METER_READING_LINE apart from RecordStamp.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[MeterReadingLine]"
            Public Class FIELDS
                Public Const METER_READING_LINE_ID As String = "MeterReadingLineId"
                Public Const METER_READING_ID As String = "MeterReadingId"
                Public Const SERVICE_ITEM_ID As String = "ServiceItemId"
                Public Const SERVICE_ITEM_METER_ID As String = "ServiceItemMeterId"
                Public Const LINE_NO As String = "LineNo"
                Public Const REFERENCE As String = "Reference"
                Public Const DESCRIPTION As String = "Description"
                Public Const READING As String = "Reading"
                Public Const READING_DATE As String = "ReadingDate"
                Public Const NOTES As String = "Notes"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class
        Public Class SERVICE_JOURNAL
            ''' <summary>
            ''' Journal header columns. The copy and increment values passed to
            ''' MERGE_SERVICE_JOURNAL are not among them.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceJournal]"
            Public Class FIELDS
                Public Const SERVICE_JOURNAL_ID As String = "ServiceJournalId"
                Public Const SERVICE_JOURNAL_NUMBER As String = "ServiceJournalNumber"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const DESCRIPTION As String = "Description"
                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const AUDIT_NO As String = "AuditNo"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

        Public Class SERVICE_JOURNAL_LINE
            ''' <summary>
            ''' Journal line columns, followed by four descriptive names covered by the note below.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceJournalLine]"
            Public Class FIELDS
                Public Const SERVICE_JOURNAL_LINE_ID As String = "ServiceJournalLineId"
                Public Const SERVICE_JOURNAL_ID As String = "ServiceJournalId"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const LINE_NO As String = "LineNo"
                Public Const REFERENCE As String = "Reference"
                Public Const DESCRIPTION As String = "Description"
                Public Const DEBIT As String = "Debit"
                Public Const CREDIT As String = "Credit"
                Public Const NOTES As String = "Notes"
                ''' <summary>
                ''' Besides its own columns, this list names ServiceRequestNumber,
                ''' ServiceRequestDescription, ServiceItemCode and ServiceItemDescription.
                ''' MERGE_SERVICE_JOURNAL_LINE takes none of them, so they can be read by these
                ''' names but are not set through that routine.
                ''' </summary>
                Public Const SERVICE_REQUEST_NUMBER As String = "ServiceRequestNumber"
                Public Const SERVICE_REQUEST_DESCRIPTION As String = "ServiceRequestDescription"
                Public Const SERVICE_ITEM_CODE As String = "ServiceItemCode"
                Public Const SERVICE_ITEM_DESCRIPTION As String = "ServiceItemDescription"
                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

        Public Class SERVICE_JOURNAL_LINE_OFFSET
            ''' <summary>
            ''' Offset columns, matching MERGE_SERVICE_JOURNAL_LINE_OFFSET apart from RecordStamp.
            ''' </summary>
            Public Const TABLE_NAME As String = "[sv].[ServiceJournalLineOffset]"
            Public Class FIELDS
                Public Const SERVICE_JOURNAL_LINE_OFFSET_ID As String = "ServiceJournalLineOffsetId"
                Public Const SERVICE_JOURNAL_LINE_ID As String = "ServiceJournalLineId"
                Public Const AMOUNT As String = "Amount"
                Public Const TRANSACTION_ID As String = "TransactionId"

                Public Const RECORD_STAMP As String = "RecordStamp"
            End Class
        End Class

    End Class

    ''' <summary>
    ''' Views expose VIEW_NAME rather than TABLE_NAME. Their FIELDS are bare column names as in
    ''' TABLES, and many views add Code and Description columns for the ids they carry.
    ''' </summary>
    Public Class VIEWS

        Public Class DEFAULTS_EXPANDED
            Public Const VIEW_NAME As String = "[sv].[DefaultsExpanded]"
            Public Class FIELDS
                ''' <summary>
                ''' This view presents each setting as its own column. The Defaults table lists only
                ''' OptionKey, OptionValue and RecordStamp.
                ''' </summary>
                Public Const RETRIEVE_DATE As String = "RetrieveDate"
                Public Const SHOW_POSTING_SCREEN As String = "ShowPostingScreen"
                Public Const INCLUDED_PICTURES As String = "IncludedPictures"
                Public Const PROCESSABLE_INVOICE_STATUS As String = "ProcessableInvoiceStatus"
                Public Const AFTER_INVOICE_STATUS As String = "AfterInvoiceStatus"
                Public Const PROJECT_LEVEL As String = "ProjectLevel"
                Public Const FORCE_PROJECT As String = "ForceProject"
                ''' <summary>
                ''' The columns from RequestRequestType to RequestDepartment name the same five
                ''' request fields that MERGE_SERVICE_REQUEST takes as type, area, status, priority
                ''' and department ids.
                ''' </summary>
                Public Const REQUEST_REQUEST_TYPE As String = "RequestRequestType"
                Public Const REQUEST_AREA As String = "RequestArea"
                Public Const REQUEST_STATUS As String = "RequestStatus"
                Public Const REQUEST_PRIORITY As String = "RequestPriority"
                Public Const REQUEST_DEPARTMENT As String = "RequestDepartment"
            End Class
        End Class
        Public Class SERVICE_ACTION_EXPANDED
            ''' <summary>
            ''' Same columns as TABLES.SERVICE_ACTION plus HasDocument.
            ''' </summary>
            Public Const VIEW_NAME As String = "[sv].[ServiceActionExpanded]"
            Public Class FIELDS
                Public Const SERVICE_ACTION_ID As String = "ServiceActionId"
                Public Const SERVICE_ACTION_NUMBER As String = "ServiceActionNumber"
                Public Const TRANSACTION_DATE As String = "TransactionDate"
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const REFERENCE As String = "Reference"
                Public Const NOTES As String = "Notes"
                Public Const PROJECT_ID As String = "ProjectId"
                Public Const USER_ID As String = "UserId"
                Public Const IS_POSTED As String = "IsPosted"
                Public Const BATCH_NO As String = "BatchNo"
                Public Const SEQUENCE_NO As String = "SequenceNo"
                Public Const AUDIT_NO As String = "AuditNo"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
                Public Const CUSTOM_FIELDS As String = "CustomFields"
                Public Const HAS_DOCUMENT As String = "HasDocument"
            End Class
        End Class
        Public Class SERVICE_ACTION_LINE_EXPANDED
            Public Const VIEW_NAME As String = "[sv].[ServiceActionLineExpanded]"
            Public Class FIELDS
                ''' <summary>
                ''' The view lists no ServiceItemMeterId, source or ProjectId columns, but it does
                ''' have MeterCode and MeterDescription.
                ''' </summary>
                Public Const SERVICE_ACTION_LINE_ID As String = "ServiceActionLineId"
                Public Const SERVICE_ACTION_ID As String = "ServiceActionId"
                Public Const SERVICE_ACTION_LINE_TYPE_ID As String = "ServiceActionLineTypeId"
                Public Const ACCOUNT_ID As String = "AccountId"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const ASSEMBLY_ID As String = "AssemblyId"
                Public Const SUPPLIER_ID As String = "SupplierId"
                Public Const STAFF_ID As String = "StaffId"
                Public Const LABOUR_TYPE_ID As String = "LabourTypeId"
                Public Const LABOUR_RATE_ID As String = "LabourRateId"
                Public Const LOCATION_ID As String = "LocationId"
                Public Const UNIT_OF_MEASURE_ID As String = "UnitOfMeasureId"
                Public Const TAX_CODE_ID As String = "TaxCodeId"
                Public Const CURRENCY_ID As String = "CurrencyId"
                ''' <summary>
                ''' PartyId has no counterpart in TABLES.SERVICE_ACTION_LINE or in
                ''' MERGE_SERVICE_ACTION_LINE.
                ''' </summary>
                Public Const PARTY_ID As String = "PartyId"
                Public Const LINE_NO As String = "LineNo"
                Public Const TRANSACTION_NUMBER As String = "TransactionNumber"
                Public Const REFERENCE As String = "Reference"
                Public Const DESCRIPTION As String = "Description"
                Public Const START_DATE_TIME As String = "StartDateTime"
                Public Const END_DATE_TIME As String = "EndDateTime"
                Public Const READING As String = "Reading"
                Public Const READING_DATE As String = "ReadingDate"
                Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                Public Const QUANTITY As String = "Quantity"
                Public Const UNIT_COST As String = "UnitCost"
                Public Const COST As String = "Cost"
                Public Const UNIT_CHARGE As String = "UnitCharge"
                Public Const CHARGE As String = "Charge"
                Public Const TAX As String = "Tax"
                Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                Public Const FOREIGN_COST As String = "ForeignCost"
                Public Const FOREIGN_TAX As String = "ForeignTax"
                Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                Public Const EXCHANGE_RATE As String = "ExchangeRate"
                Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                Public Const NOTES As String = "Notes"
                ''' <summary>
                ''' Each linked id gets a Code and Description pair. For the tax code this gives
                ''' TaxCodeCode and TaxCodeDescription.
                ''' </summary>
                Public Const ACCOUNT_CODE As String = "AccountCode"
                Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                Public Const PRODUCT_CODE As String = "ProductCode"
                Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                Public Const SUPPLIER_CODE As String = "SupplierCode"
                Public Const SUPPLIER_DESCRIPTION As String = "SupplierDescription"
                Public Const STAFF_CODE As String = "StaffCode"
                Public Const STAFF_DESCRIPTION As String = "StaffDescription"
                Public Const METER_CODE As String = "MeterCode"
                Public Const METER_DESCRIPTION As String = "MeterDescription"
                Public Const LABOUR_TYPE_CODE As String = "LabourTypeCode"
                Public Const LABOUR_TYPE_DESCRIPTION As String = "LabourTypeDescription"
                Public Const LABOUR_RATE_CODE As String = "LabourRateCode"
                Public Const LABOUR_RATE_DESCRIPTION As String = "LabourRateDescription"
                Public Const LOCATION_CODE As String = "LocationCode"
                Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
                Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"
                Public Const TAX_CODE_CODE As String = "TaxCodeCode"
                Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
                Public Const CURRENCY_CODE As String = "CurrencyCode"
                Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
            End Class
        End Class
        Public Class SERVICE_ITEM_EXPANDED
            Public Const VIEW_NAME As String = "[sv].[ServiceItemExpanded]"
            Public Class FIELDS
                ''' <summary>
                ''' No SortCodeId, ServiceModelId or SerialNumberId is listed, though SortCodeCode
                ''' and ModelCode are.
                ''' </summary>
                Public Const SERVICE_ITEM_ID As String = "ServiceItemId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                Public Const SERVICE_GROUP_ID As String = "ServiceGroupId"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const INVOICE_CUSTOMER_ID As String = "InvoiceCustomerId"
                Public Const UNIQUE_IDENTIFIER As String = "UniqueIdentifier"
                Public Const NOTES As String = "Notes"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const CONTACT_NAME As String = "ContactName"
                Public Const MOBILE As String = "Mobile"
                Public Const TELEPHONE As String = "Telephone"
                Public Const EMAIL_ADDRESS As String = "EmailAddress"
                Public Const STREET As String = "Street"
                Public Const SUBURB As String = "Suburb"
                Public Const [STATE] As String = "State"
                ''' <summary>
                ''' The value is Postcode, while TABLES.SERVICE_ITEM and VIEWS.SERVICE_ITEM_EXPORT
                ''' use PostCode. Code that matches column names with exact case must use the
                ''' constant of the class being read.
                ''' </summary>
                Public Const POSTCODE As String = "Postcode"
                Public Const COUNTRY As String = "Country"
                Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                Public Const OUTLOOK_FOLDER As String = "OutlookFolder"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"

                ''' <summary>
                ''' Code and description columns for linked records follow the item columns.
                ''' </summary>
                Public Const SERVICE_GROUP_CODE As String = "ServiceGroupCode"
                Public Const SERVICE_GROUP_DESCRIPTION As String = "ServiceGroupDescription"
                Public Const CUSTOMER_CODE As String = "CustomerCode"
                Public Const CUSTOMER_NAME As String = "CustomerName"
                Public Const INVOICE_CUSTOMER_CODE As String = "InvoiceCustomerCode"
                Public Const INVOICE_CUSTOMER_NAME As String = "InvoiceCustomerName"
                Public Const PRODUCT_CODE As String = "ProductCode"
                Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                Public Const FIXED_ASSET_CODE As String = "FixedAssetCode"
                Public Const FIXED_ASSET_DESCRIPTION As String = "FixedAssetDescription"
                Public Const SORT_CODE_CODE As String = "SortCodeCode"
                Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                Public Const MODEL_CODE As String = "ModelCode"
                Public Const MODEL_DESCRIPTION As String = "ModelDescription"
                Public Const HAS_DOCUMENT As String = "HasDocument"
            End Class
        End Class
        Public Class SERVICE_ITEM_EXPORT
            Public Const VIEW_NAME As String = "[sv].[ServiceItemExport]"
            Public Class FIELDS
                ''' <summary>
                ''' Lists code, description and id side by side for each linked record. Two column
                ''' names differ from SERVICE_ITEM_EXPANDED: this view uses SortCode where that one
                ''' uses SortCodeCode, and ServiceModelCode where that one uses ModelCode.
                ''' </summary>
                Public Const SERVICE_ITEM_ID As String = "ServiceItemId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                Public Const PRODUCT_CODE As String = "ProductCode"
                Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                Public Const PRODUCT_ID As String = "ProductId"
                Public Const FIXED_ASSET_CODE As String = "FixedAssetCode"
                Public Const FIXED_ASSET_DESCRIPTION As String = "FixedAssetDescription"
                Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                Public Const SERVICE_MODEL_CODE As String = "ServiceModelCode"
                Public Const SERVICE_MODEL_DESCRIPTION As String = "ServiceModelDescription"
                Public Const SERVICE_MODEL_ID As String = "ServiceModelId"
                Public Const SERVICE_GROUP_CODE As String = "ServiceGroupCode"
                Public Const SERVICE_GROUP_DESCRIPTION As String = "ServiceGroupDescription"
                Public Const SERVICE_GROUP_ID As String = "ServiceGroupId"
                Public Const SORT_CODE As String = "SortCode"
                Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                Public Const SORT_CODE_ID As String = "SortCodeId"
                Public Const CUSTOMER_CODE As String = "CustomerCode"
                Public Const CUSTOMER_NAME As String = "CustomerName"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const INVOICE_CUSTOMER_CODE As String = "InvoiceCustomerCode"
                Public Const INVOICE_CUSTOMER_NAME As String = "InvoiceCustomerName"
                Public Const INVOICE_CUSTOMER_ID As String = "InvoiceCustomerId"

                Public Const UNIQUE_IDENTIFIER As String = "UniqueIdentifier"
                Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                Public Const OUTLOOK_FOLDER As String = "OutlookFolder"

                Public Const NOTES As String = "Notes"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const CONTACT_NAME As String = "ContactName"
                Public Const STREET As String = "Street"
                Public Const SUBURB As String = "Suburb"
                Public Const [STATE] As String = "State"
                ''' <summary>
                ''' POST_CODE here has the value PostCode, matching the table, unlike POSTCODE in
                ''' VIEWS.SERVICE_ITEM_EXPANDED.
                ''' </summary>
                Public Const POST_CODE As String = "PostCode"
                Public Const COUNTRY As String = "Country"
                Public Const TELEPHONE As String = "Telephone"
                Public Const MOBILE As String = "Mobile"
                Public Const EMAIL_ADDRESS As String = "EmailAddress"

            End Class
        End Class
        Public Class SERVICE_REQUEST_EXPANDED
            Public Const VIEW_NAME As String = "[sv].[ServiceRequestExpanded]"
            Public Class FIELDS
                ''' <summary>
                ''' No ServiceItemMeterId, MeterId or ServiceRequestTemplateId is listed, though
                ''' MeterCode and MeterDescription are.
                ''' </summary>
                Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
                Public Const SERVICE_REQUEST_NUMBER As String = "ServiceRequestNumber"
                Public Const DESCRIPTION As String = "Description"
                Public Const SERVICE_ITEM_ID As String = "ServiceItemId"
                Public Const CUSTOMER_ID As String = "CustomerId"
                Public Const INVOICE_CUSTOMER_ID As String = "InvoiceCustomerId"
                Public Const REQUEST_TYPE_ID As String = "RequestTypeId"
                Public Const STATUS_ID As String = "StatusId"
                Public Const PRIORITY_ID As String = "PriorityId"
                Public Const AREA_ID As String = "AreaId"
                Public Const DEPARTMENT_ID As String = "DepartmentId"
                Public Const ISSUE As String = "Issue"
                Public Const RESOLUTION As String = "Resolution"
                Public Const REFERENCE As String = "Reference"
                Public Const ESTIMATED_CHARGE As String = "EstimatedCharge"
                Public Const CONTACT_NAME As String = "ContactName"
                Public Const STREET As String = "Street"
                Public Const SUBURB As String = "Suburb"
                Public Const [STATE] As String = "State"
                ''' <summary>
                ''' Postcode differs in case from the PostCode column of TABLES.SERVICE_REQUEST.
                ''' </summary>
                Public Const POSTCODE As String = "Postcode"
                Public Const COUNTRY As String = "Country"
                Public Const TELEPHONE As String = "Telephone"
                Public Const MOBILE As String = "Mobile"
                Public Const EMAIL_ADDRESS As String = "EmailAddress"
                Public Const LOGGED_ON As String = "LoggedOn"
                Public Const STARTED_ON As String = "StartedOn"
                Public Const COMPLETED_ON As String = "CompletedOn"
                Public Const CANCELLED_ON As String = "CancelledOn"
                Public Const CREATED_BY As String = "CreatedBy"
                Public Const CREATED_ON As String = "CreatedOn"
                Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                Public Const RECORD_STAMP As String = "RecordStamp"
                Public Const CUSTOMER_CODE As String = "CustomerCode"
                Public Const CUSTOMER_NAME As String = "CustomerName"
                Public Const INVOICE_CUSTOMER_CODE As String = "InvoiceCustomerCode"
                Public Const INVOICE_CUSTOMER_NAME As String = "InvoiceCustomerName"
                Public Const PRIORITY_CODE As String = "PriorityCode"
                Public Const PRIORITY_DESCRIPTION As String = "PriorityDescription"
                Public Const PRIORITY_SORT_ORDER As String = "PrioritySortOrder"
                Public Const STATUS_CODE As String = "StatusCode"
                Public Const STATUS_DESCRIPTION As String = "StatusDescription"
                ''' <summary>
                ''' OPEN_STATUS_ID and OPEN_STATUS are listed only in this view.
                ''' </summary>
                Public Const OPEN_STATUS_ID As String = "OpenStatusId"
                Public Const OPEN_STATUS As String = "OpenStatus"
                Public Const REQUEST_TYPE_CODE As String = "RequestTypeCode"
                Public Const REQUEST_TYPE_DESCRIPTION As String = "RequestTypeDescription"
                Public Const DEPARTMENT_CODE As String = "DepartmentCode"
                Public Const DEPARTMENT_DESCRIPTION As String = "DepartmentDescription"
                Public Const AREA_CODE As String = "AreaCode"
                Public Const AREA_DESCRIPTION As String = "AreaDescription"
                Public Const SERVICE_ITEM_CODE As String = "ServiceItemCode"
                Public Const SERVICE_ITEM_DESCRIPTION As String = "ServiceItemDescription"
                Public Const UNIQUE_IDENTIFIER As String = "UniqueIdentifier"
                Public Const MODEL_CODE As String = "ModelCode"
                Public Const MODEL_DESCRIPTION As String = "ModelDescription"
                ''' <summary>
                ''' GroupCode and GroupDescription carry no Service prefix, unlike ServiceGroupCode
                ''' in the item views.
                ''' </summary>
                Public Const GROUP_CODE As String = "GroupCode"
                Public Const GROUP_DESCRIPTION As String = "GroupDescription"
                Public Const METER_CODE As String = "MeterCode"
                Public Const METER_DESCRIPTION As String = "MeterDescription"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const HAS_DOCUMENT As String = "HasDocument"
            End Class

        End Class

        Public Class SERVICE_ITEM_CONTRACT_EXPORT
            Public Const VIEW_NAME As String = "[sv].[ServiceItemContractExport]"
            Public Class FIELDS
                Public Const SERVICE_ITEM_CONTRACT_ID As String = "ServiceItemContractId"
                Public Const CODE As String = "Code"
                Public Const SERVICE_ITEM_ID As String = "ServiceItemId"
                ''' <summary>
                ''' ServiceItem and Contract carry no Code suffix and stand beside their Id and
                ''' Description columns.
                ''' </summary>
                Public Const SERVICE_ITEM As String = "ServiceItem"
                Public Const SERVICE_ITEM_DESCRIPTION As String = "ServiceItemDescription"
                Public Const CONTRACT_ID As String = "ContractId"
                Public Const CONTRACT As String = "Contract"
                Public Const CONTRACT_DESCRIPTION As String = "ContractDescription"
                Public Const START_DATE As String = "StartDate"
                Public Const END_DATE As String = "EndDate"
            End Class
        End Class

        Public Class METER_EXPANDED
            ''' <summary>
            ''' Usage, type and direction each appear as an id and as a plain text column. Schedule,
            ''' template, request type, priority, status, area and department each get an id, a code
            ''' and a description.
            ''' </summary>
            Public Const VIEW_NAME As String = "[sv].[MeterExpanded]"
            Public Class FIELDS
                Public Const METER_ID As String = "MeterId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const QUANTITY_MEASURE As String = "QuantityMeasure"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const METER_USAGE_ID As String = "MeterUsageId"
                Public Const METER_USAGE As String = "MeterUsage"
                Public Const METER_TYPE_ID As String = "MeterTypeId"
                Public Const METER_TYPE As String = "MeterType"
                Public Const METER_DIRECTION_ID As String = "MeterDirectionId"
                Public Const METER_DIRECTION As String = "MeterDirection"
                Public Const SERVICE_SCHEDULE_ID As String = "ServiceScheduleId"
                Public Const SERVICE_SCHEDULE_CODE As String = "ServiceScheduleCode"
                Public Const SERVICE_SCHEDULE_DESCRIPTION As String = "ServiceScheduleDescription"
                Public Const SERVICE_SETTINGS_ENFORCED As String = "ServiceSettingsEnforced"
                Public Const SERVICE_USE_TEMPLATE As String = "ServiceUseTemplate"
                Public Const SERVICE_REQUEST_TEMPLATE_ID As String = "ServiceRequestTemplateId"
                Public Const SERVICE_REQUEST_TEMPLATE_CODE As String = "ServiceRequestTemplateCode"
                Public Const SERVICE_REQUEST_TEMPLATE_DESCRIPTION As String = "ServiceRequestTemplateDescription"
                Public Const SERVICE_REQUEST_TYPE_ID As String = "ServiceRequestTypeId"
                Public Const SERVICE_REQUEST_TYPE_CODE As String = "ServiceRequestTypeCode"
                Public Const SERVICE_REQUEST_TYPE_DESCRIPTION As String = "ServiceRequestTypeDescription"
                Public Const SERVICE_PRIORITY_ID As String = "ServicePriorityId"
                Public Const SERVICE_PRIORITY_CODE As String = "ServicePriorityCode"
                Public Const SERVICE_PRIORITY_DESCRIPTION As String = "ServicePriorityDescription"
                Public Const SERVICE_STATUS_ID As String = "ServiceStatusId"
                Public Const SERVICE_STATUS_CODE As String = "ServiceStatusCode"
                Public Const SERVICE_STATUS_DESCRIPTION As String = "ServiceStatusDescription"
                Public Const SERVICE_AREA_ID As String = "ServiceAreaId"
                Public Const SERVICE_AREA_CODE As String = "ServiceAreaCode"
                Public Const SERVICE_AREA_DESCRIPTION As String = "ServiceAreaDescription"
                Public Const SERVICE_DEPARTMENT_ID As String = "ServiceDepartmentId"
                Public Const SERVICE_DEPARTMENT_CODE As String = "ServiceDepartmentCode"
                Public Const SERVICE_DEPARTMENT_DESCRIPTION As String = "ServiceDepartmentDescription"
                Public Const SERVICE_ISSUE As String = "ServiceIssue"
                Public Const BILLING_SCHEDULE_ID As String = "BillingScheduleId"
                Public Const BILLING_SCHEDULE_CODE As String = "BillingScheduleCode"
                Public Const BILLING_SCHEDULE_DESCRIPTION As String = "BillingScheduleDescription"
                Public Const BILLING_SETTINGS_ENFORCED As String = "BillingSettingsEnforced"
                Public Const BILLING_MINIMUM_CHARGE As String = "BillingMinimumCharge"
                Public Const BILLING_CHARGE As String = "BillingCharge"
                Public Const BILLING_REPORTING_UNIT_COST As String = "BillingReportingUnitCost"
                ''' <summary>
                ''' QuantityPrecision sits among the billing columns here, whereas TABLES.METER
                ''' lists it after QuantityMeasure. Order has no effect on lookup by name.
                ''' </summary>
                Public Const QUANTITY_PRECISION As String = "QuantityPrecision"
                Public Const BILLING_SALES_CONTROL_ID As String = "BillingSalesControlId"
                ''' <summary>
                ''' The sales control id is shown with an account code, description and type.
                ''' </summary>
                Public Const BILLING_SALES_CONTROL_ACCOUNT_CODE As String = "BillingSalesControlAccountCode"
                Public Const BILLING_SALES_CONTROL_ACCOUNT_DESCRIPTION As String = "BillingSalesControlAccountDescription"
                Public Const BILLING_SALES_CONTROL_ACCOUNT_TYPE As String = "BillingSalesControlAccountType"
            End Class
        End Class
        Public Class SERVICE_ITEM_METER_EXPANDED
            Public Const VIEW_NAME As String = "[sv].[ServiceItemMeterExpanded]"
            Public Class FIELDS
                ''' <summary>
                ''' Adds ServiceScheduleId and BillingScheduleId with their codes, none of which
                ''' TABLES.SERVICE_ITEM_METER lists.
                ''' </summary>
                Public Const SERVICE_ITEM_ID As String = "ServiceItemId"
                Public Const SERVICE_ITEM_METER_ID As String = "ServiceItemMeterId"
                Public Const METER_ID As String = "MeterId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const METER_TYPE As String = "MeterType"
                Public Const METER_DIRECTION As String = "MeterDirection"
                Public Const METER_USAGE As String = "MeterUsage"
                ''' <summary>
                ''' MeterActive and IsActive are two separate columns.
                ''' </summary>
                Public Const METER_ACTIVE As String = "MeterActive"
                Public Const INITIAL_READING As String = "InitialReading"
                Public Const INITIAL_READING_DATE As String = "InitialReadingDate"
                ''' <summary>
                ''' The initial, last, last billing and last service readings and their dates are
                ''' named only in this view. The ServiceItemMeter table lists none of them.
                ''' </summary>
                Public Const LAST_READING As String = "LastReading"
                Public Const LAST_READING_DATE As String = "LastReadingDate"
                Public Const LAST_BILLING_READING As String = "LastBillingReading"
                Public Const LAST_BILLING_READING_DATE As String = "LastBillingReadingDate"
                Public Const LAST_SERVICE_READING As String = "LastServiceReading"
                Public Const LAST_SERVICE_READING_DATE As String = "LastServiceReadingDate"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const SERVICE_SCHEDULE_ID As String = "ServiceScheduleId"
                Public Const SERVICE_START_DATE As String = "ServiceStartDate"
                Public Const SERVICE_NEXT_DUE_DATE As String = "ServiceNextDueDate"
                Public Const SERVICE_EXPIRY_DATE As String = "ServiceExpiryDate"
                Public Const SERVICE_EXPIRY_METHOD_ID As String = "ServiceExpiryMethodId"
                Public Const SERVICE_OCCURRENCES As String = "ServiceOccurrences"
                Public Const SERVICE_REMAINING_OCCURRENCES As String = "ServiceRemainingOccurrences"
                Public Const SERVICE_USE_TEMPLATE As String = "ServiceUseTemplate"
                Public Const SERVICE_REQUEST_TEMPLATE_ID As String = "ServiceRequestTemplateId"
                Public Const SERVICE_REQUEST_TYPE_ID As String = "ServiceRequestTypeId"
                Public Const SERVICE_PRIORITY_ID As String = "ServicePriorityId"
                Public Const SERVICE_STATUS_ID As String = "ServiceStatusId"
                Public Const SERVICE_AREA_ID As String = "ServiceAreaId"
                Public Const SERVICE_DEPARTMENT_ID As String = "ServiceDepartmentId"
                Public Const SERVICE_ISSUE As String = "ServiceIssue"
                Public Const SERVICE_WARNING As String = "ServiceWarning"
                Public Const SERVICE_WARNING_LEVEL As String = "ServiceWarningLevel"
                Public Const SERVICE_WARNING_MESSAGE As String = "ServiceWarningMessage"
                Public Const SERVICE_ORDER_REFERENCE As String = "ServiceOrderReference"
                Public Const BILLING_SCHEDULE_ID As String = "BillingScheduleId"
                Public Const BILLING_START_DATE As String = "BillingStartDate"
                Public Const BILLING_NEXT_DUE_DATE As String = "BillingNextDueDate"
                Public Const BILLING_EXPIRY_DATE As String = "BillingExpiryDate"
                Public Const BILLING_EXPIRY_METHOD_ID As String = "BillingExpiryMethodId"
                Public Const BILLING_OCCURRENCES As String = "BillingOccurrences"
                Public Const BILLING_REMAINING_OCCURRENCES As String = "BillingRemainingOccurrences"
                Public Const BILLING_MINIMUM_CHARGE As String = "BillingMinimumCharge"
                Public Const BILLING_CHARGE As String = "BillingCharge"
                Public Const BILLING_REPORTING_UNIT_COST As String = "BillingReportingUnitCost"
                Public Const BILLING_SALES_CONTROL_ID As String = "BillingSalesControlId"
                Public Const BILLING_WARNING As String = "BillingWarning"
                Public Const BILLING_WARNING_LEVEL As String = "BillingWarningLevel"
                Public Const BILLING_WARNING_MESSAGE As String = "BillingWarningMessage"
                Public Const BILLING_ORDER_REFERENCE As String = "BillingOrderReference"
                Public Const BILLING_USE_METER_CHARGE_BREAKS As String = "BillingUseMeterChargeBreaks"
                Public Const METER_TYPE_ID As String = "MeterTypeId"
                Public Const METER_USAGE_ID As String = "MeterUsageId"
                Public Const METER_DIRECTION_ID As String = "MeterDirectionId"
                Public Const QUANTITY_MEASURE As String = "QuantityMeasure"
                Public Const QUANTITY_PRECISION As String = "QuantityPrecision"
                Public Const BILLING_SCHEDULE_CODE As String = "BillingScheduleCode"
                Public Const BILLING_SCHEDULE_DESCRIPTION As String = "BillingScheduleDescription"
                Public Const SERVICE_SCHEDULE_CODE As String = "ServiceScheduleCode"
                Public Const SERVICE_SCHEDULE_DESCRIPTION As String = "BillingScheduleDescription"
            End Class
        End Class
        Public Class SERVICE_MODEL_METER_EXPANDED
            Public Const VIEW_NAME As String = "[sv].[ServiceModelMeterExpanded]"
            Public Class FIELDS
                ''' <summary>
                ''' Compared with the item meter view, there are no start, next due, expiry,
                ''' remaining occurrence or last reading columns. Months columns appear instead,
                ''' along with schedule codes but no schedule ids.
                ''' </summary>
                Public Const SERVICE_MODEL_METER_ID As String = "ServiceModelMeterId"
                Public Const SERVICE_MODEL_ID As String = "ServiceModelId"
                Public Const METER_ID As String = "MeterId"
                Public Const CODE As String = "Code"
                Public Const DESCRIPTION As String = "Description"
                Public Const METER_TYPE As String = "MeterType"
                Public Const METER_DIRECTION As String = "MeterDirection"
                Public Const METER_USAGE As String = "MeterUsage"
                Public Const METER_ACTIVE As String = "MeterActive"
                Public Const INITIAL_READING As String = "InitialReading"
                Public Const IS_ACTIVE As String = "IsActive"
                Public Const SERVICE_MONTHS As String = "ServiceMonths"
                Public Const SERVICE_EXPIRY_METHOD_ID As String = "ServiceExpiryMethodId"
                Public Const SERVICE_OCCURRENCES As String = "ServiceOccurrences"
                Public Const SERVICE_USE_TEMPLATE As String = "ServiceUseTemplate"
                Public Const SERVICE_REQUEST_TEMPLATE_ID As String = "ServiceRequestTemplateId"
                Public Const SERVICE_REQUEST_TYPE_ID As String = "ServiceRequestTypeId"
                Public Const SERVICE_PRIORITY_ID As String = "ServicePriorityId"
                Public Const SERVICE_STATUS_ID As String = "ServiceStatusId"
                Public Const SERVICE_AREA_ID As String = "ServiceAreaId"
                Public Const SERVICE_DEPARTMENT_ID As String = "ServiceDepartmentId"
                Public Const SERVICE_ISSUE As String = "ServiceIssue"
                Public Const SERVICE_WARNING As String = "ServiceWarning"
                Public Const SERVICE_WARNING_LEVEL As String = "ServiceWarningLevel"
                Public Const SERVICE_WARNING_MESSAGE As String = "ServiceWarningMessage"
                Public Const SERVICE_ORDER_REFERENCE As String = "ServiceOrderReference"
                Public Const BILLING_MONTHS As String = "BillingMonths"
                Public Const BILLING_EXPIRY_METHOD_ID As String = "BillingExpiryMethodId"
                Public Const BILLING_OCCURRENCES As String = "BillingOccurrences"
                Public Const BILLING_MINIMUM_CHARGE As String = "BillingMinimumCharge"
                Public Const BILLING_CHARGE As String = "BillingCharge"
                Public Const BILLING_REPORTING_UNIT_COST As String = "BillingReportingUnitCost"
                Public Const BILLING_SALES_CONTROL_ID As String = "BillingSalesControlId"
                Public Const BILLING_WARNING As String = "BillingWarning"
                Public Const BILLING_WARNING_LEVEL As String = "BillingWarningLevel"
                Public Const BILLING_WARNING_MESSAGE As String = "BillingWarningMessage"
                Public Const BILLING_ORDER_REFERENCE As String = "BillingOrderReference"
                Public Const BILLING_USE_METER_CHARGE_BREAKS As String = "BillingUseMeterChargeBreaks"
                Public Const METER_TYPE_ID As String = "MeterTypeId"
                Public Const METER_USAGE_ID As String = "MeterUsageId"
                Public Const METER_DIRECTION_ID As String = "MeterDirectionId"
                Public Const QUANTITY_MEASURE As String = "QuantityMeasure"
                Public Const QUANTITY_PRECISION As String = "QuantityPrecision"
                Public Const BILLING_SCHEDULE_CODE As String = "BillingScheduleCode"
                Public Const BILLING_SCHEDULE_DESCRIPTION As String = "BillingScheduleDescription"
                Public Const SERVICE_SCHEDULE_CODE As String = "ServiceScheduleCode"
                Public Const SERVICE_SCHEDULE_DESCRIPTION As String = "ServiceScheduleDescription"
            End Class
        End Class
    End Class
End Class
End Namespace
