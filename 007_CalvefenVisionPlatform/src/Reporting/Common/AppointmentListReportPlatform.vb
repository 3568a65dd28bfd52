' Defines the parameters of the appointment list report and turns them into a call to the
' [rpt].[AppointmentList] stored procedure. Each parameter is a CSLA managed property, registered
' once in a shared PropertyInfo field and read or written through GetProperty and SetProperty. The
' ReportParameter attributes attach a control type, a category, an order number and, for most
' filters, a display query. The constructor loads defaults and runs the rules. From then on,
' CanWriteProperty and the business rules keep the date range tied to the period choice and the
' sub-project flag tied to the project. GetReportData sends every filter, the dates converted to
' UTC and the time zone to the database, then loads six named result tables.
Imports Csla
Imports Csla.Data
Imports System.Data.SqlClient

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions

namespace Reporting.Common
''' <summary>
''' Implements IDateRange through PeriodChoice, StartDate and EndDate. Unlike the other parameters,
''' these three carry no ReportParameter attribute.
''' </summary>
<Serializable()> _
Public Class AppointmentListReportPlatform
    Inherits ReportingBusinessBase(Of AppointmentListReportPlatform)
    Implements Platform.Validation.IDateRange

#Region "Enums"
    ''' <summary>
    ''' Sort order choices. The constructor starts at FirstName.
    ''' </summary>
    Public Enum AppointmentListReportSortBy
        FirstName
        LastName
    End Enum

    ''' <summary>
    ''' Grouping choices. The constructor starts at Staff, so None has to be picked explicitly.
    ''' </summary>
    Public Enum AppointmentListReportGroupBy
        None
        Staff
    End Enum
#End Region

#Region "Property Info"
    ''' <summary>
    ''' Each registration ties a property, named by the lambda, to CSLA's managed field storage.
    ''' These shared fields are the keys used by GetProperty, SetProperty, LoadProperty, the rules
    ''' and CanWriteProperty.
    ''' </summary>
    Private Shared ReadOnly _SortByProperty As PropertyInfo(Of AppointmentListReportSortBy) = RegisterProperty(Of AppointmentListReportSortBy)(Function(c) c.SortBy)
    Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of AppointmentListReportGroupBy) = RegisterProperty(Of AppointmentListReportGroupBy)(Function(c) c.GroupBy)

    ''' <summary>
    ''' The period choice and the two dates work together: CanWriteProperty and the financial
    ''' date-range rules both read them.
    ''' </summary>
    Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of Enumerations.FinancialPeriodAndDateChoice) = RegisterProperty(Of Enumerations.FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)

    ''' <summary>
    ''' Filters held as strings. The constructor sets each id-list filter to "-2" and sets TimeZone
    ''' to the local machine's zone id.
    ''' </summary>
    Private Shared ReadOnly _TimeZoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TimeZone)
    Private Shared ReadOnly _StaffProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Staff)
    Private Shared ReadOnly _JobsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Jobs)
    Private Shared ReadOnly _ServiceRequestProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequest)
    Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
    Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
    Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
    Private Shared ReadOnly _AnalysisCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCodes)
    Private Shared ReadOnly _IndustriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industries)
    Private Shared ReadOnly _TerritoriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territories)
    Private Shared ReadOnly _SalesRepresentativesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentatives)
    ''' <summary>
    ''' Project is a single id with a constructor default of 0. ValidProject treats any value at or
    ''' below 0 as no project.
    ''' </summary>
    Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
    ''' <summary>
    ''' IncludeSubProject is read by CanWriteProperty, by ValidProject, and by the dependency set up
    ''' in AddBusinessRules.
    ''' </summary>
    Public Shared _IncludeSubProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProject)

#End Region

#Region "Report Parameter Properties"
    ''' <summary>
    ''' The order numbers in these attributes are 0 and 1 for the sorting parameters and run from 4
    ''' to 16 for the filtering ones.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(AppointmentListReportSortBy), 0, "")>
        Public Property SortBy As AppointmentListReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As AppointmentListReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(AppointmentListReportGroupBy), 1, "")>
        Public Property GroupBy As AppointmentListReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal value As AppointmentListReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

    Public Property PeriodChoice As Enumerations.FinancialPeriodAndDateChoice Implements Platform.Validation.IDateRange.PeriodChoice
        Get
            Return GetProperty(_PeriodChoiceProperty)
        End Get
        Set(ByVal value As Enumerations.FinancialPeriodAndDateChoice)
            SetProperty(_PeriodChoiceProperty, value)
        End Set
    End Property

    Public Property StartDate As DateTime Implements Platform.Validation.IDateRange.StartDate
        Get
            Return GetProperty(_StartDateProperty)
        End Get
        Set(ByVal value As DateTime)
            SetProperty(_StartDateProperty, value)
        End Set
    End Property

    Public Property EndDate As DateTime Implements Platform.Validation.IDateRange.EndDate
        Get
            Return GetProperty(_EndDateProperty)
        End Get
        Set(ByVal value As DateTime)
            SetProperty(_EndDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The zone id is used twice: GetReportData converts the dates with it and also passes it to
    ''' the procedure. It has to be an id that FindSystemTimeZoneById accepts, or GetReportData
    ''' throws.
    ''' </summary>
    <ReportParameter("DevExpress.XtraScheduler.UI.TimeZoneEdit", ParameterControlCategory.Filtering, 4)>
    Public Property TimeZone As String
        Get
            Return GetProperty(_TimeZoneProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_TimeZoneProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The display query joins, with commas, the Code of every Staff row whose id is in the list
    ''' put in place of {0}. COALESCE avoids a leading comma, and the NVARCHAR(255) variable
    ''' truncates longer results. Staff, Customers and Groups carry ReportRequired; the other list
    ''' filters do not.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.StaffCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Staff] WHERE [StaffId] IN ({0});SELECT @Output")>
    <Platform.Validation.ReportRequired>
    Public Property Staff As String
        Get
            Return GetProperty(_StaffProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_StaffProperty, value)
        End Set
    End Property

    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [jc].[Job] WHERE [JobId] IN ({0});SELECT @Output")>
    Public Property Jobs As String
        Get
            Return GetProperty(_JobsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_JobsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as the other list filters, but this query joins ServiceRequestNumber instead of
    ''' Code.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceRequestCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [ServiceRequestNumber] FROM [sv].[ServiceRequest] WHERE [ServiceRequestId] IN ({0});SELECT @Output")>
    Public Property ServiceRequest As String
        Get
            Return GetProperty(_ServiceRequestProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_ServiceRequestProperty, value)
        End Set
    End Property

    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
    <Platform.Validation.ReportRequired>
    Public Property Customers As String
        Get
            Return GetProperty(_CustomersProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CustomersProperty, value)
        End Set
    End Property

    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 9, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output")>
    <Platform.Validation.ReportRequired>
    Public Property Groups As String
        Get
            Return GetProperty(_GroupsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_GroupsProperty, value)
        End Set
    End Property

    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 10, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
    Public Property SortCodes As String
        Get
            Return GetProperty(_SortCodesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SortCodesProperty, value)
        End Set
    End Property

    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerAnalysisCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 11, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [cm].[AnalysisCode] WHERE [AnalysisCodeId] IN ({0});SELECT @Output")>
    Public Property AnalysisCodes As String
        Get
            Return GetProperty(_AnalysisCodesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_AnalysisCodesProperty, value)
        End Set
    End Property

    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.IndustryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 12, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Industry] WHERE [IndustryId] IN ({0});SELECT @Output")>
    Public Property Industries As String
        Get
            Return GetProperty(_IndustriesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_IndustriesProperty, value)
        End Set
    End Property

    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.TerritoryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 13, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Territory] WHERE [TerritoryId] IN ({0});SELECT @Output")>
    Public Property Territories As String
        Get
            Return GetProperty(_TerritoriesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_TerritoriesProperty, value)
        End Set
    End Property

    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SalesRepresentativeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 14, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [dr].[SalesRepresentative] WHERE [SalesRepresentativeId] IN ({0});SELECT @Output")>
    Public Property SalesRepresentatives As String
        Get
            Return GetProperty(_SalesRepresentativesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SalesRepresentativesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Project is a single id, so its display query uses = instead of IN and formats one value as
    ''' Code (Name).
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 15, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
    Public Property Project As Integer
        Get
            Return GetProperty(_ProjectProperty)
        End Get
        Set(ByVal value As Integer)
            SetProperty(_ProjectProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Writes to this property go through CanWriteProperty, which refuses them while Project is 0.
    ''' </summary>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 16)>
    Public Property IncludeSubProject As Boolean
        Get
            Return GetProperty(_IncludeSubProjectProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IncludeSubProjectProperty, value)
        End Set
    End Property

#End Region

#Region "Overrides"
    ''' <summary>
    ''' Decides whether a property may be set. While IsSerialized is true, every write is allowed.
    ''' Otherwise IncludeSubProject is locked while Project is 0, and StartDate and EndDate are
    ''' locked unless PeriodChoice is Custom. For example, with PeriodChoice at its default of
    ''' CurrentPeriod, a write to StartDate is refused here before the base check runs.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        If IsSerialized Then Return True

        ' A negative Project passes this check; ValidProject then clears the flag.
        If propertyName.Equals(_IncludeSubProjectProperty.Name) AndAlso Project = 0 Then Return False

        If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
            If Not Me.PeriodChoice = Enumerations.FinancialPeriodAndDateChoice.Custom Then
                Return False
            End If
        End If
        ' run base rule
        Return MyBase.CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' Registers three things: the shared financial date-range rules with UpdatePeriodChoice as
    ''' their callback, ValidProject on Project, and a dependency between IncludeSubProject and
    ''' Project.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        Dim rule = ValidationRules

        AddFinancialDateRangeRules(Of AppointmentListReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)

        rule.AddRule(Of AppointmentListReportPlatform)(AddressOf ValidProject, _ProjectProperty)

        ' With CSLA's dependent-property link, checking IncludeSubProject's rules also runs the
        ' rules on Project, so ValidProject re-evaluates the flag.
        rule.AddDependentProperty(_IncludeSubProjectProperty, _ProjectProperty)

    End Sub

    ''' <summary>
    ''' Runs the shared period-change helper inside BypassPropertyChecks. This lets the helper set
    ''' StartDate and EndDate even when CanWriteProperty would refuse them because PeriodChoice is
    ''' not Custom. The helper's result becomes the rule result.
    ''' </summary>
    Private Shared Function UpdatePeriodChoice(target As AppointmentListReportPlatform, e As RuleArgs) As Boolean
        Using target.BypassPropertyChecks
            Return FinancialPeriodAndDateChoiceChange(target, e)
        End Using
    End Function

    ''' <summary>
    ''' Never fails, because it always returns True. Its only effect is to force IncludeSubProject
    ''' to False when Project is 0 or negative. LoadProperty skips CanWriteProperty, which would
    ''' block this write while Project is 0, and does not re-trigger rules. Example: Project goes
    ''' from 5 to 0 with the flag True, and this rule resets the flag to False.
    ''' </summary>
    Private Shared Function ValidProject(target As AppointmentListReportPlatform, e As RuleArgs) As Boolean
        If target.Project <= 0 Then
            target.LoadProperty(_IncludeSubProjectProperty, False)
        End If
        Return True
    End Function
#End Region

#Region "Construction"

    ''' <summary>
    ''' Loads defaults with LoadProperty, so no authorization check or rule runs during setup.
    ''' Defaults: every id-list filter "-2", Project 0, StartDate one month before SystemDate,
    ''' EndDate at SystemDate, sorting by first name, grouping by staff, PeriodChoice CurrentPeriod.
    ''' </summary>
    Public Sub New()
        LoadProperty(_JobsProperty, "-2")
        LoadProperty(_ServiceRequestProperty, "-2")
        LoadProperty(_CustomersProperty, "-2")
        LoadProperty(_GroupsProperty, "-2")
        LoadProperty(_AnalysisCodesProperty, "-2")
        LoadProperty(_SortCodesProperty, "-2")
        LoadProperty(_IndustriesProperty, "-2")
        LoadProperty(_TerritoriesProperty, "-2")
        LoadProperty(_SalesRepresentativesProperty, "-2")
        LoadProperty(_StaffProperty, "-2")
        LoadProperty(_ProjectProperty, 0)
        LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
        LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
        LoadProperty(_SortByProperty, AppointmentListReportSortBy.FirstName)
        LoadProperty(_GroupByProperty, AppointmentListReportGroupBy.Staff)
        LoadProperty(_PeriodChoiceProperty, Enumerations.FinancialPeriodAndDateChoice.CurrentPeriod)
        LoadProperty(_IncludeSubProjectProperty, False)
        LoadProperty(_TimeZoneProperty, TimeZoneInfo.Local.Id)

        ' Runs the rules on PeriodChoice, including the UpdatePeriodChoice callback, before the
        ' next line checks every rule.
        ValidationRules.CheckRules(_PeriodChoiceProperty)

        ValidationRules.CheckRules()

    End Sub

    ''' <summary>
    ''' Factory that delegates to the base GetObject, passing the report key "Appointments" and the
    ''' caller's template name.
    ''' </summary>
    Public Shared Function GetReport(defaultTemplate As String) As AppointmentListReportPlatform
        Return ReportingBusinessBase(Of AppointmentListReportPlatform).GetObject("Appointments", defaultTemplate)
    End Function
#End Region

#Region "Report Validation"

    ''' <summary>
    ''' Builds and runs the report command. The Using blocks dispose the connection and command even
    ''' if loading throws.
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet

        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using Cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[AppointmentList]")

                ' Each comma-separated id string is passed as a table parameter, including the
                ' default "-2".
                Cmd.Parameters.AddTableParameter("@StaffId", Staff)
                Cmd.Parameters.AddTableParameter("@JobId", Jobs)
                Cmd.Parameters.AddTableParameter("@ServiceRequestId", ServiceRequest)
                Cmd.Parameters.AddTableParameter("@CustomerId", Customers)
                Cmd.Parameters.AddTableParameter("@GroupId", Groups)
                Cmd.Parameters.AddTableParameter("@IndustryId", Industries)
                Cmd.Parameters.AddTableParameter("@AnalysisCodeId", AnalysisCodes)
                Cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)
                Cmd.Parameters.AddTableParameter("@TerritoryId", Territories)
                Cmd.Parameters.AddTableParameter("@SalesRepresentativeId", SalesRepresentatives)

                ' Dates are entered in the report's time zone and sent as UTC. With TimeZone at
                ' UTC+10, a StartDate of 09:00 is sent as 23:00 on the previous day.
                ' ConvertTimeToUtc throws if the time does not exist in that zone, for example
                ' inside a daylight-saving gap.
                Cmd.Parameters.AddWithValue("@StartDate", TimeZoneInfo.ConvertTimeToUtc(Me.StartDate, TimeZoneInfo.FindSystemTimeZoneById(Me.TimeZone)))
                Cmd.Parameters.AddWithValue("@EndDate", TimeZoneInfo.ConvertTimeToUtc(Me.EndDate, TimeZoneInfo.FindSystemTimeZoneById(Me.TimeZone)))
                ' Project goes through as its raw value, including 0 when no project is chosen.
                Cmd.Parameters.AddWithValue("@ProjectId", Me.Project)

                Cmd.Parameters.AddWithValue("@TimeZone", Me.TimeZone)
                Cmd.Parameters.AddWithValue("@IncludeSubProjects", Me.IncludeSubProject)

                ' Six table names are supplied for the procedure's results: Company, Appointment,
                ' Customers, Jobs, ServiceRequests and StaffList.
                Return LoadDataSet(Cmd, "Company", "Appointment", "Customers", "Jobs", "ServiceRequests", "StaffList")
            End Using
        End Using

    End Function
#End Region

End Class
End Namespace
