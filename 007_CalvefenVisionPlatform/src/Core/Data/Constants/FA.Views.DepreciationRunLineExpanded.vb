' Names a view that returns depreciation run lines together with the code and description of each
' line's project, analysis code and depreciation method.
Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class VIEWS
            Public Class DEPRECIATION_RUN_LINE_EXPANDED
                Public Const VIEW_NAME As String = "[fa].[DepreciationRunLineExpanded]"

                Public Class FIELDS
                    ''' <summary>
                    ''' These first seventeen names equal the run line table's columns in the same
                    ''' order, so a reader written against the table constants also finds them here.
                    ''' </summary>
                    Public Const DEPRECIATION_RUN_LINE_ID As String = "DepreciationRunLineId"
                    Public Const DEPRECIATION_RUN_ID As String = "DepreciationRunId"
                    Public Const FIXED_ASSET_ID As String = "FixedAssetId"
                    Public Const LINE_NO As String = "LineNo"
                    Public Const PROJECT_ID As String = "ProjectId"
                    Public Const ANALYSIS_CODE_ID As String = "AnalysisCodeId"
                    Public Const START_DATE As String = "StartDate"
                    Public Const TRANSACTION_DATE As String = "TransactionDate"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const NOTES As String = "Notes"
                    Public Const DEPRECIATION_PERCENTAGE As String = "DepreciationPercentage"
                    Public Const AMOUNT As String = "Amount"
                    Public Const AMOUNT_PER_UNIT As String = "AmountPerUnit"
                    Public Const UNITS As String = "Units"
                    Public Const DEPRECIATION_FREQUENCY_ID As String = "DepreciationFrequencyId"
                    Public Const DEPRECIATION_METHOD_ID As String = "DepreciationMethodId"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                    ''' <summary>
                    ''' Project text here is a code and a description only; the journal line view
                    ''' also has a ProjectName.
                    ''' </summary>
                    Public Const PROJECT_CODE As String = "ProjectCode"
                    Public Const PROJECT_DESCRIPTION As String = "ProjectDescription"
                    ''' <summary>
                    ''' Analysis columns are named "AnalysisCode" and "AnalysisDescription" here.
                    ''' The journal line, fixed asset and export views use "AnalysisCodeCode" and
                    ''' "AnalysisCodeDescription", so code that reads several views must use each
                    ''' view's own constants.
                    ''' </summary>
                    Public Const ANALYSIS_CODE As String = "AnalysisCode"
                    Public Const ANALYSIS_DESCRIPTION As String = "AnalysisDescription"
                    Public Const DEPRECIATION_METHOD_CODE As String = "DepreciationMethodCode"
                    Public Const DEPRECIATION_METHOD_DESCRIPTION As String = "DepreciationMethodDescription"
                End Class
            End Class
        End Class
    End Class
End Namespace
