' Names the fixed asset extended property table and the single column constant defined for it,
' ObjectId.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            Public Class FIXED_ASSET_EXTENDED_PROPERTY
                Public Const TABLE_NAME As String = "[fa].[FixedAssetExtendedProperty]"

                Public Class FIELDS
                    Public Const OBJECT_ID As String = "ObjectId"
                End Class
            End Class
        End Class
    End Class
End Namespace
