' Names the procedure that deletes one asset-to-book row, keyed by that row's own id rather than
' by the asset id and book id pair.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_FIXED_ASSET_DEPRECIATION_BOOK
                Public Const ROUTINE_NAME As String = "[fa].[deleteFixedAssetDepreciationBook]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_DEPRECIATION_BOOK_ID As String = "@FixedAssetDepreciationBookId"
                End Class

            End Class
        End Class
    End Class
End Namespace
