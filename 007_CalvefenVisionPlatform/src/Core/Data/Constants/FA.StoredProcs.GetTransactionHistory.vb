' Names the transaction history procedure and its four parameters: the asset id and date span
' shared with the line procedures, plus "@IsCompanyBook". That flag is stored per book in the
' DepreciationBook table's IsCompanyBook column.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class GET_TRANSACTION_HISTORY
                Public Const ROUTINE_NAME As String = "[fa].[getTransactionHistory]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                    Public Const IS_COMPANY_BOOK As String = "@IsCompanyBook"
                End Class

            End Class
        End Class
    End Class
End Namespace
