' Holds the parameters for an outstanding retentions report as a CSLA business object and fetches
' the report's data with them. The constructor loads default filters, grouping, sorting and a date
' range, then runs the validation rules once. While PeriodChoice is anything but Custom,
' CanWriteProperty blocks edits to the two dates. The period rule is the only route that writes
' them then, because it runs inside BypassPropertyChecks. GetReportData sends every filter, the
' dates and the project settings to one stored procedure and returns its result sets as a DataSet.
Imports Csla
Imports Calvefen.Vision.Platform.Core.ReportModel
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports System.Reflection
Imports Calvefen.Vision.Platform.Core.Enumerations.Reporting.JobCosting
Imports Calvefen.Vision.Platform.Common.Resources

Namespace Reporting.JobCosting

    ''' <summary>
    ''' Outstanding Retentions report
    ''' </summary>
    <Serializable>
    Public Class OutstandingRetentionsReportPlatform : Inherits ReportingBusinessBase(Of OutstandingRetentionsReportPlatform)
        Implements IDateRange

#Region "Properties"
        ''' <summary>
        ''' Code and Description are the two orderings offered; SortBy's ReportParameter hands this
        ''' enum type to an EnumerationLookUpEdit in the Sorting category.
        ''' </summary>
        Public Enum JobOutstandingRetentionsReportSortBy
            Code = 0
            Description = 1
        End Enum

        ''' <summary>
        ''' None is the default loaded by the constructor; the other three values pick a
        ''' customer-based grouping.
        ''' </summary>
        Public Enum JobOutstandingRetentionsReportGroupBy
            None = 0
            CustomerCode = 1
            CustomerGroup = 2
            CustomerSortCode = 3
        End Enum

        ''' <summary>
        ''' SortBy and GroupBy both carry the Sorting category with the numbers 0 and 1, while the
        ''' filter parameters below carry Filtering with 1 through 9.
        ''' </summary>
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of JobOutstandingRetentionsReportSortBy) = RegisterProperty(Of JobOutstandingRetentionsReportSortBy)(Function(c) c.SortBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(JobOutstandingRetentionsReportSortBy), 0, "")>
        Public Property SortBy() As JobOutstandingRetentionsReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As JobOutstandingRetentionsReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of JobOutstandingRetentionsReportGroupBy) = RegisterProperty(Of JobOutstandingRetentionsReportGroupBy)(Function(c) c.GroupBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(JobOutstandingRetentionsReportGroupBy), 1, "")>
        Public Property GroupBy() As JobOutstandingRetentionsReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal value As JobOutstandingRetentionsReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Only this registration passes an explicit friendly name ("Jobs"); the others use the
        ''' overload without one.
        ''' </summary>
        Private Shared ReadOnly _JobsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Jobs, "Jobs")
        ''' <summary>
        ''' The SQL template joins the Code of every Job whose id is listed in {0} into one
        ''' comma-separated string, so ids 3,7 with codes A and B yield "A,B". The customer and sort
        ''' code templates below work the same way on their own tables.
        ''' </summary>
        <ReportRequired>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Job] WHERE [JobId] IN ({0});SELECT @Output")>
        Public Property Jobs() As String
            Get
                Return GetProperty(_JobsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_JobsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _JobGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobGroups)
        <ReportRequired>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[JobGroup] WHERE [JobGroupId] IN ({0});SELECT @Output")>
        Public Property JobGroups() As String
            Get
                Return GetProperty(_JobGroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_JobGroupsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other six comma-separated filters, JobStatusCodes carries no ReportRequired
        ''' attribute.
        ''' </summary>
        Private Shared ReadOnly _JobStatusCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobStatusCodes)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobStatusCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Status] WHERE [StatusId] IN ({0});SELECT @Output")>
        Public Property JobStatusCodes() As String
            Get
                Return GetProperty(_JobStatusCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_JobStatusCodesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' JobSortCodes and CustomerSortCodes both resolve their ids against [cm].[SortCode], so
        ''' the same id list gives the same codes for either filter.
        ''' </summary>
        Private Shared ReadOnly _JobSortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobSortCodes)
        <ReportRequired>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
        Public Property JobSortCodes() As String
            Get
                Return GetProperty(_JobSortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_JobSortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
        <ReportRequired>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
        Public Property Customers() As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CustomersProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomerGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerGroups)
        <ReportRequired>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output")>
        Public Property CustomerGroups() As String
            Get
                Return GetProperty(_CustomerGroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CustomerGroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomerSortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerSortCodes)
        <ReportRequired>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
        Public Property CustomerSortCodes() As String
            Get
                Return GetProperty(_CustomerSortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CustomerSortCodesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Project is a single integer id rather than a list, so its template compares with = {0}
        ''' and formats one project as "Code (Name)".
        ''' </summary>
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
        Public Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProjects)
        ''' <summary>
        ''' IncludeSubProjects only matters alongside a positive Project; ValidProject forces it
        ''' back to False otherwise.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 9, "")>
        Public Property IncludeSubProjects() As Boolean
            Get
                Return GetProperty(_IncludeSubProjectsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeSubProjectsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Gets and sets the Period Choice
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        ''' <summary>
        ''' The three IDateRange members have no ReportParameter attribute, unlike the filters
        ''' above.
        ''' </summary>
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Start Date
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate() As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' End Date
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate() As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Governs which properties callers may set; the date lock here is what keeps the dates
        ''' tied to a non-custom period choice.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' When IsSerialized is set, every property is writable and the date lock below is
            ' skipped.
            If Me.IsSerialized Then
                Return True
            End If

            ' With PeriodChoice at CurrentPeriod, a write to StartDate or EndDate is refused here.
            ' With Custom, the decision falls through to the base class.
            If (propertyName = _StartDateProperty.Name OrElse
                propertyName = _EndDateProperty.Name) AndAlso PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function
#End Region

#Region "Business Rules & Validation"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                ' Registers the shared financial date range rules for the two dates and the period
                ' choice. UpdatePeriodChoice is passed as the handler for period choice changes.
                CommonRules.AddFinancialDateRangeRules(Of OutstandingRetentionsReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
                ' ValidProject never breaks the object; it is registered only for its side effect
                ' on IncludeSubProjects.
                .AddRule(Of OutstandingRetentionsReportPlatform)(AddressOf ValidProject, _ProjectProperty)
                ' Under CSLA this makes a change to IncludeSubProjects also rerun the Project
                ' rules, so ticking it with no project selected is undone by ValidProject.
                .AddDependentProperty(_IncludeSubProjectsProperty, _ProjectProperty)
            End With
        End Sub


        ''' <summary>
        ''' Always returns True. When Project is 0 or negative, it clears IncludeSubProjects through
        ''' LoadProperty, which sets the value without routing it back through SetProperty and its
        ''' rule checks.
        ''' </summary>
        Private Shared Function ValidProject(ByVal target As OutstandingRetentionsReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.Project <= 0 Then
                target.LoadProperty(_IncludeSubProjectsProperty, False)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Wraps the shared period-change handler in BypassPropertyChecks so any property writes it
        ''' makes skip the property checks. Without this, CanWriteProperty would refuse its writes
        ''' to the dates whenever PeriodChoice is not Custom.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As OutstandingRetentionsReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

#End Region ' Manage Business Rules & Validation

#Region "Factory Methods"

        ''' <summary>
        ''' Creates new object
        ''' </summary>
        Public Sub New()
            ' Default Ranges
            LoadProperty(_JobsProperty, "-2")
            ' Every comma-separated filter, Jobs included, starts as "-2"; GetReportData passes
            ' that string on unchanged when the user picks nothing.
            LoadProperty(_JobGroupsProperty, "-2")
            LoadProperty(_JobStatusCodesProperty, "-2")
            LoadProperty(_JobSortCodesProperty, "-2")

            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_CustomerGroupsProperty, "-2")
            LoadProperty(_CustomerSortCodesProperty, "-2")

            LoadProperty(_IncludeSubProjectsProperty, False)

            ' Grouping
            LoadProperty(_GroupByProperty, JobOutstandingRetentionsReportGroupBy.None)

            'Set the default period choice and dates
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            ' The default range runs from one month before the system date up to it; AddMonths
            ' clamps the day, so a system date on day 31 starts on the previous month's last day
            ' when that month is shorter.
            LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-1))
            LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)

            ' Sorting
            LoadProperty(_SortByProperty, JobOutstandingRetentionsReportSortBy.Code)

            ' The base creation runs only after every default is loaded. CheckRules then evaluates
            ' the rules against those defaults, including the period-choice rule and ValidProject.
            MyBase.DataPortal_Create()
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Retrieves the Outstanding Retentions Report object
        ''' </summary>
        ''' <param name="defaultTemplate"></param>
        Public Shared Function GetReport(defaultTemplate As String) As OutstandingRetentionsReportPlatform
            ' Loads the report object registered under the "Outstanding Retentions" name, with the
            ' caller's template name as its default.
            Return GetObject("Outstanding Retentions", defaultTemplate)
        End Function

#End Region ' Factory Methods

#Region "Data Targetting"

        ''' <summary>
        ''' Retrieves the report data
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            ' Opens a platform company connection for this call only; both Using blocks dispose
            ' the command and connection once the DataSet is built or an exception escapes.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[JobOutstandingRetentions]")
                    ' The seven comma-separated filter strings go through AddTableParameter, and
                    ' the scalar values below go through AddWithValue.
                    cmd.Parameters.AddTableParameter("@JobId", Jobs)
                    cmd.Parameters.AddTableParameter("@JobGroupId", JobGroups)
                    cmd.Parameters.AddTableParameter("@JobStatusId", JobStatusCodes)
                    cmd.Parameters.AddTableParameter("@JobSortCodeId", JobSortCodes)

                    cmd.Parameters.AddTableParameter("@CustomerId", Customers)
                    cmd.Parameters.AddTableParameter("@CustomerGroupId", CustomerGroups)
                    cmd.Parameters.AddTableParameter("@CustomerSortCodeId", CustomerSortCodes)

                    ' Both dates are sent as held; while PeriodChoice is not Custom they hold
                    ' whatever the period rule last wrote.
                    cmd.Parameters.AddWithValue("@StartDate", StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", EndDate)
                    ' A Project of 0 is passed as is, and by then ValidProject has set
                    ' IncludeSubProjects to False.
                    cmd.Parameters.AddWithValue("@ProjectId", Project)
                    cmd.Parameters.AddWithValue("@IncludeSubProjects", IncludeSubProjects)

                    ' The four names are given for the procedure's result sets, in the order
                    ' Company, Retention, JobTable, CustomerTable.
                    Return LoadDataSet(cmd, "Company", "Retention", "JobTable", "CustomerTable")
                End Using
            End Using
        End Function
#End Region ' Data Targetting

    End Class

End Namespace
