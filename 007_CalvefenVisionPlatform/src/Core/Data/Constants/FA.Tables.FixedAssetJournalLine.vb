' Names the fixed asset journal line table and its seventeen columns: parent journal, transaction
' date, asset, account, depreciation book, posting method and ledger take-up. The rest are line
' number, reference, description, debit, credit, project, analysis code, notes and record stamp.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            Public Class FIXED_ASSET_JOURNAL_LINE
                Public Const TABLE_NAME As String = "[fa].[FixedAssetJournalLine]"

                Public Class FIELDS
                    Public Const FIXED_ASSET_JOURNAL_LINE_ID As String = "FixedAssetJournalLineId"
                    Public Const FIXED_ASSET_JOURNAL_ID As String = "FixedAssetJournalId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const DEPRECIATION_BOOK_ID As String = "DepreciationBookId"
                    ''' <summary>
                    ''' The expanded view adds the posting method's text as FixedAssetPostingMethod,
                    ''' alongside this id column.
                    ''' </summary>
                    Public Const FIXED_ASSET_POSTING_METHOD_ID As String = "FixedAssetPostingMethodId"
                    Public Const GENERAL_LEDGER_TAKE_UP As String = "GeneralLedgerTakeUp"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const REFERENCE As String = "Reference"
                    Public Const DESCRIPTION As String = "Description"
                    ''' <summary>
                    ''' Debit and Credit are separate columns, and the expanded journal line view
                    ''' exposes both under the same names.
                    ''' </summary>
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const NOTES As String = "Notes"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class
        End Class
    End Class
End Namespace
