Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            ''' <summary>
            ''' A code table merge keyed by LocationId. The asset views expose LocationCode and
            ''' LocationDescription beside LocationId.
            ''' </summary>
            Public Class MERGE_LOCATION
                Public Const ROUTINE_NAME As String = "[fa].[mergeLocation]"

                Public Class PARAMETERS
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    ''' <summary>
                    ''' TABLES.LOCATION also has CreatedBy and CreatedOn, but this merge takes only
                    ''' the last-modified pair.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
