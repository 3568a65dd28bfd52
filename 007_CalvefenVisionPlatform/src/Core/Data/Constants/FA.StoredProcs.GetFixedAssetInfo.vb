' Names the fixed asset info procedure, whose only parameter is a last retrieval date rather than
' an asset id.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class GET_FIXED_ASSET_INFO
                Public Const ROUTINE_NAME As String = "[fa].[getFixedAssetInfo]"

                Public Class PARAMETERS
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                End Class

            End Class
        End Class
    End Class
End Namespace
