' Names the depreciation run delete procedure, keyed by the run id alone; no parameter is listed
' for the run's lines.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_DEPRECIATION_RUN
                Public Const ROUTINE_NAME As String = "[fa].[deleteDepreciationRun]"

                Public Class PARAMETERS
                    Public Const DEPRECIATION_RUN_ID As String = "@DepreciationRunId"
                End Class

            End Class
        End Class
    End Class
End Namespace
