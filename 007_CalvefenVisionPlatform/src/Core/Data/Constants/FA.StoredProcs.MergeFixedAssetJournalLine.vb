' Names the procedure that merges one fixed asset journal line: its journal, transaction date,
' asset, account, depreciation book, posting method and ledger take-up value. It also takes the
' line number, reference, description, debit, credit, analysis code, project, notes and
' application key.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_FIXED_ASSET_JOURNAL_LINE
                Public Const ROUTINE_NAME As String = "[fa].[mergeFixedAssetJournalLine]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' Apart from the application key, every parameter is a journal line column
                    ''' with "@" added; RecordStamp is the only column left out.
                    ''' </summary>
                    Public Const FIXED_ASSET_JOURNAL_LINE_ID As String = "@FixedAssetJournalLineId"
                    Public Const FIXED_ASSET_JOURNAL_ID As String = "@FixedAssetJournalId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const ACCOUNT_ID As String = "@AccountId"
                    Public Const DEPRECIATION_BOOK_ID As String = "@DepreciationBookId"
                    Public Const FIXED_ASSET_POSTING_METHOD_ID As String = "@FixedAssetPostingMethodId"
                    Public Const GENERAL_LEDGER_TAKE_UP As String = "@GeneralLedgerTakeUp"
                    Public Const LINE_NO As String = "@LineNo"
                    Public Const REFERENCE As String = "@Reference"
                    Public Const DESCRIPTION As String = "@Description"
                    ''' <summary>
                    ''' Debit and credit are separate parameters, matching the separate Debit and
                    ''' Credit columns of the journal line table, rather than one signed amount.
                    ''' </summary>
                    Public Const DEBIT As String = "@Debit"
                    Public Const CREDIT As String = "@Credit"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const NOTES As String = "@Notes"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
