Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            ''' <summary>
            ''' The routine name is written with a capital I, unlike the other fa routine names
            ''' here.
            ''' </summary>
            Public Class IMPORT_FIXED_ASSET
                Public Const ROUTINE_NAME As String = "[fa].[ImportFixedAsset]"

                ''' <summary>
                ''' Mixes asset fields with one depreciation book's settings, so one call carries
                ''' both the asset and its book data.
                ''' </summary>
                Public Class PARAMETERS
                    Public Const CODE As String = "@Code"
                    Public Const DESCRIPTION As String = "@Description"
                    Public Const EXTENDED_DESCRIPTION As String = "@ExtendedDescription"
                    Public Const IS_ACTIVE As String = "@IsActive"
                    Public Const REMARKS As String = "@Remarks"
                    Public Const DOCUMENT_FOLDER As String = "@DocumentFolder"
                    ''' <summary>
                    ''' Carries notes, which MERGE_FIXED_ASSET has no parameter for.
                    ''' </summary>
                    Public Const NOTES As String = "@Notes"
                    ''' <summary>
                    ''' The order of these constants differs from MERGE_FIXED_ASSET's. Only the @
                    ''' names are shared, so keep each value identical to its counterpart when
                    ''' editing either class.
                    ''' </summary>
                    Public Const ACQUISITION_REMARKS As String = "@AcquisitionRemarks"
                    Public Const DISPOSAL_REMARKS As String = "@DisposalRemarks"
                    Public Const TECHNICAL_REMARKS As String = "@TechnicalRemarks"
                    Public Const MAKE As String = "@Make"
                    Public Const MODEL As String = "@Model"
                    Public Const MODEL_YEAR As String = "@ModelYear"
                    Public Const SERIAL_NUMBER As String = "@SerialNumber"
                    Public Const WARRANTY_EXPIRY_DATE As String = "@WarrantyExpiryDate"
                    Public Const MAINTENANCE_REMARKS As String = "@MaintenanceRemarks"
                    Public Const NEXT_MAINTENANCE_DATE As String = "@NextMaintenanceDate"
                    Public Const BARCODE As String = "@Barcode"
                    Public Const UNDER_MAINTENANCE As String = "@UnderMaintenance"
                    Public Const SORT_CODE_ID As String = "@SortCodeId"
                    Public Const ANALYSIS_CODE_ID As String = "@AnalysisCodeId"
                    Public Const MAINTENANCE_SUPPLIER_ID As String = "@MaintenanceSupplierId"
                    Public Const GROUP_ID As String = "@GroupId"
                    Public Const CUSTODIAN_ID As String = "@CustodianId"
                    Public Const ASSET_TYPE_ID As String = "@AssetTypeId"
                    Public Const ASSET_CONDITION_ID As String = "@AssetConditionId"
                    Public Const PROPERTY_TYPE_ID As String = "@PropertyTypeId"
                    Public Const LOCATION_ID As String = "@LocationId"
                    ''' <summary>
                    ''' Takes CREATED_BY, where MERGE_FIXED_ASSET takes LAST_MODIFIED_BY and
                    ''' LAST_MODIFIED_ON.
                    ''' </summary>
                    Public Const CREATED_BY As String = "@CreatedBy"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                    Public Const DEPRECIATION_METHOD As String = "@DepreciationMethodId"
                    Public Const DEPRECIATION_START_DATE As String = "@DepreciationStartDate"
                    Public Const DEPRECIATION_END_DATE As String = "@DepreciationEndDate"
                    ''' <summary>
                    ''' The period is given in years, months and days as three separate parameters,
                    ''' alongside the explicit start and end dates.
                    ''' </summary>
                    Public Const DEPRECIATION_YEARS As String = "@DepreciationYears"
                    Public Const DEPRECIATION_MONTHS As String = "@DepreciationMonths"
                    Public Const DEPRECIATION_DAYS As String = "@DepreciationDays"
                    Public Const DEPRECIATION_PERCENTAGE As String = "@DepreciationPercentage"
                    Public Const DEPRECIATION_SALVAGE_VALUE As String = "@SalvageValue"
                    Public Const DEPRECIATION_FINAL_ROUNDING_AMOUNT As String = "@FinalRoundingAmount"
                    Public Const DEPRECIATION_TOTAL_UNITS As String = "@TotalUnits"
                    Public Const DEPRECIATION_FREQUENCY As String = "@DepreciationFrequency"
                End Class

            End Class
        End Class
    End Class
End Namespace
