' Holds the filters, sort, grouping and date range for the Transaction History report and turns
' them into one stored procedure call. Seven string ID filters, two Boolean options and a start
' and end date are bound to [rpt].[ServiceRequestTransactionHistory]. The three date properties
' implement IDateRange. The rules added in AddBusinessRules tie StartDate and EndDate to
' PeriodChoice, and CanWriteProperty blocks direct edits to the dates unless the period choice is
' Custom. The constructor loads every default without firing rules, then runs all the rules once;
' GetReport creates the object under the name "Transaction History".
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Service
<Serializable()>
Public Class TransactionHistoryReportPlatform
    Inherits ReportingBusinessBase(Of TransactionHistoryReportPlatform)
    Implements IDateRange

#Region "Business Methods"
    ' Filtering properties
#Region "Service Requests"

    ''' <summary>
    ''' Registered with the display name "Service Requests"; SourceList also writes into this
    ''' property.
    ''' </summary>
    Private Shared ReadOnly _ServiceRequestIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequestId, "Service Requests")
    ''' <summary>
    ''' Marked as required, and edited with a checked combo box under Filtering with the number 3.
    ''' The SQL template joins the ServiceRequestNumber values of the IDs put into {0} into one
    ''' comma-separated string.
    ''' </summary>
    <ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceRequestCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3,
        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [ServiceRequestNumber] FROM [sv].[ServiceRequest] WHERE [ServiceRequestId] IN ({0});SELECT @Output")>
    Public Property ServiceRequestId As String
        Get
            Return GetProperty(_ServiceRequestIdProperty)
        End Get
        Set(value As String)
            SetProperty(_ServiceRequestIdProperty, value)
        End Set
    End Property

#End Region


#Region "Sort&Group"
    ''' <summary>
    ''' Values start at 1, so the default value 0 of the enum is not a member; the constructor sets
    ''' SortBy to Code for that reason.
    ''' </summary>
    Public Enum TransactionHistoryReportSortBy As Integer
        Code = 1
        Name = 2
    End Enum
    ''' <summary>
    ''' GroupBy also starts at 1, and the constructor loads None so a new report never holds 0.
    ''' </summary>
    Public Enum TransactionHistoryReportGroupBy As Integer
        None = 1
        Customer = 2
    End Enum

    Private Shared ReadOnly _SortByProperty As PropertyInfo(Of TransactionHistoryReportSortBy) = RegisterProperty(Of TransactionHistoryReportSortBy)(Function(c) c.SortBy)
    ''' <summary>
    ''' The attribute passes the enum type to the EnumerationLookUpEdit under the Sorting category,
    ''' with 0 as its last argument; GroupBy below uses 1.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TransactionHistoryReportSortBy), 0)>
    Public Property SortBy As TransactionHistoryReportSortBy
        Get
            Return GetProperty(_SortByProperty)
        End Get
        Set(value As TransactionHistoryReportSortBy)
            SetProperty(_SortByProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of TransactionHistoryReportGroupBy) = RegisterProperty(Of TransactionHistoryReportGroupBy)(Function(c) c.GroupBy)
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TransactionHistoryReportGroupBy), 1)>
    Public Property GroupBy As TransactionHistoryReportGroupBy
        Get
            Return GetProperty(_GroupByProperty)
        End Get
        Set(value As TransactionHistoryReportGroupBy)
            SetProperty(_GroupByProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' StartDate and EndDate follow this choice; they can be edited directly only when it is
    ''' Custom, as enforced in CanWriteProperty.
    ''' </summary>
    Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
    Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
        Get
            Return GetProperty(_PeriodChoiceProperty)
        End Get
        Set(value As FinancialPeriodAndDateChoice)
            SetProperty(_PeriodChoiceProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
    Public Property StartDate As DateTime Implements IDateRange.StartDate
        Get
            Return GetProperty(_StartDateProperty)
        End Get
        Set(value As DateTime)
            SetProperty(_StartDateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
    Public Property EndDate As DateTime Implements IDateRange.EndDate
        Get
            Return GetProperty(_EndDateProperty)
        End Get
        Set(value As DateTime)
            SetProperty(_EndDateProperty, value)
        End Set
    End Property

#Region "Groups"

    ' Filtering properties
    Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
    ''' <summary>
    ''' Like the other checked-list filters, the template turns the IDs put into {0} into a
    ''' comma-separated list of their Code values from [sv].[ServiceGroup].
    ''' </summary>
    <ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4,
    "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[ServiceGroup] WHERE [ServiceGroupId] IN ({0});SELECT @Output")>
    Public Property Groups As String
        Get
            Return GetProperty(_GroupsProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_GroupsProperty, Value)
        End Set
    End Property

#End Region

#Region "ServiceItems"

    Private Shared ReadOnly _ServiceItemsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItems)
    <ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceItemCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5,
        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[ServiceItem] WHERE [ServiceItemId] IN ({0});SELECT @Output")>
    Public Property ServiceItems As String
        Get
            Return GetProperty(_ServiceItemsProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_ServiceItemsProperty, Value)
        End Set
    End Property

#End Region


#Region "Departments"

    Private Shared ReadOnly _DepartmentsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Departments)
    <ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.DepartmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6,
        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[Department] WHERE [DepartmentId] IN ({0});SELECT @Output")>
    Public Property Departments As String
        Get
            Return GetProperty(_DepartmentsProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_DepartmentsProperty, Value)
        End Set
    End Property

#End Region

#Region "Areas"

    ''' <summary>
    ''' Areas is the only ID filter here without ReportRequired.
    ''' </summary>
    Private Shared ReadOnly _AreasProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Areas)
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AreaCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7,
        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[Area] WHERE [AreaId] IN ({0});SELECT @Output")>
    Public Property Areas As String
        Get
            Return GetProperty(_AreasProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_AreasProperty, Value)
        End Set
    End Property

#End Region


#Region "CostCategories"

    Private Shared ReadOnly _RequestTypesProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.RequestTypes)
    <ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.RequestTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8,
        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[RequestType] WHERE [RequestTypeId] IN ({0});SELECT @Output")>
    Public Property RequestTypes As String
        Get
            Return GetProperty(_RequestTypesProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_RequestTypesProperty, Value)
        End Set
    End Property

#End Region


#Region "Customers"

    Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
    <ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 9,
        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
    Public Property Customers As String
        Get
            Return GetProperty(_CustomersProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_CustomersProperty, Value)
        End Set
    End Property

#End Region

#Region "Additionally setup display options"

    Private Shared ReadOnly _IncludeCompleteServiceRequestsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeCompleteServiceRequests)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 10)>
    Public Property IncludeCompleteServiceRequests As Boolean
        Get
            Return GetProperty(_IncludeCompleteServiceRequestsProperty)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(_IncludeCompleteServiceRequestsProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Starts as True in the constructor, unlike IncludeCompleteServiceRequests, which starts as
    ''' False.
    ''' </summary>
    Private Shared ReadOnly _IncludeOnlyWithTransactionsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeOnlyWithTransactions)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 11)>
    Public Property IncludeOnlyWithTransactions As Boolean
        Get
            Return GetProperty(_IncludeOnlyWithTransactionsProperty)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(_IncludeOnlyWithTransactionsProperty, Value)
        End Set
    End Property

#End Region

#End Region


#Region "Source List"

    ''' <summary>
    ''' Setting a source list fills ServiceRequestId and leaves every other filter as it was.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList As String
        Set(ByVal value As String)
            ServiceRequestId = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Decides whether a property can be written; SetProperty calls this, so returning False denies
    ''' the write.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        ' Whenever IsSerialized is true, every property is allowed, skipping both the date check
        ' and the base check below.
        If IsSerialized() Then Return True

        ' Example: with PeriodChoice set to CurrentPeriod, a write to StartDate or EndDate returns
        ' False here. Once PeriodChoice is Custom, the base class makes the decision.
        If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
            If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                Return False
            End If
        End If

        Return MyBase.CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' The base rules are added first, then the shared financial date range rules over StartDate,
    ''' EndDate and PeriodChoice, with UpdatePeriodChoice passed in as the callback.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        CommonRules.AddFinancialDateRangeRules(Of TransactionHistoryReportPlatform)(ValidationRules,
                                  _StartDateProperty,
                                  _EndDateProperty,
                                  _PeriodChoiceProperty,
                                  AddressOf UpdatePeriodChoice)
    End Sub

    ''' <summary>
    ''' The rule callback; it runs FinancialPeriodAndDateChoiceChange for this target and returns
    ''' that result as the rule's outcome.
    ''' </summary>
    Private Shared Function UpdatePeriodChoice(ByVal target As TransactionHistoryReportPlatform, _
                                               ByVal e As Csla.Validation.RuleArgs) As Boolean

        ' BypassPropertyChecks lets the shared routine set StartDate and EndDate even when
        ' PeriodChoice is not Custom. Without it, CanWriteProperty above would deny those writes.
        Using target.BypassPropertyChecks
            Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
        End Using
    End Function

#Region "Factory Methods"

    Sub New()
        ' LoadProperty sets values without running rules, so each ID filter starts as "-2" with no
        ' validation per property.
        Me.LoadProperty(_GroupsProperty, "-2")
        Me.LoadProperty(_ServiceRequestIdProperty, "-2")
        Me.LoadProperty(_DepartmentsProperty, "-2")
        Me.LoadProperty(_AreasProperty, "-2")
        Me.LoadProperty(_RequestTypesProperty, "-2")
        Me.LoadProperty(_ServiceItemsProperty, "-2")
        Me.LoadProperty(_CustomersProperty, "-2")

        Me.LoadProperty(_SortByProperty, TransactionHistoryReportSortBy.Code)
        Me.LoadProperty(_GroupByProperty, TransactionHistoryReportGroupBy.None)
        ' The period choice starts as CurrentPeriod, so until it is switched to Custom,
        ' CanWriteProperty keeps StartDate and EndDate from being edited directly.
        Me.LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)

        Me.LoadProperty(_IncludeCompleteServiceRequestsProperty, False)
        Me.LoadProperty(_IncludeOnlyWithTransactionsProperty, True)

        ' All the rules run once, after every default is in place, so rules that compare several
        ' properties see the full starting state.
        ValidationRules.CheckRules()
    End Sub

    Public Shared Function GetReport(ByVal defaultTemplate As String) As TransactionHistoryReportPlatform
        Return GetObject("Transaction History", defaultTemplate)
    End Function

#End Region

#Region "Report Data Access"

    Public Overrides Function GetReportData() As DataSet
        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[ServiceRequestTransactionHistory]")
                ' The seven ID filter strings go to AddTableParameter under parameter names that
                ' differ from the property names, for example Groups to @GroupId and Customers to
                ' @CustomerId.
                cmd.Parameters.AddTableParameter("@ServiceRequestId", ServiceRequestId)
                cmd.Parameters.AddTableParameter("@GroupId", Groups)
                cmd.Parameters.AddTableParameter("@DepartmentId", Departments)
                cmd.Parameters.AddTableParameter("@AreaId", Areas)
                cmd.Parameters.AddTableParameter("@RequestTypeId", RequestTypes)
                cmd.Parameters.AddTableParameter("@ServiceItemId", ServiceItems)
                cmd.Parameters.AddTableParameter("@CustomerId", Customers)
                ' IncludeCompleteServiceRequests is bound to @IncludeInactive.
                cmd.Parameters.AddWithValue("@IncludeInactive", IncludeCompleteServiceRequests)
                cmd.Parameters.AddWithValue("@IncludeOnlyWithTransactions", IncludeOnlyWithTransactions)
                ' The dates are sent as they are, whether the user typed them under Custom or the
                ' period rule set them.
                cmd.Parameters.AddWithValue("@StartDate", StartDate)
                cmd.Parameters.AddWithValue("@EndDate", EndDate)

                ' The result is loaded into four named tables: Company, ServiceRequestExpanded,
                ' CustomerExpanded and TransactionHistory. Both Using blocks dispose after the
                ' return.
                Return LoadDataSet(cmd, "Company", "ServiceRequestExpanded", "CustomerExpanded", "TransactionHistory")
            End Using
        End Using
    End Function

#End Region

End Class
End Namespace
