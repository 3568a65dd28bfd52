' Names a view that flattens fixed assets for export. It pairs each asset's own fields and linked
' codes and descriptions with depreciation book and method text, plus book settings such as dates,
' span, percentage, salvage value, rounding, frequency and total units.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class VIEWS
            Public Class FIXED_ASSET_EXPORT
                Public Const VIEW_NAME As String = "[fa].[FixedAssetExport]"

                Public Class FIELDS
                    ''' <summary>
                    ''' FixedAssetId keeps the table column name, while the asset's code and
                    ''' description are renamed FixedAssetCode and FixedAssetDescription. Mapping
                    ''' rows back to table columns therefore needs those two translated.
                    ''' </summary>
                    Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                    Public Const FIXED_ASSET_CODE As String = "FixedAssetCode"
                    Public Const FIXED_ASSET_DESCRIPTION As String = "FixedAssetDescription"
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
                    ''' No created or last-modified columns and no ReminderCount are listed, though
                    ''' the expanded view has them.
                    ''' </summary>
                    Public Const UNDER_MAINTENANCE As String = "UnderMaintenance"
                    ''' <summary>
                    ''' The joined lookup columns repeat the names used in the expanded view,
                    ''' including SortCodeCode, AnalysisCodeCode and the supplier's Code and Name
                    ''' pair.
                    ''' </summary>
                    Public Const SORT_CODE_CODE As String = "SortCodeCode"
                    Public Const SORT_CODE_DESCRIPTION As String = "SortCodeDescription"
                    ''' <summary>
                    ''' AnalysisCodeId stays beside its code and description, before the other ids
                    ''' at the end.
                    ''' </summary>
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const ANALYSIS_CODE_CODE As String = "AnalysisCodeCode"
                    Public Const ANALYSIS_CODE_DESCRIPTION As String = "AnalysisCodeDescription"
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
                    ''' Book and method appear only as code and description; this view lists no
                    ''' DepreciationBookId or DepreciationMethodId, unlike the book export view.
                    ''' </summary>
                    Public Const DEPRECIATION_BOOK_CODE As String = "DepreciationBookCode"
                    Public Const DEPRECIATION_BOOK_DESCRIPTION As String = "DepreciationBookDescription"
                    Public Const DEPRECIATION_METHOD_CODE As String = "DepreciationMethodCode"
                    Public Const DEPRECIATION_METHOD_DESCRIPTION As String = "DepreciationMethodDescription"
                    ''' <summary>
                    ''' These span columns match the FixedAssetDepreciationBook table names exactly,
                    ''' so the same strings read book settings from either source.
                    ''' </summary>
                    Public Const DEPRECIATION_START_DATE As String = "DepreciationStartDate"
                    Public Const DEPRECIATION_END_DATE As String = "DepreciationEndDate"
                    Public Const DEPRECIATION_YEARS As String = "DepreciationYears"
                    Public Const DEPRECIATION_MONTHS As String = "DepreciationMonths"
                    Public Const DEPRECIATION_DAYS As String = "DepreciationDays"
                    Public Const DEPRECIATION_PERCENTAGE As String = "DepreciationPercentage"
                    ''' <summary>
                    ''' These three constant names carry a DEPRECIATION_ prefix, but their values do
                    ''' not: "SalvageValue", "FinalRoundingAmount" and "TotalUnits" are the same
                    ''' strings as the book table columns.
                    ''' </summary>
                    Public Const DEPRECIATION_SALVAGE_VALUE As String = "SalvageValue"
                    Public Const DEPRECIATION_FINAL_ROUNDING_AMOUNT As String = "FinalRoundingAmount"
                    ''' <summary>
                    ''' Frequency is given only by name, as DepreciationFrequency; no frequency id
                    ''' column is listed here.
                    ''' </summary>
                    Public Const DEPRECIATION_FREQUENCY As String = "DepreciationFrequency"
                    Public Const DEPRECIATION_TOTAL_UNITS As String = "TotalUnits"
                    ''' <summary>
                    ''' Link ids follow the depreciation columns in a different order from the
                    ''' expanded view, so read them by name, not by position.
                    ''' </summary>
                    Public Const GROUP_ID As String = "GroupId"
                    Public Const SORT_CODE_ID As String = "SortCodeId"
                    Public Const ASSET_TYPE_ID As String = "AssetTypeId"
                    Public Const PROPERTY_TYPE_ID As String = "PropertyTypeId"
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const CUSTODIAN_ID As String = "CustodianId"
                    Public Const MAINTENANCE_SUPPLIER_ID As String = "MaintenanceSupplierId"
                    Public Const ASSET_CONDITION_ID As String = "AssetConditionId"
                End Class
            End Class
        End Class
    End Class
End Namespace
