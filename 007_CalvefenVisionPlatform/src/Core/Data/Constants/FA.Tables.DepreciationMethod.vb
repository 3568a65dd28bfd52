' Names the depreciation method table and its twelve columns, which add a total unit count, a
' frequency id and an IsSystem flag to the lookup layout.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            Public Class DEPRECIATION_METHOD
                Public Const TABLE_NAME As String = "[fa].[DepreciationMethod]"

                Public Class FIELDS
                    Public Const DEPRECIATION_METHOD_ID As String = "DepreciationMethodId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    ''' <summary>
                    ''' TotalUnits appears again on each asset's book settings and in the book
                    ''' export view, under the same column name.
                    ''' </summary>
                    Public Const TOTAL_UNITS As String = "TotalUnits"
                    Public Const DEPRECIATION_FREQUENCY_ID As String = "DepreciationFrequencyId"
                    Public Const IS_ACTIVE As String = "IsActive"
                    ''' <summary>
                    ''' IsSystem has no parameter in MERGE_DEPRECIATION_METHOD, so that routine does
                    ''' not write it.
                    ''' </summary>
                    Public Const IS_SYSTEM As String = "IsSystem"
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
