' Names the custodian merge procedure and its parameters. Each of the first six is the matching
' custodian column name prefixed with "@"; for example, "Code" becomes "@Code".
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_CUSTODIAN
                Public Const ROUTINE_NAME As String = "[fa].[mergeCustodian]"

                Public Class PARAMETERS
                    Public Const CUSTODIAN_ID As String = "@CustodianId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    ''' <summary>
                    ''' The application key has no counterpart among the custodian table's columns.
                    ''' </summary>
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
