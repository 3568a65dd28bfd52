' Names the fixed asset group delete procedure and its one parameter, "@FixedAssetGroupId", the
' same name the group merge routine uses for its id.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_FIXED_ASSET_GROUP
                Public Const ROUTINE_NAME As String = "[fa].[deleteFixedAssetGroup]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_GROUP_ID As String = "@FixedAssetGroupId"
                End Class

            End Class
        End Class
    End Class
End Namespace
