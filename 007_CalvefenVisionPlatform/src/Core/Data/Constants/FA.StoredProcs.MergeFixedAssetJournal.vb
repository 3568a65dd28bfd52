' Names the journal header merge procedure: journal number, user, posted flag, description, and
' batch and sequence numbers. It also takes four options about copying values from previous lines
' and incrementing the reference, then the audit values and application key.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_FIXED_ASSET_JOURNAL
                Public Const ROUTINE_NAME As String = "[fa].[mergeFixedAssetJournal]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_JOURNAL_ID As String = "@FixedAssetJournalId"
                    ''' <summary>
                    ''' The journal table's AuditNo and created-by columns have no parameter here.
                    ''' </summary>
                    Public Const FIXED_ASSET_JOURNAL_NUMBER As String = "@FixedAssetJournalNumber"
                    Public Const USER_ID As String = "@UserId"
                    Public Const IS_POSTED As String = "@IsPosted"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    ''' <summary>
                    ''' These four options map to same-named journal table columns, so they are
                    ''' saved with the journal header.
                    ''' </summary>
                    Public Const COPY_PREVIOUS_LINES_DESCRIPTION As String = "@CopyPreviousLinesDescription"
                    Public Const COPY_PREVIOUS_LINES_REFERENCE As String = "@CopyPreviousLinesReference"
                    Public Const COPY_PREVIOUS_LINES_DATE As String = "@CopyPreviousLinesDate"
                    Public Const INCREMENT_REFERENCE As String = "@IncrementReference"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
