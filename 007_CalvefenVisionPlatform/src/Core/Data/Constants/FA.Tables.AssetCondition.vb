' Names the asset condition table and its nine columns. The code, description, active flag, audit
' and record-stamp layout is shared with the asset type, custodian and maintenance type tables.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            Public Class ASSET_CONDITION
                Public Const TABLE_NAME As String = "[fa].[AssetCondition]"

                Public Class FIELDS
                    ''' <summary>
                    ''' The fixed asset table refers to this id through a column of the same name,
                    ''' AssetConditionId.
                    ''' </summary>
                    Public Const ASSET_CONDITION_ID As String = "AssetConditionId"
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
