Namespace Core.Data.Constants

  ''' <summary>
  ''' Every value in this class is a Const, so it is implicitly Shared and is read as
  ''' CM.TABLES.STAFF.FIELDS.CODE with no instance. .NET copies Const values into each calling
  ''' assembly at compile time. After changing a string here, rebuild every project that uses it, or
  ''' that project keeps sending the old name.
  ''' </summary>
  Public Class CM

#Region "Functions"

    ''' <summary>
    ''' Routines in this group are listed as functions, kept apart from STORED_PROCS. A SQL Server
    ''' function is called from inside a statement, not executed with a stored-procedure command
    ''' type. Put a new routine in the group that matches how the database declares it.
    ''' </summary>
    Public Class FUNCTIONS

      ''' <summary>
      ''' The CHECK_* flags in the reference functions are not a copy of the matching *_ACTIVE
      ''' columns. This function has three checks, while ANALYSIS_CODE has four *_ACTIVE columns.
      ''' Add a flag here only when the function declares it.
      ''' </summary>
      Public Class ANALYSIS_CODE_REFERENCE
        ''' <summary>
        ''' Routine names are written as schema-qualified, bracketed T-SQL identifiers ([cm].[Name])
        ''' and passed to SQL Server as they are. The brackets are part of the value, so keep them
        ''' when adding a routine. A name that collides with a reserved word still resolves.
        ''' </summary>
        Public Const ROUTINE_NAME As String = "[cm].[AnalysisCodeReference]"
        Public Class PARAMETERS
          ''' <summary>
          ''' Parameter values carry the leading @ that SQL Server parameter names require. The
          ''' value is matched against the routine's declared parameter name. The Const name can
          ''' change freely, but the string must stay exactly as the routine declares it.
          ''' </summary>
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
          Public Const CHECK_CUSTOMER As String = "@CheckCustomer"
          Public Const CHECK_SUPPLIER As String = "@CheckSupplier"
          ''' <summary>
          ''' No flag here stands for FixedAssetsActive. A check on the fixed-asset use of an
          ''' analysis code cannot be passed to this function, even though MERGE_ANALYSIS_CODE
          ''' writes that column.
          ''' </summary>
          Public Const CHECK_ACCOUNT As String = "@CheckAccount"
        End Class
      End Class

      Public Class STAFF_REFERENCE
        ''' <summary>
        ''' Routine names mix a leading upper-case letter (StaffReference) with a lower-case get or
        ''' merge prefix (getNextScheduleDate). The case is part of the string sent to SQL Server,
        ''' so copy a new name from the database declaration rather than making it fit a pattern.
        ''' </summary>
        Public Const ROUTINE_NAME As String = "[cm].[StaffReference]"
        Public Class PARAMETERS
          Public Const STAFF_ID As String = "@StaffId"
          Public Const CHECK_JOB As String = "@CheckJob"
          Public Const CHECK_SERVICE As String = "@CheckService"
        End Class
      End Class

      Public Class CONTACT
        Public Const ROUTINE_NAME As String = "[cm].[Contact]"
        Public Class PARAMETERS
          ''' <summary>
          ''' CONTACT_TYPE also goes with GET_CONTACT_DOCUMENT_OPTIONS, DELETE_CONTACT and
          ''' MERGE_CONTACT. GET_EMAIL_CONTACT_LIST takes no contact type.
          ''' </summary>
          Public Const CONTACT_TYPE As String = "@ContactType"
          Public Const PARENT_ID As String = "@ParentId"
        End Class
      End Class

      ''' <summary>
      ''' Both flags line up by name with the CustomerActive and SupplierActive columns of
      ''' DELIVERY_METHOD, and with the two active parameters MERGE_DELIVERY_METHOD writes. Here the
      ''' singular form is used throughout, unlike TRADING_TERM.
      ''' </summary>
      Public Class DELIVERY_METHOD_REFERENCE
        Public Const ROUTINE_NAME As String = "[cm].[DeliveryMethodReference]"
        Public Class PARAMETERS
          Public Const DELIVERY_METHOD_ID As String = "@DeliveryMethodId"
          Public Const CHECK_CUSTOMER As String = "@CheckCustomer"
          Public Const CHECK_SUPPLIER As String = "@CheckSupplier"
        End Class
      End Class

      ''' <summary>
      ''' This routine takes the contact's own id with its type. The CONTACT function takes the
      ''' parent id instead. Passing a ParentId value under CONTACT_ID here binds the wrong key
      ''' without any compile-time error, because both are plain strings.
      ''' </summary>
      Public Class GET_CONTACT_DOCUMENT_OPTIONS
        Public Const ROUTINE_NAME As String = "[cm].[getContactDocumentOptions]"
        Public Class PARAMETERS
          Public Const CONTACT_TYPE As String = "@ContactType"
          Public Const CONTACT_ID As String = "@ContactId"
        End Class
      End Class

      Public Class GET_EXTENDED_PROPERTY_TYPE_DEFINITION
        Public Const ROUTINE_NAME As String = "[cm].[getExtendedPropertyTypeDefinition]"
        Public Class PARAMETERS
          Public Const EXTENDED_PROPERTY_TEMPLATE_ITEM_ID As String = "@ExtendedPropertyTemplateItemId"
        End Class
      End Class

      ''' <summary>
      ''' Only this general routine takes CHECK_CHARGE_IMMEDIATE. The monthly, weekly and yearly
      ''' variants take just SCHEDULE_ID and LAST_DATE.
      ''' </summary>
      Public Class GET_NEXT_SCHEDULE_DATE
        Public Const ROUTINE_NAME As String = "[cm].[getNextScheduleDate]"
        Public Class PARAMETERS
          Public Const SCHEDULE_ID As String = "@ScheduleId"
          Public Const LAST_DATE As String = "@LastDate"
          Public Const CHECK_CHARGE_IMMEDIATE As String = "@CheckChargeImmediate"
        End Class
      End Class

      Public Class GET_NEXT_SCHEDULE_DATE_MONTHLY
        ''' <summary>
        ''' The monthly, weekly and yearly variants differ from one another only in ROUTINE_NAME.
        ''' Their PARAMETERS classes hold the same two strings, each as separate constants.
        ''' </summary>
        Public Const ROUTINE_NAME As String = "[cm].[getNextScheduleDateMonthly]"
        Public Class PARAMETERS
          Public Const SCHEDULE_ID As String = "@ScheduleId"
          Public Const LAST_DATE As String = "@LastDate"
        End Class
      End Class

      Public Class GET_NEXT_SCHEDULE_DATE_WEEKLY
        Public Const ROUTINE_NAME As String = "[cm].[getNextScheduleDateWeekly]"
        Public Class PARAMETERS
          Public Const SCHEDULE_ID As String = "@ScheduleId"
          Public Const LAST_DATE As String = "@LastDate"
        End Class
      End Class

      Public Class GET_NEXT_SCHEDULE_DATE_YEARLY
        Public Const ROUTINE_NAME As String = "[cm].[getNextScheduleDateYearly]"
        Public Class PARAMETERS
          Public Const SCHEDULE_ID As String = "@ScheduleId"
          Public Const LAST_DATE As String = "@LastDate"
        End Class
      End Class


      Public Class GET_SCHEDULE_DESCRIPTION
        Public Const ROUTINE_NAME As String = "[cm].[getScheduleDescription]"
        Public Class PARAMETERS
          ''' <summary>
          ''' This value ends in a capital ID, while every other SCHEDULE_ID in this file ends in
          ''' Id. Keep it as written: the string must match this routine's declaration, and it is
          ''' not shared with the other schedule routines.
          ''' </summary>
          Public Const SCHEDULE_ID As String = "@ScheduleID"
        End Class
      End Class

      Public Class GET_WEEK_DAY_NAME
        Public Const ROUTINE_NAME As String = "[cm].[getWeekDayName]"
        Public Class PARAMETERS
          Public Const WEEKDAY As String = "@Weekday"
        End Class
      End Class


      ''' <summary>
      ''' The function takes a tax code id together with a base tax code id. Both values can be
      ''' taken from the TaxCodeId and BaseTaxCodeId columns of one TAX_CODE row.
      ''' </summary>
      Public Class INVALID_TAX_CODE_HIERARCHY
        Public Const ROUTINE_NAME As String = "[cm].[InvalidTaxCodeHierarchy]"
        Public Class PARAMETERS
          Public Const TAX_CODE_ID As String = "@TaxCodeId"
          Public Const BASE_TAX_CODE_ID As String = "@BaseTaxCodeId"
        End Class
      End Class

      ''' <summary>
      ''' This function has four CHECK_* flags, while PRIORITY has five *_ACTIVE columns (including
      ''' ManufacturingActive). Do not generate one list from the other.
      ''' </summary>
      Public Class PRIORITY_REFERENCE
        Public Const ROUTINE_NAME As String = "[cm].[PriorityReference]"
        Public Class PARAMETERS
          Public Const PRIORITY_ID As String = "@PriorityId"
          Public Const CHECK_JOB As String = "@CheckJob"
          Public Const CHECK_CASE_FILE As String = "@CheckCaseFile"
          Public Const CHECK_ACTIVITY As String = "@CheckActivity"
          Public Const CHECK_SERVICE As String = "@CheckService"
        End Class
      End Class

      ''' <summary>
      ''' The seven CHECK_* flags here line up by name with the seven *_ACTIVE columns of SORT_CODE.
      ''' </summary>
      Public Class SORT_CODE_REFERENCE
        ''' <summary>
        ''' The flags must be paired with columns by name, not by position. The three lists run in
        ''' different orders, as the next note shows.
        ''' </summary>
        Public Const ROUTINE_NAME As String = "[cm].[SortCodeReference]"
        Public Class PARAMETERS
          Public Const SORT_CODE_ID As String = "@SortCodeId"
          Public Const CHECK_CUSTOMER As String = "@CheckCustomer"
          Public Const CHECK_SUPPLIER As String = "@CheckSupplier"
          ''' <summary>
          ''' CHECK_PRODUCT comes before CHECK_JOB here. TABLES.SORT_CODE lists JobActive before
          ''' ProductActive, and MERGE_SORT_CODE lists ProductActive first. A check that walks two
          ''' of these lists side by side will see them out of step.
          ''' </summary>
          Public Const CHECK_PRODUCT As String = "@CheckProduct"
          Public Const CHECK_JOB As String = "@CheckJob"
          Public Const CHECK_ACCOUNT As String = "@CheckAccount"
          Public Const CHECK_FIXED_ASSET As String = "@CheckFixedAsset"
          Public Const CHECK_SERVICE As String = "@CheckService"
        End Class
      End Class

      ''' <summary>
      ''' This function carries the same four flag strings as PRIORITY_REFERENCE. STATUS has exactly
      ''' four *_ACTIVE columns (JobActive, CaseFileActive, ActivityActive, ServiceActive), so here
      ''' the flags and columns do line up one for one.
      ''' </summary>
      Public Class STATUS_REFERENCE
        Public Const ROUTINE_NAME As String = "[cm].[StatusReference]"
        Public Class PARAMETERS
          Public Const STATUS_ID As String = "@StatusId"
          Public Const CHECK_JOB As String = "@CheckJob"
          Public Const CHECK_CASE_FILE As String = "@CheckCaseFile"
          Public Const CHECK_ACTIVITY As String = "@CheckActivity"
          Public Const CHECK_SERVICE As String = "@CheckService"
        End Class
      End Class

      Public Class TRADING_TERM_REFERENCE
        Public Const ROUTINE_NAME As String = "[cm].[TradingTermReference]"
        Public Class PARAMETERS
          Public Const TRADING_TERM_ID As String = "@TradingTermId"
          Public Const CHECK_CUSTOMER As String = "@CheckCustomer"
          Public Const CHECK_SUPPLIER As String = "@CheckSupplier"
        End Class
      End Class

      ''' <summary>
      ''' This is named like the views COMPANY_EXPANDED and DEFAULTS_EXPANDED, but it sits under
      ''' FUNCTIONS with a ROUTINE_NAME, not a VIEW_NAME, and takes a user id. Code that looks for
      ''' VIEW_NAME on every *_EXPANDED class will not find one here.
      ''' </summary>
      Public Class USER_DEFAULTS_EXPANDED
        Public Const ROUTINE_NAME As String = "[cm].[UserDefaultsExpanded]"
        Public Class PARAMETERS
          Public Const USER_ID As String = "@UserId"
        End Class
      End Class


    End Class

#End Region

#Region "Stored Procs"

    ''' <summary>
    ''' Every ROUTINE_NAME here sits in the cm schema. Each routine's PARAMETERS class lists that
    ''' routine's parameter names, and constants are not shared between routines even when the
    ''' strings match.
    ''' </summary>
    Public Class STORED_PROCS

      ''' <summary>
      ''' The owner is given as an ObjectId/ObjectType pair. GET_CASHBOOK_HISTORY_LINES instead
      ''' takes a separate id parameter for each owner kind.
      ''' </summary>
      Public Class GET_SCHEDULER_ENQUIRY
        Public Const ROUTINE_NAME As String = "[cm].[getSchedulerEnquiry]"
        Public Class PARAMETERS
          Public Const OBJECT_ID As String = "@ObjectId"
          Public Const OBJECT_TYPE As String = "@ObjectType"
          Public Const START_DATE As String = "@StartDate"
          Public Const END_DATE As String = "@EndDate"
        End Class
      End Class

      ''' <summary>
      ''' The routine takes a transaction type and a user, not a TransactionTemplateId. Both inputs
      ''' are also TRANSACTION_TEMPLATE columns (TransactionTypeId, UserId), and
      ''' MERGE_TRANSACTION_TEMPLATE writes them.
      ''' </summary>
      Public Class GET_TRANSACTION_TEMPLATE
        Public Const ROUTINE_NAME As String = "[cm].[getTransactionTemplate]"
        Public Class PARAMETERS
          Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
          Public Const USER_ID As String = "@UserId"
        End Class
      End Class

      ''' <summary>
      ''' Every delete routine in this file takes the row's id and nothing else, except
      ''' DELETE_CONTACT, which also takes a contact type. None takes LastModifiedBy or
      ''' APPLICATION_KEY.
      ''' </summary>
      Public Class DELETE_APPOINTMENT
        Public Const ROUTINE_NAME As String = "[cm].[deleteAppointment]"
        Public Class PARAMETERS
          Public Const APPOINTMENT_ID As String = "@AppointmentId"
        End Class
      End Class

      ''' <summary>
      ''' Both the local and the UTC date pairs are passed alongside TIME_ZONE_ID. Neither pair is
      ''' derived from the other by any code in this file.
      ''' </summary>
      Public Class MERGE_APPOINTMENT
        ''' <summary>
        ''' Apart from APPLICATION_KEY and the LastModified pair, each parameter here is an
        ''' APPOINTMENT column with @ added. CreatedBy, CreatedOn and RecordStamp have no parameter.
        ''' </summary>
        Public Const ROUTINE_NAME As String = "[cm].[mergeAppointment]"
        Public Class PARAMETERS
          Public Const APPOINTMENT_ID As String = "@AppointmentId"
          Public Const START_DATE As String = "@StartDate"
          Public Const END_DATE As String = "@EndDate"
          Public Const UTC_START_DATE As String = "@UtcStartDate"
          Public Const UTC_END_DATE As String = "@UtcEndDate"
          ''' <summary>
          ''' When a date parameter is added or renamed, keep the local and UTC constants in step.
          ''' Each pair is bound separately, so updating one pair leaves the other unchanged.
          ''' </summary>
          Public Const TIME_ZONE_ID As String = "@TimeZoneId"
          Public Const ALL_DAY As String = "@AllDay"
          Public Const SUBJECT As String = "@Subject"
          Public Const LOCATION As String = "@Location"
          Public Const DESCRIPTION As String = "@Description"
          Public Const STATUS_ID As String = "@StatusId"
          Public Const LABEL_ID As String = "@LabelId"
          Public Const RESOURCE_TYPE_ID As String = "@ResourceTypeId"
          ''' <summary>
          ''' StaffId and StatusId are the same strings as the keys of TABLES.STAFF and
          ''' TABLES.STATUS with an @ added. Each is still a separate constant.
          ''' </summary>
          Public Const STAFF_ID As String = "@StaffId"
          Public Const APPOINTMENT_TYPE_ID As String = "@AppointmentTypeId"
          Public Const JOB_ID As String = "@JobId"
          Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          ''' <summary>
          ''' APPLICATION_KEY has no column in any TABLES or VIEWS class. It exists only as a
          ''' routine parameter, so there is no FIELDS constant for reading it back.
          ''' </summary>
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      Public Class GET_DOCUMENT_EXIST
        Public Const ROUTINE_NAME As String = "[cm].[getDocumentExist]"
        Public Class PARAMETERS
          Public Const PARENT_ID As String = "@ParentId"
          ''' <summary>
          ''' This constant has no As clause, unlike most in the file. Its type is inferred from the
          ''' string literal under the project's Option Infer and Option Strict settings. The same
          ''' form is used for PARENT_TYPE_FULL_NAME in MERGE_DOCUMENT and MERGE_PICTURE and for
          ''' several audit constants in TABLES.
          ''' </summary>
          Public Const PARENT_TYPE_FULL_NAME = "@ParentTypeFullName"
        End Class
      End Class

      Public Class DELETE_CONTRACT_TYPE
        Public Const ROUTINE_NAME As String = "[cm].[deleteContractType]"
        Public Class PARAMETERS
          Public Const CONTRACT_TYPE_ID As String = "@ContractTypeId"
        End Class
      End Class

      Public Class DELETE_DELIVERY_METHOD
        Public Const ROUTINE_NAME As String = "[cm].[deleteDeliveryMethod]"
        Public Class PARAMETERS
          Public Const DELIVERY_METHOD_ID As String = "@DeliveryMethodId"
        End Class
      End Class

      ''' <summary>
      ''' This routine takes only ContractId. The labour and product charge-rate rows have their own
      ''' delete routines keyed by their own ids.
      ''' </summary>
      Public Class DELETE_CONTRACT
        Public Const ROUTINE_NAME As String = "[cm].[deleteContract]"
        Public Class PARAMETERS
          Public Const CONTRACT_ID As String = "@ContractId"
        End Class
      End Class

      Public Class DELETE_CONTRACT_LABOUR_CHARGE_RATE
        Public Const ROUTINE_NAME As String = "[cm].[deleteContractLabourChargeRate]"
        Public Class PARAMETERS
          Public Const CONTRACT_LABOUR_CHARGE_RATE_ID As String = "@ContractLabourChargeRateId"
        End Class
      End Class

      ''' <summary>
      ''' Like the labour routine, this one has no ContractId parameter. Only the product rate's own
      ''' id selects the row, and DELETE_CONTRACT does not take these ids.
      ''' </summary>
      Public Class DELETE_CONTRACT_PRODUCT_CHARGE_RATE
        Public Const ROUTINE_NAME As String = "[cm].[deleteContractProductChargeRate]"
        Public Class PARAMETERS
          Public Const CONTRACT_PRODUCT_CHARGE_RATE_ID As String = "@ContractProductChargeRateId"
        End Class
      End Class

      ''' <summary>
      ''' MERGE_CONTRACT_TYPE, MERGE_STAFF_TYPE and MERGE_DOCUMENT_CATEGORY share one parameter set:
      ''' id, Code, Description, IsActive, the LastModified pair and APPLICATION_KEY. Only the order
      ''' of the LastModified pair differs between them, which has no effect when parameters are
      ''' bound by name.
      ''' </summary>
      Public Class MERGE_CONTRACT_TYPE
        Public Const ROUTINE_NAME As String = "[cm].[mergeContractType]"
        Public Class PARAMETERS
          Public Const CONTRACT_TYPE_ID As String = "@ContractTypeId"
          Public Const CODE As String = "@Code"
          Public Const DESCRIPTION As String = "@Description"
          Public Const IS_ACTIVE As String = "@IsActive"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      ''' <summary>
      ''' The parameters are the DELIVERY_METHOD columns with @ added, minus CreatedBy, CreatedOn
      ''' and RecordStamp, plus APPLICATION_KEY. A new column on that table needs a constant in both
      ''' classes.
      ''' </summary>
      Public Class MERGE_DELIVERY_METHOD
        Public Const ROUTINE_NAME As String = "[cm].[mergeDeliveryMethod]"
        Public Class PARAMETERS
          Public Const DELIVERY_METHOD_ID As String = "@DeliveryMethodId"
          Public Const CODE As String = "@Code"
          Public Const DESCRIPTION As String = "@Description"
          Public Const ACCOUNT_NUMBER As String = "@AccountNumber"
          Public Const CUT_OFF_TIME As String = "@CutOffTime"
          Public Const CUSTOMER_ACTIVE As String = "@CustomerActive"
          Public Const SUPPLIER_ACTIVE As String = "@SupplierActive"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      ''' <summary>
      ''' Headers and lines take the same ObjectId/ObjectType pair. One pair of values can be bound
      ''' to both routines, each through its own constants.
      ''' </summary>
      Public Class GET_CONTRACT_ENQUIRY_HEADERS
        Public Const ROUTINE_NAME As String = "[cm].[getContractEnquiryHeaders]"
        Public Class PARAMETERS
          Public Const OBJECT_ID As String = "@ObjectId"
          Public Const OBJECT_TYPE As String = "@ObjectType"
        End Class
      End Class

      Public Class GET_CONTRACT_ENQUIRY_LINES
        Public Const ROUTINE_NAME As String = "[cm].[getContractEnquiryLines]"
        Public Class PARAMETERS
          Public Const OBJECT_ID As String = "@ObjectId"
          Public Const OBJECT_TYPE As String = "@ObjectType"
        End Class
      End Class

      Public Class GET_CONTRACT_INFO
        Public Const ROUTINE_NAME As String = "[cm].[getContractInfo]"
        Public Class PARAMETERS
          ''' <summary>
          ''' GET_CONTRACT_INFO takes no contract or object id. The retrieval date is its only
          ''' input.
          ''' </summary>
          Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
        End Class
      End Class

      ''' <summary>
      ''' The parameters match the CONTRACT columns one for one, from ContractId to IsActive,
      ''' followed by the LastModified pair and APPLICATION_KEY. CreatedBy, CreatedOn and
      ''' RecordStamp have none.
      ''' </summary>
      Public Class MERGE_CONTRACT
        Public Const ROUTINE_NAME As String = "[cm].[mergeContract]"
        Public Class PARAMETERS
          Public Const CONTRACT_ID As String = "@ContractId"
          Public Const CODE As String = "@Code"
          Public Const DESCRIPTION As String = "@Description"
          Public Const DETAILS As String = "@Details"
          Public Const PRIORITY_ID As String = "@PriorityId"
          Public Const CONTRACT_TYPE_ID As String = "@ContractTypeId"
          Public Const START_DATE As String = "@StartDate"
          Public Const END_DATE As String = "@EndDate"
          Public Const REVIEW_DATE As String = "@ReviewDate"
          Public Const USE_SPECIAL_PRICES As String = "@UseSpecialPrices"
          Public Const IS_ACTIVE As String = "@IsActive"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      ''' <summary>
      ''' This routine has no LastModified or APPLICATION_KEY parameters, matching a table that has
      ''' no audit columns.
      ''' </summary>
      Public Class MERGE_CONTRACT_LABOUR_CHARGE_RATE
        Public Const ROUTINE_NAME As String = "[cm].[mergeContractLabourChargeRate]"
        Public Class PARAMETERS
          Public Const CONTRACT_LABOUR_CHARGE_RATE_ID As String = "@ContractLabourChargeRateId"
          Public Const CONTRACT_ID As String = "@ContractId"
          Public Const LABOUR_RATE_ID As String = "@LabourRateId"
          ''' <summary>
          ''' CONTRACT_CHARGE_TYPE_ID and CHARGE_RATE share their strings with the product
          ''' charge-rate routine, but each routine keeps its own constants.
          ''' </summary>
          Public Const CONTRACT_CHARGE_TYPE_ID As String = "@ContractChargeTypeId"
          Public Const CHARGE_RATE As String = "@ChargeRate"
        End Class
      End Class

      ''' <summary>
      ''' Unlike MERGE_CONTRACT, neither charge-rate merge takes audit or APPLICATION_KEY
      ''' parameters, matching their tables, which list none of those columns.
      ''' </summary>
      Public Class MERGE_CONTRACT_PRODUCT_CHARGE_RATE
        Public Const ROUTINE_NAME As String = "[cm].[mergeContractProductChargeRate]"
        Public Class PARAMETERS
          Public Const CONTRACT_PRODUCT_CHARGE_RATE_ID As String = "@ContractProductChargeRateId"
          Public Const CONTRACT_ID As String = "@ContractId"
          Public Const CONTRACT_PRODUCT_TYPE_ID As String = "@ContractProductTypeId"
          Public Const PRODUCT_ID As String = "@ProductId"
          Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
          Public Const PRODUCT_SORT_CODE_ID As String = "@ProductSortCodeId"
          Public Const PRICE_SCALE_ID As String = "@PriceScaleId"
          Public Const CHARGE_RATE As String = "@ChargeRate"
          Public Const CONTRACT_CHARGE_TYPE_ID As String = "@ContractChargeTypeId"
        End Class
      End Class

      Public Class MERGE_STAFF_TYPE
        Public Const ROUTINE_NAME As String = "[cm].[mergeStaffType]"
        Public Class PARAMETERS
          Public Const STAFF_TYPE_ID As String = "@StaffTypeId"
          Public Const CODE As String = "@Code"
          Public Const DESCRIPTION As String = "@Description"
          Public Const IS_ACTIVE As String = "@IsActive"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      Public Class DELETE_STAFF_TYPE
        Public Const ROUTINE_NAME As String = "[cm].[deleteStaffType]"
        Public Class PARAMETERS
          Public Const STAFF_TYPE_ID As String = "@StaffTypeId"
        End Class
      End Class

      ''' <summary>
      ''' Apart from audit values and APPLICATION_KEY, the parameters are the LABOUR_RATE columns
      ''' with @ added. Each rate has its own IsVariable flag beside it, so adding another rate
      ''' means adding both a value constant and a flag constant here and in TABLES.LABOUR_RATE.
      ''' </summary>
      Public Class MERGE_LABOUR_RATE
        Public Const ROUTINE_NAME As String = "[cm].[mergeLabourRate]"
        Public Class PARAMETERS
          Public Const LABOUR_RATE_ID As String = "@LabourRateId"
          Public Const CODE As String = "@Code"
          Public Const DESCRIPTION As String = "@Description"
          Public Const JOB_ACTIVE As String = "@JobActive"
          Public Const SERVICE_ACTIVE As String = "@ServiceActive"
          Public Const CALCULATION_METHOD As String = "@CalculationMethod"
          Public Const COST_RATE As String = "@CostRate"
          Public Const COST_RATE_IS_VARIABLE As String = "@CostRateIsVariable"
          Public Const CHARGE_RATE As String = "@ChargeRate"
          Public Const CHARGE_RATE_IS_VARIABLE As String = "@ChargeRateIsVariable"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      ''' <summary>
      ''' The parameters cover the same fourteen data columns as STAFF.FIELDS, in a different order
      ''' (TELEPHONE, MOBILE and EMAIL come before POSITION here). Compare the two lists by name,
      ''' not by position.
      ''' </summary>
      Public Class MERGE_STAFF
        Public Const ROUTINE_NAME As String = "[cm].[mergeStaff]"
        Public Class PARAMETERS
          Public Const STAFF_ID As String = "@StaffId"
          Public Const CODE As String = "@Code"
          Public Const SALUTATION As String = "@Salutation"
          Public Const FIRST_NAME As String = "@FirstName"
          Public Const LAST_NAME As String = "@LastName"
          Public Const TELEPHONE As String = "@Telephone"
          Public Const MOBILE As String = "@Mobile"
          Public Const EMAIL As String = "@Email"
          Public Const POSITION As String = "@Position"
          Public Const STAFF_TYPE_ID As String = "@StaffTypeId"
          Public Const REMARKS As String = "@Remarks"
          Public Const LABOUR_RATE_ID As String = "@LabourRateId"
          Public Const JOB_ACTIVE As String = "@JobActive"
          Public Const SERVICE_ACTIVE As String = "@ServiceActive"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      Public Class DELETE_LABOUR_RATE
        Public Const ROUTINE_NAME As String = "[cm].[deleteLabourRate]"
        Public Class PARAMETERS
          Public Const LABOUR_RATE_ID As String = "@LabourRateId"
        End Class
      End Class


      Public Class DELETE_STAFF
        Public Const ROUTINE_NAME As String = "[cm].[deleteStaff]"
        Public Class PARAMETERS
          Public Const STAFF_ID As String = "@StaffId"
        End Class
      End Class

      Public Class GET_ACCOUNT_FOR_TRANSACTION
        Public Const ROUTINE_NAME As String = "[cm].[getAccountForTransaction]"
        Public Class PARAMETERS
          Public Const TRANSACTION_ID As String = "@TransactionId"
          Public Const TRANSACTION_TYPE As String = "@TransactionType"
          Public Const ACCOUNT_ID As String = "@AccountId"
          Public Const LEDGER_ID As String = "@LedgerId"
        End Class
      End Class

      Public Class GET_TRANSACTION_CORRECTION
        Public Const ROUTINE_NAME As String = "[cm].[getTransactionCorrection]"
        Public Class PARAMETERS
          Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
          Public Const TRANSACTION_ID As String = "@TransactionId"
        End Class
      End Class

      ''' <summary>
      ''' This routine takes LAST_MODIFIED_BY but no LAST_MODIFIED_ON parameter. Do not bind a
      ''' modified-on value to it.
      ''' </summary>
      Public Class UPDATE_TRANSACTION_CORRECTION
        Public Const ROUTINE_NAME As String = "[cm].[updateTransactionCorrection]"
        Public Class PARAMETERS
          Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
          Public Const TRANSACTION_ID As String = "@TransactionId"
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
          ''' <summary>
          ''' This string is bound by name to the routine's declared parameter. Keep it character
          ''' for character even where the Const name reads differently.
          ''' UPDATE_TRANSACTION_LINE_CORRECTION holds the same string as its own constant.
          ''' </summary>
          Public Const SALES_REPRESENATIVE_ID As String = "@SalesRepresenativeId"
          Public Const REFERENCE As String = "@Reference"
          Public Const DESCRIPTION As String = "@Description"
          Public Const NOTES As String = "@Notes"
          ''' <summary>
          ''' DELIVERY_ADDRESS_ID, DELIVERY_INSTRUCTIONS, START_DATE and END_DATE exist only on the
          ''' header correction. The line correction has none of them.
          ''' </summary>
          Public Const DELIVERY_ADDRESS_ID As String = "@DeliveryAddressId"
          Public Const DELIVERY_INSTRUCTIONS As String = "@DeliveryInstructions"
          Public Const START_DATE As String = "@StartDate"
          Public Const END_DATE As String = "@EndDate"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      ''' <summary>
      ''' A line is identified by TRANSACTION_TYPE_ID, TRANSACTION_ID and TRANSACTION_LINE_ID
      ''' together, so all three are passed. Like the header correction, it takes LAST_MODIFIED_BY
      ''' without LAST_MODIFIED_ON.
      ''' </summary>
      Public Class UPDATE_TRANSACTION_LINE_CORRECTION
        Public Const ROUTINE_NAME As String = "[cm].[updateTransactionLineCorrection]"
        Public Class PARAMETERS
          Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
          Public Const TRANSACTION_ID As String = "@TransactionId"
          Public Const TRANSACTION_LINE_ID As String = "@TransactionLineId"
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
          Public Const SALES_REPRESENATIVE_ID As String = "@SalesRepresenativeId"
          ''' <summary>
          ''' COST_CENTRE_ID, STAGE_ID, COST_CATEGORY_ID, CHARGE, JOB_ID, SERVICE_REQUEST_ID and the
          ''' two UPDATE_POST flags are line-only. The header correction takes none of them.
          ''' </summary>
          Public Const COST_CENTRE_ID As String = "@CostCentreId"
          Public Const STAGE_ID As String = "@StageId"
          Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
          Public Const CHARGE As String = "@Charge"
          Public Const JOB_ID As String = "@JobId"
          Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
          Public Const DESCRIPTION As String = "@Description"
          Public Const REFERENCE As String = "@Reference"
          ''' <summary>
          ''' The values end in the capitals JC and SC. Keep them as written, since each is matched
          ''' to the routine's declared name.
          ''' </summary>
          Public Const UPDATE_POST_JC As String = "@UpdatePostJC"
          Public Const UPDATE_POST_SC As String = "@UpdatePostSC"
          Public Const NOTES As String = "@Notes"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      Public Class DELETE_ANALYSIS_CODE
        Public Const ROUTINE_NAME As String = "[cm].[deleteAnalysisCode]"
        Public Class PARAMETERS
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
        End Class
      End Class

      ''' <summary>
      ''' Both CONTACT_TYPE and CONTACT_ID are passed, so an id is not enough on its own to delete a
      ''' contact through this routine.
      ''' </summary>
      Public Class DELETE_CONTACT
        Public Const ROUTINE_NAME As String = "[cm].[deleteContact]"
        Public Class PARAMETERS
          Public Const CONTACT_TYPE As String = "@ContactType"
          Public Const CONTACT_ID As String = "@ContactId"
        End Class
      End Class

      Public Class DELETE_DOCUMENT
        Public Const ROUTINE_NAME As String = "[cm].[deleteDocument]"
        Public Class PARAMETERS
          Public Const DOCUMENT_ID As String = "@DocumentId"
        End Class
      End Class

      Public Class DELETE_DOCUMENT_CATEGORY
        Public Const ROUTINE_NAME As String = "[cm].[deleteDocumentCategory]"
        Public Class PARAMETERS
          Public Const DOCUMENT_CATEGORY_ID As String = "@DocumentCategoryId"
        End Class
      End Class

      ''' <summary>
      ''' The routine names say ExportWizardTemplate, but MERGE_EXPORT_WIZARD_TEMPLATE's parameters
      ''' match, one for one, the columns of TABLES.EXPORT_TEMPLATE ([cm].[ExportTemplate]). Search
      ''' for both names when tracing this data.
      ''' </summary>
      Public Class DELETE_EXPORT_WIZARD_TEMPLATE
        Public Const ROUTINE_NAME As String = "[cm].[deleteExportWizardTemplate]"
        Public Class PARAMETERS
          Public Const EXPORT_TEMPLATE_ID As String = "@ExportTemplateID"
        End Class
      End Class

      Public Class DELETE_PICTURE
        Public Const ROUTINE_NAME As String = "[cm].[deletePicture]"
        Public Class PARAMETERS
          Public Const PICTURE_ID As String = "@PictureId"
        End Class
      End Class

      Public Class DELETE_PRIORITY
        Public Const ROUTINE_NAME As String = "[cm].[deletePriority]"
        Public Class PARAMETERS
          Public Const PRIORITY_ID As String = "@PriorityId"
        End Class
      End Class

      Public Class DELETE_REMINDER
        Public Const ROUTINE_NAME As String = "[cm].[deleteReminder]"
        Public Class PARAMETERS
          Public Const REMINDER_ID As String = "@ReminderId"
        End Class
      End Class

      Public Class DELETE_SCHEDULE
        Public Const ROUTINE_NAME As String = "[cm].[deleteSchedule]"
        Public Class PARAMETERS
          Public Const SCHEDULE_ID As String = "@ScheduleId"
        End Class
      End Class

      Public Class DELETE_SORT_CODE
        Public Const ROUTINE_NAME As String = "[cm].[deleteSortCode]"
        Public Class PARAMETERS
          Public Const SORT_CODE_ID As String = "@SortCodeId"
        End Class
      End Class

      Public Class DELETE_STATUS
        Public Const ROUTINE_NAME As String = "[cm].[deleteStatus]"
        Public Class PARAMETERS
          Public Const STATUS_ID As String = "@StatusId"
        End Class
      End Class

      Public Class DELETE_TAX_CODE
        Public Const ROUTINE_NAME As String = "[cm].[deleteTaxCode]"
        Public Class PARAMETERS
          Public Const TAX_CODE_ID As String = "@TaxCodeId"
        End Class
      End Class

      Public Class DELETE_TRADING_TERM
        Public Const ROUTINE_NAME As String = "[cm].[deleteTradingTerm]"
        Public Class PARAMETERS
          Public Const TRADING_TERM_ID As String = "@TradingTermId"
        End Class
      End Class

      Public Class DELETE_TRANSACTION_TEMPLATE
        Public Const ROUTINE_NAME As String = "[cm].[deleteTransactionTemplate]"
        Public Class PARAMETERS
          Public Const TRANSACTION_TEMPLATE_ID As String = "@TransactionTemplateId"
        End Class
      End Class

      ''' <summary>
      ''' Each owner kind has its own id parameter here (customer, supplier, account, job), with a
      ''' date range.
      ''' </summary>
      Public Class GET_CASHBOOK_HISTORY_LINES
        Public Const ROUTINE_NAME As String = "[cm].[getCashBookHistoryLines]"
        Public Class PARAMETERS
          Public Const CUSTOMER_ID As String = "@CustomerId"
          Public Const SUPPLIER_ID As String = "@SupplierId"
          Public Const ACCOUNT_ID As String = "@AccountId"
          Public Const JOB_ID As String = "@JobId"
          Public Const START_DATE As String = "@StartDate"
          Public Const END_DATE As String = "@EndDate"
        End Class
      End Class

      Public Class GET_DOCUMENT_INFO
        Public Const ROUTINE_NAME As String = "[cm].[getDocumentInfo]"
        Public Class PARAMETERS
          Public Const PARENT_ID As String = "@ParentId"
          Public Const TYPE As String = "@Type"
        End Class
      End Class

      ''' <summary>
      ''' The two include flags are the only inputs. Unlike the other contact routines here, this
      ''' one takes no contact type and no id.
      ''' </summary>
      Public Class GET_EMAIL_CONTACT_LIST
        Public Const ROUTINE_NAME As String = "[cm].[getEmailContactList]"
        Public Class PARAMETERS
          Public Const INCLUDE_SUPPLIERS As String = "@IncludeSuppliers"
          Public Const INCLUDE_CUSTOMERS As String = "@IncludeCustomers"
        End Class
      End Class

      Public Class GET_EXTENDED_PROPERTIES
        Public Const ROUTINE_NAME As String = "[cm].[getExtendedProperties]"
        Public Class PARAMETERS
          Public Const TABLE_NAME As String = "@TableName"
        End Class
      End Class

      Public Class GET_EXTENDED_PROPERTIES_TEMPORARY_TABLE
        Public Const ROUTINE_NAME As String = "[cm].[getExtendedPropertiesTemporaryTable]"
        Public Class PARAMETERS
          Public Const TABLE_NAME As String = "@TableName"
          Public Const TEMP_TABLE_NAME As String = "@TempTableName"
        End Class
      End Class

      Public Class GET_NEXT_AUTOMATIC_TRANSACTION_NUMBER
        Public Const ROUTINE_NAME As String = "[cm].[getNextAutomaticTransactionNumber]"
        Public Class PARAMETERS
          Public Const TYPE As String = "@Type"
        End Class
      End Class

      ''' <summary>
      ''' This routine takes no parameters, so it has no PARAMETERS class. Code that names
      ''' GET_NEXT_BATCH_NO.PARAMETERS will not compile.
      ''' </summary>
      Public Class GET_NEXT_BATCH_NO
        Public Const ROUTINE_NAME As String = "[cm].[getNextBatchNo]"
      End Class

      ''' <summary>
      ''' GET_NOTE and UPDATE_NOTE both key a note by the ObjectId/ObjectType pair. Neither routine
      ''' has a note id parameter.
      ''' </summary>
      Public Class GET_NOTE
        Public Const ROUTINE_NAME As String = "[cm].[getNote]"
        Public Class PARAMETERS
          Public Const OBJECT_ID As String = "@ObjectId"
          Public Const OBJECT_TYPE As String = "@ObjectType"
        End Class
      End Class

      ''' <summary>
      ''' Unlike GET_TRANSACTION_TEMPLATE, which takes a transaction type and a user, this routine
      ''' takes a ledger type and an account id. LEDGER_TYPE is also a GET_OFFSET_DETAILS parameter.
      ''' </summary>
      Public Class GET_TEMPLATE_INFO
        Public Const ROUTINE_NAME As String = "[cm].[getTemplateInfo]"
        Public Class PARAMETERS
          Public Const LEDGER_TYPE As String = "@LedgerType"
          Public Const ACCOUNT_ID As String = "@AccountId"
        End Class
      End Class

      Public Class GET_TRANSACTION_FOR_DOCUMENT
        Public Const ROUTINE_NAME As String = "[cm].[getTransactionForDocument]"
        Public Class PARAMETERS
          Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
          Public Const TRANSACTION_ID As String = "@TransactionId"
        End Class
      End Class

      ''' <summary>
      ''' MERGE_ADDRESS takes an address row id with a parent type and parent id, and it takes
      ''' APPLICATION_KEY but no LastModified parameters. MERGE_COMPANY_ADDRESS has neither a parent
      ''' nor an address id.
      ''' </summary>
      Public Class MERGE_ADDRESS
        Public Const ROUTINE_NAME As String = "[cm].[mergeAddress]"
        Public Class PARAMETERS
          Public Const ADDRESS_ID As String = "@AddressId"
          Public Const PARENT_TYPE As String = "@ParentType"
          Public Const PARENT_ID As String = "@ParentId"
          Public Const ADDRESS_TYPE_ID As String = "@AddressTypeId"
          Public Const STREET As String = "@Street"
          Public Const SUBURB As String = "@Suburb"
          Public Const [STATE] As String = "@State"
          Public Const POST_CODE As String = "@PostCode"
          Public Const COUNTRY As String = "@Country"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      ''' <summary>
      ''' The parameters are the ANALYSIS_CODE columns with @ added, minus the created and
      ''' RecordStamp columns, plus APPLICATION_KEY. All four plural *_ACTIVE values are written
      ''' here, though the reference function checks three.
      ''' </summary>
      Public Class MERGE_ANALYSIS_CODE
        Public Const ROUTINE_NAME As String = "[cm].[mergeAnalysisCode]"
        Public Class PARAMETERS
          Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
          Public Const CODE As String = "@Code"
          Public Const DESCRIPTION As String = "@Description"
          Public Const CUSTOMERS_ACTIVE As String = "@CustomersActive"
          Public Const SUPPLIERS_ACTIVE As String = "@SuppliersActive"
          Public Const ACCOUNTS_ACTIVE As String = "@AccountsActive"
          Public Const FIXED_ASSETS_ACTIVE As String = "@FixedAssetsActive"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      ''' <summary>
      ''' This routine takes one set of street, suburb, state, post code and country values plus
      ''' ADDRESS_TYPE_ID. The COMPANY table holds three such sets as columns (Physical, Postal,
      ''' Delivery), so one call carries one set.
      ''' </summary>
      Public Class MERGE_COMPANY_ADDRESS
        Public Const ROUTINE_NAME As String = "[cm].[mergeCompanyAddress]"
        Public Class PARAMETERS
          ''' <summary>
          ''' The set of address values is the same as in MERGE_ADDRESS, but no company id or
          ''' address id is passed. ADDRESS_TYPE_ID is the only value besides the address lines
          ''' themselves.
          ''' </summary>
          Public Const ADDRESS_TYPE_ID As String = "@AddressTypeId"
          Public Const STREET As String = "@Street"
          Public Const SUBURB As String = "@Suburb"
          Public Const [STATE] As String = "@State"
          Public Const POST_CODE As String = "@PostCode"
          Public Const COUNTRY As String = "@Country"
        End Class
      End Class

      ''' <summary>
      ''' This routine has no audit or APPLICATION_KEY parameters. CONTACT_TYPE goes with every
      ''' call, as it does for DELETE_CONTACT and the CONTACT function.
      ''' </summary>
      Public Class MERGE_CONTACT
        Public Const ROUTINE_NAME As String = "[cm].[mergeContact]"
        Public Class PARAMETERS
          Public Const CONTACT_TYPE As String = "@ContactType"
          Public Const CONTACT_ID As String = "@ContactId"
          Public Const PARENT_ID As String = "@ParentId"
          Public Const SALUTATION As String = "@Salutation"
          Public Const FIRST_NAME As String = "@FirstName"
          Public Const LAST_NAME As String = "@LastName"
          Public Const POSITION As String = "@Position"
          Public Const TELEPHONE As String = "@Telephone"
          Public Const MOBILE As String = "@Mobile"
          Public Const FAX As String = "@Fax"
          Public Const EMAIL As String = "@Email"
          ''' <summary>
          ''' SEND_STATEMENT and IS_PRIMARY have no FIELDS or view constant anywhere in this file,
          ''' so there is no constant for reading them back.
          ''' </summary>
          Public Const SEND_STATEMENT As String = "@SendStatement"
          Public Const IS_PRIMARY As String = "@IsPrimary"
        End Class
      End Class

      ''' <summary>
      ''' This routine takes only the key and value, with no user id and no audit or APPLICATION_KEY
      ''' parameters. MERGE_USER_DEFAULT is the per-user counterpart.
      ''' </summary>
      Public Class MERGE_DEFAULT
        Public Const ROUTINE_NAME As String = "[cm].[mergeDefault]"
        Public Class PARAMETERS
          Public Const OPTION_KEY As String = "@OptionKey"
          Public Const OPTION_VALUE As String = "@OptionValue"
        End Class
      End Class

      ''' <summary>
      ''' MERGE_DOCUMENT takes both PARENT_TYPE and PARENT_TYPE_FULL_NAME. It has no APPLICATION_KEY
      ''' parameter, unlike most merge routines here.
      ''' </summary>
      Public Class MERGE_DOCUMENT
        Public Const ROUTINE_NAME As String = "[cm].[mergeDocument]"
        Public Class PARAMETERS
          Public Const DOCUMENT_ID As String = "@DocumentId"
          Public Const PARENT_ID As String = "@ParentId"
          Public Const PARENT_TYPE As String = "@ParentType"
          Public Const PARENT_TYPE_FULL_NAME = "@ParentTypeFullName"
          Public Const DESCRIPTION As String = "@Description"
          Public Const FILE_NAME As String = "@FileName"
          Public Const FILE_WRITE_TIME As String = "@FileWriteTime"
          Public Const FILE_EXTENSION As String = "@FileExtension"
          Public Const DOCUMENT_CATEGORY_ID As String = "@DocumentCategoryId"
          ''' <summary>
          ''' DOCUMENT matches the Document column of TABLES.DOCUMENT. The constant shares its name
          ''' with that table class, so qualify it fully
          ''' (STORED_PROCS.MERGE_DOCUMENT.PARAMETERS.DOCUMENT) where both are in scope.
          ''' </summary>
          Public Const DOCUMENT As String = "@Document"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
        End Class
      End Class

      Public Class MERGE_DOCUMENT_CATEGORY
        Public Const ROUTINE_NAME As String = "[cm].[mergeDocumentCategory]"
        Public Class PARAMETERS
          Public Const DOCUMENT_CATEGORY_ID As String = "@DocumentCategoryId"
          Public Const CODE As String = "@Code"
          Public Const DESCRIPTION As String = "@Description"
          Public Const IS_ACTIVE As String = "@IsActive"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      ''' <summary>
      ''' The parameters are the EXPORT_TEMPLATE columns with @ added, keeping the ID casing noted
      ''' for DELETE_EXPORT_WIZARD_TEMPLATE. There are no audit or APPLICATION_KEY parameters.
      ''' </summary>
      Public Class MERGE_EXPORT_WIZARD_TEMPLATE
        Public Const ROUTINE_NAME As String = "[cm].[mergeExportWizardTemplate]"
        Public Class PARAMETERS
          Public Const EXPORT_TEMPLATE_ID As String = "@ExportTemplateID"
          Public Const DESCRIPTION As String = "@Description"
          Public Const EXPORT_CLASS As String = "@ExportClass"
          Public Const EXPORT_FORMAT As String = "@ExportFormat"
          Public Const FILE_NAME As String = "@FileName"
          Public Const OPEN_ON_EXIT As String = "@OpenOnExit"
          Public Const EXPORT_OPTIONS As String = "@ExportOptions"
          Public Const EXPORT_GRID_LAYOUT As String = "@ExportGridLayout"
        End Class
      End Class

      ''' <summary>
      ''' Like MERGE_DOCUMENT, this routine takes both PARENT_TYPE and PARENT_TYPE_FULL_NAME and has
      ''' no APPLICATION_KEY parameter.
      ''' </summary>
      Public Class MERGE_PICTURE
        Public Const ROUTINE_NAME As String = "[cm].[mergePicture]"
        Public Class PARAMETERS
          Public Const PICTURE_ID As String = "@PictureId"
          Public Const PARENT_ID As String = "@ParentId"
          Public Const PARENT_TYPE As String = "@ParentType"
          Public Const PARENT_TYPE_FULL_NAME = "@ParentTypeFullName"
          Public Const DESCRIPTION As String = "@Description"
          Public Const SORT_ORDER As String = "@SortOrder"
          Public Const PICTURE As String = "@Picture"
        End Class
      End Class

      Public Class MERGE_PRIORITY
        Public Const ROUTINE_NAME As String = "[cm].[mergePriority]"
        Public Class PARAMETERS
          Public Const PRIORITY_ID As String = "@PriorityId"
          Public Const CODE As String = "@Code"
          Public Const DESCRIPTION As String = "@Description"
          Public Const JOB_ACTIVE As String = "@JobActive"
          Public Const CASE_FILE_ACTIVE As String = "@CaseFileActive"
          Public Const ACTIVITY_ACTIVE As String = "@ActivityActive"
          Public Const SERVICE_ACTIVE As String = "@ServiceActive"
          Public Const MANUFACTURING_ACTIVE As String = "@ManufacturingActive"
          Public Const SORT_ORDER As String = "@SortOrder"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      ''' <summary>
      ''' OBJECT_ID is passed with no object-type parameter, and REMINDER has no object-type column
      ''' either.
      ''' </summary>
      Public Class MERGE_REMINDER
        ''' <summary>
        ''' The parameters match the REMINDER columns with @ added. The columns that only
        ''' REMINDER_EXPANDED lists have no parameter here.
        ''' </summary>
        Public Const ROUTINE_NAME As String = "[cm].[mergeReminder]"
        Public Class PARAMETERS
          Public Const REMINDER_ID As String = "@ReminderId"
          Public Const REMINDER_TYPE_ID As String = "@ReminderTypeId"
          Public Const OBJECT_ID As String = "@ObjectId"
          Public Const DESCRIPTION As String = "@Description"
          Public Const DUE_DATE As String = "@DueDate"
          Public Const IS_COMPLETE As String = "@IsComplete"
          Public Const USER_ID As String = "@UserId"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      ''' <summary>
      ''' The FREQUENCY_* and CHARGE_IMMEDIATE parameters have the same names, without the @, as the
      ''' SCHEDULE columns. MONTHLY_ON_TYPE and MONTHLY_DAY are listed in the opposite order in the
      ''' two classes.
      ''' </summary>
      Public Class MERGE_SCHEDULE
        Public Const ROUTINE_NAME As String = "[cm].[mergeSchedule]"
        Public Class PARAMETERS
          Public Const SCHEDULE_ID As String = "@ScheduleId"
          Public Const CODE As String = "@Code"
          Public Const DESCRIPTION As String = "@Description"
          Public Const IS_ACTIVE As String = "@IsActive"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
          Public Const CHARGE_IMMEDIATE As String = "@ChargeImmediate"
          Public Const FREQUENCY_TYPE As String = "@FrequencyType"
          Public Const FREQUENCY_INTERVAL As String = "@FrequencyInterval"
          Public Const FREQUENCY_WEEK_DAY As String = "@FrequencyWeekDay"
          Public Const FREQUENCY_MONTHLY_ON_TYPE As String = "@FrequencyMonthlyOnType"
          Public Const FREQUENCY_MONTHLY_DAY As String = "@FrequencyMonthlyDay"
          Public Const FREQUENCY_MONTHLY_INTERVAL As String = "@FrequencyMonthlyInterval"
          Public Const FREQUENCY_MONTHLY_WEEK_DAY As String = "@FrequencyMonthlyWeekDay"

        End Class
      End Class

      Public Class MERGE_SORT_CODE
        Public Const ROUTINE_NAME As String = "[cm].[mergeSortCode]"
        Public Class PARAMETERS
          Public Const SORT_CODE_ID As String = "@SortCodeId"
          Public Const CODE As String = "@Code"
          Public Const DESCRIPTION As String = "@Description"
          Public Const CUSTOMER_ACTIVE As String = "@CustomerActive"
          Public Const SUPPLIER_ACTIVE As String = "@SupplierActive"
          Public Const PRODUCT_ACTIVE As String = "@ProductActive"
          Public Const JOB_ACTIVE As String = "@JobActive"
          Public Const ACCOUNT_ACTIVE As String = "@AccountActive"
          Public Const FIXED_ASSET_ACTIVE As String = "@FixedAssetActive"
          Public Const SERVICE_ACTIVE As String = "@ServiceActive"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      Public Class MERGE_STATUS
        Public Const ROUTINE_NAME As String = "[cm].[mergeStatus]"
        Public Class PARAMETERS
          Public Const STATUS_ID As String = "@StatusId"
          Public Const CODE As String = "@Code"
          Public Const DESCRIPTION As String = "@Description"
          ''' <summary>
          ''' OPEN_STATUS_ID has no CHECK_* counterpart in STATUS_REFERENCE. The four active flags
          ''' that follow are the ones that function checks.
          ''' </summary>
          Public Const OPEN_STATUS_ID As String = "@OpenStatusId"
          Public Const JOB_ACTIVE As String = "@JobActive"
          Public Const CASE_FILE_ACTIVE As String = "@CaseFileActive"
          Public Const ACTIVITY_ACTIVE As String = "@ActivityActive"
          Public Const SERVICE_ACTIVE As String = "@ServiceActive"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      Public Class MERGE_TAX_CODE
        Public Const ROUTINE_NAME As String = "[cm].[mergeTaxCode]"
        Public Class PARAMETERS
          Public Const TAX_CODE_ID As String = "@TaxCodeId"
          Public Const CODE As String = "@Code"
          Public Const DESCRIPTION As String = "@Description"
          Public Const TAX_RATE As String = "@TaxRate"
          Public Const BASE_TAX_CODE As String = "@BaseTaxCode"
          Public Const THRESHOLD As String = "@Threshold"
          Public Const IS_ACTIVE As String = "@IsActive"
          Public Const CALCULATION_ORDER As String = "@CalculationOrder"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      ''' <summary>
      ''' This routine takes no CODE parameter, which matches the TRADING_TERM table having no Code
      ''' column.
      ''' </summary>
      Public Class MERGE_TRADING_TERM
        Public Const ROUTINE_NAME As String = "[cm].[mergeTradingTerm]"
        Public Class PARAMETERS
          Public Const TRADING_TERM_ID As String = "@TradingTermId"
          Public Const DESCRIPTION As String = "@Description"
          Public Const TRADING_TERM_TYPE_ID As String = "@TradingTermTypeId"
          Public Const NUMBER_OF_DAYS As String = "@NumberOfDays"
          Public Const CUSTOMERS_ACTIVE As String = "@CustomersActive"
          Public Const SUPPLIERS_ACTIVE As String = "@SuppliersActive"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      ''' <summary>
      ''' Every parameter except the LastModified pair and APPLICATION_KEY matches a
      ''' TRANSACTION_TEMPLATE column with @ added.
      ''' </summary>
      Public Class MERGE_TRANSACTION_TEMPLATE
        Public Const ROUTINE_NAME As String = "[cm].[mergeTransactionTemplate]"
        Public Class PARAMETERS
          Public Const TRANSACTION_TEMPLATE_ID As String = "@TransactionTemplateId"
          Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
          Public Const DESCRIPTION As String = "@Description"
          Public Const PRINTER As String = "@Printer"
          Public Const PAPER_BIN As String = "@PaperBin"
          Public Const COPIES As String = "@Copies"
          Public Const VISIBILITY As String = "@Visibility"
          Public Const IS_ACTIVE As String = "@IsActive"
          Public Const ARCHIVE_METHOD_ID As String = "@ArchiveMethodId"
          Public Const OUTPUT_METHOD As String = "@OutputMethod"
          Public Const USER_ID As String = "@UserId"
          Public Const REPORT_TEMPLATE_ID As String = "@ReportTemplateId"
          Public Const ALLOW_OVER_RIDE As String = "@AllowOverRide"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
          ''' <summary>
          ''' EXPORT_FORMAT is listed last here but sits between OUTPUT_METHOD and USER_ID in
          ''' TRANSACTION_TEMPLATE.FIELDS. The set of names is the same either way.
          ''' </summary>
          Public Const EXPORT_FORMAT As String = "@ExportFormat"
        End Class
      End Class

      ''' <summary>
      ''' This routine has no audit or APPLICATION_KEY parameters. That matches USER_DEFAULTS, which
      ''' lists only RecordStamp beyond UserId, OptionKey and OptionValue.
      ''' </summary>
      Public Class MERGE_USER_DEFAULT
        Public Const ROUTINE_NAME As String = "[cm].[mergeUserDefault]"
        Public Class PARAMETERS
          Public Const USER_ID As String = "@UserId"
          Public Const OPTION_KEY As String = "@OptionKey"
          Public Const OPTION_VALUE As String = "@OptionValue"
        End Class
      End Class

      ''' <summary>
      ''' Prefix, Padding, NextNumber and IsActive are written per Type in one call, and their
      ''' parameter names match the AUTOMATIC_TRANSACTION_NUMBER columns.
      ''' </summary>
      Public Class UPDATE_AUTOMATIC_TRANSACTION_NUMBER
        Public Const ROUTINE_NAME As String = "[cm].[updateAutomaticTransactionNumber]"
        Public Class PARAMETERS
          Public Const TYPE As String = "@Type"
          ''' <summary>
          ''' The order here is NextNumber, Prefix, Padding, while the table lists NextNumber,
          ''' Padding, Prefix. Binding by name makes the order irrelevant.
          ''' </summary>
          Public Const NEXT_NUMBER As String = "@NextNumber"
          Public Const PREFIX As String = "@Prefix"
          Public Const PADDING As String = "@Padding"
          Public Const IS_ACTIVE As String = "@IsActive"
        End Class
      End Class

      ''' <summary>
      ''' UPDATE_COMPANY takes no address parameters; company addresses go through
      ''' MERGE_COMPANY_ADDRESS. Several of its parameters (TaxNumber, DefaultSkin, bank details,
      ''' CompanyLogo) have no constant in TABLES.COMPANY.FIELDS. Read them back through
      ''' VIEWS.COMPANY_EXPANDED, which lists them.
      ''' </summary>
      Public Class UPDATE_COMPANY
        Public Const ROUTINE_NAME As String = "[cm].[updateCompany]"
        Public Class PARAMETERS
          Public Const COMPANY_ID As String = "@CompanyId"
          Public Const COMPANY_NAME As String = "@CompanyName"
          Public Const TRADING_NAME As String = "@TradingName"
          Public Const COMPANY_NUMBER As String = "@CompanyNumber"
          Public Const COMPANY_BRANCH_NUMBER As String = "@CompanyBranchNumber"
          Public Const TAX_NUMBER As String = "@TaxNumber"
          Public Const TELEPHONE1 As String = "@Telephone1"
          Public Const TELEPHONE2 As String = "@Telephone2"
          Public Const FAX_NUMBER As String = "@FaxNumber"
          Public Const EMAIL As String = "@Email"
          Public Const WEBSITE As String = "@Website"
          Public Const DEFAULT_SKIN As String = "@DefaultSkin"
          ''' <summary>
          ''' DEFAULTS_EXPANDED lists both SpellCheckLanguage and DefaultSkin. COMPANY_EXPANDED
          ''' lists DefaultSkin but not SpellCheckLanguage, so that value is read back through
          ''' DEFAULTS_EXPANDED.
          ''' </summary>
          Public Const SPELL_CHECK_LANGUAGE As String = "@SpellCheckLanguage"
          Public Const BANK_BRANCH_NUMBER As String = "@BankBranchNumber"
          Public Const BANK_NAME As String = "@BankName"
          Public Const IBAN As String = "@IBAN"
          Public Const SWIFT As String = "@SWIFT"
          Public Const ACCOUNT_NUMBER As String = "@AccountNumber"
          Public Const ACCOUNT_NAME As String = "@AccountName"
          Public Const COMPANY_LOGO As String = "@CompanyLogo"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      Public Class UPDATE_EMAIL_OPTIONS
        Public Const ROUTINE_NAME As String = "[cm].[updateEmailOptions]"
        Public Class PARAMETERS
          Public Const EMAIL_TYPE As String = "@EmailType"
          Public Const SERVER As String = "@Server"
          Public Const SERVER_PORT As String = "@ServerPort"
          Public Const USER_NAME As String = "@UserName"
          Public Const PASSWORD As String = "@Password"
          Public Const LOGIN_REQUIRED As String = "@LoginRequired"
          Public Const USE_SSL As String = "@UseSSL"
          Public Const [FROM] As String = "@From"
          Public Const REPLY_TO As String = "@ReplyTo"
          Public Const REPLY_TO_USER As String = "@ReplyToUser"
          Public Const BCC As String = "@BCC"
        End Class
      End Class

      Public Class UPDATE_NOTE
        Public Const ROUTINE_NAME As String = "[cm].[updateNote]"
        Public Class PARAMETERS
          Public Const OBJECT_ID As String = "@ObjectId"
          Public Const OBJECT_TYPE As String = "@ObjectType"
          ''' <summary>
          ''' Beside the note text, the routine takes the LastModified pair and APPLICATION_KEY, but
          ''' still no note id, as noted on GET_NOTE.
          ''' </summary>
          Public Const TEXT As String = "@Text"
          Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
          Public Const APPLICATION_KEY As String = "@ApplicationKey"
        End Class
      End Class

      ''' <summary>
      ''' The class name is shorter than the routine it names ([cm].[getTransactionOffsetDetails]).
      ''' When tracing callers, search for the routine string as well as the class name.
      ''' </summary>
      Public Class GET_OFFSET_DETAILS
        Public Const ROUTINE_NAME As String = "[cm].[getTransactionOffsetDetails]"
        Public Class PARAMETERS
          Public Const TRANSACTION_ID As String = "@TransactionId"
          Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
          Public Const LINE_NO As String = "@LineNo"
          Public Const LEDGER_TYPE As String = "@LedgerType"
        End Class
      End Class
      ''' <summary>
      ''' PRICE and IS_CONTRACT_PRICE are listed alongside the inputs. These constants carry only
      ''' names, not a direction, so any output direction has to be set on the command parameter by
      ''' the caller to match the routine's declaration.
      ''' </summary>
      Public Class GET_CONTRACT_LABOUR_PRICE
        Public Const ROUTINE_NAME As String = "[cm].[getContractLabourPrice]"
        Public Class PARAMETERS
          Public Const CUSTOMER_ID As String = "@CustomerId"
          Public Const JOB_ID As String = "@JobId"
          Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
          Public Const LABOUR_RATE_ID As String = "@LabourRateId"
          Public Const TRANSACTION_DATE As String = "@TransactionDate"
          Public Const PRICE As String = "@Price"
          Public Const IS_CONTRACT_PRICE As String = "@IsContractPrice"
          Public Const PRIORITY_ID As String = "@PriorityId"
        End Class
      End Class

      Public Class GET_TIMESHEET_HISTORY_LINES
        Public Const ROUTINE_NAME As String = "[cm].[getTimesheetHistoryLines]"
        Public Class PARAMETERS
          Public Const ID As String = "@Id"
          Public Const START_DATE As String = "@StartDate"
          Public Const END_DATE As String = "@EndDate"
          Public Const OBJECT_TYPE As String = "@ObjectType"
        End Class
      End Class

    End Class

#End Region

#Region "Tables"

    ''' <summary>
    ''' Each nested class pairs a bracketed TABLE_NAME with a FIELDS class of bare column names. A
    ''' column present in a table but absent from FIELDS has no constant here.
    ''' </summary>
    Public Class TABLES

      ''' <summary>
      ''' TABLE_NAME carries the schema and brackets, while FIELDS values do not, so a qualified
      ''' column is the two joined with a dot. For example, [cm].[Contract] and ContractId give
      ''' [cm].[Contract].ContractId.
      ''' </summary>
      Public Class CONTRACT
        Public Const TABLE_NAME As String = "[cm].[Contract]"

        Public Class FIELDS
          ''' <summary>
          ''' Column values are bare names with no schema, brackets or @. They differ in form from
          ''' TABLE_NAME and from the routine parameters, so a FIELDS value cannot be used as a
          ''' parameter name, nor the reverse.
          ''' </summary>
          Public Const CONTRACT_ID As String = "ContractId"
          Public Const CODE As String = "Code"
          Public Const DESCRIPTION As String = "Description"
          Public Const DETAILS As String = "Details"
          Public Const PRIORITY_ID As String = "PriorityId"
          Public Const CONTRACT_TYPE_ID As String = "ContractTypeId"
          Public Const START_DATE As String = "StartDate"
          Public Const END_DATE As String = "EndDate"
          Public Const REVIEW_DATE As String = "ReviewDate"
          Public Const USE_SPECIAL_PRICES As String = "UseSpecialPrices"
          Public Const IS_ACTIVE As String = "IsActive"
          ''' <summary>
          ''' None of the merge routines in STORED_PROCS takes a CreatedBy or CreatedOn parameter,
          ''' even though most tables list these columns. Only LastModifiedBy and LastModifiedOn are
          ''' passed in.
          ''' </summary>
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
          ''' <summary>
          ''' RecordStamp is a column constant only; no routine here takes it as a parameter. Not
          ''' every table has it: DOCUMENT, EXPORT_TEMPLATE, PICTURE, both contract charge-rate
          ''' tables, AUTOMATIC_TRANSACTION_NUMBER and VERIFICATION_LOG list no RecordStamp.
          ''' </summary>
          Public Const RECORD_STAMP As String = "RecordStamp"
        End Class
      End Class

      ''' <summary>
      ''' This table has no audit or RecordStamp columns. Rows belong to a contract through
      ''' ContractId and are removed one at a time with DELETE_CONTRACT_LABOUR_CHARGE_RATE.
      ''' </summary>
      Public Class CONTRACT_LABOUR_CHARGE_RATE
        Public Const TABLE_NAME As String = "[cm].[ContractLabourChargeRate]"

        Public Class FIELDS
          ''' <summary>
          ''' The key column repeats the full table name (ContractLabourChargeRateId). The merge and
          ''' delete routines take the same string with an @ in front.
          ''' </summary>
          Public Const CONTRACT_LABOUR_CHARGE_RATE_ID As String = "ContractLabourChargeRateId"
          Public Const CONTRACT_ID As String = "ContractId"
          Public Const LABOUR_RATE_ID As String = "LabourRateId"
          Public Const CHARGE_RATE As String = "ChargeRate"
          Public Const CONTRACT_CHARGE_TYPE_ID As String = "ContractChargeTypeId"
        End Class
      End Class

      ''' <summary>
      ''' ProductId, ProductGroupId, ProductSortCodeId and PriceScaleId are all columns alongside
      ''' ContractProductTypeId. MERGE_CONTRACT_PRODUCT_CHARGE_RATE takes every one of them.
      ''' </summary>
      Public Class CONTRACT_PRODUCT_CHARGE_RATE
        Public Const TABLE_NAME As String = "[cm].[ContractProductChargeRate]"

        Public Class FIELDS
          Public Const CONTRACT_PRODUCT_CHARGE_RATE_ID As String = "ContractProductChargeRateId"
          Public Const CONTRACT_ID As String = "ContractId"
          Public Const CONTRACT_PRODUCT_TYPE_ID As String = "ContractProductTypeId"
          Public Const PRODUCT_ID As String = "ProductId"
          Public Const PRODUCT_GROUP_ID As String = "ProductGroupId"
          Public Const PRODUCT_SORT_CODE_ID As String = "ProductSortCodeId"
          Public Const PRICE_SCALE_ID As String = "PriceScaleId"
          Public Const CHARGE_RATE As String = "ChargeRate"
          Public Const CONTRACT_CHARGE_TYPE_ID As String = "ContractChargeTypeId"
        End Class
      End Class

      ''' <summary>
      ''' CONTRACT_TYPE, STAFF_TYPE and DOCUMENT_CATEGORY list the same columns: id, Code,
      ''' Description and IsActive, then CreatedBy, CreatedOn, the LastModified pair and
      ''' RecordStamp.
      ''' </summary>
      Public Class CONTRACT_TYPE

        Public Const TABLE_NAME As String = "[cm].[ContractType]"

        Public Class FIELDS
          Public Const CONTRACT_TYPE_ID As String = "ContractTypeId"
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

      Public Class DELIVERY_METHOD

        Public Const TABLE_NAME As String = "[cm].[DeliveryMethod]"

        Public Class FIELDS
          Public Const DELIVERY_METHOD_ID As String = "DeliveryMethodId"
          Public Const CODE As String = "Code"
          Public Const DESCRIPTION As String = "Description"
          Public Const ACCOUNT_NUMBER As String = "AccountNumber"
          Public Const CUT_OFF_TIME As String = "CutOffTime"
          Public Const CUSTOMER_ACTIVE As String = "CustomerActive"
          Public Const SUPPLIER_ACTIVE As String = "SupplierActive"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
          Public Const RECORD_STAMP As String = "RecordStamp"
        End Class
      End Class

      Public Class STAFF_TYPE

        Public Const TABLE_NAME As String = "[cm].[StaffType]"

        Public Class FIELDS
          Public Const STAFF_TYPE_ID As String = "StaffTypeId"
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

      Public Class LABOUR_RATE

        Public Const TABLE_NAME As String = "[cm].[LabourRate]"

        Public Class FIELDS
          Public Const LABOUR_RATE_ID As String = "LabourRateId"
          Public Const CODE As String = "Code"
          Public Const DESCRIPTION As String = "Description"
          Public Const JOB_ACTIVE As String = "JobActive"
          Public Const SERVICE_ACTIVE As String = "ServiceActive"
          Public Const CALCULATION_METHOD As String = "CalculationMethod"
          Public Const COST_RATE As String = "CostRate"
          Public Const COST_RATE_IS_VARIABLE As String = "CostRateIsVariable"
          Public Const CHARGE_RATE As String = "ChargeRate"
          Public Const CHARGE_RATE_IS_VARIABLE As String = "ChargeRateIsVariable"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
          Public Const RECORD_STAMP As String = "RecordStamp"
        End Class
      End Class

      Public Class STAFF

        Public Const TABLE_NAME As String = "[cm].[Staff]"

        Public Class FIELDS
          Public Const STAFF_ID As String = "StaffId"
          Public Const CODE As String = "Code"
          Public Const SALUTATION As String = "Salutation"
          Public Const FIRST_NAME As String = "FirstName"
          Public Const LAST_NAME As String = "LastName"
          Public Const POSITION As String = "Position"
          Public Const STAFF_TYPE_ID As String = "StaffTypeId"
          Public Const REMARKS As String = "Remarks"
          Public Const TELEPHONE As String = "Telephone"
          Public Const MOBILE As String = "Mobile"
          Public Const EMAIL As String = "Email"
          Public Const LABOUR_RATE_ID As String = "LabourRateId"
          Public Const JOB_ACTIVE As String = "JobActive"
          Public Const SERVICE_ACTIVE As String = "ServiceActive"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
          Public Const RECORD_STAMP As String = "RecordStamp"
        End Class
      End Class

      Public Class ANALYSIS_CODE

        Public Const TABLE_NAME As String = "[cm].[AnalysisCode]"

        Public Class FIELDS
          Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
          Public Const CODE As String = "Code"
          Public Const DESCRIPTION As String = "Description"
          Public Const CUSTOMERS_ACTIVE As String = "CustomersActive"
          Public Const SUPPLIERS_ACTIVE As String = "SuppliersActive"
          Public Const ACCOUNTS_ACTIVE As String = "AccountsActive"
          Public Const FIXED_ASSETS_ACTIVE As String = "FixedAssetsActive"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
          Public Const RECORD_STAMP As String = "RecordStamp"
        End Class
      End Class

      ''' <summary>
      ''' This table has no id column. Type is the only key, and it is the only parameter of
      ''' GET_NEXT_AUTOMATIC_TRANSACTION_NUMBER. The table has no RecordStamp or audit columns.
      ''' </summary>
      Public Class AUTOMATIC_TRANSACTION_NUMBER

        Public Const TABLE_NAME As String = "[cm].[AutomaticTransactionNumber]"

        Public Class FIELDS
          Public Const TYPE As String = "Type"
          Public Const NEXT_NUMBER As String = "NextNumber"
          Public Const PADDING As String = "Padding"
          Public Const PREFIX As String = "Prefix"
          Public Const IS_ACTIVE As String = "IsActive"
        End Class

      End Class

      ''' <summary>
      ''' This list has no TaxNumber, DefaultSkin, bank or CompanyLogo column constants, though
      ''' UPDATE_COMPANY takes those values. Reading the full company record uses COMPANY_EXPANDED.
      ''' </summary>
      Public Class COMPANY

        Public Const TABLE_NAME As String = "[cm].[Company]"

        Public Class FIELDS
          Public Const COMPANY_ID As String = "CompanyId"
          Public Const COMPANY_NAME As String = "CompanyName"
          Public Const TRADING_NAME As String = "TradingName"
          Public Const COMPANY_NUMBER As String = "CompanyNumber"
          Public Const COMPANY_BRANCH_NUMBER As String = "CompanyBranchNumber"
          Public Const TELEPHONE1 As String = "Telephone1"
          Public Const TELEPHONE2 As String = "Telephone2"
          Public Const FAX_NUMBER As String = "FaxNumber"
          Public Const EMAIL As String = "Email"
          Public Const WEBSITE As String = "Website"
          Public Const PHYSICAL_STREET As String = "PhysicalStreet"
          Public Const PHYSICAL_SUBURB As String = "PhysicalSuburb"
          Public Const PHYSICAL_STATE As String = "PhysicalState"
          Public Const PHYSICAL_POST_CODE As String = "PhysicalPostCode"
          Public Const PHYSICAL_COUNTRY As String = "PhysicalCountry"
          Public Const POSTAL_STREET As String = "PostalStreet"
          Public Const POSTAL_SUBURB As String = "PostalSuburb"
          Public Const POSTAL_STATE As String = "PostalState"
          Public Const POSTAL_POST_CODE As String = "PostalPostCode"
          Public Const POSTAL_COUNTRY As String = "PostalCountry"

          Public Const DELIVERY_STREET As String = "DeliveryStreet"
          Public Const DELIVERY_SUBURB As String = "DeliverySuburb"
          Public Const DELIVERY_STATE As String = "DeliveryState"
          Public Const DELIVERY_POST_CODE As String = "DeliveryPostCode"
          Public Const DELIVERY_COUNTRY As String = "DeliveryCountry"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          ''' <summary>
          ''' From here on, LAST_MODIFIED_BY, LAST_MODIFIED_ON and RECORD_STAMP are declared without
          ''' an As clause, the same form described for PARENT_TYPE_FULL_NAME under
          ''' GET_DOCUMENT_EXIST.
          ''' </summary>
          Public Const LAST_MODIFIED_BY = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON = "LastModifiedOn"
          Public Const RECORD_STAMP = "RecordStamp"
        End Class

      End Class

      ''' <summary>
      ''' DEFAULTS and SYSTEM_SETTINGS have the same OptionKey/OptionValue/RecordStamp shape. Only
      ''' DEFAULTS has a merge routine here (MERGE_DEFAULT).
      ''' </summary>
      Public Class DEFAULTS

        Public Const TABLE_NAME As String = "[cm].[Defaults]"

        Public Class FIELDS
          Public Const OPTION_KEY As String = "OptionKey"
          Public Const OPTION_VALUE As String = "OptionValue"
          Public Const RECORD_STAMP As String = "RecordStamp"
        End Class

      End Class

      ''' <summary>
      ''' The table stores a local StartDate/EndDate pair and a UtcStartDate/UtcEndDate pair,
      ''' together with TimeZoneId. MERGE_APPOINTMENT takes all five as separate parameters.
      ''' </summary>
      Public Class APPOINTMENT

        Public Const TABLE_NAME As String = "[cm].[Appointment]"

        Public Class FIELDS
          Public Const APPOINTMENT_ID As String = "AppointmentId"
          Public Const START_DATE As String = "StartDate"
          Public Const END_DATE As String = "EndDate"
          Public Const UTC_START_DATE As String = "UtcStartDate"
          Public Const UTC_END_DATE As String = "UtcEndDate"
          Public Const TIME_ZONE_ID As String = "TimeZoneId"
          Public Const ALL_DAY As String = "AllDay"
          Public Const SUBJECT As String = "Subject"
          Public Const LOCATION As String = "Location"
          Public Const DESCRIPTION As String = "Description"
          ''' <summary>
          ''' StatusId and StaffId share their strings with the keys of TABLES.STATUS and
          ''' TABLES.STAFF.
          ''' </summary>
          Public Const STATUS_ID As String = "StatusId"
          Public Const LABEL_ID As String = "LabelId"
          Public Const RESOURCE_TYPE_ID As String = "ResourceTypeId"
          Public Const STAFF_ID As String = "StaffId"
          Public Const APPOINTMENT_TYPE_ID As String = "AppointmentTypeId"
          Public Const JOB_ID As String = "JobId"
          Public Const SERVICE_REQUEST_ID As String = "ServiceRequestId"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
          Public Const RECORD_STAMP As String = "RecordStamp"
        End Class
      End Class

      ''' <summary>
      ''' FILE_SIZE is a column here but not a MERGE_DOCUMENT parameter. This table has no
      ''' RecordStamp column.
      ''' </summary>
      Public Class DOCUMENT

        Public Const TABLE_NAME As String = "[cm].[Document]"

        Public Class FIELDS
          Public Const DOCUMENT_ID As String = "DocumentId"
          Public Const PARENT_ID As String = "ParentId"
          Public Const PARENT_TYPE As String = "ParentType"
          Public Const PARENT_TYPE_FULL_NAME = "ParentTypeFullName"
          Public Const DESCRIPTION As String = "Description"
          Public Const DOCUMENT_CATEGORY_ID As String = "DocumentCategoryId"
          Public Const DOCUMENT As String = "Document"
          Public Const FILE_NAME As String = "FileName"
          Public Const FILE_EXTENSION As String = "FileExtension"
          Public Const FILE_WRITE_TIME As String = "FileWriteTime"
          Public Const FILE_SIZE As String = "FileSize"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON = "LastModifiedOn"
        End Class
      End Class

      Public Class DOCUMENT_CATEGORY

        Public Const TABLE_NAME As String = "[cm].[DocumentCategory]"

        Public Class FIELDS
          Public Const DOCUMENT_CATEGORY_ID As String = "DocumentCategoryId"
          Public Const CODE As String = "Code"
          Public Const DESCRIPTION As String = "Description"
          Public Const IS_ACTIVE As String = "IsActive"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON = "LastModifiedOn"
          Public Const RECORD_STAMP = "RecordStamp"
        End Class
      End Class

      ''' <summary>
      ''' This table has no audit or RecordStamp columns, and MERGE_EXPORT_WIZARD_TEMPLATE takes no
      ''' LastModified parameters.
      ''' </summary>
      Public Class EXPORT_TEMPLATE

        Public Const TABLE_NAME As String = "[cm].[ExportTemplate]"

        Public Class FIELDS
          Public Const EXPORT_TEMPLATE_ID As String = "ExportTemplateId"
          Public Const DESCRIPTION As String = "Description"
          Public Const EXPORT_CLASS As String = "ExportClass"
          Public Const EXPORT_FORMAT As String = "ExportFormat"
          Public Const FILE_NAME As String = "FileName"
          Public Const OPEN_ON_EXIT As String = "OpenOnExit"
          Public Const EXPORT_OPTIONS As String = "ExportOptions"
          Public Const EXPORT_GRID_LAYOUT As String = "ExportGridLayout"
        End Class

      End Class

      ''' <summary>
      ''' This table has no audit or RecordStamp columns. SortOrder is stored per picture and passed
      ''' by MERGE_PICTURE.
      ''' </summary>
      Public Class PICTURE

        Public Const TABLE_NAME As String = "[cm].[Picture]"

        Public Class FIELDS
          Public Const PICTURE_ID As String = "PictureId"
          Public Const PARENT_ID As String = "ParentId"
          Public Const PARENT_TYPE As String = "ParentType"
          Public Const PARENT_TYPE_FULL_NAME = "ParentTypeFullName"
          Public Const DESCRIPTION As String = "Description"
          Public Const SORT_ORDER As String = "SortOrder"
          Public Const PICTURE As String = "Picture"
        End Class
      End Class

      ''' <summary>
      ''' PRIORITY is the only table in this file with a ManufacturingActive column, and
      ''' MERGE_PRIORITY is the only routine that writes it.
      ''' </summary>
      Public Class PRIORITY

        Public Const TABLE_NAME As String = "[cm].[Priority]"

        Public Class FIELDS
          Public Const PRIORITY_ID As String = "PriorityId"
          Public Const CODE As String = "Code"
          Public Const DESCRIPTION As String = "Description"
          Public Const JOB_ACTIVE As String = "JobActive"
          Public Const CASE_FILE_ACTIVE As String = "CaseFileActive"
          Public Const ACTIVITY_ACTIVE As String = "ActivityActive"
          Public Const SERVICE_ACTIVE As String = "ServiceActive"
          Public Const MANUFACTURING_ACTIVE As String = "ManufacturingActive"
          Public Const SORT_ORDER As String = "SortOrder"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON = "LastModifiedOn"
          Public Const RECORD_STAMP = "RecordStamp"
        End Class
      End Class

      Public Class REMINDER

        Public Const TABLE_NAME As String = "[cm].[Reminder]"

        Public Class FIELDS
          Public Const REMINDER_ID As String = "ReminderId"
          Public Const REMINDER_TYPE_ID As String = "ReminderTypeId"
          Public Const OBJECT_ID As String = "ObjectId"
          Public Const DESCRIPTION As String = "Description"
          Public Const DUE_DATE As String = "DueDate"
          Public Const USER_ID As String = "UserId"
          Public Const IS_COMPLETE As String = "IsComplete"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
          Public Const RECORD_STAMP As String = "RecordStamp"
        End Class
      End Class

      ''' <summary>
      ''' The frequency columns below the audit block are written by MERGE_SCHEDULE under the same
      ''' names.
      ''' </summary>
      Public Class SCHEDULE

        Public Const TABLE_NAME As String = "[cm].[Schedule]"

        Public Class FIELDS
          Public Const SCHEDULE_ID As String = "ScheduleId"
          Public Const CODE As String = "Code"
          Public Const DESCRIPTION As String = "Description"
          Public Const IS_ACTIVE As String = "IsActive"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON = "LastModifiedOn"
          Public Const RECORD_STAMP = "RecordStamp"

          Public Const CHARGE_IMMEDIATE As String = "ChargeImmediate"
          Public Const FREQUENCY_TYPE As String = "FrequencyType"
          Public Const FREQUENCY_INTERVAL As String = "FrequencyInterval"
          Public Const FREQUENCY_WEEK_DAY As String = "FrequencyWeekDay"
          Public Const FREQUENCY_MONTHLY_DAY As String = "FrequencyMonthlyDay"
          Public Const FREQUENCY_MONTHLY_ON_TYPE As String = "FrequencyMonthlyOnType"
          Public Const FREQUENCY_MONTHLY_INTERVAL As String = "FrequencyMonthlyInterval"
          Public Const FREQUENCY_MONTHLY_WEEK_DAY As String = "FrequencyMonthlyWeekDay"

        End Class

      End Class

      Public Class SORT_CODE

        Public Const TABLE_NAME As String = "[cm].[SortCode]"

        Public Class FIELDS
          Public Const SORT_CODE_ID As String = "SortCodeId"
          Public Const CODE As String = "Code"
          Public Const DESCRIPTION As String = "Description"
          Public Const CUSTOMER_ACTIVE As String = "CustomerActive"
          Public Const SUPPLIER_ACTIVE As String = "SupplierActive"
          Public Const JOB_ACTIVE As String = "JobActive"
          Public Const PRODUCT_ACTIVE As String = "ProductActive"
          Public Const ACCOUNT_ACTIVE As String = "AccountActive"
          Public Const FIXED_ASSET_ACTIVE As String = "FixedAssetActive"
          Public Const SERVICE_ACTIVE As String = "ServiceActive"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON = "LastModifiedOn"
          Public Const RECORD_STAMP = "RecordStamp"
        End Class

      End Class

      ''' <summary>
      ''' The square brackets only escape the VB identifier. TABLE_NAME holds the bracketed SQL name
      ''' separately.
      ''' </summary>
      Public Class [STATUS]

        Public Const TABLE_NAME As String = "[cm].[Status]"

        Public Class FIELDS
          Public Const STATUS_ID As String = "StatusId"
          Public Const CODE As String = "Code"
          Public Const DESCRIPTION As String = "Description"
          Public Const OPEN_STATUS_ID As String = "OpenStatusId"
          Public Const JOB_ACTIVE As String = "JobActive"
          Public Const CASE_FILE_ACTIVE As String = "CaseFileActive"
          Public Const ACTIVITY_ACTIVE As String = "ActivityActive"
          Public Const SERVICE_ACTIVE As String = "ServiceActive"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON = "LastModifiedOn"
          Public Const RECORD_STAMP = "RecordStamp"
        End Class
      End Class

      Public Class SYSTEM_SETTINGS
        Public Const TABLE_NAME As String = "[cm].[SystemSettings]"

        Public Class FIELDS
          Public Const OPTION_KEY As String = "OptionKey"
          Public Const OPTION_VALUE As String = "OptionValue"
          Public Const RECORD_STAMP As String = "RecordStamp"
        End Class
      End Class

      Public Class TAX_CODE

        Public Const TABLE_NAME As String = "[cm].[TaxCode]"

        Public Class FIELDS
          Public Const TAX_CODE_ID As String = "TaxCodeId"
          Public Const CODE As String = "Code"
          Public Const DESCRIPTION As String = "Description"
          Public Const IS_ACTIVE As String = "IsActive"
          Public Const TAX_RATE As String = "TaxRate"
          Public Const BASE_TAX_CODE_ID As String = "BaseTaxCodeId"
          Public Const THRESHOLD As String = "Threshold"
          Public Const TAX_CALCULATION_ORDER_ID As String = "TaxCalculationOrderId"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON = "LastModifiedOn"
          Public Const RECORD_STAMP = "RecordStamp"
        End Class
      End Class

      ''' <summary>
      ''' TRADING_TERM has no Code column, unlike most lookup tables here. IsSystemRecord is a
      ''' column but not a MERGE_TRADING_TERM parameter.
      ''' </summary>
      Public Class TRADING_TERM
        Public Const TABLE_NAME As String = "[cm].[TradingTerm]"

        Public Class FIELDS
          Public Const TRADING_TERM_ID As String = "TradingTermId"
          Public Const DESCRIPTION As String = "Description"
          Public Const TRADING_TERM_TYPE_ID As String = "TradingTermTypeId"
          Public Const NUMBER_OF_DAYS As String = "NumberOfDays"
          Public Const CUSTOMERS_ACTIVE As String = "CustomersActive"
          Public Const SUPPLIERS_ACTIVE As String = "SuppliersActive"
          Public Const IS_SYSTEM_RECORD As String = "IsSystemRecord"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
          Public Const RECORD_STAMP As String = "RecordStamp"
        End Class
      End Class

      Public Class TRANSACTION_TEMPLATE
        Public Const TABLE_NAME As String = "[cm].[TransactionTemplate]"

        Public Class FIELDS
          Public Const TRANSACTION_TEMPLATE_ID As String = "TransactionTemplateId"
          Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
          Public Const DESCRIPTION As String = "Description"
          Public Const PRINTER As String = "Printer"
          Public Const PAPER_BIN As String = "PaperBin"
          Public Const COPIES As String = "Copies"
          Public Const VISIBILITY As String = "Visibility"
          Public Const IS_ACTIVE As String = "IsActive"
          Public Const ARCHIVE_METHOD_ID As String = "ArchiveMethodId"
          Public Const OUTPUT_METHOD As String = "OutputMethod"
          Public Const EXPORT_FORMAT As String = "ExportFormat"
          Public Const USER_ID As String = "UserId"
          Public Const REPORT_TEMPLATE_ID As String = "ReportTemplateId"
          Public Const ALLOW_OVER_RIDE As String = "AllowOverRide"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON = "LastModifiedOn"
          Public Const RECORD_STAMP = "RecordStamp"
        End Class
      End Class

      ''' <summary>
      ''' This table has the same key/value shape as DEFAULTS, plus UserId. MERGE_USER_DEFAULT and
      ''' USER_DEFAULTS_EXPANDED both take the user id.
      ''' </summary>
      Public Class USER_DEFAULTS

        Public Const TABLE_NAME As String = "[cm].[UserDefaults]"

        Public Class FIELDS
          Public Const USER_ID As String = "UserId"
          Public Const OPTION_KEY As String = "OptionKey"
          Public Const OPTION_VALUE As String = "OptionValue"
          Public Const RECORD_STAMP As String = "RecordStamp"
        End Class
      End Class

      ''' <summary>
      ''' This table has no audit or RecordStamp columns, and no routine in this file writes to it.
      ''' </summary>
      Public Class VERIFICATION_LOG

        Public Const TABLE_NAME As String = "[cm].[VerificationLog]"

        Public Class FIELDS
          Public Const VERIFICATION_LOG_ID As String = "VerificationLogId"
          Public Const DESCRIPTION As String = "Description"
          Public Const EXTENSION As String = "Extension"
          Public Const DATA As String = "Data"
        End Class
      End Class


    End Class

#End Region

#Region "Views"

    ''' <summary>
    ''' View names use the same bracketed [cm].[Name] form as TABLE_NAME. FIELDS here list the
    ''' view's own columns, which can differ from the underlying table.
    ''' </summary>
    Public Class VIEWS

      ''' <summary>
      ''' Beyond the COMPANY table constants, this view exposes TaxNumber, DefaultSkin, CurrencyId,
      ''' the gain and loss account ids, bank details and CompanyLogo. It has no RecordStamp,
      ''' CreatedBy or LastModified columns.
      ''' </summary>
      Public Class COMPANY_EXPANDED

        ''' <summary>
        ''' Views expose VIEW_NAME instead of TABLE_NAME. Code that reads TABLE_NAME from a class by
        ''' a fixed member name will not find it on a view class.
        ''' </summary>
        Public Const VIEW_NAME As String = "[cm].[CompanyExpanded]"

        Public Class FIELDS
          Public Const COMPANY_ID As String = "CompanyId"
          Public Const COMPANY_NAME As String = "CompanyName"
          Public Const TRADING_NAME As String = "TradingName"
          Public Const COMPANY_NUMBER As String = "CompanyNumber"
          Public Const COMPANY_BRANCH_NUMBER As String = "CompanyBranchNumber"
          Public Const TAX_NUMBER As String = "TaxNumber"
          Public Const TELEPHONE1 As String = "Telephone1"
          Public Const TELEPHONE2 As String = "Telephone2"
          Public Const FAX_NUMBER As String = "FaxNumber"
          Public Const EMAIL As String = "Email"
          Public Const WEBSITE As String = "Website"
          Public Const DEFAULT_SKIN As String = "DefaultSkin"
          Public Const CURRENCY_ID As String = "CurrencyId"
          Public Const PHYSICAL_STREET As String = "PhysicalStreet"
          Public Const PHYSICAL_SUBURB As String = "PhysicalSuburb"
          Public Const PHYSICAL_STATE As String = "PhysicalState"
          Public Const PHYSICAL_POST_CODE As String = "PhysicalPostCode"
          Public Const PHYSICAL_COUNTRY As String = "PhysicalCountry"
          Public Const POSTAL_STREET As String = "PostalStreet"
          Public Const POSTAL_SUBURB As String = "PostalSuburb"
          Public Const POSTAL_STATE As String = "PostalState"
          Public Const POSTAL_POST_CODE As String = "PostalPostCode"
          Public Const POSTAL_COUNTRY As String = "PostalCountry"
          Public Const DELIVERY_STREET As String = "DeliveryStreet"
          Public Const DELIVERY_SUBURB As String = "DeliverySuburb"
          Public Const DELIVERY_STATE As String = "DeliveryState"
          Public Const DELIVERY_POST_CODE As String = "DeliveryPostCode"
          Public Const DELIVERY_COUNTRY As String = "DeliveryCountry"

          ''' <summary>
          ''' TABLES.COMPANY lists none of Code, Description, Symbol, Decimals, MajorUnit,
          ''' MinorUnit, DecimalSeparator or ThousandSeparator. These are read only through this
          ''' view.
          ''' </summary>
          Public Const CODE As String = "Code"
          Public Const DESCRIPTION As String = "Description"
          Public Const SYMBOL As String = "Symbol"

          Public Const DECIMALS As String = "Decimals"
          Public Const MAJOR_UNIT As String = "MajorUnit"
          Public Const MINOR_UNIT As String = "MinorUnit"
          Public Const DECIMAL_SEPARATOR As String = "DecimalSeparator"
          Public Const THOUSAND_SEPARATOR As String = "ThousandSeparator"

          ''' <summary>
          ''' The four gain and loss account ids are view-only as well. UPDATE_COMPANY takes none of
          ''' them, and it does not take CurrencyId either.
          ''' </summary>
          Public Const UNREALISED_GAIN_ACCOUNT_ID As String = "UnrealisedGainAccountId"
          Public Const UNREALISED_LOSS_ACCOUNT_ID As String = "UnrealisedLossAccountId"
          Public Const REALISED_GAIN_ACCOUNT_ID As String = "RealisedGainAccountId"
          Public Const REALISED_LOSS_ACCOUNT_ID As String = "RealisedLossAccountId"

          Public Const IS_ACTIVE As String = "IsActive"

          Public Const BANK_BRANCH_NUMBER As String = "BankBranchNumber"
          Public Const BANK_NAME As String = "BankName"
          Public Const IBAN As String = "IBAN"
          Public Const SWIFT As String = "SWIFT"
          Public Const ACCOUNT_NUMBER As String = "AccountNumber"
          Public Const ACCOUNT_NAME As String = "AccountName"
          Public Const COMPANY_LOGO As String = "CompanyLogo"
        End Class
      End Class

      ''' <summary>
      ''' This view is the read side of the e-mail and general options. UseOutlook, ExchangeVersion,
      ''' RetrieveDate, MaxParallelDup and QuantityPrecision are listed here, but
      ''' UPDATE_EMAIL_OPTIONS takes none of them as parameters.
      ''' </summary>
      Public Class DEFAULTS_EXPANDED
        Public Const VIEW_NAME As String = "[cm].[DefaultsExpanded]"

        Public Class FIELDS
          Public Const EMAIL_TYPE As String = "EmailType"
          Public Const USE_OUTLOOK As String = "UseOutlook"
          Public Const MAIL_SERVER As String = "MailServer"
          Public Const MAIL_SERVER_PORT As String = "MailServerPort"
          Public Const MAIL_USER As String = "MailUser"
          Public Const MAIL_PASSWORD As String = "MailPassword"
          Public Const MAIL_LOGIN_REQUIRED As String = "MailLoginRequired"
          Public Const MAIL_USE_SSL As String = "MailUseSSL"
          Public Const MAIL_FROM As String = "MailFrom"
          Public Const MAIL_REPLY_TO As String = "MailReplyTo"
          Public Const MAIL_REPLY_TO_USER As String = "MailReplyToUser"
          Public Const MAIL_BCC As String = "MailBCC"
          ''' <summary>
          ''' DefaultSkin and SpellCheckLanguage are written through UPDATE_COMPANY, not through
          ''' UPDATE_EMAIL_OPTIONS, even though they are read here beside the mail settings.
          ''' </summary>
          Public Const DEFAULT_SKIN As String = "DefaultSkin"
          Public Const EXCHANGE_VERSION As String = "ExchangeVersion"
          Public Const SPELL_CHECK_LANGUAGE As String = "SpellCheckLanguage"
          Public Const RETRIEVE_DATE As String = "RetrieveDate"
          Public Const MAX_PARALLEL_DUP As String = "MaxParallelDup"
          Public Const QUANTITY_PRECISION As String = "QuantityPrecision"
        End Class
      End Class

      ''' <summary>
      ''' UserName, ObjectCode and ObjectDescription exist only in this view, not in the REMINDER
      ''' table. Read them from here.
      ''' </summary>
      Public Class REMINDER_EXPANDED

        Public Const VIEW_NAME As String = "[cm].[ReminderExpanded]"

        Public Class FIELDS
          Public Const REMINDER_ID As String = "ReminderId"
          Public Const REMINDER_TYPE_ID As String = "ReminderTypeId"
          Public Const OBJECT_ID As String = "ObjectId"
          Public Const DESCRIPTION As String = "Description"
          Public Const DUE_DATE As String = "DueDate"
          Public Const USER_ID As String = "UserId"
          Public Const USER_NAME As String = "UserName"
          Public Const IS_COMPLETE As String = "IsComplete"
          Public Const CREATED_BY As String = "CreatedBy"
          Public Const CREATED_ON As String = "CreatedOn"
          Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
          Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
          Public Const RECORD_STAMP As String = "RecordStamp"

          Public Const OBJECT_CODE As String = "ObjectCode"
          Public Const OBJECT_DESCRIPTION As String = "ObjectDescription"

        End Class
      End Class

      ''' <summary>
      ''' Debit and Credit are separate columns. A net amount for a row is Debit minus Credit; for
      ''' example, 150 and 0 give 150.
      ''' </summary>
      Public Class TRANSACTION_DRILL_DOWN_LIST
        Public Const VIEW_NAME As String = "[cm].[TransactionDrillDownList]"

        Public Class FIELDS
          Public Const LEDGER_TYPE As String = "LedgerType"
          Public Const AUDIT_NO As String = "AuditNo"
          Public Const TRANSACTION_ID As String = "TransactionId"
          Public Const ACCOUNT_CODE As String = "AccountCode"
          Public Const ACCOUNT_NAME As String = "AccountName"
          Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
          Public Const REFERENCE As String = "Reference"
          Public Const EXTERNAL_REFERENCE As String = "ExternalReference"
          Public Const DESCRIPTION As String = "Description"
          Public Const DEBIT As String = "Debit"
          Public Const CREDIT As String = "Credit"
          Public Const PROJECT_CODE As String = "ProjectCode"
          Public Const ACCOUNT_ID As String = "AccountId"
        End Class
      End Class


    End Class

#End Region

  End Class


End Namespace
