' Names the procedure that merges one period line of a depreciation method. It carries the parent
' method id, the period number, and a percentage and units for that period.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class STORED_PROCS
            Public Class MERGE_DEPRECIATION_METHOD_LINE
                Public Const ROUTINE_NAME As String = "[fa].[mergeDepreciationMethodLine]"

                Public Class PARAMETERS
                    ''' <summary>
                    ''' There are no audit or application key parameters, which matches the line
                    ''' table, where no audit columns are listed.
                    ''' </summary>
                    Public Const DEPRECIATION_METHOD_LINE_ID As String = "@DepreciationMethodLineId"
                    Public Const DEPRECIATION_METHOD_ID As String = "@DepreciationMethodId"
                    Public Const PERIOD_NUMBER As String = "@PeriodNumber"
                    Public Const DEPRECIATION_PERCENTAGE As String = "@DepreciationPercentage"
                    Public Const UNITS_IN_PERIOD As String = "@UnitsInPeriod"
                End Class

            End Class
        End Class
    End Class
End Namespace
