' Names the custodian delete procedure and its id parameter, whose text matches the CustodianId
' column of the custodian table constants.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_CUSTODIAN
                Public Const ROUTINE_NAME As String = "[fa].[deleteCustodian]"

                Public Class PARAMETERS
                    Public Const CUSTODIAN_ID As String = "@CustodianId"
                End Class

            End Class
        End Class
    End Class
End Namespace
