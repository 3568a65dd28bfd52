' Names the fixed asset journal header table and its seventeen columns: number, copy and increment
' options, user, posted flag and description. The rest are batch, sequence and audit numbers, and
' audit fields with a record stamp.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            Public Class FIXED_ASSET_JOURNAL
                Public Const TABLE_NAME As String = "[fa].[FixedAssetJournal]"

                Public Class FIELDS
                    Public Const FIXED_ASSET_JOURNAL_ID As String = "FixedAssetJournalId"
                    Public Const FIXED_ASSET_JOURNAL_NUMBER As String = "FixedAssetJournalNumber"
                    ''' <summary>
                    ''' The three copy-previous-lines options and IncrementReference are columns of
                    ''' the header table; the journal line table has no such columns.
                    ''' </summary>
                    Public Const COPY_PREVIOUS_LINES_DESCRIPTION As String = "CopyPreviousLinesDescription"
                    Public Const COPY_PREVIOUS_LINES_REFERENCE As String = "CopyPreviousLinesReference"
                    Public Const COPY_PREVIOUS_LINES_DATE As String = "CopyPreviousLinesDate"
                    Public Const INCREMENT_REFERENCE As String = "IncrementReference"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    ''' <summary>
                    ''' AuditNo is also a column of the depreciation run table, and neither merge
                    ''' procedure takes it as a parameter.
                    ''' </summary>
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class
        End Class
    End Class
End Namespace
