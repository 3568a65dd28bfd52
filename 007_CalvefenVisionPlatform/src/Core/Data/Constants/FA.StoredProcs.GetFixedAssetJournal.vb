' Names the procedure that reads one fixed asset journal by its id, using the same
' "@FixedAssetJournalId" name as the journal merge and delete routines.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class GET_FIXED_ASSET_JOURNAL
                Public Const ROUTINE_NAME As String = "[fa].[getFixedAssetJournal]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_JOURNAL_ID As String = "@FixedAssetJournalId"
                End Class

            End Class
        End Class
    End Class
End Namespace
