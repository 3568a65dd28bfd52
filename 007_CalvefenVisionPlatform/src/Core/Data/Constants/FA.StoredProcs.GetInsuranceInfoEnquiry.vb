' Names the insurance enquiry procedure, which takes just the asset id, unlike the book enquiry,
' which also takes a system date.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class GET_INSURANCE_INFO_ENQUIRY
                Public Const ROUTINE_NAME As String = "[fa].[getInsuranceInfoEnquiry]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                End Class

            End Class
        End Class
    End Class
End Namespace
