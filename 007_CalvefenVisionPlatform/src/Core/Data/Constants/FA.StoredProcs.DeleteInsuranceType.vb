' Names the insurance type delete procedure and its single id parameter, the same name the
' insurance type merge routine uses.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_INSURANCE_TYPE
                Public Const ROUTINE_NAME As String = "[fa].[deleteInsuranceType]"

                Public Class PARAMETERS
                    Public Const INSURANCE_TYPE_ID As String = "@InsuranceTypeId"
                End Class

            End Class
        End Class
    End Class
End Namespace
