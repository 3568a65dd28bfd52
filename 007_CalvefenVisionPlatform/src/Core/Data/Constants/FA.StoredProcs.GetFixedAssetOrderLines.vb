' Names the order line procedure and its three parameters. Code that adds an asset id and date
' range can serve this and the other line procedures, since the strings match.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class GET_FIXED_ASSET_ORDER_LINES
                Public Const ROUTINE_NAME As String = "[fa].[getFixedAssetOrderLines]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class
        End Class
    End Class
End Namespace
