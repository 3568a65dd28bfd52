Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            ''' <summary>
            ''' A code table with the shared column set. FixedAsset and both asset views carry
            ''' PropertyTypeId.
            ''' </summary>
            Public Class PROPERTY_TYPE
                Public Const TABLE_NAME As String = "[fa].[PropertyType]"

                Public Class FIELDS
                    ''' <summary>
                    ''' PropertyTypeId with @ added is the parameter that both MERGE_FIXED_ASSET and
                    ''' IMPORT_FIXED_ASSET use for an asset's property type.
                    ''' </summary>
                    Public Const PROPERTY_TYPE_ID As String = "PropertyTypeId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    ''' <summary>
                    ''' As in the other code tables, none of the routines here takes a parameter
                    ''' named after RecordStamp.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class
        End Class
    End Class
End Namespace
