' Names the insurance type merge procedure and its parameters, in the code-and-description layout
' shared with the asset type, custodian and similar merges.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_INSURANCE_TYPE
                Public Const ROUTINE_NAME As String = "[fa].[mergeInsuranceType]"

                Public Class PARAMETERS
                    Public Const INSURANCE_TYPE_ID As String = "@InsuranceTypeId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    ''' <summary>
                    ''' The active flag, the last-modified user and time, and the application key
                    ''' are the same strings across those merges.
                    ''' </summary>
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
