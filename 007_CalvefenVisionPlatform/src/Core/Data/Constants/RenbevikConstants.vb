' Declares string constants that name tables, one view and stored procedures in the [renbevik]
' schema, along with each table's or view's column names and each procedure's parameter names.
' Data-access code can then use a nested path such as
' RENBEVIK.STORED_PROCS.MERGE_STORE_MAP.PARAMETERS.STORE_NUMBER. Object names are bracketed and
' schema-qualified, column names are bare, and parameter names start with '@' as T-SQL expects.
' Because the three kinds are spelled differently, a value taken from the wrong group will not
' match. RENBEVIK and each FIELDS and PARAMETERS class are Partial and accept members from other
' files. The TABLES, VIEWS, FUNCTIONS and STORED_PROCS classes are not Partial, so a second
' declaration elsewhere inside RENBEVIK would not compile.
Namespace Core.Data.Constants

    Partial Public Class RENBEVIK


#Region " TABLES "

        ''' <summary>
        ''' Each nested class pairs a bracketed TABLE_NAME with a FIELDS class of bare column names.
        ''' </summary>
        Public Class TABLES
            Public Class DEFAULTS
                Public Const TABLE_NAME As String = "[renbevik].[Defaults]"
                Partial Public Class FIELDS
                    ''' <summary>
                    ''' MERGE_DEFAULT's two parameters carry these same names with an '@' prefix
                    ''' added.
                    ''' </summary>
                    Public Const OPTION_KEY As String = "OptionKey"
                    Public Const OPTION_VALUE As String = "OptionValue"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            ''' <summary>
            ''' REPORT_GROUPING declares no RECORD_STAMP constant, while DEFAULTS, ACCOUNT_MAP and
            ''' STORE_MAP each do.
            ''' </summary>
            Public Class REPORT_GROUPING
                Public Const TABLE_NAME As String = "[renbevik].[ReportGrouping]"
                Partial Public Class FIELDS
                    Public Const REPORT_GROUPING_ID As String = "ReportGroupingId"
                    Public Const REPORT_GROUP As String = "ReportGroup"
                    Public Const REPORT_GROUP_SORT_ORDER As String = "ReportGroupSortOrder"
                    Public Const TOTAL_GROUP As String = "TotalGroup"
                    Public Const TOTAL_GROUP_SORT_ORDER As String = "TotalGroupSortOrder"
                    Public Const MAIN_TOTAL_GROUP As String = "MainTotalGroup"
                End Class
            End Class

            ''' <summary>
            ''' ADD_IMPORT_FILE's four parameters match these four columns one for one, each with
            ''' '@' added.
            ''' </summary>
            Public Class IMPORT_FILE
                Public Const TABLE_NAME As String = "[renbevik].[ImportFile]"
                Partial Public Class FIELDS
                    Public Const IMPORT_FILE_ID As String = "ImportFileId"
                    Public Const FILE_NAME As String = "FileName"
                    Public Const BUSINESS_DATE As String = "BusinessDate"
                    Public Const STORE As String = "Store"
                End Class
            End Class

            Public Class ACCOUNT_MAP
                Public Const TABLE_NAME As String = "[renbevik].[AccountMap]"
                Partial Public Class FIELDS
                    Public Const ACCOUNT_MAP_ID As String = "AccountMapId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    ''' <summary>
                    ''' The numbered segment columns are split between tables: ACCOUNT_MAP holds
                    ''' SegmentId1, and STORE_MAP holds SegmentId2 to SegmentId5.
                    ''' </summary>
                    Public Const SEGMENT_ID1 As String = "SegmentId1"
                    Public Const ACCOUNT_TYPE_ID As String = "AccountTypeId"
                    Public Const SORT_ORDER As String = "SortOrder"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

            Public Class STORE_MAP
                Public Const TABLE_NAME As String = "[renbevik].[StoreMap]"
                Partial Public Class FIELDS
                    ''' <summary>
                    ''' STORE_MAP_ID is also the parameter name taken by DELETE_STORE_MAP,
                    ''' MERGE_STORE_MAP and GET_STORE_PROFIT_AND_LOSS_EXPORT_DATA.
                    ''' </summary>
                    Public Const STORE_MAP_ID As String = "StoreMapId"
                    Public Const LICENSEE_NUMBER As String = "LicenseeNumber"
                    Public Const STORE_NUMBER As String = "StoreNumber"
                    Public Const SEGMENT_ID2 As String = "SegmentId2"
                    Public Const SEGMENT_ID3 As String = "SegmentId3"
                    Public Const SEGMENT_ID4 As String = "SegmentId4"
                    Public Const SEGMENT_ID5 As String = "SegmentId5"
                    Public Const BANK_ACCOUNT_ID As String = "BankAccountId"
                    ''' <summary>
                    ''' The value keeps the upper-case "EFT" in "EFTAccountId", and the parameter
                    ''' constant in MERGE_STORE_MAP spells it the same way.
                    ''' </summary>
                    Public Const EFT_ACCOUNT_ID As String = "EFTAccountId"
                    Public Const BAG_CONTROL_ACCOUNT_ID As String = "BagControlAccountId"
                    Public Const LABOUR_CONTROL_ACCOUNT_ID As String = "LabourControlAccountId"
                    Public Const PETTY_CASH_CONTROL_ACCOUNT_ID As String = "PettyCashControlAccountId"
                    Public Const IS_ADMIN As String = "IsAdmin"
                    Public Const SORT_ORDER As String = "SortOrder"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class

        End Class

#End Region

#Region " VIEWS "

        Public Class VIEWS
            Public Class DEFAULTS_EXPANDED
                ''' <summary>
                ''' Unlike the two OptionKey and OptionValue columns of the DEFAULTS table, this
                ''' view exposes each value under its own named column, such as ImportPath or
                ''' ArchiveDays.
                ''' </summary>
                Public Const VIEW_NAME As String = "[renbevik].[DefaultsExpanded]"
                Partial Public Class FIELDS
                    Public Const IMPORT_PATH As String = "ImportPath"
                    Public Const ARCHIVE_DAYS As String = "ArchiveDays"
                    Public Const IMPORT_SALES_JOURNALS As String = "ImportSalesJournals"
                    Public Const IMPORT_PETTY_CASH_JOURNALS As String = "ImportPettyCashJournals"
                    Public Const IMPORT_MONTH_END_JOURNALS As String = "ImportMonthEndJournals"
                    Public Const IMPORT_PURCHASE_TRANSACTIONS As String = "ImportPurchaseTransactions"
                    Public Const INCLUDE_PURCHASE_CREDITS As String = "IncludePurchaseCredits"
                    Public Const INCLUDE_ALL_SUPPLIERS As String = "IncludeAllSuppliers"
                    Public Const BAG_DEPOSIT_CHOICE As String = "BagDepositChoice"
                    Public Const DEFAULT_ANALYSIS_CODE As String = "DefaultAnalysisCode"
                    Public Const DEFAULT_PROJECT As String = "DefaultProject"
                    Public Const RETRIEVE_DATE As String = "RetrieveDate"
                End Class
            End Class
        End Class

#End Region

#Region " FUNCTIONS "

        Public Class FUNCTIONS

        End Class

#End Region

#Region " STORED PROCS "

        ''' <summary>
        ''' Each nested class holds a bracketed ROUTINE_NAME, and most also hold a PARAMETERS class
        ''' whose values begin with '@'.
        ''' </summary>
        Public Class STORED_PROCS

            Public Class MERGE_DEFAULT
                ''' <summary>
                ''' The key and value are passed as separate parameters named after the DEFAULTS
                ''' table's OptionKey and OptionValue columns.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[renbevik].[mergeDefault]"
                Partial Public Class PARAMETERS
                    Public Const OPTION_KEY As String = "@OptionKey"
                    Public Const OPTION_VALUE As String = "@OptionValue"
                End Class
            End Class

            Public Class GET_DEFAULT
                Public Const ROUTINE_NAME As String = "[renbevik].[getDefault]"
            End Class

            Public Class DELETE_STORE_MAP
                ''' <summary>
                ''' The one parameter is the STORE_MAP key.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[renbevik].[deleteStoreMap]"
                Partial Public Class PARAMETERS
                    Public Const STORE_MAP_ID As String = "@StoreMapId"
                End Class
            End Class

            Public Class ADD_IMPORT_FILE
                Public Const ROUTINE_NAME As String = "[renbevik].[addImportFile]"
                Partial Public Class PARAMETERS
                    Public Const IMPORT_FILE_ID As String = "@ImportFileId"
                    Public Const FILE_NAME As String = "@FileName"
                    Public Const BUSINESS_DATE As String = "@BusinessDate"
                    Public Const STORE As String = "@Store"
                End Class
            End Class

            Public Class MERGE_STORE_MAP
                Public Const ROUTINE_NAME As String = "[renbevik].[mergeStoreMap]"
                Partial Public Class PARAMETERS
                    Public Const STORE_MAP_ID As String = "@StoreMapId"
                    Public Const STORE_NUMBER As String = "@StoreNumber"
                    Public Const LICENSEE_NUMBER As String = "@LicenseeNumber"
                    Public Const SEGMENT_ID2 As String = "@SegmentId2"
                    Public Const SEGMENT_ID3 As String = "@SegmentId3"
                    Public Const SEGMENT_ID4 As String = "@SegmentId4"
                    Public Const SEGMENT_ID5 As String = "@SegmentId5"
                    Public Const BANK_ACCOUNT_ID As String = "@BankAccountId"
                    Public Const EFT_ACCOUNT_ID As String = "@EFTAccountId"
                    Public Const BAG_CONTROL_ACCOUNT_ID As String = "@BagControlAccountId"
                    Public Const LABOUR_CONTROL_ACCOUNT_ID As String = "@LabourControlAccountId"
                    Public Const PETTY_CASH_CONTROL_ACCOUNT_ID As String = "@PettyCashControlAccountId"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            Public Class UPDATE_ACCOUNT_MAP
                Public Const ROUTINE_NAME As String = "[renbevik].[updateAccountMap]"
                Partial Public Class PARAMETERS
                    Public Const ACCOUNT_MAP_ID As String = "@AccountMapId"
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            Public Class UPDATE_SEGMENT_REPORT_GROUPING
                Public Const ROUTINE_NAME As String = "[renbevik].[updateSegmentReportGrouping]"
                Partial Public Class PARAMETERS
                    Public Const SEGMENT_ID As String = "@SegmentId"
                    Public Const REPORT_GROUPING_ID As String = "@ReportGroupingId"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class

            Public Class GET_STORE_PROFIT_AND_LOSS_EXPORT_DATA
                Public Const ROUTINE_NAME As String = "[renbevik].[getStoreProfitAndLossExportData]"
                Partial Public Class PARAMETERS
                    Public Const PERIOD_ID As String = "@PeriodId"
                    Public Const STORE_MAP_ID As String = "@StoreMapId"
                End Class
            End Class

            Public Class UPDATE_SELECTED_SUPPLIER
                Public Const ROUTINE_NAME As String = "[renbevik].[updateSelectedSupplier]"
                Partial Public Class PARAMETERS
                    Public Const SUPPLIER_ID As String = "@SupplierId"
                    Public Const RENBEVIK_SELECTED As String = "@RENBEVIKSelected"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class
            End Class
        End Class

#End Region

    End Class


End Namespace
