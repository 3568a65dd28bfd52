' Names the procedure that deletes an asset condition and its single parameter, the condition's
' id, written with the "@" prefix.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_ASSET_CONDITION
                Public Const ROUTINE_NAME As String = "[fa].[deleteAssetCondition]"

                Public Class PARAMETERS
                    Public Const ASSET_CONDITION_ID As String = "@AssetConditionId"
                End Class

            End Class
        End Class
    End Class
End Namespace
