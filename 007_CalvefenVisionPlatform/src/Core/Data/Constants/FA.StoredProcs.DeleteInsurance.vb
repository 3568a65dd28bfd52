Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_INSURANCE
                Public Const ROUTINE_NAME As String = "[fa].[deleteInsurance]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' The insurance id is the only parameter; no application key or modifier name
                    ''' is passed, unlike the merge routines here.
                    ''' </summary>
                    Public Const INSURANCE_ID As String = "@InsuranceId"
                End Class

            End Class
        End Class
    End Class
End Namespace
