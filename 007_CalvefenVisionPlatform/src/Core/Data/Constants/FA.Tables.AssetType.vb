' Names the asset type table and its columns: id, code, description, active flag, the created and
' last-modified user and time, and a record stamp.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            Public Class ASSET_TYPE
                Public Const TABLE_NAME As String = "[fa].[AssetType]"

                Public Class FIELDS
                    ''' <summary>
                    ''' Views that join asset types expose their code and description as
                    ''' AssetTypeCode and AssetTypeDescription, not under these names.
                    ''' </summary>
                    Public Const ASSET_TYPE_ID As String = "AssetTypeId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class
        End Class
    End Class
End Namespace
