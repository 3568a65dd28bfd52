' Names the depreciation run merge procedure and its fifteen parameters covering the run header:
' number, book, user, posted flag and the depreciation-to date. They continue with the text
' fields, batch and sequence numbers, analysis code and project, then the audit values and
' application key.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_DEPRECIATION_RUN
                Public Const ROUTINE_NAME As String = "[fa].[mergeDepreciationRun]"

                Public Class PARAMETERS
                    Public Const DEPRECIATION_RUN_ID As String = "@DepreciationRunId"
                    ''' <summary>
                    ''' The run table also has an AuditNo column and created-by fields, none of
                    ''' which is a parameter here, so none is set through this routine's named
                    ''' inputs.
                    ''' </summary>
                    Public Const DEPRECIATION_RUN_NUMBER As String = "@DepreciationRunNumber"
                    Public Const DEPRECIATION_BOOK_ID As String = "@DepreciationBookId"
                    Public Const USER_ID As String = "@UserId"
                    Public Const IS_POSTED As String = "@IsPosted"
                    Public Const DEPRECIATION_TO As String = "@DepreciationTo"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const NOTES As String = "@Notes"
                    Public Const BATCH_NO As String = "@BatchNo"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const PROJECT_ID As String = "@ProjectId"
                    Public Const SEQUENCE_NO As String = "@SequenceNo"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
