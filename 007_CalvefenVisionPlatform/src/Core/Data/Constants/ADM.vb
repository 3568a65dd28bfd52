Namespace Core.Data.Constants
''' <summary>
''' Shared database names for the administration area, grouped by kind: stored procedures,
''' functions, tables and views. Routine, table and view names are schema-qualified and bracketed so
''' they can go into SQL text as they are. Parameter names carry the "@" prefix that SQL parameters
''' use. Column names are bare. These are Const values, so .NET compiles them into every calling
''' assembly. After changing one, rebuild the callers too, or they keep the old text.
''' </summary>
Public Class ADM

	''' <summary>
	''' Each nested class pairs a ROUTINE_NAME with a PARAMETERS class. Each parameter name must
	''' match the name the procedure declares, or binding by name fails when the command runs.
	''' Routine names keep their exact case. Under a case-sensitive database collation, a change of
	''' case would no longer resolve.
	''' </summary>
	Public Class STORED_PROCS

#Region " Get Modified Or Deleted Object Ids "

		''' <summary>
		''' Pairs a business object full name with one cut-off time. The first parameter shares its
		''' text, minus the @, with the BusinessObjectFullName column of ActionRight. No other
		''' routine here takes a value under that name.
		''' </summary>
		Public Class GET_MODIFIED_OR_DELETED_OBJECT_IDS
			Public Const ROUTINE_NAME As String = "[adm].[GetModifiedOrDeletedObjectIds]"

			Public Class PARAMETERS
				Public Const BUSINESS_OBJECT_FULL_NAME As String = "@BusinessObjectFullName"
				''' <summary>
				''' A single point in time. No end bound is declared, unlike the StartDate and
				''' EndDate window that the scheduler read and refresh check take.
				''' </summary>
				Public Const MODIFIED_AFTER As String = "@ModifiedAfter"
			End Class

		End Class

#End Region

#Region " Get Custom Appointment Scheduler "

		''' <summary>
		''' The date window here uses the same parameter names as CUSTOM_SCHEDULER_NEEDS_REFRESH
		''' under FUNCTIONS.
		''' </summary>
		Public Class GET_CUSTOM_APPOINTMENT_SCHEDULER
			Public Const ROUTINE_NAME As String = "[admin].[getCustomAppointmentScheduler]"

			Public Class PARAMETERS
				Public Const CUSTOM_SCHEDULER_ID As String = "@CustomSchedulerId"
				Public Const START_DATE As String = "@StartDate"
				Public Const END_DATE As String = "@EndDate"
			End Class
		End Class

#End Region

#Region " Get User State Form "

		''' <summary>
		''' Reads are keyed by user and TouchMode together, matching the TouchMode column of
		''' UserState.
		''' </summary>
		Public Class GET_USER_STATE_FORM
			Public Const ROUTINE_NAME As String = "[admin].[getUserStateForm]"

			Public Class PARAMETERS
				Public Const USER_ID As String = "@UserId"
				''' <summary>
				''' Present in the form read, the form delete and MERGE_USER_STATE alike. All three
				''' therefore address rows of UserState through the same UserId and TouchMode pair.
				''' </summary>
				Public Const TOUCH_MODE As String = "@TouchMode"
			End Class
		End Class

#End Region

#Region " Delete User State Form "

		''' <summary>
		''' Narrows the delete by Key, user and TouchMode. DELETE_USER_STATE takes only the user id.
		''' </summary>
		Public Class DELETE_USER_STATE_FORM
			Public Const ROUTINE_NAME As String = "[admin].[deleteUserStateForm]"

			Public Class PARAMETERS
				Public Const KEY As String = "@Key"
				Public Const USER_ID As String = "@UserId"
				Public Const TOUCH_MODE As String = "@TouchMode"
			End Class
		End Class

#End Region

#Region " Get Change Log "

		''' <summary>
		''' There is no PARAMETERS class, so nothing is bound by name for this routine.
		''' </summary>
		Public Class GET_CHANGE_LOG
			Public Const ROUTINE_NAME As String = "[admin].[getChangeLog]"

		End Class

#End Region

#Region " Delete Change Log "

		''' <summary>
		''' DeleteUpdateTime is passed together with ObjectType. ChangeLog records change times in
		''' its UpdateTime column.
		''' </summary>
		Public Class DELETE_CHANGE_LOG
			Public Const ROUTINE_NAME As String = "[admin].[deleteChangeLog]"

			Public Class PARAMETERS
				''' <summary>
				''' ChangeLog lists no ObjectType column. The same parameter text is used by
				''' ADD_APPLICATION_LOG_ENTRY, the extended property reads and
				''' MERGE_EXTENDED_PROPERTY, and ApplicationLog has an ObjectType column.
				''' </summary>
				Public Const OBJECT_TYPE As String = "@ObjectType"
				Public Const DELETE_UPDATE_TIME As String = "@DeleteUpdateTime"
			End Class

		End Class

#End Region

#Region " Delete Breakpoint Reference "

		Public Class DELETE_BREAKPOINT_REFERENCE
			Public Const ROUTINE_NAME As String = "[admin].[deleteBreakpointReference]"

			Public Class PARAMETERS
				Public Const BREAKPOINT_REFERENCE_ID As String = "@BreakpointReferenceId"
			End Class

		End Class

#End Region

#Region " Get Breakpoint Solution "

		''' <summary>
		''' Has no PARAMETERS class and no table class of a matching name under TABLES. A caller
		''' sets only the routine name.
		''' </summary>
		Public Class GET_BREAKPOINT_SOLUTION
			Public Const ROUTINE_NAME As String = "[admin].[getBreakpointSolution]"

		End Class

#End Region

#Region " Get Custom Grid List "

		Public Class GET_CUSTOM_GRID_LIST
			Public Const ROUTINE_NAME As String = "[admin].[getCustomGridList]"

			''' <summary>
			''' This class defines no names, so callers bind nothing through it.
			''' </summary>
			Public Class PARAMETERS

			End Class
		End Class

#End Region

#Region " Get Custom Pivot List "

		Public Class GET_CUSTOM_PIVOT_LIST
			Public Const ROUTINE_NAME As String = "[admin].[getCustomPivotList]"

			''' <summary>
			''' Empty, as under GET_CUSTOM_GRID_LIST. A constant added here only binds once the
			''' routine itself declares a parameter of that exact name.
			''' </summary>
			Public Class PARAMETERS

			End Class
		End Class

#End Region

#Region " Get Custom Grid "

		Public Class GET_CUSTOM_GRID
			Public Const ROUTINE_NAME As String = "[admin].[getCustomGrid]"

			Public Class PARAMETERS
				Public Const CUSTOM_GRID_ID As String = "@CustomGridId"

			End Class
		End Class

#End Region

#Region " Get Custom Enquiry "

		''' <summary>
		''' Its columns are listed under TABLES.CUSTOM_ENQURIY. The first field there,
		''' CustomEnquiryId, is this parameter without the @, and DELETE_CUSTOM_ENQUIRY and
		''' MERGE_CUSTOM_ENQUIRY use the same text.
		''' </summary>
		Public Class GET_CUSTOM_ENQUIRY
			Public Const ROUTINE_NAME As String = "[admin].[getCustomEnquiry]"

			Public Class PARAMETERS
				Public Const CUSTOM_ENQUIRY_ID As String = "@CustomEnquiryId"

			End Class
		End Class

#End Region

#Region " Get Custom Data Lookup "

		Public Class GET_CUSTOM_DATA_LOOKUP
			Public Const ROUTINE_NAME As String = "[admin].[getCustomDataLookup]"

			Public Class PARAMETERS
				Public Const CUSTOM_DATA_LOOKUP_ID As String = "@CustomDataLookupId"

			End Class
		End Class

#End Region

#Region " Get Custom Pivot "

		Public Class GET_CUSTOM_PIVOT
			Public Const ROUTINE_NAME As String = "[admin].[getCustomPivot]"

			Public Class PARAMETERS
				Public Const CUSTOM_PIVOT_ID As String = "@CustomPivotId"

			End Class
		End Class

#End Region

#Region " Get Custom Dashboard "

		Public Class GET_CUSTOM_DASHBOARD
			Public Const ROUTINE_NAME As String = "[admin].[getCustomDashboard]"

			Public Class PARAMETERS
				Public Const CUSTOM_DASHBOARD_ID As String = "@CustomDashboardId"

			End Class
		End Class

#End Region

#Region " Delete Custom Grid "

		''' <summary>
		''' Takes only the grid id. It uses the same constant text as GET_CUSTOM_GRID, so changing
		''' one without the other would split the pair.
		''' </summary>
		Public Class DELETE_CUSTOM_GRID
			Public Const ROUTINE_NAME As String = "[admin].[deleteCustomGrid]"

			Public Class PARAMETERS
				Public Const CUSTOM_GRID_ID As String = "@CustomGridId"

			End Class
		End Class

#End Region

#Region " Delete Custom Pivot "

		''' <summary>
		''' One parameter, the pivot id. CustomPivotId is also a column of AnalyticState, so a pivot
		''' id can be referenced from saved analytic rows as well as from its own table.
		''' </summary>
		Public Class DELETE_CUSTOM_PIVOT
			Public Const ROUTINE_NAME As String = "[admin].[deleteCustomPivot]"

			Public Class PARAMETERS
				Public Const CUSTOM_PIVOT_ID As String = "@CustomPivotId"

			End Class

		End Class
#End Region

#Region " Delete Custom Dashboard "

		''' <summary>
		''' Takes only the dashboard id, matching the CustomDashboardId column and the id parameter
		''' of the dashboard read and merge.
		''' </summary>
		Public Class DELETE_CUSTOM_DASHBOARD
			Public Const ROUTINE_NAME As String = "[admin].[deleteCustomDashboard]"

			Public Class PARAMETERS
				Public Const CUSTOM_DASHBOARD_ID As String = "@CustomDashboardId"

			End Class
		End Class
#End Region

#Region " Delete Custom Enquiry "

		Public Class DELETE_CUSTOM_ENQUIRY
			Public Const ROUTINE_NAME As String = "[admin].[deleteCustomEnquiry]"

			Public Class PARAMETERS
				Public Const CUSTOM_ENQUIRY_ID As String = "@CustomEnquiryId"

			End Class
		End Class

#End Region

#Region " Delete Custom Data Lookup "

		Public Class DELETE_CUSTOM_DATA_LOOKUP
			Public Const ROUTINE_NAME As String = "[admin].[deleteCustomDataLookup]"

			Public Class PARAMETERS
				Public Const CUSTOM_DATA_LOOKUP_ID As String = "@CustomDataLookupId"

			End Class
		End Class

#End Region

#Region " Merge Custom Grid "

		''' <summary>
		''' Each parameter here is a CustomGrid column name with "@" prefixed. Adding a column to
		''' the merge means adding it both here and in TABLES.CUSTOM_GRID.FIELDS.
		''' </summary>
		Public Class MERGE_CUSTOM_GRID
			Public Const ROUTINE_NAME As String = "[admin].[mergeCustomGrid]"

			Public Class PARAMETERS
				Public Const CUSTOM_GRID_ID As String = "@CustomGridId"
				Public Const CUSTOM_GRID_TYPE As String = "@CustomGridType"
				Public Const TITLE As String = "@Title"
				Public Const CAPTION As String = "@Caption"
				Public Const TOOLTIP As String = "@Tooltip"
				Public Const ICON As String = "@Icon"
				Public Const IS_ACTIVE As String = "@IsActive"
				''' <summary>
				''' SortOrder comes before AllowExport here, the reverse of the column list under
				''' TABLES.CUSTOM_GRID. With binding by name the order makes no difference. A caller
				''' binding by position would have to follow the routine's own declared order
				''' instead.
				''' </summary>
				Public Const SORT_ORDER As String = "@SortOrder"
				Public Const ALLOW_EXPORT As String = "@AllowExport"
				Public Const OBJECT_TYPE_ID As String = "@ObjectTypeId"
				Public Const F6_REPLACEMENT As String = "@F6Replacement"
				''' <summary>
				''' The four field-name parameters carry identical text in MERGE_CUSTOM_PIVOT and
				''' MERGE_CUSTOM_ENQUIRY. Code that fills them can therefore serve all three merges.
				''' </summary>
				Public Const OBJECT_TYPE_FIELD_NAME As String = "@ObjectTypeFieldName"
				Public Const OBJECT_ID_FIELD_NAME As String = "@ObjectIdFieldName"
				Public Const TRANSACTION_TYPE_FIELD_NAME As String = "@TransactionTypeFieldName"
				Public Const TRANSACTION_ID_FIELD_NAME As String = "@TransactionIdFieldName"
				''' <summary>
				''' The XML part is upper case in the parameter and in the QueryXML column alike.
				''' Under a case-sensitive collation a Pascal-cased spelling such as QueryXml would
				''' not match.
				''' </summary>
				Public Const QUERY_XML As String = "@QueryXML"
				''' <summary>
				''' Grids carry one default layout. Pivots carry a pivot layout and a grid layout,
				''' and enquiries carry a primary and a secondary one.
				''' </summary>
				Public Const DEFAULT_LAYOUT As String = "@DefaultLayout"
			End Class
		End Class

#End Region

#Region " Merge Custom Pivot "

		''' <summary>
		''' Parameters mirror the CustomPivot columns one for one, including the two separate
		''' default layouts for pivot and grid.
		''' </summary>
		Public Class MERGE_CUSTOM_PIVOT
			Public Const ROUTINE_NAME As String = "[admin].[mergeCustomPivot]"

			Public Class PARAMETERS
				Public Const CUSTOM_PIVOT_ID As String = "@CustomPivotId"
				''' <summary>
				''' Pivots and dashboards carry a RibbonPageId, while grids and enquiries carry an
				''' ObjectTypeId instead. CustomGrid lists no RibbonPageId column at all.
				''' </summary>
				Public Const RIBBON_PAGE_ID As String = "@RibbonPageId"
				Public Const TITLE As String = "@Title"
				Public Const CAPTION As String = "@Caption"
				Public Const TOOLTIP As String = "@Tooltip"
				Public Const ICON As String = "@Icon"
				Public Const IS_ACTIVE As String = "@IsActive"
				Public Const ALLOW_EXPORT As String = "@AllowExport"
				Public Const SORT_ORDER As String = "@SortOrder"
				Public Const OBJECT_TYPE_FIELD_NAME As String = "@ObjectTypeFieldName"
				Public Const OBJECT_ID_FIELD_NAME As String = "@ObjectIdFieldName"
				Public Const TRANSACTION_TYPE_FIELD_NAME As String = "@TransactionTypeFieldName"
				Public Const TRANSACTION_ID_FIELD_NAME As String = "@TransactionIdFieldName"
				Public Const QUERY_XML As String = "@QueryXML"
				Public Const DEFAULT_PIVOT_LAYOUT As String = "@DefaultPivotLayout"
				Public Const DEFAULT_GRID_LAYOUT As String = "@DefaultGridLayout"
			End Class
		End Class

#End Region

#Region " Merge Custom Dashboard "

		''' <summary>
		''' Parameters mirror the CustomDashboard columns. AutoRefreshInMinutes is sent alongside
		''' the AutoRefresh flag.
		''' </summary>
		Public Class MERGE_CUSTOM_DASHBOARD
			Public Const ROUTINE_NAME As String = "[admin].[mergeCustomDashboard]"

			Public Class PARAMETERS
				Public Const CUSTOM_DASHBOARD_ID As String = "@CustomDashboardId"
				Public Const RIBBON_PAGE_ID As String = "@RibbonPageId"
				Public Const TITLE As String = "@Title"
				Public Const CAPTION As String = "@Caption"
				Public Const TOOLTIP As String = "@Tooltip"
				Public Const ICON As String = "@Icon"
				Public Const IS_ACTIVE As String = "@IsActive"
				Public Const SORT_ORDER As String = "@SortOrder"
				Public Const AUTO_REFRESH As String = "@AutoRefresh"
				''' <summary>
				''' The count is in minutes, as the name states. For example, 5 becomes 5 × 60 = 300
				''' seconds, or 300 000 milliseconds, when handed to a timer that counts in those
				''' units.
				''' </summary>
				Public Const AUTO_REFRESH_IN_MINUTES As String = "@AutoRefreshInMinutes"
				''' <summary>
				''' Listed last here, but DashboardLayout comes before AutoRefresh in the
				''' CustomDashboard column list. Binding by name ignores the difference.
				''' </summary>
				Public Const DASHBOARD_LAYOUT As String = "@DashboardLayout"

			End Class
		End Class

#End Region

#Region " Merge Custom Enquiry "

		''' <summary>
		''' Parameters mirror the CustomEnquiry columns one for one, including the primary and
		''' secondary default layouts.
		''' </summary>
		Public Class MERGE_CUSTOM_ENQUIRY
			Public Const ROUTINE_NAME As String = "[admin].[mergeCustomEnquiry]"

			Public Class PARAMETERS
				Public Const CUSTOM_ENQUIRY_ID As String = "@CustomEnquiryId"
				''' <summary>
				''' EnquiryPanelTypeId precedes ObjectTypeId here, while the column list under
				''' TABLES.CUSTOM_ENQURIY puts ObjectTypeId first.
				''' </summary>
				Public Const ENQUIRY_PANEL_TYPE_ID As String = "@EnquiryPanelTypeId"
				Public Const OBJECT_TYPE_ID As String = "@ObjectTypeId"
				Public Const TITLE As String = "@Title"
				Public Const CAPTION As String = "@Caption"
				Public Const TOOLTIP As String = "@Tooltip"
				Public Const ICON As String = "@Icon"
				Public Const IS_ACTIVE As String = "@IsActive"
				Public Const SORT_ORDER As String = "@SortOrder"
				Public Const OBJECT_TYPE_FIELD_NAME As String = "@ObjectTypeFieldName"
				Public Const OBJECT_ID_FIELD_NAME As String = "@ObjectIdFieldName"
				Public Const TRANSACTION_TYPE_FIELD_NAME As String = "@TransactionTypeFieldName"
				Public Const TRANSACTION_ID_FIELD_NAME As String = "@TransactionIdFieldName"
				Public Const QUERY_XML As String = "@QueryXML"
				Public Const PRIMARY_DEFAULT_LAYOUT As String = "@PrimaryDefaultLayout"
				Public Const SECONDARY_DEFAULT_LAYOUT As String = "@SecondaryDefaultLayout"
			End Class
		End Class

#End Region

#Region " Delete Custom Scheduler "

		''' <summary>
		''' Deletes by the scheduler id alone. The two record tables key on the same
		''' CustomSchedulerId column, plus their type and record columns.
		''' </summary>
		Public Class DELETE_CUSTOM_SCHEDULER
			Public Const ROUTINE_NAME As String = "[admin].[deleteCustomScheduler]"

			Public Class PARAMETERS
				Public Const CUSTOM_SCHEDULER_ID As String = "@CustomSchedulerId"
			End Class
		End Class

#End Region

#Region " Get Custom Scheduler "

		''' <summary>
		''' Takes only the scheduler id. GET_CUSTOM_APPOINTMENT_SCHEDULER takes the same id plus a
		''' StartDate and EndDate window.
		''' </summary>
		Public Class GET_CUSTOM_SCHEDULER
			Public Const ROUTINE_NAME As String = "[admin].[getCustomScheduler]"

			Public Class PARAMETERS
				Public Const CUSTOM_SCHEDULER_ID As String = "@CustomSchedulerId"

			End Class
		End Class

#End Region

#Region " Merge Custom Scheduler "

		''' <summary>
		''' AppointmentType and ResourceType are also key columns in the two record tables. The
		''' record merges and reads take the same scheduler id alongside them.
		''' </summary>
		Public Class MERGE_CUSTOM_SCHEDULER
			Public Const ROUTINE_NAME As String = "[admin].[mergeCustomScheduler]"

			Public Class PARAMETERS
				Public Const CUSTOM_SCHEDULER_ID As String = "@CustomSchedulerId"
				Public Const APPOINTMENT_TYPE As String = "@AppointmentType"
				Public Const RESOURCE_TYPE As String = "@ResourceType"
				Public Const DESCRIPTION As String = "@Description"
				Public Const CAPTION As String = "@Caption"
				Public Const TOOLTIP As String = "@Tooltip"
				Public Const IS_ACTIVE As String = "@IsActive"
				Public Const SORT_ORDER As String = "@SortOrder"
				Public Const ICON As String = "@Icon"
				''' <summary>
				''' StaffType, JobType and ServiceRequestType sit beside AppointmentType and
				''' ResourceType. The record reads below are split the same way, with separate job
				''' and service-request appointment reads and a staff resource read.
				''' </summary>
				Public Const STAFF_TYPE As String = "@StaffType"
				Public Const JOB_TYPE As String = "@JobType"
				Public Const SERVICE_REQUEST_TYPE As String = "@ServiceRequestType"

			End Class
		End Class

#End Region

#Region " Merge Custom Scheduler Appointment Type Record "

		''' <summary>
		''' The parameter name RecordIds is plural, while CustomSchedulerAppointmentTypeRecord holds
		''' one AppointmentTypeRecordId per row, keyed with scheduler id and AppointmentType.
		''' </summary>
		Public Class MERGE_CUSTOM_SCHEDULER_APPOINTMENT_TYPE_RECORD
			Public Const ROUTINE_NAME As String = "[admin].[mergeCustomSchedulerAppointmentTypeRecord]"

			Public Class PARAMETERS
				Public Const CUSTOM_SCHEDULER_ID As String = "@CustomSchedulerId"
				Public Const APPOINTMENT_TYPE As String = "@AppointmentType"
				Public Const RECORD_IDS As String = "@RecordIds"
			End Class
		End Class

#End Region

#Region " Get Custom Scheduler Job Appointment Type Records "

		Public Class GET_CUSTOM_SCHEDULER_JOB_APPOINTMENT_TYPE_RECORDS
			Public Const ROUTINE_NAME As String = "[admin].[getCustomSchedulerJobAppointmentTypeRecords]"

			Public Class PARAMETERS
				Public Const CUSTOM_SCHEDULER_ID As String = "@CustomSchedulerId"
				Public Const JOB_APPOINTMENT_TYPE As String = "@JobAppointmentType"
			End Class
		End Class

#End Region

#Region " Get Custom Scheduler Service Request Appointment Type Records "

		Public Class GET_CUSTOM_SCHEDULER_SERVICE_REQUEST_APPOINTMENT_TYPE_RECORDS
			Public Const ROUTINE_NAME As String = "[admin].[getCustomSchedulerServiceRequestAppointmentTypeRecords]"

			Public Class PARAMETERS
				Public Const CUSTOM_SCHEDULER_ID As String = "@CustomSchedulerId"
				Public Const SERVICE_REQUEST_APPOINTMENT_TYPE As String = "@ServiceRequestAppointmentType"
			End Class
		End Class

#End Region

#Region " Merge Custom Scheduler Resource Type Record "

		''' <summary>
		''' The parameter name RecordIds is plural, while CustomSchedulerResourceTypeRecord holds
		''' one ResourceTypeRecordId per row, keyed with scheduler id and ResourceType.
		''' </summary>
		Public Class MERGE_CUSTOM_SCHEDULER_RESOURCE_TYPE_RECORD
			Public Const ROUTINE_NAME As String = "[admin].[mergeCustomSchedulerResourceTypeRecord]"

			Public Class PARAMETERS
				Public Const CUSTOM_SCHEDULER_ID As String = "@CustomSchedulerId"
				Public Const RESOURCE_TYPE As String = "@ResourceType"
				Public Const RECORD_IDS As String = "@RecordIds"
			End Class
		End Class

#End Region

#Region " Get Custom Scheduler Staff Resource Type Records "

		Public Class GET_CUSTOM_SCHEDULER_STAFF_RESOURCE_TYPE_RECORDS
			Public Const ROUTINE_NAME As String = "[admin].[getCustomSchedulerStaffResourceTypeRecords]"

			Public Class PARAMETERS
				Public Const CUSTOM_SCHEDULER_ID As String = "@CustomSchedulerId"
				Public Const STAFF_RESOURCE_TYPE As String = "@StaffResourceType"
			End Class
		End Class

#End Region

#Region " Merge Custom Data Lookup "

		''' <summary>
		''' CustomDataLookup has an IsSystem column, but this merge defines no parameter for it.
		''' </summary>
		Public Class MERGE_CUSTOM_DATA_LOOKUP
			Public Const ROUTINE_NAME As String = "[admin].[mergeCustomDataLookup]"

			Public Class PARAMETERS
				Public Const CUSTOM_PIVOT_ID As String = "@CustomDataLookupId"
				Public Const OBJECT_TYPE_ID As String = "@ObjectTypeId"
				Public Const DESCRIPTION As String = "@Description"
				Public Const IS_ACTIVE As String = "@IsActive"
				Public Const QUERY_XML As String = "@QueryXML"
				Public Const DEFAULT_LAYOUT As String = "@DefaultLayout"
			End Class
		End Class

#End Region

#Region " Add Application Log Entry "

		''' <summary>
		''' ApplicationLog columns ObjectCode, ObjectDescription, ActionTime and RecordStamp have no
		''' parameter in this routine.
		''' </summary>
		Public Class ADD_APPLICATION_LOG_ENTRY
			Public Const ROUTINE_NAME As String = "[admin].[addApplicationLogEntry]"

			Public Class PARAMETERS
				Public Const OBJECT_ID As String = "@ObjectId"
				Public Const OBJECT_TYPE As String = "@ObjectType"
				Public Const OBJECT_TYPE_FULL_NAME As String = "@ObjectTypeFullName"
				''' <summary>
				''' No column of this name appears in the ApplicationLog list under TABLES. It is
				''' one of two parameters of this routine, with ApplicationKey, that have no
				''' same-named column there.
				''' </summary>
				Public Const TRUNCATE_DATE As String = "@TruncateDate"
				Public Const ACTION_ID As String = "@ActionId"
				Public Const APPLICATION_VERSION As String = "@ApplicationVersion"
				Public Const USER_NAME As String = "@UserName"
				Public Const MACHINE_NAME As String = "@MachineName"
				Public Const WINDOWS_USER As String = "@WindowsUser"
				''' <summary>
				''' ApplicationKey is sent by this entry, the extended property archive and several
				''' merges. No table class under TABLES lists an ApplicationKey column.
				''' </summary>
				Public Const APPLICATION_KEY As String = "@ApplicationKey"
			End Class
		End Class

#End Region

#Region " Archive Extended Properties "

		''' <summary>
		''' Takes the same ObjectId and ObjectType pair as GET_EXTENDED_PROPERTIES and
		''' MERGE_EXTENDED_PROPERTY, plus ApplicationKey.
		''' </summary>
		Public Class ARCHIVE_EXTENDED_PROPERTIES
			Public Const ROUTINE_NAME As String = "[admin].[archiveExtendedProperties]"

			Public Class PARAMETERS
				Public Const OBJECT_ID As String = "@ObjectId"
				Public Const OBJECT_TYPE As String = "@ObjectType"
				Public Const APPLICATION_KEY As String = "@ApplicationKey"
			End Class
		End Class

#End Region

#Region " Change Log Mass Update "

		''' <summary>
		''' Schema and table are passed as two separate values. The ChangeLog table stores them in
		''' separate SchemaName and TableName columns. The TABLE_NAME constants under TABLES instead
		''' hold both parts, bracketed, in a single string.
		''' </summary>
		Public Class CHANGE_LOG_MASS_UPDATE
			Public Const ROUTINE_NAME As String = "[admin].[changeLogMassUpdate]"

			Public Class PARAMETERS
				Public Const SCHEMA_NAME As String = "@SchemaName"
				Public Const TABLE_NAME As String = "@TableName"
				Public Const ID As String = "@Id"
				Public Const ROOT_ID As String = "@RootId"
				Public Const TYPE As String = "@Type"
			End Class
		End Class

#End Region

#Region " Delete Analytic State "

		Public Class DELETE_ANALYTIC_STATE
			Public Const ROUTINE_NAME As String = "[admin].[deleteAnalyticState]"

			Public Class PARAMETERS
				Public Const ANALYTIC_STATE_ID As String = "@AnalyticStateId"
			End Class
		End Class

#End Region

#Region " Delete Extended Property Group Value "

		''' <summary>
		''' Both the group item id and Value are needed to pick out one row, because
		''' ExtendedPropertyGroupValue has no key column of its own.
		''' </summary>
		Public Class DELETE_EXTENDED_PROPERTY_GROUP_VALUE
			Public Const ROUTINE_NAME As String = "[admin].[deleteExtendedPropertyGroupValue]"

			Public Class PARAMETERS
				Public Const EXTENDED_PROPERTY_TEMPLATE_GROUP_ITEM_ID As String = "@ExtendedPropertyTemplateGroupItemId"
				Public Const VALUE As String = "@Value"
			End Class
		End Class

#End Region

#Region " Delete Extended Property Template Item "

		''' <summary>
		''' The template item has its own id column, so one parameter is enough here. The value
		''' delete below needs the item id and Value together.
		''' </summary>
		Public Class DELETE_EXTENDED_PROPERTY_TEMPLATE_ITEM
			Public Const ROUTINE_NAME As String = "[admin].[deleteExtendedPropertyTemplateItem]"

			Public Class PARAMETERS
				Public Const EXTENDED_PROPERTY_TEMPLATE_ITEM_ID As String = "@ExtendedPropertyTemplateItemId"
			End Class
		End Class

#End Region

#Region " Delete Extended Property Value "

		''' <summary>
		''' Value is part of the row's address here, not data to store. ExtendedPropertyValue has no
		''' separate key column.
		''' </summary>
		Public Class DELETE_EXTENDED_PROPERTY_VALUE
			Public Const ROUTINE_NAME As String = "[admin].[deleteExtendedPropertyValue]"

			Public Class PARAMETERS
				Public Const EXTENDED_PROPERTY_TEMPLATE_ITEM_ID As String = "@ExtendedPropertyTemplateItemId"
				Public Const VALUE As String = "@Value"
			End Class
		End Class

#End Region

#Region " Delete Quick Search "

		Public Class DELETE_QUICK_SEARCH
			Public Const ROUTINE_NAME As String = "[admin].[deleteQuickSearch]"

			Public Class PARAMETERS
				Public Const QUICK_SEARCH_ID As String = "@QuickSearchId"
			End Class
		End Class

#End Region

#Region " Delete Role "

		''' <summary>
		''' Takes the role id alone. RoleId is also a column of RoleActionRight and UserRoles, and a
		''' parameter of the role-right merge, the user-role merge and GET_ACTION_RIGHTS.
		''' </summary>
		Public Class DELETE_ROLE
			Public Const ROUTINE_NAME As String = "[admin].[deleteRole]"

			Public Class PARAMETERS
				Public Const ROLE_ID As String = "@RoleId"
			End Class
		End Class

#End Region

#Region " Delete User "

		Public Class DELETE_USER
			Public Const ROUTINE_NAME As String = "[admin].[deleteUser]"

			Public Class PARAMETERS
				Public Const USER_ID As String = "@UserId"
			End Class
		End Class

#End Region

#Region " Delete User State "

		''' <summary>
		''' Takes only the user id, with no Key or TouchMode. Compare DELETE_USER_STATE_FORM, which
		''' narrows by both.
		''' </summary>
		Public Class DELETE_USER_STATE
			Public Const ROUTINE_NAME As String = "[admin].[deleteUserState]"

			Public Class PARAMETERS
				Public Const USER_ID As String = "@UserId"
			End Class
		End Class

#End Region

#Region " Get Action Rights "

		''' <summary>
		''' Takes both a role id and a user id.
		''' </summary>
		Public Class GET_ACTION_RIGHTS
			Public Const ROUTINE_NAME As String = "[admin].[getActionRights]"

			Public Class PARAMETERS
				Public Const ROLE_ID As String = "@RoleId"
				Public Const USER_ID As String = "@UserId"
			End Class
		End Class

#End Region

#Region " Get Application Log "

		''' <summary>
		''' No PARAMETERS class, so a call sets only the routine name. Its rows can be read by name
		''' through TABLES.APPLICATION_LOG.FIELDS when the result uses those column names.
		''' </summary>
		Public Class GET_APPLICATION_LOG
			Public Const ROUTINE_NAME As String = "[admin].[getApplicationLog]"

		End Class

#End Region

#Region " Get Change Log Data "

		Public Class GET_CHANGE_LOG_DATA
			Public Const ROUTINE_NAME As String = "[admin].[getChangeLogData]"

			Public Class PARAMETERS
				''' <summary>
				''' Table comes before schema here, the reverse of CHANGE_LOG_MASS_UPDATE and
				''' INITIALIZE_CHANGE_LOG. Only binding by name makes that harmless.
				''' </summary>
				Public Const TABLE_NAME As String = "@TableName"
				Public Const SCHEMA_NAME As String = "@SchemaName"
				Public Const PK_FIELD As String = "@PKField"
				Public Const FK_SCHEMA_NAME As String = "@FKSchemaName"
				Public Const FK_TABLE_NAME As String = "@FKTableName"
				Public Const FK_FIELD As String = "@FKField"
				Public Const ROOT_SCHEMA_NAME As String = "@RootSchemaName"
				Public Const ROOT_TABLE_NAME As String = "@RootTableName"
				Public Const RK_SCHEMA As String = "@RKSchema"
				Public Const RK_TABLE As String = "@RKTable"
				Public Const RK_FIELD As String = "@RKField"
				Public Const CODE_FIELD As String = "@CodeField"
				Public Const DESCRIPTION_FIELD As String = "@DescriptionField"
			End Class
		End Class

#End Region

#Region " Get Transaction Data For Mail Merge "

		''' <summary>
		''' The type id shares its name with the TransactionTypeId columns listed for EmailTemplate
		''' and QuickSearch, and with the parameter of GET_CODE_AND_DESCRIPTION.
		''' </summary>
		Public Class GET_TRANSACTION_DATA_FOR_MAIL_MERGE
			Public Const ROUTINE_NAME As String = "[admin].[getTransactionDataForMailMerge]"

			Public Class PARAMETERS
				Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
				Public Const TRANSACTION_ID As String = "@TransactionId"
			End Class
		End Class

#End Region

#Region " Get Extended Properties "

		Public Class GET_EXTENDED_PROPERTIES
			Public Const ROUTINE_NAME As String = "[admin].[getExtendedProperties]"

			Public Class PARAMETERS
				Public Const OBJECT_ID As String = "@ObjectId"
				Public Const OBJECT_TYPE As String = "@ObjectType"
				Public Const TABLE_NAME As String = "@TableName"
			End Class
		End Class

#End Region

#Region " Get Extended Properties Info "

		''' <summary>
		''' Takes no object id, only ObjectType. ObjectType is also a column of
		''' ExtendedPropertyTemplate and of its expanded view.
		''' </summary>
		Public Class GET_EXTENDED_PROPERTIES_INFO
			Public Const ROUTINE_NAME As String = "[admin].[getExtendedPropertiesInfo]"

			Public Class PARAMETERS
				Public Const OBJECT_TYPE As String = "@ObjectType"
			End Class
		End Class

#End Region

#Region " Get New Template Group Items "

		Public Class GET_NEW_TEMPLATE_GROUP_ITEMS
			''' <summary>
			''' The routine name starts with an upper-case Get, as GetTemplateGroupItemsTypes and
			''' InitializeChangeLog also do, while most neighbours start lower case. Copying a
			''' neighbour's casing would not resolve under a case-sensitive collation.
			''' </summary>
			Public Const ROUTINE_NAME As String = "[admin].[GetNewTemplateGroupItems]"

			Public Class PARAMETERS
				Public Const EXTENDED_PROPERTY_TEMPLATE_GROUP_ID As String = "@ExtendedPropertyTemplateGroupId"
			End Class
		End Class

#End Region

#Region " Get Object Code Description "

		''' <summary>
		''' ObjectCode and ObjectDescription are listed with the inputs, and ApplicationLog has
		''' columns of the same names. If the routine declares them as OUTPUT, the caller's command
		''' parameters must set their direction to match before the values can be read back.
		''' </summary>
		Public Class GET_OBJECT_CODE_DESCRIPTION
			Public Const ROUTINE_NAME As String = "[admin].[getObjectCodeDescription]"

			Public Class PARAMETERS
				Public Const OBJECT_ID As String = "@ObjectId"
				Public Const OBJECT_TYPE As String = "@ObjectType"
				Public Const OBJECT_TYPE_FULL_NAME As String = "@ObjectTypeFullName"
				Public Const OBJECT_CODE As String = "@ObjectCode"
				Public Const OBJECT_DESCRIPTION As String = "@ObjectDescription"
			End Class
		End Class

#End Region

#Region " Get Code And Description "

		''' <summary>
		''' Identifies the object by ObjectTypeId and TransactionTypeId ids.
		''' GET_OBJECT_CODE_DESCRIPTION takes ObjectType and a full type name instead. Both end with
		''' ObjectCode and ObjectDescription.
		''' </summary>
		Public Class GET_CODE_AND_DESCRIPTION
			Public Const ROUTINE_NAME As String = "[admin].[getCodeAndDescription]"

			Public Class PARAMETERS
				Public Const OBJECT_TYPE_ID As String = "@ObjectTypeId"
				Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
				Public Const OBJECT_ID As String = "@ObjectId"
				Public Const OBJECT_CODE As String = "@ObjectCode"
				Public Const OBJECT_DESCRIPTION As String = "@ObjectDescription"
			End Class
		End Class

#End Region

#Region " Get Template Group Items Types "

		''' <summary>
		''' Keyed by a group item id. GET_NEW_TEMPLATE_GROUP_ITEMS takes the group id one level up,
		''' which ExtendedPropertyTemplateGroupItem also stores as a column.
		''' </summary>
		Public Class GET_TEMPLATE_GROUP_ITEMS_TYPES
			Public Const ROUTINE_NAME As String = "[admin].[GetTemplateGroupItemsTypes]"

			Public Class PARAMETERS
				Public Const EXTENDED_PROPERTY_TEMPLATE_GROUP_ITEM_ID As String = "@ExtendedPropertyTemplateGroupItemId"
			End Class
		End Class

#End Region

#Region " Get User "

		Public Class GET_USER
			Public Const ROUTINE_NAME As String = "[admin].[getUser]"

			Public Class PARAMETERS
				Public Const USER_ID As String = "@UserID"
			End Class
		End Class

#End Region

#Region " Get User Action Rights "

		''' <summary>
		''' Takes only a user. GET_ACTION_RIGHTS takes a role id as well, and ActionRight and
		''' RoleActionRight both carry the four Can columns.
		''' </summary>
		Public Class GET_USER_ACTION_RIGHTS
			Public Const ROUTINE_NAME As String = "[admin].[getUserActionRights]"

			Public Class PARAMETERS
				Public Const USER_ID As String = "@UserID"
			End Class
		End Class

#End Region

#Region " Get User Role "

		''' <summary>
		''' UserRoles lists UserRoleId, UserId and RoleId, and this read takes the user side of that
		''' pair.
		''' </summary>
		Public Class GET_USER_ROLE
			Public Const ROUTINE_NAME As String = "[admin].[getUserRole]"

			Public Class PARAMETERS
				Public Const USER_ID As String = "@UserID"
			End Class
		End Class

#End Region

#Region " Initialize Change Log "

		''' <summary>
		''' As with CHANGE_LOG_MASS_UPDATE, SCHEMA_NAME and TABLE_NAME are separate parameters, not
		''' one bracketed two-part name.
		''' </summary>
		Public Class INITIALIZE_CHANGE_LOG
			Public Const ROUTINE_NAME As String = "[admin].[InitializeChangeLog]"

			Public Class PARAMETERS
				Public Const SCHEMA_NAME As String = "@SchemaName"
				Public Const TABLE_NAME As String = "@TableName"
				Public Const USE_LAST_MODIFIED As String = "@UseLastModified"
				Public Const BYPASS_CHANGE_LOG_TEST As String = "@BypassChangeLogTest"
				''' <summary>
				''' Shares its name with the UpdateType column of ChangeLog. UseLastModified and
				''' BypassChangeLogTest have no ChangeLog column of the same name.
				''' </summary>
				Public Const UPDATE_TYPE As String = "@UpdateType"
			End Class
		End Class

#End Region

#Region " Merge Breakpoint Event "

		''' <summary>
		''' As with roles and users, only the LastModified pair is passed. The CreatedBy, CreatedOn
		''' and RecordStamp columns of BreakpointEvent have no parameter.
		''' </summary>
		Public Class MERGE_BREAKPOINT_EVENT
			Public Const ROUTINE_NAME As String = "[admin].[mergeBreakpointEvent]"

			Public Class PARAMETERS
				Public Const BREAKPOINT_EVENT_ID As String = "@BreakpointEventId"
				Public Const MODULE_NAME As String = "@ModuleName"
				Public Const CATEGORY_NAME As String = "@CategoryName"
				Public Const EVENT_NAME As String = "@EventName"
				Public Const CODE As String = "@Code"
				Public Const IS_ACTIVE As String = "@IsActive"
				Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
				Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
				Public Const APPLICATION_KEY As String = "@ApplicationKey"
			End Class
		End Class

#End Region

#Region " Merge Breakpoint Reference "

		''' <summary>
		''' Sends the same LastModified pair and ApplicationKey as MERGE_BREAKPOINT_EVENT. The
		''' CreatedBy, CreatedOn and RecordStamp columns of BreakpointReference have no parameter
		''' here.
		''' </summary>
		Public Class MERGE_BREAKPOINT_REFERENCE
			Public Const ROUTINE_NAME As String = "[admin].[mergeBreakpointReference]"

			Public Class PARAMETERS
				Public Const BREAKPOINT_REFERENCE_ID As String = "@BreakpointReferenceId"
				Public Const ASSEMBLY_FILE_NAME As String = "@AssemblyFileName"
				Public Const ASSEMBLY As String = "@Assembly"
				Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
				Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
				Public Const APPLICATION_KEY As String = "@ApplicationKey"
			End Class
		End Class

#End Region

#Region " Merge Email Template "

		''' <summary>
		''' EmailTemplate lists TransactionTypeId, CreditorLedger and DebtorLedger columns, and none
		''' of them has a parameter in this merge. Only the id, Subject, Body, the LastModified pair
		''' and ApplicationKey are sent.
		''' </summary>
		Public Class MERGE_EMAIL_TEMPLATE
			Public Const ROUTINE_NAME As String = "[admin].[mergeEmailTemplate]"

			Public Class PARAMETERS
				Public Const EMAIL_TEMPLATE_ID As String = "@EmailTemplateId"
				Public Const SUBJECT As String = "@Subject"
				Public Const BODY As String = "@Body"
				Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
				Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
				Public Const APPLICATION_KEY As String = "@ApplicationKey"
			End Class
		End Class

#End Region

#Region " Merge External Application "

		Public Class MERGE_EXTERNAL_APPLICATION
			Public Const ROUTINE_NAME As String = "[admin].[mergeExternalApplication]"

			Public Class PARAMETERS
				Public Const EXTERNAL_APPLICATION_ID As String = "@ExternalApplicationId"
				Public Const TYPE As String = "@Type"
				Public Const PATH As String = "@Path"
				Public Const GROUP_NAME As String = "@GroupName"
				Public Const TITLE As String = "@Title"
				Public Const TOOL_TIP As String = "@ToolTip"
				Public Const APPLICATION_PARAMETERS As String = "@Parameters"
				Public Const ICON As String = "@Icon"
				Public Const SORT_ORDER As String = "@SortOrder"
				Public Const INCLUDE_SYSTEM_PARAMETERS As String = "@IncludeSystemParameters"
				Public Const IS_ACTIVE As String = "@IsActive"
			End Class
		End Class

#End Region

#Region " Delete External Application "

		Public Class DELETE_EXTERNAL_APPLICATION
			Public Const ROUTINE_NAME As String = "[admin].[deleteExternalApplication]"

			Public Class PARAMETERS
				Public Const EXTERNAL_APPLICATION_ID As String = "@ExternalApplicationId"
			End Class
		End Class

#End Region

#Region " Merge Analytic State "

		''' <summary>
		''' Each of the eight AnalyticState columns listed under TABLES has a parameter of the same
		''' name here, though in a different order.
		''' </summary>
		Public Class MERGE_ANALYTIC_STATE
			Public Const ROUTINE_NAME As String = "[admin].[mergeAnalyticState]"

			Public Class PARAMETERS
				Public Const ANALYTIC_STATE_ID As String = "@AnalyticStateId"
				Public Const BUSINESS_OBJECT_NAME As String = "@BusinessObjectName"
				Public Const DESCRIPTION As String = "@Description"
				Public Const USER_ID As String = "@UserId"
				Public Const IS_CHART_VISIBLE As String = "@IsChartVisible"
				Public Const PIVOT_LAYOUT As String = "@PivotLayout"
				Public Const CHART_LAYOUT As String = "@ChartLayout"
				''' <summary>
				''' Links the saved state to a row of CustomPivot through the CustomPivotId column
				''' of AnalyticState.
				''' </summary>
				Public Const CUSTOM_PIVOT_ID As String = "@CustomPivotId"
			End Class
		End Class

#End Region

#Region " Merge Extended Property "

		''' <summary>
		''' Addresses a value by PropertyName and by the ObjectId and ObjectType pair, with no
		''' template item id. That pair is the same one taken by GET_EXTENDED_PROPERTIES and
		''' ARCHIVE_EXTENDED_PROPERTIES.
		''' </summary>
		Public Class MERGE_EXTENDED_PROPERTY
			Public Const ROUTINE_NAME As String = "[admin].[mergeExtendedProperty]"

			Public Class PARAMETERS
				Public Const PROPERTY_NAME As String = "@PropertyName"
				Public Const VALUE As String = "@Value"
				Public Const OBJECT_ID As String = "@ObjectId"
				Public Const OBJECT_TYPE As String = "@ObjectType"
			End Class
		End Class

#End Region

#Region " Merge Extended Property Group Value "

		Public Class MERGE_EXTENDED_PROPERTY_GROUP_VALUE
			Public Const ROUTINE_NAME As String = "[admin].[mergeExtendedPropertyGroupValue]"

			Public Class PARAMETERS
				Public Const EXTENDED_PROPERTY_TEMPLATE_GROUP_ITEM_ID As String = "@ExtendedPropertyTemplateGroupItemId"
				Public Const VALUE As String = "@Value"
				''' <summary>
				''' Carries the value the row held before the edit. Value alone cannot point at the
				''' existing row once it has changed.
				''' </summary>
				Public Const OLD_VALUE As String = "@OldValue"
				Public Const IS_DEFAULT As String = "@IsDefault"
			End Class
		End Class

#End Region

#Region " Merge Extended Property Template Group Item "

		''' <summary>
		''' Parameters follow the ExtendedPropertyTemplateGroupItem columns. The group item id comes
		''' last in this list.
		''' </summary>
		Public Class MERGE_EXTENDED_PROPERTY_TEMPLATE_GROUP_ITEM
			Public Const ROUTINE_NAME As String = "[admin].[mergeExtendedPropertyTemplateGroupItem]"

			Public Class PARAMETERS
				''' <summary>
				''' The parent group id leads the list and the group item id ends it, so both levels
				''' of the group-to-item link travel with the edit.
				''' </summary>
				Public Const EXTENDED_PROPERTY_TEMPLATE_GROUP_ID As String = "@ExtendedPropertyTemplateGroupId"
				Public Const NAME As String = "@Name"
				Public Const TYPE As String = "@Type"
				Public Const DEFAULT_VALUE As String = "@DefaultValue"
				Public Const SORT_ORDER As String = "@SortOrder"
				Public Const TAB_DESCRIPTION As String = "@TabDescription"
				Public Const FIELD_LENGTH As String = "@FieldLength"
				Public Const IS_ACTIVE As String = "@IsActive"
				Public Const EXTENDED_PROPERTY_TEMPLATE_GROUP_ITEM_ID As String = "@ExtendedPropertyTemplateGroupItemId"
			End Class
		End Class

#End Region

#Region " Merge Extended Property Template Item "

		''' <summary>
		''' Parameters follow the ExtendedPropertyTemplateItem columns. The item id comes last in
		''' this list.
		''' </summary>
		Public Class MERGE_EXTENDED_PROPERTY_TEMPLATE_ITEM
			Public Const ROUTINE_NAME As String = "[admin].[mergeExtendedPropertyTemplateItem]"

			Public Class PARAMETERS
				Public Const EXTENDED_PROPERTY_TEMPLATE_ID As String = "@ExtendedPropertyTemplateId"
				Public Const NAME As String = "@Name"
				Public Const TYPE As String = "@Type"
				Public Const DEFAULT_VALUE As String = "@DefaultValue"
				Public Const SORT_ORDER As String = "@SortOrder"
				Public Const TAB_DESCRIPTION As String = "@TabDescription"
				Public Const FIELD_LENGTH As String = "@FieldLength"
				Public Const IS_ACTIVE As String = "@IsActive"
				Public Const EXTENDED_PROPERTY_TEMPLATE_ITEM_ID As String = "@ExtendedPropertyTemplateItemId"
			End Class
		End Class

#End Region

#Region " Merge Extended Property Value "

		''' <summary>
		''' Same shape as MERGE_EXTENDED_PROPERTY_GROUP_VALUE, with Value, OldValue and IsDefault,
		''' but keyed by a template item id instead of a group item id.
		''' </summary>
		Public Class MERGE_EXTENDED_PROPERTY_VALUE
			Public Const ROUTINE_NAME As String = "[admin].[mergeExtendedPropertyValue]"

			Public Class PARAMETERS
				Public Const EXTENDED_PROPERTY_TEMPLATE_ITEM_ID As String = "@ExtendedPropertyTemplateItemId"
				Public Const VALUE As String = "@Value"
				''' <summary>
				''' The table keeps no value history, so OldValue is the only link to the row as it
				''' was before the edit. Pass it together with the new Value.
				''' </summary>
				Public Const OLD_VALUE As String = "@OldValue"
				Public Const IS_DEFAULT As String = "@IsDefault"
			End Class
		End Class

#End Region

#Region " Merge Quick Search "

		''' <summary>
		''' Each of the ten QuickSearch columns has a parameter here, IsSystem included.
		''' MERGE_CUSTOM_DATA_LOOKUP sends no IsSystem for its table.
		''' </summary>
		Public Class MERGE_QUICK_SEARCH
			Public Const ROUTINE_NAME As String = "[admin].[mergeQuickSearch]"

			Public Class PARAMETERS
				Public Const QUICK_SEARCH_ID As String = "@QuickSearchId"
				Public Const OBJECT_TYPE_ID As String = "@ObjectTypeId"
				Public Const TRANSACTION_TYPE_ID As String = "@TransactionTypeId"
				Public Const TITLE As String = "@Title"
				Public Const STANDARD_SEARCH_TERM As String = "@StandardSearchTerm"
				Public Const STANDARD_SEARCH_QUERY As String = "@StandardSearchQuery"
				Public Const TOOL_TIP As String = "@ToolTip"
				Public Const IS_ACTIVE As String = "@IsActive"
				Public Const IS_SYSTEM As String = "@IsSystem"
				Public Const TERM_SEARCH_ONLY As String = "@TermSearchOnly"
			End Class
		End Class

#End Region

#Region " Merge Role "

		''' <summary>
		''' CreatedBy, CreatedOn, IsSystemRole and RecordStamp of the Role table have no parameter.
		''' Only the LastModified pair and ApplicationKey travel with the edit.
		''' </summary>
		Public Class MERGE_ROLE
			Public Const ROUTINE_NAME As String = "[admin].[mergeRole]"

			Public Class PARAMETERS
				Public Const ROLE_ID As String = "@RoleId"
				Public Const TITLE As String = "@Title"
				Public Const DESCRIPTION As String = "@Description"
				Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
				Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
				Public Const APPLICATION_KEY As String = "@ApplicationKey"
			End Class
		End Class

#End Region

#Region " Merge Role Action Right "

		''' <summary>
		''' The four Can flags match the columns of the same names in ActionRight and
		''' RoleActionRight.
		''' </summary>
		Public Class MERGE_ROLE_ACTION_RIGHT
			Public Const ROUTINE_NAME As String = "[admin].[mergeRoleActionRight]"

			Public Class PARAMETERS
				''' <summary>
				''' Carries the row's own id as well as the RoleId and ActionRightId pair. Each of
				''' the seven RoleActionRight columns is covered.
				''' </summary>
				Public Const ROLE_ACTION_RIGHT_ID As String = "@RoleActionRightId"
				Public Const ROLE_ID As String = "@RoleId"
				Public Const ACTION_RIGHT_ID As String = "@ActionRightId"
				Public Const CAN_ADD As String = "@CanAdd"
				Public Const CAN_EDIT As String = "@CanEdit"
				Public Const CAN_DELETE As String = "@CanDelete"
				Public Const CAN_ACCESS As String = "@CanAccess"
			End Class
		End Class

#End Region

#Region " Merge User "

		''' <summary>
		''' The merge covers only editable user data plus the LastModified pair and ApplicationKey.
		''' The IsSystemUser, PasswordLastChanged, CreatedBy, CreatedOn and RecordStamp columns of
		''' the User table have no parameter here.
		''' </summary>
		Public Class MERGE_USER
			Public Const ROUTINE_NAME As String = "[admin].[mergeUser]"

			Public Class PARAMETERS
				Public Const USER_NAME As String = "@UserName"
				Public Const PASSWORD As String = "@Password"
				Public Const IS_ACTIVE As String = "@IsActive"
				Public Const CAN_CHANGE_PASSWORD As String = "@CanChangePassword"
				Public Const CHANGE_PASSWORD As String = "@ChangePassword"
				Public Const CHANGE_PASSWORD_AT_INTERVALS As String = "@ChangePasswordAtIntervals"
				''' <summary>
				''' ChangePasswordDays is sent beside the ChangePasswordAtIntervals flag, much as
				''' AutoRefreshInMinutes goes with AutoRefresh in the dashboard merge.
				''' </summary>
				Public Const CHANGE_PASSWORD_DAYS As String = "@ChangePasswordDays"
				Public Const EMAIL As String = "@Email"
				''' <summary>
				''' The user id sits in the middle of the list rather than first. Binding by name
				''' makes its position irrelevant.
				''' </summary>
				Public Const USER_ID As String = "@UserId"
				Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
				Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
				Public Const APPLICATION_KEY As String = "@ApplicationKey"
			End Class
		End Class

#End Region

#Region " Merge User Role "

		Public Class MERGE_USER_ROLE
			Public Const ROUTINE_NAME As String = "[admin].[mergeUserRole]"

			Public Class PARAMETERS
				Public Const USER_ROLE_ID As String = "@UserRoleId"
				Public Const USER_ID As String = "@UserId"
				Public Const ROLE_ID As String = "@RoleId"
				''' <summary>
				''' UserRoles lists no Active column. This is the one parameter of the user-role
				''' merge without a column of the same name under TABLES.USER_ROLES.
				''' </summary>
				Public Const ACTIVE As String = "@Active"
			End Class
		End Class

#End Region

#Region " Merge User State "

		''' <summary>
		''' StateId and the three description levels are sent with the data. TouchMode is part of
		''' the same row, as in the UserState table.
		''' </summary>
		Public Class MERGE_USER_STATE
			Public Const ROUTINE_NAME As String = "[admin].[mergeUserState]"

			Public Class PARAMETERS
				''' <summary>
				''' StateId is the first UserState column, and the form read and form delete do not
				''' take it. Those two address rows by user and TouchMode, plus Key for the delete.
				''' </summary>
				Public Const STATE_ID As String = "@StateId"
				Public Const USER_ID As String = "@UserId"
				Public Const DATA As String = "@Data"
				Public Const DESCRIPTION As String = "@Description"
				Public Const GROUP_DESCRIPTION As String = "@GroupDescription"
				Public Const SUB_GROUP_DESCRIPTION As String = "@SubGroupDescription"
				Public Const TOUCH_MODE As String = "@TouchMode"
			End Class
		End Class

#End Region

	End Class

	''' <summary>
	''' SQL Server requires the schema-qualified form when a scalar function is called, so the
	''' "[admin]." prefix must stay on these names.
	''' </summary>
	Public Class FUNCTIONS

#Region " Extended Property Template Items "

		''' <summary>
		''' Takes a template id. ExtendedPropertyTemplateItem stores the same
		''' ExtendedPropertyTemplateId as a column, linking each item to its template.
		''' </summary>
		Public Class EXTENDED_PROPERTY_TEMPLATE_ITEMS
			Public Const ROUTINE_NAME As String = "[admin].[ExtendedPropertyTemplateItems]"

			Public Class PARAMETERS
				Public Const EXTENDED_PROPERTY_TEMPLATE_ID As String = "@ExtendedPropertyTemplateId"

			End Class

		End Class

#End Region

#Region " Get Latest Column Values "

		''' <summary>
		''' Schema and table arrive as two values, as in the change log routines. FieldName, a
		''' column name carried as one value, is also a ChangeLog column.
		''' </summary>
		Public Class GET_LATEST_COLUMN_VALUES
			Public Const ROUTINE_NAME As String = "[admin].[getLatestColumnValues]"

			Public Class PARAMETERS
				Public Const SCHEMA_NAME As String = "@SchemaName"
				Public Const TABLE_NAME As String = "@TableName"
				Public Const FIELD_NAME As String = "@FieldName"
			End Class

		End Class

#End Region

#Region " Get Root Values "

		Public Class GET_ROOT_VALUES
			Public Const ROUTINE_NAME As String = "[admin].[getRootValues]"

			Public Class PARAMETERS
				Public Const TABLE_NAME As String = "@TableName"
				Public Const PK_VALUES As String = "@PKValues"

			End Class

		End Class

#End Region

#Region " Custom Scheduler Needs Refresh "

		''' <summary>
		''' Takes the same scheduler id and StartDate/EndDate window as
		''' GET_CUSTOM_APPOINTMENT_SCHEDULER, plus LastReadDate.
		''' </summary>
		Public Class CUSTOM_SCHEDULER_NEEDS_REFRESH
			Public Const ROUTINE_NAME As String = "[admin].[CustomSchedulerNeedsRefresh]"

			Public Class PARAMETERS
				Public Const CUSTOM_SCHEDULER_ID As String = "@CustomSchedulerId"
				Public Const LAST_READ_DATE As String = "@LastReadDate"
				Public Const START_DATE As String = "@StartDate"
				Public Const END_DATE As String = "@EndDate"
			End Class

		End Class

#End Region

	End Class

	''' <summary>
	''' FIELDS hold bare column names, without brackets or "@". They suit reading result columns by
	''' name. Reserved words among them, such as Order, need brackets when written into SQL text.
	''' </summary>
	Public Class TABLES

#Region " BREAKPOINT_EVENT  "

		Public Class BREAKPOINT_EVENT
			Public Const TABLE_NAME As String = "[admin].[BreakpointEvent]"

			''' <summary>
			''' Lookups by name, such as a data reader's ordinal lookup or a DataRow indexer, fail
			''' when the result lacks that name. A routine's output columns must keep these
			''' spellings for readers that use these constants.
			''' </summary>
			Public Class FIELDS
				Public Const BREAKPOINT_EVENT_ID As String = "BreakpointEventId"
				Public Const MODULE_NAME As String = "ModuleName"
				Public Const CATEGORY_NAME As String = "CategoryName"
				Public Const EVENT_NAME As String = "EventName"
				Public Const CODE As String = "Code"
				Public Const IS_ACTIVE As String = "IsActive"
				Public Const CREATED_BY As String = "CreatedBy"
				Public Const CREATED_ON As String = "CreatedOn"
				Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
				Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
				''' <summary>
				''' RecordStamp is listed for BreakpointEvent, BreakpointReference, ApplicationLog,
				''' Role and User. No routine in STORED_PROCS takes it as a parameter.
				''' </summary>
				Public Const RECORD_STAMP As String = "RecordStamp"
			End Class
		End Class

#End Region

#Region " BREAKPOINT_REFERENCE "

		Public Class BREAKPOINT_REFERENCE
			Public Const TABLE_NAME As String = "[admin].[BreakpointReference]"

			Public Class FIELDS
				Public Const BREAKPOINT_REFERENCE_ID As String = "BreakpointReferenceId"
				Public Const ASSEMBLY_FILE_NAME As String = "AssemblyFileName"
				Public Const ASSEMBLY As String = "Assembly"
				Public Const CREATED_BY As String = "CreatedBy"
				Public Const CREATED_ON As String = "CreatedOn"
				Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
				Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
				Public Const RECORD_STAMP As String = "RecordStamp"
			End Class
		End Class

#End Region

#Region " CUSTOM_GRID "

		''' <summary>
		''' A worked example: "SELECT " &amp; FIELDS.TITLE &amp; " FROM " &amp; TABLE_NAME gives
		''' SELECT Title FROM [admin].[CustomGrid]. The bare column joins a bracketed two-part table
		''' name without further quoting.
		''' </summary>
		Public Class CUSTOM_GRID
			Public Const TABLE_NAME As String = "[admin].[CustomGrid]"

			Public Class FIELDS
				Public Const CUSTOM_GRID_ID As String = "CustomGridId"
				Public Const CUSTOM_GRID_TYPE As String = "CustomGridType"
				Public Const TITLE As String = "Title"
				Public Const CAPTION As String = "Caption"
				Public Const TOOLTIP As String = "Tooltip"
				Public Const ICON As String = "Icon"
				Public Const IS_ACTIVE As String = "IsActive"
				Public Const ALLOW_EXPORT As String = "AllowExport"
				Public Const SORT_ORDER As String = "SortOrder"
				Public Const OBJECT_TYPE_ID As String = "ObjectTypeId"
				Public Const F6_REPLACEMENT As String = "F6Replacement"
				Public Const OBJECT_TYPE_FIELD_NAME As String = "ObjectTypeFieldName"
				Public Const OBJECT_ID_FIELD_NAME As String = "ObjectIdFieldName"
				Public Const TRANSACTION_TYPE_FIELD_NAME As String = "TransactionTypeFieldName"
				Public Const TRANSACTION_ID_FIELD_NAME As String = "TransactionIdFieldName"
				Public Const QUERY_XML As String = "QueryXML"
				Public Const DEFAULT_LAYOUT As String = "DefaultLayout"

			End Class
		End Class

#End Region

#Region " CUSTOM_SCHEDULER "

		''' <summary>
		''' Twelve columns, and each is matched by a MERGE_CUSTOM_SCHEDULER parameter of the same
		''' name in the same order.
		''' </summary>
		Public Class CUSTOM_SCHEDULER
			Public Const TABLE_NAME As String = "[admin].[CustomScheduler]"

			Public Class FIELDS
				Public Const CUSTOM_SCHEDULER_ID As String = "CustomSchedulerId"
				Public Const APPOINTMENT_TYPE As String = "AppointmentType"
				Public Const RESOURCE_TYPE As String = "ResourceType"
				Public Const DESCRIPTION As String = "Description"
				Public Const CAPTION As String = "Caption"
				Public Const TOOLTIP As String = "Tooltip"
				Public Const IS_ACTIVE As String = "IsActive"
				Public Const SORT_ORDER As String = "SortOrder"
				Public Const ICON As String = "Icon"
				Public Const STAFF_TYPE As String = "StaffType"
				Public Const JOB_TYPE As String = "JobType"
				Public Const SERVICE_REQUEST_TYPE As String = "ServiceRequestType"
			End Class
		End Class

#End Region

#Region " CUSTOM_SCHEDULER_APPOINTMENT_TYPE_RECORD "

		Public Class CUSTOM_SCHEDULER_APPOINTMENT_TYPE_RECORD
			Public Const TABLE_NAME As String = "[admin].[CustomSchedulerAppointmentTypeRecord]"

			Public Class FIELDS
				Public Const CUSTOM_SCHEDULER_ID As String = "CustomSchedulerId"
				Public Const APPOINTMENT_TYPE As String = "AppointmentType"
				Public Const APPOINTMENT_TYPE_RECORD_ID As String = "AppointmentTypeRecordId"
			End Class
		End Class

#End Region

#Region " CUSTOM_SCHEDULER_RESOURCE_TYPE_RECORD "

		''' <summary>
		''' Same three-column layout as the appointment record table, with ResourceType and
		''' ResourceTypeRecordId in place of the appointment pair.
		''' </summary>
		Public Class CUSTOM_SCHEDULER_RESOURCE_TYPE_RECORD
			Public Const TABLE_NAME As String = "[admin].[CustomSchedulerResourceTypeRecord]"

			Public Class FIELDS
				Public Const CUSTOM_SCHEDULER_ID As String = "CustomSchedulerId"
				Public Const RESOURCE_TYPE As String = "ResourceType"
				Public Const RESOURCE_TYPE_RECORD_ID As String = "ResourceTypeRecordId"

			End Class

		End Class

#End Region

#Region " CUSTOM_PIVOT "

		''' <summary>
		''' The sixteen columns appear in the same order as the MERGE_CUSTOM_PIVOT parameters.
		''' </summary>
		Public Class CUSTOM_PIVOT
			Public Const TABLE_NAME As String = "[admin].[CustomPivot]"

			Public Class FIELDS
				Public Const CUSTOM_PIVOT_ID As String = "CustomPivotId"
				Public Const RIBBON_PAGE_ID As String = "RibbonPageId"
				Public Const TITLE As String = "Title"
				Public Const CAPTION As String = "Caption"
				Public Const TOOLTIP As String = "Tooltip"
				Public Const ICON As String = "Icon"
				Public Const IS_ACTIVE As String = "IsActive"
				Public Const ALLOW_EXPORT As String = "AllowExport"
				Public Const SORT_ORDER As String = "SortOrder"
				Public Const OBJECT_TYPE_FIELD_NAME As String = "ObjectTypeFieldName"
				Public Const OBJECT_ID_FIELD_NAME As String = "ObjectIdFieldName"
				Public Const TRANSACTION_TYPE_FIELD_NAME As String = "TransactionTypeFieldName"
				Public Const TRANSACTION_ID_FIELD_NAME As String = "TransactionIdFieldName"
				Public Const QUERY_XML As String = "QueryXML"
				Public Const DEFAULT_PIVOT_LAYOUT As String = "DefaultPivotLayout"
				Public Const DEFAULT_GRID_LAYOUT As String = "DefaultGridLayout"
			End Class
		End Class

#End Region

#Region " CUSTOM_DASHBOARD "

		''' <summary>
		''' Has no QueryXML or field-name columns, unlike the grid, pivot and enquiry tables. Its
		''' only layout column is DashboardLayout.
		''' </summary>
		Public Class CUSTOM_DASHBOARD
			Public Const TABLE_NAME As String = "[admin].[CustomDashboard]"

			Public Class FIELDS
				Public Const CUSTOM_DASHBOARD_ID As String = "CustomDashboardId"
				Public Const RIBBON_PAGE_ID As String = "RibbonPageId"
				Public Const TITLE As String = "Title"
				Public Const CAPTION As String = "Caption"
				Public Const TOOLTIP As String = "Tooltip"
				Public Const ICON As String = "Icon"
				Public Const IS_ACTIVE As String = "IsActive"
				Public Const SORT_ORDER As String = "SortOrder"
				Public Const DASHBOARD_LAYOUT As String = "DashboardLayout"
				Public Const AUTO_REFRESH As String = "AutoRefresh"
				Public Const AUTO_REFRESH_IN_MINUTES As String = "AutoRefreshInMinutes"
			End Class
		End Class

#End Region

#Region " CUSTOM_ENQUIRY "

		''' <summary>
		''' Each of the sixteen columns has a parameter of the same name in MERGE_CUSTOM_ENQUIRY.
		''' </summary>
		Public Class CUSTOM_ENQURIY
			Public Const TABLE_NAME As String = "[admin].[CustomEnquiry]"

			Public Class FIELDS
				Public Const CUSTOM_ENQUIRY_ID As String = "CustomEnquiryId"
				Public Const OBJECT_TYPE_ID As String = "ObjectTypeId"
				Public Const ENQUIRY_PANEL_TYPE_ID As String = "EnquiryPanelTypeId"
				Public Const TITLE As String = "Title"
				Public Const CAPTION As String = "Caption"
				Public Const TOOLTIP As String = "Tooltip"
				Public Const ICON As String = "Icon"
				Public Const IS_ACTIVE As String = "IsActive"
				Public Const SORT_ORDER As String = "SortOrder"
				Public Const OBJECT_TYPE_FIELD_NAME As String = "ObjectTypeFieldName"
				Public Const OBJECT_ID_FIELD_NAME As String = "ObjectIdFieldName"
				Public Const TRANSACTION_TYPE_FIELD_NAME As String = "TransactionTypeFieldName"
				Public Const TRANSACTION_ID_FIELD_NAME As String = "TransactionIdFieldName"
				Public Const QUERY_XML As String = "QueryXML"
				Public Const PRIMARY_DEFAULT_LAYOUT As String = "PrimaryDefaultLayout"
				Public Const SECONDARY_DEFAULT_LAYOUT As String = "SecondaryDefaultLayout"
			End Class
		End Class

#End Region

#Region " CUSTOM_DATA_LOOKUP "

		Public Class CUSTOM_DATA_LOOKUP
			Public Const TABLE_NAME As String = "[admin].[CustomDataLookup]"

			Public Class FIELDS
				Public Const CUSTOM_DATA_LOOKUP_ID As String = "CustomDataLookupId"
				Public Const OBJECT_TYPE_ID As String = "ObjectTypeId"
				Public Const DESCRIPTION As String = "Description"
				Public Const IS_ACTIVE As String = "IsActive"
				Public Const IS_SYSTEM As String = "IsSystem"
				Public Const QUERY_XML As String = "QueryXML"
				Public Const DEFAULT_LAYOUT As String = "DefaultLayout"
			End Class
		End Class

#End Region

#Region " ACTION_RIGHT "

		''' <summary>
		''' STORED_PROCS has no merge for this table. The four Can columns reappear in
		''' RoleActionRight, whose columns MERGE_ROLE_ACTION_RIGHT covers, and the reads
		''' GET_ACTION_RIGHTS and GET_USER_ACTION_RIGHTS take role and user ids.
		''' </summary>
		Public Class ACTION_RIGHT
			Public Const TABLE_NAME As String = "[admin].[ActionRight]"

			Public Class FIELDS
				Public Const ACTION_RIGHT_ID As String = "ActionRightId"
				Public Const ASSEMBLY_NAME As String = "AssemblyName"
				''' <summary>
				''' Fully qualified, this is ADM.TABLES.ACTION_RIGHT.FIELDS.ACTION_RIGHT. The
				''' repeated word is a field inside the class of the same name and holds the bare
				''' column text.
				''' </summary>
				Public Const ACTION_RIGHT As String = "ActionRight"
				Public Const BUSINESS_OBJECT_NAME As String = "BusinessObjectName"
				Public Const BUSINESS_OBJECT_FULL_NAME As String = "BusinessObjectFullName"
				Public Const BUSINESS_OBJECT_GROUP As String = "BusinessObjectGroup"
				Public Const BUSINESS_OBJECT_SUBGROUP As String = "BusinessObjectSubgroup"
				''' <summary>
				''' Module is a Visual Basic keyword, so the constant name needs brackets. The
				''' column text itself is plain.
				''' </summary>
				Public Const [MODULE] As String = "Module"
				Public Const DESCRIPTION As String = "Description"
				Public Const CAN_ADD As String = "CanAdd"
				Public Const CAN_EDIT As String = "CanEdit"
				Public Const CAN_DELETE As String = "CanDelete"
				Public Const CAN_ACCESS As String = "CanAccess"
			End Class
		End Class

#End Region

#Region " ANALYTIC_STATE "

		Public Class ANALYTIC_STATE
			Public Const TABLE_NAME As String = "[admin].[AnalyticState]"

			Public Class FIELDS
				Public Const ANALYTIC_STATE_ID As String = "AnalyticStateId"
				Public Const BUSINESS_OBJECT_NAME As String = "BusinessObjectName"
				Public Const USER_ID As String = "UserId"
				Public Const CUSTOM_PIVOT_ID As String = "CustomPivotId"
				Public Const DESCRIPTION As String = "Description"
				Public Const IS_CHART_VISIBLE As String = "IsChartVisible"
				Public Const PIVOT_LAYOUT As String = "PivotLayout"
				Public Const CHART_LAYOUT As String = "ChartLayout"
			End Class
		End Class

#End Region

#Region " APPLICATION_LOG "

		Public Class APPLICATION_LOG
			Public Const TABLE_NAME As String = "[admin].[ApplicationLog]"

			Public Class FIELDS
				Public Const APPLICATION_LOG_ID As String = "ApplicationLogId"
				Public Const OBJECT_ID As String = "ObjectId"
				Public Const OBJECT_TYPE As String = "ObjectType"
				Public Const OBJECT_TYPE_FULL_NAME As String = "ObjectTypeFullName"
				Public Const OBJECT_CODE As String = "ObjectCode"
				Public Const OBJECT_DESCRIPTION As String = "ObjectDescription"
				Public Const ACTION_ID As String = "ActionId"
				Public Const APPLICATION_VERSION As String = "ApplicationVersion"
				Public Const USER_NAME As String = "UserName"
				Public Const MACHINE_NAME As String = "MachineName"
				Public Const WINDOWS_USER As String = "WindowsUser"
				Public Const ACTION_TIME As String = "ActionTime"
				Public Const RECORD_STAMP As String = "RecordStamp"
			End Class
		End Class

#End Region

#Region " CHANGE_LOG "

		''' <summary>
		''' Columns come in groups. SchemaName, TableName, PKField and PKValue locate the logged
		''' row. An FK group and an RK group each hold a schema, table, field and value, and
		''' RootParent holds an id, schema and table name. Then come old and new value, code and
		''' description, a Remote code and description pair, user and machine names, and UpdateType
		''' with UpdateTime.
		''' </summary>
		Public Class CHANGE_LOG
			Public Const TABLE_NAME As String = "[admin].[ChangeLog]"

			Public Class FIELDS
				Public Const CHANGE_LOG_ID As String = "ChangeLogId"
				Public Const TRIGGER_TYPE As String = "TriggerType"
				Public Const ROOT_PARENT_ID As String = "RootParentId"
				Public Const ROOT_PARENT_SCHEMA As String = "RootParentSchema"
				Public Const ROOT_PARENT_TABLE_NAME As String = "RootParentTableName"
				Public Const SCHEMA_NAME As String = "SchemaName"
				''' <summary>
				''' Inside FIELDS, TABLE_NAME is the column that records which table a change
				''' belongs to. It is not the name of the ChangeLog table itself, which is the outer
				''' TABLE_NAME.
				''' </summary>
				Public Const TABLE_NAME As String = "TableName"
				Public Const PK_FIELD As String = "PKField"
				Public Const PK_VALUE As String = "PKValue"
				Public Const FK_SCHEMA As String = "FKSchema"
				Public Const FK_TABLE As String = "FKTable"
				Public Const FK_FIELD As String = "FKField"
				Public Const FK_VALUE As String = "FKValue"
				Public Const FIELD_NAME As String = "FieldName"
				Public Const OLD_VALUE As String = "OldValue"
				Public Const NEW_VALUE As String = "NewValue"
				Public Const USER_NAME As String = "UserName"
				Public Const SQL_USER As String = "SQLUser"
				Public Const MACHINE_NAME As String = "MachineName"
				Public Const OLD_CODE As String = "OldCode"
				Public Const OLD_DESCRIPTION As String = "OldDescription"
				Public Const NEW_CODE As String = "NewCode"
				Public Const NEW_DESCRIPTION As String = "NewDescription"
				Public Const REMOTE_CODE As String = "RemoteCode"
				Public Const REMOTE_DESCRIPTION As String = "RemoteDescription"
				Public Const UPDATE_TYPE As String = "UpdateType"
				Public Const UPDATE_TIME As String = "UpdateTime"
				Public Const RK_SCHEMA As String = "RKSchema"
				Public Const RK_TABLE As String = "RKTable"
				Public Const RK_FIELD As String = "RKField"
				Public Const RK_VALUE As String = "RKValue"

			End Class

		End Class

#End Region

#Region " CUSTOM_ANALYTIC "

		''' <summary>
		''' None of the routines here takes its columns as parameters. A worked example with the
		''' bracketing from the Order comment: "SELECT [" &amp; FIELDS.ORDER &amp; "] FROM " &amp;
		''' TABLE_NAME gives SELECT [Order] FROM [admin].[CustomAnalytic].
		''' </summary>
		Public Class CUSTOM_ANALYTIC

			Public Const TABLE_NAME As String = "[admin].[CustomAnalytic]"

			Public Class FIELDS
				Public Const CUSTOM_ANALYTIC_ID As String = "CustomAnalyticId"
				Public Const KEY_CODE As String = "KeyCode"
				Public Const OBJECT_TYPE As String = "ObjectType"
				Public Const CAPTION As String = "Caption"
				Public Const TITLE As String = "Title"
				Public Const TOOLTIP As String = "Tooltip"
				Public Const ICON As String = "Icon"
				''' <summary>
				''' The brackets only let the VB identifier reuse a keyword. The column text "Order"
				''' is a reserved word in T-SQL, so SQL written against this column must bracket it.
				''' </summary>
				Public Const [ORDER] As String = "Order"
				Public Const COMMAND As String = "Command"
				Public Const PK_FIELD As String = "PKField"
			End Class

		End Class

#End Region

#Region " EMAIL_TEMPLATE "

		''' <summary>
		''' Unlike Role, User and the two breakpoint tables, EmailTemplate lists no RecordStamp
		''' column, only the Created and LastModified pairs.
		''' </summary>
		Public Class EMAIL_TEMPLATE
			Public Const TABLE_NAME As String = "[admin].[EmailTemplate]"

			Public Class FIELDS
				Public Const EMAIL_TEMPLATE_ID As String = "EmailTemplateId"
				Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
				Public Const CREDITOR_LEDGER As String = "CreditorLedger"
				Public Const DEBTOR_LEDGER As String = "DebtorLedger"
				Public Const SUBJECT As String = "Subject"
				Public Const BODY As String = "Body"
				Public Const CREATED_BY As String = "CreatedBy"
				Public Const CREATED_ON As String = "CreatedOn"
				Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
				Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"

			End Class

		End Class

#End Region

#Region " EXTENDED_PROPERTY_GROUP_VALUE "

		''' <summary>
		''' Like ExtendedPropertyValue, this table has no id column. Rows are told apart by group
		''' item id plus Value, which is why the delete and merge routines for group values take
		''' Value and OldValue.
		''' </summary>
		Public Class EXTENDED_PROPERTY_GROUP_VALUE
			Public Const TABLE_NAME As String = "[admin].[ExtendedPropertyGroupValue]"

			Public Class FIELDS
				Public Const EXTENDED_PROPERTY_TEMPLATE_GROUP_ITEM_ID As String = "ExtendedPropertyTemplateGroupItemId"
				Public Const VALUE As String = "Value"
				Public Const IS_DEFAULT As String = "IsDefault"

			End Class

		End Class

#End Region

#Region " EXTENDED_PROPERTY_TEMPLATE "

		''' <summary>
		''' Links to a group through ExtendedPropertyTemplateGroupId. Its items live in
		''' ExtendedPropertyTemplateItem, which points back through the template id column.
		''' </summary>
		Public Class EXTENDED_PROPERTY_TEMPLATE
			Public Const TABLE_NAME As String = "[admin].[ExtendedPropertyTemplate]"

			Public Class FIELDS
				Public Const EXTENDED_PROPERTY_TEMPLATE_ID As String = "ExtendedPropertyTemplateId"
				Public Const DESCRIPTION As String = "Description"
				Public Const OBJECT_TYPE As String = "ObjectType"
				''' <summary>
				''' This TABLE_NAME is a column of ExtendedPropertyTemplate. The nested class scope
				''' keeps it apart from the class-level TABLE_NAME that names the table.
				''' </summary>
				Public Const TABLE_NAME As String = "TableName"
				Public Const BASE_TABLE_NAME As String = "BaseTableName"
				Public Const PK_COLUMN_NAME As String = "PKColumnName"
				Public Const EXTENDED_PROPERTY_TEMPLATE_GROUP_ID As String = "ExtendedPropertyTemplateGroupId"
			End Class

		End Class

#End Region

#Region " EXTENDED_PROPERTY_TEMPLATE_GROUP "

		''' <summary>
		''' Holds only an id and Description. The typed entries of a group are rows of
		''' ExtendedPropertyTemplateGroupItem, which carry this id.
		''' </summary>
		Public Class EXTENDED_PROPERTY_TEMPLATE_GROUP
			Public Const TABLE_NAME As String = "[admin].[ExtendedPropertyTemplateGroup]"

			Public Class FIELDS
				Public Const EXTENDED_PROPERTY_TEMPLATE_GROUP_ID As String = "ExtendedPropertyTemplateGroupId"
				Public Const DESCRIPTION As String = "Description"

			End Class

		End Class

#End Region

#Region " EXTENDED_PROPERTY_TEMPLATE_GROUP_ITEM "

		''' <summary>
		''' Same nine columns as EXTENDED_PROPERTY_TEMPLATE_ITEM, with the group id in place of the
		''' template id. MERGE_EXTENDED_PROPERTY_TEMPLATE_GROUP_ITEM has a parameter for each of
		''' them.
		''' </summary>
		Public Class EXTENDED_PROPERTY_TEMPLATE_GROUP_ITEM
			Public Const TABLE_NAME As String = "[admin].[ExtendedPropertyTemplateGroupItem]"

			Public Class FIELDS
				Public Const EXTENDED_PROPERTY_TEMPLATE_GROUP_ITEM_ID As String = "ExtendedPropertyTemplateGroupItemId"
				Public Const EXTENDED_PROPERTY_TEMPLATE_GROUP_ID As String = "ExtendedPropertyTemplateGroupId"
				Public Const NAME As String = "Name"
				Public Const TYPE As String = "Type"
				Public Const DEFAULT_VALUE As String = "DefaultValue"
				Public Const TAB_DESCRIPTION As String = "TabDescription"
				Public Const FIELD_LENGTH As String = "FieldLength"
				Public Const SORT_ORDER As String = "SortOrder"
				Public Const IS_ACTIVE As String = "IsActive"
			End Class

		End Class

#End Region

#Region " EXTENDED_PROPERTY_TEMPLATE_ITEM "

		''' <summary>
		''' The value rows for an item live in ExtendedPropertyValue, linked through
		''' ExtendedPropertyTemplateItemId, the first column here.
		''' </summary>
		Public Class EXTENDED_PROPERTY_TEMPLATE_ITEM
			Public Const TABLE_NAME As String = "[admin].[ExtendedPropertyTemplateItem]"

			Public Class FIELDS
				Public Const EXTENDED_PROPERTY_TEMPLATE_ITEM_ID As String = "ExtendedPropertyTemplateItemId"
				Public Const EXTENDED_PROPERTY_TEMPLATE_ID As String = "ExtendedPropertyTemplateId"
				Public Const NAME As String = "Name"
				Public Const TYPE As String = "Type"
				Public Const DEFAULT_VALUE As String = "DefaultValue"
				Public Const TAB_DESCRIPTION As String = "TabDescription"
				Public Const FIELD_LENGTH As String = "FieldLength"
				Public Const SORT_ORDER As String = "SortOrder"
				Public Const IS_ACTIVE As String = "IsActive"
			End Class

		End Class

#End Region

#Region " EXTENDED_PROPERTY_VALUE "

		''' <summary>
		''' ExtendedPropertyValue has no id column of its own. A row can only be addressed by its
		''' template item id together with its Value. That is why DELETE_EXTENDED_PROPERTY_VALUE
		''' takes both, and why MERGE_EXTENDED_PROPERTY_VALUE sends OldValue beside the new Value.
		''' </summary>
		Public Class EXTENDED_PROPERTY_VALUE
			Public Const TABLE_NAME As String = "[admin].[ExtendedPropertyValue]"

			Public Class FIELDS
				Public Const EXTENDED_PROPERTY_TEMPLATE_ITEM_ID As String = "ExtendedPropertyTemplateItemId"
				Public Const VALUE As String = "Value"
				Public Const IS_DEFAULT As String = "IsDefault"
			End Class

		End Class

#End Region

#Region " EXTERNAL_APPLICATION "

		Public Class EXTERNAL_APPLICATION
			Public Const TABLE_NAME As String = "[admin].[ExternalApplication]"

			Public Class FIELDS
				Public Const EXTERNAL_APPLICATION_ID As String = "ExternalApplicationId"
				Public Const TYPE As String = "Type"
				Public Const PATH As String = "Path"
				Public Const GROUP_NAME As String = "GroupName"
				Public Const TITLE As String = "Title"
				Public Const TOOLTIP As String = "Tooltip"
				''' <summary>
				''' A field may be called PARAMETERS here because FIELDS, not a PARAMETERS class,
				''' encloses it. It has no tie to the PARAMETERS classes under STORED_PROCS.
				''' </summary>
				Public Const PARAMETERS As String = "Parameters"
				Public Const ICON As String = "Icon"
				Public Const SORT_ORDER As String = "SortOrder"
				Public Const INCLUDE_SYSTEM_PARAMETERS As String = "IncludeSystemParameters"
				Public Const IS_ACTIVE As String = "IsActive"
			End Class

		End Class

#End Region

#Region " EXTERNAL_DATA_VIEWER "

		''' <summary>
		''' Shares KeyCode, Caption, Title, Tooltip, Icon, Order and Command with CustomAnalytic. It
		''' has ViewerType and HeaderLine where CustomAnalytic has ObjectType and PKField.
		''' </summary>
		Public Class EXTERNAL_DATA_VIEWER
			Public Const TABLE_NAME As String = "[admin].[ExternalDataViewer]"

			Public Class FIELDS
				Public Const EXTERNAL_DATA_VIEWER_ID As String = "ExternalDataViewerId"
				Public Const KEY_CODE As String = "KeyCode"
				Public Const VIEWER_TYPE As String = "ViewerType"
				Public Const CAPTION As String = "Caption"
				Public Const TITLE As String = "Title"
				Public Const TOOLTIP As String = "Tooltip"
				Public Const ICON As String = "Icon"
				''' <summary>
				''' As in CUSTOM_ANALYTIC, "Order" is a reserved word in T-SQL and needs brackets in
				''' any SQL text that names it.
				''' </summary>
				Public Const [ORDER] As String = "Order"
				Public Const COMMAND As String = "Command"
				Public Const HEADER_LINE As String = "HeaderLine"
			End Class

		End Class

#End Region

#Region " QUICK_SEARCH "

		Public Class QUICK_SEARCH
			Public Const TABLE_NAME As String = "[admin].[QuickSearch]"

			Public Class FIELDS
				Public Const QUICK_SEARCH_ID As String = "QuickSearchId"
				Public Const TITLE As String = "Title"
				Public Const TOOL_TIP As String = "ToolTip"
				Public Const OBJECT_TYPE_ID As String = "ObjectTypeId"
				Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
				Public Const STANDARD_SEARCH_TERM As String = "StandardSearchTerm"
				Public Const STANDARD_SEARCH_QUERY As String = "StandardSearchQuery"
				Public Const TERM_SEARCH_ONLY As String = "TermSearchOnly"
				Public Const IS_ACTIVE As String = "IsActive"
				Public Const IS_SYSTEM As String = "IsSystem"
			End Class

		End Class

#End Region

#Region " ROLE "

		Public Class ROLE
			Public Const TABLE_NAME As String = "[admin].[Role]"

			Public Class FIELDS
				Public Const ROLE_ID As String = "RoleId"
				Public Const TITLE As String = "Title"
				Public Const DESCRIPTION As String = "Description"
				Public Const IS_SYSTEM_ROLE As String = "IsSystemRole"
				Public Const CREATED_BY As String = "CreatedBy"
				Public Const CREATED_ON As String = "CreatedOn"
				Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
				Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
				Public Const RECORD_STAMP As String = "RecordStamp"
			End Class
		End Class

#End Region

#Region " ROLE_ACTION_RIGHT "

		''' <summary>
		''' One row joins one RoleId with one ActionRightId and carries its own copy of the four Can
		''' columns that ActionRight also lists.
		''' </summary>
		Public Class ROLE_ACTION_RIGHT
			Public Const TABLE_NAME As String = "[admin].[RoleActionRight]"

			Public Class FIELDS
				Public Const ROLE_ACTION_RIGHT_ID As String = "RoleActionRightId"
				Public Const ROLE_ID As String = "RoleId"
				Public Const ACTION_RIGHT_ID As String = "ActionRightId"
				Public Const CAN_ADD As String = "CanAdd"
				Public Const CAN_EDIT As String = "CanEdit"
				Public Const CAN_DELETE As String = "CanDelete"
				Public Const CAN_ACCESS As String = "CanAccess"
			End Class
		End Class

#End Region

#Region " USER "

		''' <summary>
		''' The table name stays bracketed because USER is a reserved word in T-SQL. Without the
		''' brackets, SQL text built from this constant would not parse.
		''' </summary>
		Public Class USER
			Public Const TABLE_NAME As String = "[admin].[User]"

			''' <summary>
			''' Sixteen columns. MERGE_USER covers eleven of them by name, and the remaining five
			''' are the ones its own comment names.
			''' </summary>
			Public Class FIELDS
				Public Const USER_ID As String = "UserId"
				Public Const USER_NAME As String = "UserName"
				Public Const PASSWORD As String = "Password"
				Public Const IS_ACTIVE As String = "IsActive"
				Public Const IS_SYSTEM_USER As String = "IsSystemUser"
				Public Const CAN_CHANGE_PASSWORD As String = "CanChangePassword"
				Public Const CHANGE_PASSWORD As String = "ChangePassword"
				Public Const CHANGE_PASSWORD_AT_INTERVALS As String = "ChangePasswordAtIntervals"
				Public Const CHANGE_PASSWORD_DAYS As String = "ChangePasswordDays"
				Public Const PASSWORD_LAST_CHANGED As String = "PasswordLastChanged"
				Public Const EMAIL As String = "Email"
				Public Const CREATED_BY As String = "CreatedBy"
				Public Const CREATED_ON As String = "CreatedOn"
				Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
				Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
				Public Const RECORD_STAMP As String = "RecordStamp"
			End Class
		End Class

#End Region

#Region " USER_ROLES "

		''' <summary>
		''' The table name is plural, UserRoles, while the merge and read routines use the singular
		''' UserRole in their names.
		''' </summary>
		Public Class USER_ROLES
			Public Const TABLE_NAME As String = "[admin].[UserRoles]"

			Public Class FIELDS
				Public Const USER_ROLE_ID As String = "UserRoleId"
				Public Const USER_ID As String = "UserId"
				Public Const ROLE_ID As String = "RoleId"
			End Class
		End Class

#End Region

#Region " USER_STATE "

		''' <summary>
		''' Each of the seven columns has a parameter of the same name in MERGE_USER_STATE, in the
		''' same order.
		''' </summary>
		Public Class USER_STATE
			Public Const TABLE_NAME As String = "[admin].[UserState]"

			Public Class FIELDS
				Public Const STATE_ID As String = "StateId"
				Public Const USER_ID As String = "UserId"
				Public Const DATA As String = "Data"
				Public Const DESCRIPTION As String = "Description"
				Public Const GROUP_DESCRIPTION As String = "GroupDescription"
				Public Const SUB_GROUP_DESCRIPTION As String = "SubGroupDescription"
				Public Const TOUCH_MODE As String = "TouchMode"
			End Class
		End Class

#End Region

	End Class

	''' <summary>
	''' View classes name their object with VIEW_NAME rather than TABLE_NAME. Otherwise they follow
	''' the same FIELDS layout as TABLES.
	''' </summary>
	Public Class VIEWS

#Region " EXTENDED_PROPERTY_TEMPLATE_EXPANDED "

		''' <summary>
		''' Shares ExtendedPropertyTemplateId, Description, ObjectType and TableName with the
		''' ExtendedPropertyTemplate table. It lacks BaseTableName, PKColumnName and the group id,
		''' and adds FieldCount and GroupTemplate.
		''' </summary>
		Public Class EXTENDED_PROPERTY_TEMPLATE_EXPANDED
			Public Const VIEW_NAME As String = "[admin].[ExtendedPropertyTemplateExpanded]"

			Public Class FIELDS
				Public Const EXTENDED_PROPERTY_TEMPLATE_ID As String = "ExtendedPropertyTemplateId"
				Public Const DESCRIPTION As String = "Description"
				Public Const OBJECT_TYPE As String = "ObjectType"
				''' <summary>
				''' A column of the view, separate from VIEW_NAME above.
				''' </summary>
				Public Const TABLE_NAME As String = "TableName"
				Public Const FIELD_COUNT As String = "FieldCount"
				Public Const GROUP_TEMPLATE As String = "GroupTemplate"
			End Class
		End Class

#End Region

	End Class

End Class
End Namespace
