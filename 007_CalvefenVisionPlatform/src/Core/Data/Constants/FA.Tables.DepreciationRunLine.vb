' Names the depreciation run line table and its seventeen columns. Each row carries its run id and
' an asset id, together with dates, texts, percentage, amount, amount per unit, units, frequency,
' method, project, analysis code and a record stamp.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            Public Class DEPRECIATION_RUN_LINE
                Public Const TABLE_NAME As String = "[fa].[DepreciationRunLine]"

                Public Class FIELDS
                    ''' <summary>
                    ''' The DepreciationRunLineExpanded view repeats these seventeen names in the
                    ''' same order before its joined code and description columns, so either set of
                    ''' constants reads the shared columns.
                    ''' </summary>
                    Public Const DEPRECIATION_RUN_LINE_ID As String = "DepreciationRunLineId"
                    Public Const DEPRECIATION_RUN_ID As String = "DepreciationRunId"
                    Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const START_DATE As String = "StartDate"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const NOTES As String = "Notes"
                    Public Const DEPRECIATION_PERCENTAGE As String = "DepreciationPercentage"
                    Public Const AMOUNT As String = "Amount"
                    Public Const AMOUNT_PER_UNIT As String = "AmountPerUnit"
                    Public Const UNITS As String = "Units"
                    Public Const DEPRECIATION_FREQUENCY_ID As String = "DepreciationFrequencyId"
                    Public Const DEPRECIATION_METHOD_ID As String = "DepreciationMethodId"
                    ''' <summary>
                    ''' RecordStamp is the one column with no parameter in the run line merge.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class
        End Class
    End Class
End Namespace
