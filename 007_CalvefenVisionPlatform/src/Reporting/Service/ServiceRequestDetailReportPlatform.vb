' Holds the filter settings for the service request detail report and loads the report's data from
' them. Each setting is a CSLA managed property, registered once as a shared PropertyInfo and read
' or written through GetProperty and SetProperty. The ReportParameter attribute on each setting
' names an editor control, a category and a position, and usually a query; ReportRequired marks
' most of the list filters. The constructor fills in defaults and then runs the validation rules.
' GetReportData passes the current values to the [rpt].[ServiceRequestDetail] stored procedure and
' returns the DataSet built from its results.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Collections
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Data
Imports Calvefen.Vision.Platform.Mapping.Attributes
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Service
''' <summary>
''' Marked Serializable so instances can be copied by value, as CSLA does when it moves business
''' objects between processes or stores them.
''' </summary>
<Serializable()> _
Public Class ServiceRequestDetailReportPlatform
    Inherits ReportingBusinessBase(Of ServiceRequestDetailReportPlatform)

#Region " Business Methods "

#Region "Properties"
    ''' <summary>
    ''' The explicit values 0 to 3 fix the integer each grouping choice stores as, so reordering the
    ''' members does not change saved values.
    ''' </summary>
    Public Enum RequestDetailReportGroupBy
        None = 0
        ServiceItem = 1
        Customer = 2
        InvoiceCustomer = 3
    End Enum
    Private Shared _GroupByProperty As PropertyInfo(Of RequestDetailReportGroupBy) = _
        RegisterProperty(Of RequestDetailReportGroupBy)(Function(c) c.GroupBy)
    ''' <summary>
    ''' The enum type is passed to the attribute along with the editor name, and the category is
    ''' Sorting, not Filtering as on the other parameters.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(RequestDetailReportGroupBy))> _
    Public Property GroupBy() As RequestDetailReportGroupBy
        Get
            Return GetProperty(_GroupByProperty)
        End Get
        Set(ByVal value As RequestDetailReportGroupBy)
            SetProperty(_GroupByProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Service Request.
    ''' </summary>
    Private Shared _ServiceRequestProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.ServiceRequest)
    ''' <summary>
    ''' The query in this attribute has a {0} slot for a list of ServiceRequestId values. COALESCE
    ''' leaves the first number unprefixed and adds a comma before each later one, so ids 5 and 9
    ''' would give something like "SR1,SR2". The result is held in an NVARCHAR(255).
    ''' </summary>
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceRequestCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [ServiceRequestNumber] FROM [sv].[ServiceRequest] WHERE [ServiceRequestId] IN ({0});SELECT @Output")> _
    Public Property ServiceRequest() As String
        Get
            Return GetProperty(_ServiceRequestProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_ServiceRequestProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Customer Code.
    ''' </summary>
    Private Shared _CustomersProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Customers)
    ''' <summary>
    ''' This filter is stored as a string of customer ids, not as a single code, and the query maps
    ''' those ids to customer Code values.
    ''' </summary>
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")> _
    Public Property Customers() As String
        Get
            Return GetProperty(_CustomersProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CustomersProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Invoice Customers.
    ''' </summary>
    Private Shared _InvoiceCustomersProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.InvoiceCustomers)
    ''' <summary>
    ''' This uses the same customer editor and the same lookup query as Customers. Only the
    ''' position, 3 instead of 2, and the stored-procedure parameter it feeds differ.
    ''' </summary>
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")> _
    Public Property InvoiceCustomers() As String
        Get
            Return GetProperty(_InvoiceCustomersProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_InvoiceCustomersProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Request Type.
    ''' </summary>
    Private Shared _RequestTypeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.RequestType)
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.RequestTypeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[RequestType] WHERE [RequestTypeId] IN ({0});SELECT @Output")> _
    Public Property RequestType() As String
        Get
            Return GetProperty(_RequestTypeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_RequestTypeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Area.
    ''' </summary>
    Private Shared _AreaProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Area)
    ''' <summary>
    ''' Area is the only list filter here without ReportRequired, so it is the one list filter that
    ''' can be left out of a required-value check.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.AreaCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[Area] WHERE [AreaId] IN ({0});SELECT @Output")> _
    Public Property Area() As String
        Get
            Return GetProperty(_AreaProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_AreaProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Status.
    ''' </summary>
    Private Shared _StatusProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Status)
    ''' <summary>
    ''' Status codes are looked up in the [cm] schema, and Priority below does the same. The other
    ''' lookups use [sv] or [dr].
    ''' </summary>
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceStatusCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Status] WHERE [StatusId] IN ({0});SELECT @Output")> _
    Public Property Status() As String
        Get
            Return GetProperty(_StatusProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_StatusProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Priority.
    ''' </summary>
    Private Shared _PriorityProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Priority)
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServicePriorityCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Priority] WHERE [PriorityId] IN ({0});SELECT @Output")> _
    Public Property Priority() As String
        Get
            Return GetProperty(_PriorityProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_PriorityProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Departments.
    ''' </summary>
    Private Shared _DepartmentsProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Departments)
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.DepartmentCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[Department] WHERE [DepartmentId] IN ({0});SELECT @Output")> _
    Public Property Departments() As String
        Get
            Return GetProperty(_DepartmentsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_DepartmentsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Groups.
    ''' </summary>
    Private Shared _GroupsProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Groups)
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 9, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[ServiceGroup] WHERE [ServiceGroupId] IN ({0});SELECT @Output")> _
    Public Property Groups() As String
        Get
            Return GetProperty(_GroupsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_GroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Include Complete Service Requests.
    ''' </summary>
    Private Shared _IncludeCompleteServiceRequestsProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IncludeCompleteServiceRequests)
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
    ''' Gets or sets the Include Only With Transactions.
    ''' </summary>
    Private Shared _IncludeOnlyWithTransactionsProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IncludeOnlyWithTransactions)
    ''' <summary>
    ''' This defaults to True in the constructor, unlike the other flag, so the report is narrowed
    ''' by it unless a user clears it.
    ''' </summary>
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
    ''' Gets or sets which pictures will be included.
    ''' </summary>
    Private Shared _IncludedPictures As PropertyInfo(Of IncludedPictureType) = RegisterProperty(Of IncludedPictureType)(Function(c) c.IncludedPictures)
    Public Property IncludedPictures As IncludedPictureType
        Get
            Return GetProperty(_IncludedPictures)
        End Get
        Set(ByVal value As IncludedPictureType)
            SetProperty(_IncludedPictures, value)
        End Set
    End Property

    ''' <summary>
    ''' Writing a source list goes straight into the ServiceRequest filter, so a caller that
    ''' supplies one replaces whatever service requests were selected before.
    ''' </summary>
    Public Overrides WriteOnly Property SourceList As String
        Set(value As String)
            ServiceRequest = value
        End Set
    End Property


#End Region

#Region "Validation Rules"
    ''' <summary>
    ''' Once the report is serialized, every property can be written, without the base class's
    ''' per-property check. Otherwise the base decides.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        'Serialized report can be changed
        If IsSerialized Then
            Return True
        End If
        Return MyBase.CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' No report-specific rules are added; only the rules set up by the base class apply.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        '
        ' Add this call to activate common validation rules
        '
        MyBase.AddBusinessRules()

    End Sub

#End Region

#Region "Constructor/Init"
    ''' <summary>
    ''' The defaults are set with LoadProperty, not with the property setters. In CSLA, LoadProperty
    ''' skips authorization checks and rule runs for each value, so this setup does not fire a
    ''' validation for each property.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Each string filter from ServiceRequest through Groups starts as "-2", and that value is
        ' what reaches the stored procedure if the user never changes the filter.
        LoadProperty(_ServiceRequestProperty, "-2")
        LoadProperty(_CustomersProperty, "-2")
        LoadProperty(_InvoiceCustomersProperty, "-2")
        LoadProperty(_RequestTypeProperty, "-2")
        LoadProperty(_AreaProperty, "-2")
        LoadProperty(_StatusProperty, "-2")
        LoadProperty(_PriorityProperty, "-2")
        LoadProperty(_DepartmentsProperty, "-2")
        LoadProperty(_GroupsProperty, "-2")
        ' This flag is sent as @IncludeInactive, so with the default of False that parameter is
        ' False.
        LoadProperty(_IncludeCompleteServiceRequestsProperty, False)
        LoadProperty(_IncludeOnlyWithTransactionsProperty, True)
        LoadProperty(_IncludedPictures, IncludedPictureType.None)
        LoadProperty(_GroupByProperty, RequestDetailReportGroupBy.None)
        ' The rules are run once, after all the defaults are in place, so the broken-rules state
        ' matches the starting values and not a partly set object.
        ValidationRules.CheckRules()
    End Sub


    ''' <summary>
    ''' This passes the fixed report title and the caller's template name to the base GetObject,
    ''' which builds the instance.
    ''' </summary>
    Public Shared Function GetReport(defaultTemplate As String) As ServiceRequestDetailReportPlatform
        Return GetObject("Service Request Details", defaultTemplate)
    End Function

#End Region

    ''' <summary>
    ''' Called by the Report Render service to retrieve the report data
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet

        ' The platform connection manager is disposed when the method returns, after LoadDataSet
        ' has run, so the connection lasts only for this one fetch.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            ' The command is named after the stored procedure. It is disposed inside the
            ' connection manager's Using block, before the manager itself.
            Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[ServiceRequestDetail]")

                ' Each multi-value filter string is passed as a table parameter through the
                ' AddTableParameter extension, so the procedure receives the stored id text.
                cmd.Parameters.AddTableParameter("@ServiceRequestId", ServiceRequest)
                cmd.Parameters.AddTableParameter("@InvoiceCustomerId", InvoiceCustomers)
                cmd.Parameters.AddTableParameter("@CustomerId", Customers)
                cmd.Parameters.AddTableParameter("@RequestTypeId", RequestType)
                cmd.Parameters.AddTableParameter("@AreaId", Area)
                cmd.Parameters.AddTableParameter("@StatusId", Status)
                cmd.Parameters.AddTableParameter("@PriorityId", Priority)
                cmd.Parameters.AddTableParameter("@DepartmentId", Departments)
                cmd.Parameters.AddTableParameter("@GroupId", Groups)

                ' The property name and the parameter name differ here, and the value sent as
                ' @IncludeInactive is the IncludeCompleteServiceRequests flag.
                cmd.Parameters.AddWithValue("@IncludeInactive", IncludeCompleteServiceRequests)
                cmd.Parameters.AddWithValue("@IncludeOnlyWithTransactions", IncludeOnlyWithTransactions)
                ' The enum value is passed with AddWithValue, which leaves the database type to be
                ' inferred from that value.
                cmd.Parameters.AddWithValue("@IncludedPictures", IncludedPictures)

                ' LoadDataSet is given six names for the tables of the DataSet it fills from the
                ' command. The report's data bindings depend on these names, so renaming one means
                ' changing the report template as well.
                Return LoadDataSet(cmd, {"Company",
                                         "ServiceRequest",
                                         "StaffExpanded",
                                         "ServiceItemExpanded",
                                         "CustomerExpanded",
                                         "PicturesExpanded"})

            End Using

        End Using

    End Function


#End Region

End Class

End Namespace
