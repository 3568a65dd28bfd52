' Names the procedure that imports an asset's settings for one depreciation book. Its parameters
' cover the method, rounding, salvage value, start and end dates, duration, frequency, percentage
' and total units.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class IMPORT_FIXED_ASSET_DEPRECIATION_BOOK
                Public Const ROUTINE_NAME As String = "[fa].[importFixedAssetDepreciationBook]"

                Public Class PARAMETERS
                    Public Const FIXED_ASSET_ID As String = "@FixedAssetId"
                    Public Const DEPRECIATION_BOOK_ID As String = "@DepreciationBookId"
                    Public Const DEPRECIATION_METHOD_ID As String = "@DepreciationMethodId"
                    Public Const FINAL_ROUNDING_AMOUNT As String = "@FinalRoundingAmount"
                    Public Const SALVAGE_VALUE As String = "@SalvageValue"
                    Public Const DEPRECIATION_START_DATE As String = "@DepreciationStartDate"
                    Public Const DEPRECIATION_END_DATE As String = "@DepreciationEndDate"
                    Public Const DEPRECIATION_YEARS As String = "@DepreciationYears"
                    Public Const DEPRECIATION_MONTHS As String = "@DepreciationMonths"
                    Public Const DEPRECIATION_DAYS As String = "@DepreciationDays"
                    Public Const DEPRECIATION_FREQUENCY_ID As String = "@DepreciationFrequencyId"
                    Public Const DEPRECIATION_PERCENTAGE As String = "@DepreciationPercentage"
                    Public Const TOTAL_UNITS As String = "@TotalUnits"
                    ''' <summary>
                    ''' These two are absent from the merge version, which has no last-modified or
                    ''' application key parameter.
                    ''' </summary>
                    Public Const LAST_MODIFIED_BY As String = "@LastModifiedBy"
                    Public Const APPLICATION_KEY As String = "@ApplicationKey"
                End Class

            End Class
        End Class
    End Class
End Namespace
