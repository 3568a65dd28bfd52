' Names the procedure that merges one asset's settings for a depreciation book: method, final
' rounding amount, salvage value, and start and end dates. It also covers the years, months and
' days of the span, the frequency, percentage and total units.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_FIXED_ASSET_DEPRECIATION_BOOK
                Public Const ROUTINE_NAME As String = "[fa].[mergeFixedAssetDepreciationBook]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' The fourteen parameters map one to one onto the fourteen
                    ''' FixedAssetDepreciationBook columns by adding "@". Unlike the import version,
                    ''' there is no last-modified user or application key.
                    ''' </summary>
                    Public Const FIXED_ASSET_DEPRECIATION_BOOK_ID As String = "@FixedAssetDepreciationBookId"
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
                End Class

            End Class
        End Class
    End Class
End Namespace
