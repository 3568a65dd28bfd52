Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class GET_INSURANCE_INFO
                Public Const ROUTINE_NAME As String = "[fa].[getInsuranceInfo]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' No key is passed, only a date. It is the only routine here whose sole
                    ''' parameter is a date rather than an id.
                    ''' </summary>
                    Public Const LAST_RETRIEVAL_DATE As String = "@LastRetrievalDate"
                End Class

            End Class
        End Class
    End Class
End Namespace
