' Names the fixed asset journal delete procedure, keyed by the journal id. Journal lines have
' their own delete procedure, keyed by line id.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_FIXED_ASSET_JOURNAL
                Public Const ROUTINE_NAME As String = "[fa].[deleteFixedAssetJournal]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_JOURNAL_ID As String = "@FixedAssetJournalId"
                End Class

            End Class
        End Class
    End Class
End Namespace
