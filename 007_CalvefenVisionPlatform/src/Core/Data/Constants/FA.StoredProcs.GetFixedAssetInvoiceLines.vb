' Names the invoice line procedure for an asset and its asset id, start date and end date
' parameters. These are spelled identically to those of the delivery, order and requisition line
' procedures.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class GET_FIXED_ASSET_INVOICE_LINES
                Public Const ROUTINE_NAME As String = "[fa].[getFixedAssetInvoiceLines]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class
        End Class
    End Class
End Namespace
