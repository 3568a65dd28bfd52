' Collects the filters for a tracked inventory history report and turns them into one
' stored-procedure call. PeriodChoice governs the date range: AddBusinessRules registers shared
' financial date-range rules, and CanWriteProperty blocks direct edits to StartDate and EndDate
' unless the choice is Custom. The rule callback writes the dates with property checks bypassed,
' so the block only applies to ordinary edits. The constructor loads a default for every filter
' and then runs the rules, period choice first. GetReportData sends the dates, tracking kind and
' inactive flag as plain parameters, passes each id-list filter through AddTableParameter, and
' loads two named tables.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Inventory

    <Serializable()> _
    Public Class TrackedInventoryHistoryReportPlatform
        Inherits ReportingBusinessBase(Of TrackedInventoryHistoryReportPlatform)
        Implements IDateRange


#Region " Enumerations "

        Public Enum TrackedItemChoice
            SerialTrackedItemsOnly = 1
            LotTrackedItemsOnly = 2
            SerialAndLotTrackedItems = 3
        End Enum

        ''' <summary>
        ''' These are the choices offered through SortBy. The constructor starts at Code.
        ''' </summary>
        Public Enum TrackedInventoryHistoryReportSortOrder
            Code = 1
            Description = 2
        End Enum

#End Region

#Region " Properties "

        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of TrackedInventoryHistoryReportSortOrder) = RegisterProperty(Of TrackedInventoryHistoryReportSortOrder)(Function(c) c.SortBy)
        ''' <summary>
        ''' The attribute passes a control type name, puts the property in the Sorting category, and
        ''' supplies the enumeration type together with 0 and an empty lookup query.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", _
                         ParameterControlCategory.Sorting, _
                         GetType(TrackedInventoryHistoryReportSortOrder), 0, "")> _
        Public Property SortBy() As TrackedInventoryHistoryReportSortOrder
            Get
                Return MyBase.GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As TrackedInventoryHistoryReportSortOrder)
                MyBase.SetProperty(_SortByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Every financial date-range rule is registered against this property as well as the two
        ''' dates. Its value also decides, in CanWriteProperty, whether the dates may be edited
        ''' directly.
        ''' </summary>
        Protected Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return MyBase.GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                MyBase.SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate() As Date Implements IDateRange.StartDate
            Get
                Return MyBase.GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                MyBase.SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate() As Date Implements IDateRange.EndDate
            Get
                Return MyBase.GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                MyBase.SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TrackedChoice As PropertyInfo(Of TrackedItemChoice) = RegisterProperty(Of TrackedItemChoice)(Function(c) c.TrackedChoice)
        ''' <summary>
        ''' This is a Filtering parameter that uses the same enumeration control as SortBy. The
        ''' constructor starts it at SerialAndLotTrackedItems.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", _
                        ParameterControlCategory.Filtering, _
                        GetType(TrackedItemChoice), 3, "")> _
        Public Property TrackedChoice() As TrackedItemChoice
            Get
                Return MyBase.GetProperty(_TrackedChoice)
            End Get
            Set(ByVal value As TrackedItemChoice)
                MyBase.SetProperty(_TrackedChoice, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Products)
        ''' <summary>
        ''' The lookup query's {0} placeholder takes a list of ids. The query joins the matching
        ''' Code values into one comma-separated NVARCHAR(255) and selects it. For example, ids
        ''' whose codes are A and B give "A,B". The number after the category gives this filter's
        ''' position, 4 here, continuing through 14 on the later filters.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit", _
                        ParameterControlCategory.Filtering, 4, _
                        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[Product] WHERE [ProductId] IN ({0});SELECT @Output")> _
        Public Property Products() As String
            Get
                Return MyBase.GetProperty(_ProductsProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_ProductsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductGroups)
        ''' <summary>
        ''' ProductGroups carries Required, unlike Products. The constructor gives it the non-empty
        ''' value "-2", so it starts out filled.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", _
                        ParameterControlCategory.Filtering, 5, _
                        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});SELECT @Output")> _
        <Required()> _
        Public Property ProductGroups() As String
            Get
                Return MyBase.GetProperty(_ProductGroupsProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_ProductGroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductSortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductSortCodes)
        ''' <summary>
        ''' Product, supplier and customer sort codes all read [cm].[SortCode]. The three properties
        ''' differ only in their control and in the parameter each one feeds.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit", _
                        ParameterControlCategory.Filtering, 6, _
                        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        <Required()> _
        Public Property ProductSortCodes() As String
            Get
                Return MyBase.GetProperty(_ProductSortCodesProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_ProductSortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Locations)
        ''' <summary>
        ''' Locations uses the same comma-joining query against [ic].[Location]. It has no Required
        ''' attribute.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit", _
                        ParameterControlCategory.Filtering, 7, _
                        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [ic].[Location] WHERE [LocationId] IN ({0});SELECT @Output")> _
        Public Property Locations() As String
            Get
                Return MyBase.GetProperty(_LocationsProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_LocationsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8, "")> _
        Public Property IncludeInactive() As Boolean
            Get
                Return MyBase.GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                MyBase.SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SuppliersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suppliers)
        ''' <summary>
        ''' Suppliers uses the same comma-joining query against [cr].[Supplier] and, like Products
        ''' and Customers, is not marked Required.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierCheckedComboBoxEdit", _
                        ParameterControlCategory.Filtering, 9, _
                        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[Supplier] WHERE [SupplierId] IN ({0});SELECT @Output")> _
        Public Property Suppliers() As String
            Get
                Return MyBase.GetProperty(_SuppliersProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_SuppliersProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SupplierGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierGroups)
        ''' <summary>
        ''' SupplierGroups is marked Required and looks up codes in [cr].[SupplierGroup].
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierGroupCheckedComboBoxEdit", _
                        ParameterControlCategory.Filtering, 10, _
                        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[SupplierGroup] WHERE [SupplierGroupId] IN ({0});SELECT @Output")> _
        <Required()> _
        Public Property SupplierGroups() As String
            Get
                Return MyBase.GetProperty(_SupplierGroupsProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_SupplierGroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SupplierSortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierSortCodes)
        ''' <summary>
        ''' SupplierSortCodes is Required and reads the shared [cm].[SortCode] table, the same one
        ''' the product sort codes use.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierSortCodeCheckedComboBoxEdit", _
                        ParameterControlCategory.Filtering, 11, _
                        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        <Required()> _
        Public Property SupplierSortCodes() As String
            Get
                Return MyBase.GetProperty(_SupplierSortCodesProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_SupplierSortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
        ''' <summary>
        ''' Customers uses the same comma-joining query against [dr].[Customer] and carries no
        ''' Required attribute.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", _
                        ParameterControlCategory.Filtering, 12, _
                        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")> _
        Public Property Customers() As String
            Get
                Return MyBase.GetProperty(_CustomersProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_CustomersProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomerGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerGroups)
        ''' <summary>
        ''' CustomerGroups is Required and reads [dr].[CustomerGroup].
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", _
                        ParameterControlCategory.Filtering, 13, _
                        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output")> _
        <Required()> _
        Public Property CustomerGroups() As String
            Get
                Return MyBase.GetProperty(_CustomerGroupsProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_CustomerGroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomerSortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerSortCodes)
        ''' <summary>
        ''' CustomerSortCodes is the third Required filter on [cm].[SortCode] and the last parameter
        ''' in the sequence, at position 14.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", _
                        ParameterControlCategory.Filtering, 14, _
                        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        <Required()> _
        Public Property CustomerSortCodes() As String
            Get
                Return MyBase.GetProperty(_CustomerSortCodesProperty)
            End Get
            Set(ByVal value As String)
                MyBase.SetProperty(_CustomerSortCodesProperty, value)
            End Set
        End Property

#End Region

#Region " ReadOnly Properties "
#End Region

#Region " Methods "

#Region " Business Rules "

        ''' <summary>
        ''' This method decides editability per property. For example, with PeriodChoice at its
        ''' default CurrentPeriod, a request for StartDate returns False and the base is never
        ''' consulted. Once the choice is Custom, the base decides. Any other property always goes
        ''' to the base.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' While the base reports IsSerialized, every property counts as writable, so the
            ' period rule cannot block restoring state.
            If MyBase.IsSerialized Then Return True

            If propertyName = _StartDateProperty.Name OrElse
               propertyName = _EndDateProperty.Name Then
                ' Any choice other than Custom locks both dates.
                If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function


        Protected Overrides Sub AddBusinessRules()

            ' The base rules are added before this report's own.
            MyBase.AddBusinessRules()

            With ValidationRules
                ' The shared routine receives the ValidationRules object, the three PropertyInfo
                ' objects it ties together, and a delegate to UpdatePeriodChoice. The With block
                ' adds nothing, because ValidationRules is passed explicitly.
                Platform.Validation.CommonRules.AddFinancialDateRangeRules(Of TrackedInventoryHistoryReportPlatform) _
                                  (ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, _
                                   AddressOf UpdatePeriodChoice)
            End With

        End Sub

        ''' <summary>
        ''' This is the rule callback. BypassPropertyChecks lets the shared
        ''' FinancialPeriodAndDateChoiceChange routine write the dates even when CanWriteProperty
        ''' would refuse them. The Boolean it returns is passed back to CSLA as the rule's result,
        ''' and the bypass ends when the Using block exits, including on an exception.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As TrackedInventoryHistoryReportPlatform, _
                                                  ByVal e As Csla.Validation.RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

#End Region

#Region " Constructor "

        ''' <summary>
        ''' The constructor is public here, unlike the factory-only pattern in the
        ''' manufacture-return report. LoadProperty stores values without raising property checks,
        ''' so each default is set without firing rules one at a time.
        ''' </summary>
        Public Sub New()

            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            LoadProperty(_TrackedChoice, TrackedItemChoice.SerialAndLotTrackedItems)
            ' Each of the ten id-list filters starts as the same "-2" string. That string is
            ' exactly what AddTableParameter receives if the user leaves the filter unchanged.
            LoadProperty(_ProductsProperty, "-2")
            LoadProperty(_ProductSortCodesProperty, "-2")
            LoadProperty(_ProductGroupsProperty, "-2")
            LoadProperty(_LocationsProperty, "-2")
            LoadProperty(_SuppliersProperty, "-2")
            LoadProperty(_SupplierSortCodesProperty, "-2")
            LoadProperty(_SupplierGroupsProperty, "-2")
            LoadProperty(_SortByProperty, TrackedInventoryHistoryReportSortOrder.Code)
            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_CustomerSortCodesProperty, "-2")
            LoadProperty(_CustomerGroupsProperty, "-2")

            ' The rules tied to PeriodChoice, including the UpdatePeriodChoice callback, run first
            ' on the CurrentPeriod default. That way their effect on the dates is in place before
            ' the full pass.
            ValidationRules.CheckRules(_PeriodChoiceProperty)

            ' A full pass over every rule, including the date-range and Required ones, so that
            ' broken-rule state reflects the defaults from the start.
            ValidationRules.CheckRules()

        End Sub

#End Region

#Region " Factory Methods "

        Public Shared Function GetReport(defaultTemplate As String) As TrackedInventoryHistoryReportPlatform
            ' Like the manufacture-return report, creation goes through GetObject with a fixed
            ' report name and the caller's template.
            Return GetObject("Tracked Inventory History", defaultTemplate)
        End Function

#End Region

#Region " Data Access "

        Public Overrides Function GetReportData() As DataSet

            ' The connection manager and the command are disposed when the Using block ends, after
            ' LoadDataSet has filled the data set.
            Using cnCompany As ConnectionManager(Of SqlConnection) = GetCompanyManager(ConnectionType.Platform), _
                  cmd As SqlCommand = Core.Data.ConnectionManager.CreateReportCommand(cnCompany.Connection, "[rpt].[TrackedHistory]")

                cmd.Parameters.AddWithValue("@StartDate", StartDate)
                cmd.Parameters.AddWithValue("@EndDate", EndDate)
                ' AddWithValue receives the enum, and SqlClient sends its underlying integer. For
                ' example, SerialAndLotTrackedItems goes out as 3.
                cmd.Parameters.AddWithValue("@TrackingTypes", TrackedChoice)
                cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                ' The ten string filters, from Products to CustomerSortCodes, each go through the
                ' AddTableParameter extension under their own @...Id name.
                cmd.Parameters.AddTableParameter("@ProductId", Products)
                cmd.Parameters.AddTableParameter("@ProductGroupId", ProductGroups)
                cmd.Parameters.AddTableParameter("@ProductSortCodeId", ProductSortCodes)
                cmd.Parameters.AddTableParameter("@SupplierId", Suppliers)
                cmd.Parameters.AddTableParameter("@SupplierGroupId", SupplierGroups)
                cmd.Parameters.AddTableParameter("@SupplierSortCodeId", SupplierSortCodes)
                cmd.Parameters.AddTableParameter("@LocationId", Locations)
                cmd.Parameters.AddTableParameter("@CustomerId", Customers)
                cmd.Parameters.AddTableParameter("@CustomerGroupId", CustomerGroups)
                cmd.Parameters.AddTableParameter("@CustomerSortCodeId", CustomerSortCodes)
                ' Only two table names are supplied: Company first, then Products.
                Return LoadDataSet(cmd, "Company", "Products")
            End Using

        End Function

#End Region

#End Region

    End Class

End Namespace
