' Holds the parameters of the job analysis report and turns them into one call to the
' [rpt].[JobAnalysis] procedure. Each filter is a CSLA managed property whose ReportParameter
' attribute names an editor control and a lookup query. The id-list filters hold comma-separated
' strings that GetReportData sends through AddTableParameter, while dates, project and flags go as
' scalar values. CanWriteProperty locks the dates unless PeriodChoice is Custom and locks
' ShowTransactions while GroupBy is None, and the validation handlers write under
' BypassPropertyChecks so those properties can still be kept in step. The constructor loads
' defaults and then checks all rules once.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.ComponentModel.DataAnnotations
Namespace Reporting.JobCosting
    <Serializable()>
    Public Class JobAnalysisReportPlatform
        Inherits ReportingBusinessBase(Of JobAnalysisReportPlatform)
        Implements Calvefen.Vision.Platform.Validation.IDateRange


        ''' <summary>
        ''' None, value 0, is the grouping tested by CanWriteProperty and ValidateShowTransactions:
        ''' while it is selected, ShowTransactions is held at True and cannot be edited.
        ''' </summary>
        Public Enum JobAnalysisReportGroupBy
            None = 0
            CostCentre = 1
            Stage = 2
            CostCategory = 3
            Staff = 4
            StaffType = 5
        End Enum
        ''' <summary>
        ''' Values start at 1, so the Integer default 0 is not a member; the constructor loads Code
        ''' so that SortBy never starts out at 0.
        ''' </summary>
        Public Enum JobAnalysisReportSortBy
            Code = 1
            Name = 2
            SortCode = 3
            Group = 4
        End Enum

#Region " Business Methods & Properties "

        ''' <summary>
        ''' ValidateShowTransactions is attached to this property in AddBusinessRules, so it runs
        ''' whenever GroupBy is set through SetProperty.
        ''' </summary>
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of JobAnalysisReportGroupBy) = _
           RegisterProperty(Of JobAnalysisReportGroupBy)(Function(c) c.GroupBy)
        ''' <summary>
        ''' Gets or sets the grouping
        ''' </summary>
        ''' 
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(JobAnalysisReportGroupBy), 0)>
        Public Property GroupBy() As JobAnalysisReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal value As JobAnalysisReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' SortBy, like GroupBy, is not sent to the procedure by GetReportData; it stays on this
        ''' object and its attribute.
        ''' </summary>
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of JobAnalysisReportSortBy) = _
          RegisterProperty(Of JobAnalysisReportSortBy)(Function(c) c.SortBy)
        ''' <summary>
        ''' Gets or sets the sort order
        ''' </summary>
        ''' 
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(JobAnalysisReportSortBy), 1)>
        Public Property SortBy() As JobAnalysisReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As JobAnalysisReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' PeriodChoice decides whether StartDate and EndDate can be written, and the financial
        ''' date-range rules added in AddBusinessRules tie it to both dates.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = _
            RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) =
            RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate() As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) =
            RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate() As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Jobs
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared ReadOnly _JobsProperty As PropertyInfo(Of String) =
                RegisterProperty(Of String)(Function(c) c.Jobs, "Jobs")

        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Job] WHERE [JobId] IN ({0});SELECT @Output")>
        Public Property Jobs As String
            Get
                Return GetProperty(_JobsProperty)
            End Get
            Set(value As String)
                SetProperty(_JobsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Job Groups
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) =
                RegisterProperty(Of String)(Function(c) c.Groups)

        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[JobGroup] WHERE [JobGroupId] IN ({0});SELECT @Output")>
        Public Property Groups As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Cost Centres
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared ReadOnly _CostCentresProperty As PropertyInfo(Of String) =
                RegisterProperty(Of String)(Function(c) c.CostCentres)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CostCentreCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[CostCentre] WHERE [CostCentreId] IN ({0});SELECT @Output")>
        Public Property CostCentres As String
            Get
                Return GetProperty(_CostCentresProperty)
            End Get
            Set(value As String)
                SetProperty(_CostCentresProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Stages
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared ReadOnly _StagesProperty As PropertyInfo(Of String) =
                RegisterProperty(Of String)(Function(c) c.Stages)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.StageCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Stage] WHERE [StageId] IN ({0});SELECT @Output")>
        Public Property Stages As String
            Get
                Return GetProperty(_StagesProperty)
            End Get
            Set(value As String)
                SetProperty(_StagesProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Status Id
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared ReadOnly _StatusIdProperty As PropertyInfo(Of String) =
            RegisterProperty(Of String)(Function(c) c.Statuses)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobStatusCheckedComboBoxEdit", ParameterControlCategory.Filtering, 9, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Status] WHERE [StatusId] IN ({0});SELECT @Output")>
        Public Property Statuses() As String
            Get
                Return GetProperty(_StatusIdProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_StatusIdProperty, Value)
            End Set
        End Property


        ''' <summary>
        ''' Staff Id
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared ReadOnly _StaffIdProperty As PropertyInfo(Of String) =
           RegisterProperty(Of String)(Function(c) c.Staff)
        ''' <summary>
        ''' Gets or sets the Staff
        ''' </summary>
        ''' <value>Selected Staff</value>
        ''' <returns>Selected Staff</returns>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.StaffCheckedComboBoxEdit", ParameterControlCategory.Filtering, 10, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Staff] WHERE [StaffId] IN ({0});SELECT @Output")>
        Public Property Staff() As String
            Get
                ' Unlike Jobs, Groups, CostCentres, Stages and Statuses, this property has no
                ' ReportRequired attribute; its id list goes to @StaffId.
                Return GetProperty(_StaffIdProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_StaffIdProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Project Id
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) =
                RegisterProperty(Of Integer)(Function(c) c.Project)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 11, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
        Public Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_ProjectProperty, Value)
            End Set
        End Property


        Private Shared ReadOnly _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) =
                RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProjects)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 12, "")>
        Public Property IncludeSubProjects As Boolean
            Get
                Return GetProperty(_IncludeSubProjectsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeSubProjectsProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) =
                RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 13, "")>
        Public Property IncludeInactive As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _ShowTransactionsProperty As PropertyInfo(Of Boolean) =
               RegisterProperty(Of Boolean)(Function(c) c.ShowTransactions)
        ''' <summary>
        ''' ShowTransactions is not passed to the procedure. It is writable only while GroupBy is
        ''' not None; otherwise ValidateShowTransactions forces it to True. It starts True.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 14, "")>
        Public Property ShowTransactions As Boolean
            Get
                Return GetProperty(_ShowTransactionsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ShowTransactionsProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _StaffTypeProperty As PropertyInfo(Of String) =
           RegisterProperty(Of String)(Function(c) c.StaffType)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.StaffTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 15, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[StaffType] WHERE [StaffTypeId] IN ({0});SELECT @Output")>
        Public Property StaffType As String
            Get
                Return GetProperty(_StaffTypeProperty)
            End Get
            Set(value As String)
                SetProperty(_StaffTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' While IsSerialized is True, every property is writable, so state can be restored
        ''' whatever PeriodChoice or GroupBy hold. Otherwise, with PeriodChoice at CurrentPeriod, a
        ''' write to StartDate is refused, and switching PeriodChoice to Custom unlocks both dates.
        ''' Any other property falls through to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If Me.IsSerialized Then Return True
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If Me.PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then Return False
            End If
            ' The ShowTransactions lock means that while GroupBy is None, only code running under
            ' BypassPropertyChecks, such as ValidateShowTransactions, changes it.
            If propertyName = _ShowTransactionsProperty.Name Then
                If Me.GroupBy = JobAnalysisReportGroupBy.None Then Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#Region " Validation Rules "

        ''' <summary>
        ''' Ensures that the object rules are met.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' The financial date-range rules link StartDate, EndDate and PeriodChoice and are
            ' given UpdatePeriodChoice as their handler; ValidateShowTransactions is attached to
            ' GroupBy.
            With ValidationRules

                ' Period Choice
                CommonRules.AddFinancialDateRangeRules(Of JobAnalysisReportPlatform)(ValidationRules,
                                                    _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty,
                                                    AddressOf UpdatePeriodChoice)

                ' Show Transactions
                .AddRule(AddressOf ValidateShowTransactions, _GroupByProperty)
            End With
        End Sub
        ''' <summary>
        ''' Runs the shared handler inside BypassPropertyChecks, so writes it makes to the dates are
        ''' not stopped by CanWriteProperty while PeriodChoice is not Custom. Leaving the Using
        ''' block restores the checks, and the handler's result becomes this rule's result.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(target As JobAnalysisReportPlatform,
                                             e As RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function
        ''' <summary>
        ''' Always returns True and never reports a broken rule; it only repairs state. With GroupBy
        ''' None it sets ShowTransactions to True, getting past the CanWriteProperty lock; with any
        ''' other grouping it leaves the user's choice alone. For example, if GroupBy is Staff with
        ''' ShowTransactions False and GroupBy is then set back to None, ShowTransactions becomes
        ''' True.
        ''' </summary>
        Private Shared Function ValidateShowTransactions(target As JobAnalysisReportPlatform,
                                                          e As RuleArgs) As Boolean
            If target.GroupBy = JobAnalysisReportGroupBy.None Then
                Using target.BypassPropertyChecks
                    target.ShowTransactions = True
                End Using
            End If
            Return True
        End Function
        Private Shared Function CheckYear(target As JobAnalysisReportPlatform,
                                             e As RuleArgs) As Boolean
            Dim Sql As String = String.Format(
                    "SELECT {0} FROM {1} WHERE @Date >= {2} AND @Date <= {3}",
                        "YearId",
                        "[gl].[Period]",
                        "StartDate",
                        "EndDate")

            Dim Params As New Dictionary(Of String, Object)
            Params.Add("@Date", target.StartDate)

            Dim StartYear As Integer = ScalarCommand.Execute(Of Integer)(Sql, Params)
            Params.Remove("@Date")
            Params.Add("@Date", target.EndDate)

            Dim EndYear As Integer = ScalarCommand.Execute(Of Integer)(Sql, Params)

            If StartYear <> EndYear Then
                e.Severity = RuleSeverity.Warning
                e.Description = "Start Date and End Date should be within same financial year."
                Return False
            Else
                Return True
            End If
        End Function

#End Region

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' LoadProperty sets each default without running rules or write checks, and CheckRules
        ''' then evaluates every rule once against them. All seven id-list filters start as "-2",
        ''' GroupBy starts at None, SortBy at Code and PeriodChoice at CurrentPeriod, and of the
        ''' three flags only ShowTransactions starts True. StartDate, EndDate and Project are not
        ''' loaded here.
        ''' </summary>
        Public Sub New()
            LoadProperty(_GroupByProperty, JobAnalysisReportGroupBy.None)
            LoadProperty(_SortByProperty, JobAnalysisReportSortBy.Code)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            LoadProperty(_StaffIdProperty, "-2")
            LoadProperty(_StaffTypeProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_JobsProperty, "-2")
            LoadProperty(_CostCentresProperty, "-2")
            LoadProperty(_StatusIdProperty, "-2")
            LoadProperty(_StagesProperty, "-2")
            LoadProperty(_IncludeInactiveProperty, False)
            LoadProperty(_IncludeSubProjectsProperty, False)
            LoadProperty(_ShowTransactionsProperty, True)
            ValidationRules.CheckRules()
        End Sub
        ''' <summary>
        ''' Passes the fixed report name "Job Analysis" and the caller's template to the base
        ''' GetObject.
        ''' </summary>
        Public Shared Function GetReport(defaultTemplate As String) As JobAnalysisReportPlatform
            Return GetObject("Job Analysis", defaultTemplate)
        End Function

#End Region

#Region " Data Access & Factory Methods "

        ''' <summary>
        ''' The connection manager and the command are disposed by the Using blocks once the DataSet
        ''' is returned. GroupBy, SortBy, PeriodChoice and ShowTransactions are not among the
        ''' parameters sent.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            Using Cmgr As Csla.Data.ConnectionManager(Of SqlConnection) =
                    ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using Cmd As SqlCommand = ConnectionManager.CreateReportCommand(Cmgr.Connection, "[rpt].[JobAnalysis]")
                    ' Optional Parameters 
                    Cmd.Parameters.AddWithValue("@StartDate", StartDate)
                    Cmd.Parameters.AddWithValue("@EndDate", EndDate)
                    ' Each comma-separated id string, still "-2" unless it was changed, is handed
                    ' to the AddTableParameter extension rather than added as a plain value.
                    Cmd.Parameters.AddTableParameter("@JobId", Jobs)
                    Cmd.Parameters.AddTableParameter("@GroupId", Groups)
                    Cmd.Parameters.AddTableParameter("@StatusId", Statuses)
                    Cmd.Parameters.AddTableParameter("@CostCentreId", CostCentres)
                    Cmd.Parameters.AddTableParameter("@StageId", Stages)
                    Cmd.Parameters.AddTableParameter("@StaffId", Staff)
                    Cmd.Parameters.AddTableParameter("@StaffTypeId", StaffType)

                    ' Project and the two Include flags go as scalar values, so Project is sent as
                    ' 0 unless it was set.
                    Cmd.Parameters.AddWithValue("@ProjectId", Project)
                    Cmd.Parameters.AddWithValue("@IncludeSubProjects", IncludeSubProjects)
                    Cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)

                    ' The three names go to LoadDataSet with the command to name the procedure's
                    ' results.
                    Return LoadDataSet(Cmd, "Company", "Transactions", "JobExpanded")

                End Using
            End Using
        End Function

#End Region

    End Class 'JobAnalysisReportPlatform (root object)

End Namespace
