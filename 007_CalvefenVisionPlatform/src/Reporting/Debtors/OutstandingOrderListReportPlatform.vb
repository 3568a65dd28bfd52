' Holds the parameters of the outstanding customer orders report and fetches its data. Each value
' lives in a registered CSLA property, and its ReportParameter attribute names the editor control,
' its category, an ordering number and, for most filters, a SQL query that turns the selected IDs
' into readable text. The constructor loads defaults and runs the validation rules.
' CanWriteProperty and the rules keep the dates and the sub-project flag consistent with
' PeriodChoice and Project. GetReportData passes the filters and dates to one stored procedure and
' returns four named tables.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Debtors

    <Serializable()>
    Public Class OutstandingOrderListReportPlatform
        Inherits ReportingBusinessBase(Of OutstandingOrderListReportPlatform)
        Implements IDateRange

#Region " Enumerations "

        ''' <summary>
        ''' Neither SortBy nor GroupBy is sent to the stored procedure in GetReportData; they are
        ''' held here only as chosen parameter values.
        ''' </summary>
        Public Enum OutstandingOrderListReportSortBy As Integer

            CustomerCode = 0

            CustomerName = 1

        End Enum

        Public Enum OutstandingOrderListReportGroupBy As Integer

            None = 0

            SortCode = 1

            [Group] = 2

        End Enum

        Public Enum OutstandingOrderListDateType As Integer

            Transaction = 1

            Delivery = 2

        End Enum

#End Region

#Region " Properties "

        ''' <summary>
        ''' Each registration takes its name from the lambda. CanWriteProperty compares those names,
        ''' and the Get/Set pairs below go through them, so CSLA authorization and rule checks
        ''' apply.
        ''' </summary>
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of OutstandingOrderListReportSortBy) = RegisterProperty(Of OutstandingOrderListReportSortBy)(Function(c) c.SortBy)
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of OutstandingOrderListReportGroupBy) = RegisterProperty(Of OutstandingOrderListReportGroupBy)(Function(c) c.GroupBy)
        Private Shared ReadOnly _DateTypeProperty As PropertyInfo(Of OutstandingOrderListDateType) = RegisterProperty(Of OutstandingOrderListDateType)(Function(c) c.DateType)
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        Private Shared ReadOnly _AnalysisCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodes)
        Private Shared ReadOnly _IndustriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industries)
        Private Shared ReadOnly _TerritoriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territories)
        Private Shared ReadOnly _SalesRepresentativesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentatives)
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        Public Shared _IncludeSubProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProject)

        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(OutstandingOrderListReportSortBy), 0)>
        Public Property SortBy As OutstandingOrderListReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As OutstandingOrderListReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(OutstandingOrderListReportGroupBy), 1)>
        Public Property GroupBy As OutstandingOrderListReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal value As OutstandingOrderListReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Filtering, GetType(OutstandingOrderListDateType), 0)>
        Public Property DateType As OutstandingOrderListDateType
            Get
                Return GetProperty(_DateTypeProperty)
            End Get
            Set(ByVal value As OutstandingOrderListDateType)
                SetProperty(_DateTypeProperty, value)
            End Set
        End Property


#Region "IDateRange Members"

        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Public Property StartDate() As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Public Property EndDate() As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

#End Region


        ''' <summary>
        ''' Only Customers and Groups carry ReportRequired. In the description query, {0} receives
        ''' the selected IDs. COALESCE yields an empty string on the first row, so the codes join
        ''' without a leading comma: codes A, B and C give "A,B,C". The result is cut off at the 255
        ''' characters of NVARCHAR(255).
        ''' </summary>
        <ReportRequired,
            ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 4, _
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
        Public Property Customers() As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CustomersProperty, value)
            End Set
        End Property

        <ReportRequired,
            ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 5, _
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output")>
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Uses the same comma-joining query shape as Customers, reading [cm].[SortCode] instead of
        ''' a [dr] table.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 6, _
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerAnalysisCodeCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 7,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [cm].[AnalysisCode] WHERE [AnalysisCodeId] IN ({0});SELECT @Output")>
        Public Property AnalysisCodes() As String
            Get
                Return GetProperty(_AnalysisCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AnalysisCodesProperty, value)
            End Set
        End Property

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.IndustryCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 8, _
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Industry] WHERE [IndustryId] IN ({0});SELECT @Output")>
        Public Property Industries() As String
            Get
                Return GetProperty(_IndustriesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_IndustriesProperty, value)
            End Set
        End Property

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.TerritoryCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 9, _
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Territory] WHERE [TerritoryId] IN ({0});SELECT @Output")>
        Public Property Territories() As String
            Get
                Return GetProperty(_TerritoriesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TerritoriesProperty, value)
            End Set
        End Property

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SalesRepresentativeCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 10,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [dr].[SalesRepresentative] WHERE [SalesRepresentativeId] IN ({0});SELECT @Output")>
        Public Property SalesRepresentatives() As String
            Get
                Return GetProperty(_SalesRepresentativesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SalesRepresentativesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Unlike the list filters, the query uses = {0}, so it takes a single ID. It describes the
        ''' project as code and name, for example code P1 and name Alpha give "P1 (Alpha)". A value
        ''' of 0 means no project, both in CanWriteProperty and in the constructor default.
        ''' </summary>
        <ReportParameter(
            "Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit",
            ParameterControlCategory.Filtering, 11,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')'" +
                " FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
        Public Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The empty string gives this checkbox no description query.
        ''' </summary>
        <ReportParameter(
            "DevExpress.XtraEditors.CheckEdit",
            ParameterControlCategory.Filtering, 12,
            ""
        )>
        Public Property IncludeSubProject() As Boolean
            Get
                Return GetProperty(_IncludeSubProjectProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeSubProjectProperty, value)
            End Set
        End Property

#End Region

#Region " Authorisation Rules "

        ''' <summary>
        ''' Select Case True tests the cases in order, and the first true one decides. While
        ''' IsSerialized is true, every property is writable before any other check.
        ''' IncludeSubProject is read-only while Project is 0. StartDate and EndDate are read-only
        ''' unless PeriodChoice is Custom. With Custom, the matched case ends without returning and
        ''' falls through to the base check. Every other property goes straight to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Select Case True
                Case IsSerialized
                    Return True

                ' Only exactly 0 blocks the flag here. A negative Project passes this case, though
                ' ValidProject still clears the flag for it.
                Case propertyName.Equals(_IncludeSubProjectProperty.Name) AndAlso Project = 0
                    Return False

                Case propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name
                    If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then Return False

            End Select

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' The base rules are added first. The date-range helper receives all three date properties
        ''' plus UpdatePeriodChoice as its callback for PeriodChoice changes.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                CommonRules.AddFinancialDateRangeRules(Of OutstandingOrderListReportPlatform)(ValidationRules, _
                    _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)

                ' ValidProject never fails. It is registered only for its side effect of clearing
                ' IncludeSubProject.
                .AddRule(Of OutstandingOrderListReportPlatform)(AddressOf ValidProject, _ProjectProperty)
                ' Ties IncludeSubProject's rule checks to Project, so ValidProject runs again when
                ' the flag changes and can reset it.
                .AddDependentProperty(_IncludeSubProjectProperty, _ProjectProperty)
            End With

        End Sub

        ''' <summary>
        ''' BypassPropertyChecks lets the shared helper write StartDate and EndDate even though
        ''' CanWriteProperty refuses them when PeriodChoice is not Custom. Without it, changing the
        ''' period could not move the dates. The Using block ends the bypass after the helper
        ''' returns.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(target As OutstandingOrderListReportPlatform, e As RuleArgs) As Boolean

            Using target.BypassPropertyChecks

                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)

            End Using

        End Function

        ''' <summary>
        ''' LoadProperty sets the flag without going through CanWriteProperty, which refuses the
        ''' flag while Project is 0. For example, Project set to 0 with the flag True leaves the
        ''' flag False. The function always returns True, so it never records a broken rule.
        ''' </summary>
        Private Shared Function ValidProject(target As OutstandingOrderListReportPlatform, e As RuleArgs) As Boolean

            If target.Project <= 0 Then target.LoadProperty(_IncludeSubProjectProperty, False)

            Return True

        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' All seven multi-select filters start as the string "-2", which GetReportData passes
        ''' unchanged as table parameters. AddMonths(-1) keeps the day and clamps to the month's
        ''' end: a system date of 31 March gives a start date at the end of February.
        ''' </summary>
        Public Sub New()
            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_AnalysisCodesProperty, "-2")
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_IndustriesProperty, "-2")
            LoadProperty(_TerritoriesProperty, "-2")
            LoadProperty(_SalesRepresentativesProperty, "-2")
            LoadProperty(_ProjectProperty, 0)
            LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-1))
            LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
            LoadProperty(_SortByProperty, OutstandingOrderListReportSortBy.CustomerCode)
            LoadProperty(_GroupByProperty, OutstandingOrderListReportGroupBy.None)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            LoadProperty(_DateTypeProperty, OutstandingOrderListDateType.Transaction)
            LoadProperty(_IncludeSubProjectProperty, False)

            ' The PeriodChoice rules run first. They include UpdatePeriodChoice, which acts on the
            ' CurrentPeriod default before the full rule pass checks everything else.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Passes the fixed title "Outstanding Orders" together with the caller's template name to
        ''' GetObject.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As OutstandingOrderListReportPlatform

            Return GetObject("Outstanding Orders", defaultTemplate)

        End Function

#End Region

#Region " Report Data "

        ''' <summary>
        ''' The connection comes from the company manager for the Platform connection type. The
        ''' nested Using blocks dispose the command before the connection, including when
        ''' LoadDataSet throws.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet

            Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = ConnectionManager.CreateReportCommand(connection.Connection, "[rpt].[CustomerOutstandingOrderList]")
                    ' The seven filter strings go to the procedure unchanged as table parameters,
                    ' including the "-2" defaults. SortBy and GroupBy are not sent.
                    command.Parameters.AddTableParameter("@CustomerId", Customers)
                    command.Parameters.AddTableParameter("@GroupId", Groups)
                    command.Parameters.AddTableParameter("@IndustryId", Industries)
                    command.Parameters.AddTableParameter("@AnalysisCodeId", AnalysisCodes)
                    command.Parameters.AddTableParameter("@SortCodeId", SortCodes)
                    command.Parameters.AddTableParameter("@TerritoryId", Territories)
                    command.Parameters.AddTableParameter("@SalesRepresentativeId", SalesRepresentatives)
                    command.Parameters.AddWithValue("@DateType", Convert.ToInt32(DateType))
                    command.Parameters.AddWithValue("@StartDate", StartDate)
                    command.Parameters.AddWithValue("@EndDate", EndDate)
                    ' Project goes through as a plain integer, 0 when none is chosen.
                    ' IncludeSubProject is already False in that case because of ValidProject.
                    command.Parameters.AddWithValue("@ProjectId", Project)
                    command.Parameters.AddWithValue("@IncludeSubProjects", IncludeSubProject)

                    ' The returned DataSet's tables are named Company, Customer, SalesOrder and
                    ' SalesOrderLine, in that order.
                    Return LoadDataSet(command, New String() {"Company", "Customer", "SalesOrder", "SalesOrderLine"})
                End Using

            End Using

        End Function

#End Region

    End Class

End Namespace
