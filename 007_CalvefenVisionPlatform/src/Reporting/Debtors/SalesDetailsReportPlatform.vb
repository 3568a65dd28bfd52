' Holds the filter, sort and grouping settings for a detailed sales report over a date range and
' runs the `[rpt].[SalesDetails]` stored procedure to fill a DataSet. The constructor loads
' starting values and then runs the validation rules. Those rules keep two kinds of settings in
' step: the date range follows the period choice, and IncludeSubProject follows whether a project
' is chosen. CanWriteProperty adds matching write locks on the same properties. GetReportData
' reads the current property values when it is called. Each list filter is sent as a table
' parameter, and each scalar setting is sent as a plain value.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Reporting.Debtors

  <Serializable()>
  Public Class SalesDetailsReportPlatform
    Inherits ReportingBusinessBase(Of SalesDetailsReportPlatform)
    Implements IDateRange

#Region " Properties & Methods "

#Region " Fields & Enums "

    ''' <summary>
    ''' Orders the report rows either by transaction number or by transaction date. The constructor
    ''' starts with TransactionNumber.
    ''' </summary>
    Public Enum SalesDetailedReportSortBy
      TransactionNumber
      TransactionDate
    End Enum

    ''' <summary>
    ''' None turns grouping off. Each other member matches one of the report's filter properties.
    ''' </summary>
    Public Enum SalesDetailedReportGroupBy
      None
      Customer
      [Group]
      Industry
      Territory
      AnalysisCode
      Project
      SalesRepresentative
    End Enum

#End Region

#Region " Base Overrides "

    ''' <summary>
    ''' Locks dependent inputs. While IsSerialized is true, every property is writable. Otherwise
    ''' IncludeSubProject is read-only when Project is 0 or negative. StartDate and EndDate are
    ''' read-only unless PeriodChoice is Custom. For example, with PeriodChoice at CurrentPeriod, a
    ''' user cannot type a StartDate. All other properties go to the base check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      If IsSerialized Then
        Return True
      ElseIf propertyName.Equals(_IncludeSubProjectProperty.Name) AndAlso Project <= 0 Then
        Return False
      ElseIf (propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name) AndAlso PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
        Return False
      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If
    End Function

    ''' <summary>
    ''' Calls the base rules first, then adds the financial date range rules and the project rule.
    ''' The dependency means that a change to IncludeSubProject also re-runs the rules for Project,
    ''' so ValidProject can clear the flag again.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      With ValidationRules
        AddFinancialDateRangeRules(Of SalesDetailsReportPlatform)(Me.ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
        .AddRule(Of SalesDetailsReportPlatform)(AddressOf ValidProject, _ProjectProperty)
        .AddDependentProperty(_IncludeSubProjectProperty, _ProjectProperty)
      End With
    End Sub

    ''' <summary>
    ''' Runs the shared period-change logic inside BypassPropertyChecks. If that logic sets the
    ''' dates, those writes skip CanWriteProperty, which would otherwise refuse them whenever
    ''' PeriodChoice is not Custom. The writes also avoid starting further rule checks.
    ''' </summary>
    Private Shared Function UpdatePeriodChoice(ByVal target As SalesDetailsReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean
      Using target.BypassPropertyChecks
        Return FinancialPeriodAndDateChoiceChange(target, e)
      End Using
    End Function

    ''' <summary>
    ''' Never reports a broken rule; it always returns True. It only clears IncludeSubProject when
    ''' no project is chosen. It uses LoadProperty so the write is not blocked by the lock in
    ''' CanWriteProperty and does not start another rule pass.
    ''' </summary>
    Private Shared Function ValidProject(target As SalesDetailsReportPlatform, e As Csla.Validation.RuleArgs) As Boolean
      If target.Project <= 0 Then
        target.LoadProperty(_IncludeSubProjectProperty, False)
      End If
      Return True
    End Function

#End Region

#Region " Report Params "

    ''' <summary>
    ''' Editor ordinal 0 in the Sorting category. An empty lookup string is given because the value
    ''' is an enumeration.
    ''' </summary>
    Private Shared ReadOnly _SortByProperty As Csla.PropertyInfo(Of SalesDetailedReportSortBy) = RegisterProperty(Of SalesDetailedReportSortBy)(Function(c) c.SortBy)
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(SalesDetailedReportSortBy), 0, "")>
    Public Property SortBy() As SalesDetailedReportSortBy
      Get
        Return GetProperty(_SortByProperty)
      End Get
      Set(ByVal value As SalesDetailedReportSortBy)
        SetProperty(_SortByProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' The registered default here is AnalysisCode. The constructor then loads None, so a new
    ''' instance starts ungrouped.
    ''' </summary>
    Private Shared ReadOnly _GroupByProperty As Csla.PropertyInfo(Of SalesDetailedReportGroupBy) = RegisterProperty(Of SalesDetailedReportGroupBy)(Function(c) c.GroupBy, "", SalesDetailedReportGroupBy.AnalysisCode)
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(SalesDetailedReportGroupBy), 1, "")>
    Public Property GroupBy() As SalesDetailedReportGroupBy
      Get
        Return GetProperty(_GroupByProperty)
      End Get
      Set(ByVal value As SalesDetailedReportGroupBy)
        SetProperty(_GroupByProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Loaded as True by the constructor. GetReportData does not pass it to the stored procedure.
    ''' </summary>
    Private Shared ReadOnly _ShowTransactionLinesProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowTransactionLines)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 12, "")>
    Public Property ShowTransactionLines() As Boolean
      Get
        Return GetProperty(_ShowTransactionLinesProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_ShowTransactionLinesProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Each list filter below holds a string that GetReportData sends as a table parameter. The
    ''' attribute's SQL puts that string into the {0} placeholder of an IN list and joins the
    ''' matching Code values into one comma-separated string of up to 255 characters.
    ''' </summary>
    Private Shared ReadOnly _CustomerProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customer)
    <Platform.Validation.ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
    Public Property Customer As String
      Get
        Return GetProperty(_CustomerProperty)
      End Get
      Set(value As String)
        SetProperty(_CustomerProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Declared with brackets because Group is a Visual Basic keyword. The lookup reads the
    ''' customer group table in the same way as the Customer filter.
    ''' </summary>
    Private Shared ReadOnly _GroupProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Group)
    <Platform.Validation.ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output")>
    Public Property [Group] As String
      Get
        Return GetProperty(_GroupProperty)
      End Get
      Set(value As String)
        SetProperty(_GroupProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' The lookup for this filter reads the sort code table in the cm schema, not the dr schema
    ''' used by the customer filters.
    ''' </summary>
    Private Shared ReadOnly _SortCodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
    <Platform.Validation.ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
    Public Property SortCode As String
      Get
        Return GetProperty(_SortCodeProperty)
      End Get
      Set(value As String)
        SetProperty(_SortCodeProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Has editor ordinal 7, while Territory, declared after it, has 6.
    ''' </summary>
    Private Shared ReadOnly _IndustryProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industry)
    <Platform.Validation.ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.IndustryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Industry] WHERE [IndustryId] IN ({0});SELECT @Output")>
    Public Property Industry As String
      Get
        Return GetProperty(_IndustryProperty)
      End Get
      Set(value As String)
        SetProperty(_IndustryProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _TerritoryProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territory)
    <Platform.Validation.ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.TerritoryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Territory] WHERE [TerritoryId] IN ({0});SELECT @Output")>
    Public Property Territory As String
      Get
        Return GetProperty(_TerritoryProperty)
      End Get
      Set(value As String)
        SetProperty(_TerritoryProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' The lookup reads analysis codes from the cm schema.
    ''' </summary>
    Private Shared ReadOnly _AnalysisCodeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)
    <Platform.Validation.ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerAnalysisCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [cm].[AnalysisCode] WHERE [AnalysisCodeId] IN ({0});SELECT @Output")>
    Public Property AnalysisCode As String
      Get
        Return GetProperty(_AnalysisCodeProperty)
      End Get
      Set(value As String)
        SetProperty(_AnalysisCodeProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' A single integer, not a list. It is sent as a scalar parameter. Its lookup SQL formats one
    ''' project as its code followed by its name in parentheses. A value of 0 or below counts as no
    ''' project in CanWriteProperty and in ValidProject.
    ''' </summary>
    Private Shared ReadOnly _ProjectProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
    <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 10, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
    Public Property Project As Integer
      Get
        Return GetProperty(_ProjectProperty)
      End Get
      Set(value As Integer)
        SetProperty(_ProjectProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Referenced by CanWriteProperty, ValidProject and the dependency rule. Writes to it are
    ''' locked whenever Project is 0 or negative.
    ''' </summary>
    Public Shared _IncludeSubProjectProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProject)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 11, "")>
    Public Property IncludeSubProject() As Boolean
      Get
        Return GetProperty(_IncludeSubProjectProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_IncludeSubProjectProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _SalesRepresentativeProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentative)
    <Platform.Validation.ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SalesRepresentativeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 9, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [dr].[SalesRepresentative] WHERE [SalesRepresentativeId] IN ({0});SELECT @Output")>
    Public Property SalesRepresentative As String
      Get
        Return GetProperty(_SalesRepresentativeProperty)
      End Get
      Set(value As String)
        SetProperty(_SalesRepresentativeProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Part of IDateRange. It is writable only when PeriodChoice is Custom; otherwise the date
    ''' rules set it.
    ''' </summary>
    Private Shared ReadOnly _StartDateProperty As Csla.PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
    Public Property StartDate() As Date Implements IDateRange.StartDate
      Get
        Return GetProperty(_StartDateProperty)
      End Get
      Set(ByVal value As Date)
        SetProperty(_StartDateProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As Csla.PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
    Public Property EndDate() As Date Implements IDateRange.EndDate
      Get
        Return GetProperty(_EndDateProperty)
      End Get
      Set(ByVal value As Date)
        SetProperty(_EndDateProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Drives the date rules. Any value other than Custom makes StartDate and EndDate read-only.
    ''' </summary>
    Private Shared ReadOnly _PeriodChoiceProperty As Csla.PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
    Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
      Get
        Return GetProperty(_PeriodChoiceProperty)
      End Get
      Set(ByVal value As FinancialPeriodAndDateChoice)
        SetProperty(_PeriodChoiceProperty, value)
      End Set
    End Property

#End Region

#End Region

#Region " Base Overrides "

    ''' <summary>
    ''' Passes the fixed title "Sales Details" and the caller's template to the base class factory.
    ''' </summary>
    Public Shared Function GetReport(defaultTemplate As String) As SalesDetailsReportPlatform
      Return GetObject("Sales Details", defaultTemplate)
    End Function

    ''' <summary>
    ''' Loads the same string "-2" into every list filter as its starting value. LoadProperty does
    ''' not check write access or run rules, so the whole starting state can be set first.
    ''' </summary>
    Public Sub New()
      LoadProperty(_CustomerProperty, "-2")
      LoadProperty(_GroupProperty, "-2")
      LoadProperty(_SortCodeProperty, "-2")
      LoadProperty(_IndustryProperty, "-2")
      LoadProperty(_TerritoryProperty, "-2")
      LoadProperty(_AnalysisCodeProperty, "-2")
      LoadProperty(_SalesRepresentativeProperty, "-2")
      ' The range ends on the system date and starts one calendar month earlier. AddMonths clamps
      ' the day, so a 31st becomes the last day of a shorter previous month.
      LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-1))
      LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
      LoadProperty(_GroupByProperty, SalesDetailedReportGroupBy.None)
      LoadProperty(_SortByProperty, SalesDetailedReportSortBy.TransactionNumber)
      LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
      LoadProperty(_IncludeSubProjectProperty, False)
      LoadProperty(_ShowTransactionLinesProperty, True)
      ' The period choice rule runs first, so it can adjust the dates from CurrentPeriod before
      ' the full rule pass checks every property.
      ValidationRules.CheckRules(_PeriodChoiceProperty)
      ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Builds a fresh command each call from the current property values, with no caching. Both
    ''' Using blocks dispose the command and then the connection, even if loading throws.
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet
      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[SalesDetails]")
          ' The seven list filters go as table parameters built from their strings, so a filter
          ' holding several ids is sent as one parameter.
          cm.Parameters.AddTableParameter("@CustomerId", Customer)
          cm.Parameters.AddTableParameter("@GroupId", [Group])
          cm.Parameters.AddTableParameter("@SortCodeId", SortCode)
          cm.Parameters.AddTableParameter("@IndustryId", Industry)
          cm.Parameters.AddTableParameter("@TerritoryId", Territory)
          cm.Parameters.AddTableParameter("@AnalysisCodeId", AnalysisCode)
          cm.Parameters.AddTableParameter("@SalesRepId", SalesRepresentative)
          ' The scalars are passed with AddWithValue, so their SQL types are inferred from the
          ' Date, Integer and Boolean values.
          cm.Parameters.AddWithValue("@StartDate", StartDate)
          cm.Parameters.AddWithValue("@EndDate", EndDate)
          cm.Parameters.AddWithValue("@ProjectId", Project)
          cm.Parameters.AddWithValue("@IncludeSubProject", IncludeSubProject)
          ' Asks for the result tables named Company and Sales. The report layout depends on those
          ' names.
          Return LoadDataSet(cm, {"Company", "Sales"})
        End Using
      End Using
    End Function

#End Region

  End Class

End Namespace
