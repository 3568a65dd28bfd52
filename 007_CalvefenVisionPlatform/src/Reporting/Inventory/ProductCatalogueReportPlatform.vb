' Describes the Product Catalogue report. It filters products by product, group and sort code ID
' lists, by flags for inactive and barcode-less items, and by a picture option, and it offers sort
' and group choices. Defaults are loaded in the constructor and the rules are checked once.
' GetReportData sends the three ID lists as table parameters and the flags and picture option as
' plain values to [rpt].[ProductCatalogue], and returns Company, Product and PicturesTable. The
' position argument on the ReportParameter attributes runs 0 to 6 across both the Filtering and
' Sorting categories.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Inventory

    <Serializable()> _
    Public Class ProductCatalogueReportPlatform : Inherits ReportingBusinessBase(Of ProductCatalogueReportPlatform)

#Region " Business Properties and Methods "

#Region " Properties "

        ''' <summary>
        ''' Unlike Groups and SortCodes, this property carries no Required attribute, so the product
        ''' list is not subject to that rule.
        ''' </summary>
        Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Products)
        ''' <summary>
        ''' The lookup joins the [Code] values of the IDs placed into {0}. For example, IDs 11,12
        ''' with codes P1 and P2 give 'P1,P2'. COALESCE turns the NULL from the first row into '',
        ''' so no leading comma appears, and the result is capped at NVARCHAR(255).
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit", ParameterControlCategory.Filtering, 0, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[Product] WHERE [ProductId] IN ({0});SELECT @Output")> _
        Public Property Products() As String
            Get
                Return GetProperty(_ProductsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ProductsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        <Required, ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});SELECT @Output")> _
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        ''' <summary>
        ''' Position 2 ends the ID-list filters. The same code-joining SQL runs over
        ''' [cm].[SortCode].
        ''' </summary>
        <Required, ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of ProductCatalogueReportSortBy) = RegisterProperty(Of ProductCatalogueReportSortBy)(Function(c) c.SortBy)
        ''' <summary>
        ''' The enum type is passed so the lookup editor can list Code and Description. The position
        ''' continues at 3 even though the category switches to Sorting.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ProductCatalogueReportSortBy), 3, "")> _
        Public Property SortBy() As ProductCatalogueReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As ProductCatalogueReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of ProductCatalogueReportGroupBy) = RegisterProperty(Of ProductCatalogueReportGroupBy)(Function(c) c.GroupBy)
        ''' <summary>
        ''' Position 4 places the grouping choice after SortBy. The editor is filled from
        ''' ProductCatalogueReportGroupBy.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ProductCatalogueReportGroupBy), 4, "")> _
        Public Property GroupBy() As ProductCatalogueReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal value As ProductCatalogueReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 5, "")> _
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeWithoutBarcodeProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeWithoutBarcode)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 6, "")> _
        Public Property IncludeWithoutBarcode() As Boolean
            Get
                Return GetProperty(_IncludeWithoutBarcodeProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeWithoutBarcodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludedPictures As PropertyInfo(Of IncludedPictureType) = RegisterProperty(Of IncludedPictureType)(Function(c) c.IncludedPictures)
        Public Property IncludedPictures As IncludedPictureType
            Get
                Return Me.GetProperty(_IncludedPictures)
            End Get
            Set(value As IncludedPictureType)
                SetProperty(_IncludedPictures, value)
            End Set
        End Property


        ''' <summary>
        ''' Type of sorting that are supported by this report.
        ''' </summary>
        Public Enum ProductCatalogueReportSortBy
            ''' <summary>
            ''' Both enums here start at 0, and the constructor picks the 0 member of each as its
            ''' default.
            ''' </summary>
            Code = 0
            Description = 1
        End Enum

        ''' <summary>
        ''' Type of groups supported by this report.
        ''' </summary>
        Public Enum ProductCatalogueReportGroupBy
            ''' <summary>
            ''' None is the constructor's default, so the catalogue starts ungrouped.
            ''' </summary>
            None = 0
            [Group] = 1
            SortCode = 2
        End Enum

#End Region

#Region " Methods "

        ''' <summary>
        ''' Returns the instance that GetObject builds for the report name "Product Catalogue" and
        ''' the given template.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As ProductCatalogueReportPlatform
            Return ReportingBusinessBase(Of ProductCatalogueReportPlatform).GetObject("Product Catalogue", defaultTemplate)
        End Function

#End Region

#End Region

#Region " Constructors "

        Public Sub New()
            ' The three ID lists start at "-2". LoadProperty sets them directly, and the values go
            ' unchanged into the table parameters unless replaced.
            Me.LoadProperty(_ProductsProperty, "-2")
            Me.LoadProperty(_SortCodesProperty, "-2")
            Me.LoadProperty(_GroupsProperty, "-2")
            Me.LoadProperty(_SortByProperty, ProductCatalogueReportSortBy.Code)
            Me.LoadProperty(_GroupByProperty, ProductCatalogueReportGroupBy.None)
            Me.LoadProperty(_IncludeInactiveProperty, False)
            Me.LoadProperty(_IncludeWithoutBarcodeProperty, False)
            Me.LoadProperty(_IncludedPictures, IncludedPictureType.None)

            ' The rules are checked once, after all eight defaults are in place, so the Required
            ' rules see "-2" rather than empty values.
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Reporting Overrides "

        ''' <summary>
        ''' Retrieve the <see cref="DataSet"/> that represents the information that will
        ''' be included in this report.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            ' Both Using blocks end after the Return, disposing the command and then the
            ' connection on success or failure.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = Core.Data.ConnectionManager.CreateReportCommand(ctx.Connection, "[rpt].[ProductCatalogue]")
                    ' The ID lists use AddTableParameter, while the two Booleans and the picture
                    ' enum below use AddWithValue.
                    cmd.Parameters.AddTableParameter("@ProductId", Me.Products)
                    cmd.Parameters.AddTableParameter("@GroupId", Me.Groups)
                    cmd.Parameters.AddTableParameter("@SortCodeId", Me.SortCodes)
                    cmd.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)
                    cmd.Parameters.AddWithValue("@IncludeWithoutBarcode", Me.IncludeWithoutBarcode)
                    cmd.Parameters.AddWithValue("@IncludedPictures", Me.IncludedPictures)
                    ' Only three table names are requested here, compared with four in the
                    ' assembly report.
                    Return LoadDataSet(cmd, "Company", "Product", "PicturesTable")
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
