' Names the maintenance type merge procedure. Its id, code, description and active flag map to
' MAINTENANCE_TYPE table columns by adding "@".
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_MAINTENANCE_TYPE
                Public Const ROUTINE_NAME As String = "[fa].[mergeMaintenanceType]"

                Public Class PARAMETERS
                    Public Const MAINTENANCE_TYPE_ID As String = "@MaintenanceTypeId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    ''' <summary>
                    ''' The table's CreatedBy, CreatedOn and RecordStamp columns have no parameter;
                    ''' only the last-modified pair is passed.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
