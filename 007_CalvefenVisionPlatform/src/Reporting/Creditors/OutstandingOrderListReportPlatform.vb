' Defines the parameters and data fetch for the outstanding supplier order report. Sorting,
' grouping, date-type, period and filter values are registered CSLA properties. Their
' ReportParameter attributes name the editor control and category. For the Id filters, the
' attributes also give a SQL query that turns the stored Id list into a comma-separated list of
' Codes. The constructor loads defaults and runs the rules, and AddBusinessRules registers the
' shared financial date range rules plus a project rule that clears IncludeSubProject when no
' project is chosen. CanWriteProperty makes the dates and that flag read-only in the matching
' cases, and GetReportData sends every value to the [rpt].[SupplierOutstandingOrderList]
' procedure.
Option Strict On
Option Explicit On

Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Csla

Namespace Reporting.Creditors

  <Serializable()> _
  Public Class OutstandingOrderListReportPlatform
    Inherits ReportingBusinessBase(Of OutstandingOrderListReportPlatform)
    Implements Platform.Validation.IDateRange

#Region " Business Methods "

#Region " Report Enums "

    Public Enum OutstandingOrderListReportSortBy
      SupplierCode = 0
      SupplierName = 1
    End Enum
    ''' <summary>
    ''' None (0) is the constructor's default, so the report starts ungrouped.
    ''' </summary>
    Public Enum OutstandingOrderListReportGroupBy
      None = 0
      SupplierGroup = 1
      SortCode = 2
    End Enum
    Public Enum OutstandingOrderListDateType
      Transaction = 1
      Delivery = 2
    End Enum

#End Region

#Region " Properties "

    Private Shared ReadOnly _SortByProperty As PropertyInfo(Of OutstandingOrderListReportSortBy) _
     = RegisterProperty(Of OutstandingOrderListReportSortBy)(Function(c) c.SortBy)
    ''' <summary>
    ''' Shown as an enumeration look-up editor over OutstandingOrderListReportSortBy in the Sorting
    ''' category.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", _
                    ParameterControlCategory.Sorting, GetType(OutstandingOrderListReportSortBy), 0)> _
    Public Property SortBy() As OutstandingOrderListReportSortBy
      Get
        Return GetProperty(_SortByProperty)
      End Get
      Set(ByVal value As OutstandingOrderListReportSortBy)
        SetProperty(_SortByProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of OutstandingOrderListReportGroupBy) _
     = RegisterProperty(Of OutstandingOrderListReportGroupBy)(Function(c) c.GroupBy)
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", _
                     ParameterControlCategory.Sorting, GetType(OutstandingOrderListReportGroupBy), 1)> _
    Public Property GroupBy() As OutstandingOrderListReportGroupBy
      Get
        Return GetProperty(_GroupByProperty)
      End Get
      Set(ByVal value As OutstandingOrderListReportGroupBy)
        SetProperty(_GroupByProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _DateTypeProperty As PropertyInfo(Of OutstandingOrderListDateType) _
    = RegisterProperty(Of OutstandingOrderListDateType)(Function(c) c.DateType)
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", _
                     ParameterControlCategory.Filtering, GetType(OutstandingOrderListDateType), 0)> _
    Public Property DateType() As OutstandingOrderListDateType
      Get
        Return GetProperty(_DateTypeProperty)
      End Get
      Set(ByVal value As OutstandingOrderListDateType)
        SetProperty(_DateTypeProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of Enumerations.FinancialPeriodAndDateChoice) = RegisterProperty(Of Enumerations.FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
    ''' <summary>
    ''' Implements IDateRange together with StartDate and EndDate; AddBusinessRules passes all three
    ''' to the shared financial date range rules.
    ''' </summary>
    Public Property PeriodChoice() As Enumerations.FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
      Get
        Return GetProperty(_PeriodChoiceProperty)
      End Get
      Set(ByVal value As Enumerations.FinancialPeriodAndDateChoice)
        SetProperty(_PeriodChoiceProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
    ''' <summary>
    ''' Writable only while PeriodChoice is Custom; see CanWriteProperty.
    ''' </summary>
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

    ''' <summary>
    ''' Mask is required to reformat the Ids back to Codes.
    ''' Actual data stored will be the Id's
    ''' It needs to be done before passing to the RI
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared ReadOnly _SuppliersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suppliers)
    ''' <summary>
    ''' The query joins the Codes of the selected suppliers into one comma-separated string, and
    ''' COALESCE gives an empty prefix for the first row. For example, Ids 3 and 7 with Codes A and
    ''' B give 'A,B'. The stored value fills {0}, so it has to be a comma-separated Id list.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierCheckedComboBoxEdit",
    ParameterControlCategory.Filtering, 4,
     "DECLARE @Output NVARCHAR(255) " &
     "SELECT @Output = COALESCE(@Output +',', '') + [Code] " &
     "FROM [cr].[Supplier] WHERE [SupplierId] IN ({0});" &
     "SELECT @Output")>
    Public Property Suppliers() As String
      Get
        Return GetProperty(_SuppliersProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_SuppliersProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
    ''' <summary>
    ''' Same Id-to-Code query as Suppliers, run over supplier groups, and this parameter is marked
    ''' ReportRequired.
    ''' </summary>
    <ReportRequired(),
     ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierGroupCheckedComboBoxEdit",
    ParameterControlCategory.Filtering, 5,
     "DECLARE @Output NVARCHAR(255) " &
     "SELECT @Output = COALESCE(@Output +',', '') + [Code] " &
     "FROM [cr].[SupplierGroup] WHERE [SupplierGroupId] IN ({0});" &
     "SELECT @Output")>
    Public Property Groups() As String
      Get
        Return GetProperty(_GroupsProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_GroupsProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
    ''' <summary>
    ''' Same Id-to-Code query again, over [cm].[SortCode], also marked ReportRequired.
    ''' </summary>
    <ReportRequired(),
     ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierSortCodeCheckedComboBoxEdit",
    ParameterControlCategory.Filtering, 6,
     "DECLARE @Output NVARCHAR(255) " &
     "SELECT @Output = COALESCE(@Output +',', '') + [Code] " &
     "FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});" &
     "SELECT @Output")>
    Public Property SortCodes() As String
      Get
        Return GetProperty(_SortCodesProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_SortCodesProperty, value)
      End Set
    End Property

    Public Shared _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
    ''' <summary>
    ''' Unlike the list filters, {0} takes a single Id and the query yields one 'Code (Name)' text;
    ''' Code P1 with Name Fitout gives 'P1 (Fitout)'.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", _
                    ParameterControlCategory.Filtering, 7,
                                     "DECLARE @Output NVARCHAR(255) " &
                 "SELECT @Output = [Code] + ' (' + [Name] + ')' " &
                 "FROM [gl].[Project] WHERE [ProjectId] = {0}; " &
                 "SELECT @Output")>
    Public Property Project() As Integer
      Get
        Return GetProperty(_ProjectProperty)
      End Get
      Set(ByVal value As Integer)
        SetProperty(_ProjectProperty, value)
      End Set
    End Property

    Public Shared _IncludeSubProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProject)
    ''' <summary>
    ''' Plain check box that is writable only while Project is non-zero; ValidProject resets it to
    ''' False whenever Project is zero or negative.
    ''' </summary>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", _
                       ParameterControlCategory.Filtering, 8)> _
    Public Property IncludeSubProject() As Boolean
      Get
        Return GetProperty(_IncludeSubProjectProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_IncludeSubProjectProperty, value)
      End Set
    End Property

#End Region

#Region " Validation "

    ''' <summary>
    ''' Add business rules
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      With ValidationRules
        ' Registers the shared financial date range rules over the start, end and period
        ' properties, handing in UpdatePeriodChoice as the delegate those rules call.
        CommonRules.AddFinancialDateRangeRules(Of OutstandingOrderListReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)

        ' ValidProject never reports an error; it only clears IncludeSubProject when no project is
        ' set.
        .AddRule(Of OutstandingOrderListReportPlatform)(AddressOf ValidProject, _ProjectProperty)
        ' Ties the two properties so that checking IncludeSubProject's rules also reruns
        ' ValidProject on Project.
        .AddDependentProperty(_IncludeSubProjectProperty, _ProjectProperty)

      End With
    End Sub

    Private Shared Function UpdatePeriodChoice(target As OutstandingOrderListReportPlatform, e As Csla.Validation.RuleArgs) As Boolean
      ' BypassPropertyChecks keeps any value set inside the shared routine from being refused by
      ' CanWriteProperty, which locks StartDate and EndDate unless PeriodChoice is Custom.
      Using target.BypassPropertyChecks
        Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
      End Using
    End Function

    Private Shared Function ValidProject(target As OutstandingOrderListReportPlatform, e As Csla.Validation.RuleArgs) As Boolean
      ' A Project of 0 or below counts as no project. The flag is cleared with LoadProperty, which
      ' skips CanWriteProperty (that would refuse the write when Project is 0) and does not rerun
      ' the rules. The function returns True in every case.
      If target.Project <= 0 Then
        target.LoadProperty(_IncludeSubProjectProperty, False)
      End If
      Return True
    End Function

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

      ' While IsSerialized is set, every property is writable and the checks below are skipped.
      If IsSerialized Then
        Return True
      End If

      ' With Project 0, IncludeSubProject is read-only; with Project -1 this check passes, but
      ' ValidProject still resets the flag.
      If propertyName.Equals(_IncludeSubProjectProperty.Name) AndAlso Project = 0 Then
        Return False
      End If

      If propertyName = _StartDateProperty.Name _
      OrElse propertyName = _EndDateProperty.Name Then
        ' With the default CurrentPeriod, setting StartDate or EndDate is refused; only Custom
        ' lets the user enter dates.
        If PeriodChoice <> Enumerations.FinancialPeriodAndDateChoice.Custom Then
          Return False
        End If
      End If

      ' Anything not locked above falls through to the base class's authorization.
      Return MyBase.CanWriteProperty(propertyName)

    End Function

#End Region

#End Region


#Region " Factory Methods "

    Public Sub New()
      ' The three Id filters start as the text "-2", which GetReportData sends unchanged as a
      ' table parameter.
      LoadProperty(_SortCodesProperty, "-2")
      LoadProperty(_GroupsProperty, "-2")
      LoadProperty(_SuppliersProperty, "-2")
      LoadProperty(_SortByProperty, OutstandingOrderListReportSortBy.SupplierCode)
      LoadProperty(_GroupByProperty, OutstandingOrderListReportGroupBy.None)
      ' The CurrentPeriod default means StartDate and EndDate stay unwritable until PeriodChoice
      ' becomes Custom.
      LoadProperty(_PeriodChoiceProperty, Enumerations.FinancialPeriodAndDateChoice.CurrentPeriod)
      LoadProperty(_DateTypeProperty, OutstandingOrderListDateType.Transaction)
      LoadProperty(_IncludeSubProjectProperty, False)
      ' Runs PeriodChoice's rules on their own first, then every rule, so the defaults above are
      ' validated before the object is returned.
      ValidationRules.CheckRules(_PeriodChoiceProperty)
      ValidationRules.CheckRules()
    End Sub

    Public Shared Function GetReport(ByVal defaultTemplate As String) As OutstandingOrderListReportPlatform
      ' Loads the report through the base GetObject under the name 'Outstanding Orders' with the
      ' caller's default template.
      Return GetObject("Outstanding Orders", defaultTemplate)
    End Function


#End Region

#Region " Data Access "

    Public Overrides Function GetReportData() As System.Data.DataSet
      Using MainConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = ConnectionManager.CreateReportCommand(MainConnection.Connection, "[rpt].[SupplierOutstandingOrderList]")
          ' The three Id strings go as table-valued parameters through the AddTableParameter
          ' extension; the remaining values go as scalars.
          cmd.Parameters.AddTableParameter("@SupplierId", Suppliers)
          cmd.Parameters.AddTableParameter("@GroupId", Groups)
          cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)
          ' The enum is sent as its number: 1 for Transaction, 2 for Delivery.
          cmd.Parameters.AddWithValue("@DateType", Convert.ToInt32(DateType))
          cmd.Parameters.AddWithValue("@StartDate", StartDate)
          cmd.Parameters.AddWithValue("@EndDate", EndDate)
          ' When no project is chosen, Project 0 is sent as is, and IncludeSubProjects is False
          ' then because ValidProject cleared it.
          cmd.Parameters.AddWithValue("@ProjectId", Project)
          cmd.Parameters.AddWithValue("@IncludeSubProjects", IncludeSubProject)
          ' LoadDataSet is given the table names Company, Supplier, Order and OrderLine for the
          ' returned data.
          Return LoadDataSet(cmd, New String() {"Company", "Supplier", "Order", "OrderLine"})
        End Using
      End Using
    End Function

#End Region

  End Class

End Namespace
