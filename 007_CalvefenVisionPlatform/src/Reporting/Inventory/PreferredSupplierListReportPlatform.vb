' Holds the filter and sort choices for the preferred supplier report and turns them into a
' DataSet. Each choice is a registered CSLA property. Its ReportParameter attribute names the
' editor control, a category and a position, and may carry a query that turns the chosen ids back
' into readable codes. The constructor seeds every id list and the sort order, then runs
' validation. GetReport creates the object through the inherited GetObject, and GetReportData
' later sends the stored values to the [rpt].[PreferredSupplier] procedure.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Reporting.Inventory
Imports Calvefen.Vision.Platform.Validation


Namespace Reporting.Inventory

	''' <summary>
	''' Preferred Supplier List report object.
	''' </summary>
	<Serializable()> _
	Public Class PreferredSupplierListReportPlatform
		Inherits ReportingBusinessBase(Of PreferredSupplierListReportPlatform)

#Region " Business Properties & Methods "

#Region " Enums "

		''' <summary>
		''' Values start at 1, and the constructor picks ProductCode as the starting choice.
		''' </summary>
		Public Enum PreferredSupplierListReportSortOrder
			ProductDescription = 1
			ProductCode = 2
			SortCode = 3
			ProductGroup = 4
		End Enum

#End Region

#Region " Business Properties "

		Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Products)
		''' <summary>
		''' The attribute gives the editor type, the Filtering category, position 4 and a display
		''' query. The query's IN ({0}) slot takes the chosen ids. Because COALESCE starts from
		''' NULL, the first code gets no leading comma, so codes A then B give "A,B" in an
		''' NVARCHAR(255).
		''' </summary>
		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[Product] WHERE [ProductId] IN ({0});SELECT @Output")> _
		Public Property Products() As String
			Get
				Return (GetProperty(_ProductsProperty))
			End Get
			Set
				SetProperty(_ProductsProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _ProductGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductGroups)
		''' <summary>
		''' Required marks the group list as needing a value. The constructor preloads it, so it
		''' starts filled in. It sits at position 5, after products.
		''' </summary>
		<Required(), ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5,
				"DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});SELECT @Output")> _
		Public Property ProductGroups() As String
			Get
				Return GetProperty(_ProductGroupsProperty)
			End Get
			Set
				SetProperty(_ProductGroupsProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _ProductSortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductSortCodes)
		<Required(), ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6,
				"DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
		Public Property ProductSortCodes() As String
			Get
				Return GetProperty(_ProductSortCodesProperty)
			End Get
			Set(value As String)
				SetProperty(_ProductSortCodesProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _SortByProperty As PropertyInfo(Of PreferredSupplierListReportSortOrder) = RegisterProperty(Of PreferredSupplierListReportSortOrder)(Function(c) c.SortBy)
		''' <summary>
		''' The enum type is handed to the lookup editor so it can list the members. It sits at
		''' position 0 in the Sorting category and has no display query.
		''' </summary>
		<ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(PreferredSupplierListReportSortOrder), 0, "")> _
		Public Property SortBy() As PreferredSupplierListReportSortOrder
			Get
				Return GetProperty(_SortByProperty)
			End Get
			Set
				SetProperty(_SortByProperty, value)
			End Set
		End Property

		''' <summary>
		''' This flag is never loaded in the constructor, so it starts at the Boolean default,
		''' False, and appears as a check box at position 7.
		''' </summary>
		Public Shared ReadOnly _ShowOnlyProductsWithSuppliersProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowOnlyProductsWithSuppliers)
		<ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 7, "")>
		Public Property ShowOnlyProductsWithSuppliers As Boolean
			Get
				Return GetProperty(_ShowOnlyProductsWithSuppliersProperty)
			End Get
			Set(value As Boolean)
				SetProperty(_ShowOnlyProductsWithSuppliersProperty, value)
			End Set
		End Property

#End Region

#Region " Factory Methods "

		''' <summary>
		''' The report name "Preferred Suppliers" and the caller's template are passed straight to
		''' the inherited GetObject.
		''' </summary>
		Public Shared Function GetReport(defaultTemplate As String) As PreferredSupplierListReportPlatform

			Return GetObject("Preferred Suppliers", defaultTemplate)

		End Function

#End Region

#End Region

#Region " Constructors "

		Public Sub New()

			' LoadProperty stores these starting values without running property rules, so
			' validation is deferred to the single CheckRules call below.
			LoadProperty(_ProductsProperty, "-2")
			LoadProperty(_ProductSortCodesProperty, "-2")
			LoadProperty(_ProductGroupsProperty, "-2")
			LoadProperty(_SortByProperty, PreferredSupplierListReportSortOrder.ProductCode)

			' Runs every rule once so the broken-rule state matches the seeded values before any
			' editing.
			ValidationRules.CheckRules()

		End Sub

#End Region

#Region " Reporting Overrides "

		''' <summary>
		''' Both the manager and the command are disposed when the method returns, including on an
		''' exception.
		''' </summary>
		Public Overrides Function GetReportData() As DataSet

			Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using command = ConnectionManager.CreateReportCommand(manager.Connection, "[rpt].[PreferredSupplier]")
					' Each comma-style id list is sent as a table parameter by the
					' AddTableParameter extension, in the same shape the editors store it.
					command.Parameters.AddTableParameter("@ProductId", Products)
					command.Parameters.AddTableParameter("@ProductGroupId", ProductGroups)
					command.Parameters.AddTableParameter("@ProductSortCodeId", ProductSortCodes)
					' The flag is sent as a plain value, so False (the default) passes that
					' setting straight to the procedure.
					command.Parameters.AddWithValue("@ShowOnlyProductsWithSuppliers", ShowOnlyProductsWithSuppliers)

					' The procedure's result sets are loaded under the names Company, Product and
					' Supplier, in that order.
					Return (LoadDataSet(command, New String() {"Company", "Product", "Supplier"}))
				End Using
			End Using

		End Function

#End Region

	End Class

End Namespace
