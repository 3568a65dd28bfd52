' Holds the parameters of a sales summary report and turns them into a call to the stored
' procedure [rpt].[SalesSummary]. Each filter property holds a string that the report parameter
' attributes drop inside an IN (...) list, and GetReportData passes it to the command as a table
' parameter. PeriodChoice controls whether StartDate and EndDate can be edited. A Project of zero
' or less switches IncludeSubProject off, both in CanWriteProperty and in the ValidProject rule.
' The constructor loads every default without triggering checks and then runs the validation rules
' once, with the PeriodChoice rules first.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Interfaces
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Debtors
    <Serializable()>
    Public Class SalesSummaryReportPlatform
        Inherits ReportingBusinessBase(Of SalesSummaryReportPlatform)
        Implements IDateRange

#Region " Properties "
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of SalesSummaryReportGroupBy) = RegisterProperty(Of SalesSummaryReportGroupBy)(Function(c) c.GroupBy)
        ''' <summary>
        ''' Shown to the user as an enumeration editor in the Sorting category. GetReportData does
        ''' not pass this value to the stored procedure.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(SalesSummaryReportGroupBy))>
        Public Property GroupBy() As SalesSummaryReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Any value other than Custom makes CanWriteProperty refuse writes to StartDate and
        ''' EndDate. The rules from AddFinancialDateRangeRules react to changes in this property
        ''' through UpdatePeriodChoice.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        Public Property StartDate() As DateTime Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        Public Property EndDate() As DateTime Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customer)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
        Public Property Customer() As String
            Get
                Return GetProperty(_CustomerProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CustomerProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Group)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output")>
        Public Property [Group]() As String
            Get
                Return GetProperty(_GroupProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
        Public Property SortCode() As String
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TerritoryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territory)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.TerritoryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Territory] WHERE [TerritoryId] IN ({0});SELECT @Output")>
        Public Property Territory() As String
            Get
                Return GetProperty(_TerritoryProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TerritoryProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IndustryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industry)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.IndustryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Industry] WHERE [IndustryId] IN ({0});SELECT @Output")>
        Public Property Industry() As String
            Get
                Return GetProperty(_IndustryProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_IndustryProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerAnalysisCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [cm].[AnalysisCode] WHERE [AnalysisCodeId] IN ({0});SELECT @Output")>
        Public Property AnalysisCode() As String
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(value As String)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentative)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SalesRepresentativeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 9, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [dr].[SalesRepresentative] WHERE [SalesRepresentativeId] IN ({0});SELECT @Output")>
        Public Property SalesRepresentative() As String
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SalesRepresentativeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A value of zero or less counts as no project: IncludeSubProject cannot then be written
        ''' and is forced to False. Unlike the filters above, the lookup uses = {0}, so it holds a
        ''' single id rather than a list.
        ''' </summary>
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 10, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")>
        Public Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        Public Shared _IncludeSubProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProject)
        ''' <summary>
        ''' Writable only while Project is greater than zero, as checked in CanWriteProperty.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 11)>
        Public Property IncludeSubProject() As Boolean
            Get
                Return GetProperty(_IncludeSubProjectProperty)
            End Get
            Set
                SetProperty(_IncludeSubProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' While IsSerialized is true, every property is writable, so restoring state is never
        ''' blocked by the checks below. Example: with PeriodChoice = CurrentPeriod, a request for
        ''' StartDate returns False. With Custom, the same request falls through to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If Me.IsSerialized Then
                Return True
            Else
                ' With Project = 0, any write to IncludeSubProject is refused before the base
                ' class is asked.
                If propertyName.Equals(_IncludeSubProjectProperty.Name) AndAlso Me.Project <= 0 Then
                    Return False
                ElseIf propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                    ' Only a refusal is returned here; a Custom choice continues to the base class
                    ' check below.
                    If Me.PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                        Return False
                    End If
                End If

                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' The base rules are added first, then the date range rules and the project rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With Me.ValidationRules
                ' UpdatePeriodChoice is passed as a callback, so a change of period choice runs
                ' with property checks bypassed.
                CommonRules.AddFinancialDateRangeRules(Of SalesSummaryReportPlatform)(Me.ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
                .AddRule(Of SalesSummaryReportPlatform)(AddressOf ValidProject, _ProjectProperty)
                ' Links IncludeSubProject to Project so that checking one also reruns the rules
                ' tied to the other, including ValidProject.
                .AddDependentProperty(_IncludeSubProjectProperty, _ProjectProperty)
            End With
        End Sub

        ''' <summary>
        ''' BypassPropertyChecks lets FinancialPeriodAndDateChoiceChange write the date properties
        ''' even though CanWriteProperty would refuse them for any choice other than Custom. The
        ''' Using block restores the checks when the function returns.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As SalesSummaryReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Using (target.BypassPropertyChecks)
                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

        ''' <summary>
        ''' This rule never fails because it always returns True. It only clears IncludeSubProject
        ''' when no project is chosen. LoadProperty is used so that the write gets past
        ''' CanWriteProperty, which refuses this property while Project &lt;= 0.
        ''' </summary>
        Private Shared Function ValidProject(ByVal target As SalesSummaryReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.Project <= 0 Then
                target.LoadProperty(_IncludeSubProjectProperty, False)
            End If
            Return True
        End Function

#End Region

#Region " Reporting "

        Public Shared Function GetReport(ByVal defaultTemplate As String) As SalesSummaryReportPlatform
            ' Builds the report object under the name "Sales Summary" with the caller's default
            ' template.
            Return GetObject("Sales Summary", defaultTemplate)
        End Function

        Public Overrides Function GetReportData() As System.Data.DataSet
            ' The connection manager and the command are disposed in reverse order when the method
            ' returns, including after the DataSet has been loaded.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[SalesSummary]")

                    ' Customer
                    cmd.Parameters.AddTableParameter("@CustomerId", Me.Customer)

                    ' Groups
                    cmd.Parameters.AddTableParameter("@GroupId", Me.Group)

                    ' Sort Codes
                    cmd.Parameters.AddTableParameter("@SortCodeId", Me.SortCode)

                    ' Industry
                    cmd.Parameters.AddTableParameter("@IndustryId", Me.Industry)

                    ' Territory
                    cmd.Parameters.AddTableParameter("@TerritoryId", Me.Territory)

                    ' Analysis code
                    cmd.Parameters.AddTableParameter("@AnalysisCodeId", Me.AnalysisCode)

                    ' Sales Representative
                    cmd.Parameters.AddTableParameter("@SalesRepId", Me.SalesRepresentative)

                    ' Date Range
                    cmd.Parameters.AddWithValue("@StartDate", Me.StartDate)
                    ' Both dates are sent exactly as stored; any period-to-date conversion has
                    ' already happened in the rules.
                    cmd.Parameters.AddWithValue("@EndDate", Me.EndDate)

                    ' Project
                    cmd.Parameters.AddWithValue("@ProjectId", Me.Project)
                    ' IncludeSubProject is sent even when Project is zero or less; in that case
                    ' ValidProject has already forced it to False.
                    cmd.Parameters.AddWithValue("@IncludeSubProject", Me.IncludeSubProject)

                    ' Returning inside both Using blocks means the DataSet is fully loaded before
                    ' the command and connection manager are disposed.
                    Return Me.LoadDataSet(cmd, "Company", "Sales")

                End Using
            End Using
        End Function

        ''' <summary>
        ''' The members take the default values 0 through 6 in the order listed, with Customer = 0,
        ''' which is also the constructor's default.
        ''' </summary>
        Public Enum SalesSummaryReportGroupBy
            Customer
            [Group]
            Industry
            Territory
            AnalysisCode
            Project
            SalesRepresentative
        End Enum

        Public Sub New()
            ' LoadProperty sets these values without going through CanWriteProperty or running
            ' rules on each assignment. The rules are then checked once at the end of the
            ' constructor.
            Me.LoadProperty(_CustomerProperty, "-2")
            Me.LoadProperty(_GroupProperty, "-2")
            Me.LoadProperty(_SortCodeProperty, "-2")
            Me.LoadProperty(_IndustryProperty, "-2")
            Me.LoadProperty(_TerritoryProperty, "-2")
            Me.LoadProperty(_AnalysisCodeProperty, "-2")
            Me.LoadProperty(_SalesRepresentativeProperty, "-2")
            ' AddMonths(-1) clamps to the end of the shorter month. For example, a system date of
            ' 31 March gives 28 or 29 February, not an invalid date.
            Me.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-1))
            Me.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
            Me.LoadProperty(_GroupByProperty, SalesSummaryReportGroupBy.Customer)
            ' Loaded after the dates, so the rules run below can replace those dates based on the
            ' CurrentPeriod choice.
            Me.LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            Me.LoadProperty(_IncludeSubProjectProperty, False)
            ' The rules attached to PeriodChoice are run first, including those from
            ' AddFinancialDateRangeRules. The full check that follows then validates whatever
            ' dates those rules leave behind.
            Me.ValidationRules.CheckRules(_PeriodChoiceProperty)
            Me.ValidationRules.CheckRules()
        End Sub

#End Region

    End Class
End Namespace
