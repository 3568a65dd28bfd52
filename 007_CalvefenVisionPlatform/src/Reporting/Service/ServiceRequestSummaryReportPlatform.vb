' Holds the filter and option values for the service request summary report and turns them into
' one stored procedure call. Each list filter is a string of selected ids. Its ReportParameter
' attribute names the editor control, the category, the position on the parameter form and, for
' lists, a SQL template whose {0} takes the ids and returns their codes joined by commas for
' display. The constructor loads defaults and then runs the validation rules. GetReportData sends
' each id list as a table parameter, and the flags and date as plain values, to
' [rpt].[ServiceRequestSummary].
Option Strict On
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Namespace Reporting.Service
<System.Serializable()> _
Public Class ServiceRequestSummaryReportPlatform
    Inherits ReportingBusinessBase(Of ServiceRequestSummaryReportPlatform)

#Region " Enumerations "
    ''' <summary>
    ''' The values start at 1 and are explicit, so a stored or saved choice keeps its meaning if
    ''' members are reordered.
    ''' </summary>
    Public Enum RequestSummaryReportGroupBy
        None = 1
        ServiceItem = 2
        Customer = 3
        InvoiceCustomer = 4
    End Enum
#End Region

#Region " Business Methods "

#Region " Properties "
    ''' <summary>
    ''' Placed in the Sorting category and given the enum type so the lookup editor can list the
    ''' members. GetReportData does not send it to the procedure.
    ''' </summary>
    Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of RequestSummaryReportGroupBy) = RegisterProperty(Of RequestSummaryReportGroupBy)(Function(c) c.GroupBy)
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(RequestSummaryReportGroupBy))> _
    Public Property GroupBy() As RequestSummaryReportGroupBy
        Get
            Return GetProperty(_GroupByProperty)
        End Get
        Set(ByVal value As RequestSummaryReportGroupBy)
            SetProperty(_GroupByProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Position 1 on the form. In the template, ids 4,7 whose numbers are A1 and A2 give "A1,A2".
    ''' The NVARCHAR(255) variable cuts a longer joined text to 255 characters.
    ''' </summary>
    Private Shared ReadOnly _ServiceRequestsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequests)
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceRequestCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1,
                     "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [ServiceRequestNumber] FROM [sv].[ServiceRequest] WHERE [ServiceRequestId] IN ({0});SELECT @Output")> _
    Public Property ServiceRequests() As String
        Get
            Return GetProperty(_ServiceRequestsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_ServiceRequestsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Position 2. Shows the customer Code column rather than the id.
    ''' </summary>
    Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2,
                     "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")> _
    Public Property Customers() As String
        Get
            Return GetProperty(_CustomersProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CustomersProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _InvoiceCustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.InvoiceCustomers)
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3,
                     "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")> _
    Public Property InvoiceCustomers() As String
        Get
            Return GetProperty(_InvoiceCustomersProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_InvoiceCustomersProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Position 9, although it is declared fifth. The form order comes from this number, not from
    ''' the order of declaration.
    ''' </summary>
    Private Shared ReadOnly _RequestTypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.RequestType)
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.RequestTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 9,
                     "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[RequestType] WHERE [RequestTypeId] IN ({0});SELECT @Output")> _
    Public Property RequestType() As String
        Get
            Return GetProperty(_RequestTypeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_RequestTypeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Position 4. The template reads codes from [sv].[ServiceItem].
    ''' </summary>
    Private Shared ReadOnly _ServiceItemProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItem)
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceItemCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4,
                     "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[ServiceItem] WHERE [ServiceItemId] IN ({0});SELECT @Output")> _
    Public Property ServiceItem() As String
        Get
            Return GetProperty(_ServiceItemProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_ServiceItemProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' This list filter has no ReportRequired attribute. Position 7.
    ''' </summary>
    Private Shared ReadOnly _AreaProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Area)
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AreaCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7,
                     "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[Area] WHERE [AreaId] IN ({0});SELECT @Output")> _
    Public Property Area() As String
        Get
            Return GetProperty(_AreaProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_AreaProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Position 5. Status codes come from the shared [cm] schema rather than [sv].
    ''' </summary>
    Private Shared ReadOnly _StatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Status)
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceStatusCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5,
                     "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Status] WHERE [StatusId] IN ({0});SELECT @Output")> _
    Public Property Status() As String
        Get
            Return GetProperty(_StatusProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_StatusProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Position 6. The template reads codes from [cm].[Priority].
    ''' </summary>
    Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Priority)
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServicePriorityCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6,
                     "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Priority] WHERE [PriorityId] IN ({0});SELECT @Output")> _
    Public Property Priority() As String
        Get
            Return GetProperty(_PriorityProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_PriorityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Position 8. The template reads codes from [sv].[Department].
    ''' </summary>
    Private Shared ReadOnly _DepartmentsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Departments)
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.DepartmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8,
                     "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[Department] WHERE [DepartmentId] IN ({0});SELECT @Output")> _
    Public Property Departments() As String
        Get
            Return GetProperty(_DepartmentsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DepartmentsProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _IncludeCompleteServiceRequestsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeCompleteServiceRequests)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 10)> _
    Public Property IncludeCompleteServiceRequests() As Boolean
        Get
            Return GetProperty(_IncludeCompleteServiceRequestsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_IncludeCompleteServiceRequestsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Position 11. It starts as True in the constructor, unlike the other flag.
    ''' </summary>
    Private Shared ReadOnly _IncludeOnlyWithTransactionsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeOnlyWithTransactions)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 11)> _
    Public Property IncludeOnlyWithTransactions() As Boolean
        Get
            Return GetProperty(_IncludeOnlyWithTransactionsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_IncludeOnlyWithTransactionsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Position 12. Starts at the system date of the current user's company manager.
    ''' </summary>
    Private Shared ReadOnly _ProcessingDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.ProcessingDate)
    <ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 12)> _
    Public Property ProcessingDate() As DateTime
        Get
            Return GetProperty(_ProcessingDateProperty)
        End Get
        Set(ByVal value As DateTime)
            SetProperty(_ProcessingDateProperty, value)
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Lets the base hand over a source list. It goes through the ServiceRequests setter, so
    ''' SetProperty runs its usual change handling, unlike the LoadProperty calls in the
    ''' constructor.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList As String
        Set(value As String)
            ServiceRequests = value
        End Set
    End Property

#End Region

#Region " Constructors "
    ''' <summary>
    ''' Public here, unlike the depreciation report, so the object can be created directly as well
    ''' as through GetReport. LoadProperty sets the starting values without running the rules for
    ''' each property.
    ''' </summary>
    Sub New()
        ' Every list filter starts as the same "-2" string, and the procedure receives exactly
        ' that if the user changes nothing.
        LoadProperty(_ServiceItemProperty, "-2")
        LoadProperty(_ServiceRequestsProperty, "-2")
        LoadProperty(_CustomersProperty, "-2")
        LoadProperty(_InvoiceCustomersProperty, "-2")
        LoadProperty(_RequestTypeProperty, "-2")
        LoadProperty(_AreaProperty, "-2")
        LoadProperty(_StatusProperty, "-2")
        LoadProperty(_PriorityProperty, "-2")
        LoadProperty(_DepartmentsProperty, "-2")
        LoadProperty(_IncludeCompleteServiceRequestsProperty, False)
        LoadProperty(_IncludeOnlyWithTransactionsProperty, True)
        LoadProperty(_GroupByProperty, RequestSummaryReportGroupBy.None)
        LoadProperty(_ProcessingDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
        ' Needed because LoadProperty does not run the rules, so the required-field rules are
        ' checked here against the defaults before the form shows them.
        ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' The report name is the key GetObject uses to build the object with the given template.
    ''' </summary>
    Shared Function GetReport(ByVal defaultTemplate As String) As ServiceRequestSummaryReportPlatform
        Return GetObject("Service Request Summary", defaultTemplate)
    End Function
#End Region

#Region " Override Methods "
    ''' <summary>
    ''' Opens a Platform company connection, and the Using blocks close the command and connection
    ''' even when loading throws.
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet
        Using cm = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = Calvefen.Vision.Platform.Core.Data.ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[ServiceRequestSummary]")
                ' Each id-list string goes through the AddTableParameter extension rather than as
                ' plain text. Parameters are matched by name, so their order here need not follow
                ' the form order.
                cmd.Parameters.AddTableParameter("@ServiceRequestId", Me.ServiceRequests)
                cmd.Parameters.AddTableParameter("@CustomerId", Me.Customers)
                cmd.Parameters.AddTableParameter("@InvoiceCustomerId", Me.InvoiceCustomers)
                cmd.Parameters.AddTableParameter("@ServiceItemId", Me.ServiceItem)
                cmd.Parameters.AddTableParameter("@StatusId", Me.Status)
                cmd.Parameters.AddTableParameter("@PriorityId", Me.Priority)
                cmd.Parameters.AddTableParameter("@AreaId", Me.Area)
                cmd.Parameters.AddTableParameter("@DepartmentId", Me.Departments)
                cmd.Parameters.AddTableParameter("@RequestTypeId", Me.RequestType)
                ' The property and parameter names differ, so a rename on either side must keep
                ' this mapping.
                cmd.Parameters.AddWithValue("@IncludeInactive", Me.IncludeCompleteServiceRequests)
                cmd.Parameters.AddWithValue("@IncludeOnlyWithTransactions", Me.IncludeOnlyWithTransactions)
                cmd.Parameters.AddWithValue("@ProcessingDate", Me.ProcessingDate)

                ' Only the Company and ServiceRequests tables are named, so the report layout can
                ' bind to just these two.
                Return LoadDataSet(cmd, "Company", "ServiceRequests")
            End Using
        End Using
    End Function

#End Region

End Class
End Namespace
