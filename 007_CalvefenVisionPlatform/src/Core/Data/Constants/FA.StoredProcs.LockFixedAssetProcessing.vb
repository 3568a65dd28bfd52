' Names the procedure that locks assets for processing and its one parameter, "@FixedAssets". That
' plural name contrasts with the single-asset "@FixedAssetId" used elsewhere.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class LOCK_FIXED_ASSET_PROCESSING
                Public Const ROUTINE_NAME As String = "[fa].[lockFixedAssetProcessing]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSETS As String = "@FixedAssets"
                End Class

            End Class
        End Class
    End Class
End Namespace
