' Holds the parameters for the purchases-by-supplier report and fetches its data. The parameters
' are sorting and grouping choices, a financial period choice with start and end dates, and seven
' ID-list filter strings for products, product groups, product sort codes, suppliers, supplier
' groups, supplier sort codes and locations. The constructor stores every default with
' LoadProperty, runs the period choice rules on their own, and then runs the full rule check.
' CanWriteProperty locks both dates unless the period choice is Custom, and the shared financial
' date range rules reach UpdatePeriodChoice, which runs with property checks bypassed.
' GetReportData sends every filter and both dates to [rpt].[PurchasesBySupplier] and returns the
' loaded DataSet.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Inventory

    ''' <summary>
    ''' Implementing IDateRange exposes PeriodChoice, StartDate and EndDate in the shape that the
    ''' shared financial date range rules in AddBusinessRules work with.
    ''' </summary>
    <Serializable()>
    Public Class PurchasesBySupplierReportPlatform
        Inherits ReportingBusinessBase(Of PurchasesBySupplierReportPlatform)
        Implements Platform.Validation.IDateRange

#Region " Enumerations "

        ''' <summary>
        ''' The values start at 1, so the VB default of 0 for an enum is not a member, and the
        ''' constructor loads Code explicitly.
        ''' </summary>
        Enum PurchasesBySupplierReportSortOrder
            Code = 1
            Description = 2
        End Enum

        ''' <summary>
        ''' None is 0, so an uninitialised value already means no grouping, and the constructor
        ''' still loads None explicitly.
        ''' </summary>
        Enum PurchasesBySupplierReportGroupBy
            None = 0
            Group = 1
            SortCode = 2
        End Enum

#End Region

#Region " Properties and Methods "

#Region " Properties "

#Region " Sorting & Grouping "

        ''' <summary>
        ''' Gets possible groupings for search (group and/or sortcode)
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, 
            GetType(PurchasesBySupplierReportGroupBy), 1)>
        Public Property GroupBy() As PurchasesBySupplierReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal Value As PurchasesBySupplierReportGroupBy)
                SetProperty(_GroupByProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of PurchasesBySupplierReportGroupBy) = _
            RegisterProperty(Of PurchasesBySupplierReportGroupBy)(Function(c) c.GroupBy)

        ''' <summary>
        ''' Gets possible grouping sort orders (by code only, or by code and description)
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(PurchasesBySupplierReportSortOrder))>
        Public Property SortBy() As PurchasesBySupplierReportSortOrder
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal Value As PurchasesBySupplierReportSortOrder)
                SetProperty(_SortByProperty, Value)
            End Set
        End Property
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of PurchasesBySupplierReportSortOrder) = _
            RegisterProperty(Of PurchasesBySupplierReportSortOrder)(Function(c) c.SortBy)

#End Region

#Region " Filtering "

        ''' <summary>
        ''' Gets the selected Period Choice from within: Financial Year, Financial Quarter, Financial Month
        ''' </summary>
        Public Property PeriodChoice() As Core.Enumerations.FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As Core.Enumerations.FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' This field is Protected rather than Private, so derived types can reach the period
        ''' choice metadata. It is also passed to the financial date range rules and checked on its
        ''' own in the constructor.
        ''' </summary>
        Protected Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of Core.Enumerations.FinancialPeriodAndDateChoice) = _
            RegisterProperty(Of Core.Enumerations.FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)

        Public Property StartDate() As DateTime Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = _
            RegisterProperty(Of DateTime)(Function(c) c.StartDate)

        Public Property EndDate() As DateTime Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = _
            RegisterProperty(Of DateTime)(Function(c) c.EndDate)

        ''' <summary>
        ''' The SQL template turns a selection into display text. {0} is filled with the ID list,
        ''' and COALESCE leaves out the comma before the first code, so IDs whose codes are A and B
        ''' give "A,B". The result is held in an NVARCHAR(255) variable.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 3,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = " & _
            "COALESCE(@Output + ',', '') + [Code] FROM " & _
            "[ic].[Location] WHERE [LocationId] IN ({0});" & _
            "SELECT @Output")> _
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

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 4,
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
        ''' Required is placed on the group and sort code filters for products and suppliers, but
        ''' not on Products, Suppliers or Locations. The constructor loads "-2" into all seven
        ''' filters.
        ''' </summary>
        <Required>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 5,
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

        <Required>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 6,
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

        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 7,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = " & _
            "COALESCE(@Output +',', '') + [Code] FROM " & _
            "[cr].[Supplier] WHERE [SupplierId] IN ({0});" & _
            "SELECT @Output")>
        Public Property Suppliers() As String
            Get
                Return GetProperty(_SuppliersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SuppliersProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SuppliersProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.Suppliers)

        <Required>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierGroupCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 8,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = " & _
            "COALESCE(@Output +',', '') + [Code] FROM " & _
            "[cr].[SupplierGroup] WHERE [SupplierGroupId] IN ({0});" & _
            "SELECT @Output")>
        Public Property SupplierGroups() As String
            Get
                Return GetProperty(_SupplierGroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SupplierGroupsProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SupplierGroupsProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.SupplierGroups)

        ''' <summary>
        ''' Product and supplier sort codes are both looked up in [cm].[SortCode], so this
        ''' description query is the same one that ProductSortCodes uses.
        ''' </summary>
        <Required>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierSortCodeCheckedComboBoxEdit",
            ParameterControlCategory.Filtering, 9,
            "DECLARE @Output NVARCHAR(255) SELECT @Output = " & _
            "COALESCE(@Output +',', '') + [Code] FROM " & _
            "[cm].[SortCode] WHERE [SortCodeId] IN ({0});" & _
            "SELECT @Output")>
        Public Property SupplierSortCodes() As String
            Get
                Return GetProperty(_SupplierSortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SupplierSortCodesProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SupplierSortCodesProperty As PropertyInfo(Of String) = _
            RegisterProperty(Of String)(Function(c) c.SupplierSortCodes)

#End Region

#End Region

#Region " CanWrite Property "

        ''' <summary>
        ''' Used to determine if a property can be written
        ''' </summary>
        ''' <param name="propertyName">The name of the property</param>
        ''' <returns>Boolean true or false</returns>
        Public Overrides Function CanWriteProperty( _
          ByVal propertyName As String) As Boolean

            ' When the object is serialized, the date lock is skipped and the base class alone
            ' decides.
            If Not Me.IsSerialized Then

                Select Case propertyName

                    Case _StartDateProperty.Name, _
                         _EndDateProperty.Name

                        ' With CurrentPeriod, the constructor default, StartDate and EndDate are
                        ' read-only. Switching to Custom hands the decision to the base class.
                        If Me.PeriodChoice <> Core.Enumerations.FinancialPeriodAndDateChoice.Custom Then
                            Return False
                        End If

                End Select

            End If

            ' All other properties, and the dates in Custom mode, follow the base rules.
            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Passes the fixed title "Purchases by Supplier" and the caller's template to the base
        ''' GetObject factory.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As PurchasesBySupplierReportPlatform

            Return GetObject("Purchases by Supplier", defaultTemplate)

        End Function

        ''' <summary>
        ''' LoadProperty stores values without running rules, so every default is in place before
        ''' any rule is evaluated at the end of the constructor.
        ''' </summary>
        Public Sub New()

            MyBase.LoadProperty(_ProductsProperty, "-2")
            MyBase.LoadProperty(_ProductSortCodesProperty, "-2")
            MyBase.LoadProperty(_ProductGroupsProperty, "-2")

            MyBase.LoadProperty(_LocationsProperty, "-2")

            MyBase.LoadProperty(_SuppliersProperty, "-2")
            MyBase.LoadProperty(_SupplierSortCodesProperty, "-2")
            MyBase.LoadProperty(_SupplierGroupsProperty, "-2")

            MyBase.LoadProperty(_SortByProperty, PurchasesBySupplierReportSortOrder.Code)
            MyBase.LoadProperty(_GroupByProperty, PurchasesBySupplierReportGroupBy.None)

            ' The period choice rules run on their own first, so whatever they derive from
            ' CurrentPeriod is already set when the full check on the next step evaluates the
            ' dates.
            MyBase.LoadProperty(_PeriodChoiceProperty, Core.Enumerations.FinancialPeriodAndDateChoice.CurrentPeriod)
            Me.ValidationRules.CheckRules(_PeriodChoiceProperty)

            ' Runs every registered rule, including the Required filters and the financial date
            ' range rules.
            MyBase.ValidationRules.CheckRules()

        End Sub

#End Region

#Region " Command Methods "

        Public Overrides Function GetReportData() As DataSet

            ' Both Using blocks dispose the command and the company manager whether the DataSet is
            ' returned or an exception escapes.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[PurchasesBySupplier]")

                    ' Each filter string goes in as a table parameter under the ID name the
                    ' procedure expects. The string is passed as stored, including the "-2"
                    ' default.
                    command.Parameters.AddTableParameter("@ProductId", Me.Products)
                    command.Parameters.AddTableParameter("@ProductGroupId", Me.ProductGroups)
                    command.Parameters.AddTableParameter("@ProductSortCodeId", Me.ProductSortCodes)
                    command.Parameters.AddTableParameter("@SupplierId", Me.Suppliers)
                    command.Parameters.AddTableParameter("@SupplierGroupId", Me.SupplierGroups)
                    command.Parameters.AddTableParameter("@SupplierSortCodeId", Me.SupplierSortCodes)
                    command.Parameters.AddTableParameter("@LocationId", Me.Locations)

                    ' The dates go in as plain values. When the period is not Custom, the user
                    ' cannot have typed them, because CanWriteProperty blocks both.
                    command.Parameters.AddWithValue("@StartDate", Me.StartDate)
                    command.Parameters.AddWithValue("@EndDate", Me.EndDate)

                    ' Names the tables Company, Products and Transactions for the base
                    ' LoadDataSet, which fills the returned DataSet from the command.
                    Return MyBase.LoadDataSet(command, "Company", "Products", "Transactions")

                End Using

            End Using

        End Function

#End Region

#Region " Shared Business Rules "

        ''' <summary>
        ''' Base rules are added first. Then come the shared financial date range rules over
        ''' StartDate, EndDate and PeriodChoice, with UpdatePeriodChoice as their callback.
        ''' ValidationRules is passed explicitly even inside the With block.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            With ValidationRules

                Platform.Validation.CommonRules.AddFinancialDateRangeRules(Of PurchasesBySupplierReportPlatform)(
                    ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, _
                       AddressOf UpdatePeriodChoice)

            End With

        End Sub

        ''' <summary>
        ''' Updates the period control if a change has been detected
        ''' </summary>
        ''' <param name="target">A reference to the object being validated, this object must implement the interface IDateRange, when using custom ranges</param>
        Private Shared Function UpdatePeriodChoice(Target As PurchasesBySupplierReportPlatform, _
            e As RuleArgs) As Boolean

            ' BypassPropertyChecks lifts the CanWriteProperty lock for the length of the call, so
            ' the shared routine is not blocked from writing StartDate or EndDate when
            ' PeriodChoice is not Custom. The Using block ends the bypass even if the call throws.
            Using Target.BypassPropertyChecks
                ' The shared routine's Boolean is returned unchanged as this rule's pass or fail
                ' result.
                Return Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(Target, e)
            End Using

        End Function

#End Region

    End Class

End Namespace
