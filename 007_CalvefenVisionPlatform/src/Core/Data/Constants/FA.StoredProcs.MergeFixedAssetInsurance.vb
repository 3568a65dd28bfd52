' Names the procedure that merges one asset-to-insurance row. Its four parameters match the four
' FixedAssetInsurance columns with "@" added, and it takes no audit or application key values.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_FIXED_ASSET_INSURANCE
                Public Const ROUTINE_NAME As String = "[fa].[mergeFixedAssetInsurance]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_INSURANCE_ID As String = "@FixedAssetInsuranceId"
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const INSURANCE_ID As String = "@InsuranceId"
                    Public Const INSURED_AMOUNT As String = "@InsuredAmount"
                End Class

            End Class
        End Class
    End Class
End Namespace
