' Holds the parameters of the sales-by-customer report as a CSLA business object and turns them
' into one stored procedure call that returns a DataSet. Seven filter properties are
' comma-separated id strings that the reporting tools edit through checked lists. PeriodChoice,
' StartDate and EndDate form a date range kept in step by shared financial date rules. The
' constructor seeds every value without triggering rules, then forces validation so a new object
' starts already checked. GetReport builds an instance through the base GetObject, GetReportData
' passes the current values to [rpt].[SalesByCustomer], and CanWriteProperty locks both dates
' unless the period choice is Custom.
Imports System.Transactions
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Reporting.Inventory
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Inventory

    ''' <summary>
    ''' IDateRange is implemented by PeriodChoice, StartDate and EndDate, the same three properties
    ''' the shared date range rules are registered against in AddBusinessRules.
    ''' </summary>
    <Serializable()> _
    Public Class SalesByCustomerReportPlatform
        Inherits ReportingBusinessBase(Of SalesByCustomerReportPlatform)
        Implements Platform.Validation.IDateRange

#Region " Enumerations "

        ''' <summary>
        ''' Code is 1 and Description takes 2 by implicit increment; the constructor defaults SortBy
        ''' to Code.
        ''' </summary>
        Public Enum SalesByCustomerReportSortOrder
            Code = 1
            Description
        End Enum

        ''' <summary>
        ''' None is 0, Group is 1 and SortCode takes 2; Group is bracketed because it is a keyword
        ''' in Visual Basic query syntax, and the brackets keep the member name as plain Group.
        ''' </summary>
        Public Enum SalesByCustomerReportGroupBy
            None = 0
            [Group] = 1
            SortCode
        End Enum

#End Region

#Region " Constructor "

        ''' <summary>
        ''' LoadProperty stores each value without authorization checks, rule runs or change
        ''' notification, so none of these defaults marks the object dirty or fires a rule; every
        ''' filter string receives the same seed value.
        ''' </summary>
        Public Sub New()
            ' Load the defaults for the complex parameters
            LoadProperty(_ProductsProperty, "-2")
            LoadProperty(_ProductSortCodesProperty, "-2")
            LoadProperty(_ProductGroupsProperty, "-2")
            LoadProperty(_LocationsProperty, "-2")
            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_CustomerSortCodesProperty, "-2")
            LoadProperty(_CustomerGroupsProperty, "-2")

            ' Load other default values
            LoadProperty(_SortByProperty, SalesByCustomerReportSortOrder.Code)
            LoadProperty(_GroupByProperty, SalesByCustomerReportGroupBy.None)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            LoadProperty(_UseDeliveryCustomerProperty, False)

            ' Force date range validation checks
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ' The full pass follows the PeriodChoice pass, so the Required filters and the date
            ' rules all report their state on the new object before any caller edits it.
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' The base rules are added first so inherited rules stay registered; the shared helper
        ''' then links the two date properties to PeriodChoice and receives UpdatePeriodChoice as
        ''' the routine to run when the period changes.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                ' Add inter-property rules
                Platform.Validation.CommonRules.AddFinancialDateRangeRules(Of SalesByCustomerReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
            End With
        End Sub

        ''' <summary>
        ''' Runs as a rule callback and returns the shared routine's Boolean as the rule result. If
        ''' that routine writes StartDate or EndDate, the bypass is what allows it while
        ''' PeriodChoice is not Custom, because CanWriteProperty would otherwise refuse those
        ''' writes.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As SalesByCustomerReportPlatform, ByVal e As RuleArgs) As Boolean
            ' Bypass checks since this is an implied change, not an explicit user or code change
            Using target.BypassPropertyChecks
                ' The Using block ends the bypass as soon as the shared routine returns or throws,
                ' so later setter calls are checked again.
                Return Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

#End Region

#Region " Properties "

        ''' <summary>
        ''' The lambda lets RegisterProperty take the property name from SortBy itself, so renaming
        ''' the property keeps the registration in step.
        ''' </summary>
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of SalesByCustomerReportSortOrder) = RegisterProperty(Of SalesByCustomerReportSortOrder)(Function(c) c.SortBy)
        ''' <summary>
        ''' The enumeration editor is given the enum type so it can list Code and Description in the
        ''' Sorting category.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(SalesByCustomerReportSortOrder), 0, "")> _
        Public Property SortBy() As SalesByCustomerReportSortOrder
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(value As SalesByCustomerReportSortOrder)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of SalesByCustomerReportGroupBy) = RegisterProperty(Of SalesByCustomerReportGroupBy)(Function(c) c.GroupBy)
        ''' <summary>
        ''' Same editor as SortBy, but listing None, Group and SortCode.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(SalesByCustomerReportGroupBy), 1, "")> _
        Public Property GroupBy() As SalesByCustomerReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(value As SalesByCustomerReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Protected rather than private, so derived types and the rule setup can reach this
        ''' PropertyInfo.
        ''' </summary>
        Protected Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements Platform.Validation.IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writes through the setter are refused by CanWriteProperty unless PeriodChoice is Custom.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate() As Date Implements Platform.Validation.IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Shares the same write lock as StartDate and is checked together with it by the date
        ''' range rules.
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate() As Date Implements Platform.Validation.IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        ' This string is used to define the current property as a checked list to be used by reporting tools
        Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Locations)
        ''' <summary>
        ''' The last argument is a SQL template whose {0} receives the comma-separated ids; with
        ''' Locations set to "3,7" the query joins the Code values of locations 3 and 7 with commas
        ''' into one display string.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [ic].[Location] WHERE [LocationId] IN ({0});SELECT @Output")> _
        Public Property Locations() As String
            Get
                Return GetProperty(_LocationsProperty)
            End Get
            Set(value As String)
                SetProperty(_LocationsProperty, value)
            End Set
        End Property

        ' This string is used to define the current property as a checked list to be used by reporting tools
        Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Products)
        ''' <summary>
        ''' Same template pattern as Locations, reading codes from [ic].[Product] for the ids in
        ''' Products.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[Product] WHERE [ProductId] IN ({0});SELECT @Output")> _
        Public Property Products() As String
            Get
                Return GetProperty(_ProductsProperty)
            End Get
            Set(value As String)
                SetProperty(_ProductsProperty, value)
            End Set
        End Property

        ' This string is used to define the current property as a checked list to be used by reporting tools
        Private Shared ReadOnly _ProductGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductGroups)
        ''' <summary>
        ''' Required marks this filter as one that must hold a value; Products, Customers and
        ''' Locations carry no such mark.
        ''' </summary>
        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});SELECT @Output")> _
        Public Property ProductGroups() As String
            Get
                Return GetProperty(_ProductGroupsProperty)
            End Get
            Set(value As String)
                SetProperty(_ProductGroupsProperty, value)
            End Set
        End Property

        ' This string is used to define the current property as a checked list to be used by reporting tools
        Private Shared ReadOnly _ProductSortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductSortCodes)
        ''' <summary>
        ''' Product and customer sort codes both read their display codes from [cm].[SortCode]; only
        ''' the property holding the ids differs.
        ''' </summary>
        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        Public Property ProductSortCodes() As String
            Get
                Return GetProperty(_ProductSortCodesProperty)
            End Get
            Set(value As String)
                SetProperty(_ProductSortCodesProperty, value)
            End Set
        End Property

        ' This string is used to define the current property as a checked list to be used by reporting tools
        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")> _
        Public Property Customers() As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get
            Set(value As String)
                SetProperty(_CustomersProperty, value)
            End Set
        End Property

        ' This string is used to define the current property as a checked list to be used by reporting tools
        Private Shared ReadOnly _CustomerGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerGroups)
        ''' <summary>
        ''' Required like the product group filter; display codes come from [dr].[CustomerGroup].
        ''' </summary>
        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output")> _
        Public Property CustomerGroups() As String
            Get
                Return GetProperty(_CustomerGroupsProperty)
            End Get
            Set(value As String)
                SetProperty(_CustomerGroupsProperty, value)
            End Set
        End Property

        ' This string is used to define the current property as a checked list to be used by reporting tools
        Private Shared ReadOnly _CustomerSortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerSortCodes)
        ''' <summary>
        ''' Uses the same [cm].[SortCode] lookup as ProductSortCodes, so the two editors show codes
        ''' from one table.
        ''' </summary>
        <Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 9, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        Public Property CustomerSortCodes() As String
            Get
                Return GetProperty(_CustomerSortCodesProperty)
            End Get
            Set(value As String)
                SetProperty(_CustomerSortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _UseDeliveryCustomerProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.UseDeliveryCustomer)
        ''' <summary>
        ''' A plain check box with no SQL template, since the value is a Boolean and needs no code
        ''' lookup for display.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 10, "")> _
        Public Property UseDeliveryCustomer() As Boolean
            Get
                Return GetProperty(_UseDeliveryCustomerProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_UseDeliveryCustomerProperty, value)
            End Set
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Governs every property write that goes through the checked setters; the constructor's
        ''' LoadProperty calls and UpdatePeriodChoice's bypassed writes do not pass through here.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' While the object is being serialized every property counts as writable, so the two
            ' dates keep their values whatever PeriodChoice holds.
            If Me.IsSerialized Then
                Return True

            Else
                ' Only the two date properties get the extra test; for example, with PeriodChoice
                ' at CurrentPeriod a StartDate write returns False here, while with Custom the
                ' decision falls to the base class.
                If propertyName = _StartDateProperty.Name OrElse _
                  propertyName = _EndDateProperty.Name Then
                    ' Allow changes if custom period choice is in place only
                    If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then Return False
                End If

                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' The literal report name and the caller's template are passed to the base GetObject,
        ''' which builds and returns the instance.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As SalesByCustomerReportPlatform
            Return GetObject("Sales by Customer", defaultTemplate)
        End Function

        ''' <summary>
        ''' Reads the current property values, so validation and any rule-driven date changes must
        ''' already be complete when this is called.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            ' Execute the command
            Using MgrCompany = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' Both Using blocks dispose the command and the company manager even if execution
                ' throws.
                Using CmdGetData = ConnectionManager.CreateReportCommand(MgrCompany.Connection, "[rpt].[SalesByCustomer]")
                    ' Each filter goes in as a table parameter built from its comma-separated id
                    ' string.
                    CmdGetData.Parameters.AddTableParameter("@ProductId", Me.Products)
                    CmdGetData.Parameters.AddTableParameter("@ProductGroupId", Me.ProductGroups)
                    CmdGetData.Parameters.AddTableParameter("@ProductSortCodeId", Me.ProductSortCodes)
                    CmdGetData.Parameters.AddTableParameter("@CustomerId", Me.Customers)
                    CmdGetData.Parameters.AddTableParameter("@CustomerGroupId", Me.CustomerGroups)
                    CmdGetData.Parameters.AddTableParameter("@CustomerSortCodeId", Me.CustomerSortCodes)
                    CmdGetData.Parameters.AddTableParameter("@LocationId", Me.Locations)
                    ' The dates travel as scalar values, whether they came from a financial period
                    ' or a Custom choice.
                    CmdGetData.Parameters.AddWithValue("@StartDate", Me.StartDate)
                    CmdGetData.Parameters.AddWithValue("@EndDate", Me.EndDate)
                    ' After this flag, the three names passed to LoadDataSet label the result
                    ' tables as Company, Products and Transactions.
                    CmdGetData.Parameters.AddWithValue("@UseDeliveryCustomer", Me.UseDeliveryCustomer)

                    ' Execute the command
                    Return LoadDataSet(CmdGetData, New String() {"Company", "Products", "Transactions"})
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
