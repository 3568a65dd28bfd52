' Builds the data and parameters for a job-group list report on top of ReportingBusinessBase.
' GetReport creates the instance, and SourceList or the properties set the group filter and the
' inactive switch. GetReportData passes both to the [rpt].[JobGroupList] procedure and loads the
' result into a DataSet. GetParameters adds a print-accounts flag from the job-costing settings.
Imports Calvefen.Vision.Platform.Validation
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Csla

Namespace Reporting.JobCosting
<Serializable()> Public Class JobGroupListReportPlatform
	Inherits ReportingBusinessBase(Of JobGroupListReportPlatform)

#Region "Business Methods"

    Private Shared ReadOnly JobGroupIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(GetType(JobGroupListReportPlatform), New PropertyInfo(Of String)("JobGroupId"))
    Public Property JobGroupId() As String
        Get
            Return GetProperty(JobGroupIdProperty)
        End Get
        Set(value As String)
            SetProperty(JobGroupIdProperty, value)
        End Set
    End Property

    Private Shared ReadOnly IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As JobGroupListReportPlatform) c.IncludeInactive)


    ''' <summary>
    ''' Declares the flag as a filtering parameter shown in a check editor at position 0, with no
    ''' lookup SQL for its display text.
    ''' </summary>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 0, "")>
    Public Property IncludeInactive As Boolean
        Get
            Return GetProperty(IncludeInactiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(IncludeInactiveProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' A source list only sets JobGroupId, so the incoming string becomes the group filter as is.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList() As String
        Set(ByVal value As String)
            Me.JobGroupId = value
        End Set
    End Property

    Public Overrides Function GetReportData() As DataSet

        Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = connection.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[rpt].[JobGroupList]"

                ' The procedure's parameter is @GroupId, not @JobGroupId. The raw JobGroupId
                ' string goes through AddTableParameter, so an empty or unset value reaches the
                ' procedure unchanged.
                cmd.Parameters.AddTableParameter("@GroupId", Me.JobGroupId)
                cmd.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)

                ' Table names are passed in order and must stay matched to the result sets of
                ' [rpt].[JobGroupList].
                Return Me.LoadDataSet(cmd, "Company", "JobGroup", "PostingAccount")
            End Using
        End Using

    End Function

    Public Shared Function GetReport(ByVal defaultTemplate As String) As JobGroupListReportPlatform
        Return GetObject("Job Groups", defaultTemplate)
    End Function
    Public Overrides Function GetParameters() As Collections.Generic.Dictionary(Of String, Object)

        Dim parameters = MyBase.GetParameters()
        ' PrintAccounts is True only when the post-by method includes the JobGroup bit; it uses
        ' JobGroup here, where the cost-centre report uses CostCentre.
        parameters.Add("PrintAccounts", (DefaultManager.GetManager().JC.PostByMethod.HasFlag(JobPostByMethod.JobGroup)))
        Return parameters

    End Function

#End Region

End Class
End Namespace
