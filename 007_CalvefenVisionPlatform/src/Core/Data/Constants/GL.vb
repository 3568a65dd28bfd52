Namespace Core.Data.Constants

    ''' <summary>
    ''' Fixed names for the gl schema, kept in one place. Every member is a Const, so each string is
    ''' copied into the calling assemblies at compile time. After changing a value, rebuild every
    ''' assembly that uses it, or that assembly keeps sending the old name. The compiler only checks
    ''' that a member exists, not that the string matches a database object, so a mistyped value
    ''' fails only when the statement runs.
    ''' </summary>
    Public Class GL

        ''' <summary>
        ''' Each routine class, here and under STORED_PROCS, has a ROUTINE_NAME written as a
        ''' bracketed two-part name in the gl schema. Its PARAMETERS values include the leading "@"
        ''' of SQL Server parameter names. Column names under TABLES and VIEWS have no "@", so the
        ''' two sets cannot be swapped.
        ''' </summary>
        Public Class FUNCTIONS

            ''' <summary>
            ''' Each routine class has the same shape: a ROUTINE_NAME and a nested PARAMETERS class,
            ''' reached through the full path, as in GL.FUNCTIONS.ACCOUNT_MASK.ROUTINE_NAME. Because
            ''' every reference goes through the routine's own class, two routines can each declare
            ''' a member with the same identifier, such as SEGMENT1 or PROJECT_ID, without a clash.
            ''' The two members are still separate constants.
            ''' </summary>
            Public Class ACCOUNT_MASK

                ''' <summary>
                ''' The bracketed two-part form is T-SQL delimited-identifier syntax, so the value
                ''' can be concatenated into command text as it stands. For example, "SELECT " &amp;
                ''' ROUTINE_NAME gives SELECT [gl].[AccountMask]. Adding another pair of brackets
                ''' around it would produce a different name.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[gl].[AccountMask]"

                ''' <summary>
                ''' This PARAMETERS class declares no members, so any ACCOUNT_MASK.PARAMETERS member
                ''' reference fails to compile until a constant is added here.
                ''' </summary>
                Public Class PARAMETERS

                End Class
            End Class

            Public Class ACCOUNT_BUDGET_EXPANDED

                Public Const ROUTINE_NAME As String = "[gl].[AccountBudgetExpanded]"

                Public Class PARAMETERS
                    Public Const START_PERIOD As String = "@StartPeriod"
                    Public Const END_PERIOD As String = "@EndPeriod"
                    Public Const BUDGET_TYPE As String = "@BudgetType"
                    Public Const PROJECT_ID As String = "@ProjectId"
                End Class

            End Class

            ''' <summary>
            ''' After the "@", the three parameter strings have the same text as the AccountId,
            ''' SegmentId and AccountTypeId column constants under TABLES. The two sets are still
            ''' separate declarations, and nothing ties one to the other when either is edited.
            ''' </summary>
            Public Class ACCOUNT_TYPE_CHANGE_ALLOWED

                ''' <summary>
                ''' The name is PascalCase after the schema, like AccountMask and
                ''' CanRollNewFinancialYear in this group.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[gl].[AccountTypeChangeAllowed]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const SEGMENT_ID As String = "@SegmentId"
                    Public Const ACCOUNT_TYPE_ID As String = "@AccountTypeId"
                End Class

            End Class

            ''' <summary>
            ''' There is no PARAMETERS class here, so ROUTINE_NAME is the only member callers can
            ''' reach.
            ''' </summary>
            Public Class CAN_ROLL_NEW_FINANCIAL_YEAR

                ''' <summary>
                ''' With no parameter constants here, a command built from this class carries only
                ''' the routine name. Any argument names it needs would have to be typed as literals
                ''' by the caller.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[gl].[CanRollNewFinancialYear]"

            End Class

            ''' <summary>
            ''' Its five parameters are numbered Segment1 to Segment5. The same numbering is used
            ''' for the five Segment columns of TABLES.ACCOUNT and for the segment columns of
            ''' VIEWS.ACCOUNT_EXPANDED.
            ''' </summary>
            Public Class GENERATE_ACCOUNT_CODE

                ''' <summary>
                ''' Routine names keep their case exactly as written ("generateAccountCode" here,
                ''' "AccountMask" above), so copy the spelling exactly when adding or changing one.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[gl].[generateAccountCode]"

                ''' <summary>
                ''' These five strings are the same text as those in
                ''' GENERATE_ACCOUNT_DESCRIPTION.PARAMETERS and in several STORED_PROCS classes, yet
                ''' each class declares its own copies. The compiler treats them as unrelated
                ''' constants.
                ''' </summary>
                Public Class PARAMETERS
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                End Class

            End Class

            ''' <summary>
            ''' The five parameter strings match GENERATE_ACCOUNT_CODE exactly, and only
            ''' ROUTINE_NAME differs. The same named values can therefore be bound for either
            ''' routine by changing which class supplies the routine name.
            ''' </summary>
            Public Class GENERATE_ACCOUNT_DESCRIPTION

                ''' <summary>
                ''' The lower-case "generate" prefix is part of the name, matching
                ''' GENERATE_ACCOUNT_CODE.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[gl].[generateAccountDescription]"

                Public Class PARAMETERS
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                End Class

            End Class


            ''' <summary>
            ''' Twelve parameter constants are declared here: POSITION1 to POSITION5, SEGMENT_CODE1
            ''' to SEGMENT_CODE5, SEPARATOR and LENGTH. Both numbered sets run from 1 to 5.
            ''' GET_ACCOUNT_DESCRIPTION has the two numbered sets but neither SEPARATOR nor LENGTH.
            ''' </summary>
            Public Class GET_ACCOUNT_CODE

                Public Const ROUTINE_NAME As String = "[gl].[getAccountCode]"

                Public Class PARAMETERS
                    Public Const POSITION1 As String = "@Position1"
                    Public Const POSITION2 As String = "@Position2"
                    Public Const POSITION3 As String = "@Position3"
                    Public Const POSITION4 As String = "@Position4"
                    Public Const POSITION5 As String = "@Position5"
                    Public Const SEGMENT_CODE1 As String = "@SegmentCode1"
                    Public Const SEGMENT_CODE2 As String = "@SegmentCode2"
                    Public Const SEGMENT_CODE3 As String = "@SegmentCode3"
                    Public Const SEGMENT_CODE4 As String = "@SegmentCode4"
                    Public Const SEGMENT_CODE5 As String = "@SegmentCode5"
                    Public Const SEPARATOR As String = "@Separator"
                    Public Const LENGTH As String = "@Length"
                End Class

            End Class

            ''' <summary>
            ''' This class has ten parameter constants: five POSITIONn and five
            ''' SEGMENT_DESCRIPTIONn. Code modelled on GET_ACCOUNT_CODE must leave out SEPARATOR and
            ''' LENGTH and use the description names in place of the code names.
            ''' </summary>
            Public Class GET_ACCOUNT_DESCRIPTION

                Public Const ROUTINE_NAME As String = "[gl].[getAccountDescription]"

                Public Class PARAMETERS
                    Public Const POSITION1 As String = "@Position1"
                    Public Const POSITION2 As String = "@Position2"
                    Public Const POSITION3 As String = "@Position3"
                    Public Const POSITION4 As String = "@Position4"
                    Public Const POSITION5 As String = "@Position5"
                    Public Const SEGMENT_DESCRIPTION1 As String = "@SegmentDescription1"
                    Public Const SEGMENT_DESCRIPTION2 As String = "@SegmentDescription2"
                    Public Const SEGMENT_DESCRIPTION3 As String = "@SegmentDescription3"
                    Public Const SEGMENT_DESCRIPTION4 As String = "@SegmentDescription4"
                    Public Const SEGMENT_DESCRIPTION5 As String = "@SegmentDescription5"
                End Class

            End Class

            Public Class GET_PROCESSING_YEAR

                Public Const ROUTINE_NAME As String = "[gl].[getProcessingYear]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                End Class

            End Class

            Public Class GET_STANDING_JOURNAL_PROCESS_COUNT

                Public Const ROUTINE_NAME As String = "[gl].[getStandingJournalProcessCount]"


                Public Class PARAMETERS
                    Public Const STANDING_JOURNAL_ID As String = "@StandingJournalId"
                    Public Const PROCESSING_DATE As String = "@ProcessingDate"
                End Class
            End Class

            Public Class INVALID_PROJECT_HIERARCHY

                ''' <summary>
                ''' The name is PascalCase, so copy it exactly, as the existing note on routine
                ''' names says.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[gl].[InvalidProjectHierarchy]"


                Public Class PARAMETERS
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const PARENT_PROJECT_ID As String = "@ParentProjectId"
                End Class

            End Class

            Public Class PROCESS_PERIOD_PERMITTED

                Public Const ROUTINE_NAME As String = "[gl].[ProcessPeriodPermitted]"

                Public Class PARAMETERS
                    Public Const USER_ID As String = "@UserId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                End Class

            End Class

            Public Class PROFIT_BROUGHT_FORWARD_BALANCE

                Public Const ROUTINE_NAME As String = "[gl].[ProfitBroughtForwardBalance]"

                Public Class PARAMETERS
                    Public Const START_PERIOD As String = "@StartPeriod"
                    Public Const END_PERIOD As String = "@EndPeriod"
                    Public Const SEGMENT_LEVEL As String = "@SegmentLevel"
                    Public Const SHOW_MOVEMENT_ONLY As String = "@ShowMovementOnly"
                End Class

            End Class

            ''' <summary>
            ''' The PARAMETERS strings match INVALID_PROJECT_HIERARCHY, and ParentProjectId is also
            ''' a column constant in TABLES.PROJECT and VIEWS.PROJECT_EXPANDED.
            ''' </summary>
            Public Class PROJECT_HIERARCHY

                Public Const ROUTINE_NAME As String = "[gl].[ProjectHierarchy]"

                Public Class PARAMETERS
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const PARENT_PROJECT_ID As String = "@ParentProjectId"
                End Class

            End Class

            ''' <summary>
            ''' The five SEGMENTn_BALANCE classes declare the same five parameter names, but each
            ''' class holds its own copy. Renaming a parameter on one routine means editing only
            ''' that class; the other four keep their values.
            ''' </summary>
            Public Class SEGMENT1_BALANCE

                ''' <summary>
                ''' The digit in the routine name follows the class name.
                ''' SEGMENT3_BALANCE.ROUTINE_NAME, for example, is "[gl].[Segment3Balance]". Const
                ''' members cannot be indexed, so code that picks a routine by segment number has to
                ''' choose one of the five classes explicitly, such as with a Select Case on the
                ''' number.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[gl].[Segment1Balance]"

                Public Class PARAMETERS
                    Public Const START_PERIOD As String = "@StartPeriod"
                    Public Const END_PERIOD As String = "@EndPeriod"
                    ''' <summary>
                    ''' Apart from the "@", the text matches the IsProfitAndLoss column constants in
                    ''' TABLES.BASE_ACCOUNT_TYPE, VIEWS.ACCOUNT_EXPANDED and VIEWS.ACCOUNT_EXPORT.
                    ''' </summary>
                    Public Const IS_PROFIT_AND_LOSS As String = "@IsProfitAndLoss"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                End Class

            End Class

            Public Class SEGMENT2_BALANCE

                ''' <summary>
                ''' Segment 2 uses the same five parameter strings as segment 1. Only this routine
                ''' name differs.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[gl].[Segment2Balance]"

                Public Class PARAMETERS
                    Public Const START_PERIOD As String = "@StartPeriod"
                    Public Const END_PERIOD As String = "@EndPeriod"
                    Public Const IS_PROFIT_AND_LOSS As String = "@IsProfitAndLoss"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                End Class

            End Class

            Public Class SEGMENT3_BALANCE

                ''' <summary>
                ''' Segment 3 follows the same pattern: one routine name, with the same five
                ''' parameter strings as the other SEGMENTn_BALANCE classes.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[gl].[Segment3Balance]"

                Public Class PARAMETERS
                    Public Const START_PERIOD As String = "@StartPeriod"
                    Public Const END_PERIOD As String = "@EndPeriod"
                    Public Const IS_PROFIT_AND_LOSS As String = "@IsProfitAndLoss"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                End Class

            End Class

            Public Class SEGMENT4_BALANCE

                ''' <summary>
                ''' Segment 4 differs from the others only in the digit of this routine name.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[gl].[Segment4Balance]"

                Public Class PARAMETERS
                    Public Const START_PERIOD As String = "@StartPeriod"
                    Public Const END_PERIOD As String = "@EndPeriod"
                    Public Const IS_PROFIT_AND_LOSS As String = "@IsProfitAndLoss"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                End Class

            End Class

            Public Class SEGMENT5_BALANCE

                ''' <summary>
                ''' Segment 5 is the last class in the FUNCTIONS group. No sixth segment exists
                ''' anywhere in this file.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[gl].[Segment5Balance]"

                Public Class PARAMETERS
                    Public Const START_PERIOD As String = "@StartPeriod"
                    Public Const END_PERIOD As String = "@EndPeriod"
                    Public Const IS_PROFIT_AND_LOSS As String = "@IsProfitAndLoss"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const INCLUDE_SUB_PROJECTS As String = "@IncludeSubProjects"
                End Class

            End Class

        End Class


        ''' <summary>
        ''' The layout matches FUNCTIONS: a ROUTINE_NAME and a nested PARAMETERS class. The
        ''' ROUTINE_NAME strings in both groups have the same bracketed form, so the enclosing
        ''' class, FUNCTIONS or STORED_PROCS, is the only thing in these constants that records
        ''' which group a routine is in.
        ''' </summary>
        Public Class STORED_PROCS

            Public Class GET_ACCOUNT_SAVED_TRANSACTION_LINES

                Public Const ROUTINE_NAME As String = "[gl].[getAccountSavedTransactionLines]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            Public Class ACCOUNT_MASS_UPDATE_WIZARD

                Public Const ROUTINE_NAME As String = "[gl].[AccountMassUpdateWizard]"

                Public Class PARAMETERS
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                    ''' <summary>
                    ''' SORT_CODE_ID and TAX_CODE_ID match the SortCodeId and TaxCodeId column
                    ''' constants of TABLES.ACCOUNT, apart from the "@".
                    ''' </summary>
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const ACCOUNT_TYPE_ID As String = "@AccountTypeId"
                End Class

            End Class

            ''' <summary>
            ''' Each DELETE_ class below declares exactly one parameter, the key of the row type its
            ''' name refers to.
            ''' </summary>
            Public Class DELETE_ACCOUNT

                Public Const ROUTINE_NAME As String = "[gl].[deleteAccount]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                End Class

            End Class

            Public Class DELETE_BANK_ACCOUNT

                Public Const ROUTINE_NAME As String = "[gl].[deleteBankAccount]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                End Class

            End Class

            Public Class DELETE_CURRENCY

                Public Const ROUTINE_NAME As String = "[gl].[deleteCurrency]"

                Public Class PARAMETERS
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                End Class

            End Class

            Public Class DELETE_JOURNAL

                Public Const ROUTINE_NAME As String = "[gl].[deleteJournal]"

                Public Class PARAMETERS
                    Public Const JOURNAL_ID As String = "@JournalId"
                End Class

            End Class

            Public Class DELETE_JOURNAL_LINE

                Public Const ROUTINE_NAME As String = "[gl].[deleteJournalLine]"

                Public Class PARAMETERS
                    Public Const JOURNAL_LINE_ID As String = "@JournalLineId"
                End Class

            End Class

            Public Class DELETE_PERIOD_ROLE

                Public Const ROUTINE_NAME As String = "[gl].[deletePeriodRole]"

                Public Class PARAMETERS
                    Public Const PERIOD_ROLE_ID As String = "@PeriodRoleId"
                End Class

            End Class

            Public Class DELETE_PROJECT

                Public Const ROUTINE_NAME As String = "[gl].[deleteProject]"

                Public Class PARAMETERS
                    Public Const PROJECT_ID As String = "@ProjectId"
                End Class

            End Class

            Public Class DELETE_SEGMENT

                Public Const ROUTINE_NAME As String = "[gl].[deleteSegment]"

                Public Class PARAMETERS
                    Public Const SEGMENT_ID As String = "@SegmentId"
                End Class

            End Class

            Public Class DELETE_STANDING_JOURNAL

                Public Const ROUTINE_NAME As String = "[gl].[deleteStandingJournal]"

                Public Class PARAMETERS
                    Public Const STANDING_JOURNAL_ID As String = "@StandingJournalId"
                End Class

            End Class

            Public Class DELETE_STANDING_JOURNAL_LINE

                Public Const ROUTINE_NAME As String = "[gl].[deleteStandingJournalLine]"

                Public Class PARAMETERS
                    Public Const STANDING_JOURNAL_LINE_ID As String = "@StandingJournalLineId"
                End Class

            End Class

            Public Class GET_ACCOUNT_BUDGET_LIST

                Public Const ROUTINE_NAME As String = "[gl].[getAccountBudgetList]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                End Class

            End Class

            Public Class GET_ACCOUNT_BUDGETS

                Public Const ROUTINE_NAME As String = "[gl].[getAccountBudgets]"

                Public Class PARAMETERS

                    Public Const YEAR_ID As String = "@YearId"
                    Public Const EXPORT_DATA As String = "@ExportData"
                    Public Const SORT_CODE As String = "@SortCode"
                    Public Const ACCOUNT_TYPE As String = "@AccountType"
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                    Public Const PROJECT As String = "@Project"
                End Class

            End Class

            Public Class GET_ACCOUNT_CHANGE_LOG

                Public Const ROUTINE_NAME As String = "[gl].[getAccountChangeLog]"

                Public Class PARAMETERS
                    Public Const PK_VALUE As String = "@PKValue"
                End Class

            End Class

            Public Class GET_PROJECT_CHANGE_LOG

                Public Const ROUTINE_NAME As String = "[gl].[getProjectChangeLog]"

                Public Class PARAMETERS
                    Public Const PK_VALUE As String = "@PKValue"
                End Class

            End Class

            Public Class GET_ACCOUNT_ENQUIRY

                Public Const ROUTINE_NAME As String = "[gl].[getAccountEnquiry]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                End Class

            End Class

            Public Class GET_ACCOUNT_FINANCIAL

                Public Const ROUTINE_NAME As String = "[gl].[getAccountFinancial]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const YEAR_ID As String = "@YearId"
                End Class

            End Class


            Public Class GET_ACCOUNT_INFO

                Public Const ROUTINE_NAME As String = "[gl].[getAccountInfo]"

                Public Class PARAMETERS
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"

                End Class

            End Class

            Public Class GET_ACCOUNT_LOOKUP_INFO

                Public Const ROUTINE_NAME As String = "[gl].[getAccountLookupInfo]"

                Public Class PARAMETERS
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"

                End Class

            End Class

            Public Class GET_ACCOUNT_MOVEMENT_CHART

                Public Const ROUTINE_NAME As String = "[gl].[getAccountMovementChart]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const CURRENT_YEAR As String = "@CurrentYear"
                    Public Const LAST_YEAR As String = "@LastYear"
                End Class

            End Class

            Public Class GET_ACCOUNT_WIZARD

                Public Const ROUTINE_NAME As String = "[gl].[getAccountWizard]"

                Public Class PARAMETERS
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"


                    Public Const TAX_CODE_ID As String = "@TaxCodeId"

                    Public Const ALLOW_JOURNAL As String = "@AllowJournal"
                    Public Const ALLOW_AUTO_POSTING As String = "@AllowAutoPosting"
                    Public Const ALLOW_SALES As String = "@AllowSales"
                    Public Const ALLOW_PURCHASES As String = "@AllowPurchases"
                    Public Const ALLOW_JOBS As String = "@AllowJobs"
                    Public Const ALLOW_SERVICE As String = "@AllowService"
                End Class

            End Class

            Public Class GET_BANK_TRANSACTION_HISTORY

                Public Const ROUTINE_NAME As String = "[gl].[getBankTransactionHistory]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const START_PERIOD_ID As String = "@StartPeriodId"
                    Public Const END_PERIOD_ID As String = "@EndPeriodId"

                End Class

            End Class

            Public Class GET_TAXABLE_PAYMENT_HEADER

                Public Const ROUTINE_NAME As String = "[gl].[getTaxablePaymentHeader]"

                Public Class PARAMETERS
                    Public Const END_DATE As String = "@EndDate"

                End Class

            End Class

            Public Class GET_TAXABLE_PAYMENTS

                Public Const ROUTINE_NAME As String = "[gl].[getTaxablePayments]"

                Public Class PARAMETERS
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"

                End Class

            End Class

            Public Class GET_JOURNAL

                Public Const ROUTINE_NAME As String = "[gl].[getJournal]"

                Public Class PARAMETERS
                    Public Const JOURNAL_ID As String = "@JournalId"

                End Class

            End Class

            ''' <summary>
            ''' There is no PARAMETERS class here, so ROUTINE_NAME is the only member callers can
            ''' reach.
            ''' </summary>
            Public Class GET_PERIOD

                ''' <summary>
                ''' As with every get routine in STORED_PROCS, the name after the schema begins with
                ''' a lower-case "get".
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[gl].[getPeriod]"

            End Class


            Public Class GET_PROJECT_FINANCIAL_ENQUIRY

                Public Const ROUTINE_NAME As String = "[gl].[getProjectFinancialEnquiry]"

                Public Class PARAMETERS
                    Public Const PROJECT_ID As String = "@ProjectId"

                End Class

            End Class

            Public Class GET_PROJECT_INFO

                Public Const ROUTINE_NAME As String = "[gl].[getProjectInfo]"

                Public Class PARAMETERS
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"

                End Class

            End Class

            Public Class GET_STANDING_JOURNAL

                Public Const ROUTINE_NAME As String = "[gl].[getStandingJournal]"

                Public Class PARAMETERS
                    Public Const STANDING_JOURNAL_ID As String = "@StandingJournalId"

                End Class

            End Class

            ''' <summary>
            ''' Its parameter strings match FUNCTIONS.GET_STANDING_JOURNAL_PROCESS_COUNT, so the
            ''' same two named values can be bound for either one.
            ''' </summary>
            Public Class GET_STANDING_JOURNAL_PROCESSING

                Public Const ROUTINE_NAME As String = "[gl].[getStandingJournalProcessing]"

                Public Class PARAMETERS
                    Public Const STANDING_JOURNAL_ID As String = "@StandingJournalId"
                    Public Const PROCESSING_DATE As String = "@ProcessingDate"

                End Class

            End Class

            Public Class GET_STANDING_JOURNAL_WIZARD

                Public Const ROUTINE_NAME As String = "[gl].[getStandingJournalWizard]"

                Public Class PARAMETERS
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const SCHEDULE_ID As String = "@ScheduleId"

                End Class

            End Class

            Public Class GET_TRANSACTION_HISTORY

                Public Const ROUTINE_NAME As String = "[gl].[getTransactionHistory]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const START_PERIOD_ID As String = "@StartPeriodId"
                    Public Const END_PERIOD_ID As String = "@EndPeriodId"

                End Class

            End Class

            ''' <summary>
            ''' It takes an account and a date range, with the same three strings as
            ''' GET_ACCOUNT_SAVED_TRANSACTION_LINES.
            ''' </summary>
            Public Class GET_POSTING_HISTORY

                Public Const ROUTINE_NAME As String = "[gl].[getPostingHistory]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"

                End Class

            End Class

            Public Class GET_PROJECT_DEBTOR_HISTORY_LINES

                Public Const ROUTINE_NAME As String = "[gl].[getProjectDebtorHistoryLines]"

                Public Class PARAMETERS
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"

                End Class

            End Class

            Public Class GET_PROJECT_CREDITOR_HISTORY_LINES

                Public Const ROUTINE_NAME As String = "[gl].[getProjectCreditorHistoryLines]"

                Public Class PARAMETERS
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"

                End Class

            End Class

            Public Class GET_PROJECT_JOB_HISTORY_LINES

                Public Const ROUTINE_NAME As String = "[gl].[getProjectJobHistoryLines]"

                Public Class PARAMETERS
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"

                End Class

            End Class

            Public Class GET_PROJECT_GENERAL_LEDGER_HISTORY_LINES

                Public Const ROUTINE_NAME As String = "[gl].[getProjectGeneralLedgerHistoryLines]"

                Public Class PARAMETERS
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"

                End Class

            End Class

            Public Class IMPORT_ACCOUNT

                ''' <summary>
                ''' The name begins with a lower-case "import". IMPORT_SEGMENT and IMPORT_PROJECT
                ''' use "ImportSegment" and "ImportProject", so copy each spelling exactly.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[gl].[importAccount]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const CODE As String = "@Code"
                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"
                    Public Const ALTERNATE_CODE As String = "@AlternativeCode"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const ALLOW_JOURNAL As String = "@AllowJournal"
                    Public Const ALLOW_AUTO_POSTING As String = "@AllowAutoPosting"
                    Public Const ALLOW_PURCHASE As String = "@AllowPurchase"
                    Public Const ALLOW_SALES As String = "@AllowSales"
                    Public Const ALLOW_JOB As String = "@AllowJob"
                    Public Const DOCUMENT_FOLDER As String = "@DocumentFolder"
                    Public Const BANK_NAME As String = "@BankName"
                    Public Const BRANCH_NAME As String = "@BranchName"
                    Public Const BANK_BRANCH_NUMBER As String = "@BankBranchNumber"
                    Public Const BANK_ACCOUNT_NUMBER As String = "@AccountNumber"
                    Public Const BANK_ACCOUNT_NAME As String = "@AccountName"
                    Public Const BANK_SHORT_CODE As String = "@BankShortCode"
                    Public Const BANK_USER_NUMBER As String = "@BankUserNumber"
                    Public Const BANK_CURRENCY_ID As String = "@CurrencyId"
                    Public Const BANK_CURRENCY_VALUATION_METHID_ID As String = "@CurrencyValuationMethodId"
                    Public Const IBAN As String = "@IBAN"
                    Public Const SWIFT As String = "@SWIFT"
                    Public Const NOTES As String = "@Notes"
                    Public Const CREATED_BY As String = "@CreatedBy"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            Public Class IMPORT_SEGMENT

                Public Const ROUTINE_NAME As String = "[gl].[ImportSegment]"

                Public Class PARAMETERS
                    Public Const SEGMENT_ID As String = "@SegmentId"
                    ''' <summary>
                    ''' Its text, apart from the "@", matches the SegmentCode column of
                    ''' TABLES.SEGMENT and VIEWS.SEGMENT_EXPORT.
                    ''' </summary>
                    Public Const SEGMENT_CODE As String = "@SegmentCode"
                    Public Const SEGMENT_DESCRIPTION As String = "@SegmentDescription"
                    Public Const SEGMENT_LEVEL_ID As String = "@SegmentLevelId"
                    Public Const ACCOUNT_TYPE_ID As String = "@AccountTypeId"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                    Public Const CREATED_BY As String = "@CreatedBy"
                End Class

            End Class

            Public Class IMPORT_PROJECT

                Public Const ROUTINE_NAME As String = "[gl].[ImportProject]"

                Public Class PARAMETERS
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const CODE As String = "@Code"
                    Public Const NAME As String = "@Name"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const NOTES As String = "@Notes"
                    Public Const PARENT_PROJECT_ID As String = "@ParentProjectId"
                    Public Const CREATED_BY As String = "@CreatedBy"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class


            End Class

            Public Class LOCK_ACCOUNT_PROCESSING

                Public Const ROUTINE_NAME As String = "[gl].[lockAccountProcessing]"

                Public Class PARAMETERS
                    Public Const ACCOUNTS As String = "@Accounts"
                End Class

            End Class

            Public Class LOCK_CURRENCY_PROCESSING

                Public Const ROUTINE_NAME As String = "[gl].[lockCurrencyProcessing]"

                Public Class PARAMETERS
                    Public Const CURRENCIES As String = "@Currencies"
                End Class

            End Class

            Public Class MERGE_ACCOUNT

                Public Const ROUTINE_NAME As String = "[gl].[mergeAccount]"

                Public Class PARAMETERS

                    Public Const ACCOUNT_ID As String = "@AccountId"


                    Public Const SEGMENT1 As String = "@Segment1"
                    Public Const SEGMENT2 As String = "@Segment2"
                    Public Const SEGMENT3 As String = "@Segment3"
                    Public Const SEGMENT4 As String = "@Segment4"
                    Public Const SEGMENT5 As String = "@Segment5"

                    Public Const IS_ACTIVE As String = "@IsActive"

                    Public Const DESCRIPTION As String = "@Description"
                    Public Const ALLOW_JOURNAL As String = "@AllowJournal"
                    Public Const ALLOW_AUTO_POSTING As String = "@AllowAutoPosting"
                    Public Const ALLOW_PURCHASES As String = "@AllowPurchases"
                    Public Const ALLOW_SALES As String = "@AllowSales"
                    Public Const ALLOW_JOBS As String = "@AllowJobs"
                    Public Const ALLOW_SERVICE As String = "@AllowService"

                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const ALTERNATIVE_CODE As String = "@AlternativeCode"
                    Public Const DOCUMENT_FOLDER As String = "@DocumentFolder"

                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"

                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            Public Class MERGE_ACCOUNT_BUDGET

                Public Const ROUTINE_NAME As String = "[gl].[mergeAccountBudget]"

                Public Class PARAMETERS
                    Public Const BUDGET_DATA As String = "@BudgetData"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            Public Class MERGE_ACCOUNT_BUDGET_CONVERSION

                Public Const ROUTINE_NAME As String = "[gl].[mergeAccountBudgetConversion]"

                Public Class PARAMETERS
                    Public Const PERIOD_ID As String = "@PeriodId"
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const BUDGET_TYPE_ID As String = "@BudgetTypeId"
                    Public Const BUDGET_VALUE As String = "@BudgetValue"

                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            Public Class MERGE_BANK_ACCOUNT

                Public Const ROUTINE_NAME As String = "[gl].[mergeBankAccount]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const BANK_BRANCH_NUMBER As String = "@BankBranchNumber"
                    Public Const ACCOUNT_NUMBER As String = "@AccountNumber"
                    Public Const ACCOUNT_NAME As String = "@AccountName"
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                    Public Const VALUATION_METHOD As String = "@ValuationMethod"
                    Public Const BANK_SHORT_CODE As String = "@BankShortCode"
                    Public Const BANK_NAME As String = "@BankName"
                    Public Const BRANCH_NAME As String = "@BranchName"
                    Public Const BANK_USER_NUMBER As String = "@BankUserNumber"
                    Public Const BANK_LAYOUT_ID As String = "@BankLayoutId"
                    Public Const IBAN As String = "@IBAN"
                    Public Const SWIFT As String = "@SWIFT"
                End Class

            End Class

            Public Class MERGE_CURRENCY

                Public Const ROUTINE_NAME As String = "[gl].[mergeCurrency]"

                Public Class PARAMETERS
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const SYMBOL As String = "@Symbol"
                    Public Const DECIMALS As String = "@Decimals"
                    Public Const MAJOR_UNIT As String = "@MajorUnit"
                    Public Const MINOR_UNIT As String = "@MinorUnit"
                    Public Const DECIMAL_SEPARATOR As String = "@DecimalSeparator"
                    Public Const THOUSAND_SEPARATOR As String = "@ThousandSeparator"
                    Public Const UNREALISED_GAIN_ACCOUNT_ID As String = "@UnrealisedGainAccountId"
                    Public Const UNREALISED_LOSS_ACCOUNT_ID As String = "@UnrealisedLossAccountId"
                    Public Const REALISED_GAIN_ACCOUNT_ID As String = "@RealisedGainAccountId"
                    Public Const REALISED_LOSS_ACCOUNT_ID As String = "@RealisedLossAccountId"
                    ''' <summary>
                    ''' BUY_RATE and SELL_RATE use the same strings as
                    ''' UPDATE_CURRENCY_EXCHANGE_RATE, which sends the rates together with a
                    ''' transaction date and batch numbers.
                    ''' </summary>
                    Public Const BUY_RATE As String = "@BuyRate"
                    Public Const SELL_RATE As String = "@SellRate"
                    Public Const CASH_ROUNDING As String = "@CashRounding"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            Public Class MERGE_DEFAULT

                Public Const ROUTINE_NAME As String = "[gl].[mergeDefault]"

                Public Class PARAMETERS
                    Public Const OPTION_KEY As String = "@OptionKey"
                    Public Const OPTION_VALUE As String = "@OptionValue"
                End Class

            End Class

            Public Class MERGE_JOURNAL

                Public Const ROUTINE_NAME As String = "[gl].[mergeJournal]"

                Public Class PARAMETERS
                    Public Const JOURNAL_ID As String = "@JournalId"
                    Public Const JOURNAL_NUMBER As String = "@JournalNumber"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const COPY_PREVIOUS_LINES_DESCRIPTION As String = "@CopyPreviousLinesDescription"
                    Public Const COPY_PREVIOUS_LINES_REFERENCE As String = "@CopyPreviousLinesReference"
                    Public Const INCREMENT_REFERENCE As String = "@IncrementReference"
                    Public Const USER_ID As String = "@UserId"
                    Public Const IS_POSTED As String = "@IsPosted"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            Public Class MERGE_JOURNAL_LINE

                Public Const ROUTINE_NAME As String = "[gl].[mergeJournalLine]"

                Public Class PARAMETERS
                    Public Const JOURNAL_LINE_ID As String = "@JournalLineId"
                    Public Const JOURNAL_ID As String = "@JournalId"
                    Public Const LINE_NO As String = "@LineNo"
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    ''' <summary>
                    ''' The identifier here is CASH_BOOK_TAX_METHOD_ID, with an underscore inside
                    ''' "CASH_BOOK". The column constants in TABLES.JOURNAL_LINE and
                    ''' VIEWS.JOURNAL_LINE_EXPANDED are spelled CASHBOOK_TAX_METHOD_ID. The strings
                    ''' agree apart from the "@".
                    ''' </summary>
                    Public Const CASH_BOOK_TAX_METHOD_ID As String = "@CashbookTaxMethodId"
                    Public Const TAX_CODE_ID As String = "@TaxCodeId"
                    Public Const TAX As String = "@Tax"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const NOTES As String = "@Notes"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class


            Public Class MERGE_PERIOD

                Public Const ROUTINE_NAME As String = "[gl].[mergePeriod]"

                Public Class PARAMETERS
                    Public Const PERIOD_ID As String = "@PeriodId"
                    Public Const YEAR_ID As String = "@YearId"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            Public Class MERGE_PERIOD_ROLE

                Public Const ROUTINE_NAME As String = "[gl].[mergePeriodRole]"

                Public Class PARAMETERS
                    Public Const PERIOD_ROLE_ID As String = "@PeriodRoleId"
                    Public Const PERIOD_ID As String = "@PeriodId"
                    Public Const ROLE_ID As String = "@RoleId"
                    Public Const IS_ALLOWED As String = "@IsAllowed"
                End Class

            End Class

            Public Class MERGE_PROJECT

                Public Const ROUTINE_NAME As String = "[gl].[mergeProject]"

                Public Class PARAMETERS
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const CODE As String = "@Code"
                    Public Const NAME As String = "@Name"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const PARENT_PROJECT_ID As String = "@ParentProjectId"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            Public Class MERGE_SEGMENT

                Public Const ROUTINE_NAME As String = "[gl].[mergeSegment]"

                Public Class PARAMETERS
                    Public Const SEGMENT_ID As String = "@SegmentId"
                    Public Const SEGMENT_LEVEL As String = "@SegmentLevel"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const ACCOUNT_TYPE_ID As String = "@AccountTypeId"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            Public Class MERGE_STANDING_JOURNAL

                Public Const ROUTINE_NAME As String = "[gl].[mergeStandingJournal]"

                Public Class PARAMETERS
                    Public Const STANDING_JOURNAL_ID As String = "@StandingJournalId"
                    Public Const STANDING_JOURNAL_NUMBER As String = "@StandingJournalNumber"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const USER_ID As String = "@UserId"
                    Public Const SCHEDULE_ID As String = "@ScheduleId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const NEXT_DUE_ON As String = "@NextDueOn"
                    Public Const EXPIRY_METHOD_ID As String = "@ExpiryMethodId"
                    Public Const OCCURRENCES As String = "@Occurrences"
                    Public Const REMAINING_OCCURRENCES As String = "@RemainingOccurrences"
                    Public Const EXPIRY_DATE As String = "@ExpiryDate"
                    Public Const AUTOMATIC_REVERSAL As String = "@AutomaticReversal"
                    Public Const COPY_PREVIOUS_LINES_DESCRIPTION As String = "@CopyPreviousLinesDescription"
                    Public Const COPY_PREVIOUS_LINES_REFERENCE As String = "@CopyPreviousLinesReference"
                    Public Const INCREMENT_REFERENCE As String = "@IncrementReference"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            Public Class MERGE_STANDING_JOURNAL_LINE

                Public Const ROUTINE_NAME As String = "[gl].[mergeStandingJournalLine]"

                Public Class PARAMETERS
                    Public Const STANDING_JOURNAL_LINE_ID As String = "@StandingJournalLineId"
                    Public Const STANDING_JOURNAL_ID As String = "@StandingJournalId"
                    Public Const LINE_NO As String = "@LineNo"
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const NOTES As String = "@Notes"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            Public Class MERGE_TAXABLE_PAYMENT_ARCHIVE

                Public Const ROUTINE_NAME As String = "[gl].[mergeTaxablePaymentArchive]"

                Public Class PARAMETERS
                    Public Const FINANCIAL_YEAR As String = "@FinancialYear"
                    Public Const FILE_DATA As String = "@FileData"
                    Public Const TAX_CODES As String = "@TaxCodes"
                End Class

            End Class

            Public Class MERGE_YEAR

                Public Const ROUTINE_NAME As String = "[gl].[mergeYear]"

                Public Class PARAMETERS
                    Public Const YEAR_ID As String = "@YearId"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            Public Class NEW_FINANCIAL_YEAR_DEFAULTS

                Public Const ROUTINE_NAME As String = "[gl].[NewFinancialYearDefaults]"

                Public Class PARAMETERS
                    Public Const CAN_ROLL_PERIOD As String = "@CanRollPeriod"
                    Public Const NUMBER_OF_PERIODS As String = "@NumberOfPeriods"
                    Public Const CURRENT_YEAR_DESCRIPTION As String = "@CurrentYearDescription"
                    Public Const WARNING_YEAR_DESCRIPTION As String = "@WarningYearDescription"
                    Public Const NEW_YEAR_DESCRIPTION As String = "@NewYearDescription"
                End Class

            End Class

            Public Class QUICK_SEARCH_ACCOUNT

                Public Const ROUTINE_NAME As String = "[gl].[quickSearchAccount]"

                Public Class PARAMETERS
                    Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
                End Class

            End Class

            Public Class QUICK_SEARCH_JOURNAL

                Public Const ROUTINE_NAME As String = "[gl].[quickSearchJournal]"

                Public Class PARAMETERS
                    Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
                    Public Const BATCH_NO As String = "@BatchNo"
                End Class

            End Class

            Public Class QUICK_SEARCH_PROJECT

                Public Const ROUTINE_NAME As String = "[gl].[quickSearchProject]"

                Public Class PARAMETERS
                    Public Const SEARCH_CRITERIA As String = "@SearchCriteria"
                End Class

            End Class

            Public Class REFRESH_ACCOUNT_MOVEMENT

                Public Const ROUTINE_NAME As String = "[gl].[refreshAccountMovement]"

                Public Class PARAMETERS
                    Public Const YEAR_ID As String = "@YearId"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            Public Class ROLL_FINANCIAL_YEAR

                Public Const ROUTINE_NAME As String = "[gl].[RollFinancialYear]"

                Public Class PARAMETERS
                    Public Const NUMBER_OF_PERIODS As String = "@NumberOfPeriods"
                    Public Const YEAR_DESCRIPTION As String = "@YearDescription"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                    Public Const NEW_YEAR_ID As String = "@NewYearId"
                End Class

            End Class

            ''' <summary>
            ''' Its data parameters are the PeriodId, AccountId, ProjectId, Debit and Credit columns
            ''' of TABLES.ACCOUNT_MOVEMENT. AccountMovementId and RecordStamp are left out.
            ''' </summary>
            Public Class UPDATE_ACCOUNT_MOVEMENT

                Public Const ROUTINE_NAME As String = "[gl].[updateAccountMovement]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const PERIOD_ID As String = "@PeriodId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            Public Class UPDATE_ACCOUNT_SETTING

                Public Const ROUTINE_NAME As String = "[gl].[updateAccountSetting]"

                Public Class PARAMETERS
                    Public Const SEGMENT_SEPARATOR As String = "@SegmentSeparator"

                    Public Const SEGMENT1_DESCRIPTION As String = "@Segment1Description"
                    Public Const SEGMENT1_MASK As String = "@Segment1Mask"
                    Public Const SEGMENT1_REQUIRED As String = "@Segment1Required"
                    Public Const SEGMENT1_SORT_ORDER As String = "@Segment1SortOrder"

                    Public Const SEGMENT2_DESCRIPTION As String = "@Segment2Description"
                    Public Const SEGMENT2_MASK As String = "@Segment2Mask"
                    Public Const SEGMENT2_REQUIRED As String = "@Segment2Required"
                    Public Const SEGMENT2_SORT_ORDER As String = "@Segment2SortOrder"

                    Public Const SEGMENT3_DESCRIPTION As String = "@Segment3Description"
                    Public Const SEGMENT3_MASK As String = "@Segment3Mask"
                    Public Const SEGMENT3_REQUIRED As String = "@Segment3Required"
                    Public Const SEGMENT3_SORT_ORDER As String = "@Segment3SortOrder"

                    Public Const SEGMENT4_DESCRIPTION As String = "@Segment4Description"
                    Public Const SEGMENT4_MASK As String = "@Segment4Mask"
                    Public Const SEGMENT4_REQUIRED As String = "@Segment4Required"
                    Public Const SEGMENT4_SORT_ORDER As String = "@Segment4SortOrder"

                    Public Const SEGMENT5_DESCRIPTION As String = "@Segment5Description"
                    Public Const SEGMENT5_MASK As String = "@Segment5Mask"
                    Public Const SEGMENT5_REQUIRED As String = "@Segment5Required"
                    Public Const SEGMENT5_SORT_ORDER As String = "@Segment5SortOrder"

                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"

                End Class

            End Class

            Public Class UPDATE_CURRENCY_EXCHANGE_RATE

                Public Const ROUTINE_NAME As String = "[gl].[updateCurrencyExchangeRate]"

                Public Class PARAMETERS
                    Public Const CURRENCY_ID As String = "@CurrencyId"
                    Public Const BUY_RATE As String = "@BuyRate"
                    Public Const SELL_RATE As String = "@SellRate"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const MODIFIED_BY As String = "@ModifiedBy"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            Public Class UPDATE_STANDING_JOURNAL

                Public Const ROUTINE_NAME As String = "[gl].[updateStandingJournal]"

                Public Class PARAMETERS
                    Public Const STANDING_JOURNAL_ID As String = "@StandingJournalId"
                    Public Const NEXT_DUE_ON As String = "@NextDueOn"
                    Public Const REMAINING_OCCURRENCES As String = "@RemainingOccurrences"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class

            Public Class GET_ACCOUNT_INVOICE_CREDIT_HISTORY_LINES

                Public Const ROUTINE_NAME As String = "[gl].[getAccountInvoiceCreditHistoryLines]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            Public Class GET_ACCOUNT_DELIVERY_RETURN_HISTORY_LINES

                Public Const ROUTINE_NAME As String = "[gl].[getAccountDeliveryReturnHistoryLines]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

            ''' <summary>
            ''' This is the last routine class in STORED_PROCS. Its parameters are the same account
            ''' and date range as the two classes before it.
            ''' </summary>
            Public Class GET_ACCOUNT_SALES_QUOTE_HISTORY_LINES

                Public Const ROUTINE_NAME As String = "[gl].[getAccountSalesQuoteHistoryLines]"

                Public Class PARAMETERS
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class

        End Class

        ''' <summary>
        ''' TABLE_NAME values are already bracketed and schema-qualified, so they can go into SQL
        ''' text as they stand. FIELDS values are bare column names with no brackets.
        ''' </summary>
        Public Class TABLES

            ''' <summary>
            ''' The five segment columns are "Segment1" to "Segment5". VIEWS.ACCOUNT_EXPANDED
            ''' repeats them with matching "Code" and "Description" columns, such as Segment1Code
            ''' and Segment1Description.
            ''' </summary>
            Public Class ACCOUNT

                Public Const TABLE_NAME As String = "[gl].[Account]"

                Public Class FIELDS

                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const SEGMENT1 As String = "Segment1"
                    Public Const SEGMENT2 As String = "Segment2"
                    Public Const SEGMENT3 As String = "Segment3"
                    Public Const SEGMENT4 As String = "Segment4"
                    Public Const SEGMENT5 As String = "Segment5"
                    Public Const ALTERNATIVE_CODE As String = "AlternativeCode"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const ALLOW_JOURNAL As String = "AllowJournal"
                    Public Const ALLOW_AUTO_POSTING As String = "AllowAutoPosting"
                    Public Const ALLOW_PURCHASES As String = "AllowPurchases"
                    Public Const ALLOW_SALES As String = "AllowSales"
                    Public Const ALLOW_JOBS As String = "AllowJobs"
                    Public Const ALLOW_SERVICE As String = "AllowService"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const NOTES As String = "Notes"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    ''' <summary>
                    ''' "RecordStamp" is listed in most TABLES classes. None of the PARAMETERS
                    ''' classes in this file sends it.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class

            ''' <summary>
            ''' These are the columns behind MERGE_ACCOUNT_BUDGET_CONVERSION's parameters, which
            ''' match every column here except AccountBudgetId and RecordStamp.
            ''' </summary>
            Public Class ACCOUNT_BUDGET

                Public Const TABLE_NAME As String = "[gl].[AccountBudget]"

                Public Class FIELDS
                    Public Const ACCOUNT_BUDGET_ID As String = "AccountBudgetId"
                    Public Const PERIOD_ID As String = "PeriodId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const BUDGET_TYPE_ID As String = "BudgetTypeId"
                    Public Const BUDGET_VALUE As String = "BudgetValue"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class

            ''' <summary>
            ''' "ObjectId" is also the only column named for PROJECT_EXTENDED_PROPERTY, and it is
            ''' the first column of VIEWS.ACCOUNT_ANALYTIC. Each is its own constant.
            ''' </summary>
            Public Class ACCOUNT_EXTENDED_PROPERTY

                Public Const TABLE_NAME As String = "[gl].[AccountExtendedProperty]"

                Public Class FIELDS
                    ''' <summary>
                    ''' Only the ObjectId column is named for this table, so its other columns
                    ''' cannot be reached through these constants.
                    ''' </summary>
                    Public Const OBJECT_ID As String = "ObjectId"

                End Class

            End Class

            Public Class PROJECT_EXTENDED_PROPERTY

                Public Const TABLE_NAME As String = "[gl].[ProjectExtendedProperty]"

                Public Class FIELDS
                    Public Const OBJECT_ID As String = "ObjectId"
                End Class

            End Class

            Public Class ACCOUNT_MOVEMENT


                Public Const TABLE_NAME As String = "[gl].[AccountMovement]"

                Public Class FIELDS
                    Public Const ACCOUNT_MOVEMENT_ID As String = "AccountMovementId"
                    Public Const PERIOD_ID As String = "PeriodId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class

            ''' <summary>
            ''' BaseAccountTypeId here has the same text as the first column constant of
            ''' BASE_ACCOUNT_TYPE, and IsBank appears again in several views. Each class holds its
            ''' own copy of these names.
            ''' </summary>
            Public Class ACCOUNT_TYPE

                Public Const TABLE_NAME As String = "[gl].[AccountType]"

                Public Class FIELDS
                    Public Const ACCOUNT_TYPE_ID As String = "AccountTypeId"
                    Public Const NAME As String = "Name"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const BASE_ACCOUNT_TYPE_ID As String = "BaseAccountTypeId"
                    Public Const IS_BANK As String = "IsBank"
                    Public Const IS_BASE As String = "IsBase"
                    ''' <summary>
                    ''' ORDER is a reserved word in T-SQL, so any SQL text built from this column
                    ''' name must quote it as [Order]. The value itself holds no brackets.
                    ''' </summary>
                    Public Const ORDER As String = "Order"

                End Class

            End Class


            Public Class BANK_ACCOUNT

                Public Const TABLE_NAME As String = "[gl].[BankAccount]"

                Public Class FIELDS
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const BANK_BRANCH_NUMBER As String = "BankBranchNumber"
                    Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                    Public Const ACCOUNT_NAME As String = "AccountName"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const CURRENCY_VALUATION_METHOD_ID As String = "CurrencyValuationMethodId"
                    Public Const BANK_NAME As String = "BankName"
                    Public Const BRANCH_NAME As String = "BranchName"
                    Public Const BANK_SHORT_CODE As String = "BankShortCode"
                    Public Const BANK_LAYOUT_ID As String = "BankLayoutId"
                    Public Const BANK_USER_NUMBER As String = "BankUserNumber"
                    Public Const IBAN As String = "IBAN"
                    Public Const SWIFT As String = "SWIFT"


                End Class

            End Class

            ''' <summary>
            ''' Its flags IsProfitAndLoss and IsCreditType appear again under VIEWS.ACCOUNT_EXPANDED
            ''' and VIEWS.ACCOUNT_EXPORT as separate constants.
            ''' </summary>
            Public Class BASE_ACCOUNT_TYPE

                Public Const TABLE_NAME As String = "[gl].[BaseAccountType]"

                Public Class FIELDS
                    Public Const BASE_ACCOUNT_TYPE_ID As String = "BaseAccountTypeId"
                    Public Const NAME As String = "Name"
                    Public Const IS_PROFIT_AND_LOSS As String = "IsProfitAndLoss"
                    Public Const IS_CREDIT_TYPE As String = "IsCreditType"
                End Class

            End Class

            ''' <summary>
            ''' The four gain and loss columns end in "AccountId". VIEWS.CURRENCY_EXPANDED has no
            ''' such Id columns and instead exposes a Code and a Description for each of the four
            ''' accounts.
            ''' </summary>
            Public Class CURRENCY

                Public Const TABLE_NAME As String = "[gl].[Currency]"

                Public Class FIELDS
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const SYMBOL As String = "Symbol"
                    Public Const DECIMALS As String = "Decimals"
                    Public Const MAJOR_UNIT As String = "MajorUnit"
                    Public Const MINOR_UNIT As String = "MinorUnit"
                    Public Const DECIMAL_SEPARATOR As String = "DecimalSeparator"
                    Public Const THOUSAND_SEPARATOR As String = "ThousandSeparator"
                    Public Const UNREALISED_GAIN_ACCOUNT_ID As String = "UnrealisedGainAccountId"
                    Public Const UNREALISED_LOSS_ACCOUNT_ID As String = "UnrealisedLossAccountId"
                    Public Const REALISED_GAIN_ACCOUNT_ID As String = "RealisedGainAccountId"
                    Public Const REALISED_LOSS_ACCOUNT_ID As String = "RealisedLossAccountId"
                    Public Const IS_BASE As String = "IsBase"
                    Public Const BUY_RATE As String = "BuyRate"
                    Public Const SELL_RATE As String = "SellRate"
                    Public Const CASH_ROUNDING As String = "CashRounding"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class

            ''' <summary>
            ''' This table names its audit columns ModifiedBy and ModifiedOn, not the LastModifiedBy
            ''' and LastModifiedOn pair used by most other tables here.
            ''' </summary>
            Public Class CURRENCY_EXCHANGE_RATE_HISTORY

                Public Const TABLE_NAME As String = "[gl].[CurrencyExchangeRateHistory]"

                Public Class FIELDS
                    Public Const CURRENCY_EXCHANGE_RATE_HISTORY_ID As String = "CurrencyExchangeRateHistoryId"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const BUY_RATE As String = "BuyRate"
                    Public Const SELL_RATE As String = "SellRate"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const MODIFIED_BY As String = "ModifiedBy"
                    Public Const MODIFIED_ON As String = "ModifiedOn"
                End Class

            End Class

            ''' <summary>
            ''' The table is keyed by OptionKey, with one OptionValue per row.
            ''' VIEWS.DEFAULTS_EXPANDED exposes settings as separate named columns instead, so one
            ''' setting is read differently from each.
            ''' </summary>
            Public Class DEFAULTS

                Public Const TABLE_NAME As String = "[gl].[Defaults]"

                Public Class FIELDS
                    Public Const OPTION_KEY As String = "OptionKey"
                    Public Const OPTION_VALUE As String = "OptionValue"
                    Public Const RECORD_STAMP As String = "RecordStamp"

                End Class

            End Class

            ''' <summary>
            ''' AuditNo and HasDocument are columns here but are not parameters of MERGE_JOURNAL.
            ''' </summary>
            Public Class JOURNAL

                Public Const TABLE_NAME As String = "[gl].[Journal]"

                Public Class FIELDS
                    Public Const JOURNAL_ID As String = "JournalId"
                    Public Const JOURNAL_NUMBER As String = "JournalNumber"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const COPY_PREVIOUS_LINES_DESCRIPTION As String = "CopyPreviousLinesDescription"
                    Public Const COPY_PREVIOUS_LINES_REFERENCE As String = "CopyPreviousLinesReference"
                    Public Const INCREMENT_REFERENCE As String = "IncrementReference"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    Public Const HAS_DOCUMENT As String = "HasDocument"
                End Class

            End Class


            ''' <summary>
            ''' All sixteen column constants here appear with the same text in
            ''' VIEWS.JOURNAL_LINE_EXPANDED.FIELDS, which adds six lookup columns.
            ''' </summary>
            Public Class JOURNAL_LINE

                Public Const TABLE_NAME As String = "[gl].[JournalLine]"

                Public Class FIELDS
                    Public Const JOURNAL_LINE_ID As String = "JournalLineId"
                    Public Const JOURNAL_ID As String = "JournalId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const REFERENCE As String = "Reference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const TAX As String = "Tax"
                    Public Const CASHBOOK_TAX_METHOD_ID As String = "CashbookTaxMethodId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const NOTES As String = "Notes"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class

            Public Class PERIOD

                Public Const TABLE_NAME As String = "[gl].[Period]"

                Public Class FIELDS
                    Public Const PERIOD_ID As String = "PeriodId"
                    Public Const YEAR_ID As String = "YearId"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const START_DATE As String = "StartDate"
                    Public Const END_DATE As String = "EndDate"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class

            ''' <summary>
            ''' Only four columns are named, and no RecordStamp.
            ''' </summary>
            Public Class PERIOD_ROLE

                Public Const TABLE_NAME As String = "[gl].[PeriodRole]"

                Public Class FIELDS
                    Public Const PERIOD_ROLE_ID As String = "PeriodRoleId"
                    Public Const PERIOD_ID As String = "PeriodId"
                    Public Const ROLE_ID As String = "RoleId"
                    Public Const IS_ALLOWED As String = "IsAllowed"
                End Class

            End Class


            Public Class PROJECT

                Public Const TABLE_NAME As String = "[gl].[Project]"

                Public Class FIELDS
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const CODE As String = "Code"
                    Public Const NAME As String = "Name"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const NOTES As String = "Notes"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const PARENT_PROJECT_ID As String = "ParentProjectId"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class

            ''' <summary>
            ''' ReportGroupingId is listed here, but neither MERGE_SEGMENT nor IMPORT_SEGMENT
            ''' declares a parameter for it.
            ''' </summary>
            Public Class SEGMENT

                Public Const TABLE_NAME As String = "[gl].[Segment]"

                Public Class FIELDS
                    Public Const SEGMENT_ID As String = "SegmentId"
                    Public Const SEGMENT_LEVEL_ID As String = "SegmentLevelId"
                    Public Const SEGMENT_CODE As String = "SegmentCode"
                    Public Const SEGMENT_DESCRIPTION As String = "SegmentDescription"
                    Public Const ACCOUNT_TYPE_ID As String = "AccountTypeId"
                    Public Const REPORT_GROUPING_ID As String = "ReportGroupingId"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class


            ''' <summary>
            ''' The columns carry no segment number (SegmentName, SegmentMask, SegmentRequired,
            ''' SortOrder). VIEWS.ACCOUNT_SETTINGS and UPDATE_ACCOUNT_SETTING use numbered names
            ''' such as Segment1Mask, so the two naming schemes cannot be swapped.
            ''' </summary>
            Public Class SEGMENT_LEVEL

                Public Const TABLE_NAME As String = "[gl].[SegmentLevel]"

                Public Class FIELDS
                    Public Const SEGMENT_LEVEL_ID As String = "SegmentLevelId"
                    Public Const SEGMENT_NAME As String = "SegmentName"
                    Public Const SEGMENT_MASK As String = "SegmentMask"
                    Public Const SEGMENT_REQUIRED As String = "SegmentRequired"
                    Public Const SEGMENT_SEPARATOR As String = "SegmentSeparator"
                    Public Const SORT_ORDER As String = "SortOrder"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class


            ''' <summary>
            ''' Every column here except CreatedBy, CreatedOn and RecordStamp has a matching
            ''' parameter in MERGE_STANDING_JOURNAL.
            ''' </summary>
            Public Class STANDING_JOURNAL

                Public Const TABLE_NAME As String = "[gl].[StandingJournal]"

                Public Class FIELDS
                    Public Const STANDING_JOURNAL_ID As String = "StandingJournalId"
                    Public Const STANDING_JOURNAL_NUMBER As String = "StandingJournalNumber"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const USER_ID As String = "UserId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const START_DATE As String = "StartDate"
                    Public Const NEXT_DUE_ON As String = "NextDueOn"
                    Public Const SCHEDULE_ID As String = "ScheduleId"
                    Public Const EXPIRY_METHOD_ID As String = "ExpiryMethodId"
                    Public Const EXPIRY_DATE As String = "ExpiryDate"
                    Public Const OCCURRENCES As String = "Occurrences"
                    Public Const REMAINING_OCCURRENCES As String = "RemainingOccurrences"
                    Public Const AUTOMATIC_REVERSAL As String = "AutomaticReversal"
                    Public Const COPY_PREVIOUS_LINES_DESCRIPTION As String = "CopyPreviousLinesDescription"
                    Public Const COPY_PREVIOUS_LINES_REFERENCE As String = "CopyPreviousLinesReference"
                    Public Const INCREMENT_REFERENCE As String = "IncrementReference"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class

            ''' <summary>
            ''' Apart from RecordStamp, each column has a matching MERGE_STANDING_JOURNAL_LINE
            ''' parameter.
            ''' </summary>
            Public Class STANDING_JOURNAL_LINE

                Public Const TABLE_NAME As String = "[gl].[StandingJournalLine]"

                Public Class FIELDS
                    Public Const STANDING_JOURNAL_LINE_ID As String = "StandingJournalLineId"
                    Public Const STANDING_JOURNAL_ID As String = "StandingJournalId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const REFERENCE As String = "Reference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const NOTES As String = "Notes"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class

            End Class

            ''' <summary>
            ''' Only two columns are named for this table: YearId and Description.
            ''' </summary>
            Public Class YEAR


                Public Const TABLE_NAME As String = "[gl].[Year]"

                Public Class FIELDS
                    Public Const YEAR_ID As String = "YearId"
                    Public Const DESCRIPTION As String = "Description"
                End Class

            End Class


        End Class


        ''' <summary>
        ''' VIEW_NAME uses the same bracketed two-part form as TABLE_NAME. A column that appears
        ''' both in a table and in a view is a separate constant in each class, so a database rename
        ''' must be edited in every class that names it.
        ''' </summary>
        Public Class VIEWS

            ''' <summary>
            ''' Its PERIOD and YEAR constants sit inside FIELDS, so they do not clash with the
            ''' TABLES.PERIOD and TABLES.YEAR classes. They hold "Period" and "Year", which are
            ''' separate columns from PeriodId and YearId.
            ''' </summary>
            Public Class ACCOUNT_ANALYTIC

                Public Const VIEW_NAME As String = "[gl].[AccountAnalytic]"

                Public Class FIELDS
                    Public Const OBJECT_ID As String = "ObjectId"
                    Public Const OBJECT_TYPE_ID As String = "ObjectTypeId"
                    Public Const TRANSACTION_ID As String = "TransactionId"
                    Public Const TRANSACTION_TYPE_ID As String = "TransactionTypeId"
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                    Public Const ACCOUNT_TYPE_NAME As String = "AccountTypeName"
                    Public Const ACCOUNT_TYPE_ORDER As String = "AccountTypeOrder"
                    Public Const PERIOD_ID As String = "PeriodId"
                    Public Const PERIOD As String = "Period"
                    Public Const YEAR_ID As String = "YearId"
                    Public Const YEAR As String = "Year"
                    Public Const BUDGET As String = "Budget"
                    Public Const MOVEMENT As String = "Movement"
                    Public Const BASE_TYPE As String = "BaseType"
                End Class

            End Class

            ''' <summary>
            ''' Each segment n appears as three columns: Segmentn, SegmentnCode and
            ''' SegmentnDescription. For n = 4 these are Segment4, Segment4Code and
            ''' Segment4Description. The view also carries bank, currency, tax code, sort code and
            ''' analysis code columns.
            ''' </summary>
            Public Class ACCOUNT_EXPANDED

                Public Const VIEW_NAME As String = "[gl].[AccountExpanded]"

                Public Class FIELDS
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const SEGMENT1 As String = "Segment1"
                    Public Const SEGMENT1_CODE As String = "Segment1Code"
                    Public Const SEGMENT1_DESCRIPTION As String = "Segment1Description"
                    Public Const SEGMENT2 As String = "Segment2"
                    Public Const SEGMENT2_CODE As String = "Segment2Code"
                    Public Const SEGMENT2_DESCRIPTION As String = "Segment2Description"
                    Public Const SEGMENT3 As String = "Segment3"
                    Public Const SEGMENT3_CODE As String = "Segment3Code"
                    Public Const SEGMENT3_DESCRIPTION As String = "Segment3Description"
                    Public Const SEGMENT4 As String = "Segment4"
                    Public Const SEGMENT4_CODE As String = "Segment4Code"
                    Public Const SEGMENT4_DESCRIPTION As String = "Segment4Description"
                    Public Const SEGMENT5 As String = "Segment5"
                    Public Const SEGMENT5_CODE As String = "Segment5Code"
                    Public Const SEGMENT5_DESCRIPTION As String = "Segment5Description"

                    Public Const ALTERNATIVE_CODE As String = "AlternativeCode"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const ALLOW_JOURNAL As String = "AllowJournal"
                    Public Const ALLOW_PURCHASES As String = "AllowPurchases"
                    Public Const ALLOW_SALES As String = "AllowSales"
                    Public Const ALLOW_JOBS As String = "AllowJobs"
                    Public Const ALLOW_SERVICE As String = "AllowService"
                    Public Const ALLOW_AUTO_POSTING As String = "AllowAutoPosting"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const NOTES As String = "Notes"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    Public Const ACCOUNT_TYPE_ID As String = "AccountTypeId"
                    ''' <summary>
                    ''' AccountCode is a view column. TABLES.ACCOUNT lists no column by that name.
                    ''' </summary>
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const IS_PROFIT_AND_LOSS As String = "IsProfitAndLoss"
                    Public Const IS_CREDIT_TYPE As String = "IsCreditType"
                    Public Const IS_BANK As String = "IsBank"
                    Public Const ACCOUNT_TYPE_NAME As String = "AccountTypeName"
                    Public Const BASE_ACCOUNT_TYPE_ID As String = "BaseAccountTypeId"
                    Public Const BRANCH_NAME As String = "BranchName"
                    Public Const BANK_USER_NUMBER As String = "BankUserNumber"
                    Public Const BASE_ACCOUNT_TYPE_NAME As String = "BaseAccountTypeName"
                    ''' <summary>
                    ''' The brackets only escape the VB identifier. The value is the same bare
                    ''' "Order" as in TABLES.ACCOUNT_TYPE and still needs quoting in SQL text.
                    ''' </summary>
                    Public Const [ORDER] As String = "Order"
                    Public Const BANK_BRANCH_NUMBER As String = "BankBranchNumber"
                    Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                    Public Const ACCOUNT_NAME As String = "AccountName"
                    Public Const BANK_SHORT_CODE As String = "BankShortCode"
                    Public Const BANK_NAME As String = "BankName"
                    Public Const BANK_LAYOUT_ID As String = "BankLayoutId"
                    Public Const IBAN As String = "IBAN"
                    Public Const SWIFT As String = "SWIFT"
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    Public Const CURRENCY_DESCRIPTION As String = "CurrencyDescription"
                    Public Const CURRENCY_VALUATION_METHOD As String = "CurrencyValuationMethod"
                    ''' <summary>
                    ''' Lookup codes here are named with a doubled "Code": TaxCodeCode and
                    ''' SortCodeCode. VIEWS.ACCOUNT_EXPORT uses TaxCode and SortCode for its code
                    ''' columns, so constants from one view will not find the other's columns.
                    ''' </summary>
                    Public Const TAX_CODE_CODE As String = "TaxCodeCode"
                    Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
                    Public Const SORT_CODE_CODE As String = "SortCodeCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    ''' <summary>
                    ''' The value is "AnalysisCode". VIEWS.JOURNAL_LINE_EXPANDED names its code
                    ''' column "AnalysisCodeCode", so the two views differ.
                    ''' </summary>
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    ''' <summary>
                    ''' CurrencyId and CurrencyValuationMethodId come last in this class. The order
                    ''' of the constants does not affect anything, since each is looked up by name.
                    ''' </summary>
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const CURRENCY_VALUATION_METHOD_ID As String = "CurrencyValuationMethodId"
                End Class

            End Class

            ''' <summary>
            ''' All sixteen columns of TABLES.JOURNAL_LINE appear here with the same text. Six
            ''' lookup columns follow: analysis code, project code, project description, project
            ''' name and cashbook tax method.
            ''' </summary>
            Public Class JOURNAL_LINE_EXPANDED

                Public Const VIEW_NAME As String = "[gl].[JournalLineExpanded]"

                Public Class FIELDS

                    Public Const JOURNAL_LINE_ID As String = "JournalLineId"
                    Public Const JOURNAL_ID As String = "JournalId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const REFERENCE As String = "Reference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const TAX_CODE_ID As String = "TaxCodeId"
                    Public Const TAX As String = "Tax"
                    Public Const CASHBOOK_TAX_METHOD_ID As String = "CashbookTaxMethodId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    Public Const NOTES As String = "Notes"
                    ''' <summary>
                    ''' The value is "AnalysisCodeCode", with the doubled "Code" this view uses for
                    ''' its lookup code.
                    ''' </summary>
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const PROJECT_NAME As String = "ProjectName"
                    Public Const CASHBOOK_TAX_METHOD As String = "CashbookTaxMethod"

                End Class

            End Class

            ''' <summary>
            ''' It has only Description columns for the five segments (Segment1Description to
            ''' Segment5Description), not the Segmentn key or code columns that ACCOUNT_EXPANDED
            ''' has.
            ''' </summary>
            Public Class ACCOUNT_EXPORT

                Public Const VIEW_NAME As String = "[gl].[AccountExport]"

                Public Class FIELDS
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const ALTERNATIVE_CODE As String = "AlternativeCode"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const ALLOW_JOURNAL As String = "AllowJournal"
                    Public Const ALLOW_PURCHASES As String = "AllowPurchases"
                    Public Const ALLOW_SALES As String = "AllowSales"
                    Public Const ALLOW_AUTO_POSTING As String = "AllowAutoPosting"
                    Public Const ALLOW_JOBS As String = "AllowJobs"
                    Public Const ALLOW_SERVICE As String = "AllowService"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const NOTES As String = "Notes"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const IS_PROFIT_AND_LOSS As String = "IsProfitAndLoss"
                    Public Const IS_CREDIT_TYPE As String = "IsCreditType"
                    Public Const IS_BANK As String = "IsBank"
                    Public Const ACCOUNT_TYPE_NAME As String = "AccountTypeName"
                    Public Const BASE_ACCOUNT_TYPE_ID As String = "BaseAccountTypeId"
                    Public Const BASE_ACCOUNT_TYPE_NAME As String = "BaseAccountTypeName"
                    ''' <summary>
                    ''' The brackets only escape the VB identifier. The value is the bare "Order"
                    ''' and still needs quoting in SQL text.
                    ''' </summary>
                    Public Const [ORDER] As String = "Order"
                    ''' <summary>
                    ''' The value is "TaxCode". ACCOUNT_EXPANDED names its tax code column
                    ''' "TaxCodeCode".
                    ''' </summary>
                    Public Const TAX_CODE As String = "TaxCode"
                    Public Const TAX_CODE_DESCRIPTION As String = "TaxCodeDescription"
                    Public Const SEGMENT1_DESCRIPTION As String = "Segment1Description"
                    Public Const SEGMENT2_DESCRIPTION As String = "Segment2Description"
                    Public Const SEGMENT3_DESCRIPTION As String = "Segment3Description"
                    Public Const SEGMENT4_DESCRIPTION As String = "Segment4Description"
                    Public Const SEGMENT5_DESCRIPTION As String = "Segment5Description"
                    Public Const ACCOUNT_NAME As String = "AccountName"
                    Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                    Public Const BANK_NAME As String = "BankName"
                    Public Const BRANCH_NAME As String = "BranchName"
                    Public Const BANK_BRANCH_NUMBER As String = "BankBranchNumber"
                    ''' <summary>
                    ''' The value is "SortCode". ACCOUNT_EXPANDED names its sort code column
                    ''' "SortCodeCode".
                    ''' </summary>
                    Public Const SORT_CODE As String = "SortCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    Public Const CURRENCY_CODE As String = "CurrencyCode"
                    Public Const BANK_SHORT_CODE As String = "BankShortCode"
                    Public Const CURRENCY_VALUATION_METHOD As String = "CurrencyValuationMethod"
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    Public Const IBAN As String = "IBAN"
                    Public Const SWIFT As String = "SWIFT"
                    Public Const BANK_USER_NUMBER As String = "BankUserNumber"

                End Class

            End Class


            ''' <summary>
            ''' It has the same columns as VIEWS.PROJECT_EXPANDED except ParentProjectId. The parent
            ''' is given only through ParentCode and ParentDescription.
            ''' </summary>
            Public Class PROJECT_EXPORT

                Public Const VIEW_NAME As String = "[gl].[ProjectExport]"

                Public Class FIELDS
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const NAME As String = "Name"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const PARENT_CODE As String = "ParentCode"
                    Public Const PARENT_DESCRIPTION As String = "ParentDescription"
                    Public Const NOTES As String = "Notes"
                End Class

            End Class

            ''' <summary>
            ''' SegmentLevel and AccountType here have no "Id" suffix, unlike the SegmentLevelId and
            ''' AccountTypeId columns of TABLES.SEGMENT.
            ''' </summary>
            Public Class SEGMENT_EXPORT

                Public Const VIEW_NAME As String = "[gl].[SegmentExport]"

                Public Class FIELDS
                    Public Const SEGMENT_ID As String = "SegmentId"
                    Public Const SEGMENT_CODE As String = "SegmentCode"
                    Public Const SEGMENT_DESCRIPTION As String = "SegmentDescription"
                    Public Const SEGMENT_LEVEL As String = "SegmentLevel"
                    Public Const ACCOUNT_TYPE As String = "AccountType"
                    Public Const IS_ACTIVE As String = "IsActive"
                End Class

            End Class

            Public Class ACCOUNT_SETTINGS

                Public Const VIEW_NAME As String = "[gl].[AccountSettings]"

                Public Class FIELDS
                    Public Const SEGMENT_SEPARATOR As String = "SegmentSeparator"
                    Public Const SEGMENT1_DESCRIPTION As String = "Segment1Description"
                    Public Const SEGMENT1_MASK As String = "Segment1Mask"
                    Public Const SEGMENT1_REQUIRED As String = "Segment1Required"
                    Public Const SEGMENT1_SORT_ORDER As String = "Segment1SortOrder"
                    Public Const SEGMENT2_DESCRIPTION As String = "Segment2Description"
                    Public Const SEGMENT2_MASK As String = "Segment2Mask"
                    Public Const SEGMENT2_REQUIRED As String = "Segment2Required"
                    Public Const SEGMENT2_SORT_ORDER As String = "Segment2SortOrder"
                    Public Const SEGMENT3_DESCRIPTION As String = "Segment3Description"
                    Public Const SEGMENT3_MASK As String = "Segment3Mask"
                    Public Const SEGMENT3_REQUIRED As String = "Segment3Required"
                    Public Const SEGMENT3_SORT_ORDER As String = "Segment3SortOrder"
                    Public Const SEGMENT4_DESCRIPTION As String = "Segment4Description"
                    Public Const SEGMENT4_MASK As String = "Segment4Mask"
                    Public Const SEGMENT4_REQUIRED As String = "Segment4Required"
                    Public Const SEGMENT4_SORT_ORDER As String = "Segment4SortOrder"
                    Public Const SEGMENT5_DESCRIPTION As String = "Segment5Description"
                    Public Const SEGMENT5_MASK As String = "Segment5Mask"
                    Public Const SEGMENT5_REQUIRED As String = "Segment5Required"
                    Public Const SEGMENT5_SORT_ORDER As String = "Segment5SortOrder"
                End Class

            End Class


            ''' <summary>
            ''' Most of its columns share their text with TABLES.BANK_ACCOUNT. It adds others such
            ''' as IsCreditCard, FileName, ExchangeRate, CurrencyDecimals and ReminderCount, plus
            ''' the four gain and loss account IDs from TABLES.CURRENCY.
            ''' </summary>
            Public Class BANK_EXPANDED

                Public Const VIEW_NAME As String = "[gl].[BankExpanded]"

                Public Class FIELDS

                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const BANK_NAME As String = "BankName"
                    Public Const BRANCH_NAME As String = "BranchName"
                    Public Const BANK_BRANCH_NUMBER As String = "BankBranchNumber"
                    Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                    Public Const ACCOUNT_NAME As String = "AccountName"
                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const CURRENCY_VALUATION_METHOD_ID As String = "CurrencyValuationMethodId"
                    Public Const IS_CREDIT_CARD As String = "IsCreditCard"
                    Public Const IS_BANK As String = "IsBank"
                    Public Const BANK_LAYOUT_ID As String = "BankLayoutId"
                    Public Const FILE_NAME As String = "FileName"
                    Public Const BANK_SHORT_CODE As String = "BankShortCode"
                    Public Const BANK_USER_NUMBER As String = "BankUserNumber"

                    Public Const IS_BASE_CURRENCY As String = "IsBaseCurrency"
                    Public Const EXCHANGE_RATE As String = "ExchangeRate"
                    Public Const CURRENCY_DECIMALS As String = "CurrencyDecimals"
                    Public Const REALISED_GAIN_ACCOUNT_ID As String = "RealisedGainAccountId"
                    Public Const REALISED_LOSS_ACCOUNT_ID As String = "RealisedLossAccountId"
                    Public Const UNREALISED_GAIN_ACCOUNT_ID As String = "UnrealisedGainAccountId"
                    Public Const UNREALISED_LOSS_ACCOUNT_ID As String = "UnrealisedLossAccountId"
                    Public Const NOTES As String = "Notes"
                    Public Const REMINDER_COUNT As String = "ReminderCount"


                End Class

            End Class

            ''' <summary>
            ''' Gain and loss accounts appear here as Code and Description pairs, such as
            ''' UnrealisedGainAccountCode. The AccountId forms are held by TABLES.CURRENCY and
            ''' VIEWS.BANK_EXPANDED.
            ''' </summary>
            Public Class CURRENCY_EXPANDED

                Public Const VIEW_NAME As String = "[gl].[CurrencyExpanded]"

                Public Class FIELDS

                    Public Const CURRENCY_ID As String = "CurrencyId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const SYMBOL As String = "Symbol"
                    Public Const DECIMALS As String = "Decimals"
                    Public Const MAJOR_UNIT As String = "MajorUnit"
                    Public Const MINOR_UNIT As String = "MinorUnit"
                    Public Const DECIMAL_SEPARATOR As String = "DecimalSeparator"
                    Public Const THOUSAND_SEPARATOR As String = "ThousandSeparator"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const UNREALISED_GAIN_ACCOUNT_CODE As String = "UnrealisedGainAccountCode"
                    Public Const UNREALISED_GAIN_ACCOUNT_DESCRIPTION As String = "UnrealisedGainAccountDescription"
                    Public Const UNREALISED_LOSS_ACCOUNT_CODE As String = "UnrealisedLossAccountCode"
                    Public Const UNREALISED_LOSS_ACCOUNT_DESCRIPTION As String = "UnrealisedLossAccountDescription"
                    Public Const REALISED_GAIN_ACCOUNT_CODE As String = "RealisedGainAccountCode"
                    Public Const REALISED_GAIN_ACCOUNT_DESCRIPTION As String = "RealisedGainAccountDescription"
                    Public Const REALISED_LOSS_ACCOUNT_CODE As String = "RealisedLossAccountCode"
                    Public Const REALISED_LOSS_ACCOUNT_DESCRIPTION As String = "RealisedLossAccountDescription"
                    Public Const BUY_RATE As String = "BuyRate"
                    Public Const SELL_RATE As String = "SellRate"

                End Class

            End Class


            ''' <summary>
            ''' Each setting here is its own column. TABLES.DEFAULTS holds settings as OptionKey and
            ''' OptionValue rows, and MERGE_DEFAULT writes them one pair at a time.
            ''' </summary>
            Public Class DEFAULTS_EXPANDED

                Public Const VIEW_NAME As String = "[gl].[DefaultsExpanded]"

                Public Class FIELDS

                    Public Const TAXABLE_TAX_CODE_ID As String = "TaxableTaxCodeId"
                    Public Const NON_TAXABLE_TAX_CODE_ID As String = "NonTaxableTaxCodeId"
                    Public Const PROJECT_LEVEL As String = "ProjectLevel"
                    Public Const FORCE_PROJECT As String = "ForceProject"
                    Public Const ANALYSIS_CODE_LEVEL As String = "AnalysisCodeLevel"
                    Public Const FORCE_ANALYSIS_CODE As String = "ForceAnalysisCode"
                    Public Const SHOW_AUTO_POSTING_SCREEN As String = "ShowAutoPostingScreen"
                    Public Const USE_CASH_ACCOUNTING As String = "UseCashAccounting"
                    Public Const RETRIEVE_DATE As String = "RetrieveDate"
                    Public Const TAX_ON_DEBIT_CONTROL As String = "TaxOnDebitControl"
                    Public Const TAX_ON_CREDIT_CONTROL As String = "TaxOnCreditControl"

                End Class

            End Class

            ''' <summary>
            ''' It is the only view here that exposes ParentProjectId together with ParentCode and
            ''' ParentDescription.
            ''' </summary>
            Public Class PROJECT_EXPANDED

                Public Const VIEW_NAME As String = "[gl].[ProjectExpanded]"

                Public Class FIELDS

                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const PARENT_PROJECT_ID As String = "ParentProjectId"
                    Public Const NAME As String = "Name"
                    Public Const IS_ACTIVE As String = "IsActive"
                    ''' <summary>
                    ''' VB identifiers ignore case, so this member is also reached as NOTES, and its
                    ''' value matches the Notes columns of the other classes.
                    ''' </summary>
                    Public Const Notes As String = "Notes"
                    ''' <summary>
                    ''' ParentCode and ParentDescription here have the same text as in
                    ''' VIEWS.PROJECT_EXPORT but are separate constants.
                    ''' </summary>
                    Public Const PARENT_CODE As String = "ParentCode"
                    Public Const PARENT_DESCRIPTION As String = "ParentDescription"

                End Class

            End Class


        End Class


    End Class


End Namespace
