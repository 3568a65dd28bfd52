Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            ''' <summary>
            ''' Follows the code table pattern. IsCompanyBook, a column of TABLES.DEPRECIATION_BOOK,
            ''' has no parameter in this list.
            ''' </summary>
            Public Class MERGE_DEPRECIATION_BOOK
                Public Const ROUTINE_NAME As String = "[fa].[mergeDepreciationBook]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' The key comes first, then code, description and the active flag.
                    ''' MERGE_LOCATION's list matches this one except for the key name.
                    ''' </summary>
                    Public Const DEPRECIATION_BOOK_ID As String = "@DepreciationBookId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    ''' <summary>
                    ''' Audit data is passed only as the last-modified user and time. There is no
                    ''' created-by parameter, unlike IMPORT_FIXED_ASSET.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
