' Names the procedure that merges one line of a depreciation run: its run, asset, line number,
' start and transaction dates, and description. It also takes the percentage, amount, amount per
' unit, units, frequency, method, analysis code, project, notes and application key.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_DEPRECIATION_RUN_LINE
                Public Const ROUTINE_NAME As String = "[fa].[mergeDepreciationRunLine]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' Every parameter except the application key has a matching column in the run
                    ''' line table, and that table's only column without a parameter is RecordStamp.
                    ''' No last-modified values are taken.
                    ''' </summary>
                    Public Const DEPRECIATION_RUN_LINE_ID As String = "@DepreciationRunLineId"
                    Public Const DEPRECIATION_RUN_ID As String = "@DepreciationRunId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const LINE_NO As String = "@LineNo"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const DEPRECIATION_PERCENTAGE As String = "@DepreciationPercentage"
                    Public Const AMOUNT As String = "@Amount"
                    Public Const AMOUNT_PER_UNIT As String = "@AmountPerUnit"
                    Public Const UNITS As String = "@Units"
                    Public Const DEPRECIATION_FREQUENCY_ID As String = "@DepreciationFrequencyId"
                    Public Const DEPRECIATION_METHOD_ID As String = "@DepreciationMethodId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const NOTES As String = "@Notes"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
