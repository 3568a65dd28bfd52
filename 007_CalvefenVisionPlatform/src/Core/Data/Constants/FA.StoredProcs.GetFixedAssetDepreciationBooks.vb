' Names the procedure that reads the depreciation books for one asset. It takes only the asset id,
' with no date or book filter.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class GET_FIXED_ASSET_DEPRECIATION_BOOKS
                Public Const ROUTINE_NAME As String = "[fa].[getFixedAssetDepreciationBooks]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                End Class

            End Class
        End Class
    End Class
End Namespace
