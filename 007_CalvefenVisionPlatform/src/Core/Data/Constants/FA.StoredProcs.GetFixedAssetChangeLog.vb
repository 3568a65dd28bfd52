' Names the change-log procedure and its single parameter, a primary key value passed as
' "@PKValue" rather than as a named asset id.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class GET_FIXED_ASSET_CHANGE_LOG
                Public Const ROUTINE_NAME As String = "[fa].[getFixedAssetChangeLog]"

                Public Class PARAMETERS
                    Public Const PK_VALUE As String = "@PKValue"
                End Class

            End Class
        End Class
    End Class
End Namespace
