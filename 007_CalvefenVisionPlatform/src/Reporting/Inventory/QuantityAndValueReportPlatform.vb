' Holds the parameters for the product quantity and value report and fetches its data. The
' parameters are sorting and grouping choices, product, product group, product sort code and
' location filters, two flags, and a transaction date paired with a sales date. The constructor
' loads the defaults, with the sales date three months before the system date, and then runs all
' rules. The business rules keep the two dates linked: checking the transaction date resets the
' sales date to three months earlier and, as a dependent property, rechecks the sales date rules.
' GetReportData sends the filters, flags and both dates to [rpt].[ProductQuantityAndValue] and
' returns the DataSet.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Csla.Validation


Namespace Reporting.Inventory

    ''' <summary>
    ''' No IDateRange is implemented here. The two dates are tied together only by the rules in this
    ''' class.
    ''' </summary>
    <Serializable()>
    Public Class QuantityAndValueReportPlatform
        Inherits ReportingBusinessBase(Of QuantityAndValueReportPlatform)

#Region " Business Methods "

#Region " Enumerations "

        ''' <summary>
        ''' The values start at 1, so the VB default of 0 for an enum is not a member, and the
        ''' constructor loads Code explicitly.
        ''' </summary>
        Enum QuantityAndValueReportSortOrder
            Code = 1
            Description = 2
        End Enum

        ''' <summary>
        ''' Location is an extra grouping choice here. None is 0 and is the constructor default.
        ''' </summary>
        Enum QuantityAndValueReportGroupBy
            None = 0
            Group = 1
            SortCode = 2
            Location = 3
        End Enum

#End Region

#Region " Report Properties "


        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(QuantityAndValueReportSortOrder))> _
        Public Property SortBy() As QuantityAndValueReportSortOrder
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal Value As QuantityAndValueReportSortOrder)
                SetProperty(_SortByProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of QuantityAndValueReportSortOrder) = _
        RegisterProperty(Of QuantityAndValueReportSortOrder)(Function(c) c.SortBy)


        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(QuantityAndValueReportGroupBy), 1)> _
        Public Property GroupBy() As QuantityAndValueReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal Value As QuantityAndValueReportGroupBy)
                SetProperty(_GroupByProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of QuantityAndValueReportGroupBy) = _
       RegisterProperty(Of QuantityAndValueReportGroupBy)(Function(c) c.GroupBy)


        <ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 0)> _
        Public Property TransactionDate() As System.DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal Value As System.DateTime)
                SetProperty(_TransactionDateProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of System.DateTime) = _
        RegisterProperty(Of System.DateTime)(Function(c) c.TransactionDate)


        <ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 1)> _
        Public Property SalesDate() As System.DateTime
            Get
                Return GetProperty(_SalesDateProperty)
            End Get
            Set(ByVal Value As System.DateTime)
                SetProperty(_SalesDateProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _SalesDateProperty As PropertyInfo(Of System.DateTime) = _
        RegisterProperty(Of System.DateTime)(Function(c) c.SalesDate)

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 3,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = " & _
            "COALESCE(@Output +',', '') + [Code] FROM " & _
            "[ic].[Product] WHERE [ProductId] IN ({0});" & _
            "SELECT @Output")>
        Public Property Products() As String
            Get
                Return GetProperty(_ProductsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ProductsProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Products)

        ''' <summary>
        ''' The description template follows the same COALESCE pattern as the other filters, written
        ''' on one line.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, _
        "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [ic].[Location] WHERE [LocationId] IN ({0});SELECT @Output")> _
        Public Property Locations() As String
            Get
                Return GetProperty(_LocationsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_LocationsProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Locations)

        ''' <summary>
        ''' Required is placed on the product group and product sort code filters, but not on
        ''' Products or Locations. The constructor loads "-2" into all four filters.
        ''' </summary>
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 4,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = " & _
            "COALESCE(@Output +',', '') + [Code] FROM " & _
            "[ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});" & _
            "SELECT @Output")>
        Public Property ProductGroups() As String
            Get
                Return GetProperty(_ProductGroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ProductGroupsProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ProductGroupsProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.ProductGroups)

        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 5,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = " & _
            "COALESCE(@Output +',', '') + [Code] FROM " & _
            "[cm].[SortCode] WHERE [SortCodeId] IN ({0});" & _
            "SELECT @Output")>
        Public Property ProductSortCodes() As String
            Get
                Return GetProperty(_ProductSortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ProductSortCodesProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ProductSortCodesProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.ProductSortCodes)


        ''' <summary>
        ''' Both flags start False in the constructor and go to the procedure as plain Boolean
        ''' values.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 6)> _
        Public Property IncludeInactiveProducts() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProductsProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IncludeInactiveProductsProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _IncludeInactiveProductsProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IncludeInactiveProducts)


        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 7)> _
        Public Property ShowProductsWithZeroQuantity() As Boolean
            Get
                Return GetProperty(_ShowProductsWithZeroQuantityProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_ShowProductsWithZeroQuantityProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _ShowProductsWithZeroQuantityProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.ShowProductsWithZeroQuantity)

#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Both SalesDate rules run whenever SalesDate is checked: first the order check, then
            ' the information message.
            ValidationRules.AddRule(Of QuantityAndValueReportPlatform)( _
                AddressOf DatesAreValid, _
                _SalesDateProperty)
            ValidationRules.AddRule(Of QuantityAndValueReportPlatform)( _
                AddressOf SalesDateInfoMessage, _
                _SalesDateProperty)

            ' TransactionDateChanged rewrites SalesDate. The dependency on the next step makes a
            ' TransactionDate check also recheck SalesDate, so DatesAreValid sees the new value.
            ValidationRules.AddRule(Of QuantityAndValueReportPlatform)( _
                AddressOf TransactionDateChanged, _
                _TransactionDateProperty)
            ' Without this dependency, a new TransactionDate would leave SalesDate's broken rules
            ' from the old pair of dates in place.
            ValidationRules.AddDependentProperty(_TransactionDateProperty, _SalesDateProperty)

        End Sub

        Private Shared Function DatesAreValid(ByVal target As QuantityAndValueReportPlatform, _
            ByVal e As RuleArgs) As Boolean

            ' Equal dates pass, and only a SalesDate later than TransactionDate breaks the rule.
            ' Because TransactionDateChanged sets SalesDate three months earlier, the rule can
            ' only break after SalesDate is edited directly.
            If target.SalesDate > target.TransactionDate Then
                e.Description = "The sales date must be before the transaction date"
                Return False
            End If

            Return True

        End Function

        Private Shared Function SalesDateInfoMessage(ByVal target As QuantityAndValueReportPlatform, _
            ByVal e As RuleArgs) As Boolean

            ' Returning False with Information severity keeps this hint attached to SalesDate. In
            ' CSLA, only Error severity makes the object invalid.
            e.Severity = Csla.Validation.RuleSeverity.Information
            e.Description = "The sales date is used to determine the starting point to calculate average sales"

            Return False

        End Function

        Private Shared Function TransactionDateChanged(ByVal target As QuantityAndValueReportPlatform, _
            ByVal e As RuleArgs) As Boolean

            ' LoadProperty stores the value without running SalesDate's rules from inside this
            ' rule; those rules run through the dependency instead. AddMonths clamps the day, so a
            ' transaction date on the 31st lands on the 30th when the month three back has 30
            ' days.
            target.LoadProperty(_SalesDateProperty, _
                target.TransactionDate.AddMonths(-3))

            ' The rule always passes and exists only for its side effect on SalesDate.
            Return True

        End Function

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Passes the fixed title "Quantity &amp; Value" and the caller's template to the base
        ''' GetObject factory.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As QuantityAndValueReportPlatform

            Return GetObject("Quantity & Value", defaultTemplate)

        End Function

        ''' <summary>
        ''' All defaults go in through LoadProperty, which runs no rules, so the single CheckRules
        ''' call at the end evaluates the finished state.
        ''' </summary>
        Public Sub New()

            MyBase.LoadProperty(_ProductsProperty, "-2")
            MyBase.LoadProperty(_ProductSortCodesProperty, "-2")
            MyBase.LoadProperty(_ProductGroupsProperty, "-2")

            MyBase.LoadProperty(_LocationsProperty, "-2")

            MyBase.LoadProperty(_IncludeInactiveProductsProperty, False)
            MyBase.LoadProperty(_ShowProductsWithZeroQuantityProperty, False)

            MyBase.LoadProperty(_SortByProperty, QuantityAndValueReportSortOrder.Code)
            MyBase.LoadProperty(_GroupByProperty, QuantityAndValueReportGroupBy.None)

            ' SalesDate is loaded here, but the CheckRules call below recomputes it from
            ' TransactionDate through TransactionDateChanged and arrives at the same value.
            MyBase.LoadProperty(_SalesDateProperty, Platform.Common.UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))

            MyBase.LoadProperty(_TransactionDateProperty, Platform.Common.UserDefaultManager.GetManager.CM.SystemDate)

            ' Runs every rule. TransactionDateChanged resets SalesDate, DatesAreValid then passes,
            ' and the sales date information message is attached.
            Me.ValidationRules.CheckRules()

        End Sub

#End Region

#Region " Command Methods "

        Public Overrides Function GetReportData() As DataSet

            ' Both Using blocks dispose the command and the company manager whether the DataSet
            ' comes back or an exception escapes.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[ProductQuantityAndValue]")


                    ' The filter strings go in as table parameters under the procedure's ID names,
                    ' unchanged from their stored values, including "-2".
                    command.Parameters.AddTableParameter("@ProductId", Me.Products)
                    command.Parameters.AddTableParameter("@ProductGroupId", Me.ProductGroups)
                    command.Parameters.AddTableParameter("@ProductSortCodeId", Me.ProductSortCodes)
                    command.Parameters.AddTableParameter("@LocationId", Me.Locations)

                    command.Parameters.AddWithValue("@IncludeInactiveProducts", Me.IncludeInactiveProducts)
                    command.Parameters.AddWithValue("@ShowProductsWithZeroQty", Me.ShowProductsWithZeroQuantity)

                    ' SalesDate is the procedure's @StartDate and TransactionDate its @EndDate, so
                    ' the window runs from the sales date up to the transaction date.
                    command.Parameters.AddWithValue("@StartDate", Me.SalesDate)
                    command.Parameters.AddWithValue("@EndDate", Me.TransactionDate)

                    ' Names the tables Company and Products for the base LoadDataSet, which fills
                    ' the returned DataSet from the command.
                    Return MyBase.LoadDataSet(command, "Company", "Products")

                End Using

            End Using

        End Function

#End Region

    End Class


End Namespace
