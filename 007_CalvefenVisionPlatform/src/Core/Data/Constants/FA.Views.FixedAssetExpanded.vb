' Names a view that returns fixed assets with a code and a description, or a code and a name, for
' each linked record. The links are sort code, analysis code, maintenance supplier, group,
' custodian, asset type, asset condition, property type and location, and the view adds a reminder
' count.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class VIEWS
            Public Class FIXED_ASSET_EXPANDED
                Public Const VIEW_NAME As String = "[fa].[FixedAssetExpanded]"

                Public Class FIELDS
                    ''' <summary>
                    ''' The leading columns reuse fixed asset table names such as Code and
                    ''' Description. The export view renames them FixedAssetCode and
                    ''' FixedAssetDescription, so the two views' constants are not interchangeable.
                    ''' </summary>
                    Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const EXTENDED_DESCRIPTION As String = "ExtendedDescription"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const REMARKS As String = "Remarks"
                    Public Const DOCUMENT_FOLDER As String = "DocumentFolder"
                    Public Const NOTES As String = "Notes"
                    Public Const ACQUISITION_REMARKS As String = "AcquisitionRemarks"
                    Public Const DISPOSAL_REMARKS As String = "DisposalRemarks"
                    Public Const TECHNICAL_REMARKS As String = "TechnicalRemarks"
                    Public Const MAKE As String = "Make"
                    Public Const MODEL As String = "Model"
                    Public Const MODEL_YEAR As String = "ModelYear"
                    Public Const SERIAL_NUMBER As String = "SerialNumber"
                    Public Const WARRANTY_EXPIRY_DATE As String = "WarrantyExpiryDate"
                    Public Const MAINTENANCE_REMARKS As String = "MaintenanceRemarks"
                    Public Const NEXT_MAINTENANCE_DATE As String = "NextMaintenanceDate"
                    Public Const BARCODE As String = "Barcode"
                    ''' <summary>
                    ''' UnderMaintenance and NextMaintenanceDate come straight through under their
                    ''' table names.
                    ''' </summary>
                    Public Const UNDER_MAINTENANCE As String = "UnderMaintenance"
                    ''' <summary>
                    ''' The created and last-modified columns are present here but absent from the
                    ''' export view, and RecordStamp, a table column, appears in neither.
                    ''' </summary>
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    ''' <summary>
                    ''' Joined text columns are named by prefixing the link's name to Code or
                    ''' Description, which yields "SortCodeCode" and "AnalysisCodeCode" for links
                    ''' already called codes.
                    ''' </summary>
                    Public Const SORT_CODE_CODE As String = "SortCodeCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
                    ''' <summary>
                    ''' The supplier pair uses Name instead of Description, matching the supplier
                    ''' columns of the insurance view.
                    ''' </summary>
                    Public Const MAINTENANCE_SUPPLIER_CODE As String = "MaintenanceSupplierCode"
                    Public Const MAINTENANCE_SUPPLIER_NAME As String = "MaintenanceSupplierName"
                    Public Const GROUP_CODE As String = "GroupCode"
                    Public Const GROUP_DESCRIPTION As String = "GroupDescription"
                    Public Const CUSTODIAN_CODE As String = "CustodianCode"
                    Public Const CUSTODIAN_DESCRIPTION As String = "CustodianDescription"
                    Public Const ASSET_TYPE_CODE As String = "AssetTypeCode"
                    Public Const ASSET_TYPE_DESCRIPTION As String = "AssetTypeDescription"
                    Public Const ASSET_CONDITION_CODE As String = "AssetConditionCode"
                    Public Const ASSET_CONDITION_DESCRIPTION As String = "AssetConditionDescription"
                    Public Const PROPERTY_TYPE_CODE As String = "PropertyTypeCode"
                    Public Const PROPERTY_TYPE_DESCRIPTION As String = "PropertyTypeDescription"
                    Public Const LOCATION_CODE As String = "LocationCode"
                    Public Const LOCATION_DESCRIPTION As String = "LocationDescription"
                    ''' <summary>
                    ''' Link ids are listed after the display columns, except AnalysisCodeId, which
                    ''' sits earlier beside its code and description. All nine id names match the
                    ''' fixed asset table columns.
                    ''' </summary>
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    Public Const MAINTENANCE_SUPPLIER_ID As String = "MaintenanceSupplierId"
                    Public Const GROUP_ID As String = "GroupId"
                    Public Const CUSTODIAN_ID As String = "CustodianId"
                    Public Const ASSET_TYPE_ID As String = "AssetTypeId"
                    Public Const ASSET_CONDITION_ID As String = "AssetConditionId"
                    Public Const PROPERTY_TYPE_ID As String = "PropertyTypeId"
                    Public Const LOCATION_ID As String = "LocationId"
                    ''' <summary>
                    ''' ReminderCount has no fixed asset table column; the insurance view has a
                    ''' column of the same name.
                    ''' </summary>
                    Public Const REMINDER_COUNT As String = "ReminderCount"
                End Class
            End Class
        End Class
    End Class
End Namespace
