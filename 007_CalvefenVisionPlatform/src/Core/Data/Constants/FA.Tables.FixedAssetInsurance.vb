' Names the table that ties an asset to an insurance policy with an insured amount. Its four
' columns match the merge procedure's parameters once "@" is added.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            Public Class FIXED_ASSET_INSURANCE
                Public Const TABLE_NAME As String = "[fa].[FixedAssetInsurance]"

                Public Class FIELDS
                    Public Const FIXED_ASSET_INSURANCE_ID As String = "FixedAssetInsuranceId"
                    Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                    Public Const INSURANCE_ID As String = "InsuranceId"
                    Public Const INSURED_AMOUNT As String = "InsuredAmount"
                End Class
            End Class
        End Class
    End Class
End Namespace
