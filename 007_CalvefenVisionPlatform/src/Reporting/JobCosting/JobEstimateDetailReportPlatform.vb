' Defines the parameter object for the job estimate detail report. It holds the user's sort,
' grouping, filter and date choices as CSLA managed properties, and fills them with defaults in
' the constructor. Date writes are gated by the period choice, and validation rules keep the date
' range and the sub-project flag consistent. GetReportData reads the current values at fetch time
' and turns them into parameters for one stored procedure, whose results are loaded into a
' four-table DataSet. GetReport is the named entry point that ties the object to its report title
' and template.
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Classes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Reporting.JobCosting

    ''' <summary>
    ''' Serializable because the CSLA business object may be copied or moved across tiers, and
    ''' CanWriteProperty relies on IsSerialized to let values through while that happens.
    ''' </summary>
    <Serializable>
    Public Class JobEstimateDetailReportPlatform : Inherits ReportingBusinessBase(Of JobEstimateDetailReportPlatform) : Implements IDateRange

#Region " Properties "

        ''' <summary>
        ''' Sort order offered in the sorting parameter editor; the constructor defaults it to
        ''' JobCode.
        ''' </summary>
        Public Enum JobEstimateDetailReportSortBy
            JobCode
            JobDescription
        End Enum

        ''' <summary>
        ''' Grouping choices shown in the sorting category; None is the constructor default.
        ''' </summary>
        Public Enum JobEstimateDetailReportGroupBy
            None
            Stage
            CostCentre
            CostCategory
            Estimate
        End Enum

        ''' <summary>
        ''' Registered CSLA property info; every accessor in this class goes through
        ''' GetProperty/SetProperty, so authorization and validation rules run on each set.
        ''' </summary>
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of JobEstimateDetailReportSortBy) = RegisterProperty(Of JobEstimateDetailReportSortBy)(Function(c) c.SortBy)
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(JobEstimateDetailReportSortBy), 0, "")>
        Public Property SortBy() As JobEstimateDetailReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As JobEstimateDetailReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of JobEstimateDetailReportGroupBy) = RegisterProperty(Of JobEstimateDetailReportGroupBy)(Function(c) c.GroupBy)
        <Required>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(JobEstimateDetailReportGroupBy), 1, "")>
        Public Property GroupBy() As JobEstimateDetailReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal value As JobEstimateDetailReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Multi-select filters like this one are kept as a single string rather than a list.
        ''' GetReportData hands that string to AddTableParameter, and the attribute's query joins
        ''' the Code values for the ids put into {0} into one comma-separated display text.
        ''' </summary>
        Private Shared ReadOnly _JobsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Jobs, "Jobs")
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Job] WHERE [JobId] IN ({0});SELECT @Output")>
        Public Property Jobs() As String
            Get
                Return GetProperty(_JobsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_JobsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[JobGroup] WHERE [JobGroupId] IN ({0});SELECT @Output")>
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CostCentresProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCentres)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CostCentreCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[CostCentre] WHERE [CostCentreId] IN ({0});SELECT @Output")>
        Public Property CostCentres() As String
            Get
                Return GetProperty(_CostCentresProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CostCentresProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StagesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Stages)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.StageCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Stage] WHERE [StageId] IN ({0});SELECT @Output")>
        Public Property Stages() As String
            Get
                Return GetProperty(_StagesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_StagesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
        Public Property Customers() As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CustomersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Single project id with a look-up editor rather than a checked list. Its attribute query
        ''' formats one project as Code followed by Name in brackets. The value 0 or below counts as
        ''' no project in ValidProject.
        ''' </summary>
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
        Public Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _JobStatusCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobStatusCodes)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobStatusCheckedComboBoxEdit", ParameterControlCategory.Filtering, 9, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Status] WHERE [StatusId] IN ({0});SELECT @Output")>
        Public Property JobStatusCodes() As String
            Get
                Return GetProperty(_JobStatusCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_JobStatusCodesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Estimate status filter backed by an enumeration, so it uses the enumeration checked
        ''' editor with the enum type. Its display query reads the status text from the core status
        ''' table.
        ''' </summary>
        Private Shared ReadOnly _JobEstimateStatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobEstimateStatus)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.EnumerationCheckedComboBoxEdit", ParameterControlCategory.Filtering, GetType(Core.Enumerations.JobEstimateStatus), 17, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [JobEstimateStatus] FROM [core].[JobEstimateStatus] WHERE [JobEstimateStatusId] IN ({0});SELECT @Output")>
        Public Property JobEstimateStatus() As String
            Get
                Return GetProperty(_JobEstimateStatusProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_JobEstimateStatusProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' StartDate, EndDate and PeriodChoice carry no ReportParameter attribute; they implement
        ''' IDateRange and are driven by the financial date range rules.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate() As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate() As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of Core.Enumerations.FinancialPeriodAndDateChoice) = RegisterProperty(Of Core.Enumerations.FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Public Property PeriodChoice() As Core.Enumerations.FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As Core.Enumerations.FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' ShowTransactionLines, like SortBy and GroupBy, is not sent to the stored procedure in
        ''' GetReportData.
        ''' </summary>
        Private Shared ReadOnly _ShowTransactionLinesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowTransactionLines)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 13, "")>
        Public Property ShowTransactionLines() As Boolean
            Get
                Return GetProperty(_ShowTransactionLinesProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ShowTransactionLinesProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Cleared by ValidProject whenever Project is not a positive id.
        ''' </summary>
        Private Shared ReadOnly _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProjects)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 14, "")>
        Public Property IncludeSubProjects() As Boolean
            Get
                Return GetProperty(_IncludeSubProjectsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeSubProjectsProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _CostCategoriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCategories)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CostCategoryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 15, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[CostCategory] WHERE [CostCategoryId] IN ({0});SELECT @Output")>
        Public Property CostCategories() As String
            Get
                Return GetProperty(_CostCategoriesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CostCategoriesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 16, "")>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

#End Region

#Region " Business rules "

        ''' <summary>
        ''' Gatekeeper for property writes. It is consulted before SetProperty stores a value, so
        ''' returning False makes a date assignment fail authorization.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            ' While the object is being serialized every property must be writable, otherwise
            ' restoring state would be refused by the period rule below.
            If Me.IsSerialized Then Return True

            ' Start and end dates are only user-editable in Custom mode. With PeriodChoice =
            ' CurrentPeriod, for example, setting StartDate is refused here, and the dates can
            ' only change through UpdatePeriodChoice.
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If PeriodChoice <> Core.Enumerations.FinancialPeriodAndDateChoice.Custom Then Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

        ''' <summary>
        ''' Registers the validation rules; the constructor's CheckRules call runs them once against
        ''' the defaults.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            With ValidationRules

                ' Shared financial date rules tie StartDate, EndDate and PeriodChoice together;
                ' UpdatePeriodChoice is the callback they use when the period choice changes.
                CommonRules.AddFinancialDateRangeRules(Of JobEstimateDetailReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)

                .AddRule(Of JobEstimateDetailReportPlatform)(AddressOf ValidProject, _ProjectProperty)
                ' Makes IncludeSubProjects depend on Project in the rule engine, so a change to
                ' IncludeSubProjects re-runs the Project rule. That way ValidProject can clear the
                ' flag again if no project is chosen.
                .AddDependentProperty(_IncludeSubProjectsProperty, _ProjectProperty)

            End With

        End Sub

        ''' <summary>
        ''' Never reports a broken rule, since it always returns True; its only effect is a
        ''' correction. If Project is 0 or negative, IncludeSubProjects is forced to False, so
        ''' ticking the box with no project leaves it unticked. LoadProperty is used so the reset
        ''' does not itself trigger another rule check.
        ''' </summary>
        Private Shared Function ValidProject(ByVal target As JobEstimateDetailReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.Project <= 0 Then
                target.LoadProperty(_IncludeSubProjectsProperty, False)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Wraps the shared period-change logic in BypassPropertyChecks. That logic can then write
        ''' StartDate and EndDate even when CanWriteProperty would refuse them because PeriodChoice
        ''' is not Custom.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As JobEstimateDetailReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Public constructor that sets every parameter to its default via LoadProperty, which
        ''' stores values without authorization checks or rule runs.
        ''' </summary>
        Public Sub New()

            ' Each multi-select filter starts at the same string value "-2", which GetReportData
            ' passes unchanged to AddTableParameter.
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_JobsProperty, "-2")
            LoadProperty(_CostCentresProperty, "-2")
            LoadProperty(_CostCategoriesProperty, "-2")
            LoadProperty(_JobStatusCodesProperty, "-2")
            LoadProperty(_StagesProperty, "-2")
            LoadProperty(_CustomersProperty, "-2")
            ' Transaction lines shown by default; sub-projects and inactive items excluded.
            LoadProperty(_ShowTransactionLinesProperty, True)
            LoadProperty(_IncludeSubProjectsProperty, False)
            LoadProperty(_IncludeInactiveProperty, False)

            ' Default range runs from one month before the system date up to it. AddMonths clamps
            ' the day, so a system date on the 31st starts on the last day of a shorter previous
            ' month.
            LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
            LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_GroupByProperty, JobEstimateDetailReportGroupBy.None)
            ' PeriodChoice starts as CurrentPeriod, not Custom, so the dates loaded above cannot
            ' be edited until the user switches to Custom.
            LoadProperty(_PeriodChoiceProperty, Core.Enumerations.FinancialPeriodAndDateChoice.CurrentPeriod)

            LoadProperty(_SortByProperty, JobEstimateDetailReportSortBy.JobCode)

            LoadProperty(_JobEstimateStatusProperty, "-2")

            ' Runs every registered rule after all defaults are in place, so rules that read
            ' several properties see complete values and the object starts with an accurate
            ' broken-rule state.
            ValidationRules.CheckRules()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Factory that returns the report object by its title "Job Estimate Details" and the
        ''' supplied default template.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As JobEstimateDetailReportPlatform
            Return GetObject("Job Estimate Details", defaultTemplate)
        End Function

#End Region

#Region " Data Methods "

        ''' <summary>
        ''' Builds and runs the "[rpt].[JobEstimateDetails]" report command on the platform company
        ''' connection. Every filter string becomes a table parameter, and dates, project and the
        ''' two flags become scalar values. Both the connection manager and the command are disposed
        ''' by the Using blocks, even when loading throws.
        ''' </summary>
        Public Overrides Function GetReportData() As System.Data.DataSet
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[JobEstimateDetails]")
                    cmd.Parameters.AddTableParameter("@JobId", Me.Jobs)
                    cmd.Parameters.AddTableParameter("@CustomerId", Me.Customers)
                    cmd.Parameters.AddTableParameter("@GroupId", Me.Groups)
                    cmd.Parameters.AddTableParameter("@SortCodeId", Me.SortCodes)
                    cmd.Parameters.AddTableParameter("@StageId", Me.Stages)
                    cmd.Parameters.AddTableParameter("@StatusId", Me.JobStatusCodes)
                    cmd.Parameters.AddTableParameter("@CostCentreId", Me.CostCentres)
                    cmd.Parameters.AddTableParameter("@CostCategoryId", Me.CostCategories)
                    cmd.Parameters.AddTableParameter("@JobEstimateStatusId", Me.JobEstimateStatus)
                    cmd.Parameters.AddWithValue("@StartDate", Me.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", Me.EndDate)
                    ' Project goes in as the raw integer, so 0 is sent when no project is chosen.
                    ' In that case ValidProject has already forced IncludeSubProjects to False.
                    cmd.Parameters.AddWithValue("@ProjectId", Me.Project)
                    cmd.Parameters.AddWithValue("@IncludeSubProjects", Me.IncludeSubProjects)
                    cmd.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)
                    ' Loads the results into a DataSet with the four named tables. The table names
                    ' are given in this order and should stay in step with the result sets the
                    ' procedure returns.
                    Return LoadDataSet(cmd, "Company", "JobTable", "JobEstimates", "JobEstimateLines")
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
