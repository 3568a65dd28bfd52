' Report object for outstanding sales quotes, filtered by customers, groups, codes, industries,
' territories, sales representatives, quote status, project and a date range. Each filter is a
' CSLA-managed property. Its ReportParameter attribute names an editor control, a category, an
' order number and a SQL template with a {0} placeholder. The constructor seeds defaults and runs
' validation. CanWriteProperty and the financial date range rules keep the dates tied to
' PeriodChoice and the sub-project flag tied to Project. GetReportData forwards the filters, dates
' and project values to a stored procedure and returns the loaded DataSet.
Imports System.Drawing.Design
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Reporting

Namespace Reporting.Debtors

    ''' <summary>
    ''' Implements IDateRange so the shared financial date rules can read and set PeriodChoice,
    ''' StartDate and EndDate on this report.
    ''' </summary>
    <Serializable> _
    Public Class OutstandingQuoteListReportPlatform

        Inherits ReportingBusinessBase(Of OutstandingQuoteListReportPlatform)
        Implements IDateRange

#Region " Enumerations "
        ''' <summary>
        ''' Members take the default VB values CustomerCode = 0 and CustomerName = 1. GetReportData
        ''' does not send this choice to the stored procedure.
        ''' </summary>
        Public Enum OutstandingQuoteListReportSortBy As Integer

            CustomerCode

            CustomerName

        End Enum

        ''' <summary>
        ''' Members number from zero: None = 0, SortCode = 1, Group = 2. Like SortBy, this choice is
        ''' not passed to the stored procedure.
        ''' </summary>
        Public Enum OutstandingQuoteListReportGroupBy As Integer
            [None]
            SortCode
            Group

        End Enum
#End Region

#Region " Sort By "

        ''' <summary>
        ''' Gets or sets the Sort By for the Report.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(OutstandingQuoteListReportSortBy), 0)>
        Public Property SortBy() As OutstandingQuoteListReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(value As OutstandingQuoteListReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' The lambda lets CSLA take the name from SortBy. The getter and setter above go through
        ''' this field, so SetProperty applies CanWriteProperty and the validation rules.
        ''' </summary>
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of OutstandingQuoteListReportSortBy) = _
            RegisterProperty(Of OutstandingQuoteListReportSortBy)(Function(c) c.SortBy)

#End Region

#Region " Group By "

        ''' <summary>
        ''' Gets or sets the Group By for the Report.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(OutstandingQuoteListReportGroupBy), 1)>
        Public Property GroupBy() As OutstandingQuoteListReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(value As OutstandingQuoteListReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of OutstandingQuoteListReportGroupBy) = _
            RegisterProperty(Of OutstandingQuoteListReportGroupBy)(Function(c) c.GroupBy)

#End Region

#Region "Financial Period & End Date"

        ''' <summary>
        ''' Part of IDateRange. AddBusinessRules registers this property with the financial date
        ''' range rules together with UpdatePeriodChoice. Any value other than Custom also locks
        ''' StartDate and EndDate through CanWriteProperty.
        ''' </summary>
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements Platform.Validation.IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = _
            RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)

        Public Property StartDate() As DateTime Implements Platform.Validation.IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Writable only while PeriodChoice is Custom. Otherwise the date is changed by the period
        ''' rule, which runs under BypassPropertyChecks.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)

        Public Property EndDate() As DateTime Implements Platform.Validation.IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Has the same write restriction as StartDate. The constructor seeds it with the current
        ''' system date.
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)

#End Region

#Region " Customer Filter "

        ''' <summary>
        ''' Gets or sets the Customer for the Report.
        ''' </summary>
        <ReportRequired> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")> _
        Public Property Customers() As String
            Get
                ' Held as a comma-separated id list. The attribute's template turns that list into
                ' a comma-joined string of customer codes. For example, ids 4,7 with codes A1 and
                ' B2 would give "A1,B2".
                Return GetProperty(_CustomersProperty)
            End Get
            Set(value As String)
                SetProperty(_CustomersProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Marked ReportRequired, as is Groups. The other list filters carry no such mark.
        ''' </summary>
        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Customers)

#End Region

#Region " Customer Group Filter "

        ''' <summary>
        ''' Gets or sets the Customer Group for the Report.
        ''' </summary>
        <ReportRequired> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output")> _
        Public Property Groups() As String
            Get
                ' Uses the same list-to-codes template pattern as Customers, but against the
                ' customer group table.
                Return GetProperty(_GroupsProperty)
            End Get
            Set(value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Groups)

#End Region

#Region " Sort Code "

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        Public Property SortCodes() As String
            Get
                ' Not marked ReportRequired, unlike Customers and Groups. It is sent to the
                ' procedure as @SortCodeId.
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.SortCodes)

#End Region

#Region " Analysis Codes "

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerAnalysisCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [cm].[AnalysisCode] WHERE [AnalysisCodeId] IN ({0});SELECT @Output")> _
        Public Property AnalysisCodes() As String
            Get
                ' The template's joining pattern differs from the others only by a space before
                ' the comma literal.
                Return GetProperty(_AnalysisCodesProperty)
            End Get
            Set(value As String)
                SetProperty(_AnalysisCodesProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _AnalysisCodesProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.AnalysisCodes)

#End Region

#Region " Industries "

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.IndustryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Industry] WHERE [IndustryId] IN ({0});SELECT @Output")> _
        Public Property Industries() As String
            Get
                ' The codes looked up through the attribute's template come from the industry
                ' table. The id list itself is sent as @IndustryId.
                Return GetProperty(_IndustriesProperty)
            End Get
            Set(value As String)
                SetProperty(_IndustriesProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _IndustriesProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Industries)

#End Region

#Region " Territories "

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.TerritoryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Territory] WHERE [TerritoryId] IN ({0});SELECT @Output")> _
        Public Property Territories() As String
            Get
                ' Filled from a territory checked combo. The template turns the selected ids into
                ' territory codes, and the id list is sent as @TerritoryId.
                Return GetProperty(_TerritoriesProperty)
            End Get
            Set(value As String)
                SetProperty(_TerritoriesProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _TerritoriesProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Territories)

#End Region

#Region " Sales Representatives "

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SalesRepresentativeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 9, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [dr].[SalesRepresentative] WHERE [SalesRepresentativeId] IN ({0});SELECT @Output")> _
        Public Property SalesRepresentatives() As String
            Get
                ' Sent to the procedure as @SalesRepresentativeId. The attribute's template builds
                ' a comma-joined list of representative codes from the selected ids.
                Return GetProperty(_SalesRepresentativesProperty)
            End Get
            Set(value As String)
                SetProperty(_SalesRepresentativesProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SalesRepresentativesProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.SalesRepresentatives)

#End Region

#Region " Status "

        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.EnumerationCheckedComboBoxEdit", ParameterControlCategory.Filtering, GetType(SalesQuoteStatus), 10, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SalesQuoteStatus] FROM [core].[SalesQuoteStatus] WHERE [SalesQuoteStatusId] IN ({0});SELECT @Output")> _
        Public Property Status() As String
            Get
                ' Carries Required rather than ReportRequired. Its attribute names
                ' SalesQuoteStatus as the enumeration that supplies the choices. The template
                ' reads status names instead of codes.
                Return GetProperty(_StatusProperty)
            End Get
            Set(value As String)
                SetProperty(_StatusProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _StatusProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Status)

#End Region

#Region " Project "
        <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 11, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
        Property Project As Integer
            Get
                ' A single integer rather than a list, so the template uses = instead of IN and
                ' formats the result as "Code (Name)". The constructor never loads it, so it
                ' starts at 0.
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_ProjectProperty, Value)
            End Set
        End Property
        Public Shared _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)


        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 12, "")>
        Property IncludeSubProjects As Boolean

            Get
                ' This flag can only be written once a project has been chosen. While Project is
                ' 0, CanWriteProperty refuses it.
                Return GetProperty(_IncludeSubProjectsProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IncludeSubProjectsProperty, Value)
            End Set
        End Property
        Public Shared _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProjects)
#End Region

        ''' <summary>
        ''' Checked by CSLA before each SetProperty. When IsSerialized is set, every property is
        ''' writable and none of the checks below run. Otherwise IncludeSubProjects is blocked while
        ''' Project is 0, and StartDate and EndDate are blocked unless PeriodChoice is Custom. Every
        ''' other case defers to the base rules. For example, with PeriodChoice set to
        ''' CurrentPeriod, a write to EndDate returns False.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If IsSerialized Then Return True

            ' Writing IncludeSubProjects is refused here whenever no project has been chosen.
            If propertyName.Equals(_IncludeSubProjectsProperty.Name) AndAlso Project = 0 Then
                Return False
            ElseIf propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                ' When the period is Custom there is no early return, so the base class still
                ' decides.
                If Me.PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then : Return False : End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            ' Base rules are added first, and then the shared date range rules.
            MyBase.AddBusinessRules()
            With ValidationRules
                ' Binds the start, end and period properties together. UpdatePeriodChoice is
                ' passed as the rule to run when the period choice changes.
                CommonRules.AddFinancialDateRangeRules(Of OutstandingQuoteListReportPlatform)(ValidationRules, 
                    _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty,
                    AddressOf UpdatePeriodChoice)
            End With
        End Sub

        ''' <summary>
        ''' Runs the shared period rule inside BypassPropertyChecks. This lets the rule set
        ''' StartDate and EndDate even though CanWriteProperty would refuse them while PeriodChoice
        ''' is not Custom. The Using block restores normal checks after the return value is
        ''' computed.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(target As OutstandingQuoteListReportPlatform, e As Csla.Validation.RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

        ''' <summary>
        ''' LoadProperty stores the defaults without running rules or write checks. This is why the
        ''' explicit CheckRules calls at the end are needed.
        ''' </summary>
        Public Sub New()
            ' Each list filter starts with the same "-2" string, including the Required Status
            ' filter.
            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_AnalysisCodesProperty, "-2")
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_IndustriesProperty, "-2")
            LoadProperty(_TerritoriesProperty, "-2")
            LoadProperty(_SalesRepresentativesProperty, "-2")
            LoadProperty(_StatusProperty, "-2")

            ' The end date is the current system date and the start date is one month earlier. For
            ' example, 15 March gives 15 February. AddMonths clamps to month end, so 31 March
            ' gives the last day of February.
            LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
            LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

            LoadProperty(_SortByProperty, OutstandingQuoteListReportSortBy.CustomerCode)
            LoadProperty(_GroupByProperty, OutstandingQuoteListReportGroupBy.None)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            LoadProperty(_IncludeSubProjectsProperty, False)
            ' Checks the period rules first, so the period rule can set the dates from
            ' CurrentPeriod before the full rule pass reports broken rules.
            ValidationRules.CheckRules(_PeriodChoiceProperty)

            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Uses the base factory with the title "Outstanding Quotes" and the caller's template. The
        ''' filters keep their constructor defaults.
        ''' </summary>
        Public Shared Function GetReport(defaultTemplate As String) As OutstandingQuoteListReportPlatform

            Return ReportingBusinessBase(Of OutstandingQuoteListReportPlatform).GetObject("Outstanding Quotes", defaultTemplate)
        End Function

        ''' <summary>
        ''' Opens a Platform-type company connection and calls [rpt].[CustomerOutstandingQuoteList].
        ''' The eight list filters are sent as table parameters, and the dates, Project and
        ''' IncludeSubProjects as scalars. Project is sent as 0 when no project is chosen. Both
        ''' Using blocks dispose their objects even though the method returns from inside them.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet

            Using ccm As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(ccm.Connection, "[rpt].[CustomerOutstandingQuoteList]")
                    cmd.Parameters.AddTableParameter("@CustomerId", Customers)
                    cmd.Parameters.AddTableParameter("@GroupId", Groups)
                    cmd.Parameters.AddTableParameter("@IndustryId", Industries)
                    cmd.Parameters.AddTableParameter("@AnalysisCodeId", AnalysisCodes)
                    cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)
                    cmd.Parameters.AddTableParameter("@TerritoryId", Territories)
                    cmd.Parameters.AddTableParameter("@SalesRepresentativeId", SalesRepresentatives)
                    cmd.Parameters.AddTableParameter("@StatusId", Status)
                    cmd.Parameters.AddWithValue("@StartDate", StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", EndDate)
                    cmd.Parameters.AddWithValue("@ProjectId", Project)
                    cmd.Parameters.AddWithValue("@IncludeSubProjects", IncludeSubProjects)

                    ' LoadDataSet is given four names: Company, Customer, SalesQuote and
                    ' SalesQuoteLine.
                    Return LoadDataSet(cmd, "Company", "Customer", "SalesQuote", "SalesQuoteLine")
                End Using
            End Using
        End Function

    End Class

End Namespace
