' Names the table of per-period depreciation method lines and its five columns: line id, parent
' method id, units in the period, percentage and period number.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            Public Class DEPRECIATION_METHOD_LINE
                Public Const TABLE_NAME As String = "[fa].[DepreciationMethodLine]"

                Public Class FIELDS
                    ''' <summary>
                    ''' There are no audit or record-stamp columns, unlike the parent method table.
                    ''' </summary>
                    Public Const DEPRECIATION_METHOD_LINE_ID As String = "DepreciationMethodLineId"
                    Public Const DEPRECIATION_METHOD_ID As String = "DepreciationMethodId"
                    Public Const UNITS_IN_PERIOD As String = "UnitsInPeriod"
                    Public Const DEPRECIATION_PERCENTAGE As String = "DepreciationPercentage"
                    Public Const PERIOD_NUMBER As String = "PeriodNumber"
                End Class
            End Class
        End Class
    End Class
End Namespace
