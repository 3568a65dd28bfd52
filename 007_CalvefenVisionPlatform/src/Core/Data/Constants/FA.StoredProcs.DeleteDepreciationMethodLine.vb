' Names the procedure that deletes one line of a depreciation method, keyed by the line's own id
' rather than by the parent method id.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_DEPRECIATION_METHOD_LINE
                Public Const ROUTINE_NAME As String = "[fa].[deleteDepreciationMethodLine]"

                Public Class PARAMETERS
                    Public Const DEPRECIATION_METHOD_LINE_ID As String = "@DepreciationMethodLineId"
                End Class

            End Class
        End Class
    End Class
End Namespace
