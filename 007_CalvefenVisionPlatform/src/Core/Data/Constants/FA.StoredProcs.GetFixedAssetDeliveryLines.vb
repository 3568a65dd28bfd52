' Names the procedure that lists delivery lines for an asset and its three parameters: the asset
' id and a start and end date. The order, invoice and requisition line procedures use the same
' trio of names.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class GET_FIXED_ASSET_DELIVERY_LINES
                Public Const ROUTINE_NAME As String = "[fa].[getFixedAssetDeliveryLines]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class
        End Class
    End Class
End Namespace
