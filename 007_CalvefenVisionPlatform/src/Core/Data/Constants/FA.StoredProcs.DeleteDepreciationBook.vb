' Names the procedure that removes a depreciation book and its one parameter, the book id, which
' is the DepreciationBookId column name with "@" added.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class DELETE_DEPRECIATION_BOOK
                Public Const ROUTINE_NAME As String = "[fa].[deleteDepreciationBook]"

                Public Class PARAMETERS
                    Public Const DEPRECIATION_BOOK_ID As String = "@DepreciationBookId"
                End Class

            End Class
        End Class
    End Class
End Namespace
