' Names the procedure that deletes one journal line, keyed by "@FixedAssetJournalLineId" rather
' than by the parent journal id that the line merge routine also takes.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_FIXED_ASSET_JOURNAL_LINE
                Public Const ROUTINE_NAME As String = "[fa].[deleteFixedAssetJournalLine]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_JOURNAL_LINE_ID As String = "@FixedAssetJournalLineId"
                End Class

            End Class
        End Class
    End Class
End Namespace
