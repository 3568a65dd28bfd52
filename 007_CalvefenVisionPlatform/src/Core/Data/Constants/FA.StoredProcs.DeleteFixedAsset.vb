Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_FIXED_ASSET
                ''' <summary>
                ''' The name is schema-qualified and bracketed, as is every routine name in these
                ''' classes, so it can serve directly as command text.
                ''' </summary>
                Public Const ROUTINE_NAME As String = "[fa].[deleteFixedAsset]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' The asset id is the only parameter; its @ name matches MERGE_FIXED_ASSET's
                    ''' key parameter exactly.
                    ''' </summary>
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                End Class

            End Class
        End Class
    End Class
End Namespace
