Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            ''' <summary>
            ''' Takes asset fields only. Unlike IMPORT_FIXED_ASSET it takes no depreciation
            ''' settings, which MERGE_FIXED_ASSET_DEPRECIATION_BOOK has parameters for.
            ''' </summary>
            Public Class MERGE_FIXED_ASSET
                Public Const ROUTINE_NAME As String = "[fa].[mergeFixedAsset]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' Notes, a column of the FixedAsset table and an import parameter, has no
                    ''' parameter here.
                    ''' </summary>
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    ''' <summary>
                    ''' The order here differs from IMPORT_FIXED_ASSET's, with remarks, type and
                    ''' maintenance fields grouped differently. Each shared field keeps the same @
                    ''' name in both classes.
                    ''' </summary>
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const EXTENDED_DESCRIPTION As String = "@ExtendedDescription"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    ''' <summary>
                    ''' Sort code, analysis code, group, custodian, asset type, condition, property
                    ''' type, maintenance supplier and location are passed by id only. No code or
                    ''' description for any of them is taken here.
                    ''' </summary>
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    ''' <summary>
                    ''' The group is passed as GroupId, while the group table names its key
                    ''' FixedAssetGroupId.
                    ''' </summary>
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const CUSTODIAN_ID As String = "@CustodianId"
                    ''' <summary>
                    ''' The document folder and the remarks parameters carry the same @ names in the
                    ''' import.
                    ''' </summary>
                    Public Const DOCUMENT_FOLDER As String = "@DocumentFolder"
                    Public Const REMARKS As String = "@Remarks"
                    Public Const ACQUISITION_REMARKS As String = "@AcquisitionRemarks"
                    Public Const DISPOSAL_REMARKS As String = "@DisposalRemarks"
                    Public Const ASSET_TYPE_ID As String = "@AssetTypeId"
                    Public Const ASSET_CONDITION_ID As String = "@AssetConditionId"
                    Public Const PROPERTY_TYPE_ID As String = "@PropertyTypeId"
                    Public Const TECHNICAL_REMARKS As String = "@TechnicalRemarks"
                    ''' <summary>
                    ''' The technical block of make, model, model year and serial number uses the
                    ''' same @ names as IMPORT_FIXED_ASSET.
                    ''' </summary>
                    Public Const MAKE As String = "@Make"
                    Public Const MODEL As String = "@Model"
                    Public Const MODEL_YEAR As String = "@ModelYear"
                    Public Const SERIAL_NUMBER As String = "@SerialNumber"
                    Public Const WARRANTY_EXPIRY_DATE As String = "@WarrantyExpiryDate"
                    Public Const MAINTENANCE_REMARKS As String = "@MaintenanceRemarks"
                    Public Const NEXT_MAINTENANCE_DATE As String = "@NextMaintenanceDate"
                    Public Const MAINTENANCE_SUPPLIER_ID As String = "@MaintenanceSupplierId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    Public Const BARCODE As String = "@Barcode"
                    Public Const UNDER_MAINTENANCE As String = "@UnderMaintenance"
                    ''' <summary>
                    ''' Takes LAST_MODIFIED_BY and LAST_MODIFIED_ON, where the import takes
                    ''' CREATED_BY.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "@LastModifiedOn"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
