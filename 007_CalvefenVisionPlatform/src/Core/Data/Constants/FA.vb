' Adds to FA.FUNCTIONS the name of a depreciation record routine and its six parameters: asset,
' book, transaction date, a first write-off value, accumulated depreciation and a partial flag.
' Partial classes merge it with the other FUNCTIONS entry regardless of the file name.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class FUNCTIONS
            Public Class CALCULATE_FIXED_ASSET_BOOK_DEPRECIATION_RECORD
                Public Const ROUTINE_NAME As String = "[fa].[calculateFixedAssetBookDepreciationRecord]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const DEPRECIATION_BOOK_ID As String = "@DepreciationBookId"
                    Public Const TRANSACTION_DATE As String = "@TransactionDate"
                    Public Const FIRST_WRITE_OFF As String = "@FirstWriteOff"
                    Public Const ACCUMULATED_DEPRECIATION As String = "@AccumulatedDepreciation"
                    Public Const IS_PARTIAL As String = "@IsPartial"
                End Class

            End Class
        End Class
    End Class
End Namespace
