' Names a view that returns fixed asset journal lines with the code and text of their account,
' analysis code, project, posting method and depreciation book.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class VIEWS
            Public Class FIXED_ASSET_JOURNAL_LINE_EXPANDED
                Public Const VIEW_NAME As String = "[fa].[FixedAssetJournalLineExpanded]"

                Public Class FIELDS
                    ''' <summary>
                    ''' The first seventeen names are the journal line table's columns, but
                    ''' AccountId comes after the book and posting method ids here, so only the
                    ''' names, not the order, match the table.
                    ''' </summary>
                    Public Const FIXED_ASSET_JOURNAL_LINE_ID As String = "FixedAssetJournalLineId"
                    Public Const FIXED_ASSET_JOURNAL_ID As String = "FixedAssetJournalId"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                    Public Const DEPRECIATION_BOOK_ID As String = "DepreciationBookId"
                    Public Const FIXED_ASSET_POSTING_METHOD_ID As String = "FixedAssetPostingMethodId"
                    Public Const ACCOUNT_ID As String = "AccountId"
                    Public Const GENERAL_LEDGER_TAKE_UP As String = "GeneralLedgerTakeUp"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const REFERENCE As String = "Reference"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const DEBIT As String = "Debit"
                    Public Const CREDIT As String = "Credit"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const NOTES As String = "Notes"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    ''' <summary>
                    ''' The account has four text columns (code, name, number and description), more
                    ''' than any other joined record in these views.
                    ''' </summary>
                    Public Const ACCOUNT_CODE As String = "AccountCode"
                    Public Const ACCOUNT_NAME As String = "AccountName"
                    Public Const ACCOUNT_NUMBER As String = "AccountNumber"
                    Public Const ACCOUNT_DESCRIPTION As String = "AccountDescription"
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    ''' <summary>
                    ''' Project has a name as well as a code and description here, while the run
                    ''' line view exposes only code and description.
                    ''' </summary>
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    Public Const PROJECT_NAME As String = "ProjectName"
                    ''' <summary>
                    ''' FixedAssetPostingMethod is a single text column for the posting method, with
                    ''' no Code or Description suffix, unlike the book columns below.
                    ''' </summary>
                    Public Const FIXED_ASSET_POSTING_METHOD As String = "FixedAssetPostingMethod"
                    Public Const DEPRECIATION_BOOK_CODE As String = "DepreciationBookCode"
                    Public Const DEPRECIATION_BOOK_DESCRIPTION As String = "DepreciationBookDescription"
                End Class
            End Class
        End Class
    End Class
End Namespace
