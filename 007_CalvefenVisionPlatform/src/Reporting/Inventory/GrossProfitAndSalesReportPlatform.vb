Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Inventory

''' <summary>
''' Gross profit and sales report. Every filter and option is a CSLA managed property, and
''' GetReportData passes the filters and options to the stored procedure
''' [rpt].[GrossProfitAndSales].
''' </summary>
<Serializable()> _
Public Class GrossProfitAndSalesReportPlatform
    Inherits ReportingBusinessBase(Of GrossProfitAndSalesReportPlatform)

#Region " Properties "

#Region "Enums"

    ''' <summary>
    ''' Enum to hold the list of management options
    ''' </summary>
    ''' <remarks>
    ''' Override enum messages w/ local resource file due to unique visions
    ''' </remarks>
    Public Enum GrossProfitAndSalesReportSortOrder
        ''' <summary>
        ''' Numbering starts at 1, so the enum's default value 0 is not a member. The constructor
        ''' therefore loads Code explicitly rather than relying on the default.
        ''' </summary>
        Code = 1
        Description = 2
    End Enum

    ''' <summary>
    ''' Enum to hold the list of Group By options
    ''' </summary>
    ''' <remarks>
    ''' Override enum messages w/ local resource file due to unique visions
    ''' </remarks>
    Public Enum GrossProfitAndSalesReportGroupBy
        ''' <summary>
        ''' Starts at 1 like the sort order, so None has to be loaded explicitly in the constructor.
        ''' </summary>
        None = 1
        Location = 2
        GroupCode = 3
        SortCode = 4
    End Enum

    ''' <summary>
    ''' Enum to hold the list of zero quantity choices
    ''' </summary>
    ''' <remarks>
    ''' Override enum messages w/ local resource file due to unique visions
    ''' </remarks>
    Public Enum GrossProfitAndSalesReportZeroQuantityChoice
        All = 0
        Exclude0SaleThisMonth = 1
        Exclude0SaleLast3Months = 2
        Exclude0SaleThisYear = 3
    End Enum

#End Region

#Region "Sort Order"

    ''' <summary>
    ''' Gets or sets the sort order type.
    ''' </summary>
    ''' <value>The sort order type.</value>
    ''' <returns>A value of type <see cref="GrossProfitAndSalesReportSortOrder"> GrossProfitAndSalesReportSortOrder </see></returns>
    ''' <remarks></remarks>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(GrossProfitAndSalesReportSortOrder), 0)> _
    Public Property SortBy() As GrossProfitAndSalesReportSortOrder
        Get
            Return GetProperty(SortByProperty)
        End Get
        Set(ByVal value As GrossProfitAndSalesReportSortOrder)
            SetProperty(SortByProperty, value)
        End Set
    End Property
    Private Shared ReadOnly SortByProperty As PropertyInfo(Of GrossProfitAndSalesReportSortOrder) = RegisterProperty(Of GrossProfitAndSalesReportSortOrder)(Function(c) c.SortBy)

#End Region

#Region "Group By"

    ''' <summary>
    ''' Gets or sets the Group By type.
    ''' </summary>
    ''' <value>The Group By type.</value>
    ''' <returns>A value of type <see cref="GrossProfitAndSalesReportGroupBy"> GrossProfitAndSalesReportGroupBy </see></returns>
    ''' <remarks></remarks>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(GrossProfitAndSalesReportGroupBy), 1)> _
    Public Property GroupBy() As GrossProfitAndSalesReportGroupBy
        Get
            Return GetProperty(GroupByProperty)
        End Get
        Set(ByVal value As GrossProfitAndSalesReportGroupBy)
            SetProperty(GroupByProperty, value)
        End Set
    End Property
    Private Shared ReadOnly GroupByProperty As PropertyInfo(Of GrossProfitAndSalesReportGroupBy) = RegisterProperty(Of GrossProfitAndSalesReportGroupBy)(Function(c) c.GroupBy)

#End Region

#Region "Locations"

    ''' <summary>
    ''' The location IDs to include.
    ''' </summary>
    ''' <returns>A string in CSV format of ids</returns>
    ''' <remarks></remarks>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit", ParameterControlCategory.Filtering, 0, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] " & _
                                                                                                                                                   "FROM [ic].[Location] WHERE [LocationId] IN ({0});" & _
                                                                                                                                                   "SELECT @Output")> _
    Public Property Locations() As String
        Get
            Return GetProperty(LocationsProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(LocationsProperty, Value)
        End Set
    End Property
    ''' <summary>
    ''' The attribute's SQL replaces {0} with the CSV of ids and builds a comma-joined list of the
    ''' matching Code values, for example "A,B,C". The result is held in an NVARCHAR(255), so a long
    ''' selection is cut at 255 characters.
    ''' </summary>
    Private Shared ReadOnly LocationsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Locations)
#End Region

#Region "Products"

    ''' <summary>
    ''' The Products IDs to include.
    ''' </summary>
    ''' <returns>A string in CSV format of ids</returns>
    ''' <remarks></remarks>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] " & _
                                                                                                                    "FROM [ic].[Product] WHERE [ProductId] IN ({0});" & _
                                                                                                                    "SELECT @Output")> _
    Public Property Products() As String
        Get
            Return GetProperty(ProductsProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(ProductsProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly ProductsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Products)

#End Region

#Region "Product Groups"

    ''' <summary>
    ''' The Product Groups IDs to include.
    ''' </summary>
    ''' <returns>A string in CSV format of ids</returns>
    ''' <remarks></remarks>
    <Required()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] " & _
                                                                                                                                         "FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});" & _
                                                                                                                                         "SELECT @Output")> _
    Public Property ProductGroups() As String
        Get
            Return GetProperty(ProductGroupsProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(ProductGroupsProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly ProductGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductGroups)

#End Region

#Region "Product Sort Codes"

    ''' <summary>
    ''' The Product Sort Codes IDs to include.
    ''' </summary>
    ''' <returns>A string in CSV format of ids</returns>
    ''' <remarks></remarks>
    <Required()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] " & _
                                                                                                                                             "FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});" & _
                                                                                                                                             "SELECT @Output")> _
    Public Property ProductSortCodes() As String
        Get
            Return GetProperty(ProductSortCodesProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(ProductSortCodesProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly ProductSortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductSortCodes)
#End Region

#Region "Include Inactive Products"

    ''' <summary>
    '''  Include Inactive Products.
    ''' </summary>
    ''' <returns>A boolean flag</returns>
    ''' <remarks></remarks>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 5)> _
    Public Property IncludeInactiveProducts() As Boolean
        Get
            Return GetProperty(IncludeInactiveProductsProperty)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(IncludeInactiveProductsProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly IncludeInactiveProductsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactiveProducts)

#End Region

#Region "Show Zero Quantity Products"

    ''' <summary>
    ''' Flag to determine whether to include products with zero qty sold
    ''' </summary>
    ''' <value>The show Products With Zero Quantity choice.</value>
    ''' <returns>A value of type <see cref="GrossProfitAndSalesReportZeroQuantityChoice"> GrossProfitAndSalesReportZeroQuantityChoice </see></returns>
    ''' <remarks></remarks>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(GrossProfitAndSalesReportZeroQuantityChoice), 6)> _
    Public Property ShowProductsWithZeroQuantity() As GrossProfitAndSalesReportZeroQuantityChoice
        Get
            Return GetProperty(ShowProductsWithZeroQuantityProperty)
        End Get
        Set(ByVal Value As GrossProfitAndSalesReportZeroQuantityChoice)
            SetProperty(ShowProductsWithZeroQuantityProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly ShowProductsWithZeroQuantityProperty As PropertyInfo(Of GrossProfitAndSalesReportZeroQuantityChoice) = RegisterProperty(Of GrossProfitAndSalesReportZeroQuantityChoice)(Function(c) c.ShowProductsWithZeroQuantity)

#End Region

#Region "Sales Analysis"

    ''' <summary>
    ''' The Sales Analysis IDs to include.
    ''' </summary>
    ''' <returns>A string in CSV format of ids</returns>
    ''' <remarks></remarks>
    <Required()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierAnalysisCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] " & _
                                                                                                                                             "FROM [cm].[AnalysisCode] WHERE [AnalysisCodeId] IN ({0});" & _
                                                                                                                                             "SELECT @Output")> _
    Public Property SalesAnalysis() As String
        Get
            Return GetProperty(SalesAnalysisProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(SalesAnalysisProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly SalesAnalysisProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesAnalysis)

#End Region

#Region "Sales Rep"

    ''' <summary>
    ''' The Sales Rep IDs to include.
    ''' </summary>
    ''' <returns>A string in CSV format of ids</returns>
    ''' <remarks></remarks>
    <Required()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SalesRepresentativeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] " & _
                                                                                                                                                     "FROM [dr].[SalesRepresentative] WHERE [SalesRepresentativeId] IN ({0});" & _
                                                                                                                                                     "SELECT @Output")> _
    Public Property SalesRep() As String
        Get
            Return GetProperty(SalesRepProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(SalesRepProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly SalesRepProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRep)

#End Region

#End Region

#Region "Common"

    Public Shared Function GetReport(ByVal defaultTemplate As String) As GrossProfitAndSalesReportPlatform
        Return GetObject("Gross Profit & Sales", defaultTemplate)
    End Function

#End Region

#Region "Constructor"

    ''' <summary>
    ''' LoadProperty sets the initial values without running rules or marking the object changed.
    ''' CheckRules at the end evaluates all rules once against these defaults.
    ''' </summary>
    Public Sub New()
        ' Initialise data
        LoadProperty(Of GrossProfitAndSalesReportSortOrder)(SortByProperty, GrossProfitAndSalesReportSortOrder.Code)
        LoadProperty(Of GrossProfitAndSalesReportGroupBy)(GroupByProperty, GrossProfitAndSalesReportGroupBy.None)
        ' Each id list starts as the literal "-2" instead of being left empty. The procedure
        ' receives exactly that string unless a selection replaces it.
        LoadProperty(Of String)(LocationsProperty, "-2")
        LoadProperty(Of String)(ProductsProperty, "-2")
        LoadProperty(Of String)(ProductSortCodesProperty, "-2")
        LoadProperty(Of String)(ProductGroupsProperty, "-2")
        LoadProperty(Of String)(SalesAnalysisProperty, "-2")
        LoadProperty(Of String)(SalesRepProperty, "-2")
        LoadProperty(Of Boolean)(IncludeInactiveProductsProperty, False)
        ' The default is Exclude0SaleThisYear, not All, even though All is the enum's zero value.
        LoadProperty(Of GrossProfitAndSalesReportZeroQuantityChoice)(ShowProductsWithZeroQuantityProperty, GrossProfitAndSalesReportZeroQuantityChoice.Exclude0SaleThisYear)
        ValidationRules.CheckRules()
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Produces a data set containing the data for the report.
    ''' </summary>
    ''' <returns>The data source for the report.</returns>
    ''' <remarks>This essentially calls a stored procedure and returns a data set</remarks>
    Public Overrides Function GetReportData() As DataSet
        ' The command is disposed before the manager that owns its connection. The Return inside
        ' both Using blocks still disposes both objects.
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[GrossProfitAndSales]")
                ' Each CSV id string is sent as a table parameter. The parameter names must match
                ' those declared by [rpt].[GrossProfitAndSales].
                cmd.Parameters.AddTableParameter("@LocationId", Locations)
                cmd.Parameters.AddTableParameter("@ProductId", Products)
                cmd.Parameters.AddTableParameter("@ProductGroupId", ProductGroups)
                cmd.Parameters.AddTableParameter("@ProductSortCodeId", ProductSortCodes)
                cmd.Parameters.AddTableParameter("@SalesAnalysisId", SalesAnalysis)
                cmd.Parameters.AddTableParameter("@SalesRepId", SalesRep)
                cmd.Parameters.AddWithValue("@IncludeInactiveProducts", IncludeInactiveProducts)
                ' AddWithValue sends the enum as its underlying integer, which is the value listed
                ' in GrossProfitAndSalesReportZeroQuantityChoice.
                cmd.Parameters.AddWithValue("@ShowProductsWithZeroQty", ShowProductsWithZeroQuantity)
                ' The start date is not a report property. It is read from the system date each
                ' time the data is fetched, so two runs on different system dates can return
                ' different figures with identical filters.
                cmd.Parameters.AddWithValue("@StartDate", UserDefaultManager.GetManager().CM.SystemDate)
                Return LoadDataSet(cmd, "Company", "Product")
            End Using
        End Using
    End Function

#End Region

End Class

End Namespace
