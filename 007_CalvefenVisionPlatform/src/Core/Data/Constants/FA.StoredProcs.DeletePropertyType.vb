' Names the property type delete procedure and its one id parameter, which the property type merge
' routine also declares.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_PROPERTY_TYPE
                Public Const ROUTINE_NAME As String = "[fa].[deletePropertyType]"

                Public Class PARAMETERS
                    Public Const PROPERTY_TYPE_ID As String = "@PropertyTypeId"
                End Class

            End Class
        End Class
    End Class
End Namespace
