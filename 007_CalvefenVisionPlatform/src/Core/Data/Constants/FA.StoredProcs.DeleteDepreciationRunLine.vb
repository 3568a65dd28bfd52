' Names the procedure that deletes a single depreciation run line, identified by its own line id
' and not by the run it belongs to.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_DEPRECIATION_RUN_LINE
                Public Const ROUTINE_NAME As String = "[fa].[deleteDepreciationRunLine]"

                Public Class PARAMETERS
                    Public Const DEPRECIATION_RUN_LINE_ID As String = "@DepreciationRunLineId"
                End Class

            End Class
        End Class
    End Class
End Namespace
