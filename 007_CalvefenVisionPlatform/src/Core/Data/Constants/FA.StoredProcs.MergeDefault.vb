' Names the procedure that stores one default setting as a key and value pair. It takes no id,
' audit or application key parameters.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_DEFAULT
                Public Const ROUTINE_NAME As String = "[fa].[mergeDefault]"

                Public Class PARAMETERS
                    Public Const OPTION_KEY As String = "@OptionKey"
                    Public Const OPTION_VALUE As String = "@OptionValue"
                End Class

            End Class
        End Class
    End Class
End Namespace
