' Names the location delete procedure and its only listed parameter, the location id written as
' "@LocationId".
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_LOCATION
                Public Const ROUTINE_NAME As String = "[fa].[deleteLocation]"

                Public Class PARAMETERS
                    Public Const LOCATION_ID As String = "@LocationId"
                End Class

            End Class
        End Class
    End Class
End Namespace
