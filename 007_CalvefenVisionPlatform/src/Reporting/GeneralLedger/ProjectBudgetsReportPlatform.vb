' Defines the parameters and the data retrieval for the Project Budgets report. Each filter is a
' CSLA managed property, and its ReportParameter attribute supplies an editor control type, a
' sorting or filtering category, a position number and, for several filters, a SQL text with a {0}
' placeholder that selects a description for the chosen ids. The constructor loads defaults and
' runs every rule. ValidProject and CanWriteProperty together keep IncludeSubProjects False and
' read-only while no project is chosen. GetReportData sends list filters to the report stored
' procedure as table parameters and single values as scalars.
Imports System.ComponentModel

Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.GeneralLedger
    <Serializable()> _
    Public Class ProjectBudgetsReportPlatform
        Inherits ReportingBusinessBase(Of ProjectBudgetsReportPlatform)

#Region " Business Methods "

#Region "Properties"

        ''' <summary>
        ''' These are the choices the enumeration editor offers for SortOrder. The constructor sets
        ''' AccountCode as the default.
        ''' </summary>
        Public Enum ProjectBudgetsReportSortOrder
            AccountCode
            AccountDescription
            AccountType
        End Enum

        ''' <summary>
        ''' The managed field behind SortOrder. Its ReportParameter attribute puts it in the sorting
        ''' category rather than the filtering one.
        ''' </summary>
        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of ProjectBudgetsReportSortOrder) = RegisterProperty(Of ProjectBudgetsReportSortOrder)(Function(c) c.SortOrder)

        ''' <summary>
        ''' Gets or sets a value indicating the sort order of the data.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ProjectBudgetsReportSortOrder))> _
        Public Property SortOrder As ProjectBudgetsReportSortOrder
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(ByVal value As ProjectBudgetsReportSortOrder)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Holds the project id. Any value of zero or less counts as no project: CanWriteProperty
        ''' then blocks IncludeSubProjects, and ValidProject resets it to False.
        ''' </summary>
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        ''' <summary>
        ''' Gets or sets the project.
        ''' </summary>
        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")> _
        Public Property Project As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' Writable only while Project is greater than zero. If Project is later set back to zero,
        ''' ValidProject runs on that change and clears this flag again.
        ''' </summary>
        Private Shared ReadOnly _IncludeSubProjectsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProjects)
        ''' <summary>
        ''' Gets or sets a value indicating whether to include sub projects when filtering the account list. 
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 2)> _
        Public Property IncludeSubProjects() As Boolean
            Get
                Return GetProperty(_IncludeSubProjectsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeSubProjectsProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _FinancialYearProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.FinancialYear)
        ''' <summary>
        ''' Gets or sets the financial year for which the report should be run.
        ''' </summary>
        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Controls.FinancialYearLookUpEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Description] FROM [gl].[Year] WHERE [YearId] = {0}; SELECT @Output")> _
        Public Property FinancialYear As Integer
            Get
                Return GetProperty(_FinancialYearProperty)
            End Get
            Set(value As Integer)
                SetProperty(_FinancialYearProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _AccountTypesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountTypes)
        ''' <summary>
        ''' Gets or sets the account types.
        ''' </summary>
        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Name] FROM [gl].[AccountType] WHERE [AccountTypeId] IN ({0}); SELECT @Output")> _
        Public Property AccountTypes As String
            Get
                Return GetProperty(_AccountTypesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountTypesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds a comma separated list of sort code ids and works like AccountTypes. Its caption
        ''' SQL reads [cm].[SortCode] rather than a [gl] table.
        ''' </summary>
        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        ''' <summary>
        ''' Gets or sets the sort codes.
        ''' </summary>
        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        Public Property SortCodes As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountId)
        ''' <summary>
        ''' Gets or sets the account codes.
        ''' </summary>
        ''' <value>A string containing a comma separated list of account codes.</value>
        ''' <returns>The selected account codes.</returns>
        Public Property AccountId() As String
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Segment1 to Segment5 differ only in level and position, which run from 6 to 10. Each
        ''' carries ReportRequiredSegment for its level, passes the same level to ReportParameter
        ''' and starts as "-2".
        ''' </summary>
        Private Shared ReadOnly _Segment1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1)
        ''' <summary>
        ''' Gets or sets the selected segment lookup values for the specified level.
        ''' </summary>
        ''' <value>A string containing a comma separated list of segment codes.</value>
        ''' <returns>The selected segment codes.</returns>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level1)> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level1, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")> _
        Public Property Segment1() As String
            Get
                Return GetProperty(_Segment1Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment1Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment2)
        ''' <summary>
        ''' Gets or sets the selected segment lookup values for the specified level.
        ''' </summary>
        ''' <value>A string containing a comma separated list of segment codes.</value>
        ''' <returns>The selected segment codes.</returns>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level2)> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level2, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")> _
        Public Property Segment2() As String
            Get
                Return GetProperty(_Segment2Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment2Property, value)
            End Set
        End Property
        Private Shared ReadOnly _Segment3Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3)
        ''' <summary>
        ''' Gets or sets the selected segment lookup values for the specified level.
        ''' </summary>
        ''' <value>A string containing a comma separated list of segment codes.</value>
        ''' <returns>The selected segment codes.</returns>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level3)> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level3, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")> _
        Public Property Segment3() As String
            Get
                Return GetProperty(_Segment3Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment3Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment4Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4)
        ''' <summary>
        ''' Gets or sets the selected segment lookup values for the specified level.
        ''' </summary>
        ''' <value>A string containing a comma separated list of segment codes.</value>
        ''' <returns>The selected segment codes.</returns>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level4)> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level4, 9, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")> _
        Public Property Segment4() As String
            Get
                Return GetProperty(_Segment4Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment4Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment5Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5)
        ''' <summary>
        ''' Gets or sets the selected segment lookup values for the specified level.
        ''' </summary>
        ''' <value>A string containing a comma separated list of segment codes.</value>
        ''' <returns>The selected segment codes.</returns>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level5)> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level5, 10, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")> _
        Public Property Segment5() As String
            Get
                Return GetProperty(_Segment5Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment5Property, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        ''' <summary>
        ''' Gets or sets a value indicating whether or not to include inactive accounts.
        ''' </summary>
        ''' <value>True if inactive accounts are to be included; otherwise false.</value>
        ''' <returns>True if inactive accounts are included; otherwise false.</returns>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 11)>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Write-only. It forwards to the AccountId setter, so SetProperty's authorization and
        ''' rules run just as they would for a direct assignment to AccountId.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(value As String)
                AccountId = value
            End Set
        End Property

#End Region

#End Region

        ''' <summary>
        ''' Example: with Project at 0, asking about "IncludeSubProjects" returns False. With
        ''' Project at 12, the request falls through to the base check, as every other property
        ''' does.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_IncludeSubProjectsProperty.Name) Then
                If Project <= 0 Then Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function


#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' The rule is attached to Project, so it runs whenever Project is set through
            ' SetProperty and whenever CheckRules runs.
            ValidationRules.AddRule(Of ProjectBudgetsReportPlatform)(AddressOf ValidProject, _ProjectProperty)
        End Sub

        Private Shared Function ValidProject(ByVal target As ProjectBudgetsReportPlatform, ByVal e As RuleArgs) As Boolean
            ' LoadProperty is used rather than the property setter because CanWriteProperty
            ' refuses that write while Project is zero or less.
            If target.Project <= 0 Then
                target.LoadProperty(_IncludeSubProjectsProperty, False)
            End If
            ' Always True: the rule only corrects IncludeSubProjects and never marks Project as
            ' broken.
            Return True
        End Function

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Defaults are loaded with LoadProperty, which skips the checks on each property, and then
        ''' one CheckRules call evaluates all rules. Every list filter except AccountId starts as
        ''' "-2". With Project still 0 at that point, ValidProject leaves IncludeSubProjects False.
        ''' </summary>
        Public Sub New()
            ' must have parameter-less contructur for factory and new operator
            LoadProperty(_AccountTypesProperty, "-2")
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_Segment1Property, "-2")
            LoadProperty(_Segment2Property, "-2")
            LoadProperty(_Segment3Property, "-2")
            LoadProperty(_Segment4Property, "-2")
            LoadProperty(_Segment5Property, "-2")
            LoadProperty(_IncludeInactiveProperty, False)
            LoadProperty(_IncludeSubProjectsProperty, False)
            ' The financial year default comes from the current user's defaults through
            ' UserDefaultManager, so a new report starts on that user's year rather than on a
            ' fixed one.
            LoadProperty(_FinancialYearProperty, UserDefaultManager.GetManager().CM.FinancialYear)
            LoadProperty(_SortOrderProperty, ProjectBudgetsReportSortOrder.AccountCode)
            ' Running every rule once here sets the broken-rule state for the defaults before the
            ' caller changes anything.
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Gets a new <see cref="ProjectBudgetsReportPlatform"/> report.
        ''' </summary>
        ''' <returns>A reference to the newly created <see cref="ProjectBudgetsReportPlatform"/>.</returns>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As ProjectBudgetsReportPlatform
            ' The fixed name "Project Budgets" plus the caller's template are handed to the base
            ' factory, which creates the instance.
            Return ReportingBusinessBase(Of ProjectBudgetsReportPlatform).GetObject("Project Budgets", defaultTemplate)
        End Function

#End Region


        ''' <summary>
        ''' Opens a platform connection through the company manager and builds the command for
        ''' [rpt].[ProjectBudgets]. It adds all twelve parameters and loads the results into three
        ''' named tables, disposing the command and the connection afterwards.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            Using Manager As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(Manager.Connection, "[rpt].[ProjectBudgets]")
                    ' AddTableParameter comes from the imported Extensions namespace and receives
                    ' each comma separated string as it stands, including the "-2" defaults and
                    ' AccountId when it was never set.
                    Cmd.Parameters.AddTableParameter("@AccountId", AccountId)
                    Cmd.Parameters.AddTableParameter("@AccountType", AccountTypes)
                    Cmd.Parameters.AddTableParameter("@SortCode", SortCodes)
                    Cmd.Parameters.AddTableParameter("@Segment1", Segment1)
                    Cmd.Parameters.AddTableParameter("@Segment2", Segment2)
                    Cmd.Parameters.AddTableParameter("@Segment3", Segment3)
                    Cmd.Parameters.AddTableParameter("@Segment4", Segment4)
                    Cmd.Parameters.AddTableParameter("@Segment5", Segment5)
                    ' AddWithValue takes the SQL type from the .NET type of the value, so the
                    ' project and year go as integers and the two flags go as bits.
                    Cmd.Parameters.AddWithValue("@ProjectId", Project)
                    Cmd.Parameters.AddWithValue("@IncludeSubProjects", IncludeSubProjects)
                    Cmd.Parameters.AddWithValue("@YearId", FinancialYear)
                    Cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    ' The result tables are named Company, Project and ProjectBudgets, the names a
                    ' template binds to.
                    Return LoadDataSet(Cmd, "Company", "Project", "ProjectBudgets")
                End Using
            End Using
        End Function
    End Class
End Namespace
