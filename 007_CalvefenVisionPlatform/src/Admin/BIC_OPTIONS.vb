' Gathers the names the BIC options code uses: the system options table and its key and value
' columns, the merge procedure and its parameters, and the option key under which the repository
' path is stored.
Namespace Admin

Public Class BIC_OPTIONS

#Region "TABLES"

  Public class TABLES

    Public Class SYSTEM_OPTIONS

      Public Const TABLE_NAME As String = "[dbo].[SystemOptions]"

      Public Class FIELDS

        Public Const OPTION_KEY As String = "OptionKey"
        Public Const OPTION_VALUE As String = "OptionValue"

      End Class

    End Class

  End Class

#End Region

#Region "STORED_PROCS"

  Public Class STORED_PROCS

    Public Class MERGE_SYSTEM_OPTIONS

      Public Const ROUTINE_NAME As String = "[dbo].[MergeSystemOptions]"

      Public Class PARAMETERS

        Public Const OPTION_KEY As String = "@OptionKey"
        Public Const OPTION_VALUE As String = "@OptionValue"

      End Class

    End Class

  End Class

#End Region

  Public Const BIC_REPOSITORY_PATH As String = "BIC_REPOSITORY_PATH"

End Class

End Namespace
