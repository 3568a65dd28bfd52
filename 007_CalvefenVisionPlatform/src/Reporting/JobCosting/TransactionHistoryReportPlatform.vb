' Holds the parameters of the job transaction history report and fetches its data. Each filter is
' a registered CSLA property. Its ReportParameter attribute names an editor control, a category,
' an order number and a SQL template that turns a comma list of selected ids into their codes. The
' constructor loads the defaults and validates once, and the shared date-range rules keep
' StartDate and EndDate tied to PeriodChoice. CanWriteProperty locks both dates unless the choice
' is Custom, and GetReportData passes every filter to a stored procedure and loads four result
' tables.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.JobCosting

	<Serializable()> _
	Public Class TransactionHistoryReportPlatform
		Inherits ReportingBusinessBase(Of TransactionHistoryReportPlatform)
		Implements Platform.Validation.IDateRange

		''' <summary>
		''' Sort options for the sorting editor; the constructor loads Code.
		''' </summary>
		Public Enum TransactionHistoryReportSortBy
			Code = 1 ' default
			Name = 2
		End Enum

		''' <summary>
		''' Grouping options with explicit values; None is the constructor's default, and 2 is not
		''' used.
		''' </summary>
		Public Enum TransactionHistoryReportGroupBy
			None = 1 ' default
			Group = 3
			CostCentre = 4
			Stage = 5
			CostCategory = 6
			Project = 7
			Customer = 8
		End Enum

#Region " Business Methods "

		''' <summary>
		''' Registered under the display name 'Jobs'. It holds the selected job ids as one string,
		''' which the template below puts into IN ({0}).
		''' </summary>
		Private Shared ReadOnly _JobIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobId, "Jobs")
		''' <summary>
		''' The template returns the codes of the selected jobs joined by commas. ReportRequired
		''' marks this as a required report parameter.
		''' </summary>
		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Job] WHERE [JobId] IN ({0});SELECT @Output"),
			Platform.Validation.ReportRequired()> _
		Public Property JobId() As String
			Get
				Return GetProperty(_JobIdProperty)
			End Get
			Set(value As String)
				SetProperty(_JobIdProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _SortByProperty As PropertyInfo(Of TransactionHistoryReportSortBy) = RegisterProperty(Of TransactionHistoryReportSortBy)(Function(c) c.SortBy)
		<ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TransactionHistoryReportSortBy), 0)> _
		Public Property SortBy As TransactionHistoryReportSortBy
			Get
				Return GetProperty(_SortByProperty)
			End Get
			Set(value As TransactionHistoryReportSortBy)
				SetProperty(_SortByProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of TransactionHistoryReportGroupBy) = RegisterProperty(Of TransactionHistoryReportGroupBy)(Function(c) c.GroupBy)
		<ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TransactionHistoryReportGroupBy), 1)> _
		Public Property GroupBy As TransactionHistoryReportGroupBy
			Get
				Return GetProperty(_GroupByProperty)
			End Get
			Set(value As TransactionHistoryReportGroupBy)
				SetProperty(_GroupByProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
		''' <summary>
		''' Implements IDateRange so the shared financial date rules can work with the period choice
		''' and both dates.
		''' </summary>
		Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements Platform.Validation.IDateRange.PeriodChoice
			Get
				Return GetProperty(_PeriodChoiceProperty)
			End Get
			Set(value As FinancialPeriodAndDateChoice)
				SetProperty(_PeriodChoiceProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
		Public Property StartDate() As Date Implements Platform.Validation.IDateRange.StartDate
			Get
				Return GetProperty(_StartDateProperty)
			End Get
			Set(value As Date)
				SetProperty(_StartDateProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
		Public Property EndDate() As Date Implements Platform.Validation.IDateRange.EndDate
			Get
				Return GetProperty(_EndDateProperty)
			End Get
			Set(value As Date)
				SetProperty(_EndDateProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
		''' <summary>
		''' Groups, sort codes, cost centres, stages, cost categories and customers follow the same
		''' pattern as JobId: an id list string, a code-listing template against its own table, and
		''' its own order number.
		''' </summary>
		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[JobGroup] WHERE [JobGroupId] IN ({0});SELECT @Output"),
			Platform.Validation.ReportRequired()> _
		Public Property Groups() As String
			Get
				Return GetProperty(_GroupsProperty)
			End Get
			Set(value As String)
				SetProperty(_GroupsProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output"),
			Platform.Validation.ReportRequired()> _
		Public Property SortCodes() As String
			Get
				Return GetProperty(_SortCodesProperty)
			End Get
			Set(value As String)
				SetProperty(_SortCodesProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _CostCentresProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCentres)
		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CostCentreCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[CostCentre] WHERE [CostCentreId] IN ({0});SELECT @Output"),
			Platform.Validation.ReportRequired()> _
		Private Property CostCentres() As String
			Get
				Return GetProperty(_CostCentresProperty)
			End Get
			Set(value As String)
				SetProperty(_CostCentresProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _StagesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Stages)
		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.StageCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Stage] WHERE [StageId] IN ({0});SELECT @Output"),
			Platform.Validation.ReportRequired()> _
		Private Property Stages() As String
			Get
				Return GetProperty(_StagesProperty)
			End Get
			Set(value As String)
				SetProperty(_StagesProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _CostCategoriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CostCategories)
		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CostCategoryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[CostCategory] WHERE [CostCategoryId] IN ({0});SELECT @Output"),
			Platform.Validation.ReportRequired()> _
		Private Property CostCategories() As String
			Get
				Return GetProperty(_CostCategoriesProperty)
			End Get
			Set(value As String)
				SetProperty(_CostCategoriesProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
		''' <summary>
		''' Project holds one integer id, so its template uses = instead of IN and shows the code
		''' followed by the name in brackets.
		''' </summary>
		<ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 9, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")> _
		Public Property Project() As Integer
			Get
				Return GetProperty(_ProjectProperty)
			End Get
			Set(value As Integer)
				SetProperty(_ProjectProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 10, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output"),
			Platform.Validation.ReportRequired()> _
		Public Property Customers() As String
			Get
				Return GetProperty(_CustomersProperty)
			End Get
			Set(value As String)
				SetProperty(_CustomersProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
		''' <summary>
		''' The three check boxes hold plain flags that go straight to the stored procedure.
		''' </summary>
		<ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 11)> _
		Public Property IncludeInactive() As Boolean
			Get
				Return GetProperty(_IncludeInactiveProperty)
			End Get
			Set(value As Boolean)
				SetProperty(_IncludeInactiveProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _IncludeOnlyWithTransactionsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeOnlyWithTransactions)
		<ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 12)> _
		Public Property IncludeOnlyWithTransactions() As Boolean
			Get
				Return GetProperty(_IncludeOnlyWithTransactionsProperty)
			End Get
			Set(value As Boolean)
				SetProperty(_IncludeOnlyWithTransactionsProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProjects)
		<ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 13)> _
		Public Property IncludeSubProjects() As Boolean
			Get
				Return GetProperty(_IncludeSubProjectsProperty)
			End Get
			Set(value As Boolean)
				SetProperty(_IncludeSubProjectsProperty, value)
			End Set
		End Property

		''' <summary>
		''' Writing SourceList replaces the job id filter, so the base type can seed the report from
		''' a job id string.
		''' </summary>
		Public Overrides WriteOnly Property SourceList As String
			Set(value As String)
				JobId = value
			End Set
		End Property

		''' <summary>
		''' Controls which properties are writable: everything is writable while serialized, the two
		''' dates are locked unless PeriodChoice is Custom, and all other cases go to the base
		''' check.
		''' </summary>
		Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

			' While IsSerialized is set, every property reports writable, so the period lock below
			' does not apply.
			If IsSerialized Then Return True

			' Period choice date only writable if custom is selected
			If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
				' For example, with PeriodChoice set to CurrentPeriod, a request for StartDate
				' returns False; after switching to Custom, the same request falls through to the
				' base check.
				If Not PeriodChoice = FinancialPeriodAndDateChoice.Custom Then
					Return False
				End If
			End If

			Return MyBase.CanWriteProperty(propertyName)

		End Function

		Protected Overrides Sub AddBusinessRules()
			MyBase.AddBusinessRules()

			With ValidationRules

				' Registers the shared financial date-range rules over StartDate, EndDate and
				' PeriodChoice, with UpdatePeriodChoice as the rule method.
				CommonRules.AddFinancialDateRangeRules(Of TransactionHistoryReportPlatform)(Me.ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)


			End With

		End Sub

		''' <summary>
		''' Hands the work to the shared period-change logic inside BypassPropertyChecks. That lets
		''' the logic set the dates even though CanWriteProperty refuses them whenever PeriodChoice
		''' is not Custom.
		''' </summary>
		Private Shared Function UpdatePeriodChoice(target As TransactionHistoryReportPlatform, e As Csla.Validation.RuleArgs) As Boolean

			Using target.BypassPropertyChecks

				Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)

			End Using

		End Function

#End Region

#Region " Factory Methods "

		''' <summary>
		''' LoadProperty sets the defaults without running rules or raising change events. Every id
		''' filter starts as '-2', sorting is by Code with no grouping, the period is the current
		''' one, inactive items are excluded and only entries with transactions are included.
		''' </summary>
		Public Sub New()

			LoadProperty(_SortCodesProperty, "-2")
			LoadProperty(_GroupsProperty, "-2")
			LoadProperty(_JobIdProperty, "-2")
			LoadProperty(_CostCentresProperty, "-2")
			LoadProperty(_StagesProperty, "-2")
			LoadProperty(_CostCategoriesProperty, "-2")
			LoadProperty(_CustomersProperty, "-2")
			LoadProperty(_SortByProperty, TransactionHistoryReportSortBy.Code)
			LoadProperty(_GroupByProperty, TransactionHistoryReportGroupBy.None)
			LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
			LoadProperty(_IncludeInactiveProperty, False)
			LoadProperty(_IncludeOnlyWithTransactionsProperty, True)

			' Running the rules once, after all defaults are loaded, means each rule sees the
			' complete set of values rather than a half-built object.
			ValidationRules.CheckRules()
		End Sub

		''' <summary>
		''' Passes the report title and the caller's template name to the base factory.
		''' </summary>
		Public Shared Function GetReport(defaultTemplate As String) As TransactionHistoryReportPlatform
			Return GetObject("Transaction History", defaultTemplate)
		End Function

#End Region

#Region " Data Access "

		''' <summary>
		''' Sends every filter to [rpt].[JobTransactionHistory]: the id lists go as table
		''' parameters, and the project id, flags and dates go as scalar values.
		''' </summary>
		Public Overrides Function GetReportData() As DataSet

			Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[JobTransactionHistory]")

					' Each id string is passed as the property holds it, including the '-2'
					' default when nothing else was chosen.
					cmd.Parameters.AddTableParameter("@JobId", JobId)
					cmd.Parameters.AddTableParameter("@GroupId", Groups)
					cmd.Parameters.AddTableParameter("@CostCentreId", CostCentres)
					cmd.Parameters.AddTableParameter("@StageId", Stages)
					cmd.Parameters.AddTableParameter("@CostCategoryId", CostCategories)
					cmd.Parameters.AddTableParameter("@CustomerId", Customers)
					cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)
					cmd.Parameters.AddWithValue("@ProjectId", Project)
					cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
					cmd.Parameters.AddWithValue("@IncludeOnlyWithTransactions", IncludeOnlyWithTransactions)
					cmd.Parameters.AddWithValue("@IncludeSubProjects", IncludeSubProjects)

					' The dates are sent as held; when PeriodChoice is not Custom, they are
					' whatever the period rules last set.
					cmd.Parameters.AddWithValue("@StartDate", StartDate)
					cmd.Parameters.AddWithValue("@EndDate", EndDate)
					' LoadDataSet runs the command and gives its result tables the names Company,
					' JobTable, CustomerTable and TransactionHistory.
					Return LoadDataSet(cmd, "Company", "JobTable", "CustomerTable", "TransactionHistory")

				End Using
			End Using

		End Function

#End Region

	End Class

End Namespace
