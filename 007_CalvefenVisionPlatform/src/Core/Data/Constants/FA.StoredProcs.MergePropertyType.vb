' Names the property type merge procedure and its seven parameters, laid out like the other simple
' lookup merges with only the id name changed.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_PROPERTY_TYPE
                Public Const ROUTINE_NAME As String = "[fa].[mergePropertyType]"

                Public Class PARAMETERS
                    Public Const PROPERTY_TYPE_ID As String = "@PropertyTypeId"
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
