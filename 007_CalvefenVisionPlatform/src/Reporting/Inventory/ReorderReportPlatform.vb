' Builds the Product Reorder report. It passes the UI-edited filters and options to the
' [rpt].[InventoryReorder] stored procedure, together with a three-month date window that ends at
' the user's system date. Quantity only matters for the BelowMonthsStock option. CanWriteProperty
' locks Quantity for the other options, and the OptionsChange rule resets both Quantity and
' IncludeInactiveProducts whenever Options is set to anything else. The constructor seeds its
' defaults through LoadProperty, which runs no rules.
Imports Calvefen.Vision.Platform.Audit
Imports System.Drawing.Printing
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Validation.StandardRules
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Inventory

  <Serializable()>
  Public Class ReorderReportPlatform
    Inherits ReportingBusinessBase(Of ReorderReportPlatform)

    Public Enum ReorderReportSortOrder
      [Code]
      [Description]
      GroupCode
      SortCode
    End Enum

    Public Enum ReorderReportOptions
      AllItems
      ShortagesOnly
      BelowMonthsStock
      UnderReorderLevel
    End Enum


#Region " Properties "

    ' SortBy
    Private Shared ReadOnly _SortByProperty As PropertyInfo(Of ReorderReportSortOrder) = RegisterProperty(Of ReorderReportSortOrder)(
      Function(c) c.SortBy)
    <ReportParameter(
    "Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit",
    ParameterControlCategory.Sorting, GetType(ReorderReportSortOrder), 0,
    "")>
    Public Property SortBy() As ReorderReportSortOrder
      Get
        Return GetProperty(_SortByProperty)
      End Get
      Set(ByVal value As ReorderReportSortOrder)
        SetProperty(_SortByProperty, value)
      End Set
    End Property

    ' Products
    Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
      Function(c) c.Products)
    <Required>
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

    ' Locations
    Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(
      Function(c) c.Locations)
    <Required>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit",
      ParameterControlCategory.Filtering, 3,
      "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [ic].[Location] WHERE [LocationId] IN ({0});SELECT @Output")>
    Public Property Locations() As String
      Get
        Return GetProperty(_LocationsProperty)
      End Get
      Set(ByVal value As String)
        SetProperty(_LocationsProperty, value)
      End Set
    End Property

    ' Options
    Private Shared ReadOnly _OptionsProperty As PropertyInfo(Of ReorderReportOptions) = RegisterProperty(Of ReorderReportOptions)(
      Function(c) c.Options)
    ''' <summary>
    ''' Options sits at index 4 in the Filtering category, directly before Quantity at index 5, the
    ''' field it governs.
    ''' </summary>
    <ReportParameter(
    "Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit",
    ParameterControlCategory.Filtering, GetType(ReorderReportOptions), 4,
    "")>
    Public Property Options() As ReorderReportOptions
      Get
        Return GetProperty(_OptionsProperty)
      End Get
      Set(ByVal value As ReorderReportOptions)
        SetProperty(_OptionsProperty, value)
      End Set
    End Property

    ' Quantity
    Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(
      Function(c) c.Quantity)
    <ReportParameter("Calvefen.Vision.WinUI.Controls.MathCalcEdit",
      ParameterControlCategory.Filtering, 5,
      "")>
    Public Property Quantity() As Decimal
      Get
        Return GetProperty(_QuantityProperty)
      End Get
      Set(ByVal value As Decimal)
        SetProperty(_QuantityProperty, value)
      End Set
    End Property

    ' IncludeInactiveProducts
    Private Shared ReadOnly _IncludeInactiveProductsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(
      Function(c) c.IncludeInactiveProducts)
    ''' <summary>
    ''' OptionsChange also resets this to False, even though CanWriteProperty does not lock it.
    ''' </summary>
    <ReportParameter(
    "DevExpress.XtraEditors.CheckEdit",
    ParameterControlCategory.Filtering, 6,
    "")>
    Public Property IncludeInactiveProducts() As Boolean
      Get
        Return GetProperty(_IncludeInactiveProductsProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_IncludeInactiveProductsProperty, value)
      End Set
    End Property

#End Region

#Region "  Methods & Functions  "

    Public Shared Function GetReport(defaultTemplate As String) As ReorderReportPlatform

      Return GetObject("Product Reorder", defaultTemplate)

    End Function

    ''' <summary>
    ''' The id filters start as "-2". Quantity and IncludeInactiveProducts keep their type defaults
    ''' of 0 and False. LoadProperty runs no rules and no CheckRules call follows, so OptionsChange
    ''' does not run during construction.
    ''' </summary>
    Public Sub New()
      LoadProperty(_SortByProperty, ReorderReportSortOrder.Code)
      LoadProperty(_GroupsProperty, "-2")
      LoadProperty(_SortCodesProperty, "-2")
      LoadProperty(_ProductsProperty, "-2")
      LoadProperty(_LocationsProperty, "-2")
      LoadProperty(_OptionsProperty, ReorderReportOptions.AllItems)
    End Sub

    ''' <summary>
    ''' Decides whether a property may be written. When IsSerialized is set, the answer is True for
    ''' every property before any other check. Otherwise Quantity is read-only unless Options is
    ''' BelowMonthsStock. All other properties, and Quantity under that option, fall through to the
    ''' base check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If Me.IsSerialized Then Return True

      If Options <> ReorderReportOptions.BelowMonthsStock AndAlso
        propertyName.Equals(_QuantityProperty.Name) Then
        Return False
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function


#End Region

#Region " BusinessBase Overrides and Shared "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      With ValidationRules

        ' Attaching the rule to _OptionsProperty makes it run each time Options is set through
        ' SetProperty.
        .AddRule(Of ReorderReportPlatform)(AddressOf OptionsChange,
        _OptionsProperty)
      End With

    End Sub

    ''' <summary>
    ''' Clears the dependent fields when Options is anything other than BelowMonthsStock. For
    ''' example, switching from BelowMonthsStock with Quantity 5 to ShortagesOnly sets Quantity back
    ''' to 0 and IncludeInactiveProducts to False. LoadProperty is used so the reset triggers no
    ''' further rules. The rule always returns True, so it never marks the object invalid.
    ''' </summary>
    Private Shared Function OptionsChange(target As ReorderReportPlatform,
                                    e As RuleArgs) As Boolean
      If target.Options <> ReorderReportOptions.BelowMonthsStock Then
        ' reset the quantity
        target.LoadProperty(_QuantityProperty, 0)
        target.LoadProperty(_IncludeInactiveProductsProperty, False)
      End If

      Return True
    End Function

#End Region

    ''' <summary>
    ''' Opens a platform connection and loads the Company and Reorder result sets, in that order,
    ''' from [rpt].[InventoryReorder].
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet

      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using command = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[InventoryReorder]")
          command.Parameters.AddTableParameter("@ProductId", Products)
          command.Parameters.AddTableParameter("@GroupId", Groups)
          command.Parameters.AddTableParameter("@SortCodeId", SortCodes)
          command.Parameters.AddTableParameter("@LocationId", Locations)
          command.Parameters.AddWithValue("@IncludeInactiveProducts", IncludeInactiveProducts)
          ' The window covers the three months up to the user's system date. AddMonths clamps the
          ' day to the target month's length, so the 31st going back to a 30-day month lands on
          ' the 30th.
          command.Parameters.AddWithValue("@StartDate", UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
          command.Parameters.AddWithValue("@EndDate", UserDefaultManager.GetManager.CM.SystemDate)
          command.Parameters.AddWithValue("@Option", Options)
          command.Parameters.AddWithValue("@Quantity", Quantity)

          Return LoadDataSet(command, {"Company", "Reorder"})
        End Using
      End Using

    End Function

  End Class

End Namespace
