' Names the table that links an asset to a depreciation book and holds that pairing's settings:
' method, final rounding, salvage value, and start and end dates. It also holds a span in years,
' months and days, frequency, percentage and total units.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            Public Class FIXED_ASSET_DEPRECIATION_BOOK
                Public Const TABLE_NAME As String = "[fa].[FixedAssetDepreciationBook]"

                Public Class FIELDS
                    ''' <summary>
                    ''' The table lists no audit or record-stamp columns, and its fourteen names are
                    ''' exactly the merge procedure's parameters without "@".
                    ''' </summary>
                    Public Const FIXED_ASSET_DEPRECIATION_BOOK_ID As String = "FixedAssetDepreciationBookId"
                    Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                    Public Const DEPRECIATION_BOOK_ID As String = "DepreciationBookId"
                    Public Const DEPRECIATION_METHOD_ID As String = "DepreciationMethodId"
                    Public Const FINAL_ROUNDING_AMOUNT As String = "FinalRoundingAmount"
                    Public Const SALVAGE_VALUE As String = "SalvageValue"
                    ''' <summary>
                    ''' The book export view reports these settings under the same names, but it
                    ''' also shows frequency by name as DepreciationFrequency besides the id.
                    ''' </summary>
                    Public Const DEPRECIATION_START_DATE As String = "DepreciationStartDate"
                    Public Const DEPRECIATION_END_DATE As String = "DepreciationEndDate"
                    Public Const DEPRECIATION_YEARS As String = "DepreciationYears"
                    Public Const DEPRECIATION_MONTHS As String = "DepreciationMonths"
                    Public Const DEPRECIATION_DAYS As String = "DepreciationDays"
                    Public Const DEPRECIATION_FREQUENCY_ID As String = "DepreciationFrequencyId"
                    Public Const DEPRECIATION_PERCENTAGE As String = "DepreciationPercentage"
                    Public Const TOTAL_UNITS As String = "TotalUnits"
                End Class
            End Class
        End Class
    End Class
End Namespace
