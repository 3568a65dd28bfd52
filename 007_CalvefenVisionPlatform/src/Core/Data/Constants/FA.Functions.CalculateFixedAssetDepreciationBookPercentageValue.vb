' Names a database routine grouped under FUNCTIONS and its three parameters: an asset, a
' depreciation book and a transaction date. Each name starts with the "@" that SQL Server
' parameter names carry.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class FUNCTIONS
            Public Class CALCULATE_FIXED_ASSET_DEPRECIATION_BOOK_PERCENTAGE_VALUE
                Public Const ROUTINE_NAME As String = "[fa].[calculateFixedAssetDepreciationBookPercentageValue]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const DEPRECIATION_BOOK_ID As String = "@DepreciationBookId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                End Class

            End Class
        End Class
    End Class
End Namespace
