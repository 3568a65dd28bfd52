' Holds the parameters for the Purchase Summary report as a CSLA business object and loads the
' report's data from the `[rpt].[PurchaseSummary]` stored procedure. The constructor loads
' defaults directly and then runs the validation rules. CanWriteProperty and the rules in
' AddBusinessRules keep the parameters consistent: IncludeSubProject is locked and reset while no
' project is chosen, and the dates can only be edited when PeriodChoice is Custom. GetReportData
' sends the filter values to the procedure, and GetReport builds an instance through the shared
' base factory.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Namespace Reporting.Creditors
    <Serializable()> _
    Public Class PurchaseSummaryListReportPlatform
        Inherits ReportingBusinessBase(Of PurchaseSummaryListReportPlatform)
        Implements IDateRange

#Region "Business Properties and Methods "

#Region "Public Properties"

        ''' <summary>
        ''' Holds the temporary supplier string
        ''' </summary>
        Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Supplier)
        ''' <summary>
        ''' Holds the Supplier value
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[Supplier] WHERE [SupplierId] IN ({0});SELECT @Output")> _
        <ReportRequired()> _
        Public Property Supplier() As String
            Get
                ' GetProperty and SetProperty read and write CSLA's managed field store, so writes
                ' made through the public setters go through the CanWriteProperty override below.
                Return GetProperty(_SupplierProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SupplierProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the temporary SupplierGroup string
        ''' </summary>
        Private Shared ReadOnly _SupplierGroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierGroup)
        ''' <summary>
        ''' Holds the SupplierGroup value
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[SupplierGroup] WHERE [SupplierGroupId] IN ({0});SELECT @Output")> _
         <ReportRequired()> _
        Public Property SupplierGroup() As String
            Get
                Return GetProperty(_SupplierGroupProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SupplierGroupProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the temporary SortCode string
        ''' </summary>
        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
        ''' <summary>
        ''' Holds the SortCode value
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        <ReportRequired()> _
        Public Property SortCode() As String
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the temporary AnalysisCode string
        ''' </summary>
        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)
        ''' <summary>
        ''' Holds the AnalysisCode value
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierAnalysisCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [cm].[AnalysisCode] WHERE [AnalysisCodeId] IN ({0});SELECT @Output")> _
        Public Property AnalysisCode() As String
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the Project value
        ''' </summary>
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Project)
        ''' <summary>
        ''' Holds the Project value
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.ProjectLookUpEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Name] + ')' FROM [gl].[Project] WHERE [ProjectId] = {0}; SELECT @Output")> _
        Public Property Project() As Integer
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the IncludeSubProject value
        ''' </summary>
        Public Shared _IncludeSubProjectProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeSubProject)
        ''' <summary>
        ''' Holds the IncludeSubProject value
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8, "")> _
        Public Property IncludeSubProject() As Boolean
            Get
                Return GetProperty(_IncludeSubProjectProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeSubProjectProperty, value)
            End Set
        End Property

#Region "Period/Date Range"

        ''' <summary>
        ''' Holds the value for the starting date of the report
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        ''' <summary>
        ''' Gets or sets the starting date of the report
        ''' </summary>
        Public Property StartDate() As DateTime Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the value for the ending date of the report
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        ''' <summary>
        ''' Gets or set the ending date of the report
        ''' </summary>
        Public Property EndDate() As DateTime Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the value for the period choice
        ''' </summary>
        Protected Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        ''' <summary>
        ''' Gets or sets the period choice
        ''' </summary>
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

#End Region

#Region "Sort/Group"

        ''' <summary>
        ''' Holds the GroupBy value
        ''' </summary>
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of PurchaseSummaryGroupBy) = RegisterProperty(Of PurchaseSummaryGroupBy)(Function(c) c.GroupBy)
        ''' <summary>
        ''' Holds the GroupBy value
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(PurchaseSummaryGroupBy), 0)> _
        Public Property GroupBy() As PurchaseSummaryGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal value As PurchaseSummaryGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

#End Region

#End Region

#Region "Methods"

        ''' <summary>
        ''' Decides whether a property may be edited. Example: with the default Project of 0,
        ''' IncludeSubProject is refused; with the default PeriodChoice of CurrentPeriod, StartDate
        ''' and EndDate are refused until PeriodChoice becomes Custom. Any other property falls
        ''' through to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            'Serialization should always be allowed to check rules of child objects
            If Me.IsSerialized Then Return True

            ' The test is `<= 0`, so both 0 (no project) and negative values lock the flag. It
            ' compares with Equals while the date check below uses `=`; both compare the
            ' registered property names.
            If propertyName.Equals(_IncludeSubProjectProperty.Name) AndAlso Me.Project <= 0 Then
                Return False
            End If

            ' This date lock is why UpdatePeriodChoice wraps its work in BypassPropertyChecks, so
            ' that writes made inside that block are not refused here.
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If Me.PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                    Return False
                End If
            End If

            ' Only properties that pass both locks reach the base check, so the base rules never
            ' loosen them.
            Return MyBase.CanWriteProperty(propertyName)

        End Function

        ''' <summary>
        ''' Runs the base rules first, then adds the date-range and project rules specific to this
        ''' report.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' CommonRules.AddFinancialDateRangeRules ties StartDate, EndDate and PeriodChoice
            ' together and is given UpdatePeriodChoice as the callback to run.
            With ValidationRules

                'Financial Date Range Rules
                CommonRules.AddFinancialDateRangeRules(Of PurchaseSummaryListReportPlatform)(ValidationRules, _
                    _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)

                ' ValidProject never fails validation. It is registered on Project only for its
                ' side effect of clearing IncludeSubProject.
                .AddRule(Of PurchaseSummaryListReportPlatform)(AddressOf ValidProject, _ProjectProperty)

                ' Links IncludeSubProject to Project, so checking the IncludeSubProject rules also
                ' re-checks the Project rules. That lets ValidProject reset the flag again
                ' whenever someone sets it while no project is chosen.
                .AddDependentProperty(_IncludeSubProjectProperty, _ProjectProperty)

            End With

        End Sub

        ''' <summary>
        ''' Delegates to CommonRules.FinancialPeriodAndDateChoiceChange and returns its result. The
        ''' Using block ends the bypass even if that call throws.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As PurchaseSummaryListReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean

            Using target.BypassPropertyChecks
                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using

        End Function

        ''' <summary>
        ''' Example: if Project changes from 5 to 0 while IncludeSubProject is True, the flag is
        ''' loaded back to False. LoadProperty writes directly, so it does not trigger
        ''' CanWriteProperty or rule checks and cannot recurse into this rule.
        ''' </summary>
        Private Shared Function ValidProject(ByVal target As PurchaseSummaryListReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.Project <= 0 Then
                target.LoadProperty(_IncludeSubProjectProperty, False)
            End If

            ' Always valid, so a missing project is allowed. It only disables the sub-project
            ' option.
            Return True
        End Function

#End Region

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Gets the Purchase Summary Report object from which the user may specify parameters
        ''' </summary>
        ''' <param name="defaultTemplate">The name of the default template for this report type</param>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As PurchaseSummaryListReportPlatform
            ' Passes the fixed report name "Purchase Summary" together with the caller's template
            ' to the base GetObject, which creates the instance.
            Return ReportingBusinessBase(Of PurchaseSummaryListReportPlatform).GetObject("Purchase Summary", defaultTemplate)
        End Function

#End Region

#Region "Enumerations"
        ''' <summary>
        ''' Values start at 1, so 0 is not a member. The constructor loads Supplier, so GroupBy
        ''' never starts unset.
        ''' </summary>
        Public Enum PurchaseSummaryGroupBy As Integer
            Supplier = 1
            SupplierGroup = 2
            AnalysisCode = 3
            Project = 4
        End Enum
#End Region

        ''' <summary>
        ''' Uses LoadProperty for every default so that neither the write locks nor the rules run
        ''' while the object is half built. PeriodChoice must be loaded before the rules are
        ''' checked, because the date-range rules work from it.
        ''' </summary>
        Public Sub New()

            ' The same "-2" string is loaded into all four filter lists. It reaches
            ' AddTableParameter unchanged in GetReportData unless the user picks values.
            MyBase.LoadProperty(_SupplierProperty, "-2")
            MyBase.LoadProperty(_SupplierGroupProperty, "-2")
            MyBase.LoadProperty(_AnalysisCodeProperty, "-2")
            MyBase.LoadProperty(_SortCodeProperty, "-2")

            ' Starts grouped by Supplier.
            MyBase.LoadProperty(_GroupByProperty, PurchaseSummaryGroupBy.Supplier)

            ' CurrentPeriod leaves StartDate and EndDate read-only through CanWriteProperty until
            ' the user switches to Custom.
            MyBase.LoadProperty(Of FinancialPeriodAndDateChoice)(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)

            'do not include the subproject by default
            LoadProperty(_IncludeSubProjectProperty, False)

            'Once default dates are set, validate periodchoice rules
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ' A full pass after the PeriodChoice-specific check. It includes ValidProject, which
            ' keeps IncludeSubProject False because Project starts at 0.
            ValidationRules.CheckRules()

        End Sub

#Region "Overrides"

        ''' <summary>
        ''' Gets the data required for the reports
        ''' </summary>
        ''' <returns>A dataset containing the report data</returns>
        Public Overrides Function GetReportData() As System.Data.DataSet

            ' Both the company manager and the command are disposed by their Using blocks,
            ' including when LoadDataSet throws.
            Using cn = ConnectionManager.GetCompanyManager(Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = Platform.Core.Data.ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[PurchaseSummary]")
                    ' The four id-list strings are sent as table-valued parameters through the
                    ' AddTableParameter extension. The scalar values below are sent with
                    ' AddWithValue.
                    cmd.Parameters.AddTableParameter("@SupplierId", Me.Supplier)
                    cmd.Parameters.AddTableParameter("@GroupId", Me.SupplierGroup)
                    cmd.Parameters.AddTableParameter("@SortCodeId", Me.SortCode)
                    cmd.Parameters.AddTableParameter("@AnalysisCodeId", Me.AnalysisCode)

                    ' These are the dates as they stand after the date-range rules or the user's
                    ' edit under Custom.
                    cmd.Parameters.AddWithValue("@StartDate", StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", EndDate)
                    ' Project is sent even when it is 0. In that case the rules have already
                    ' forced IncludeSubProject to False.
                    cmd.Parameters.AddWithValue("@ProjectId", Project)
                    cmd.Parameters.AddWithValue("@IncludeSubProject", IncludeSubProject)

                    ' The names label the DataSet tables that LoadDataSet fills from the command,
                    ' in the order listed.
                    Return LoadDataSet(cmd, New String() {"Company", "PurchaseSummary"})
                End Using
            End Using

        End Function

#End Region

    End Class
End Namespace
