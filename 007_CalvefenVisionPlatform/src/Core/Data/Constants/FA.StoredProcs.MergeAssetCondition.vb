' Names the procedure that merges an asset condition record and its seven parameters: id, code,
' description, active flag, the last-modified user and time, and an application key.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_ASSET_CONDITION
                Public Const ROUTINE_NAME As String = "[fa].[mergeAssetCondition]"

                Public Class PARAMETERS
                    Public Const ASSET_CONDITION_ID As String = "@AssetConditionId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    ''' <summary>
                    ''' No created-by or created-on parameter exists here, though the asset
                    ''' condition table constants list both columns.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
