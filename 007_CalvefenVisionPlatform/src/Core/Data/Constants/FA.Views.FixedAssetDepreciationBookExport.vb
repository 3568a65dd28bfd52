' Names a view that exports asset depreciation book rows with readable codes and descriptions for
' the asset, book and method. It also includes the company-book flag, acquisition and disposal
' dates, a transaction indicator, and the underlying ids at the end.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class VIEWS
            Public Class FIXED_ASSET_DEPRECIATION_BOOK_EXPORT
                Public Const VIEW_NAME As String = "[fa].[FixedAssetDepreciationBookExport]"

                Public Class FIELDS
                    ''' <summary>
                    ''' The value ends in "ID" in capitals, unlike "FixedAssetDepreciationBookId" in
                    ''' the table constants, so a case-sensitive lookup must use this spelling.
                    ''' </summary>
                    Public Const FIXED_ASSET_DEPRECIATION_BOOK_ID As String = "FixedAssetDepreciationBookID"
                    Public Const FIXED_ASSET_CODE As String = "FixedAssetCode"
                    Public Const FIXED_ASSET_DESCRIPTION As String = "FixedAssetDescription"
                    Public Const DEPRECIATION_BOOK_CODE As String = "DepreciationBookCode"
                    Public Const DEPRECIATION_BOOK_DESCRIPTION As String = "DepreciationBookDescription"
                    Public Const DEPRECIATION_METHOD_CODE As String = "DepreciationMethodCode"
                    Public Const DEPRECIATION_METHOD_DESCRIPTION As String = "DepreciationMethodDescription"
                    Public Const IS_COMPANY_BOOK As String = "IsCompanyBook"
                    Public Const FINAL_ROUNDING_AMOUNT As String = "FinalRoundingAmount"
                    Public Const SALVAGE_VALUE As String = "SalvageValue"
                    Public Const DEPRECIATION_START_DATE As String = "DepreciationStartDate"
                    Public Const DEPRECIATION_END_DATE As String = "DepreciationEndDate"
                    Public Const DEPRECIATION_YEARS As String = "DepreciationYears"
                    Public Const DEPRECIATION_MONTHS As String = "DepreciationMonths"
                    Public Const DEPRECIATION_DAYS As String = "DepreciationDays"
                    ''' <summary>
                    ''' Frequency appears twice: DEPRECIATION_FREQUENCY names a column without the
                    ''' Id suffix, and DEPRECIATION_FREQUENCY_ID below holds the id.
                    ''' </summary>
                    Public Const DEPRECIATION_FREQUENCY As String = "DepreciationFrequency"
                    Public Const DEPRECIATION_PERCENTAGE As String = "DepreciationPercentage"
                    Public Const TOTAL_UNITS As String = "TotalUnits"
                    ''' <summary>
                    ''' Acquisition date, disposal date and HasTransactions have no column in the
                    ''' depreciation book table constants, so among these constants they come only
                    ''' from this view.
                    ''' </summary>
                    Public Const ACQUISITION_DATE As String = "AcquisitionDate"
                    Public Const DISPOSAL_DATE As String = "DisposalDate"
                    Public Const HAS_TRANSACTIONS As String = "HasTransactions"
                    ''' <summary>
                    ''' These trailing ids, not the codes above, are the names that equal columns in
                    ''' the underlying tables' constants.
                    ''' </summary>
                    Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                    Public Const DEPRECIATION_BOOK_ID As String = "DepreciationBookId"
                    Public Const DEPRECIATION_METHOD_ID As String = "DepreciationMethodId"
                    Public Const DEPRECIATION_FREQUENCY_ID As String = "DepreciationFrequencyId"
                End Class
            End Class
        End Class
    End Class
End Namespace
