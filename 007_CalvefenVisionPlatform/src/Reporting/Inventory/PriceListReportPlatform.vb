' Builds the Price List report: a serializable parameter object whose properties the reporting UI
' edits, which GetReportData then passes to the [rpt].[PriceList] stored procedure before
' post-processing the returned prices. The constructor seeds the filters and choices with
' LoadProperty and then runs validation, so the Required filters start out satisfied. The
' PriceInclusive choice is never sent to the database. It only decides whether tax is added to
' each price row after loading. GetParameters extends the base parameter set with the configured
' sales price precision.
Imports System.Drawing.Printing

Imports Csla
Imports Calvefen.Vision.Platform.Core.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Audit
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Inventory

  <Serializable()>
  Public Class PriceListReportPlatform
    Inherits ReportingBusinessBase(Of PriceListReportPlatform)

    Public Enum PriceListReportSortBy
      ProductCode
      ProductDescription
    End Enum

    Public Enum PriceListReportGroupBy
      None
      [Group]
      SortCode
    End Enum

    ''' <summary>
    ''' Declaration order matters: GetReportData compares PriceInclusive with 0, which is the
    ''' PriceInclusive member, so reordering these members would change when tax is added.
    ''' </summary>
    Public Enum PriceListReportPriceInclusive
      PriceInclusive
      PriceExclusive
    End Enum

#Region " Properties "

    ' SortBy
    Private Shared ReadOnly _SortByProperty As PropertyInfo(Of PriceListReportSortBy) = RegisterProperty(Of PriceListReportSortBy)(
      Function(c) c.SortBy)
    ''' <summary>
    ''' Each ReportParameter gives the editor control type, the UI category, the enum that fills the
    ''' list, the position within the category, and a lookup query; an empty string means no query.
    ''' </summary>
    <ReportParameter(
    "Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit",
    ParameterControlCategory.Sorting, GetType(PriceListReportSortBy), 0,
    "")>
    Public Property SortBy() As PriceListReportSortBy
      Get
        Return GetProperty(_SortByProperty)
      End Get
      Set(ByVal value As PriceListReportSortBy)
        SetProperty(_SortByProperty, value)
      End Set
    End Property

    ' GroupBy
    Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of PriceListReportGroupBy) = RegisterProperty(Of PriceListReportGroupBy)(
      Function(c) c.GroupBy)
    <ReportParameter(
    "Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit",
    ParameterControlCategory.Sorting, GetType(PriceListReportGroupBy), 1,
    "")>
    Public Property GroupBy() As PriceListReportGroupBy
      Get
        Return GetProperty(_GroupByProperty)
      End Get
      Set(ByVal value As PriceListReportGroupBy)
        SetProperty(_GroupByProperty, value)
      End Set
    End Property

    ' Products
    Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
      Function(c) c.Products)
    ''' <summary>
    ''' The query substitutes the selected ids for {0} and returns their Code values joined by
    ''' commas into one string. Unlike the other id lists in this class, Products has no Required
    ''' attribute.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit",
      ParameterControlCategory.Filtering, 0,
      "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[Product] WHERE [ProductId] IN ({0});SELECT @Output")>
    Public Property Products() As String
      Get
        Return GetProperty(_ProductsProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_ProductsProperty, value)
      End Set
    End Property

    ' Groups
    Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
      Function(c) c.Groups)
    <Required>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit",
      ParameterControlCategory.Filtering, 1,
      "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});SELECT @Output")>
    Public Property Groups() As String
      Get
        Return GetProperty(_GroupsProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_GroupsProperty, value)
      End Set
    End Property

    ' SortCode
    Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
      Function(c) c.SortCodes)
    <Required>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit",
      ParameterControlCategory.Filtering, 2,
      "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
    Public Property SortCodes() As String
      Get
        Return GetProperty(_SortCodesProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_SortCodesProperty, value)
      End Set
    End Property

    ' PriceScale
    Private Shared ReadOnly _PriceScalesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
      Function(c) c.PriceScales)
    ''' <summary>
    ''' Price scales are listed by Description rather than Code.
    ''' </summary>
    <Required>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.PriceScaleCheckedComboBoxEdit",
      ParameterControlCategory.Filtering, 3,
      "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Description] FROM [ic].[PriceScale] WHERE [PriceScaleId] IN ({0});SELECT @Output")>
    Public Property PriceScales() As String
      Get
        Return GetProperty(_PriceScalesProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_PriceScalesProperty, value)
      End Set
    End Property

    ' PriceInclusive
    Private Shared ReadOnly _PriceInclusiveProperty As PropertyInfo(Of PriceListReportPriceInclusive) = RegisterProperty(Of PriceListReportPriceInclusive)(
      Function(c) c.PriceInclusive, "Tax")
    ''' <summary>
    ''' Registered with the display name "Tax" and placed in the Sorting category at index 4,
    ''' although it only controls tax handling in GetReportData.
    ''' </summary>
    <ReportParameter(
    "Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit",
    ParameterControlCategory.Sorting, GetType(PriceListReportPriceInclusive), 4,
    "")>
    Public Property PriceInclusive() As PriceListReportPriceInclusive
      Get
        Return GetProperty(_PriceInclusiveProperty)
      End Get
      Set(ByVal value As PriceListReportPriceInclusive)
        SetProperty(_PriceInclusiveProperty, value)
      End Set
    End Property

    ' IncludeInactive
    Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(
      Function(c) c.IncludeInactive)
    <ReportParameter(
    "DevExpress.XtraEditors.CheckEdit",
    ParameterControlCategory.Filtering, 5,
    "")>
    Public Property IncludeInactive() As Boolean
      Get
        Return GetProperty(_IncludeInactiveProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_IncludeInactiveProperty, value)
      End Set
    End Property

    ' IncludeZeroPrice
    Private Shared ReadOnly _IncludeZeroPriceProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(
      Function(c) c.IncludeZeroPrice)
    <ReportParameter(
    "DevExpress.XtraEditors.CheckEdit",
    ParameterControlCategory.Filtering, 6,
    "")>
    Public Property IncludeZeroPrice() As Boolean
      Get
        Return GetProperty(_IncludeZeroPriceProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_IncludeZeroPriceProperty, value)
      End Set
    End Property

#End Region

#Region "  Methods & Functions  "

    ''' <summary>
    ''' Loads the report through the base GetObject under the title "Price List" with the given
    ''' template.
    ''' </summary>
    Public Shared Function GetReport(defaultTemplate As String) As PriceListReportPlatform

      Return GetObject("Price List", defaultTemplate)

    End Function

    ''' <summary>
    ''' Each id filter starts as "-2", and that value reaches the stored procedure unless the user
    ''' picks items. Tax defaults to PriceExclusive, so no tax is added unless the user changes it.
    ''' </summary>
    Public Sub New()
      LoadProperty(_ProductsProperty, "-2")
      LoadProperty(_SortCodesProperty, "-2")
      LoadProperty(_GroupsProperty, "-2")
      LoadProperty(_PriceScalesProperty, "-2")
      LoadProperty(_SortByProperty, PriceListReportSortBy.ProductCode)
      LoadProperty(_GroupByProperty, PriceListReportGroupBy.None)
      LoadProperty(_PriceInclusiveProperty, PriceListReportPriceInclusive.PriceExclusive)

      ' LoadProperty sets values without running rules, so this call evaluates the Required
      ' filters against the seeded values.
      ValidationRules.CheckRules()
    End Sub

    ''' <summary>
    ''' Opens a platform connection, builds the report command and loads the result sets; the Using
    ''' blocks dispose the command and the connection once the DataSet is returned.
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet

      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using command = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[PriceList]")
          ' Comma-separated id strings go in as table parameters through AddTableParameter, while
          ' enums and booleans go through AddWithValue.
          command.Parameters.AddTableParameter("@ProductId", Products)
          command.Parameters.AddTableParameter("@GroupId", Groups)
          command.Parameters.AddTableParameter("@SortCodeId", SortCodes)
          command.Parameters.AddTableParameter("@PriceScaleId", PriceScales)
          command.Parameters.AddWithValue("@SortBy", SortBy)
          command.Parameters.AddWithValue("@GroupBy", GroupBy)
          command.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
          command.Parameters.AddWithValue("@IncludeProductsWithZeroPrice", IncludeZeroPrice)

          ' The name array maps the procedure's result sets, in order, to table names. The tax
          ' loop below depends on the second table being named PriceList and having Price and
          ' TaxCodeId columns.
          Dim dataSet = LoadDataSet(command, {"Company", "PriceList"})

          ' If the user is wanting to display the price inclusive of tax then 
          ' we need to apply tax here.
          If PriceInclusive = 0 Then
            For Each pricerow As DataRow In dataSet.Tables("PriceList").Rows
              Dim price As Decimal = Convert.ToDecimal(pricerow("Price"))
              ' A row without a tax code falls back to the default taxable tax code, so every row
              ' gets taxed.
              Dim taxCodeId As Integer = If(IsDBNull(pricerow("TaxCodeId")),
                                                 DefaultManager.GetManager.DR.TaxableTaxCode, Convert.ToInt32(pricerow("TaxCodeId")))
              ' Tax is calculated as exclusive on the stored price and then added back. If Price
              ' is 100 and TotalTax comes back as 15, the row holds 115. The calculation uses
              ' DECIMAL_MAX_PRECISION, so the row is not rounded to PricePrecision here.
              pricerow("Price") = (price + TaxEngine.CalculateExclusiveTax(
                                   price, taxCodeId, Platform.Common.Transaction.DECIMAL_MAX_PRECISION).TotalTax)
            Next
          End If

          Return dataSet

        End Using
      End Using

    End Function

    ''' <summary>
    ''' Starts from the base parameter dictionary and adds the configured sales price precision
    ''' under the key PricePrecision. Dictionary.Add throws if the base has already supplied that
    ''' key.
    ''' </summary>
    Public Overrides Function GetParameters() As Dictionary(Of String, System.Object)
      Dim parameterList = MyBase.GetParameters
      parameterList.Add("PricePrecision", DefaultManager.GetManager.
                        IC.SalesPricePrecision)

      Return parameterList
    End Function

#End Region

#Region " BusinessBase Overrides and Shared "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      With ValidationRules

      End With

    End Sub

#End Region

  End Class

End Namespace
