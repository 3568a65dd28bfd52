' Names the asset type delete procedure and the only parameter listed for it, the asset type id
' "@AssetTypeId".
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_ASSET_TYPE
                Public Const ROUTINE_NAME As String = "[fa].[deleteAssetType]"

                Public Class PARAMETERS
                    Public Const ASSET_TYPE_ID As String = "@AssetTypeId"
                End Class

            End Class
        End Class
    End Class
End Namespace
