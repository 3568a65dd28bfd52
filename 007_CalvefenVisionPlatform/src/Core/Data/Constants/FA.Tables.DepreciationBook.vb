' Names the depreciation book table and its ten columns, the lookup layout plus an IsCompanyBook
' flag.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            Public Class DEPRECIATION_BOOK
                Public Const TABLE_NAME As String = "[fa].[DepreciationBook]"

                Public Class FIELDS
                    ''' <summary>
                    ''' Every book id column and parameter elsewhere in these constants uses this
                    ''' exact name, "DepreciationBookId".
                    ''' </summary>
                    Public Const DEPRECIATION_BOOK_ID As String = "DepreciationBookId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const IS_COMPANY_BOOK As String = "IsCompanyBook"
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
