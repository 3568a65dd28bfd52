' Names the stored procedure that computes book depreciation and its four parameters: the book id,
' the asset id, a date passed as "@DepreciationTo" and the "@IsPartial" flag. All four must be
' spelled exactly as here when added to a command.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class CALCULATE_FIXED_ASSET_BOOK_DEPRECIATION
                Public Const ROUTINE_NAME As String = "[fa].[calculateFixedAssetBookDepreciation]"

                Public Class PARAMETERS
                    Public Const DEPRECIATION_BOOK_ID As String = "@DepreciationBookId"
                    Public Const DEPRECIATION_TO As String = "@DepreciationTo"
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const IS_PARTIAL As String = "@IsPartial"
                End Class

            End Class
        End Class
    End Class
End Namespace
