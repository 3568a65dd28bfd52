' A parameter object for the Job Summary report. Each filter and sort choice is a registered
' property whose ReportParameter attribute names the editor control, its category and its display
' order. Most of them also carry a SQL template that turns the selected IDs back into readable
' codes. The constructor seeds defaults and runs the validation rules straight away. GetReportData
' then passes the ID lists as table parameters and the flags, project and date as scalar values to
' [rpt].[JobSummary], loading Company and Job tables. SourceList feeds an externally supplied list
' into the job filter.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Reporting.JobCosting

  <Serializable()>
  Public Class JobSummaryReportPlatform
    Inherits ReportingBusinessBase(Of JobSummaryReportPlatform)

#Region " Business Methods "
    ''' <summary>
    ''' Numbering starts at 1, so an uninitialised value of 0 is not a named member. This is why the
    ''' constructor loads Code explicitly.
    ''' </summary>
    Public Enum JobSummaryReportSortBy
      Code = 1
      Name
    End Enum

    ''' <summary>
    ''' Also starts at 1, so the constructor loads None explicitly rather than relying on a zero
    ''' default.
    ''' </summary>
    Public Enum JobSummaryReportGroupBy
      None = 1
      Group
      Project
      Customer
    End Enum

    Private Shared ReadOnly SortByProperty As PropertyInfo(Of JobSummaryReportSortBy) =
    RegisterProperty(Of JobSummaryReportSortBy)(Function(c) c.SortBy)
    ''' <summary>
    ''' SortBy and GroupBy are the only parameters in the Sorting category, at orders 0 and 1. The
    ''' extra GetType argument tells the lookup editor which enumeration to list.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(JobSummaryReportSortBy), 0)>
    Public Property SortBy() As JobSummaryReportSortBy
      Get
        Return GetProperty(SortByProperty)
      End Get
      Set(ByVal Value As JobSummaryReportSortBy)
        SetProperty(SortByProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly GroupByProperty As PropertyInfo(Of JobSummaryReportGroupBy) =
    RegisterProperty(Of JobSummaryReportGroupBy)(Function(c) c.GroupBy)
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(JobSummaryReportGroupBy), 1)>
    Public Property GroupBy() As JobSummaryReportGroupBy
      Get
        Return GetProperty(GroupByProperty)
      End Get
      Set(ByVal Value As JobSummaryReportGroupBy)
        SetProperty(GroupByProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly ProcessDateProperty As PropertyInfo(Of DateTime) =
    RegisterProperty(Of DateTime)(Function(c) c.ProcessDate)

    <ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 0)>
    Public Property ProcessDate() As DateTime
      Get
        Return GetProperty(ProcessDateProperty)
      End Get
      Set(ByVal Value As DateTime)
        SetProperty(ProcessDateProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly GroupsProperty As PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.Groups)

    ''' <summary>
    ''' The {0} in the template is replaced with the selected IDs. The query concatenates each
    ''' matching [Code] with a comma, so IDs whose codes are A and B produce "A,B". The four other
    ''' multi-select filters use the same pattern against their own tables. The ReportRequired
    ''' attribute makes an empty value a broken rule with the given message.
    ''' </summary>
    <Vision.Platform.Validation.ReportRequired(ErrorMessage:="The Group field is required.")>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1,
      "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[JobGroup] WHERE [JobGroupId] IN ({0});SELECT @Output")>
    Public Property Groups() As String
      Get
        Return GetProperty(GroupsProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(GroupsProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly SortCodesProperty As PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.SortCodes)
    <Vision.Platform.Validation.ReportRequired(ErrorMessage:="The Sort Code field is required.")>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2,
      "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
    Public Property SortCodes() As String
      Get
        Return GetProperty(SortCodesProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(SortCodesProperty, Value)
      End Set
    End Property

    ''' <summary>
    ''' The extra "Jobs" argument gives this property a friendly name that differs from JobId.
    ''' </summary>
    Private Shared ReadOnly JobIdProperty As PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.JobId, "Jobs")

    <Vision.Platform.Validation.ReportRequired(ErrorMessage:="The Job field is required.")>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3,
      "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Job] WHERE [JobId] IN ({0});SELECT @Output")>
    Public Property JobId() As String
      Get
        Return GetProperty(JobIdProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(JobIdProperty, Value)
      End Set
    End Property


    Private Shared ReadOnly StatusesProperty As PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.Statuses)
    <Vision.Platform.Validation.ReportRequired(ErrorMessage:="The Status field is required.")>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobStatusCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4,
      "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Status] WHERE [StatusId] IN ({0});SELECT @Output")>
    Public Property Statuses() As String
      Get
        Return GetProperty(StatusesProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(StatusesProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly ProjectProperty As PropertyInfo(Of Integer) =
    RegisterProperty(Of Integer)(Function(c) c.Project)
    <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 5,
      "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
    Public Property Project() As Integer
      Get
        Return GetProperty(ProjectProperty)
      End Get
      Set(ByVal Value As Integer)
        SetProperty(ProjectProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly CustomersProperty As PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.Customers)
    <Vision.Platform.Validation.ReportRequired(ErrorMessage:="The Customer field is required.")>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6,
      "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
    Public Property Customers() As String
      Get
        Return GetProperty(CustomersProperty)
      End Get
      Set(ByVal Value As String)
        SetProperty(CustomersProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly IncludeInactiveProperty As PropertyInfo(Of Boolean) =
    RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 7)>
    Public Property IncludeInactive() As Boolean
      Get
        Return GetProperty(IncludeInactiveProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(IncludeInactiveProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly IncludeOnlyWithTransactionsProperty As PropertyInfo(Of Boolean) =
    RegisterProperty(Of Boolean)(Function(c) c.IncludeOnlyWithTransactions)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8)>
    Public Property IncludeOnlyWithTransactions() As Boolean
      Get
        Return GetProperty(IncludeOnlyWithTransactionsProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(IncludeOnlyWithTransactionsProperty, Value)
      End Set
    End Property

    Private Shared ReadOnly IncludeSubProjectsProperty As PropertyInfo(Of Boolean) =
    RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProjects)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 9)>
    Public Property IncludeSubProjects() As Boolean
      Get
        Return GetProperty(IncludeSubProjectsProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(IncludeSubProjectsProperty, Value)
      End Set
    End Property

#End Region

#Region " Overrides "
    Public Overrides WriteOnly Property SourceList() As String
      Set(ByVal value As String)
        JobId = value
      End Set
    End Property

    ''' <summary>
    ''' While IsSerialized is true, every property write is permitted without consulting the base
    ''' check. Otherwise the base class decides per property name.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If IsSerialized Then
        Return True
      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If
    End Function
#End Region

#Region " Business Rules "
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      With ValidationRules

      End With
    End Sub

#End Region

#Region " Constructors "
    ''' <summary>
    ''' The constructor is public, unlike the private one in the pre-invoice report. The defaults
    ''' are loaded with LoadProperty rather than the property setters, so they go in without passing
    ''' through the setters.
    ''' </summary>
    Public Sub New()
      LoadProperty(ProcessDateProperty, Vision.Platform.Common.UserDefaultManager.GetManager.CM.SystemDate)
      ' The five required ID-list filters all start as "-2". This gives each ReportRequired rule a
      ' non-empty value to check when CheckRules runs below.
      LoadProperty(SortCodesProperty, "-2")
      LoadProperty(StatusesProperty, "-2")
      LoadProperty(GroupsProperty, "-2")
      LoadProperty(JobIdProperty, "-2")
      LoadProperty(CustomersProperty, "-2")

      LoadProperty(SortByProperty, JobSummaryReportSortBy.Code)
      LoadProperty(GroupByProperty, JobSummaryReportGroupBy.None)
      LoadProperty(IncludeInactiveProperty, False)
      ' IncludeOnlyWithTransactions starts True while IncludeInactive starts False, so a fresh
      ' report covers active jobs with transactions only.
      LoadProperty(IncludeOnlyWithTransactionsProperty, True)

      ' Runs every registered rule against the seeded values, so the object's broken-rule state is
      ' already current when construction ends.
      ValidationRules.CheckRules()
    End Sub
#End Region

#Region " Data Access "
    ''' <summary>
    ''' Thin factory that passes the report name "Job Summary" and the template to the base
    ''' GetObject.
    ''' </summary>
    Public Shared Function GetReport(ByVal defaultTemplate As String) As JobSummaryReportPlatform
      Return GetObject("Job Summary", defaultTemplate)
    End Function

    Public Overrides Function GetReportData() As DataSet

      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        ' CreateReportCommand receives the open connection and the procedure name. The five string
        ' lists go through AddTableParameter, while project, flags and date are added as plain
        ' values.
        Using cmd = ConnectionManager.CreateReportCommand(ctx.Connection, "[rpt].[JobSummary]")

          cmd.Parameters.AddTableParameter("@JobId", JobId)
          cmd.Parameters.AddTableParameter("@GroupId", Groups)
          cmd.Parameters.AddTableParameter("@StatusId", Statuses)
          cmd.Parameters.AddTableParameter("@CustomerId", Customers)
          cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)

          cmd.Parameters.AddWithValue("@ProjectId", Project)
          cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
          cmd.Parameters.AddWithValue("@IncludeOnlyWithTransactions", IncludeOnlyWithTransactions)
          cmd.Parameters.AddWithValue("@IncludeSubProjects", IncludeSubProjects)
          cmd.Parameters.AddWithValue("@ProcessingDate", ProcessDate)
          ' The names given label the returned tables Company and Job. Both Using blocks dispose
          ' their objects after the DataSet is filled.
          Return LoadDataSet(cmd, "Company", "Job")
        End Using
      End Using

    End Function
#End Region
  End Class

End Namespace
