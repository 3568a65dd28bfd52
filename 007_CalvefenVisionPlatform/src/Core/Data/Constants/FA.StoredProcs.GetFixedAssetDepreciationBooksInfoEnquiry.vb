' Names the depreciation book enquiry procedure for an asset. Besides the asset id, it takes a
' date passed as "@SystemDate".
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class GET_FIXED_ASSET_DEPRECIATION_BOOKS_INFO_ENQUIRY
                Public Const ROUTINE_NAME As String = "[fa].[getFixedAssetDepreciationBooksInfoEnquiry]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const SYSTEM_DATE As String = "@SystemDate"
                End Class

            End Class
        End Class
    End Class
End Namespace
