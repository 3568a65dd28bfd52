' Holds the filter and sort choices for the tracking reconciliation report and turns them into a
' call to its report procedure. Each choice is a managed property registered with the business
' base. Its ReportParameter attribute names the editor control, the sorting or filtering category
' and a position. For id-list filters, the attribute also gives a query that turns the chosen ids
' into a comma-separated list of codes. The constructor seeds every property with a default and
' runs validation. GetReport obtains an instance by report name, and GetReportData sends the
' filters as scalar and table parameters and loads two named tables.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.Inventory

    <Serializable()> _
    Public Class TrackingReconcilationReportPlatform
        Inherits ReportingBusinessBase(Of TrackingReconcilationReportPlatform)

        Public Enum TrackedItemChoice
            SerialTrackedItemsOnly = 1
            LotTrackedItemsOnly = 2
            SerialAndLotTrackedItems = 3
        End Enum

        ''' <summary>
        ''' Offered in the sorting category of the parameter editor, and the constructor defaults it
        ''' to Code.
        ''' </summary>
        Public Enum TrackingReconcilationReportSortOrder
            Code = 1
            Description = 2
        End Enum


#Region " Properties "


        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of TrackingReconcilationReportSortOrder) = _
           RegisterProperty(Of TrackingReconcilationReportSortOrder)(Function(c) c.SortBy)

        ''' <summary>
        ''' Uses the enum editor in the sorting category, with position 0 and an empty lookup query.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TrackingReconcilationReportSortOrder), 0, "")> _
        Public Property [SortBy]() As TrackingReconcilationReportSortOrder
            Get
                Return GetProperty(_SortByProperty)
            End Get

            Set(ByVal value As TrackingReconcilationReportSortOrder)
                SetProperty(_SortByProperty, value)
            End Set

        End Property


        Private Shared ReadOnly _TrackedChoice As PropertyInfo(Of TrackedItemChoice) = _
           RegisterProperty(Of TrackedItemChoice)(Function(c) c.TrackedChoice)

        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Filtering, GetType(TrackedItemChoice), 0, "")> _
        Public Property TrackedChoice() As TrackedItemChoice
            Get
                Return GetProperty(_TrackedChoice)
            End Get

            Set(ByVal value As TrackedItemChoice)
                SetProperty(_TrackedChoice, value)
            End Set

        End Property

        Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Products)

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit", ParameterControlCategory.Filtering, 1, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[Product] WHERE [ProductId] IN ({0});SELECT @Output")> _
        Public Property Products() As String
            Get
                Return GetProperty(_ProductsProperty)
            End Get

            Set(ByVal value As String)
                SetProperty(_ProductsProperty, value)
            End Set

        End Property

        Private Shared ReadOnly _ProductGroupsProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.ProductGroups)

        ''' <summary>
        ''' One of four properties marked Required, along with ProductSortCodes, CustomerGroups and
        ''' CustomerSortCodes. Products, Locations and Customers are not marked, although all seven
        ''' id lists get the same default.
        ''' </summary>
        <Platform.Validation.Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});SELECT @Output")> _
        Public Property ProductGroups() As String
            Get
                Return GetProperty(_ProductGroupsProperty)
            End Get

            Set(ByVal value As String)
                SetProperty(_ProductGroupsProperty, value)
            End Set

        End Property

        Private Shared ReadOnly _ProductSortCodesProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.ProductSortCodes)

        ''' <summary>
        ''' Reads the shared sort code table, [cm].[SortCode] by SortCodeId, just as the
        ''' CustomerSortCodes template does.
        ''' </summary>
        <Platform.Validation.Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        Public Property ProductSortCodes() As String
            Get
                Return GetProperty(_ProductSortCodesProperty)
            End Get

            Set(ByVal value As String)
                SetProperty(_ProductSortCodesProperty, value)
            End Set

        End Property

        Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Locations)

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [ic].[Location] WHERE [LocationId] IN ({0});SELECT @Output")> _
        Public Property Locations() As String
            Get
                Return GetProperty(_LocationsProperty)
            End Get

            Set(ByVal value As String)
                SetProperty(_LocationsProperty, value)
            End Set

        End Property

        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Customers)

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")> _
        Public Property Customers() As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get

            Set(ByVal value As String)
                SetProperty(_CustomersProperty, value)
            End Set

        End Property

        Private Shared ReadOnly _CustomerGroupsProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.CustomerGroups)

        <Platform.Validation.Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output")> _
        Public Property CustomerGroups() As String
            Get
                Return GetProperty(_CustomerGroupsProperty)
            End Get

            Set(ByVal value As String)
                SetProperty(_CustomerGroupsProperty, value)
            End Set

        End Property

        Private Shared ReadOnly _CustomerSortCodesProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.CustomerSortCodes)

        <Platform.Validation.Required()> _
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        Public Property CustomerSortCodes() As String
            Get
                Return GetProperty(_CustomerSortCodesProperty)
            End Get

            Set(ByVal value As String)
                SetProperty(_CustomerSortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _OnlyShowTrackedItemsWithNegativeBalanceProperty As PropertyInfo(Of Boolean) = _
           RegisterProperty(Of Boolean)(Function(c) c.OnlyShowTrackedItemsWithNegativeBalance)

        ''' <summary>
        ''' Both flags use plain check box editors. Positions 8 and 9 follow the seven id-list
        ''' filters, which are numbered 1 to 7.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8, "")> _
        Public Property OnlyShowTrackedItemsWithNegativeBalance() As Boolean
            Get
                Return GetProperty(_OnlyShowTrackedItemsWithNegativeBalanceProperty)
            End Get

            Set(ByVal value As Boolean)
                SetProperty(_OnlyShowTrackedItemsWithNegativeBalanceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
           RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)

        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 9, "")> _
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get

            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set

        End Property

#End Region

#Region " Overridable Mapping Functions "

        ''' <summary>
        ''' While IsSerialized is true, every property reports as writable and the base per-property
        ''' check is skipped. Otherwise the base class decides.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If Me.IsSerialized Then
                Return True
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Unlike the stock take report, this constructor is public. GetReport still builds the
        ''' instance through the named-report lookup.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            ' Default values in .tt file from Velocity doesn't set if multiple constructors exist. Therefore,
            ' load default values here
            LoadProperty(_SortByProperty, TrackingReconcilationReportSortOrder.Code)
            LoadProperty(_TrackedChoice, TrackedItemChoice.SerialAndLotTrackedItems)
            ' All seven id-list filters start with the same string "-2". AddTableParameter
            ' receives that string if the value is left unchanged.
            LoadProperty(_ProductsProperty, "-2")
            LoadProperty(_ProductGroupsProperty, "-2")
            LoadProperty(_ProductSortCodesProperty, "-2")
            LoadProperty(_LocationsProperty, "-2")
            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_CustomerGroupsProperty, "-2")
            LoadProperty(_CustomerSortCodesProperty, "-2")
            ' Together the defaults select: only items with a negative balance, no inactive items,
            ' both serial and lot tracking, and sorting by code.
            LoadProperty(_OnlyShowTrackedItemsWithNegativeBalanceProperty, True)
            LoadProperty(_IncludeInactiveProperty, False)
            ' LoadProperty does not run validation rules, so they are checked here once all
            ' defaults are in place. This makes the new object's broken-rule state reflect those
            ' defaults.
            ValidationRules.CheckRules()

        End Sub

        Public Shared Function GetReport(ByVal defaultTemplate As String) As TrackingReconcilationReportPlatform

            ' Looks up the report by the fixed name "Tracking Reconciliation" with the caller's
            ' template.
            Return GetObject("Tracking Reconciliation", defaultTemplate)

        End Function


#End Region

#Region " Reporting "

        Public Overrides Function GetReportData() As System.Data.DataSet
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[TrackingReconcilation]")
                    ' Scalar filters are added as ordinary parameters whose types are inferred
                    ' from their values: the enum goes in as its integer and the two flags as
                    ' bits.
                    cmd.Parameters.AddWithValue("@TrackingTypes", TrackedChoice)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    cmd.Parameters.AddWithValue("@OnlyShowTrackedItemsWithNegativeBalance", OnlyShowTrackedItemsWithNegativeBalance)
                    ' Each comma-separated id string becomes a table-valued parameter through the
                    ' AddTableParameter extension. The parameter names must match the names the
                    ' procedure declares.
                    cmd.Parameters.AddTableParameter("@ProductId", Me.Products)
                    cmd.Parameters.AddTableParameter("@ProductGroupId", Me.ProductGroups)
                    cmd.Parameters.AddTableParameter("@ProductSortCodeId", Me.ProductSortCodes)
                    cmd.Parameters.AddTableParameter("@LocationId", Me.Locations)
                    cmd.Parameters.AddTableParameter("@CustomerId", Me.Customers)
                    cmd.Parameters.AddTableParameter("@CustomerGroupId", Me.CustomerGroups)
                    cmd.Parameters.AddTableParameter("@CustomerSortCodeId", Me.CustomerSortCodes)

                    ' Only two table names are supplied: Company and Products. The Return sits
                    ' inside both Using blocks, so they close only after LoadDataSet returns.
                    Return LoadDataSet(cmd, New String() {"Company", "Products"})
                End Using
            End Using
        End Function
#End Region

    End Class

End Namespace
