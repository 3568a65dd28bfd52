' Names the procedure that reads one depreciation run and its only parameter, the run id shared
' with the run's merge and delete routines.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class GET_DEPRECIATION_RUN
                Public Const ROUTINE_NAME As String = "[fa].[getDepreciationRun]"

                Public Class PARAMETERS
                    Public Const DEPRECIATION_RUN_ID As String = "@DepreciationRunId"
                End Class

            End Class
        End Class
    End Class
End Namespace
