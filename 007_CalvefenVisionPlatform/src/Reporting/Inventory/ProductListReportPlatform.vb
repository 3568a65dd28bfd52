' Describes the Products report and its filter settings, and runs the [rpt].[ProductList] stored
' procedure to load twelve named tables into a DataSet. The constructor seeds every filter with a
' default: id strings of "-2", inactive products excluded, sort by code and no pictures. It then
' runs validation. The caller changes filters, SourceList can replace the product selection, and
' GetReportData sends the three id strings as table parameters along with the flag and the picture
' choice. Attributes on the filter properties tell the reporting UI which editor to show, in which
' category and in what order.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Inventory

    <Serializable()>
    Public Class ProductListReportPlatform
        Inherits ReportingBusinessBase(Of ProductListReportPlatform)

#Region " Properties "

        ''' <summary>
        ''' Registered by owner type and a name string, so the string must stay equal to the
        ''' property name.
        ''' </summary>
        Private Shared ReadOnly _ProductIdProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(GetType(ProductListReportPlatform), New PropertyInfo(Of String)("ProductId"))
        Public Property ProductId As String
            Get
                Return GetProperty(_ProductIdProperty)
            End Get
            Set(value As String)
                SetProperty(_ProductIdProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Groups)

        ''' <summary>
        ''' Groups is required and is the first filter. The attribute's SQL substitutes the chosen
        ''' ids for {0} and joins the matching group codes with commas, so two selected ids produce
        ''' one comma-joined string of their two codes.
        ''' </summary>
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 0, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});SELECT @Output")>
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.SortCodes)

        ''' <summary>
        ''' Same pattern at position 1: the SQL joins codes from [cm].[SortCode] for the selected
        ''' SortCodeId values.
        ''' </summary>
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        ''' <summary>
        ''' Position 2 places the inactive flag after the two combo filters.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 2, "")>
        Public Property IncludeInactive As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of ProductListReportSortOrder) = _
            RegisterProperty(Of ProductListReportSortOrder)(Function(c) c.SortOrder)
        ''' <summary>
        ''' This overload also passes the enum type, so the sorting editor has
        ''' ProductListReportSortOrder to list.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ProductListReportSortOrder), 0, "")>
        Public Property SortOrder As ProductListReportSortOrder
            Get
                Return GetProperty(_SortOrderProperty)
            End Get
            Set(ByVal value As ProductListReportSortOrder)
                SetProperty(_SortOrderProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludedPictures As PropertyInfo(Of Core.Enumerations.IncludedPictureType) = _
       RegisterProperty(Of Core.Enumerations.IncludedPictureType)(Function(c) c.IncludedPictures)
        ''' <summary>
        ''' Unlike the filters above, this property carries no ReportParameter attribute.
        ''' </summary>
        Public Property IncludedPictures As Core.Enumerations.IncludedPictureType
            Get
                Return GetProperty(_IncludedPictures)
            End Get
            Set(ByVal Value As Core.Enumerations.IncludedPictureType)
                SetProperty(_IncludedPictures, Value)
            End Set
        End Property

#End Region

        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                ' Replaces the product selection; otherwise the constructor's "-2" is sent.
                ProductId = value ' -> Custom ie. ProductList = Selected Products
            End Set
        End Property

#Region " Factory Methods "

        ''' <summary>
        ''' LoadProperty stores each default without the checks that SetProperty runs. For that
        ''' reason CheckRules is called last, so the Required rules on Groups and SortCodes are
        ''' evaluated against the "-2" defaults.
        ''' </summary>
        Public Sub New()
            LoadProperty(_ProductIdProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_IncludeInactiveProperty, False)
            LoadProperty(_SortOrderProperty, ProductListReportSortOrder.Code)
            LoadProperty(_IncludedPictures, Core.Enumerations.IncludedPictureType.None)
            ValidationRules.CheckRules()
        End Sub

        Public Shared Function GetReport(ByVal defaultTemplate As String) As ProductListReportPlatform
            Return GetObject("Products", defaultTemplate)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Members start at 1, so the enum's default value 0 matches none of them; the constructor
        ''' sets Code explicitly for that reason.
        ''' </summary>
        Public Enum ProductListReportSortOrder
            Code = 1
            Group = 2
            SortCode = 3
            Description = 4
        End Enum

        Public Overrides Function GetReportData() As DataSet
            Dim ds As DataSet

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[ProductList]")

                    ' The three id strings go through the AddTableParameter extension, and the
                    ' flag and picture enum go through AddWithValue.
                    cmd.Parameters.AddTableParameter("@ProductId", ProductId)
                    cmd.Parameters.AddTableParameter("@GroupId", Groups)
                    cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)

                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    cmd.Parameters.AddWithValue("@IncludedPictures", IncludedPictures)

                    ' Twelve table names, starting with Company, label the result sets loaded into
                    ' the DataSet, so they need to change with the procedure's output.
                    ds = LoadDataSet(cmd, {"Company",
                                           "Product",
                                           "ProductUnitOfMeasureExpanded",
                                           "ProductBarcodeExpanded",
                                           "ProductLocationExpanded",
                                           "ProductSupplierExpanded",
                                           "ProductPriceExpanded",
                                           "AlternateProductExpanded",
                                           "ProductAssociateExpanded",
                                           "ProductCustomerExpanded",
                                           "PictureExpanded",
                                           "ProductBinsExpanded"})
                End Using
            End Using

            Return ds

        End Function

#End Region

    End Class
End Namespace
