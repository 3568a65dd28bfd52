' Names the depreciation method delete procedure and its single parameter, the method id, named
' like the DepreciationMethodId column with "@" in front.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_DEPRECIATION_METHOD
                Public Const ROUTINE_NAME As String = "[fa].[deleteDepreciationMethod]"

                Public Class PARAMETERS
                    Public Const DEPRECIATION_METHOD_ID As String = "@DepreciationMethodId"
                End Class

            End Class
        End Class
    End Class
End Namespace
