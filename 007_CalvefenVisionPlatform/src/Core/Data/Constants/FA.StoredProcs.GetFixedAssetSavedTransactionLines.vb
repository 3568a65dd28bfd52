' Names the procedure that lists saved transaction lines for an asset within a date span. It takes
' the asset id and the start and end dates under the shared parameter names.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class GET_FIXED_ASSET_SAVED_TRANSACTION_LINES
                Public Const ROUTINE_NAME As String = "[fa].[getFixedAssetSavedTransactionLines]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class
        End Class
    End Class
End Namespace
