Namespace Core.Data.Constants
    ''' <summary>
    ''' This class groups every report-layer database name under one root. STORED_PROCS holds
    ''' routines and their parameters, and TABLES and VIEWS hold objects and their columns. Every
    ''' member is a Const, so the compiler copies each value into the assemblies that use it. After
    ''' a value changes, every project that references it must be rebuilt, or the old string keeps
    ''' being sent.
    ''' </summary>
    Public Class RPT
        ''' <summary>
        ''' Each nested class stands for one routine. ROUTINE_NAME holds its schema-qualified name,
        ''' and PARAMETERS holds that routine's parameter names. Constants with the same member name
        ''' in different classes are separate, so editing one routine's entry never changes
        ''' another's.
        ''' </summary>
        Public Class STORED_PROCS
            ''' <summary>
            ''' Document routines such as this take the id of a single record and no filters.
            ''' </summary>
            Public Class SALES_PICK
                ''' <summary>
                ''' The brackets and the rpt schema are part of the string. The schema prefix stops
                ''' SQL Server resolving the name against the caller's default schema. Code that
                ''' compares this value with catalog names has to remove the brackets first.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[SalesPick]"

                ''' <summary>
                ''' Each routine class keeps its parameter names in a nested class called
                ''' PARAMETERS, so a call site reads
                ''' RPT.STORED_PROCS.SALES_PICK.PARAMETERS.SALES_PICK_ID. The nested class has only
                ''' Const members, so there is nothing in it to create an instance of, and its name
                ''' serves only to scope the members. When the database routine gains a parameter,
                ''' add a Const here with the exact @-prefixed spelling. Otherwise callers have no
                ''' named value to pass it with and end up writing the literal inline.
                ''' </summary>
                Public Class PARAMETERS
                    ''' <summary>
                    ''' Parameter values carry the leading @ that T-SQL parameter names use. FIELDS
                    ''' values under TABLES and VIEWS carry neither an @ nor brackets, so the two
                    ''' kinds cannot stand in for each other.
                    ''' </summary>
                    Public Const SALES_PICK_ID As String = "@SalesPickId"
                End Class

            End Class

            ''' <summary>
            ''' This takes the widest filter set among the job and service routines here, plus the
            ''' time zone.
            ''' </summary>
            Public Class APPOINTMENT_LIST
                ''' <summary>
                ''' Every ROUTINE_NAME under STORED_PROCS begins with "[rpt]." and puts the routine
                ''' name in brackets, so log lines and lookups built from these values see one
                ''' consistent form. SqlClient accepts a bracketed, schema-qualified name as the
                ''' command text of a stored-procedure call, so this string can be used as it
                ''' stands.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[AppointmentList]"

                ''' <summary>
                ''' This class holds fifteen parameter names covering staff, job, service request,
                ''' customer and its group, sort code, analysis code, industry and territory,
                ''' project and sub-projects, sales representative, the date range and the time
                ''' zone. The values are ordinary strings shared with many other classes in this
                ''' file. What makes them this routine's set is the path they are reached through,
                ''' so callers should always go through APPOINTMENT_LIST.PARAMETERS and not borrow a
                ''' same-named member from another class.
                ''' </summary>
                Public Class PARAMETERS
                    Public Const STAFF_ID As String = "@StaffId"
                    ''' <summary>
                    ''' Appointments take a job filter and a service request filter as two separate
                    ''' parameters. Setting one on the command does nothing to the other on this
                    ''' side, so a caller that wants only one of them leaves the other unset or
                    ''' passes whatever empty value the routine expects.
                    ''' </summary>
                    Public Const JOB_ID As String = "@JobId"
                    Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    ''' <summary>
                    ''' PROJECT_ID is paired with INCLUDE_SUB_PROJECTS below. The two are
                    ''' independent parameters: the flag is sent as its own value and is not derived
                    ''' from the project id on this side.
                    ''' </summary>
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                    ''' <summary>
                    ''' Every class in this file with a sub-project flag also has PROJECT_ID.
                    ''' BUDGET_LIST and CONTACT_MANAGEMENT_CASEFILE_REPORT are the reverse, taking a
                    ''' project without the flag.
                    ''' </summary>
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                    ''' <summary>
                    ''' START_DATE and END_DATE are two parameters, so a caller sets both ends of
                    ''' the range itself. Nothing here enforces that the start is on or before the
                    ''' end. Any such check has to happen before the values are bound.
                    ''' </summary>
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    ''' <summary>
                    ''' Of all the routines in this file, only APPOINTMENT_LIST takes a time zone.
                    ''' Its START_DATE and END_DATE come with TIME_ZONE, and every other date-ranged
                    ''' routine has no such parameter.
                    ''' </summary>
                    Public Const TIME_ZONE As String = "@TimeZone"
                End Class
            End Class

            ''' <summary>
            ''' This class is the filtered service quote listing: a date range, request, item,
            ''' customer and status filters, and a transaction-lines flag. It is separate from
            ''' SERVICE_QUOTE, which takes one quote id, so the two cannot be swapped by changing
            ''' only the routine name.
            ''' </summary>
            Public Class SERVICE_QUOTE_DETAILS
                Public Const ROUTINE_NAME As String = "[rpt].[ServiceQuoteDetails]"

                ''' <summary>
                ''' The date range is declared before the id filters in this class, while most
                ''' classes list it later. Declaration order carries no meaning, because each
                ''' constant is reached by name, and named stored-procedure parameters sent through
                ''' SqlClient are bound by name, not position.
                ''' </summary>
                Public Class PARAMETERS
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                    Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const STATUS_ID As String = "@StatusId"
                    ''' <summary>
                    ''' This is the only routine in this file with a transaction-lines flag.
                    ''' </summary>
                    Public Const SHOW_TRANSACTION_LINES As String = "@ShowTransactionLines"
                End Class
            End Class

            ''' <summary>
            ''' LEADS and OPPORTUNITIES share eleven of their twelve parameter names, in the same
            ''' order. They differ only in the last flag: LEADS ends with INCLUDE_CLOSED and
            ''' OPPORTUNITIES with INCLUDE_LOST_WON. Code that fills one set and reuses it for the
            ''' other has to swap that flag, or the call carries a parameter the other routine does
            ''' not declare.
            ''' </summary>
            Public Class LEADS
                Public Const ROUTINE_NAME As String = "[rpt].[Leads]"

                Public Class PARAMETERS
                    Public Const SALE_ID As String = "@SaleId"
                    ''' <summary>
                    ''' The source, category, process and stage filters use the same values as the
                    ''' key parameters of SALES_SOURCES, SALES_CATEGORIES, SALES_PROCESSES and
                    ''' SALES_STAGES. An id picked from one of those list reports therefore goes
                    ''' into the matching parameter here under the same name.
                    ''' </summary>
                    Public Const SALES_SOURCE_ID As String = "@SalesSourceId"
                    Public Const SALES_CATEGORY_ID As String = "@SalesCategoryId"
                    Public Const SALES_PROCESS_ID As String = "@SalesProcessId"
                    Public Const SALES_STAGE_ID As String = "@SalesStageId"
                    Public Const CAMPAIGN_ID As String = "@CampaignId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    ''' <summary>
                    ''' LEADS takes a start date with no END_DATE, so the report has a single lower
                    ''' bound and no upper bound on this side. OPPORTUNITIES does the same, while
                    ''' most other listing routines take a pair.
                    ''' </summary>
                    Public Const START_DATE As String = "@StartDate"
                    ''' <summary>
                    ''' INCLUDE_CLOSED is this routine's own flag. OPPORTUNITIES has
                    ''' INCLUDE_LOST_WON in its place, and no other class declares either of them.
                    ''' </summary>
                    Public Const INCLUDE_CLOSED As String = "@IncludeClosed"
                End Class
            End Class

            ''' <summary>
            ''' This class mirrors LEADS except for its final flag. When a filter is added to one of
            ''' the two routines, the other needs its own Const, because the classes share nothing
            ''' but their member names.
            ''' </summary>
            Public Class OPPORTUNITIES
                Public Const ROUTINE_NAME As String = "[rpt].[Opportunities]"

                Public Class PARAMETERS
                    Public Const SALE_ID As String = "@SaleId"
                    Public Const SALES_SOURCE_ID As String = "@SalesSourceId"
                    Public Const SALES_CATEGORY_ID As String = "@SalesCategoryId"
                    Public Const SALES_PROCESS_ID As String = "@SalesProcessId"
                    Public Const SALES_STAGE_ID As String = "@SalesStageId"
                    Public Const CAMPAIGN_ID As String = "@CampaignId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const START_DATE As String = "@StartDate"
                    ''' <summary>
                    ''' INCLUDE_LOST_WON stands where LEADS has INCLUDE_CLOSED. Only OPPORTUNITIES
                    ''' declares it.
                    ''' </summary>
                    Public Const INCLUDE_LOST_WON As String = "@IncludeLostWon"
                End Class
            End Class

            ''' <summary>
            ''' This is one of the lookup-list routines that take just a key id and
            ''' INCLUDE_INACTIVE. The same two-parameter shape repeats in SALES_CATEGORIES,
            ''' SALES_PROCESSES, SALES_STAGES, AREAS, DEPARTMENTS, REQUEST_TYPES and many more. Only
            ''' the id name changes, so a generic list caller can take the id member from the class
            ''' and always add INCLUDE_INACTIVE.
            ''' </summary>
            Public Class SALES_SOURCES
                Public Const ROUTINE_NAME As String = "[rpt].[SalesSources]"

                Public Class PARAMETERS
                    Public Const SALES_SOURCE_ID As String = "@SalesSourceId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This takes a category id and the inactive flag, the same shape as SALES_SOURCES. Its
            ''' id value is the one LEADS and OPPORTUNITIES use for their category filter.
            ''' </summary>
            Public Class SALES_CATEGORIES
                Public Const ROUTINE_NAME As String = "[rpt].[SalesCategories]"

                Public Class PARAMETERS
                    Public Const SALES_CATEGORY_ID As String = "@SalesCategoryId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class SALES_PROCESSES
                Public Const ROUTINE_NAME As String = "[rpt].[SalesProcesses]"

                Public Class PARAMETERS
                    Public Const SALES_PROCESS_ID As String = "@SalesProcessId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class SALES_STAGES
                Public Const ROUTINE_NAME As String = "[rpt].[SalesStages]"

                Public Class PARAMETERS
                    Public Const SALES_STAGE_ID As String = "@SalesStageId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This is a document routine with one key, the quote id. It has no date or customer
            ''' filters, unlike SERVICE_QUOTE_DETAILS, which lists quotes over a range.
            ''' </summary>
            Public Class SERVICE_QUOTE
                Public Const ROUTINE_NAME As String = "[rpt].[ServiceQuote]"

                Public Class PARAMETERS
                    Public Const SERVICE_QUOTE_ID As String = "@ServiceQuoteId"
                End Class
            End Class

            ''' <summary>
            ''' This takes one service action id and nothing else.
            ''' </summary>
            Public Class SERVICE_ACTION
                Public Const ROUTINE_NAME As String = "[rpt].[ServiceAction]"

                Public Class PARAMETERS
                    Public Const SERVICE_ACTION_ID As String = "@ServiceActionId"
                End Class
            End Class

            Public Class METER_READING
                Public Const ROUTINE_NAME As String = "[rpt].[MeterReading]"

                Public Class PARAMETERS
                    Public Const METER_READING_ID As String = "@MeterReadingId"
                End Class
            End Class

            ''' <summary>
            ''' This takes the id of one servicing record and nothing else.
            ''' </summary>
            Public Class METER_SERVICING
                Public Const ROUTINE_NAME As String = "[rpt].[MeterServicing]"

                Public Class PARAMETERS
                    Public Const METER_SERVICING_ID As String = "@MeterServicingId"
                End Class
            End Class

            ''' <summary>
            ''' This takes the id of one billing record and nothing else.
            ''' </summary>
            Public Class METER_BILLING
                Public Const ROUTINE_NAME As String = "[rpt].[MeterBilling]"

                Public Class PARAMETERS
                    Public Const METER_BILLING_ID As String = "@MeterBillingId"
                End Class
            End Class

            ''' <summary>
            ''' The routine string is "[rpt].[ServiceRequestSummary]", singular Request.
            ''' </summary>
            Public Class SERVICE_REQUESTS_SUMMARY
                Public Const ROUTINE_NAME As String = "[rpt].[ServiceRequestSummary]"

                ''' <summary>
                ''' The summary takes twelve parameters: a processing date, the request, customer,
                ''' invoice customer, request type, item, area, status, priority and department
                ''' filters, and two flags. It has no START_DATE or END_DATE, so a caller that
                ''' builds a date range for other service reports has nothing to bind it to here.
                ''' </summary>
                Public Class PARAMETERS
                    ''' <summary>
                    ''' This takes a single processing date with no range, the same as JOB_SUMMARY.
                    ''' </summary>
                    Public Const PROCESSING_DATE As String = "@ProcessingDate"
                    Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    ''' <summary>
                    ''' The invoice customer is a filter separate from CUSTOMER_ID. SERVICE_ITEMS
                    ''' and SERVICE_REQUEST_DETAILS declare it too, so those routines can each be
                    ''' filtered by either customer independently.
                    ''' </summary>
                    Public Const INVOICE_CUSTOMER_ID As String = "@InvoiceCustomerId"
                    Public Const REQUEST_TYPE_ID As String = "@RequestTypeId"
                    Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                    Public Const AREA_ID As String = "@AreaId"
                    Public Const STATUS_ID As String = "@StatusId"
                    Public Const PRIORITY_ID As String = "@PriorityId"
                    Public Const DEPARTMENT_ID As String = "@DepartmentId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const INCLUDE_ONLY_WITH_TRANSACTIONS As String = "@IncludeOnlyWithTransactions"
                End Class
            End Class

            ''' <summary>
            ''' The item listing filters by group, model, customer, invoice customer, product, fixed
            ''' asset and sort code, plus the inactive flag.
            ''' </summary>
            Public Class SERVICE_ITEMS
                Public Const ROUTINE_NAME As String = "[rpt].[ServiceItems]"

                Public Class PARAMETERS
                    Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const MODEL_ID As String = "@ModelId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const INVOICE_CUSTOMER_ID As String = "@InvoiceCustomerId"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list: the area key and the inactive flag.
            ''' </summary>
            Public Class AREAS
                Public Const ROUTINE_NAME As String = "[rpt].[Areas]"

                Public Class PARAMETERS
                    Public Const AREA_ID As String = "@AreaId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list: the department key and the inactive flag.
            ''' </summary>
            Public Class DEPARTMENTS
                Public Const ROUTINE_NAME As String = "[rpt].[Departments]"

                Public Class PARAMETERS
                    Public Const DEPARTMENT_ID As String = "@DepartmentId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list: the request type key and the inactive flag.
            ''' </summary>
            Public Class REQUEST_TYPES
                Public Const ROUTINE_NAME As String = "[rpt].[RequestTypes]"

                Public Class PARAMETERS
                    Public Const REQUEST_TYPE_ID As String = "@RequestTypeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' The account, sort code and project filters go with DATE_TYPE and a date range.
            ''' </summary>
            Public Class ACCOUNT_OUTSTANDING_ORDERS
                ''' <summary>
                ''' Account outstanding orders are filtered by account, sort code and project, as
                ''' the class comment says. They take no customer or supplier filters.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[AccountOutstandingOrders]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                    ''' <summary>
                    ''' DATE_TYPE goes with START_DATE and END_DATE on the four outstanding-order
                    ''' routines: account, customer, product and supplier.
                    ''' CUSTOMER_OUTSTANDING_QUOTE_LIST has the date range without it.
                    ''' </summary>
                    Public Const DATE_TYPE As String = "@DateType"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            ''' <summary>
            ''' The history takes thirteen parameters: account, account type, the five segments, two
            ''' visibility flags, a period range, and a project with its sub-project flag. It uses
            ''' period ids, not calendar dates, so a caller holding a date range has to turn it into
            ''' periods before binding.
            ''' </summary>
            Public Class ACCOUNT_TRANSACTION_HISTORY
                Public Const ROUTINE_NAME As String = "[rpt].[AccountTransactionHistory]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const ACCOUNT_TYPE As String = "@AccountType"
                    ''' <summary>
                    ''' SEGMENT1 to SEGMENT5 match the five Segment columns of
                    ''' VIEWS.ACCOUNT_EXPANDED. The count of five is repeated in every account-based
                    ''' class rather than defined once, so a change to it touches each class
                    ''' separately.
                    ''' </summary>
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    ''' <summary>
                    ''' SHOW_ALL_ACCOUNTS sits beside INCLUDE_INACTIVE as a second flag, and no
                    ''' other routine in this file takes it.
                    ''' </summary>
                    Public Const SHOW_ALL_ACCOUNTS As String = "@ShowAllAccounts"
                    ''' <summary>
                    ''' A period range, sent as two ids. BALANCE_SHEET, PROJECT_FINANCIAL_POSITION
                    ''' and TRIAL_BALANCE take only the end of such a range.
                    ''' </summary>
                    Public Const START_PERIOD_ID As String = "@StartPeriodId"
                    Public Const END_PERIOD_ID As String = "@EndPeriodId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                End Class
            End Class

            ''' <summary>
            ''' This takes only a category id. It has no INCLUDE_INACTIVE, while CASE_FILE_CATEGORY,
            ''' also a contact-management category list, takes both.
            ''' </summary>
            Public Class ACTIVITY_CATEGORY
                Public Const ROUTINE_NAME As String = "[rpt].[ActivityCategory]"

                Public Class PARAMETERS
                    Public Const ACTIVITY_CATEGORY_ID As String = "@ActivityCategoryId"
                End Class
            End Class

            ''' <summary>
            ''' Campaigns can be filtered by id, by a date range and by the inactive flag. Its key
            ''' value matches the campaign filter on LEADS and OPPORTUNITIES.
            ''' </summary>
            Public Class CAMPAIGN
                Public Const ROUTINE_NAME As String = "[rpt].[Campaign]"

                Public Class PARAMETERS
                    Public Const CAMPAIGN_ID As String = "@CampaignId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class CASE_FILE_CATEGORY
                Public Const ROUTINE_NAME As String = "[rpt].[CaseFileCategory]"

                Public Class PARAMETERS
                    Public Const CASE_FILE_CATEGORY_ID As String = "@CaseFileCategoryId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This takes the sub-category key and the inactive flag. No other routine in this file
            ''' takes a sub-category filter.
            ''' </summary>
            Public Class CASE_FILE_SUB_CATEGORY
                Public Const ROUTINE_NAME As String = "[rpt].[CaseFileSubCategory]"

                Public Class PARAMETERS
                    Public Const CASE_FILE_SUB_CATEGORY_ID As String = "@CaseFileSubCategoryId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class ACTIVITY_STATEMENT
                Public Const ROUTINE_NAME As String = "[rpt].[ActivityStatement]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' This takes only a tax period. TAX_MANAGER shares this value and adds further
                    ''' parameters.
                    ''' </summary>
                    Public Const TAX_PERIOD_ID As String = "@TaxPeriodId"
                End Class

            End Class

            ''' <summary>
            ''' This takes a single template list id and no flags.
            ''' </summary>
            Public Class TEMPLATE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[TemplateList]"

                Public Class PARAMETERS
                    Public Const TEMPLATE_LIST_ID As String = "@TemplateListId"
                End Class
            End Class

            ''' <summary>
            ''' This routine's parameter names are those of JOB_TRANSACTION_HISTORY plus STAFF_ID
            ''' and STAFF_TYPE_ID, fifteen in all. A caller can fill the thirteen shared names the
            ''' same way for both routines and add the two staff filters for this one. Each still
            ''' needs its own class, because the constants are declared separately.
            ''' </summary>
            Public Class COST_VS_ESTIMATE
                Public Const ROUTINE_NAME As String = "[rpt].[CostVsEstimate]"

                Public Class PARAMETERS
                    Public Const JOB_ID As String = "@JobId"
                    Public Const GROUP_ID As String = "@GroupId"
                    ''' <summary>
                    ''' The cost centre, stage and cost category filters appear together on
                    ''' COST_VS_ESTIMATE, JOB_TRANSACTION_HISTORY and JOB_ESTIMATES_DETAIL. Their
                    ''' keys match COST_CENTRE_LIST, STAGE_LIST and COST_CATEGORY_LIST.
                    ''' </summary>
                    Public Const COST_CENTRE_ID As String = "@CostCentreId"
                    Public Const STAGE_ID As String = "@StageId"
                    Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const INCLUDE_ONLY_WITH_TRANSACTIONS As String = "@IncludeOnlyWithTransactions"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    ''' <summary>
                    ''' STAFF_ID and STAFF_TYPE_ID appear together here, on JOB_ANALYSIS and on
                    ''' SERVICE_ANALYSIS.
                    ''' </summary>
                    Public Const STAFF_ID As String = "@StaffId"
                    Public Const STAFF_TYPE_ID As String = "@StaffTypeId"
                End Class
            End Class

            ''' <summary>
            ''' This takes one analysis code id and no INCLUDE_INACTIVE flag.
            ''' </summary>
            Public Class ANALYSIS_CODE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[AnalysisCodeList]"

                Public Class PARAMETERS
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                End Class
            End Class

            Public Class APPROVAL_GROUP_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[ApprovalGroupList]"

                Public Class PARAMETERS
                    Public Const APPROVAL_GROUP_ID As String = "@ApprovalGroupId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' The brackets escape the word Assembly, which VB treats as a keyword, so it can serve
            ''' as a class name. Brackets are not part of an identifier, and the routine string is
            ''' unaffected.
            ''' </summary>
            Public Class [ASSEMBLY]
                Public Const ROUTINE_NAME As String = "[rpt].[Assembly]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' An assembly is filtered by its own id, by group and sort code, and by two
                    ''' flags.
                    ''' </summary>
                    Public Const ASSEMBLY_ID As String = "@AssemblyId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const INCLUDED_PICTURES As String = "@IncludedPictures"
                End Class
            End Class

            ''' <summary>
            ''' The balance sheet takes eight parameters: segment level, end period, the zero flag
            ''' and the five segments.
            ''' </summary>
            Public Class BALANCE_SHEET
                Public Const ROUTINE_NAME As String = "[rpt].[BalanceSheet]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' SEGMENT_LEVEL appears only on the statement routines: the balance sheet,
                    ''' profit and loss, the trial balance and their project variants. Each of them
                    ''' also takes SEGMENT1 to SEGMENT5.
                    ''' </summary>
                    Public Const SEGMENT_LEVEL As String = "@SegmentLevel"
                    ''' <summary>
                    ''' This takes only an end period, with no start. PROJECT_FINANCIAL_POSITION and
                    ''' TRIAL_BALANCE do the same, while the profit and loss routines take both ends
                    ''' of a period range.
                    ''' </summary>
                    Public Const END_PERIOD_ID As String = "@EndPeriodId"
                    Public Const INCLUDE_ZERO As String = "@IncludeZero"
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                End Class
            End Class

            ''' <summary>
            ''' Deposits are filtered by bank, by deposit line and by posted date.
            ''' </summary>
            Public Class BANK_DEPOSIT_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[BankDepositList]"

                Public Class PARAMETERS
                    Public Const BANK_ID As String = "@BankId"
                    Public Const BANK_DEPOSIT_LINE_ID As String = "@BankDepositLineId"
                    Public Const BANK_DEPOSIT_POSTED_DATE As String = "@PostedDate"
                End Class
            End Class

            ''' <summary>
            ''' The class is named BANK_TRANFER_LIST, and references must use that spelling exactly.
            ''' Its routine string is "[rpt].[BankTransferList]", and only that string reaches the
            ''' database.
            ''' </summary>
            Public Class BANK_TRANFER_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[BankTransferList]"

                Public Class PARAMETERS
                    Public Const BANK_ID As String = "@BankId"
                    ''' <summary>
                    ''' This member carries the transfer line parameter despite its deposit name.
                    ''' Match it to the procedure by its value, not by its name.
                    ''' </summary>
                    Public Const BANK_DEPOSIT_LINE_ID As String = "@BankTransferLineId"
                    Public Const BANK_DEPOSIT_POSTED_DATE As String = "@PostedDate"
                End Class
            End Class

            ''' <summary>
            ''' The date range, tax code and two supplier filters are all separate. The
            ''' amended-supplier filter uses its own plural value.
            ''' </summary>
            Public Class TAXABLE_PAYMENTS
                Public Const ROUTINE_NAME As String = "[rpt].[TaxablePayments]"

                Public Class PARAMETERS
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const AMENDED_SUPPLIER_ID As String = "@AmendedSuppliersId"
                End Class
            End Class

            Public Class BANK_RECONCILIATION
                Public Const ROUTINE_NAME As String = "[rpt].[BankReconciliation]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                End Class
            End Class

            ''' <summary>
            ''' The budget list takes twelve parameters: account, account type, the five segments,
            ''' sort code, year, budget type, project and the inactive flag.
            ''' </summary>
            Public Class BUDGET_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[BudgetList]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const ACCOUNT_TYPE As String = "@AccountType"
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                    Public Const SORT_CODE As String = "@SortCode"
                    Public Const YEAR_ID As String = "@YearId"
                    ''' <summary>
                    ''' BUDGET_TYPE appears only here. PROJECT_BUDGETS has the same account and
                    ''' segment set but takes INCLUDE_SUB_PROJECTS in its place.
                    ''' </summary>
                    Public Const BUDGET_TYPE As String = "@BudgetType"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' The cashbook list takes a date range, a bank account, and three flags: payments,
            ''' receipts and inactive.
            ''' </summary>
            Public Class CASHBOOK_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[CashbookList]"

                Public Class PARAMETERS
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const BANK_ACCOUNT_ID As String = "@BankAccountId"
                    ''' <summary>
                    ''' Payments and receipts each have their own flag.
                    ''' </summary>
                    Public Const INCLUDE_PAYMENTS As String = "@IncludePayments"
                    Public Const INCLUDE_RECEIPTS As String = "@IncludeReceipts"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class CASHBOOK_PAYMENTS
                Public Const ROUTINE_NAME As String = "[rpt].[CashbookPayments]"

                Public Class PARAMETERS
                    Public Const CASHBOOK_LINE_ID As String = "@CashbookLineId"
                End Class
            End Class

            ''' <summary>
            ''' This routine has the same single parameter as CASHBOOK_PAYMENTS, under a different
            ''' routine string.
            ''' </summary>
            Public Class CASHBOOK_RECEIPTS
                Public Const ROUTINE_NAME As String = "[rpt].[CashbookReceipts]"

                Public Class PARAMETERS
                    Public Const CASHBOOK_LINE_ID As String = "@CashbookLineId"
                End Class
            End Class

            Public Class CASHBOOK_TRANSACTION
                Public Const ROUTINE_NAME As String = "[rpt].[CashbookTransaction]"

                Public Class PARAMETERS
                    Public Const CASHBOOK_ID As String = "@CashbookId"
                End Class
            End Class

            ''' <summary>
            ''' The chart of accounts takes account, account type, the five segments and the
            ''' inactive flag. That is the account part of ACCOUNT_TRANSACTION_HISTORY without its
            ''' periods, project or second flag.
            ''' </summary>
            Public Class CHART_OF_ACCOUNTS
                Public Const ROUTINE_NAME As String = "[rpt].[ChartOfAccounts]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const ACCOUNT_TYPE As String = "@AccountType"
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list: the contract key and the inactive flag.
            ''' </summary>
            Public Class CONTRACT_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[ContractList]"

                Public Class PARAMETERS
                    Public Const CONTRACT_ID As String = "@ContractId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list: the contract type key and the inactive flag.
            ''' </summary>
            Public Class CONTRACT_TYPE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[ContractTypeList]"

                Public Class PARAMETERS
                    Public Const CONTRACT_TYPE_ID As String = "@ContractTypeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This takes one costed invoice id.
            ''' </summary>
            Public Class COSTED_INVOICE
                Public Const ROUTINE_NAME As String = "[rpt].[CostedInvoice]"

                Public Class PARAMETERS
                    Public Const COSTED_INVOICE_ID As String = "@CostedInvoiceId"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list. Its key matches the COST_CATEGORY_ID filter of
            ''' the job routines.
            ''' </summary>
            Public Class COST_CATEGORY_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[CostCategoryList]"

                Public Class PARAMETERS
                    Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list. Its key matches the COST_CENTRE_ID filter of
            ''' the job routines.
            ''' </summary>
            Public Class COST_CENTRE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[CostCentreList]"

                Public Class PARAMETERS
                    Public Const COST_CENTRE_ID As String = "@CostCentreId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list: the currency key and the inactive flag.
            ''' </summary>
            Public Class CURRENCY_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[CurrencyList]"

                Public Class PARAMETERS
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' The customer aged balance takes nine parameters, including the as-at transaction
            ''' date and the age-balance flag. SUPPLIER_AGED_BALANCE_LIST has the same set without
            ''' territory and industry.
            ''' </summary>
            Public Class CUSTOMER_AGED_BALANCE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[CustomerAgedBalanceList]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const TRADING_TERMS_ID As String = "@TradingTermsId"
                    ''' <summary>
                    ''' This is a second trading term filter beside TRADING_TERMS_ID. The two are
                    ''' bound independently. Of the aged-balance and statement routines, only the
                    ''' two aged-balance lists declare it.
                    ''' </summary>
                    Public Const OVERRIDDEN_TRADING_TERM_ID As String = "@OverriddenTradingTermId"
                    ''' <summary>
                    ''' This is one date, not a range. The aged-balance and statement routines take
                    ''' TRANSACTION_DATE with no START_DATE or END_DATE, so a caller holding a range
                    ''' has nothing to bind its start to.
                    ''' </summary>
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    ''' <summary>
                    ''' AGE_BALANCE pairs with TRANSACTION_DATE on all four aged-balance and
                    ''' statement routines, customer and supplier alike.
                    ''' </summary>
                    Public Const AGE_BALANCE As String = "@AgeBalance"
                End Class

            End Class

            Public Class CUSTOMER_GROUPS
                Public Const ROUTINE_NAME As String = "[rpt].[CustomerGroups]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_GROUP_ID As String = "@CustomerGroupId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This is the widest inactivity filter set in this file, covering customer,
            ''' classification, analysis, sales rep and location.
            ''' </summary>
            Public Class CUSTOMER_INACTIVITY
                ''' <summary>
                ''' Customer inactivity is measured from a single START_DATE. No end date is
                ''' declared, so the routine's upper bound, if any, is not set from this side.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[CustomerInactivity]"

                Public Class PARAMETERS
                    Public Const START_DATE As String = "@StartDate"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const SALES_REP_ID As String = "@SalesRepId"
                    Public Const LOCATION_ID As String = "@LocationId"
                End Class
            End Class

            ''' <summary>
            ''' This takes one customer journal id.
            ''' </summary>
            Public Class CUSTOMER_JOURNAL
                Public Const ROUTINE_NAME As String = "[rpt].[CustomerJournal]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_JOURNAL_ID As String = "@CustomerJournalId"
                End Class
            End Class

            ''' <summary>
            ''' This takes one delivery method id and no inactive flag.
            ''' </summary>
            Public Class DELIVERY_METHOD_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[DeliveryMethodList]"

                Public Class PARAMETERS
                    Public Const DELIVERY_METHOD_ID As String = "@DeliveryMethodId"
                End Class
            End Class

            ''' <summary>
            ''' This takes one depreciation run id.
            ''' </summary>
            Public Class DEPRECIATION_RUN
                Public Const ROUTINE_NAME As String = "[rpt].[DepreciationRun]"

                Public Class PARAMETERS
                    Public Const DEPRECIATION_RUN_ID As String = "@DepreciationRunId"
                End Class
            End Class

            ''' <summary>
            ''' This takes one fixed asset journal id.
            ''' </summary>
            Public Class FIXED_ASSET_JOURNAL
                Public Const ROUTINE_NAME As String = "[rpt].[FixedAssetJournal]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_JOURNAL_ID As String = "@FixedAssetJournalId"
                End Class
            End Class

            ''' <summary>
            ''' The customer list takes six parameters: customer, group, sort code, industry,
            ''' territory and the inactive flag. SUPPLIER_LIST takes the supplier form of the same
            ''' set without industry and territory.
            ''' </summary>
            Public Class CUSTOMER_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[CustomerList]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' The customer outstanding order list takes twelve parameters.
            ''' CUSTOMER_OUTSTANDING_QUOTE_LIST has the same names with one swap: DATE_TYPE here,
            ''' STATUS_ID there. A shared filter builder has to handle that one difference per
            ''' routine.
            ''' </summary>
            Public Class CUSTOMER_OUTSTANDING_ORDER_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[CustomerOutstandingOrderList]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const DATE_TYPE As String = "@DateType"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                End Class
            End Class

            ''' <summary>
            ''' This matches the customer outstanding order list, with STATUS_ID in place of
            ''' DATE_TYPE.
            ''' </summary>
            Public Class CUSTOMER_OUTSTANDING_QUOTE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[CustomerOutstandingQuoteList]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                    Public Const STATUS_ID As String = "@StatusId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                End Class
            End Class

            Public Class CUSTOMER_SPECIAL_PRICE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[CustomerSpecialPriceList]"

                Public Class PARAMETERS
                    Public Const SPECIAL_PRICE_ID As String = "@SpecialPriceId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' The customer statement list has the aged-balance filters without
            ''' OVERRIDDEN_TRADING_TERM_ID, plus IGNORE_NEGATIVE_BALANCES, nine parameters in all.
            ''' </summary>
            Public Class CUSTOMER_STATEMENT_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[CustomerStatementList]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const TRADING_TERMS_ID As String = "@TradingTermsId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const AGE_BALANCE As String = "@AgeBalance"
                    ''' <summary>
                    ''' Only the customer statement takes this flag, and SUPPLIER_STATEMENT_LIST has
                    ''' no counterpart.
                    ''' </summary>
                    Public Const IGNORE_NEGATIVE_BALANCES As String = "@IgnoreNegativeBalances"
                End Class
            End Class

            ''' <summary>
            ''' The customer transaction history takes customer, group, sort code, territory,
            ''' industry, two flags and a date range. SUPPLIER_TRANSACTION_HISTORY has the same set
            ''' minus territory and industry.
            ''' </summary>
            Public Class CUSTOMER_TRANSACTION_HISTORY
                Public Const ROUTINE_NAME As String = "[rpt].[CustomerTransactionHistory]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const INCLUDE_ONLY_WITH_TRANSACTIONS As String = "@IncludeOnlyWithTransactions"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' The customer withheld agreement filters by customer, its sort code and group, the
            ''' tax-number flag and a date range.
            ''' </summary>
            Public Class CUSTOMER_WITHHELD_AGREEMENT
                Public Const ROUTINE_NAME As String = "[rpt].[CustomerWithheldAgreement]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const CUSTOMER_SORT_CODE_ID As String = "@CustomerSortCodeId"
                    Public Const CUSTOMER_GROUP_ID As String = "@CustomerGroupId"
                    ''' <summary>
                    ''' The customer and supplier withheld-agreement routines mirror each other,
                    ''' each with its own prefixed names, so neither can be called with the other's
                    ''' constants.
                    ''' </summary>
                    Public Const CUSTOMER_WITH_TAX_NUMBER_ONLY As String = "@CustomerWithTaxNumberOnly"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            ''' <summary>
            ''' This routine takes one key, named like the TABLES.CUSTOM_REPORT id column, and
            ''' nothing else.
            ''' </summary>
            Public Class DELETE_CUSTOM_REPORT
                ''' <summary>
                ''' Unlike the report routines, this one and the other lower-case delete and merge
                ''' routines take only the key or the column values of an entry under TABLES, not
                ''' report filters.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[deleteCustomReport]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' Dropping the @ from this value gives "CustomReportId", the value of
                    ''' TABLES.CUSTOM_REPORT.FIELDS.CUSTOM_REPORT_ID. So an id read from that column
                    ''' by its field constant can be bound here without renaming.
                    ''' </summary>
                    Public Const CUSTOM_REPORT_ID As String = "@CustomReportId"
                End Class
            End Class

            Public Class DELETE_REPORT_SET
                ''' <summary>
                ''' This takes only the set id. Detail rows are removed through
                ''' DELETE_REPORT_SET_DETAIL, which takes the detail id.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[deleteReportSet]"

                Public Class PARAMETERS
                    Public Const REPORT_SET_ID As String = "@ReportSetId"
                End Class
            End Class

            ''' <summary>
            ''' This takes the detail key. The parent set id is not a parameter here.
            ''' </summary>
            Public Class DELETE_REPORT_SET_DETAIL
                Public Const ROUTINE_NAME As String = "[rpt].[deleteReportSetDetail]"

                Public Class PARAMETERS
                    Public Const REPORT_SET_DETAIL_ID As String = "@ReportSetDetailId"
                End Class
            End Class

            ''' <summary>
            ''' The fixed asset list takes eleven parameters: the asset, depreciation book, group,
            ''' sort code, custodian, location, asset type, condition and property type filters,
            ''' plus two flags.
            ''' </summary>
            Public Class FIXED_ASSET_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[FixedAssetList]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const DEPRECIATION_BOOK_ID As String = "@DepreciationBookId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    ''' <summary>
                    ''' The custodian, asset type, asset condition and property type filters match
                    ''' the keys of CUSTODIANS, ASSET_TYPES, ASSET_CONDITIONS and PROPERTY_TYPES.
                    ''' </summary>
                    Public Const CUSTODIAN_ID As String = "@CustodianId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const ASSET_TYPE_ID As String = "@AssetTypeId"
                    Public Const ASSET_CONDITION_ID As String = "@AssetConditionId"
                    Public Const PROPERTY_TYPE_ID As String = "@PropertyTypeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    ''' <summary>
                    ''' This is the only routine in this file with an under-maintenance flag.
                    ''' </summary>
                    Public Const INCLUDE_UNDER_MAINTENANCE As String = "@IncludeUnderMaintenance"
                End Class

            End Class

            ''' <summary>
            ''' This takes one general ledger journal id.
            ''' </summary>
            Public Class GENERAL_LEDGER_JOURNAL
                Public Const ROUTINE_NAME As String = "[rpt].[GeneralLedgerJournal]"

                Public Class PARAMETERS
                    Public Const GENERAL_LEDGER_JOURNAL_ID As String = "@GeneralLedgerJournalId"
                End Class
            End Class

            Public Class GROSS_PROFIT_AND_SALES
                Public Const ROUTINE_NAME As String = "[rpt].[GrossProfitAndSales]"

                Public Class PARAMETERS
                    Public Const START_DATE As String = "@StartDate"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
                    Public Const PRODUCT_SORT_CODE_ID As String = "@ProductSortCodeId"
                    Public Const INCLUDE_INACTIVE_PRODUCTS As String = "@IncludeInactiveProducts"
                    Public Const SHOW_PRODUCTS_WITH_ZERO_QTY As String = "@ShowProductsWithZeroQty"
                    Public Const SALES_ANALYSIS_ID As String = "@SalesAnalysisId"
                    Public Const SALES_REP_ID As String = "@SalesRepId"
                End Class

            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list. Its key matches the INDUSTRY_ID filter of the
            ''' customer and sales routines.
            ''' </summary>
            Public Class INDUSTRIES
                Public Const ROUTINE_NAME As String = "[rpt].[Industries]"

                Public Class PARAMETERS
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' Inventory movement takes eight parameters. PRODUCT_QUANTITY_AND_VALUE declares the
            ''' same eight names, in a different order.
            ''' </summary>
            Public Class INVENTORY_MOVEMENT
                Public Const ROUTINE_NAME As String = "[rpt].[InventoryMovement]"

                Public Class PARAMETERS
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
                    Public Const PRODUCT_SORT_CODE_ID As String = "@ProductSortCodeId"
                    Public Const INCLUDE_INACTIVE_PRODUCTS As String = "@IncludeInactiveProducts"
                    Public Const SHOW_PRODUCTS_WITH_ZERO_QTY As String = "@ShowProductsWithZeroQty"
                End Class

            End Class

            Public Class INVENTORY_REORDER
                Public Const ROUTINE_NAME As String = "[rpt].[InventoryReorder]"

                Public Class PARAMETERS
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const INCLUDE_INACTIVE_PRODUCTS As String = "@IncludeInactiveProducts"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const [OPTION] As String = "@Option"
                    Public Const QUANTITY As String = "@Quantity"
                End Class

            End Class

            ''' <summary>
            ''' Significance takes a date range, sort order, top number and the product group and
            ''' sort code. It has no product id or location.
            ''' </summary>
            Public Class INVENTORY_SIGNIFICANCE
                Public Const ROUTINE_NAME As String = "[rpt].[InventorySignificance]"

                Public Class PARAMETERS
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const SORT_ORDER As String = "@SortOrder"
                    ''' <summary>
                    ''' TOP_NUMBER and SORT_ORDER appear together only on this routine.
                    ''' </summary>
                    Public Const TOP_NUMBER As String = "@TopNumber"
                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
                    Public Const PRODUCT_SORT_CODE_ID As String = "@ProductSortCodeId"
                End Class
            End Class

            Public Class INVENTORY_TRANSACTION_HISTORY
                Public Const ROUTINE_NAME As String = "[rpt].[InventoryTransactionHistory]"

                Public Class PARAMETERS
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const INCLUDE_ONLY_WITH_TRANSACTIONS As String = "@IncludeOnlyWithTransactions"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            ''' <summary>
            ''' This takes a single job id and a zero-records flag.
            ''' </summary>
            Public Class JOB_ACTUAL_VS_BUDGET
                Public Const ROUTINE_NAME As String = "[rpt].[JobActualVsBudget]"

                Public Class PARAMETERS
                    Public Const JOB_ID As String = "@JobId"
                    ''' <summary>
                    ''' This works per job. JOB_PROJECT_ACTUAL_VS_BUDGET takes a project with the
                    ''' sub-project flag in place of the job, and the same zero-records flag.
                    ''' </summary>
                    Public Const INCLUDE_ZERO_RECORDS As String = "@IncludeZeroRecords"
                End Class
            End Class

            ''' <summary>
            ''' This is the project form of JOB_ACTUAL_VS_BUDGET: a project, the sub-project flag
            ''' and the same zero-records flag.
            ''' </summary>
            Public Class JOB_PROJECT_ACTUAL_VS_BUDGET
                Public Const ROUTINE_NAME As String = "[rpt].[JobProjectActualVsBudget]"

                Public Class PARAMETERS
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                    Public Const INCLUDE_ZERO_RECORDS As String = "@IncludeZeroRecords"
                End Class
            End Class

            ''' <summary>
            ''' Job analysis takes twelve parameters: a date range, job, group, status, staff, cost
            ''' centre, stage, staff type, project and two flags. It has no customer or cost
            ''' category filter.
            ''' </summary>
            Public Class JOB_ANALYSIS
                Public Const ROUTINE_NAME As String = "[rpt].[JobAnalysis]"

                Public Class PARAMETERS
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const JOB_ID As String = "@JobId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const STATUS_ID As String = "@StatusId"
                    Public Const STAFF_ID As String = "@StaffId"
                    Public Const COST_CENTRE_ID As String = "@CostCentreId"
                    Public Const STAGE_ID As String = "@StageId"
                    Public Const STAFF_TYPE_ID As String = "@StaffTypeId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                End Class
            End Class

            ''' <summary>
            ''' This takes one job cost id.
            ''' </summary>
            Public Class JOB_COST
                Public Const ROUTINE_NAME As String = "[rpt].[JobCost]"

                Public Class PARAMETERS
                    Public Const JOB_COST_ID As String = "@JobCostId"
                End Class
            End Class

            ''' <summary>
            ''' This takes one job credit id.
            ''' </summary>
            Public Class JOB_CREDIT
                Public Const ROUTINE_NAME As String = "[rpt].[JobCredit]"

                Public Class PARAMETERS
                    Public Const JOB_CREDIT_ID As String = "@JobCreditId"
                End Class
            End Class

            ''' <summary>
            ''' Job detail takes twelve parameters. It shares nine names with JOB_SUMMARY, adds cost
            ''' centre, stage and the pictures flag, and has no processing date.
            ''' </summary>
            Public Class JOB_DETAIL
                Public Const ROUTINE_NAME As String = "[rpt].[JobDetail]"

                Public Class PARAMETERS
                    Public Const JOB_ID As String = "@JobId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const STATUS_ID As String = "@StatusId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const COST_CENTRE_ID As String = "@CostCentreId"
                    Public Const STAGE_ID As String = "@StageId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const INCLUDE_ONLY_WITH_TRANSACTIONS As String = "@IncludeOnlyWithTransactions"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                    Public Const INCLUDED_PICTURES As String = "@IncludedPictures"
                End Class

            End Class

            ''' <summary>
            ''' This takes one job estimate id.
            ''' </summary>
            Public Class JOB_ESTIMATE
                Public Const ROUTINE_NAME As String = "[rpt].[JobEstimate]"

                Public Class PARAMETERS
                    Public Const JOB_ESTIMATE_ID As String = "@JobEstimateId"
                End Class
            End Class

            Public Class JOB_PREINVOICE
                Public Const ROUTINE_NAME As String = "[rpt].[PreInvoice]"

                Public Class PARAMETERS
                    Public Const JOB_PREINVOICE_ID As String = "@PreInvoiceId"
                End Class
            End Class

            ''' <summary>
            ''' This takes one job journal id.
            ''' </summary>
            Public Class JOB_JOURNAL
                Public Const ROUTINE_NAME As String = "[rpt].[JobJournal]"

                Public Class PARAMETERS
                    Public Const JOB_JOURNAL_ID As String = "@JobJournalId"
                End Class
            End Class

            Public Class JOB_GROUP_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[JobGroupList]"

                Public Class PARAMETERS
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' Job inactivity takes a START_DATE, the inactive flag and a status filter, and no end
            ''' date.
            ''' </summary>
            Public Class JOB_INACTIVITY
                Public Const ROUTINE_NAME As String = "[rpt].[JobInactivity]"

                Public Class PARAMETERS
                    Public Const START_DATE As String = "@StartDate"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const STATUS_ID As String = "@StatusId"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter list: the job key and the inactive flag.
            ''' </summary>
            Public Class JOB_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[JobList]"

                Public Class PARAMETERS
                    Public Const JOB_ID As String = "@JobId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' Job summary shares nine parameter names with JOB_DETAIL and adds PROCESSING_DATE,
            ''' ten in all.
            ''' </summary>
            Public Class JOB_SUMMARY
                Public Const ROUTINE_NAME As String = "[rpt].[JobSummary]"

                Public Class PARAMETERS
                    Public Const JOB_ID As String = "@JobId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const STATUS_ID As String = "@StatusId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const INCLUDE_ONLY_WITH_TRANSACTIONS As String = "@IncludeOnlyWithTransactions"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                    ''' <summary>
                    ''' PROCESSING_DATE appears only here and on SERVICE_REQUESTS_SUMMARY, and
                    ''' neither routine takes a date range.
                    ''' </summary>
                    Public Const PROCESSING_DATE As String = "@ProcessingDate"
                End Class
            End Class

            ''' <summary>
            ''' Job transaction history takes thirteen parameters. COST_VS_ESTIMATE repeats all of
            ''' them and adds the two staff filters.
            ''' </summary>
            Public Class JOB_TRANSACTION_HISTORY
                Public Const ROUTINE_NAME As String = "[rpt].[JobTransactionHistory]"

                Public Class PARAMETERS
                    Public Const JOB_ID As String = "@JobId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const COST_CENTRE_ID As String = "@CostCentreId"
                    Public Const STAGE_ID As String = "@StageId"
                    Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const INCLUDE_ONLY_WITH_TRANSACTIONS As String = "@IncludeOnlyWithTransactions"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' The routine string is "[rpt].[JobEstimateDetails]", singular Estimate, while the
            ''' class name is plural.
            ''' </summary>
            Public Class JOB_ESTIMATES_DETAIL
                Public Const ROUTINE_NAME As String = "[rpt].[JobEstimateDetails]"

                Public Class PARAMETERS
                    Public Const JOB_ID As String = "@JobId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const STAGE_ID As String = "@StageId"
                    Public Const STATUS_ID As String = "@StatusId"
                    Public Const COST_CENTRE_ID As String = "@CostCentreId"
                    Public Const COST_CATEGORY_ID As String = "@CostCategoryId"
                    ''' <summary>
                    ''' The estimate status is a separate filter from STATUS_ID. Both are declared
                    ''' and can be bound together, each with its own value.
                    ''' </summary>
                    Public Const JOB_ESTIMATE_STATUS_ID As String = "@JobEstimateStatusId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    ''' <summary>
                    ''' This class has no member named INCLUDE_SUB_PROJECTS, so code written against
                    ''' that name for other job routines will not compile against this class. It has
                    ''' to use INCLUDE_SUB_PROJECT.
                    ''' </summary>
                    Public Const INCLUDE_SUB_PROJECT As String = "@IncludeSubProjects"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' The routine string is "[rpt].[JobOutstandingRetentions]", without the Detail suffix
            ''' the class name carries.
            ''' </summary>
            Public Class JOB_OUTSTANDING_RETENTIONS_DETAIL
                Public Const ROUTINE_NAME As String = "[rpt].[JobOutstandingRetentions]"

                Public Class PARAMETERS
                    Public Const JOB_ID As String = "@JobId"
                    Public Const JOB_GROUP_ID As String = "@JobGroupId"
                    Public Const JOB_STATUS_ID As String = "@JobStatusId"
                    Public Const JOB_SORT_CODE_ID As String = "@JobSortCodeId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const CUSTOMER_GROUP_ID As String = "@CustomerGroupId"
                    Public Const CUSTOMER_SORT_CODE_ID As String = "@CustomerSortCodeId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    ''' <summary>
                    ''' As in JOB_ESTIMATES_DETAIL, the member name is singular while the parameter
                    ''' value is plural.
                    ''' </summary>
                    Public Const INCLUDE_SUB_PROJECT As String = "@IncludeSubProjects"
                End Class
            End Class

            ''' <summary>
            ''' This takes only a date range.
            ''' </summary>
            Public Class JOURNALS
                ''' <summary>
                ''' JOURNALS takes only START_DATE and END_DATE and no id, so it has no
                ''' single-journal form here. The journal document routines each take their own id.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[Journals]"

                Public Class PARAMETERS
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list: the labour rate key and the inactive flag.
            ''' </summary>
            Public Class LABOUR_RATE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[LabourRateList]"

                Public Class PARAMETERS
                    Public Const LABOUR_RATE_ID As String = "@LabourRateId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class LOCATION_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[LocationList]"

                Public Class PARAMETERS
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' The three manufacture routines each take a single id named after their document:
            ''' issue, return and order.
            ''' </summary>
            Public Class MANUFACTURE_ISSUE
                Public Const ROUTINE_NAME As String = "[rpt].[ManufactureIssue]"

                Public Class PARAMETERS
                    Public Const MANUFACTURE_ISSUE_ID As String = "@ManufactureIssueId"
                End Class
            End Class

            Public Class MANUFACTURE_RETURN
                Public Const ROUTINE_NAME As String = "[rpt].[ManufactureReturn]"

                Public Class PARAMETERS
                    Public Const MANUFACTURE_RETURN_ID As String = "@ManufactureReturnId"
                End Class
            End Class

            Public Class MANUFACTURE_ORDER
                Public Const ROUTINE_NAME As String = "[rpt].[ManufactureOrder]"

                Public Class PARAMETERS
                    Public Const MANUFACTURE_ORDER_ID As String = "@ManufactureOrderId"
                End Class
            End Class

            ''' <summary>
            ''' The merge routine writes a custom report row. Its eight parameters carry the
            ''' report's columns and an application key.
            ''' </summary>
            Public Class MERGE_CUSTOM_REPORT
                ''' <summary>
                ''' The parameters mirror the CUSTOM_REPORT columns with three exceptions:
                ''' CreatedBy, CreatedOn and RecordStamp have no parameter here. ApplicationKey is
                ''' the reverse, with a parameter here and no column there.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[mergeCustomReport]"

                Public Class PARAMETERS
                    Public Const CUSTOM_REPORT_ID As String = "@CustomReportId"
                    Public Const REPORT_NAME As String = "@ReportName"
                    Public Const REPORT_GROUP As String = "@ReportGroup"
                    Public Const TOOLTIP_TEXT As String = "@TooltipText"
                    ''' <summary>
                    ''' ReportData is passed whole through this single parameter. Nothing in these
                    ''' constants splits the layout across several parameters.
                    ''' </summary>
                    Public Const REPORT_DATA As String = "@ReportData"
                    ''' <summary>
                    ''' The merge takes LastModifiedBy and LastModifiedOn as inputs, so the caller
                    ''' supplies the user and time. There are no Created parameters to send, even
                    ''' for a new row.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    ''' <summary>
                    ''' ApplicationKey appears on all three merge routines but in none of the column
                    ''' lists under TABLES.
                    ''' </summary>
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            ''' <summary>
            ''' This merge writes a report set row from fifteen parameters. Most of them drop the @
            ''' to give a column name under TABLES.REPORT_SET.
            ''' </summary>
            Public Class MERGE_REPORT_SET
                Public Const ROUTINE_NAME As String = "[rpt].[mergeReportSet]"

                Public Class PARAMETERS
                    Public Const REPORT_SET_ID As String = "@ReportSetId"
                    Public Const NAME As String = "@Name"
                    Public Const GROUP_NAME As String = "@GroupName"
                    Public Const OUTPUT_TYPE_ID As String = "@OutputTypeId"
                    Public Const FILE_TYPE_ID As String = "@FileTypeId"
                    ''' <summary>
                    ''' The file destination, printer and email parameters each map to a REPORT_SET
                    ''' column of the same bare name.
                    ''' </summary>
                    Public Const FILE_DESTINATION As String = "@FileDestination"
                    Public Const PRINTER As String = "@Printer"
                    Public Const EMAIL As String = "@Email"
                    Public Const SCHEDULE_TYPE_ID As String = "@ScheduleTypeId"
                    ''' <summary>
                    ''' The schedule type and frequency ids map to the REPORT_SET columns of the
                    ''' same bare names. The start time is the one schedule value whose parameter
                    ''' and column names differ.
                    ''' </summary>
                    Public Const SCHEDULE_FREQUENCY_ID As String = "@ScheduleFrequencyId"
                    ''' <summary>
                    ''' TABLES.REPORT_SET has no StartDateTime column; the nearest it lists is
                    ''' ScheduleStartTime. Code that turns parameter names into column names by
                    ''' dropping the @ would not find a column for this one.
                    ''' </summary>
                    Public Const START_DATE_TIME As String = "@StartDateTime"
                    Public Const SCHEDULE_DETAIL As String = "@ScheduleDetail"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            ''' <summary>
            ''' This merge writes one detail row of a report set, and takes nine parameters. Unlike
            ''' MERGE_REPORT_SET, it has no LastModified parameters.
            ''' </summary>
            Public Class MERGE_REPORT_SET_DETAIL
                Public Const ROUTINE_NAME As String = "[rpt].[mergeReportSetDetail]"

                Public Class PARAMETERS
                    Public Const REPORT_SET_DETAIL_ID As String = "@ReportSetDetailId"
                    ''' <summary>
                    ''' This ties a detail row to its parent set. TABLES.REPORT_SET_DETAIL lists
                    ''' ReportSetId beside its own ReportSetDetailId.
                    ''' </summary>
                    Public Const REPORT_SET_ID As String = "@ReportSetId"
                    Public Const NAME As String = "@Name"
                    Public Const [MODULE] As String = "@Module"
                    Public Const REPORT_FULL_NAME As String = "@ReportFullName"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const REPORT_PARAMETERS As String = "@Parameters"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                    Public Const SORT_ORDER As String = "@SortOrder"
                End Class
            End Class

            ''' <summary>
            ''' This takes a transaction id and a transaction type, both as separate parameters.
            ''' BANK_RECONCILIATION takes the same transaction id name without a type.
            ''' </summary>
            Public Class PERIODIC_BILL
                Public Const ROUTINE_NAME As String = "[rpt].[PeriodicBill]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_ID As String = "@TransactionId"
                    Public Const TRANSACTION_TYPE As String = "@TransactionType"
                End Class
            End Class

            ''' <summary>
            ''' Periodic bills take twelve parameters: customer filters, a project with its
            ''' sub-project flag, a schedule, a date range, a bill-specific inactive flag and a
            ''' system date.
            ''' </summary>
            Public Class PERIODIC_BILLS
                Public Const ROUTINE_NAME As String = "[rpt].[PeriodicBills]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                    Public Const SCHEDULE_ID As String = "@ScheduleId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const INCLUDE_INACTIVE_PERIODIC_BILLS As String = "@IncludeInactivePeriodicBills"
                    ''' <summary>
                    ''' SYSTEM_DATE is separate from the START_DATE and END_DATE range. No other
                    ''' routine in this file takes it.
                    ''' </summary>
                    Public Const SYSTEM_DATE As String = "@SystemDate"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter list: the meter key and the inactive flag.
            ''' </summary>
            Public Class METER_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[MeterList]"

                Public Class PARAMETERS
                    Public Const METER_ID As String = "@MeterId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' Preferred supplier takes product, product group and product sort code, plus a single
            ''' flag. It has no location, inactive or date parameter.
            ''' </summary>
            Public Class PREFERRED_SUPPLIER
                Public Const ROUTINE_NAME As String = "[rpt].[PreferredSupplier]"

                Public Class PARAMETERS
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
                    Public Const PRODUCT_SORT_CODE_ID As String = "@ProductSortCodeId"
                    ''' <summary>
                    ''' A single flag limits the report to products that have suppliers.
                    ''' </summary>
                    Public Const SHOW_ONLY_PRODUCTS_WITH_SUPPLIERS As String = "@ShowOnlyProductsWithSuppliers"
                End Class
            End Class

            ''' <summary>
            ''' The price list takes eight parameters, including SORT_BY and GROUP_BY, whose
            ''' accepted values are not shown here.
            ''' </summary>
            Public Class PRICE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[PriceList]"

                Public Class PARAMETERS
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const PRICE_SCALE_ID As String = "@PriceScaleId"
                    Public Const SORT_BY As String = "@SortBy"
                    Public Const GROUP_BY As String = "@GroupBy"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    ''' <summary>
                    ''' The zero-price flag appears only on PRICE_LIST. SORT_BY and GROUP_BY above
                    ''' are also unique to this routine.
                    ''' </summary>
                    Public Const INCLUDE_PRODUCTS_WITH_ZERO_PRICE As String = "@IncludeProductsWithZeroPrice"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list: the price scale key and the inactive flag.
            ''' </summary>
            Public Class PRICE_SCALE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[PriceScaleList]"

                Public Class PARAMETERS
                    Public Const PRICE_SCALE_ID As String = "@PriceScaleId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list. Its key matches the PRIORITY_ID filter of the
            ''' service routines.
            ''' </summary>
            Public Class PRIORITY_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[PriorityList]"

                Public Class PARAMETERS
                    Public Const PRIORITY_ID As String = "@PriorityId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' The catalogue takes PRODUCT_LIST's five parameters plus the barcode flag.
            ''' </summary>
            Public Class PRODUCT_CATALOGUE
                Public Const ROUTINE_NAME As String = "[rpt].[ProductCatalogue]"

                Public Class PARAMETERS
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    ''' <summary>
                    ''' A barcode flag sits beside INCLUDED_PICTURES, and only the product catalogue
                    ''' takes it.
                    ''' </summary>
                    Public Const INCLUDE_WITHOUT_BARCODE As String = "@IncludeWithoutBarcode"
                    Public Const INCLUDED_PICTURES As String = "@IncludedPictures"
                End Class
            End Class

            Public Class PRODUCT_GROUP_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[ProductGroupList]"

                Public Class PARAMETERS
                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' Product inactivity takes START_DATE with no end, the inactive flag, the
            ''' zero-quantity exclusion, and location, sort code and group.
            ''' </summary>
            Public Class PRODUCT_INACTIVITY_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[ProductInactivityList]"

                Public Class PARAMETERS
                    Public Const START_DATE As String = "@StartDate"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    ''' <summary>
                    ''' This flag is worded as an exclusion, while the inventory routines use
                    ''' SHOW_PRODUCTS_WITH_ZERO_QTY, worded as an inclusion. They are different
                    ''' parameters on different routines, not the same flag under two names.
                    ''' </summary>
                    Public Const EXCLUDE_ZERO_QUANTITIES As String = "@ExcludeZeroQuantities"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const GROUP_ID As String = "@GroupId"
                End Class
            End Class

            ''' <summary>
            ''' The product list takes product, group, sort code, the inactive flag and the pictures
            ''' flag. PRODUCT_CATALOGUE has the same five plus a barcode flag.
            ''' </summary>
            Public Class PRODUCT_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[ProductList]"

                Public Class PARAMETERS
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const INCLUDED_PICTURES As String = "@IncludedPictures"
                End Class
            End Class

            ''' <summary>
            ''' Product outstanding orders take the DATE_TYPE and date range of the other
            ''' outstanding-order routines, with product, location, group and sort code. They have
            ''' no project filter.
            ''' </summary>
            Public Class PRODUCT_OUTSTANDING_ORDERS
                Public Const ROUTINE_NAME As String = "[rpt].[ProductOutstandingOrders]"

                Public Class PARAMETERS
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const DATE_TYPE As String = "@DateType"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' This takes the same eight parameter names as INVENTORY_MOVEMENT, declared in a
            ''' different order.
            ''' </summary>
            Public Class PRODUCT_QUANTITY_AND_VALUE
                Public Const ROUTINE_NAME As String = "[rpt].[ProductQuantityAndValue]"

                Public Class PARAMETERS
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
                    Public Const PRODUCT_SORT_CODE_ID As String = "@ProductSortCodeId"
                    Public Const INCLUDE_INACTIVE_PRODUCTS As String = "@IncludeInactiveProducts"
                    Public Const SHOW_PRODUCTS_WITH_ZERO_QTY As String = "@ShowProductsWithZeroQty"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            ''' <summary>
            ''' This takes a single PERIOD_ID plus STORES, with none of the segment or range
            ''' parameters of PROFIT_AND_LOSS. Code that fills the PROFIT_AND_LOSS set will not
            ''' match it.
            ''' </summary>
            Public Class BRIBERIX_PROFIT_AND_LOSS
                ''' <summary>
                ''' The routine string is "[rpt].[BribeRixProfitAndLoss]". It has to match the
                ''' database object name exactly, whatever the class is called.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[BribeRixProfitAndLoss]"

                Public Class PARAMETERS
                    Public Const PERIOD_ID As String = "@PeriodId"
                    Public Const STORES As String = "@Stores"
                End Class

            End Class

            ''' <summary>
            ''' Profit and loss takes nine parameters: segment level, a start and end period, the
            ''' zero flag and the five segments.
            ''' </summary>
            Public Class PROFIT_AND_LOSS
                Public Const ROUTINE_NAME As String = "[rpt].[ProfitAndLoss]"

                Public Class PARAMETERS
                    Public Const SEGMENT_LEVEL As String = "@SegmentLevel"
                    ''' <summary>
                    ''' This takes both START_PERIOD_ID and END_PERIOD_ID, unlike BALANCE_SHEET,
                    ''' which takes only an end period.
                    ''' </summary>
                    Public Const START_PERIOD_ID As String = "@StartPeriodId"
                    Public Const END_PERIOD_ID As String = "@EndPeriodId"
                    Public Const INCLUDE_ZERO As String = "@IncludeZero"
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                End Class

            End Class

            ''' <summary>
            ''' This takes exactly the same parameter names as PROFIT_AND_LOSS. The constants are
            ''' declared twice, so a change to one routine's signature has to be copied to the other
            ''' class by hand.
            ''' </summary>
            Public Class PROFIT_AND_LOSS_COMPARATIVE
                Public Const ROUTINE_NAME As String = "[rpt].[ProfitAndLossComparative]"

                Public Class PARAMETERS
                    Public Const SEGMENT_LEVEL As String = "@SegmentLevel"
                    Public Const START_PERIOD_ID As String = "@StartPeriodId"
                    Public Const END_PERIOD_ID As String = "@EndPeriodId"
                    Public Const INCLUDE_ZERO As String = "@IncludeZero"
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                End Class

            End Class

            ''' <summary>
            ''' Project budgets take twelve parameters. They share the account, segment, sort code,
            ''' year and project names with BUDGET_LIST.
            ''' </summary>
            Public Class PROJECT_BUDGETS
                Public Const ROUTINE_NAME As String = "[rpt].[ProjectBudgets]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const ACCOUNT_TYPE As String = "@AccountType"
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                    Public Const SORT_CODE As String = "@SortCode"
                    Public Const YEAR_ID As String = "@YearId"
                    ''' <summary>
                    ''' A project filter is required by neither name nor type here. Like the other
                    ''' parameters, it is just a name the caller binds a value to.
                    ''' </summary>
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class

            End Class

            ''' <summary>
            ''' This takes only an end period, like BALANCE_SHEET, and adds a project and the
            ''' sub-project flag.
            ''' </summary>
            Public Class PROJECT_FINANCIAL_POSITION
                Public Const ROUTINE_NAME As String = "[rpt].[ProjectFinancialPosition]"

                Public Class PARAMETERS
                    Public Const SEGMENT_LEVEL As String = "@SegmentLevel"
                    Public Const END_PERIOD_ID As String = "@EndPeriodId"
                    Public Const INCLUDE_ZERO As String = "@IncludeZero"
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                End Class

            End Class

            ''' <summary>
            ''' This is a two-parameter list: the project key and the inactive flag.
            ''' </summary>
            Public Class PROJECT_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[ProjectList]"

                Public Class PARAMETERS
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' Project profit and loss takes the nine PROFIT_AND_LOSS names plus PROJECT_ID and
            ''' INCLUDE_SUB_PROJECTS, eleven in all.
            ''' </summary>
            Public Class PROJECT_PROFIT_AND_LOSS
                Public Const ROUTINE_NAME As String = "[rpt].[ProjectProfitAndLoss]"

                Public Class PARAMETERS
                    Public Const SEGMENT_LEVEL As String = "@SegmentLevel"
                    Public Const START_PERIOD_ID As String = "@StartPeriodId"
                    Public Const END_PERIOD_ID As String = "@EndPeriodId"
                    Public Const INCLUDE_ZERO As String = "@IncludeZero"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                End Class

            End Class

            ''' <summary>
            ''' This routine's parameter names match PROJECT_PROFIT_AND_LOSS one for one, and the
            ''' two classes have to be kept aligned in the same way.
            ''' </summary>
            Public Class PROJECT_PROFIT_AND_LOSS_COMPARATIVE
                Public Const ROUTINE_NAME As String = "[rpt].[ProjectProfitAndLossComparative]"

                Public Class PARAMETERS
                    Public Const SEGMENT_LEVEL As String = "@SegmentLevel"
                    Public Const START_PERIOD_ID As String = "@StartPeriodId"
                    Public Const END_PERIOD_ID As String = "@EndPeriodId"
                    Public Const INCLUDE_ZERO As String = "@IncludeZero"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                End Class

            End Class

            ''' <summary>
            ''' The purchase document routines from here to PURCHASE_REQUISITION each take a single
            ''' id named after their document.
            ''' </summary>
            Public Class PURCHASE_CREDIT
                Public Const ROUTINE_NAME As String = "[rpt].[PurchaseCredit]"

                Public Class PARAMETERS
                    Public Const PURCHASE_CREDIT_ID As String = "@PurchaseCreditId"
                End Class
            End Class

            Public Class PURCHASE_DELIVERY
                Public Const ROUTINE_NAME As String = "[rpt].[PurchaseDelivery]"

                Public Class PARAMETERS
                    Public Const PURCHASE_DELIVERY_ID As String = "@PurchaseDeliveryId"
                End Class
            End Class

            ''' <summary>
            ''' Purchase details take supplier, group, sort code, analysis, a date range, a project
            ''' and a sub-project flag. PURCHASE_SUMMARY declares the same eight names.
            ''' </summary>
            Public Class PURCHASE_DETAILS
                Public Const ROUTINE_NAME As String = "[rpt].[PurchaseDetails]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECT As String = "@IncludeSubProject"
                End Class
            End Class

            Public Class PURCHASE_INVOICE
                Public Const ROUTINE_NAME As String = "[rpt].[PurchaseInvoice]"

                Public Class PARAMETERS
                    Public Const PURCHASE_INVOICE_ID As String = "@PurchaseInvoiceId"
                End Class
            End Class

            Public Class PURCHASE_ORDER
                Public Const ROUTINE_NAME As String = "[rpt].[PurchaseOrder]"

                Public Class PARAMETERS
                    Public Const PURCHASE_ORDER_ID As String = "@PurchaseOrderId"
                End Class
            End Class

            Public Class PURCHASE_REQUISITION
                Public Const ROUTINE_NAME As String = "[rpt].[PurchaseRequisition]"

                Public Class PARAMETERS
                    Public Const PURCHASE_REQUISITION_ID As String = "@PurchaseRequisitionId"
                End Class
            End Class

            ''' <summary>
            ''' The requisition list takes twelve parameters, the widest set among the purchase
            ''' routines in this file.
            ''' </summary>
            Public Class PURCHASE_REQUISITION_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[PurchaseRequisitionList]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const REQUESTED_BY_ID As String = "@RequestedById"
                    ''' <summary>
                    ''' REQUESTED_BY_ID and NEXT_ASSESSOR_ID are separate user filters with no
                    ''' counterpart on other purchase routines.
                    ''' </summary>
                    Public Const NEXT_ASSESSOR_ID As String = "@NextAssessorId"
                    Public Const APPROVAL_GROUP_ID As String = "@ApprovalGroupId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                    ''' <summary>
                    ''' Requisitions without a supplier are governed by this flag, separately from
                    ''' the SUPPLIER_ID filter.
                    ''' </summary>
                    Public Const INCLUDE_PREQ_WITHOUT_SUPPLIER As String = "@IncludePreqWithoutSupplier"
                End Class

            End Class

            ''' <summary>
            ''' This takes one purchase return id.
            ''' </summary>
            Public Class PURCHASE_RETURN
                Public Const ROUTINE_NAME As String = "[rpt].[PurchaseReturn]"

                Public Class PARAMETERS
                    Public Const PURCHASE_RETURN_ID As String = "@PurchaseReturnId"
                End Class
            End Class

            ''' <summary>
            ''' The parameter names match PURCHASES_BY_SUPPLIER, and only the declaration order of
            ''' the supplier group and sort code differs. Members are reached by name, so that order
            ''' carries no meaning.
            ''' </summary>
            Public Class PURCHASES_BY_PRODUCT
                ''' <summary>
                ''' Purchases by product take product, location, product group and sort code,
                ''' supplier, supplier sort code and group, and a date range.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[PurchasesByProduct]"

                Public Class PARAMETERS
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
                    Public Const PRODUCT_SORT_CODE_ID As String = "@ProductSortCodeId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const SUPPLIER_SORT_CODE_ID As String = "@SupplierSortCodeId"
                    Public Const SUPPLIER_GROUP_ID As String = "@SupplierGroupId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            ''' <summary>
            ''' This takes the same nine names as PURCHASES_BY_PRODUCT.
            ''' </summary>
            Public Class PURCHASES_BY_SUPPLIER
                Public Const ROUTINE_NAME As String = "[rpt].[PurchasesBySupplier]"

                Public Class PARAMETERS
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
                    Public Const PRODUCT_SORT_CODE_ID As String = "@ProductSortCodeId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const SUPPLIER_GROUP_ID As String = "@SupplierGroupId"
                    Public Const SUPPLIER_SORT_CODE_ID As String = "@SupplierSortCodeId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            ''' <summary>
            ''' Purchase summary takes the same eight parameter names as PURCHASE_DETAILS.
            ''' </summary>
            Public Class PURCHASE_SUMMARY
                Public Const ROUTINE_NAME As String = "[rpt].[PurchaseSummary]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    ''' <summary>
                    ''' The singular value matches PURCHASE_DETAILS, not the plural form the
                    ''' outstanding-order routines use.
                    ''' </summary>
                    Public Const INCLUDE_SUB_PROJECT As String = "@IncludeSubProject"
                End Class
            End Class

            ''' <summary>
            ''' The reconciliation report takes six Include flags and no date, period or id.
            ''' </summary>
            Public Class RECONCILIATION_REPORT
                Public Const ROUTINE_NAME As String = "[rpt].[ReconciliationReport]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' These Include flags cover debtors, creditors, inventory, jobs, fixed assets
                    ''' and service. TRANSACTION_BATCH_LISTING uses Show flags with a different set,
                    ''' naming customers and suppliers and adding deliveries.
                    ''' </summary>
                    Public Const INCLUDE_DEBTORS As String = "@IncludeDebtors"
                    Public Const INCLUDE_CREDITORS As String = "@IncludeCreditors"
                    Public Const INCLUDE_INVENTORY As String = "@IncludeInventory"
                    Public Const INCLUDE_JOBS As String = "@IncludeJobs"
                    Public Const INCLUDE_FIXED_ASSETS As String = "@IncludeFixedAssets"
                    Public Const INCLUDE_SERVICE As String = "@IncludeService"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list: the retention policy key and the inactive flag.
            ''' </summary>
            Public Class RETENTION_POLICY_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[RetentionPolicyList]"

                Public Class PARAMETERS
                    Public Const RETENTION_POLICY_ID As String = "@RetentionPolicyId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' The set matches SALES_BY_PRODUCT apart from declaration order, which does not affect
            ''' how the constants are reached.
            ''' </summary>
            Public Class SALES_BY_CUSTOMER
                ''' <summary>
                ''' Sales by customer take product, location, product group and sort code, customer,
                ''' customer group and sort code, and a date range.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[SalesByCustomer]"

                Public Class PARAMETERS
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
                    Public Const PRODUCT_SORT_CODE_ID As String = "@ProductSortCodeId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const CUSTOMER_GROUP_ID As String = "@CustomerGroupId"
                    Public Const CUSTOMER_SORT_CODE_ID As String = "@CustomerSortCodeId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Public Class SALES_BY_PRODUCT
                Public Const ROUTINE_NAME As String = "[rpt].[SalesByProduct]"

                Public Class PARAMETERS
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
                    Public Const PRODUCT_SORT_CODE_ID As String = "@ProductSortCodeId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const CUSTOMER_SORT_CODE_ID As String = "@CustomerSortCodeId"
                    Public Const CUSTOMER_GROUP_ID As String = "@CustomerGroupId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            ''' <summary>
            ''' The sales document routines from here to SALES_RETURN, QUICK_RECEIPT among them,
            ''' each take one id named after their document.
            ''' </summary>
            Public Class SALES_CREDIT
                Public Const ROUTINE_NAME As String = "[rpt].[SalesCredit]"

                Public Class PARAMETERS
                    Public Const SALES_CREDIT_ID As String = "@SalesCreditId"
                End Class
            End Class

            Public Class SALES_DELIVERY
                Public Const ROUTINE_NAME As String = "[rpt].[SalesDelivery]"

                Public Class PARAMETERS
                    Public Const SALES_DELIVERY_ID As String = "@SalesDeliveryId"
                End Class
            End Class

            Public Class SALES_DETAILS
                Public Const ROUTINE_NAME As String = "[rpt].[SalesDetails]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const SALES_REP_ID As String = "@SalesRepId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECT As String = "@IncludeSubProject"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Public Class SALES_INVOICE
                Public Const ROUTINE_NAME As String = "[rpt].[SalesInvoice]"

                Public Class PARAMETERS
                    Public Const SALES_INVOICE_ID As String = "@SalesInvoiceId"
                End Class
            End Class

            Public Class SALES_ORDER
                Public Const ROUTINE_NAME As String = "[rpt].[SalesOrder]"

                Public Class PARAMETERS
                    Public Const SALES_ORDER_ID As String = "@SalesOrderId"
                End Class
            End Class

            Public Class SALES_QUOTE
                Public Const ROUTINE_NAME As String = "[rpt].[SalesQuote]"

                Public Class PARAMETERS
                    Public Const SALES_QUOTE_ID As String = "@SalesQuoteId"
                End Class
            End Class

            Public Class QUICK_RECEIPT
                Public Const ROUTINE_NAME As String = "[rpt].[QuickReceipt]"

                Public Class PARAMETERS
                    Public Const QUICK_RECEIPT_ID As String = "@QuickReceiptId"
                End Class
            End Class

            Public Class SALES_REPRESENTATIVE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[SalesRepresentativeList]"

                Public Class PARAMETERS
                    Public Const SALES_REPRESENTATIVE_ID As String = "@SalesRepresentativeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class SALES_RETURN
                Public Const ROUTINE_NAME As String = "[rpt].[SalesReturn]"

                Public Class PARAMETERS
                    Public Const SALES_RETURN_ID As String = "@SalesReturnId"
                End Class
            End Class

            ''' <summary>
            ''' Sales summary takes the same eleven names as SALES_DETAILS.
            ''' </summary>
            Public Class SALES_SUMMARY
                Public Const ROUTINE_NAME As String = "[rpt].[SalesSummary]"

                Public Class PARAMETERS
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const INDUSTRY_ID As String = "@IndustryId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const SALES_REP_ID As String = "@SalesRepId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    ''' <summary>
                    ''' The singular value, the same as SALES_DETAILS.
                    ''' </summary>
                    Public Const INCLUDE_SUB_PROJECT As String = "@IncludeSubProject"
                End Class

            End Class

            Public Class SCHEDULE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[ScheduleList]"

                Public Class PARAMETERS
                    Public Const SCHEDULE_ID As String = "@ScheduleId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This history takes eleven parameters: request, item, department, request type, area,
            ''' customer, group, two flags and a date range.
            ''' </summary>
            Public Class SERVICE_REQUEST_TRANSACTION_HISTORY
                Public Const ROUTINE_NAME As String = "[rpt].[ServiceRequestTransactionHistory]"

                Public Class PARAMETERS
                    Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                    Public Const SERVICE_ITEM_ID As String = "@ServiceItemId"
                    Public Const DEPARTMENT_ID As String = "@DepartmentId"
                    Public Const REQUEST_TYPE_ID As String = "@RequestTypeId"
                    Public Const AREA_ID As String = "@AreaId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const INCLUDE_ONLY_WITH_TRANSACTIONS As String = "@IncludeOnlyWithTransactions"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' This takes one sort code id and no inactive flag.
            ''' </summary>
            Public Class SORT_CODE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[SortCodeList]"

                Public Class PARAMETERS
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter list. Its key matches the STAFF_ID filter of the job and
            ''' service analysis routines.
            ''' </summary>
            Public Class STAFF_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[StaffList]"

                Public Class PARAMETERS
                    Public Const STAFF_ID As String = "@StaffId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter list. Its key matches the STAFF_TYPE_ID filter.
            ''' </summary>
            Public Class STAFF_TYPE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[StaffTypeList]"

                Public Class PARAMETERS
                    Public Const STAFF_TYPE_ID As String = "@StaffTypeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter list. Its key matches the STAGE_ID filter of the job
            ''' routines.
            ''' </summary>
            Public Class STAGE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[StageList]"

                Public Class PARAMETERS
                    Public Const STAGE_ID As String = "@StageId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class TIMESHEET
                Public Const ROUTINE_NAME As String = "[rpt].[TimeSheet]"

                Public Class PARAMETERS
                    Public Const TIMESHEET_ID As String = "@TimeSheetId"
                End Class
            End Class

            ''' <summary>
            ''' Like SORT_CODE_LIST, DELIVERY_METHOD_LIST, ANALYSIS_CODE_LIST and TRADING_TERM_LIST,
            ''' this takes only an id, with no INCLUDE_INACTIVE flag.
            ''' </summary>
            Public Class STATUS_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[StatusList]"

                Public Class PARAMETERS
                    Public Const STATUS_ID As String = "@StatusId"
                End Class
            End Class

            Public Class STOCK_TAKE
                Public Const ROUTINE_NAME As String = "[rpt].[StockTake]"

                Public Class PARAMETERS
                    Public Const STOCK_TAKE_ID As String = "@StockTakeId"
                End Class
            End Class

            ''' <summary>
            ''' The routine string "[rpt].[StocktakeList]" and its parameter use the lower-case t
            ''' form.
            ''' </summary>
            Public Class STOCKTAKE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[StocktakeList]"

                Public Class PARAMETERS
                    Public Const STOCKTAKE_ID As String = "@StocktakeId"
                End Class
            End Class

            ''' <summary>
            ''' This takes one stock transfer id.
            ''' </summary>
            Public Class STOCK_TRANSFER
                Public Const ROUTINE_NAME As String = "[rpt].[StockTransfer]"

                Public Class PARAMETERS
                    Public Const STOCK_TRANSFER_ID As String = "@StockTransferId"
                End Class
            End Class

            ''' <summary>
            ''' The supplier aged balance takes seven parameters: supplier, group, sort code, both
            ''' trading term filters, the transaction date and the age-balance flag.
            ''' </summary>
            Public Class SUPPLIER_AGED_BALANCE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[SupplierAgedBalanceList]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const TRADING_TERMS_ID As String = "@TradingTermsId"
                    Public Const OVERRIDDEN_TRADING_TERM_ID As String = "@OverriddenTradingTermId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const AGE_BALANCE As String = "@AgeBalance"
                End Class

            End Class

            Public Class SUPPLIER_GROUPS
                Public Const ROUTINE_NAME As String = "[rpt].[SupplierGroups]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_GROUP_ID As String = "@SupplierGroupId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This takes only a date and the inactive flag, far fewer filters than
            ''' CUSTOMER_INACTIVITY.
            ''' </summary>
            Public Class SUPPLIER_INACTIVITY
                Public Const ROUTINE_NAME As String = "[rpt].[SupplierInactivity]"

                Public Class PARAMETERS
                    Public Const START_DATE As String = "@StartDate"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This takes one supplier journal id.
            ''' </summary>
            Public Class SUPPLIER_JOURNAL
                Public Const ROUTINE_NAME As String = "[rpt].[SupplierJournal]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_JOURNAL_ID As String = "@SupplierJournalId"
                End Class
            End Class

            ''' <summary>
            ''' The supplier list takes supplier, group, sort code and the inactive flag.
            ''' </summary>
            Public Class SUPPLIER_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[SupplierList]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' The supplier outstanding order list takes eight parameters, without the analysis,
            ''' industry, territory or sales rep filters of the customer version.
            ''' </summary>
            Public Class SUPPLIER_OUTSTANDING_ORDER_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[SupplierOutstandingOrderList]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const DATE_TYPE As String = "@DateType"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                End Class

            End Class

            Public Class SUPPLIER_SPECIAL_PRICE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[SupplierSpecialPriceList]"

                Public Class PARAMETERS
                    Public Const SPECIAL_PRICE_ID As String = "@SpecialPriceId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' The supplier statement list takes six parameters. It has no override trading term
            ''' and no negative-balance flag.
            ''' </summary>
            Public Class SUPPLIER_STATEMENT_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[SupplierStatementList]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const TRADING_TERMS_ID As String = "@TradingTermsId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const AGE_BALANCE As String = "@AgeBalance"
                End Class
            End Class

            ''' <summary>
            ''' The supplier transaction history takes seven parameters: the customer history's set
            ''' without territory and industry.
            ''' </summary>
            Public Class SUPPLIER_TRANSACTION_HISTORY
                Public Const ROUTINE_NAME As String = "[rpt].[SupplierTransactionHistory]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const INCLUDE_ONLY_WITH_TRANSACTIONS As String = "@IncludeOnlyWithTransactions"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' This takes six parameters, mirroring the customer withheld agreement with
            ''' Supplier-prefixed names.
            ''' </summary>
            Public Class SUPPLIER_WITHHELD_AGREEMENT
                Public Const ROUTINE_NAME As String = "[rpt].[SupplierWithheldAgreement]"

                Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    ''' <summary>
                    ''' The values are Supplier-prefixed throughout, matching
                    ''' CUSTOMER_WITHHELD_AGREEMENT's Customer-prefixed set.
                    ''' </summary>
                    Public Const SUPPLIER_SORT_CODE_ID As String = "@SupplierSortCodeId"
                    Public Const SUPPLIER_GROUP_ID As String = "@SupplierGroupId"
                    Public Const SUPPLIER_WITH_TAX_NUMBER_ONLY As String = "@SupplierWithTaxNumberOnly"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            ''' <summary>
            ''' The tax routine takes a tax code and a date range.
            ''' </summary>
            Public Class TAX
                Public Const ROUTINE_NAME As String = "[rpt].[Tax]"

                Public Class PARAMETERS
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            Public Class TAX_CODE_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[TaxCodeList]"

                Public Class PARAMETERS
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' The tax manager takes a tax code, a tax period and the cash-accounting flag. The
            ''' cash-accounting flag is declared only here.
            ''' </summary>
            Public Class TAX_MANAGER
                Public Const ROUTINE_NAME As String = "[rpt].[TaxManager]"

                Public Class PARAMETERS
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const TAX_PERIOD_ID As String = "@TaxPeriodId"
                    Public Const USE_CASH_ACCOUNTING As String = "@UseCashAccounting"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list. Its key matches the TERRITORY_ID filter.
            ''' </summary>
            Public Class TERRITORIES
                Public Const ROUTINE_NAME As String = "[rpt].[Territories]"

                Public Class PARAMETERS
                    Public Const TERRITORY_ID As String = "@TerritoryId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This is the same routine and parameter as TIMESHEET above, so keep the two classes
            ''' in step.
            ''' </summary>
            Public Class TIME_SHEET
                Public Const ROUTINE_NAME As String = "[rpt].[TimeSheet]"

                Public Class PARAMETERS
                    Public Const TIME_SHEET_ID As String = "@TimeSheetId"
                End Class
            End Class

            ''' <summary>
            ''' Tracked history takes fourteen parameters: the tracking types, product, location,
            ''' supplier and customer filters, the inactive flag and a date range.
            ''' </summary>
            Public Class TRACKED_HISTORY
                Public Const ROUTINE_NAME As String = "[rpt].[TrackedHistory]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' The tracked history filters cover products, suppliers and customers
                    ''' together, plus a date range.
                    ''' </summary>
                    Public Const TRACKING_TYPES As String = "@TrackingTypes"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
                    Public Const PRODUCT_SORT_CODE_ID As String = "@ProductSortCodeId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const SUPPLIER_GROUP_ID As String = "@SupplierGroupId"
                    Public Const SUPPLIER_SORT_CODE_ID As String = "@SupplierSortCodeId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const CUSTOMER_GROUP_ID As String = "@CustomerGroupId"
                    Public Const CUSTOMER_SORT_CODE_ID As String = "@CustomerSortCodeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class
            End Class

            ''' <summary>
            ''' Routine strings must match the database object name character for character,
            ''' spelling included. The constant name can change freely. The string cannot change
            ''' without the same change on the database side.
            ''' </summary>
            Public Class TRACKING_RECONCILATION
                ''' <summary>
                ''' The routine string is "[rpt].[TrackingReconcilation]", spelt as the class is.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[TrackingReconcilation]"

                ''' <summary>
                ''' The reconciliation takes ten parameters: the same tracking types, product and
                ''' customer filters as TRACKED_HISTORY but no supplier filters and no date range,
                ''' plus its own negative-balance flag.
                ''' </summary>
                Public Class PARAMETERS
                    Public Const TRACKING_TYPES As String = "@TrackingTypes"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const PRODUCT_GROUP_ID As String = "@ProductGroupId"
                    Public Const PRODUCT_SORT_CODE_ID As String = "@ProductSortCodeId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const CUSTOMER_GROUP_ID As String = "@CustomerGroupId"
                    Public Const CUSTOMER_SORT_CODE_ID As String = "@CustomerSortCodeId"
                    ''' <summary>
                    ''' This long flag name appears only in this class. Its value is written out in
                    ''' full, with no abbreviation.
                    ''' </summary>
                    Public Const ONLY_SHOW_TRACKED_ITEMS_WITH_NEGATIVE_BALANCE As String = "@OnlyShowTrackedItemsWithNegativeBalance"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class TRADING_TERM_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[TradingTermList]"

                Public Class PARAMETERS
                    Public Const TRADING_TERM_ID As String = "@TradingTermId"
                End Class
            End Class

            ''' <summary>
            ''' The period range, batch range and seven Show flags are all separate parameters.
            ''' </summary>
            Public Class TRANSACTION_BATCH_LISTING
                ''' <summary>
                ''' Batch listing takes a period range, a batch number range and seven Show flags.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[TransactionBatchListing]"

                Public Class PARAMETERS
                    Public Const START_PERIOD_ID As String = "@StartPeriodId"
                    Public Const END_PERIOD_ID As String = "@EndPeriodId"
                    ''' <summary>
                    ''' The batch number range comes as two separate parameters alongside the period
                    ''' range.
                    ''' </summary>
                    Public Const BATCH_NO_FROM As String = "@BatchNoFrom"
                    Public Const BATCH_NO_TO As String = "@BatchNoTo"
                    ''' <summary>
                    ''' The Show prefix here corresponds to the Include prefix on
                    ''' RECONCILIATION_REPORT, but the sets are not identical, so the flags cannot
                    ''' be mapped one to one.
                    ''' </summary>
                    Public Const SHOW_INVENTORY As String = "@ShowInventory"
                    Public Const SHOW_CUSTOMERS As String = "@ShowCustomers"
                    Public Const SHOW_SUPPLIERS As String = "@ShowSuppliers"
                    Public Const SHOW_DELIVERIES As String = "@ShowDeliveries"
                    Public Const SHOW_JOBS As String = "@ShowJobs"
                    Public Const SHOW_FIXED_ASSETS As String = "@ShowFixedAssets"
                    Public Const SHOW_SERVICE As String = "@ShowService"
                End Class
            End Class

            ''' <summary>
            ''' The trial balance takes eight parameters: segment level, end period, account type,
            ''' the five segments and the zero flag. Segment level and the zero flag are separate
            ''' from the segment filters.
            ''' </summary>
            Public Class TRIAL_BALANCE
                Public Const ROUTINE_NAME As String = "[rpt].[TrialBalance]"

                Public Class PARAMETERS
                    Public Const SEGMENT_LEVEL As String = "@SegmentLevel"
                    Public Const END_PERIOD_ID As String = "@EndPeriodId"
                    ''' <summary>
                    ''' The trial balance combines ACCOUNT_TYPE with the segment filters and an end
                    ''' period, and takes no start period.
                    ''' </summary>
                    Public Const ACCOUNT_TYPE As String = "@AccountType"
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                    Public Const INCLUDE_ZERO As String = "@IncludeZero"
                End Class
            End Class

            ''' <summary>
            ''' The fixed asset lookup lists from here to PROPERTY_TYPES each take their own key and
            ''' INCLUDE_INACTIVE.
            ''' </summary>
            Public Class ASSET_CONDITIONS
                Public Const ROUTINE_NAME As String = "[rpt].[AssetConditions]"

                Public Class PARAMETERS
                    Public Const ASSET_CONDITION_ID As String = "@AssetConditionId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class ASSET_TYPES
                Public Const ROUTINE_NAME As String = "[rpt].[AssetTypes]"

                Public Class PARAMETERS
                    Public Const ASSET_TYPE_ID As String = "@AssetTypeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class CUSTODIANS
                Public Const ROUTINE_NAME As String = "[rpt].[Custodians]"

                Public Class PARAMETERS
                    Public Const CUSTODIAN_ID As String = "@CustodianId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class DEPRECIATION_BOOKS
                Public Const ROUTINE_NAME As String = "[rpt].[DepreciationBooks]"

                Public Class PARAMETERS
                    Public Const DEPRECIATION_BOOK_ID As String = "@DepreciationBookId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class DEPRECIATION_METHODS
                Public Const ROUTINE_NAME As String = "[rpt].[DepreciationMethods]"

                Public Class PARAMETERS
                    Public Const DEPRECIATION_METHOD_ID As String = "@DepreciationMethodId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class DOCUMENT_CATEGORIES
                Public Const ROUTINE_NAME As String = "[rpt].[DocumentCategories]"

                Public Class PARAMETERS
                    Public Const DOCUMENT_CATEGORY_ID As String = "@DocumentCategoryId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class ASSET_LOCATIONS
                Public Const ROUTINE_NAME As String = "[rpt].[AssetLocations]"

                Public Class PARAMETERS
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class INSURANCE_TYPES
                Public Const ROUTINE_NAME As String = "[rpt].[InsuranceTypes]"

                Public Class PARAMETERS
                    Public Const INSURANCE_TYPE_ID As String = "@InsuranceTypeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class MAINTENANCE_TYPES
                Public Const ROUTINE_NAME As String = "[rpt].[MaintenanceTypes]"

                Public Class PARAMETERS
                    Public Const MAINTENANCE_TYPE_ID As String = "@MaintenanceTypeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class PROPERTY_TYPES
                Public Const ROUTINE_NAME As String = "[rpt].[PropertyTypes]"

                Public Class PARAMETERS
                    Public Const PROPERTY_TYPE_ID As String = "@PropertyTypeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' The asset, group, type, property type and sort code filters go with a date range and
            ''' two flags.
            ''' </summary>
            Public Class FIXED_ASSET_TRANSACTION_HISTORY
                ''' <summary>
                ''' The fixed asset history takes nine parameters.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[FixedAssetTransactionHistory]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const ASSET_TYPE_ID As String = "@AssetTypeId"
                    Public Const PROPERTY_TYPE_ID As String = "@PropertyTypeId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const INCLUDE_ONLY_TRANSACTIONS As String = "@IncludeOnlyTransactions"
                End Class
            End Class

            ''' <summary>
            ''' The depreciation book comes first here and is separate from the asset, group and
            ''' location filters.
            ''' </summary>
            Public Class FIXED_ASSET_DEPRECIATION_SCHEDULE
                ''' <summary>
                ''' The depreciation schedule takes nine parameters: book, date range, asset, group,
                ''' location and three flags.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[FixedAssetDepreciationSchedule]"

                Public Class PARAMETERS
                    Public Const DEPRECIATION_BOOK_ID As String = "@DepreciationBookId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    ''' <summary>
                    ''' Zero depreciation and net value are covered by a single combined flag, next
                    ''' to a separate estimated-data flag.
                    ''' </summary>
                    Public Const INCLUDE_ZERO_DEPRECIATION_AND_NET_VALUE As String = "@IncludeZeroDepreciationAndNetValue"
                    Public Const INCLUDE_ESTIMATED_DATA As String = "@IncludeEstimatedData"
                End Class
            End Class

            Public Class FIXED_ASSET_GROUPS
                Public Const ROUTINE_NAME As String = "[rpt].[FixedAssetGroups]"

                Public Class PARAMETERS
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' Insurances take nine parameters, including two Show flags.
            ''' </summary>
            Public Class INSURANCES
                Public Const ROUTINE_NAME As String = "[rpt].[Insurances]"

                Public Class PARAMETERS
                    Public Const INSURANCE_ID As String = "@InsuranceId"
                    Public Const INSURANCE_TYPE_ID As String = "@InsuranceTypeId"
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const FIXED_ASSET_GROUP_ID As String = "@FixedAssetGroupId"
                    Public Const ASSET_TYPE_ID As String = "@AssetTypeId"
                    Public Const PROPERTY_TYPE_ID As String = "@PropertyTypeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const SHOW_INSURED_ASSETS As String = "@ShowInsuredAssets"
                    Public Const SHOW_INSURANCES_WITHOUT_ASSETS As String = "@ShowInsurancesWithoutAssets"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list: the unit of measurement key and the inactive
            ''' flag.
            ''' </summary>
            Public Class UNIT_OF_MEASUREMENTS
                Public Const ROUTINE_NAME As String = "[rpt].[UnitOfMeasurements]"

                Public Class PARAMETERS
                    Public Const UNIT_OF_MEASUREMENT_ID As String = "@UnitOfMeasurementId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' This is a two-parameter lookup list: the structure type key and the inactive flag.
            ''' </summary>
            Public Class STRUCTURE_TYPES
                Public Const ROUTINE_NAME As String = "[rpt].[StructureTypes]"

                Public Class PARAMETERS
                    Public Const STRUCTURE_TYPE_ID As String = "@StructureTypeId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            ''' <summary>
            ''' The routine string drops the Report suffix: "[rpt].[ContactManagementActivity]".
            ''' </summary>
            Public Class CONTACT_MANAGEMENT_ACTIVITY_REPORT
                ''' <summary>
                ''' The activity report takes ten parameters, filtering activities by customer or
                ''' supplier, category, type, status, user and logon.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[ContactManagementActivity]"

                Public Class PARAMETERS
                    Public Const ACTIVITY_ID As String = "@ActivityId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const ACTIVITY_CATEGORY_ID As String = "@ActivityCategoryId"
                    Public Const ACTIVITY_TYPE_ID As String = "@ActivityTypeId"
                    Public Const STATUS_ID As String = "@ActivityStatusId"
                    Public Const USER_ID As String = "@UserId"
                    Public Const LOGON_ID As String = "@LogonId"
                End Class
            End Class

            ''' <summary>
            ''' The routine string is "[rpt].[ContactManagementCaseFile]", with no Report suffix.
            ''' </summary>
            Public Class CONTACT_MANAGEMENT_CASEFILE_REPORT
                ''' <summary>
                ''' The case file report takes ten parameters.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[ContactManagementCaseFile]"

                Public Class PARAMETERS
                    Public Const CASE_FILE_ID As String = "@CaseFileId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const CASEFILE_CATEGORY_ID As String = "@CaseFileCategoryId"
                    Public Const STATUS_ID As String = "@CaseFileStatusId"
                    Public Const USER_ID As String = "@UserId"
                    Public Const LOGON_ID As String = "@LogonId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                End Class
            End Class

            Public Class SERVICE_GROUP_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[ServiceGroupList]"

                Public Class PARAMETERS
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class
            End Class

            Public Class SERVICE_MODEL_LIST
                Public Const ROUTINE_NAME As String = "[rpt].[ServiceModelList]"

                Public Class PARAMETERS
                    Public Const SERVICE_MODEL_ID As String = "@ServiceModelId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class

            End Class

            ''' <summary>
            ''' This routine filters by product and fixed asset as well as by service request.
            ''' </summary>
            Public Class SERVICE_REQUEST_CARD
                ''' <summary>
                ''' The request card takes eight parameters.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[ServiceRequestCard]"

                Public Class PARAMETERS
                    Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                    Public Const PRODUCT_ID As String = "@ProductId"
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const STATUS_ID As String = "@StatusId"
                    Public Const PRIORITY_ID As String = "@PriorityId"
                    Public Const DEPARTMENT_ID As String = "@DepartmentId"
                    Public Const AREA_ID As String = "@AreaId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                End Class

            End Class

            ''' <summary>
            ''' This routine has no INCLUDE_INACTIVE parameter.
            ''' </summary>
            Public Class SERVICE_ANALYSIS
                ''' <summary>
                ''' Service analysis takes eleven parameters.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[ServiceAnalysis]"

                Public Class PARAMETERS
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const STATUS_ID As String = "@StatusId"
                    Public Const PRIORITY_ID As String = "@PriorityId"
                    Public Const AREA_ID As String = "@AreaId"
                    Public Const STAFF_ID As String = "@StaffId"
                    Public Const STAFF_TYPE_ID As String = "@StaffTypeId"
                    Public Const REQUEST_TYPE_ID As String = "@RequestTypeId"
                    Public Const DEPARTMENT_ID As String = "@DepartmentId"
                End Class

            End Class

            ''' <summary>
            ''' The routine string is "[rpt].[ServiceRequestDetail]", singular, while the class name
            ''' is plural.
            ''' </summary>
            Public Class SERVICE_REQUEST_DETAILS
                ''' <summary>
                ''' Service request detail takes twelve parameters, including the pictures flag.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[rpt].[ServiceRequestDetail]"

                Public Class PARAMETERS
                    Public Const SERVICE_REQUEST_ID As String = "@ServiceRequestId"
                    Public Const CUSTOMER_ID As String = "@CustomerId"
                    Public Const INVOICE_CUSTOMER_ID As String = "@InvoiceCustomerId"
                    Public Const REQUEST_TYPE_ID As String = "@RequestTypeId"
                    Public Const AREA_ID As String = "@AreaId"
                    Public Const STATUS_ID As String = "@StatusId"
                    Public Const PRIORITY_ID As String = "@PriorityId"
                    Public Const DEPARTMENT_ID As String = "@DepartmentId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const INCLUDE_INACTIVE As String = "@IncludeInactive"
                    Public Const INCLUDE_ONLY_WITH_TRANSACTIONS As String = "@IncludeOnlyWithTransactions"
                    Public Const INCLUDED_PICTURES As String = "@IncludedPictures"
                End Class
            End Class

            ''' <summary>
            ''' This takes one service journal id.
            ''' </summary>
            Public Class SERVICE_JOURNAL
                Public Const ROUTINE_NAME As String = "[rpt].[ServiceJournal]"

                Public Class PARAMETERS
                    Public Const SERVICE_JOURNAL_ID As String = "@ServiceJournalId"
                End Class
            End Class

        End Class

        ''' <summary>
        ''' These are the base tables of the rpt schema. TABLE_NAME is bracketed and
        ''' schema-qualified, while FIELDS holds bare column names.
        ''' </summary>
        Public Class TABLES
            ''' <summary>
            ''' The custom report table holds ten columns.
            ''' </summary>
            Public Class CUSTOM_REPORT
                Public Const TABLE_NAME As String = "[rpt].[CustomReport]"

                ''' <summary>
                ''' Column names have no brackets and no @, because result-set columns are matched
                ''' by name. If a column is renamed, every lookup still using the old value stops
                ''' finding it.
                ''' </summary>
                Public Class FIELDS
                    Public Const CUSTOM_REPORT_ID As String = "CustomReportId"
                    Public Const REPORT_NAME As String = "ReportName"
                    Public Const REPORT_GROUP As String = "ReportGroup"
                    ''' <summary>
                    ''' The member is TOOL_TIP_TEXT and the value "ToolTipText", with a capital T in
                    ''' Tip.
                    ''' </summary>
                    Public Const TOOL_TIP_TEXT As String = "ToolTipText"
                    ''' <summary>
                    ''' The report layout is held in a single column, ReportData.
                    ''' </summary>
                    Public Const REPORT_DATA As String = "ReportData"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    ''' <summary>
                    ''' MERGE_CUSTOM_REPORT has no parameter for RecordStamp, so these constants
                    ''' never pass its value in.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class

            ''' <summary>
            ''' The report set table holds seventeen columns.
            ''' </summary>
            Public Class REPORT_SET
                Public Const TABLE_NAME As String = "[rpt].[ReportSet]"

                Public Class FIELDS
                    Public Const REPORT_SET_ID As String = "ReportSetId"
                    Public Const NAME As String = "Name"
                    Public Const GROUP_NAME As String = "GroupName"
                    ''' <summary>
                    ''' The output, file and schedule ids are columns here and parameters on
                    ''' MERGE_REPORT_SET.
                    ''' </summary>
                    Public Const OUTPUT_TYPE_ID As String = "OutputTypeId"
                    Public Const FILE_TYPE_ID As String = "FileTypeId"
                    Public Const FILE_DESTINATION As String = "FileDestination"
                    Public Const PRINTER As String = "Printer"
                    Public Const EMAIL As String = "Email"
                    Public Const SCHEDULE_TYPE_ID As String = "ScheduleTypeId"
                    Public Const SCHEDULE_FREQUENCY_ID As String = "ScheduleFrequencyId"
                    Public Const SCHEDULE_START_TIME As String = "ScheduleStartTime"
                    Public Const SCHEDULE_DETAIL As String = "ScheduleDetail"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    ''' <summary>
                    ''' REPORT_SET has the same gap: CreatedBy, CreatedOn and RecordStamp are
                    ''' columns with no matching parameter on MERGE_REPORT_SET.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class

            ''' <summary>
            ''' This view is keyed by ReportSetDetailId and points to its parent set through
            ''' ReportSetId.
            ''' </summary>
            Public Class REPORT_SET_DETAIL
                ''' <summary>
                ''' The detail table holds eight columns.
                ''' </summary>
                Public Const TABLE_NAME As String = "[rpt].[ReportSetDetail]"

                Public Class FIELDS
                    Public Const REPORT_SET_DETAIL_ID As String = "ReportSetDetailId"
                    Public Const REPORT_SET_ID As String = "ReportSetId"
                    Public Const NAME As String = "Name"
                    ''' <summary>
                    ''' MODULE is escaped here for the same reason as in MERGE_REPORT_SET_DETAIL.
                    ''' The column value is "Module".
                    ''' </summary>
                    Public Const [MODULE] As String = "Module"
                    Public Const REPORT_FULL_NAME As String = "ReportFullName"
                    Public Const IS_ACTIVE As String = "IsActive"
                    ''' <summary>
                    ''' This is a string constant for a column, not a nested class. Under
                    ''' STORED_PROCS, every PARAMETERS member is a class, but this PARAMETERS is a
                    ''' plain column name.
                    ''' </summary>
                    Public Const PARAMETERS As String = "Parameters"
                    Public Const SORT_ORDER As String = "SortOrder"
                End Class

            End Class
        End Class

        ''' <summary>
        ''' These are the views of the rpt schema, named in the same form as TABLES: a bracketed,
        ''' schema-qualified VIEW_NAME and bare FIELDS.
        ''' </summary>
        Public Class VIEWS
            ''' <summary>
            ''' The expanded account view holds fifty columns.
            ''' </summary>
            Public Class ACCOUNT_EXPANDED
                Public Const VIEW_NAME As String = "[rpt].[AccountExpanded]"

                Public Class FIELDS
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const SEGMENT1 As String = "Segment1"
                    Public Const SEGMENT2 As String = "Segment2"
                    Public Const SEGMENT3 As String = "Segment3"
                    Public Const SEGMENT4 As String = "Segment4"
                    Public Const SEGMENT5 As String = "Segment5"
                    ''' <summary>
                    ''' "AlternativeCode" is listed beside the segments and is separate from
                    ''' "AccountCode".
                    ''' </summary>
                    Public Const ALTERNATIVE_CODE As String = "AlternativeCode"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const ALLOW_JOURNAL As String = "AllowJournal"
                    Public Const ALLOW_PURCHASES As String = "AllowPurchases"
                    Public Const ALLOW_SALES As String = "AllowSales"
                    Public Const ALLOW_AUTO_POSTING As String = "AllowAutoPosting"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const NOTES As String = "Notes"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    ''' <summary>
                    ''' Account type and base account type each come as an id and a name.
                    ''' </summary>
                    Public Const ACCOUNT_TYPE_ID As String = "AccountTypeId"
                    ''' <summary>
                    ''' "AccountCode" is a column here and on POSTING_ACCOUNT.
                    ''' </summary>
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const IS_PROFIT_AND_LOSS As String = "IsProfitAndLoss"
                    Public Const IS_CREDIT_TYPE As String = "IsCreditType"
                    Public Const IS_BANK As String = "IsBank"
                    Public Const ACCOUNT_TYPE_NAME As String = "AccountTypeName"
                    Public Const BASE_ACCOUNT_TYPE_ID As String = "BaseAccountTypeId"
                    Public Const BASE_ACCOUNT_TYPE_NAME As String = "BaseAccountTypeName"
                    ''' <summary>
                    ''' ORDER is a reserved word in T-SQL, so any SQL text built from this column
                    ''' name must bracket it as [Order]. The constant holds the bare name. The VB
                    ''' brackets around the member only escape the VB identifier and do not reach
                    ''' the string.
                    ''' </summary>
                    Public Const [ORDER] As String = "Order"
                    ''' <summary>
                    ''' BankBranchNumber is not a VB keyword, so the brackets change nothing. The
                    ''' member is the same as an unbracketed declaration would be.
                    ''' </summary>
                    Public Const [BANK_BRANCH_NUMBER] As String = "BankBranchNumber"
                    Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                    Public Const ACCOUNT_NAME As String = "AccountName"
                    Public Const BANK_NAME As String = "BankName"
                    Public Const BRANCH_NAME As String = "BranchName"
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                    Public Const CURRENCY_VALUATION_METHOD As String = "CurrencyValuationMethod"
                    Public Const BANK_SHORT_CODE As String = "BankShortCode"
                    Public Const IBAN As String = "IBAN"
                    ''' <summary>
                    ''' SWIFT needs no escaping either. CUSTOMER_EXPANDED and SUPPLIER_EXPANDED
                    ''' declare it without brackets and hold the same column name.
                    ''' </summary>
                    Public Const [SWIFT] As String = "SWIFT"
                    Public Const TAX_CODE_CODE As String = "TaxCodeCode"
                    Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
                    Public Const SORT_CODE_CODE As String = "SortCodeCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                End Class
            End Class

            ''' <summary>
            ''' This is the only view here with no id column. Every other view lists a key id.
            ''' </summary>
            Public Class COMPANY_INFO
                ''' <summary>
                ''' The company view holds thirty columns, with three address blocks and six
                ''' currency columns.
                ''' </summary>
                Public Const VIEW_NAME As String = "[rpt].[CompanyInfo]"

                Public Class FIELDS
                    Public Const COMPANY_NAME As String = "CompanyName"
                    Public Const TRADING_NAME As String = "TradingName"
                    Public Const COMPANY_NUMBER As String = "CompanyNumber"
                    Public Const COMPANY_BRANCH_NUMBER As String = "CompanyBranchNumber"
                    Public Const TELEPHONE1 As String = "Telephone1"
                    Public Const TELEPHONE2 As String = "Telephone2"
                    ''' <summary>
                    ''' The company fax is "FaxNumber", while the customer and supplier views use
                    ''' "Fax".
                    ''' </summary>
                    Public Const FAX_NUMBER As String = "FaxNumber"
                    Public Const EMAIL As String = "Email"
                    Public Const WEBSITE As String = "Website"
                    ''' <summary>
                    ''' The physical, postal and delivery address blocks each have street, suburb,
                    ''' state, post code and country.
                    ''' </summary>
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
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                    Public Const CURRENCY_SYMBOL As String = "CurrencySymbol"
                    Public Const CURRENCY_DECIMALS As String = "CurrencyDecimals"
                    Public Const CURRENCY_MAJOR_UNIT As String = "CurrencyMajorUnit"
                    Public Const CURRENCY_MINOR_UNIT As String = "CurrencyMinorUnit"
                End Class
            End Class

            ''' <summary>
            ''' The expanded customer view does not list a RecordStamp column.
            ''' </summary>
            Public Class CUSTOMER_EXPANDED
                Public Const VIEW_NAME As String = "[rpt].[CustomerExpanded]"

                Public Class FIELDS
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const CODE As String = "Code"
                    Public Const NAME As String = "Name"
                    Public Const TRADING_NAME As String = "TradingName"
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const PROMPT_PAYMENT_DISCOUNT As String = "PromptPaymentDiscount"
                    Public Const PROMPT_PAYMENT_TEXT As String = "PromptPaymentText"
                    Public Const PRICE_SCALE_CODE As String = "PriceScaleCode"
                    Public Const PRICE_SCALE_DESCRIPTION As String = "PriceScaleDescription"
                    Public Const IS_PROSPECTIVE As String = "IsProspective"
                    ''' <summary>
                    ''' The customer group is "GroupId" here.
                    ''' </summary>
                    Public Const GROUP_ID As String = "GroupId"
                    Public Const CREDIT_LIMIT As String = "CreditLimit"
                    Public Const INTEREST_RATE As String = "InterestRate"
                    Public Const TAX_NUMBER As String = "TaxNumber"
                    Public Const REMARKS As String = "Remarks"
                    Public Const OUTLOOK_FOLDER As String = "OutlookFolder"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                    Public Const WEBSITE As String = "Website"
                    Public Const NOTES As String = "Notes"
                    Public Const TELEPHONE1 As String = "Telephone1"
                    Public Const TELEPHONE2 As String = "Telephone2"
                    Public Const FAX As String = "Fax"
                    Public Const EMAIL As String = "Email"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const GROUP_CODE As String = "GroupCode"
                    Public Const GROUP_DESCRIPTION As String = "GroupDescription"
                    Public Const TERRITORY_ID As String = "TerritoryId"
                    Public Const INDUSTRY_ID As String = "IndustryId"
                    ''' <summary>
                    ''' "TaxCodeId" is listed along with "TaxCode" and "TaxDescription".
                    ''' </summary>
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const TRADING_TERM_DESCRIPTION As String = "TradingTermDescription"
                    ''' <summary>
                    ''' "TradingTermType" is listed here.
                    ''' </summary>
                    Public Const TRADING_TERM_TYPE As String = "TradingTermType"
                    Public Const TRADING_TERM_DAYS As String = "TradingTermDays"
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                    Public Const CURRENCY_SYMBOL As String = "CurrencySymbol"
                    Public Const CURRENCY_DECIMALS As String = "CurrencyDecimals"
                    Public Const CURRENCY_MAJOR_UNIT As String = "CurrencyMajorUnit"
                    Public Const CURRENCY_MINOR_UNIT As String = "CurrencyMinorUnit"
                    ''' <summary>
                    ''' The customer and supplier views carry decimal and thousand separators, which
                    ''' COMPANY_INFO does not list.
                    ''' </summary>
                    Public Const CURRENCY_DECIMAL_SEPARATOR As String = "CurrencyDecimalSeparator"
                    Public Const CURRENCY_THOUSAND_SEPARATOR As String = "CurrencyThousandSeparator"
                    Public Const INDUSTRY_CODE As String = "IndustryCode"
                    Public Const INDUSTRY_DESCRIPTION As String = "IndustryDescription"
                    Public Const TERRITORY_CODE As String = "TerritoryCode"
                    Public Const TERRITORY_DESCRIPTION As String = "TerritoryDescription"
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
                    Public Const SORT_CODE_CODE As String = "SortCodeCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    Public Const ACCOUNTING_METHOD As String = "AccountingMethod"
                    Public Const TAX_STATUS As String = "TaxStatus"
                    Public Const CONTACT_SALUTATION As String = "ContactSalutation"
                    Public Const CONTACT_FIRST_NAME As String = "ContactFirstName"
                    Public Const CONTACT_LAST_NAME As String = "ContactLastName"
                    Public Const CONTACT_POSITION As String = "ContactPosition"
                    Public Const CONTACT_TELEPHONE As String = "ContactTelephone"
                    Public Const CONTACT_MOBILE As String = "ContactMobile"
                    Public Const CONTACT_FAX As String = "ContactFax"
                    Public Const CONTACT_EMAIL As String = "ContactEmail"
                    Public Const BANK_ACCOUNT_BANK_NAME As String = "BankAccountBankName"
                    Public Const BANK_ACCOUNT_BRANCH_NAME As String = "BankAccountBranchName"
                    Public Const BANK_ACCOUNT_BANK_BRANCH_NUMBER As String = "BankAccountBankBranchNumber"
                    Public Const BANK_ACCOUNT_ACCOUNT_NUMBER As String = "BankAccountAccountNumber"
                    Public Const BANK_ACCOUNT_ACCOUNT_NAME As String = "BankAccountAccountName"
                    Public Const BANK_ACCOUNT_PAYEE_REFERENCE As String = "BankAccountPayeeReference"
                    Public Const IBAN As String = "IBAN"
                    Public Const SWIFT As String = "SWIFT"
                    Public Const SALES_REPRESENTATIVE_CODE As String = "SalesRepresentativeCode"
                    Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    ''' <summary>
                    ''' The credit hold reason and the five stop flags are separate columns.
                    ''' </summary>
                    Public Const CREDIT_HOLD_REASON As String = "CreditHoldReason"
                    Public Const STOP_INVOICES As String = "StopInvoices"
                    Public Const STOP_DELIVERIES As String = "StopDeliveries"
                    Public Const STOP_ORDERS As String = "StopOrders"
                    Public Const STOP_JOBS As String = "StopJobs"
                    Public Const STOP_SERVICE As String = "StopService"
                    ''' <summary>
                    ''' The withholding and voluntary thresholds each come with a rate and a minimum
                    ''' and maximum. SUPPLIER_EXPANDED lists the same eight.
                    ''' </summary>
                    Public Const WITHHOLDING_METHOD As String = "WithholdingMethod"
                    Public Const WITHHOLDING_RATE As String = "WithholdingRate"
                    Public Const WITHHOLDING_MINIMUM_THRESHOLD As String = "WithholdingMinimumThreshold"
                    Public Const WITHHOLDING_MAXIMUM_THRESHOLD As String = "WithholdingMaximumThreshold"
                    Public Const VOLUNTARY_USED As String = "VoluntaryUsed"
                    Public Const VOLUNTARY_RATE As String = "VoluntaryRate"
                    Public Const VOLUNTARY_MINIMUM_THRESHOLD As String = "VoluntaryMinimumThreshold"
                    Public Const VOLUNTARY_MAXIMUM_THRESHOLD As String = "VoluntaryMaximumThreshold"
                    Public Const TAX_CODE As String = "TaxCode"
                    Public Const TAX_DESCRIPTION As String = "TaxDescription"
                End Class
            End Class

            ''' <summary>
            ''' The expanded job view does list a RecordStamp column.
            ''' </summary>
            Public Class JOB_EXPANDED
                Public Const VIEW_NAME As String = "[rpt].[JobExpanded]"

                Public Class FIELDS
                    Public Const JOB_ID As String = "JobId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                    Public Const REMARKS As String = "Remarks"
                    Public Const JOB_TEMPLATE_ID As String = "JobTemplateId"
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    Public Const IS_ACTIVE As String = "IsActive"
                    ''' <summary>
                    ''' The job group is "JobGroupId" here.
                    ''' </summary>
                    Public Const JOB_GROUP_ID As String = "JobGroupId"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const CUSTOMER_ORDER_NUMBER As String = "CustomerOrderNumber"
                    Public Const PRIORITY_ID As String = "PriorityId"
                    Public Const STATUS_ID As String = "StatusId"
                    Public Const START_DATE As String = "StartDate"
                    Public Const TARGET_COMPLETION_DATE As String = "TargetCompletionDate"
                    Public Const ACTUAL_COMPLETION_DATE As String = "ActualCompletionDate"
                    Public Const NOTES As String = "Notes"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    ''' <summary>
                    ''' There are five markup columns, one each for labour, material, purchase,
                    ''' sub-contract and equipment.
                    ''' </summary>
                    Public Const LABOUR_MARK_UP As String = "LabourMarkUp"
                    Public Const MATERIAL_MARK_UP As String = "MaterialMarkUp"
                    Public Const PURCHASE_MARK_UP As String = "PurchaseMarkUp"
                    Public Const SUB_CONTRACT_MARK_UP As String = "SubContractMarkUp"
                    Public Const EQUIPMENT_MARK_UP As String = "EquipmentMarkUp"
                    Public Const CONTRACT_VALUE As String = "ContractValue"
                    Public Const STOP_COSTS As String = "StopCosts"
                    Public Const STOP_ESTIMATES As String = "StopEstimates"
                    Public Const STOP_INVOICES As String = "StopInvoices"
                    Public Const STOP_ORDERS As String = "StopOrders"
                    Public Const HOLD_REASON As String = "HoldReason"
                    Public Const JOB_INVOICING_METHOD As String = "JobInvoicingMethod"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    Public Const JOB_GROUP_CODE As String = "JobGroupCode"
                    Public Const JOB_GROUP_DESCRIPTION As String = "JobGroupDescription"
                    Public Const JOB_PRIORITY As String = "JobPriority"
                    Public Const PRIORITY_DESCRIPTION As String = "PriorityDescription"
                    ''' <summary>
                    ''' JobStatus, StatusId and JobStatusDescription are three separate columns, and
                    ''' priority follows the same pattern.
                    ''' </summary>
                    Public Const JOB_STATUS As String = "JobStatus"
                    Public Const JOB_STATUS_DESCRIPTION As String = "JobStatusDescription"
                    Public Const CUSTOMER_CODE As String = "CustomerCode"
                    ''' <summary>
                    ''' The customer's name appears here as "CustomerDescription".
                    ''' </summary>
                    Public Const CUSTOMER_DESCRIPTION As String = "CustomerDescription"
                    Public Const TAX_CODE As String = "TaxCode"
                    Public Const TAX_DESCRIPTION As String = "TaxDescription"
                    Public Const RETENTION_POLICY_CODE As String = "RetentionPolicyCode"
                    Public Const RETENTION_POLICY_DESCRIPTION As String = "RetentionPolicyDescription"
                    Public Const RETENTION_POLICY_ID As String = "RetentionPolicyId"
                    ''' <summary>
                    ''' Ceiling is listed beside the retention policy columns.
                    ''' </summary>
                    Public Const CEILING As String = "Ceiling"
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    ''' <summary>
                    ''' The sales rep columns here are "SalesRepresentative" and
                    ''' "SalesRepresentativeName".
                    ''' </summary>
                    Public Const SALES_REPRESENTATIVE As String = "SalesRepresentative"
                    Public Const SALES_REPRESENTATIVE_NAME As String = "SalesRepresentativeName"
                End Class

            End Class

            ''' <summary>
            ''' The expanded periodic bill view holds forty-three columns.
            ''' </summary>
            Public Class PERIODIC_BILL_EXPANDED

                Public Const VIEW_NAME As String = "[rpt].[PeriodicBillExpanded]"

                Public Class FIELDS
                    Public Const PERIODIC_BILL_ID As String = "PeriodicBillId"
                    Public Const PERIODIC_BILL_NUMBER As String = "PeriodicBillNumber"
                    ''' <summary>
                    ''' CustomerId sits beside separate delivery, invoice and order customer ids, so
                    ''' a periodic bill carries several customer references.
                    ''' </summary>
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const DELIVERY_CUSTOMER_ID As String = "DeliveryCustomerId"
                    ''' <summary>
                    ''' The value is "DeliveryCustomerCode", following the invoice and order customer
                    ''' code columns.
                    ''' </summary>
                    Public Const DELIVERY_CUSTOMER_CODE As String = "DeliveryCustomerCode"
                    ''' <summary>
                    ''' The value is "DeliveryCustomerName", following the invoice and order customer
                    ''' name columns.
                    ''' </summary>
                    Public Const DELIVERY_CUSTOMER_NAME As String = "DeliveryCustomerName"
                    Public Const INVOICE_CUSTOMER_ID As String = "InvoiceCustomerId"
                    Public Const INVOICE_CUSTOMER_CODE As String = "InvoiceCustomerCode"
                    Public Const INVOICE_CUSTOMER_NAME As String = "InvoiceCustomerName"
                    Public Const ORDER_CUSTOMER_ID As String = "OrderCustomerId"
                    Public Const ORDER_CUSTOMER_CODE As String = "OrderCustomerCode"
                    Public Const ORDER_CUSTOMER_NAME As String = "OrderCustomerName"
                    Public Const REFERENCE As String = "Reference"
                    Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                    Public Const TOTAL As String = "Total"
                    Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                    Public Const NOTES As String = "Notes"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    ''' <summary>
                    ''' The sales rep columns here are "SalesRepCode" and "SalesRepName".
                    ''' </summary>
                    Public Const SALES_REP_CODE As String = "SalesRepCode"
                    Public Const SALES_REP_NAME As String = "SalesRepName"
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const USER_NAME As String = "UserName"
                    Public Const START_DATE As String = "StartDate"
                    ''' <summary>
                    ''' "NextDueOn" is listed between StartDate and ExpiryDate.
                    ''' </summary>
                    Public Const NEXT_DUE_ON As String = "NextDueOn"
                    Public Const EXPIRY_DATE As String = "ExpiryDate"
                    ''' <summary>
                    ''' Occurrences and RemainingOccurrences are two columns, and neither is derived
                    ''' here from the other.
                    ''' </summary>
                    Public Const OCCURRENCES As String = "Occurrences"
                    Public Const REMAINING_OCCURRENCES As String = "RemainingOccurrences"
                    Public Const CREATE_AS_ORDER As String = "CreateAsOrder"
                    Public Const EXPIRY_METHOD As String = "ExpiryMethod"
                    ''' <summary>
                    ''' This view names the column "Active", not the "IsActive" the other views use.
                    ''' </summary>
                    Public Const ACTIVE As String = "Active"
                    Public Const SCHEDULE_CODE As String = "ScheduleCode"
                    Public Const SCHEDULE_DESCRIPTION As String = "ScheduleDescription"
                End Class

            End Class

            ''' <summary>
            ''' Unlike the order and quote line views, no line id column is listed. Rows tie to
            ''' their bill through PeriodicBillId.
            ''' </summary>
            Public Class PERIODIC_BILL_LINE_EXPANDED

                Public Const VIEW_NAME As String = "[rpt].[PeriodicBillLineExpanded]"

                Public Class FIELDS
                    ''' <summary>
                    ''' "PeriodicBillId" ties each line to its bill.
                    ''' </summary>
                    Public Const PERIODIC_BILL_ID As String = "PeriodicBillId"
                    ''' <summary>
                    ''' LINENO is a reserved word in T-SQL, so SQL text built from this name needs
                    ''' it bracketed. Looking it up by name in a result set needs no quoting. The
                    ''' same applies to the LineNo columns of the order and quote line views.
                    ''' </summary>
                    Public Const LINE_NO As String = "LineNo"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const QUANTITY As String = "Quantity"
                    Public Const UNIT_CHARGE As String = "UnitCharge"
                    Public Const CHARGE As String = "Charge"
                    Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                    Public Const DISCOUNT As String = "Discount"
                    Public Const TAX As String = "Tax"
                    Public Const NOTES As String = "Notes"
                    Public Const TOTAL As String = "Total"
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                    Public Const SALES_REP_CODE As String = "SalesRepCode"
                    Public Const SALES_REP_NAME As String = "SalesRepName"
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_DESCRIPTION As String = "AnalysisDescription"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    ''' <summary>
                    ''' Lines carry "ProjectName", which the bill header view does not list.
                    ''' </summary>
                    Public Const PROJECT_NAME As String = "ProjectName"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const TAX_CODE As String = "TaxCode"
                    Public Const TAX_DESCRIPTION As String = "TaxDescription"
                    Public Const TAX_RATE As String = "TaxRate"
                    Public Const SALES_LINE_TYPE As String = "SalesLineType"
                End Class

            End Class

            ''' <summary>
            ''' POSTING_ACCOUNT lists six column names that ACCOUNT_EXPANDED also lists.
            ''' </summary>
            Public Class POSTING_ACCOUNT
                Public Const VIEW_NAME As String = "[rpt].[PostingAccount]"

                Public Class FIELDS
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const ACCOUNT_TYPE_NAME As String = "AccountTypeName"
                    Public Const BASE_ACCOUNT_TYPE_NAME As String = "BaseAccountTypeName"
                    Public Const IS_ACTIVE As String = "IsActive"
                End Class

            End Class

            ''' <summary>
            ''' The expanded product view holds fifty-six columns.
            ''' </summary>
            Public Class PRODUCT_EXPANDED
                Public Const VIEW_NAME As String = "[rpt].[ProductExpanded]"

                Public Class FIELDS
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                    Public Const IS_ACTIVE As String = "IsActive"
                    ''' <summary>
                    ''' "CostingMethodId" and "CostingMethod" are two separate columns.
                    ''' </summary>
                    Public Const COSTING_METHOD_ID As String = "CostingMethodId"
                    Public Const IS_SERIAL_TRACKED As String = "IsSerialTracked"
                    Public Const ALLOW_DUPLICATE_SERIAL_NO As String = "AllowDuplicateSerialNo"
                    Public Const IS_LOT_TRACKED As String = "IsLotTracked"
                    Public Const IS_LOT_USE_BY_DATE_REQD As String = "IsLotUseByDateReqd"
                    Public Const REMARKS As String = "Remarks"
                    Public Const ALLOW_NEGATIVE_STOCK As String = "AllowNegativeStock"
                    Public Const IS_DIMINISHING_STOCK As String = "IsDiminishingStock"
                    ''' <summary>
                    ''' Photo is listed only on the product view.
                    ''' </summary>
                    Public Const PHOTO As String = "Photo"
                    Public Const WEBSITE As String = "Website"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const NOTES As String = "Notes"
                    Public Const SALES_NOTES As String = "SalesNotes"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const GROUP_CODE As String = "GroupCode"
                    Public Const GROUP_DESCRIPTION As String = "GroupDescription"
                    Public Const SORT_CODE_CODE As String = "SortCodeCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    ''' <summary>
                    ''' The product carries two tax sets, its own sales and purchase tax and a
                    ''' default pair, each with a code, description and rate.
                    ''' </summary>
                    Public Const SALES_TAX_DESCRIPTION As String = "SalesTaxDescription"
                    Public Const SALES_TAX_CODE As String = "SalesTaxCode"
                    Public Const SALES_TAX_RATE As String = "SalesTaxRate"
                    Public Const PURCHASES_TAX_DESCRIPTION As String = "PurchasesTaxDescription"
                    Public Const PURCHASES_TAX_CODE As String = "PurchasesTaxCode"
                    Public Const PURCHASES_TAX_RATE As String = "PurchasesTaxRate"
                    Public Const DEFAULT_SALES_TAX_DESCRIPTION As String = "DefaultSalesTaxDescription"
                    Public Const DEFAULT_SALES_TAX_CODE As String = "DefaultSalesTaxCode"
                    Public Const DEFAULT_SALES_TAX_RATE As String = "DefaultSalesTaxRate"
                    Public Const DEFAULT_PURCHASES_TAX_DESCRIPTION As String = "DefaultPurchasesTaxDescription"
                    Public Const DEFAULT_PURCHASES_TAX_CODE As String = "DefaultPurchasesTaxCode"
                    Public Const DEFAULT_PURCHASES_TAX_RATE As String = "DefaultPurchasesTaxRate"
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    ''' <summary>
                    ''' The product group is "ProductGroupId" here.
                    ''' </summary>
                    Public Const PRODUCT_GROUP_ID As String = "ProductGroupId"
                    ''' <summary>
                    ''' CostingMethodId and CostingMethod are both listed as separate columns.
                    ''' </summary>
                    Public Const COSTING_METHOD As String = "CostingMethod"
                    Public Const SALES_TAX_CODE_ID As String = "SalesTaxCodeId"
                    Public Const PURCHASES_TAX_CODE_ID As String = "PurchasesTaxCodeId"
                    Public Const LAST_COST As String = "LastCost"
                    ''' <summary>
                    ''' "SaleUOM" and "PurchaseUOM" are listed as two separate columns.
                    ''' </summary>
                    Public Const SALE_UOM As String = "SaleUOM"
                    Public Const PURCHASE_UOM As String = "PurchaseUOM"
                End Class

            End Class

            ''' <summary>
            ''' The expanded purchase order view holds thirty-three columns, including UserName and
            ''' UserId.
            ''' </summary>
            Public Class PURCHASE_ORDER_EXPANDED

                Public Const VIEW_NAME As String = "[rpt].[PurchaseOrderExpanded]"

                Public Class FIELDS
                    Public Const PURCHASE_ORDER_ID As String = "PurchaseOrderId"
                    Public Const PURCHASE_ORDER_NUMBER As String = "PurchaseOrderNumber"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const USER_NAME As String = "UserName"
                    Public Const NOTES As String = "Notes"
                    ''' <summary>
                    ''' "OrderStatus" also appears on SALES_ORDER_EXPANDED.
                    ''' </summary>
                    Public Const ORDER_STATUS As String = "OrderStatus"
                    Public Const TOTAL As String = "Total"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_DESCRIPTION As String = "AnalysisDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_NAME As String = "ProjectName"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const USER_ID As String = "UserId"
                    Public Const AUTO_GENERATED As String = "AutoGenerated"
                    ''' <summary>
                    ''' ForeignTotal comes with CurrencyId and two separate rates, ExchangeRate and
                    ''' SystemExchangeRate, plus the ExchangeRateIsFixed flag. The sales order and
                    ''' quote headers carry the same set.
                    ''' </summary>
                    Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                End Class

            End Class

            ''' <summary>
            ''' The purchase order line view has cost columns in place of charge columns.
            ''' </summary>
            Public Class PURCHASE_ORDER_LINE_EXPANDED

                Public Const VIEW_NAME As String = "[rpt].[PurchaseOrderLineExpanded]"

                Public Class FIELDS
                    ''' <summary>
                    ''' "PurchaseOrderLineId" is listed first, with "PurchaseOrderId" as the parent.
                    ''' </summary>
                    Public Const PURCHASE_ORDER_LINE_ID As String = "PurchaseOrderLineId"
                    Public Const PURCHASE_ORDER_ID As String = "PurchaseOrderId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const JOB_ID As String = "JobId"
                    ''' <summary>
                    ''' This is the LineNo column again, so it needs brackets when it is placed in
                    ''' SQL text.
                    ''' </summary>
                    Public Const LINE_NO As String = "LineNo"
                    Public Const SOURCE_DOCUMENT_TYPE As String = "SourceDocumentType"
                    Public Const SOURCE_DOCUMENT_NUMBER As String = "SourceDocumentNumber"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const QUANTITY_ORDERED As String = "QuantityOrdered"
                    Public Const QUANTITY_DELIVERED As String = "QuantityDelivered"
                    Public Const QUANTITY_INVOICED As String = "QuantityInvoiced"
                    Public Const QUANTITY_RETURNED As String = "QuantityReturned"
                    Public Const QUANTITY_CREDITED As String = "QuantityCredited"
                    Public Const UNIT_COST As String = "UnitCost"
                    ''' <summary>
                    ''' Cost and cost including tax are separate columns, alongside UnitCost.
                    ''' </summary>
                    Public Const UNIT_COST_INCL As String = "UnitCostIncl"
                    Public Const COST As String = "Cost"
                    Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                    Public Const DISCOUNT As String = "Discount"
                    Public Const DELIVERY_DATE As String = "DeliveryDate"
                    Public Const TOTAL As String = "Total"
                    Public Const NOTES As String = "Notes"
                    ''' <summary>
                    ''' IsLineOutstanding appears on the purchase order and sales quote line views,
                    ''' but not on the sales order line view.
                    ''' </summary>
                    Public Const IS_LINE_OUTSTANDING As String = "IsLineOutstanding"
                    ''' <summary>
                    ''' The unit of measure factor is listed with its code and description on both
                    ''' order line views and on quote lines.
                    ''' </summary>
                    Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                    Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
                    Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"
                    Public Const PRODUCT_CODE As String = "ProductCode"
                    Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                    Public Const PRODUCT_EXTENDED_DESCRIPTION As String = "ProductExtendedDescription"
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                    Public Const LOCATION_CODE As String = "LocationCode"
                    Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                    Public Const TAX_CODE As String = "TaxCode"
                    Public Const TAX_DESCRIPTION As String = "TaxDescription"
                    Public Const TAX_RATE As String = "TaxRate"
                    ''' <summary>
                    ''' The one foreign-currency column is "ForeignUnitCost".
                    ''' </summary>
                    Public Const FOREIGN_UNIT_COST As String = "ForeignUnitCost"
                    Public Const PROJECT_ID As String = "ProjectId"
                    ''' <summary>
                    ''' Cost centre, stage and cost category each come as a code and a description.
                    ''' </summary>
                    Public Const COST_CENTRE_CODE As String = "CostCentreCode"
                    Public Const COST_CENTRE_DESCRIPTION As String = "CostCentreDescription"
                    Public Const STAGE_CODE As String = "StageCode"
                    Public Const STAGE_DESCRIPTION As String = "StageDescription"
                    Public Const COST_CATEGORY_CODE As String = "CostCategoryCode"
                    Public Const COST_CATEGORY_DESCRIPTION As String = "CostCategoryDescription"
                    Public Const JOB_CODE As String = "JobCode"
                    Public Const JOB_DESCRIPTION As String = "JobDescription"
                End Class

            End Class

            ''' <summary>
            ''' The requisition header has no currency or exchange rate columns, unlike the order
            ''' and quote headers.
            ''' </summary>
            Public Class PURCHASE_REQUISITION_EXPANDED

                ''' <summary>
                ''' The requisition header view has UserId without UserName.
                ''' </summary>
                Public Const VIEW_NAME As String = "[rpt].[PurchaseRequisitionExpanded]"

                Public Class FIELDS
                    Public Const PURCHASE_REQUISITION_ID As String = "PurchaseRequisitionId"
                    Public Const PURCHASE_REQUISITION_NUMBER As String = "PurchaseRequisitionNumber"
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const NOTES As String = "Notes"
                    Public Const TOTAL As String = "Total"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_DESCRIPTION As String = "AnalysisDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_NAME As String = "ProjectName"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                End Class

            End Class

            ''' <summary>
            ''' The sales order header view has OrderStatus and the currency set.
            ''' </summary>
            Public Class SALES_ORDER_EXPANDED

                Public Const VIEW_NAME As String = "[rpt].[SalesOrderExpanded]"

                Public Class FIELDS
                    Public Const SALES_ORDER_ID As String = "SalesOrderId"
                    Public Const SALES_ORDER_NUMBER As String = "SalesOrderNumber"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                    Public Const TOTAL As String = "Total"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                    Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                    Public Const NOTES As String = "Notes"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const SALES_REP_CODE As String = "SalesRepCode"
                    Public Const SALES_REP_NAME As String = "SalesRepName"
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_DESCRIPTION As String = "AnalysisDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_NAME As String = "ProjectName"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const USER_NAME As String = "UserName"
                    Public Const ORDER_STATUS As String = "OrderStatus"
                    Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                End Class

            End Class

            ''' <summary>
            ''' The sales order line view has the ordered, delivered, invoiced, returned and
            ''' credited quantities.
            ''' </summary>
            Public Class SALES_ORDER_LINE_EXPANDED

                Public Const VIEW_NAME As String = "[rpt].[SalesOrderLineExpanded]"

                Public Class FIELDS
                    Public Const SALES_ORDER_LINE_ID As String = "SalesOrderLineId"
                    Public Const SALES_ORDER_ID As String = "SalesOrderId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    ''' <summary>
                    ''' This is the LineNo column again, so it needs brackets when it is placed in
                    ''' SQL text.
                    ''' </summary>
                    Public Const LINE_NO As String = "LineNo"
                    ''' <summary>
                    ''' The sales order line has SourceDocumentId, while the purchase order line
                    ''' view lists only the source type and number.
                    ''' </summary>
                    Public Const SOURCE_DOCUMENT_ID As String = "SourceDocumentId"
                    Public Const SOURCE_DOCUMENT_TYPE As String = "SourceDocumentType"
                    Public Const SOURCE_DOCUMENT_NUMBER As String = "SourceDocumentNumber"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    ''' <summary>
                    ''' "LocationId" is listed here along with its code and description.
                    ''' </summary>
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const QUANTITY_ORDERED As String = "QuantityOrdered"
                    Public Const QUANTITY_DELIVERED As String = "QuantityDelivered"
                    Public Const QUANTITY_INVOICED As String = "QuantityInvoiced"
                    Public Const QUANTITY_RETURNED As String = "QuantityReturned"
                    Public Const QUANTITY_CREDITED As String = "QuantityCredited"
                    Public Const UNIT_CHARGE As String = "UnitCharge"
                    Public Const UNIT_CHARGE_INCL As String = "UnitChargeIncl"
                    Public Const CHARGE As String = "Charge"
                    Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                    Public Const DISCOUNT As String = "Discount"
                    ''' <summary>
                    ''' The sales order line lists "TaxCodeId" and "Tax", without TaxCode,
                    ''' TaxDescription or TaxRate.
                    ''' </summary>
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const TAX As String = "Tax"
                    Public Const DELIVERY_DATE As String = "DeliveryDate"
                    Public Const NOTES As String = "Notes"
                    Public Const TOTAL As String = "Total"
                    ''' <summary>
                    ''' There are six foreign-currency columns.
                    ''' </summary>
                    Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
                    Public Const FOREIGN_UNIT_CHARGE_INCL As String = "ForeignUnitChargeIncl"
                    Public Const FOREIGN_CHARGE As String = "ForeignCharge"
                    Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                    Public Const FOREIGN_TAX As String = "ForeignTax"
                    Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                    Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                    Public Const JOB_ID As String = "JobId"
                    Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
                    Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"
                    Public Const PRODUCT_CODE As String = "ProductCode"
                    Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                    ''' <summary>
                    ''' ProductCost is listed only on the sales order line view.
                    ''' </summary>
                    Public Const PRODUCT_COST As String = "ProductCost"
                    Public Const PRODUCT_EXTENDED_DESCRIPTION As String = "ProductExtendedDescription"
                    Public Const LOCATION_CODE As String = "LocationCode"
                    Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_DESCRIPTION As String = "AnalysisDescription"
                    Public Const SALES_REP_CODE As String = "SalesRepCode"
                    Public Const SALES_REP_NAME As String = "SalesRepName"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_NAME As String = "ProjectName"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                    Public Const JOB_CODE As String = "JobCode"
                    Public Const JOB_DESCRIPTION As String = "JobDescription"
                End Class

            End Class

            ''' <summary>
            ''' The quote header view has no OrderStatus column.
            ''' </summary>
            Public Class SALES_QUOTE_EXPANDED
                Public Const VIEW_NAME As String = "[rpt].[SalesQuoteExpanded]"

                Public Class FIELDS
                    Public Const SALES_QUOTE_ID As String = "SalesQuoteId"
                    Public Const SALES_QUOTE_NUMBER As String = "SalesQuoteNumber"
                    Public Const CUSTOMER_ID As String = "CustomerId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                    Public Const TOTAL As String = "Total"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const DELIVERY_ADDRESS_ID As String = "DeliveryAddressId"
                    Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                    Public Const NOTES As String = "Notes"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const SALES_REP_CODE As String = "SalesRepCode"
                    Public Const SALES_REP_NAME As String = "SalesRepName"
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_DESCRIPTION As String = "AnalysisDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_NAME As String = "ProjectName"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const USER_NAME As String = "UserName"
                    Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const EXCHANGE_RATE_IS_FIXED As String = "ExchangeRateIsFixed"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const SYSTEM_EXCHANGE_RATE As String = "SystemExchangeRate"
                End Class
            End Class

            ''' <summary>
            ''' The quote line view lists "SalesQuoteLineId" among its other columns.
            ''' </summary>
            Public Class SALES_QUOTE_LINE_EXPANDED
                Public Const VIEW_NAME As String = "[rpt].[SalesQuoteLineExpanded]"

                Public Class FIELDS
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const PRODUCT_ID As String = "ProductId"
                    Public Const JOB_ID As String = "JobId"
                    ''' <summary>
                    ''' This is the LineNo column again, so it needs brackets when it is placed in
                    ''' SQL text.
                    ''' </summary>
                    Public Const LINE_NO As String = "LineNo"
                    Public Const SALES_QUOTE_ID As String = "SalesQuoteId"
                    ''' <summary>
                    ''' "SalesQuoteLineId" is the line key.
                    ''' </summary>
                    Public Const SALES_QUOTE_LINE_ID As String = "SalesQuoteLineId"
                    Public Const SOURCE_DOCUMENT_ID As String = "SourceDocumentId"
                    Public Const SOURCE_DOCUMENT_TYPE As String = "SourceDocumentType"
                    Public Const SOURCE_DOCUMENT_NUMBER As String = "SourceDocumentNumber"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const SALES_REPRESENTATIVE_ID As String = "SalesRepresentativeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    ''' <summary>
                    ''' Quote lines carry one Quantity, while order lines split it into ordered,
                    ''' delivered, invoiced, returned and credited.
                    ''' </summary>
                    Public Const QUANTITY As String = "Quantity"
                    Public Const UNIT_CHARGE As String = "UnitCharge"
                    Public Const UNIT_CHARGE_INCL As String = "UnitChargeIncl"
                    Public Const CHARGE As String = "Charge"
                    Public Const DISCOUNT_PERCENTAGE As String = "DiscountPercentage"
                    Public Const DISCOUNT As String = "Discount"
                    Public Const TAX As String = "Tax"
                    ''' <summary>
                    ''' The quote line lists "TaxCodeId" along with "TaxCode", "TaxDescription" and
                    ''' "TaxRate".
                    ''' </summary>
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const DELIVERY_DATE As String = "DeliveryDate"
                    Public Const NOTES As String = "Notes"
                    Public Const TOTAL As String = "Total"
                    Public Const UNIT_OF_MEASURE_FACTOR As String = "UnitOfMeasureFactor"
                    Public Const UNIT_OF_MEASURE_CODE As String = "UnitOfMeasureCode"
                    Public Const UNIT_OF_MEASURE_DESCRIPTION As String = "UnitOfMeasureDescription"
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                    Public Const PRODUCT_CODE As String = "ProductCode"
                    Public Const PRODUCT_DESCRIPTION As String = "ProductDescription"
                    Public Const PRODUCT_EXTENDED_DESCRIPTION As String = "ProductExtendedDescription"
                    Public Const SALES_REP_CODE As String = "SalesRepCode"
                    Public Const SALES_REP_NAME As String = "SalesRepName"
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_DESCRIPTION As String = "AnalysisDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_NAME As String = "ProjectName"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const TAX_CODE As String = "TaxCode"
                    Public Const TAX_DESCRIPTION As String = "TaxDescription"
                    Public Const TAX_RATE As String = "TaxRate"
                    Public Const IS_LINE_OUTSTANDING As String = "IsLineOutstanding"
                    Public Const FOREIGN_UNIT_CHARGE As String = "ForeignUnitCharge"
                    Public Const FOREIGN_TAX As String = "ForeignTax"
                    Public Const FOREIGN_CHARGE As String = "ForeignCharge"
                    Public Const FOREIGN_DISCOUNT As String = "ForeignDiscount"
                    Public Const FOREIGN_TOTAL As String = "ForeignTotal"
                    Public Const FOREIGN_UNIT_CHARGE_INCL As String = "ForeignUnitChargeIncl"
                    Public Const JOB_CODE As String = "JobCode"
                    Public Const JOB_DESCRIPTION As String = "JobDescription"
                End Class

            End Class

            ''' <summary>
            ''' The expanded supplier view does not list a RecordStamp column.
            ''' </summary>
            Public Class SUPPLIER_EXPANDED
                Public Const VIEW_NAME As String = "[rpt].[SupplierExpanded]"

                Public Class FIELDS
                    Public Const SUPPLIER_ID As String = "SupplierId"
                    Public Const GROUP_ID As String = "GroupId"
                    Public Const CODE As String = "Code"
                    Public Const NAME As String = "Name"
                    Public Const TRADING_NAME As String = "TradingName"
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const PROMPT_PAYMENT_DISCOUNT As String = "PromptPaymentDiscount"
                    Public Const PROMPT_PAYMENT_TEXT As String = "PromptPaymentText"
                    Public Const CREDIT_LIMIT As String = "CreditLimit"
                    Public Const TAX_NUMBER As String = "TaxNumber"
                    Public Const REMARKS As String = "Remarks"
                    Public Const OUTLOOK_FOLDER As String = "OutlookFolder"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const WEBSITE As String = "Website"
                    Public Const NOTES As String = "Notes"
                    Public Const TELEPHONE1 As String = "Telephone1"
                    Public Const TELEPHONE2 As String = "Telephone2"
                    Public Const EMAIL As String = "Email"
                    Public Const FAX As String = "Fax"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const GROUP_CODE As String = "GroupCode"
                    Public Const GROUP_DESCRIPTION As String = "GroupDescription"
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                    Public Const CURRENCY_DECIMALS As String = "CurrencyDecimals"
                    Public Const CURRENCY_SYMBOL As String = "CurrencySymbol"
                    Public Const CURRENCY_MAJOR_UNIT As String = "CurrencyMajorUnit"
                    Public Const CURRENCY_MINOR_UNIT As String = "CurrencyMinorUnit"
                    Public Const CURRENCY_DECIMAL_SEPARATOR As String = "CurrencyDecimalSeparator"
                    Public Const CURRENCY_THOUSAND_SEPARATOR As String = "CurrencyThousandSeparator"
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
                    Public Const TRADING_TERM_DESCRIPTION As String = "TradingTermDescription"
                    ''' <summary>
                    ''' The value here is "TradingTerms", where CUSTOMER_EXPANDED has
                    ''' "TradingTermType". The customer view also lists a TradingTermType column
                    ''' that this view lacks.
                    ''' </summary>
                    Public Const TRADING_TERMS As String = "TradingTerms"
                    Public Const TRADING_TERM_DAYS As String = "TradingTermDays"
                    Public Const SORT_CODE_CODE As String = "SortCodeCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    Public Const CONTACT_SALUTATION As String = "ContactSalutation"
                    Public Const CONTACT_FIRST_NAME As String = "ContactFirstName"
                    Public Const CONTACT_LAST_NAME As String = "ContactLastName"
                    Public Const CONTACT_POSITION As String = "ContactPosition"
                    Public Const CONTACT_TELEPHONE As String = "ContactTelephone"
                    Public Const CONTACT_MOBILE As String = "ContactMobile"
                    Public Const CONTACT_FAX As String = "ContactFax"
                    Public Const CONTACT_EMAIL As String = "ContactEmail"
                    Public Const BANK_ACCOUNT_BANK_NAME As String = "BankAccountBankName"
                    Public Const BANK_ACCOUNT_BRANCH_NAME As String = "BankAccountBranchName"
                    Public Const BANK_ACCOUNT_BANK_BRANCH_NUMBER As String = "BankAccountBankBranchNumber"
                    Public Const BANK_ACCOUNT_ACCOUNT_NUMBER As String = "BankAccountAccountNumber"
                    Public Const BANK_ACCOUNT_PAYEE_REFERENCE As String = "BankAccountPayeeReference"
                    Public Const BANK_ACCOUNT_ACCOUNT_NAME As String = "BankAccountAccountName"
                    Public Const IBAN As String = "IBAN"
                    Public Const SWIFT As String = "SWIFT"
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    Public Const WITHHOLDING_METHOD As String = "WithholdingMethod"
                    Public Const WITHHOLDING_RATE As String = "WithholdingRate"
                    Public Const WITHHOLDING_MINIMUM_THRESHOLD As String = "WithholdingMinimumThreshold"
                    Public Const WITHHOLDING_MAXIMUM_THRESHOLD As String = "WithholdingMaximumThreshold"
                    Public Const VOLUNTARY_USED As String = "VoluntaryUsed"
                    Public Const VOLUNTARY_RATE As String = "VoluntaryRate"
                    Public Const VOLUNTARY_MINIMUM_THRESHOLD As String = "VoluntaryMinimumThreshold"
                    Public Const VOLUNTARY_MAXIMUM_THRESHOLD As String = "VoluntaryMaximumThreshold"
                    Public Const TAX_STATUS As String = "TaxStatus"
                    Public Const ACCOUNTING_METHOD As String = "AccountingMethod"
                    ''' <summary>
                    ''' The supplier tax columns are "TaxCodeCode" and "TaxCodeDescription", while
                    ''' the customer view uses "TaxCode" and "TaxDescription".
                    ''' </summary>
                    Public Const TAX_CODE_CODE As String = "TaxCodeCode"
                    Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
                    Public Const DELIVERY_INSTRUCTIONS As String = "DeliveryInstructions"
                End Class
            End Class

            ''' <summary>
            ''' The service and billing settings come as id, code and description triples.
            ''' </summary>
            Public Class METER_EXPANDED
                ''' <summary>
                ''' The expanded meter view holds forty-two columns.
                ''' </summary>
                Public Const VIEW_NAME As String = "[rpt].[MeterExpanded]"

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
                    Public Const BILLING_SALES_CONTROL_ID As String = "BillingSalesControlId"
                    ''' <summary>
                    ''' The control id is "BillingSalesControlId", while the columns next to it
                    ''' carry Account in their names.
                    ''' </summary>
                    Public Const BILLING_SALES_CONTROL_ACCOUNT_CODE As String = "BillingSalesControlAccountCode"
                    Public Const BILLING_SALES_CONTROL_ACCOUNT_DESCRIPTION As String = "BillingSalesControlAccountDescription"
                    Public Const BILLING_SALES_CONTROL_ACCOUNT_TYPE As String = "BillingSalesControlAccountType"
                End Class
            End Class
        End Class

    End Class
End Namespace
