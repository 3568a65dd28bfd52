' Names the procedure that deletes one asset insurance row by its own id, not by the asset id or
' insurance id that the row links.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_FIXED_ASSET_INSURANCE
                Public Const ROUTINE_NAME As String = "[fa].[deleteFixedAssetInsurance]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_INSURANCE_ID As String = "@FixedAssetInsuranceId"
                End Class

            End Class
        End Class
    End Class
End Namespace
