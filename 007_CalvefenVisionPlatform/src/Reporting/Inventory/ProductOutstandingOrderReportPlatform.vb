' Holds the filter, grouping and date-range choices for the outstanding orders report and turns
' them into a DataSet. The StartDate, EndDate and PeriodChoice properties implement IDateRange.
' The shared financial date-range rules link the period choice to the two dates. CanWriteProperty
' locks both dates unless the period is Custom, and UpdatePeriodChoice bypasses property checks so
' the rules can still fill in the dates. The constructor seeds every value and runs the period
' rule before the full validation pass. GetReportData passes the id lists, the date type and the
' range to [rpt].[ProductOutstandingOrders].
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Inventory

	''' <summary>
	''' Product Outstanding Order report object.
	''' </summary>
	<Serializable()> _
	Public Class ProductOutstandingOrderReportPlatform
		Inherits ReportingBusinessBase(Of ProductOutstandingOrderReportPlatform)
		Implements IDateRange

#Region " Business Properties & Methods "

#Region " Enums "

		Public Enum OutstandingOrderListDateType

			OrderDate = 1
			DeliveryDate = 2

		End Enum

		''' <summary>
		''' None (0) is the starting grouping set by the constructor.
		''' </summary>
		Public Enum ProductOutstandingOrderReportGroupBy
			None = 0
			Group = 1
			SortCode = 2
		End Enum

		''' <summary>
		''' Values here start at 0, and ProductCode is loaded as the starting sort.
		''' </summary>
		Public Enum ProductOutstandingOrderReportSortOrder
			ProductCode = 0
			ProductDescription = 1
		End Enum

#End Region

#Region " Business Properties "

		Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Products)
		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[Product] WHERE [ProductId] IN ({0});SELECT @Output")> _
		Public Property Products() As String
			Get
				Return (GetProperty(_ProductsProperty))
			End Get
			Set
				SetProperty(_ProductsProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Locations)
		''' <summary>
		''' Location codes use the same COALESCE join as the other lists and sit at position 6,
		''' between groups (5) and sort codes (7).
		''' </summary>
		<ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6,
			  "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [ic].[Location] WHERE [LocationId] IN ({0});SELECT @Output")> _
		Public Property Locations() As String
			Get
				Return (GetProperty(_LocationsProperty))
			End Get
			Set
				SetProperty(_LocationsProperty, value)
			End Set
		End Property

#Region " Date Range "

		''' <summary>
		''' The date properties have no ReportParameter attribute. They are reached through
		''' IDateRange, and CanWriteProperty gates edits to them.
		''' </summary>
		Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
		Public Property StartDate() As DateTime Implements IDateRange.StartDate
			Get
				Return GetProperty(_StartDateProperty)
			End Get
			Set
				SetProperty(_StartDateProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
		Public Property EndDate() As DateTime Implements IDateRange.EndDate
			Get
				Return GetProperty(_EndDateProperty)
			End Get
			Set
				SetProperty(_EndDateProperty, value)
			End Set
		End Property

		''' <summary>
		''' The period choice drives the date rules. Any value other than Custom makes StartDate and
		''' EndDate read-only.
		''' </summary>
		Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of Core.Enumerations.FinancialPeriodAndDateChoice) = RegisterProperty(Of Core.Enumerations.FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
		Public Property PeriodChoice() As Core.Enumerations.FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
			Get
				Return GetProperty(_PeriodChoiceProperty)
			End Get
			Set
				SetProperty(_PeriodChoiceProperty, value)
			End Set
		End Property

#End Region

		Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
		''' <summary>
		''' Required marks the group list as needing a value. The constructor preloads it, so the
		''' rule passes at the start.
		''' </summary>
		<Required(), ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5,
				"DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});SELECT @Output")> _
		Public Property Groups() As String
			Get
				Return (GetProperty(_GroupsProperty))
			End Get
			Set
				SetProperty(_GroupsProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
		<Required(), ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7,
				"DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
		Public Property SortCodes() As String
			Get
				Return (GetProperty(_SortCodesProperty))
			End Get
			Set
				SetProperty(_SortCodesProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _DateTypeProperty As PropertyInfo(Of OutstandingOrderListDateType) = RegisterProperty(Of OutstandingOrderListDateType)(Function(c) c.DateType)
		<ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Filtering, GetType(OutstandingOrderListDateType), 0, "")> _
		Public Property DateType() As OutstandingOrderListDateType
			Get
				Return GetProperty(_DateTypeProperty)
			End Get
			Set
				SetProperty(_DateTypeProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _SortByProperty As PropertyInfo(Of ProductOutstandingOrderReportSortOrder) = RegisterProperty(Of ProductOutstandingOrderReportSortOrder)(Function(c) c.SortBy)
		<ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ProductOutstandingOrderReportSortOrder), 1, "")> _
		Public Property SortBy() As ProductOutstandingOrderReportSortOrder
			Get
				Return (GetProperty(_SortByProperty))
			End Get
			Set
				SetProperty(_SortByProperty, value)
			End Set
		End Property

		Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of ProductOutstandingOrderReportGroupBy) = RegisterProperty(Of ProductOutstandingOrderReportGroupBy)(Function(c) c.GroupBy)
		<ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ProductOutstandingOrderReportGroupBy), 0, "")> _
		Public Property GroupBy() As ProductOutstandingOrderReportGroupBy
			Get
				Return (GetProperty(_GroupByProperty))
			End Get
			Set
				SetProperty(_GroupByProperty, value)
			End Set
		End Property

#End Region

#Region " Factory Methods "

		Protected Overrides Sub AddBusinessRules()
			MyBase.AddBusinessRules()

			' Registers the shared financial date-range rules over the start, end and period
			' properties. UpdatePeriodChoice is given as the handler for period choice changes.
			CommonRules.AddFinancialDateRangeRules(Of ProductOutstandingOrderReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)

		End Sub

		''' <summary>
		''' The call runs inside BypassPropertyChecks, so the rule can write StartDate and EndDate
		''' while CanWriteProperty refuses them for any non-Custom period. Without the bypass, a
		''' period change could not update the dates. The shared helper's Boolean result is returned
		''' as the rule outcome.
		''' </summary>
		Private Shared Function UpdatePeriodChoice(target As ProductOutstandingOrderReportPlatform, e As Csla.Validation.RuleArgs) As Boolean
			Using (target.BypassPropertyChecks)
				Return (CommonRules.FinancialPeriodAndDateChoiceChange(target, e))
			End Using
		End Function

		Public Shared Function GetReport(defaultTemplate As String) As ProductOutstandingOrderReportPlatform

			Return GetObject("Outstanding Orders", defaultTemplate)

		End Function

#End Region

#End Region

#Region " CanWrite "

		''' <summary>
		''' While the object is serialized, every property stays writable so its state can be
		''' restored. Otherwise the two dates are writable only under Custom. For example, with
		''' CurrentPeriod a StartDate edit returns False, while with Custom the decision passes to
		''' the base class. All other properties go straight to the base check.
		''' </summary>
		Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
			If (IsSerialized) Then
				Return True
			Else
				If (propertyName.Equals(_StartDateProperty.Name) OrElse propertyName.Equals(_EndDateProperty.Name)) AndAlso PeriodChoice <> Core.Enumerations.FinancialPeriodAndDateChoice.Custom Then Return False
			End If
			Return (MyBase.CanWriteProperty(propertyName))
		End Function

#End Region

#Region " Constructors "

		Public Sub New()

			LoadProperty(_ProductsProperty, "-2")
			LoadProperty(_SortCodesProperty, "-2")
			LoadProperty(_LocationsProperty, "-2")
			LoadProperty(_GroupsProperty, "-2")
			LoadProperty(_SortByProperty, ProductOutstandingOrderReportSortOrder.ProductCode)
			LoadProperty(_GroupByProperty, ProductOutstandingOrderReportGroupBy.None)

			' CurrentPeriod is the starting period, so both dates begin locked.
			LoadProperty(_PeriodChoiceProperty, Core.Enumerations.FinancialPeriodAndDateChoice.CurrentPeriod)
			LoadProperty(Of OutstandingOrderListDateType)(_DateTypeProperty, OutstandingOrderListDateType.OrderDate)

			' Runs only the rules attached to PeriodChoice first, so anything they derive from
			' CurrentPeriod is in place before the full pass below checks every rule.
			ValidationRules.CheckRules(_PeriodChoiceProperty)
			ValidationRules.CheckRules()

		End Sub

#End Region

#Region " Reporting Overrides "

		Public Overrides Function GetReportData() As DataSet

			' The manager and command are disposed when the method returns, including on an
			' exception.
			Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using command = ConnectionManager.CreateReportCommand(manager.Connection, "[rpt].[ProductOutstandingOrders]")
					command.Parameters.AddTableParameter("@ProductId", Products)
					command.Parameters.AddTableParameter("@GroupId", Groups)
					command.Parameters.AddTableParameter("@LocationId", Locations)
					command.Parameters.AddTableParameter("@SortCodeId", SortCodes)
					' The enum is sent through AddWithValue, which infers the parameter type from
					' the enum's underlying integer type.
					command.Parameters.AddWithValue("@DateType", DateType)
					command.Parameters.AddWithValue("@StartDate", StartDate)
					' The dates are sent as whatever the period rules or the user last set, so
					' under a non-Custom period they are the rule-derived bounds.
					command.Parameters.AddWithValue("@EndDate", EndDate)

					' The result sets are loaded under the names Company, Products and OrderLines,
					' in that order.
					Return LoadDataSet(command, New String() {"Company", "Products", "OrderLines"})
				End Using
			End Using

		End Function

#End Region

	End Class

End Namespace
