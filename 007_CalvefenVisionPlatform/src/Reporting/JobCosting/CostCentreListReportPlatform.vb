' Builds the data and parameters for a cost-centre list report on top of ReportingBusinessBase. A
' caller gets an instance from GetReport and sets the filters directly or through SourceList.
' GetReportData then runs the [rpt].[CostCentreList] procedure with those filters, and
' GetParameters adds a print-accounts flag taken from the job-costing settings. Both filters are
' CSLA managed properties, so their values live in the field manager, not in private fields.
Imports Calvefen.Vision.Platform.Validation
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Csla

Namespace Reporting.JobCosting
<Serializable()> Public Class CostCentreListReportPlatform
	Inherits ReportingBusinessBase(Of CostCentreListReportPlatform)

#Region "Business Methods"

    Private Shared ReadOnly IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As CostCentreListReportPlatform) c.IncludeInactive)

    ''' <summary>
    ''' Declares the flag as a filtering parameter shown in a check editor at position 0; the empty
    ''' last argument means no lookup SQL is needed to describe its value.
    ''' </summary>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0, "")>
    Public Property IncludeInactive As Boolean
        Get
            Return GetProperty(IncludeInactiveProperty)
        End Get
        Set(value As Boolean)
            SetProperty(IncludeInactiveProperty, value)
        End Set
    End Property

    Private Shared ReadOnly CostCentreIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(CostCentreListReportPlatform), New PropertyInfo(Of String)("CostCentreId"))
    Public Property CostCentreId() As String
        Get
            Return GetProperty(CostCentreIdProperty)
        End Get
        Set(value As String)
            SetProperty(CostCentreIdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Setting the source list only fills CostCentreId, so the caller's string becomes the
    ''' cost-centre filter unchanged.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList() As String
        Set(value As String)
            Me.CostCentreId = value
        End Set
    End Property

    Public Overrides Function GetReportData() As DataSet
        Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = connection.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[rpt].[CostCentreList]"
                cmd.Parameters.AddTableParameter("@CostCentreId", CostCentreId)
                cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                ' The table names are passed in order, so keep them matched to the result sets of
                ' [rpt].[CostCentreList] when either side changes.
                Return Me.LoadDataSet(cmd, "Company", "CostCentre", "PostingAccount")
            End Using
        End Using
    End Function

    Public Shared Function GetReport(ByVal defaultTemplate As String) As CostCentreListReportPlatform
        Return GetObject("Cost Centres", defaultTemplate)
    End Function
    Public Overrides Function GetParameters() As Collections.Generic.Dictionary(Of String, Object)

        Dim parameters = MyBase.GetParameters()
        ' PrintAccounts is True only when the job-costing post-by method has the CostCentre bit
        ' set. Dictionary.Add throws if the base already returned that key.
        parameters.Add("PrintAccounts", (DefaultManager.GetManager().JC.PostByMethod.HasFlag(JobPostByMethod.CostCentre)))
        Return parameters

    End Function

#End Region

End Class
End Namespace
