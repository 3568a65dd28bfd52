' Names the depreciation run table and its eighteen columns holding the run header: number, book,
' depreciation-to date, texts, user and posted flag. The rest are batch, sequence and audit
' numbers, project and analysis code, audit fields and a record stamp.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            Public Class DEPRECIATION_RUN
                Public Const TABLE_NAME As String = "[fa].[DepreciationRun]"

                Public Class FIELDS
                    Public Const DEPRECIATION_RUN_ID As String = "DepreciationRunId"
                    Public Const DEPRECIATION_RUN_NUMBER As String = "DepreciationRunNumber"
                    Public Const DEPRECIATION_BOOK_ID As String = "DepreciationBookId"
                    Public Const DEPRECIATION_TO As String = "DepreciationTo"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const NOTES As String = "Notes"
                    Public Const USER_ID As String = "UserId"
                    Public Const IS_POSTED As String = "IsPosted"
                    Public Const BATCH_NO As String = "BatchNo"
                    Public Const SEQUENCE_NO As String = "SequenceNo"
                    ''' <summary>
                    ''' AuditNo has no parameter in MERGE_DEPRECIATION_RUN, so it is not among the
                    ''' values that merge passes.
                    ''' </summary>
                    Public Const AUDIT_NO As String = "AuditNo"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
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
