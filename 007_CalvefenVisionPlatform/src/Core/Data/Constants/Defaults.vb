' Names the defaults table and its key, value and record-stamp columns. MERGE_DEFAULT writes the
' same key and value through "@OptionKey" and "@OptionValue".
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            Public Class DEFAULTS
                Public Const TABLE_NAME As String = "[fa].[Defaults]"

                Public Class FIELDS
                    Public Const OPTION_KEY As String = "OptionKey"
                    Public Const OPTION_VALUE As String = "OptionValue"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class
        End Class
    End Class
End Namespace
