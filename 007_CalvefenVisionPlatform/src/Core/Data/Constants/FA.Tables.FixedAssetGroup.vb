Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            ''' <summary>
            ''' Besides the code columns, holds seven account ids: acquisition, disposal,
            ''' accumulated depreciation, depreciation, gain, loss and maintenance.
            ''' </summary>
            Public Class FIXED_ASSET_GROUP
                Public Const TABLE_NAME As String = "[fa].[FixedAssetGroup]"

                Public Class FIELDS
                    ''' <summary>
                    ''' The key is FixedAssetGroupId, but FixedAsset and the asset views name the
                    ''' same value GroupId.
                    ''' </summary>
                    Public Const FIXED_ASSET_GROUP_ID As String = "FixedAssetGroupId"
                    ''' <summary>
                    ''' Code, Description and IsActive use the same names as in the other code
                    ''' tables, so the group table shares their leading column set.
                    ''' </summary>
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    ''' <summary>
                    ''' Accounts are stored as ids only. No account code or description columns
                    ''' appear in this table.
                    ''' </summary>
                    Public Const ACQUISITION_ACCOUNT_ID As String = "AcquisitionAccountId"
                    Public Const DISPOSAL_ACCOUNT_ID As String = "DisposalAccountId"
                    Public Const ACCUMULATED_DEPRECIATION_ACCOUNT_ID As String = "AccumulatedDepreciationAccountId"
                    Public Const DEPRECIATION_ACCOUNT_ID As String = "DepreciationAccountId"
                    ''' <summary>
                    ''' Gain and loss on disposal each have their own account column rather than
                    ''' sharing one.
                    ''' </summary>
                    Public Const GAIN_ON_DISPOSAL_ACCOUNT_ID As String = "GainOnDisposalAccountId"
                    Public Const LOSS_ON_DISPOSAL_ACCOUNT_ID As String = "LossOnDisposalAccountId"
                    Public Const MAINTENANCE_ACCOUNT_ID As String = "MaintenanceAccountId"
                    ''' <summary>
                    ''' The audit columns and RecordStamp close the table with exactly the names
                    ''' used in INSURANCE_TYPE, PROPERTY_TYPE and LOCATION.
                    ''' </summary>
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    ''' <summary>
                    ''' None of the routines here takes a parameter matching RecordStamp.
                    ''' </summary>
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class
        End Class
    End Class
End Namespace
