' Names the procedure that returns depreciation run history lines for one asset between a start
' and an end date. It also names four columns of the result it yields.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class GET_DEPRECIATION_RUN_HISTORY_LINES
                Public Const ROUTINE_NAME As String = "[fa].[getDepreciationRunHistoryLines]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

                ''' <summary>
                ''' Unlike the other procedure entries here, this one also lists result-set columns.
                ''' These names carry no "@" and are read from returned rows, not passed in.
                ''' </summary>
                Public Class FIELDS
                    Public Const DEPRECIATION_BOOK_ID As String = "DepreciationBookId"
                    Public Const DEPRECIATION_BOOK_CODE As String = "DepreciationBookCode"
                    Public Const DEPRECIATION_BOOK_DESCRIPTION As String = "DepreciationBookDescription"
                    Public Const HAS_DOCUMENT As String = "HasDocument"
                End Class

            End Class
        End Class
    End Class
End Namespace
