' Report object for industries. The industry ids and an inactive flag are held as CSLA-managed
' properties. GetReport builds the instance through the base factory, and SourceList supplies the
' industry selection. GetReportData passes both values to the [rpt].[Industries] stored procedure
' and returns the loaded DataSet.
Imports System.Drawing.Design
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Reporting

Namespace Reporting.Debtors

    <Serializable()> _
    Public Class IndustriesReportPlatform

        Inherits ReportingBusinessBase(Of IndustriesReportPlatform)

        ''' <summary>
        ''' Gets or sets the IndustryId for the Industry for the Report.
        ''' </summary>
        Public Property IndustryId() As String
            Get
                Return GetProperty(_IndustryIdProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_IndustryIdProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' The lambda lets CSLA derive the property name. IndustryId has no ReportParameter
        ''' attribute, so it is filled from code, for example through SourceList, rather than from
        ''' its own editor.
        ''' </summary>
        Private Shared ReadOnly _IndustryIdProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.IndustryId)

        ''' <summary>
        ''' Gets or sets the IncludeInactive for the Report.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0)> _
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Backing registration for the only attribute-described filter on this report, which is
        ''' shown as a check box in the Filtering category.
        ''' </summary>
        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)

        ''' <summary>
        ''' Write-only override that routes the caller's list string straight into IndustryId
        ''' without any conversion.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal Value As String)
                Me.IndustryId = Value
            End Set
        End Property

        ''' <summary>
        ''' Creates the report through the shared base factory under the title "Industries", with
        ''' the caller's template.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As IndustriesReportPlatform

            Return ReportingBusinessBase(Of IndustriesReportPlatform).GetObject("Industries", defaultTemplate)

        End Function

        Public Overrides Function GetReportData() As DataSet

            ' The Using blocks release the command and the connection manager even though the
            ' method returns from inside them.
            Using ccm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(ccm.Connection, "[rpt].[Industries]")
                    ' The ids are sent as a table parameter and the flag as a scalar.
                    cmd.Parameters.AddTableParameter("@IndustryId", IndustryId)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                    ' LoadDataSet is given the names Company and Industry along with the command.
                    Return LoadDataSet(cmd, "Company", "Industry")
                End Using
            End Using

        End Function

        Public Sub New()

        End Sub

    End Class

End Namespace
