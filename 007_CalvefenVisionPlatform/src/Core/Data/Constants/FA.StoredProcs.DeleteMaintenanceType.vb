' Names the maintenance type delete procedure and its single parameter, the type id, spelled the
' same as the matching merge routine's id parameter.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_MAINTENANCE_TYPE
                Public Const ROUTINE_NAME As String = "[fa].[deleteMaintenanceType]"

                Public Class PARAMETERS
                    Public Const MAINTENANCE_TYPE_ID As String = "@MaintenanceTypeId"
                End Class

            End Class
        End Class
    End Class
End Namespace
