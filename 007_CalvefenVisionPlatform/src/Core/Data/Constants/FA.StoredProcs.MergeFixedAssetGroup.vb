' Names the procedure that merges a fixed asset group. Besides its code, description and active
' flag, the group carries seven ledger account ids: acquisition, disposal, accumulated
' depreciation, depreciation, gain and loss on disposal, and maintenance.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_FIXED_ASSET_GROUP
                Public Const ROUTINE_NAME As String = "[fa].[mergeFixedAssetGroup]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_GROUP_ID As String = "@FixedAssetGroupId"
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const ACQUISITION_ACCOUNT_ID As String = "@AcquisitionAccountId"
                    Public Const DISPOSAL_ACCOUNT_ID As String = "@DisposalAccountId"
                    Public Const ACCUMULATED_DEPRECIATION_ACCOUNT_ID As String = "@AccumulatedDepreciationAccountId"
                    Public Const DEPRECIATION_ACCOUNT_ID As String = "@DepreciationAccountId"
                    Public Const GAIN_ON_DISPOSAL_ACCOUNT_ID As String = "@GainOnDisposalAccountId"
                    Public Const LOSS_ON_DISPOSAL_ACCOUNT_ID As String = "@LossOnDisposalAccountId"
                    Public Const MAINTENANCE_ACCOUNT_ID As String = "@MaintenanceAccountId"
                    ''' <summary>
                    ''' The audit and application key parameters follow the same layout as the
                    ''' simple code-and-description merges.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
