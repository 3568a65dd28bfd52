' Builds the Service Items report, which exposes seven id-list filters, an include-inactive flag
' and a sort order as CSLA managed properties. Each filter property carries a ReportParameter
' attribute that names an editor control, a category, an index and a lookup query. The constructor
' loads default filter values before running the base create and the validation rules.
' GetReportData passes the id filters as table parameters and the flag as a plain value to
' [rpt].[ServiceItems]. It then loads a DataSet from twelve named tables. SourceList feeds
' ServiceItemId, which has no ReportParameter attribute and so is set only through that hook or
' directly.
#Region " Imports "

Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

#End Region

Namespace Reporting.Service

    <Serializable()>
    Public Class ServiceItemReportPlatform : Inherits ReportingBusinessBase(Of ServiceItemReportPlatform)

#Region " Private Fields "

        ''' <summary>
        ''' Each field is registered through a lambda, so its managed-property name follows the
        ''' property it points at; renaming a property carries the registration with it.
        ''' </summary>
        Private Shared ReadOnly _ServiceItemIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItemId)
        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of ServiceItemsReportSortOrder) = RegisterProperty(Of ServiceItemsReportSortOrder)(Function(c) c.SortOrder)
        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        Private Shared ReadOnly _ModelsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Models)
        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
        Private Shared ReadOnly _InvoiceCustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.InvoiceCustomers)
        Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Products)
        Private Shared ReadOnly _FixedAssetsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FixedAssets)
        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)

#End Region

#Region " Properites "

        Public Property ServiceItemId As String
            Get
                Return GetProperty(_ServiceItemIdProperty)
            End Get
            Set(value As String)
                SetProperty(_ServiceItemIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Uses the enumeration look-up editor under the Sorting category, and passes the enum type
        ''' so the editor has the ServiceItemsReportSortOrder values to offer.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ServiceItemsReportSortOrder))>
        Public Property SortOrder As ServiceItemsReportSortOrder
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(value As ServiceItemsReportSortOrder)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Groups is the only filter in this class marked ReportRequired. In the lookup query, the
        ''' selected ids are substituted into {0}, and COALESCE joins the matching Code values into
        ''' one comma-separated string held in an NVARCHAR(255) variable. For example, ids whose
        ''' codes are A and B yield "A,B".
        ''' </summary>
        <ReportRequired>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 0, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[ServiceGroup] WHERE [ServiceGroupId] IN ({0});SELECT @Output")>
        Public Property Groups As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The index argument runs from 0 on Groups to 7 on IncludeInactive across the filter
        ''' properties; a new filter needs its own value in that sequence.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceModelCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[ServiceModel] WHERE [ServiceModelId] IN ({0});SELECT @Output")>
        Public Property Models As String
            Get
                Return GetProperty(_ModelsProperty)
            End Get
            Set(value As String)
                SetProperty(_ModelsProperty, value)
            End Set
        End Property

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
        Public Property Customers As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get
            Set(value As String)
                SetProperty(_CustomersProperty, value)
            End Set
        End Property

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
        Public Property InvoiceCustomers As String
            Get
                Return GetProperty(_InvoiceCustomersProperty)
            End Get
            Set(value As String)
                SetProperty(_InvoiceCustomersProperty, value)
            End Set
        End Property

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[Product] WHERE [ProductId] IN ({0});SELECT @Output")>
        Public Property Products As String
            Get
                Return GetProperty(_ProductsProperty)
            End Get
            Set(value As String)
                SetProperty(_ProductsProperty, value)
            End Set
        End Property

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.FixedAssetCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [fa].[FixedAsset] WHERE [FixedAssetId] IN ({0});SELECT @Output")>
        Public Property FixedAssets As String
            Get
                Return GetProperty(_FixedAssetsProperty)
            End Get
            Set(value As String)
                SetProperty(_FixedAssetsProperty, value)
            End Set
        End Property

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
        Public Property SortCodes As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' A plain check box gets no lookup query, only the category and the last index, 7.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 7)>
        Public Property IncludeInactive As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                ServiceItemId = value
            End Set
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' LoadProperty stores the defaults directly, without going through SetProperty, so the
        ''' constructor can seed every filter before the base create and the rule check run.
        ''' </summary>
        Sub New()
            'Assign Default Value to Report Filters
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_ModelsProperty, "-2")
            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_InvoiceCustomersProperty, "-2")
            LoadProperty(_ProductsProperty, "-2")
            LoadProperty(_FixedAssetsProperty, "-2")
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_IncludeInactiveProperty, False)
            ' Code (1) is the default sort; Description (2) is the only other value in the enum.
            LoadProperty(_SortOrderProperty, ServiceItemsReportSortOrder.Code)
            ' Runs after the defaults are loaded, and the rules are checked last so validation
            ' sees the seeded values.
            MyBase.DataPortal_Create()
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Report-Specific Public Methods "

        ''' <summary>
        ''' Passes the fixed title "Service Items" along with the caller's template to the base
        ''' factory, and returns the object it builds.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As ServiceItemReportPlatform
            Return GetObject("Service Items", defaultTemplate)
        End Function

#End Region

#Region " Report-Specific Enumerations "

        Enum ServiceItemsReportSortOrder
            Code = 1
            Description = 2
        End Enum

#End Region

#Region " Report Implementation"

        Public Overrides Function GetReportData() As DataSet
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[ServiceItems]")
                    'Parameters
                    cm.Parameters.AddTableParameter("@ServiceItemId", ServiceItemId)
                    ' Each id-list filter goes out as a table parameter under its own @...Id name,
                    ' while IncludeInactive below is added as a plain value.
                    cm.Parameters.AddTableParameter("@GroupId", Groups)
                    cm.Parameters.AddTableParameter("@ModelId", Models)
                    cm.Parameters.AddTableParameter("@CustomerId", Customers)
                    cm.Parameters.AddTableParameter("@InvoiceCustomerId", InvoiceCustomers)
                    cm.Parameters.AddTableParameter("@ProductId", Products)
                    cm.Parameters.AddTableParameter("@FixedAssetId", FixedAssets)
                    cm.Parameters.AddTableParameter("@SortCodeId", SortCodes)
                    cm.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    ' Twelve table names are passed in this order, starting with "Company" and
                    ' "ServiceItems"; if the procedure's result sets change, this list has to
                    ' change with them.
                    Return LoadDataSet(cm, "Company", "ServiceItems", "ContractTable", "ProductRateTable", "LabourRateTable", "MeterTable", "ServiceRequestTable", "ResourceTable", "ServiceModelTable", "BulletinTable", "ErrorTable", "ProductTable")
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
