' Defines the parameters for a sales-by-product report and fetches its data. The parameters cover
' sorting and grouping choices, a financial period or custom date range, seven id-list filters for
' products, locations and customers, and a delivery-customer flag. Each value is a registered CSLA
' managed property, and its ReportParameter attribute names an editor control, a category and a
' position. The filters also carry a query that turns the chosen ids into a comma-separated list
' of codes. The constructor loads defaults and runs validation, the date range rules tie the dates
' to the period choice, and GetReportData sends the values to [rpt].[SalesByProduct] and returns a
' DataSet.
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Csla.Security
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.DataPortal
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Resources
Imports Calvefen.Vision.Platform.Core.Permission
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Core.Attributes
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Reporting.Debtors

    ''' <summary>
    ''' Marked serializable, as CSLA business objects must be to pass across the data portal;
    ''' implementing IDateRange exposes PeriodChoice, StartDate and EndDate to code that works with
    ''' any date-range object.
    ''' </summary>
    <Serializable()> _
    Public Class SalesByProductReportPlatform : Inherits ReportingBusinessBase(Of SalesByProductReportPlatform) : Implements IDateRange

        ''' <summary>
        ''' Sort key for customers; Code is the value the constructor loads.
        ''' </summary>
        Public Enum SalesByProductReportCustomerSortOrder
            Code
            Name
        End Enum

        ''' <summary>
        ''' Sort key for products; Code is the value the constructor loads.
        ''' </summary>
        Public Enum SalesByProductReportProductSortOrder
            Code
            Name
        End Enum

        ''' <summary>
        ''' Grouping choice, with None as the constructor default; Group is bracketed because it is
        ''' a reserved word in Visual Basic.
        ''' </summary>
        Public Enum SalesByProductReportGroupBy
            None
            [Group]
            SortCode
        End Enum

#Region " Properties "

        ''' <summary>
        ''' Each property pairs a shared PropertyInfo, registered once per type through a lambda
        ''' naming the property, with accessors that go through GetProperty and SetProperty so CSLA
        ''' applies its authorization, rule and change-tracking handling.
        ''' </summary>
        Private Shared ReadOnly _CustomerSortByProperty As PropertyInfo(Of SalesByProductReportCustomerSortOrder) = RegisterProperty(Of SalesByProductReportCustomerSortOrder)(Function(c) c.CustomerSortBy)
        ''' <summary>
        ''' The three sorting parameters take positions 0, 1 and 2 and carry an empty query string,
        ''' unlike the id-list filters, whose positions run from 3 to 10 with the delivery flag.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(SalesByProductReportCustomerSortOrder), 0, "")>
        Public Property CustomerSortBy As SalesByProductReportCustomerSortOrder
            Get
                Return GetProperty(_CustomerSortByProperty)
            End Get
            Set(value As SalesByProductReportCustomerSortOrder)
                SetProperty(_CustomerSortByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductSortByProperty As PropertyInfo(Of SalesByProductReportProductSortOrder) = RegisterProperty(Of SalesByProductReportProductSortOrder)(Function(c) c.ProductSortBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(SalesByProductReportProductSortOrder), 1, "")>
        Public Property ProductSortBy As SalesByProductReportProductSortOrder
            Get
                Return GetProperty(_ProductSortByProperty)
            End Get
            Set(value As SalesByProductReportProductSortOrder)
                SetProperty(_ProductSortByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of SalesByProductReportGroupBy) = RegisterProperty(Of SalesByProductReportGroupBy)(Function(c) c.GroupBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(SalesByProductReportGroupBy), 2, "")>
        Public Property GroupBy As SalesByProductReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(value As SalesByProductReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Protected rather than Private, unlike the other fields; it is passed to the date range
        ''' rules together with the start and end date fields.
        ''' </summary>
        Protected Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The date properties have no ReportParameter attribute and are not loaded by the
        ''' constructor, so until a rule or caller sets them they hold the default Date value.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Locations)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit", ParameterControlCategory.Filtering, _
        3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [ic].[Location] WHERE [LocationId] IN ({0});SELECT @Output")> _
        Public Property Locations As String
            Get
                Return GetProperty(_LocationsProperty)
            End Get
            Set(value As String)
                SetProperty(_LocationsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Products)
        ''' <summary>
        ''' Same code-list query as Locations, run against [ic].[Product]; the later filters repeat
        ''' it for their own tables, with both sort-code filters reading [cm].[SortCode].
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, _
        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[Product] WHERE [ProductId] IN ({0});SELECT @Output")> _
        Public Property Products As String
            Get
                Return GetProperty(_ProductsProperty)
            End Get
            Set(value As String)
                SetProperty(_ProductsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductGroups)
        ''' <summary>
        ''' Marked Required, as are ProductSortCodes, CustomerGroups and CustomerSortCodes, while
        ''' Products, Locations and Customers are not.
        ''' </summary>
        <Required, ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, _
        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});SELECT @Output")> _
        Public Property ProductGroups As String
            Get
                Return GetProperty(_ProductGroupsProperty)
            End Get
            Set(value As String)
                SetProperty(_ProductGroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductSortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductSortCodes)
        <Required, ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, _
        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        Public Property ProductSortCodes As String
            Get
                Return GetProperty(_ProductSortCodesProperty)
            End Get
            Set(value As String)
                SetProperty(_ProductSortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, _
        7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")> _
        Public Property Customers As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get
            Set(value As String)
                SetProperty(_CustomersProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomerGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerGroups)
        <Required, ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, _
        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output")> _
        Public Property CustomerGroups As String
            Get
                Return GetProperty(_CustomerGroupsProperty)
            End Get
            Set(value As String)
                SetProperty(_CustomerGroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomerSortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerSortCodes)
        <Required, ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, _
        9, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        Public Property CustomerSortCodes As String
            Get
                Return GetProperty(_CustomerSortCodesProperty)
            End Get
            Set(value As String)
                SetProperty(_CustomerSortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _UseDeliveryCustomerProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseDeliveryCustomer)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 10, "")>
        Public Property UseDeliveryCustomer As Boolean
            Get
                Return GetProperty(_UseDeliveryCustomerProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_UseDeliveryCustomerProperty, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Adds one restriction to the base write check: the two date properties are read-only
        ''' unless a custom range is chosen.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' While IsSerialized is true every property is writable, so both the date restriction
            ' and the base check are skipped.
            If IsSerialized Then Return True

            ' Example: with PeriodChoice at CurrentPeriod, the constructor default, a write to
            ' StartDate or EndDate gets False here, and only Custom lets such a write reach the
            ' base check.
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            With ValidationRules
                ' Registers the shared financial date range rules over the start, end and period
                ' properties, with UpdatePeriodChoice as the method the helper calls; the With
                ' block adds nothing beyond the ValidationRules argument.
                CommonRules.AddFinancialDateRangeRules(Of SalesByProductReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
            End With
        End Sub

        ''' <summary>
        ''' Rule method handed to the date range rules; it returns the shared helper's result as the
        ''' rule outcome.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(target As SalesByProductReportPlatform, e As Csla.Validation.RuleArgs) As Boolean
            ' BypassPropertyChecks lifts the checks SetProperty makes, so the helper can change
            ' dates that CanWriteProperty blocks while PeriodChoice is not Custom.
            Using (target.BypassPropertyChecks)
                Return (CommonRules.FinancialPeriodAndDateChoiceChange(target, e))
            End Using
        End Function


#Region " Factory Methods "


        ''' <summary>
        ''' Builds the report through the base GetObject, passing the fixed report title and the
        ''' caller's template name.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As SalesByProductReportPlatform
            Return GetObject("Sales by Product", defaultTemplate)
        End Function

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Defaults are set with LoadProperty, which skips authorization and rules, so
        ''' CanWriteProperty cannot refuse them and no rule fires until validation runs below.
        ''' </summary>
        Public Sub New()
            ' Every id-list filter starts at the same "-2" value.
            LoadProperty(_ProductsProperty, "-2")
            LoadProperty(_ProductSortCodesProperty, "-2")
            LoadProperty(_ProductGroupsProperty, "-2")
            LoadProperty(_LocationsProperty, "-2")
            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_CustomerSortCodesProperty, "-2")
            LoadProperty(_CustomerGroupsProperty, "-2")
            LoadProperty(_CustomerSortByProperty, SalesByProductReportCustomerSortOrder.Code)
            LoadProperty(_ProductSortByProperty, SalesByProductReportProductSortOrder.Code)
            LoadProperty(_GroupByProperty, SalesByProductReportGroupBy.None)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            LoadProperty(_UseDeliveryCustomerProperty, False)
            ' PeriodChoice rules run first, so the date range rules see the CurrentPeriod default
            ' before CheckRules validates every property, including the Required filters.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ValidationRules.CheckRules()
        End Sub

#End Region

        ''' <summary>
        ''' Runs the report procedure on a platform connection with the current parameter values and
        ''' returns its result sets.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            ' Both Using blocks dispose the command and the connection manager even when the call
            ' throws.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[SalesByProduct]")
                    ' Each id-list string is sent through AddTableParameter under a procedure
                    ' parameter name, and the seven names must match those [rpt].[SalesByProduct]
                    ' declares.
                    cmd.Parameters.AddTableParameter("@ProductId", Products)
                    cmd.Parameters.AddTableParameter("@ProductGroupId", ProductGroups)
                    cmd.Parameters.AddTableParameter("@ProductSortCodeId", ProductSortCodes)

                    cmd.Parameters.AddTableParameter("@CustomerId", Customers)
                    cmd.Parameters.AddTableParameter("@CustomerGroupId", CustomerGroups)
                    cmd.Parameters.AddTableParameter("@CustomerSortCodeId", CustomerSortCodes)
                    cmd.Parameters.AddTableParameter("@LocationId", Locations)

                    ' Dates go as plain values, so they must already be set by the rules or, for a
                    ' Custom period, by the caller.
                    cmd.Parameters.AddWithValue("@StartDate", StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", EndDate)

                    cmd.Parameters.AddWithValue("@UseDeliveryCustomer", UseDeliveryCustomer)
                    ' LoadDataSet receives the table names "Company" and "Sales" along with the
                    ' command.
                    Return LoadDataSet(cmd, "Company", "Sales")
                End Using
            End Using
        End Function

    End Class


End Namespace
