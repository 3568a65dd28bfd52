' Builds a filtered, sortable job list report on top of ReportingBusinessBase. Each filter is a
' CSLA managed property whose ReportParameter attribute gives the editor, category, display order
' and a SQL batch that turns the chosen ids into readable codes. The constructor loads starting
' values and runs the validation rules, so ReportRequired checks apply from the start.
' GetReportData then sends every filter to the [rpt].[JobList] procedure, either as a table
' parameter or as a scalar.
Imports Calvefen.Vision.Platform.Validation
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Csla

Namespace Reporting.JobCosting
<Serializable()> Public Class JobListReportPlatform
	Inherits ReportingBusinessBase(Of JobListReportPlatform)

#Region "Business Methods"

    Private Shared ReadOnly SortByProperty As PropertyInfo(Of JobListReportSortBy) = RegisterProperty(Of JobListReportSortBy)(Function(c As JobListReportPlatform) c.SortBy)

    ''' <summary>
    ''' SortBy is the only parameter in the Sorting category. Its editor is built from the
    ''' JobListReportSortBy enum given by GetType.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit",
                     ParameterControlCategory.Sorting,
                     GetType(JobListReportSortBy),
                     0, "")>
    Public Property SortBy As JobListReportSortBy
        Get
            Return GetProperty(SortByProperty)
        End Get
        Set(ByVal value As JobListReportSortBy)
            SetProperty(SortByProperty, value)
        End Set
    End Property

    Private Shared ReadOnly GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Groups)
    ''' <summary>
    ''' The lookup batch puts the chosen ids into IN ({0}) and joins the matching Code values with
    ''' commas through COALESCE. For example, ids 3,5 with codes A and B give "A,B". The
    ''' NVARCHAR(255) variable cuts off longer results.
    ''' </summary>
    <Platform.Validation.ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 0, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[JobGroup] WHERE [JobGroupId] IN ({0});SELECT @Output")>
    Public Property Groups() As String
        Get
            Return GetProperty(GroupsProperty)
        End Get
        Set(value As String)
            SetProperty(GroupsProperty, value)
        End Set
    End Property


    Private Shared ReadOnly SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.SortCodes)
    ''' <summary>
    ''' The same comma-joining lookup as Groups, but for [cm].[SortCode], shown at position 1.
    ''' </summary>
    <Platform.Validation.ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
    Public Property SortCodes() As String
        Get
            Return GetProperty(SortCodesProperty)
        End Get
        Set(value As String)
            SetProperty(SortCodesProperty, value)
        End Set
    End Property


    Private Shared ReadOnly StatusIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Statuses)
    ''' <summary>
    ''' The field is named StatusIdProperty, but the lambda registers it under the property name
    ''' Statuses.
    ''' </summary>
    <Platform.Validation.ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobStatusCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Status] WHERE [StatusId] IN ({0});SELECT @Output")>
    Public Property Statuses() As String
        Get
            Return GetProperty(StatusIdProperty)
        End Get
        Set(value As String)
            SetProperty(StatusIdProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' This registration also gives "Jobs" as an extra argument, so it is registered differently
    ''' from the other list filters.
    ''' </summary>
    Private Shared ReadOnly JobsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Jobs, "Jobs")
    <Platform.Validation.ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Job] WHERE [JobId] IN ({0});SELECT @Output")>
    Public Property Jobs() As String
        Get
            Return GetProperty(JobsProperty)
        End Get
        Set(value As String)
            SetProperty(JobsProperty, value)
        End Set
    End Property


    Private Shared ReadOnly CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Customers)
    <Platform.Validation.ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
    Public Property Customers() As String
        Get
            Return GetProperty(CustomersProperty)
        End Get
        Set(value As String)
            SetProperty(CustomersProperty, value)
        End Set
    End Property


    Private Shared ReadOnly ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As JobListReportPlatform) c.Project)
    ''' <summary>
    ''' Project holds one id, so its lookup uses = {0} instead of IN and formats the text as Code
    ''' (Name). It is not set in the constructor, so it starts at 0.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
    Public Property Project As Integer
        Get
            Return GetProperty(ProjectProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(ProjectProperty, value)
        End Set
    End Property

    Private Shared ReadOnly IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As JobListReportPlatform) c.IncludeSubProjects)

    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8, "")>
    Public Property IncludeSubProjects As Boolean
        Get
            Return GetProperty(IncludeSubProjectsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(IncludeSubProjectsProperty, value)
        End Set
    End Property

    Private Shared ReadOnly IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c As JobListReportPlatform) c.IncludeInactive)

    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 9, "")>
    Public Property IncludeInactive As Boolean
        Get
            Return GetProperty(IncludeInactiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(IncludeInactiveProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' A source list only sets the Jobs filter; the other filters keep their current values.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList() As String
        Set(ByVal value As String)
            Me.Jobs = value
        End Set
    End Property

    Public Shared Function GetReport(ByVal defaultTemplate As String) As JobListReportPlatform
        Return GetObject("Jobs", defaultTemplate)
    End Function

    ''' <summary>
    ''' LoadProperty sets starting values without going through SetProperty. The five list filters
    ''' get "-2", SortBy gets Code and IncludeInactive gets False.
    ''' </summary>
    Public Sub New()
        Me.LoadProperty(SortCodesProperty, "-2")
        Me.LoadProperty(GroupsProperty, "-2")
        Me.LoadProperty(JobsProperty, "-2")
        Me.LoadProperty(StatusIdProperty, "-2")
        Me.LoadProperty(CustomersProperty, "-2")
        Me.LoadProperty(SortByProperty, JobListReportSortBy.Code)
        Me.LoadProperty(IncludeInactiveProperty, False)
        ' Rules run after every starting value is loaded, so the ReportRequired checks see those
        ' values and not empty strings.
        ValidationRules.CheckRules()
    End Sub


    Public Overrides Function GetReportData() As DataSet

        Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = connection.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[rpt].[JobList]"

                ' The five list filters go in as table parameters straight from their strings.
                ' Project and the two flags go in as plain scalars through AddWithValue.
                cmd.Parameters.AddTableParameter("@JobId", Me.Jobs)
                cmd.Parameters.AddTableParameter("@GroupId", Me.Groups)
                cmd.Parameters.AddTableParameter("@StatusId", Me.Statuses)
                cmd.Parameters.AddTableParameter("@CustomerId", Me.Customers)
                cmd.Parameters.AddTableParameter("@SortCodeId", Me.SortCodes)
                cmd.Parameters.AddWithValue("@ProjectId", Me.Project)
                cmd.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)
                cmd.Parameters.AddWithValue("@IncludeSubProjects", Me.IncludeSubProjects)

                ' Only two table names are passed, so [rpt].[JobList] must return its company set
                ' first and the job rows second.
                Return Me.LoadDataSet(cmd, "Company", "JobList")
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Code = 1 and Name = 2 leave 0 unused, so an unset SortBy matches neither member; the
    ''' constructor avoids this by loading Code.
    ''' </summary>
    Public Enum JobListReportSortBy
        Code = 1
        Name = 2
    End Enum

#End Region

End Class
End Namespace
