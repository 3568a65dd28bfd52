' Names the asset type merge procedure. It has the same seven-parameter layout as the asset
' condition, custodian, insurance type, maintenance type and property type merges, differing only
' in the id name.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_ASSET_TYPE
                Public Const ROUTINE_NAME As String = "[fa].[mergeAssetType]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' Only this id differs from those sibling merges; the other six strings are
                    ''' identical across them.
                    ''' </summary>
                    Public Const ASSET_TYPE_ID As String = "@AssetTypeId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
