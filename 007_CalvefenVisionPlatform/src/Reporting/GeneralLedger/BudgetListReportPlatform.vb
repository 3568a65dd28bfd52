' Defines the filters and data loading for a general-ledger budget list report. Each filter is a
' CSLA managed property registered through RegisterProperty and tagged with ReportParameter
' metadata: an editor control type name, a parameter category and, for the list filters, a SQL
' template whose {0} placeholder takes the selected ids and returns their names or codes. The
' constructor loads a default for every filter and then runs validation, and the shared GetReport
' factory obtains an instance through the base class. GetReportData sends the current filter
' values to the [rpt].[BudgetList] stored procedure and returns the DataSet it loads.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Reporting.GeneralLedger

    ''' <summary>
    ''' Serializable so that the whole object, including every managed filter value, can be
    ''' serialized as a CSLA business object.
    ''' </summary>
    <Serializable()> _
    Public Class BudgetListReportPlatform
        Inherits ReportingBusinessBase(Of BudgetListReportPlatform)

#Region " Business Methods "

#Region " Properties "


        ''' <summary>
        ''' The explicit values fix the integer stored for each sort choice, so reordering the
        ''' members does not change what a saved value means.
        ''' </summary>
        Public Enum BudgetListReportSortOrder
            AccountCode = 0
            AccountDescription = 1
            AccountType = 2
        End Enum

#Region " Report Filters "

        ''' <summary>
        ''' The lambda lets RegisterProperty take the property name from the expression rather than
        ''' from a string, so renaming SortOrder keeps the registration in step.
        ''' </summary>
        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of BudgetListReportSortOrder) = RegisterProperty(Of BudgetListReportSortOrder)(Function(c) c.SortOrder)
        ''' <summary>
        ''' Placed in the Sorting category, unlike the other filters, and has an empty SQL template,
        ''' so no lookup query goes with it.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(BudgetListReportSortOrder), 0, "")> _
        Public Property SortOrder() As BudgetListReportSortOrder
            Get
                ' GetProperty and SetProperty are the CSLA managed accessors: reads and writes go
                ' through the framework's authorization checks, and a write also raises change
                ' notification and reruns the rules for that property.
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(ByVal value As BudgetListReportSortOrder)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Offered through the same enumeration editor as SortOrder, but in the Filtering category.
        ''' </summary>
        Private Shared ReadOnly _BudgetTypeProperty As PropertyInfo(Of BudgetType) = RegisterProperty(Of BudgetType)(Function(c) c.BudgetType)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Filtering, GetType(BudgetType), 0, "")> _
        Public Property BudgetType() As BudgetType
            Get
                Return GetProperty(_BudgetTypeProperty)
            End Get
            Set(ByVal Value As BudgetType)
                SetProperty(_BudgetTypeProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _FinancialYearProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.FinancialYear)
        ''' <summary>
        ''' Required, so validation flags the object as invalid if no year is set; the template
        ''' looks up the year's Description for the single id placed in {0}.
        ''' </summary>
        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Controls.FinancialYearLookUpEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Description] FROM [gl].[Year] WHERE [YearId] = {0}; SELECT @Output")> _
        Public Property FinancialYear() As Integer
            Get
                Return GetProperty(_FinancialYearProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_FinancialYearProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AccountTypesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountTypes)
        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Name] FROM [gl].[AccountType] WHERE [AccountTypeId] IN ({0}); SELECT @Output")> _
        Public Property AccountTypes() As String
            Get
                Return GetProperty(_AccountTypesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountTypesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        ''' <summary>
        ''' Works like AccountTypes, but returns comma-joined Code values from [cm].[SortCode] for
        ''' the ids placed in {0}.
        ''' </summary>
        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Has neither a ReportParameter nor a Required attribute, so it is set through SourceList
        ''' or directly by code rather than by a filter control.
        ''' </summary>
        Private Shared ReadOnly _AccountIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountId)
        Public Property AccountId() As String
            Get
                Return GetProperty(_AccountIdProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AccountIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment1Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment1)
        ''' <summary>
        ''' ReportRequiredSegment and the extra SegmentPriorityLevel argument tie this filter to
        ''' segment level 1; Segment2 to Segment5 repeat this pattern, each with its own level and
        ''' template order, and all return comma-joined SegmentCode values.
        ''' </summary>
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level1)> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level1, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")> _
        Public Property Segment1() As String
            Get
                Return GetProperty(_Segment1Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment1Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment2Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment2)
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level2)> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level2, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")> _
        Public Property Segment2() As String
            Get
                Return GetProperty(_Segment2Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment2Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment3Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment3)
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level3)> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level3, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")> _
        Public Property Segment3() As String
            Get
                Return GetProperty(_Segment3Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment3Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment4Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment4)
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level4)> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level4, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")> _
        Public Property Segment4() As String
            Get
                Return GetProperty(_Segment4Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment4Property, value)
            End Set
        End Property

        Private Shared ReadOnly _Segment5Property As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Segment5)
        <ReportRequiredSegment(Segment.SegmentPriorityLevel.Level5)> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AccountSegmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, Segment.SegmentPriorityLevel.Level5, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [SegmentCode] FROM [gl].[Segment] WHERE [SegmentId] IN ({0});SELECT @Output")> _
        Public Property Segment5() As String
            Get
                Return GetProperty(_Segment5Property)
            End Get
            Set(ByVal value As String)
                SetProperty(_Segment5Property, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 9, "")> _
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

#End Region

#Region "Mapped Report Properties"

        Public Overrides WriteOnly Property SourceList As String
            Set(ByVal Value As String)
                AccountId = Value
            End Set
        End Property

#End Region

#End Region

#Region " Constructor "

        ''' <summary>
        ''' LoadProperty sets values without the authorization checks, notifications and rule runs
        ''' that SetProperty triggers, so defaults can be loaded during construction.
        ''' </summary>
        Public Sub New()
            ' Each list filter starts as the string "-2", the same value for account types, sort
            ' codes and all five segments.
            LoadProperty(_AccountTypesProperty, "-2")
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_Segment1Property, "-2")
            LoadProperty(_Segment2Property, "-2")
            LoadProperty(_Segment3Property, "-2")
            LoadProperty(_Segment4Property, "-2")
            LoadProperty(_Segment5Property, "-2")
            LoadProperty(_IncludeInactiveProperty, False)
            ' The default year comes from the current user's defaults through UserDefaultManager
            ' rather than from a fixed value.
            LoadProperty(_FinancialYearProperty, UserDefaultManager.GetManager().CM.FinancialYear)
            LoadProperty(_SortOrderProperty, BudgetListReportSortOrder.AccountCode)
            LoadProperty(_BudgetTypeProperty, BudgetType.FinancialBudget)
            ' Needed because LoadProperty does not run rules; without this call the Required
            ' checks would not yet reflect the loaded defaults.
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Factory Methods "

        Public Shared Function GetReport(ByVal defaultTemplate As String) As BudgetListReportPlatform
            ' "Budgets" and the caller's template name are passed to the base GetObject, which
            ' returns the instance.
            Return ReportingBusinessBase(Of BudgetListReportPlatform).GetObject("Budgets", defaultTemplate)
        End Function

#End Region

#Region " Data Methods "

        ''' <summary>
        ''' The Overriden Data Loading Function
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            ' Both Using blocks dispose the command and the connection manager even if building
            ' parameters or loading the data throws.
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[BudgetList]")
                    ' The string filters go through the AddTableParameter extension, which
                    ' receives the string as held, whether it is "-2" or a list of selected ids.
                    cmd.Parameters.AddTableParameter("@AccountId", AccountId)
                    cmd.Parameters.AddTableParameter("@AccountType", AccountTypes)
                    cmd.Parameters.AddTableParameter("@SortCode", SortCodes)
                    cmd.Parameters.AddTableParameter("@Segment1", Segment1)
                    cmd.Parameters.AddTableParameter("@Segment2", Segment2)
                    cmd.Parameters.AddTableParameter("@Segment3", Segment3)
                    cmd.Parameters.AddTableParameter("@Segment4", Segment4)
                    cmd.Parameters.AddTableParameter("@Segment5", Segment5)
                    ' Scalar values go through AddWithValue, so their SQL types are inferred from
                    ' the .NET values: Integer for the year, Boolean for the inactive flag.
                    cmd.Parameters.AddWithValue("@YearId", FinancialYear)
                    ' Convert.ToInt32 sends the enum's underlying integer rather than the enum
                    ' itself.
                    cmd.Parameters.AddWithValue("@BudgetType", Convert.ToInt32(BudgetType))
                    ' @ProjectId is always sent as 0 and is not tied to any property of this
                    ' report.
                    cmd.Parameters.AddWithValue("@ProjectId", 0)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    ' LoadDataSet receives the command with the names "Company" and "BudgetList",
                    ' in that order, and its DataSet is returned as the report data.
                    Return LoadDataSet(cmd, {"Company", "BudgetList"})
                End Using
            End Using
        End Function

#End Region

#End Region

    End Class
End Namespace
