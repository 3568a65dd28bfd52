' Names the requisition line procedure for one asset over a date span. Its asset id, start date
' and end date parameter names are the same strings as in the sibling line procedures.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class GET_FIXED_ASSET_REQUISITION_LINES
                Public Const ROUTINE_NAME As String = "[fa].[getFixedAssetRequisitionLines]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const START_DATE As String = "@StartDate"
                    Public Const END_DATE As String = "@EndDate"
                End Class

            End Class
        End Class
    End Class
End Namespace
