' Names the depreciation method merge procedure. On top of the usual id, code, description and
' active flag, it takes a total unit count and a frequency id, then the audit values and
' application key.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_DEPRECIATION_METHOD
                Public Const ROUTINE_NAME As String = "[fa].[mergeDepreciationMethod]"

                Public Class PARAMETERS
                    Public Const DEPRECIATION_METHOD_ID As String = "@DepreciationMethodId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const TOTAL_UNITS As String = "@TotalUnits"
                    Public Const DEPRECIATION_FREQUENCY_ID As String = "@DepreciationFrequencyId"
                    ''' <summary>
                    ''' The method table's IsSystem column has no parameter here, so this routine
                    ''' receives no value for it.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
