' Names the fixed asset table and its thirty-four columns. They cover identity and descriptions,
' classification links, document folder and remarks, custody and location, make and model details,
' warranty and maintenance data, and audit fields with a record stamp.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            Public Class FIXED_ASSET
                Public Const TABLE_NAME As String = "[fa].[FixedAsset]"

                Public Class FIELDS
                    Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                    ''' <summary>
                    ''' These Const values are compiled into each referencing assembly. Renaming a
                    ''' column therefore means changing the string here and rebuilding the projects
                    ''' that use it.
                    ''' </summary>
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const GROUP_ID As String = "GroupId"
                    Public Const ASSET_TYPE_ID As String = "AssetTypeId"
                    Public Const PROPERTY_TYPE_ID As String = "PropertyTypeId"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const REMARKS As String = "Remarks"
                    Public Const ACQUISITION_REMARKS As String = "AcquisitionRemarks"
                    Public Const DISPOSAL_REMARKS As String = "DisposalRemarks"
                    Public Const NOTES As String = "Notes"
                    Public Const CUSTODIAN_ID As String = "CustodianId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const BARCODE As String = "Barcode"
                    Public Const MAKE As String = "Make"
                    Public Const MODEL As String = "Model"
                    Public Const MODEL_YEAR As String = "ModelYear"
                    Public Const SERIAL_NUMBER As String = "SerialNumber"
                    Public Const WARRANTY_EXPIRY_DATE As String = "WarrantyExpiryDate"
                    Public Const TECHNICAL_REMARKS As String = "TechnicalRemarks"
                    ''' <summary>
                    ''' The expanded and export views show this supplier as MaintenanceSupplierCode
                    ''' and MaintenanceSupplierName, a name rather than a description. The insurance
                    ''' tables keep their own separate InsuranceSupplierId.
                    ''' </summary>
                    Public Const MAINTENANCE_SUPPLIER_ID As String = "MaintenanceSupplierId"
                    Public Const ASSET_CONDITION_ID As String = "AssetConditionId"
                    Public Const UNDER_MAINTENANCE As String = "UnderMaintenance"
                    Public Const NEXT_MAINTENANCE_DATE As String = "NextMaintenanceDate"
                    Public Const MAINTENANCE_REMARKS As String = "MaintenanceRemarks"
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
