' Holds the parameter choices for the Purchases by Product report as a CSLA business object and
' turns them into a stored procedure call that returns the report data. The constructor loads the
' initial filters, sort orders and a current-period date choice, then runs the validation rules.
' The shared financial date range rules tie StartDate and EndDate to PeriodChoice.
' CanWriteProperty keeps the two dates read-only unless the period choice is Custom. GetReportData
' sends the seven ID-list filters as table parameters and the two dates as plain values, then
' loads the results into a DataSet through the base class.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Creditors

    ''' <summary>
    ''' Report object that contains the parameters for running the Purchases by Product Report.
    ''' </summary>
    <Serializable()> _
    Public Class PurchasesByProductReportPlatform

        Inherits ReportingBusinessBase(of PurchasesByProductReportPlatform)
        Implements IDateRange

#Region " Common Code "

        ''' <summary>
        ''' Defines the order in which the product information will be displayed in the report.
        ''' </summary>
        Public Enum PurchasesByProductReportProductSortOrder
            Code
            Description
        End Enum

        ''' <summary>
        ''' Defines the order in which the supplier information will be displayed in the report.
        ''' </summary>
        Public Enum PurchasesByProductReportSupplierSortOrder
            Code
            Name
        End Enum

        ''' <summary>
        ''' Defines the order in which the product information will be grouped in the report.
        ''' </summary>
        Public Enum PurchasesBySupplierReportGroupBy
            None
            Group
            SortCode
        End Enum

#End Region

#Region " Properties "

        ''' <summary>
        ''' Registering with a lambda lets CSLA take the property name from the expression. The
        ''' resulting PropertyInfo is the key used by GetProperty, SetProperty, LoadProperty and the
        ''' rule wiring below.
        ''' </summary>
        Private Shared ReadOnly _SupplierSortByProperty As PropertyInfo(Of PurchasesByProductReportSupplierSortOrder) = _
            RegisterProperty(Of PurchasesByProductReportSupplierSortOrder)(Function(c) c.SupplierSortBy)

        ''' <summary>
        ''' The attribute gives the editor control name, the Sorting category and the enum type for
        ''' this parameter. Its last argument is empty here, while the filter parameters below carry
        ''' a SQL template in that position.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(PurchasesByProductReportSupplierSortOrder), 0, "")> _
        Public Property SupplierSortBy() As PurchasesByProductReportSupplierSortOrder
            Get
                Return GetProperty(_SupplierSortByProperty)
            End Get
            Set(ByVal value As PurchasesByProductReportSupplierSortOrder)
                ' SetProperty goes through CanWriteProperty and the property's rules before it
                ' stores the value, unlike the LoadProperty calls in the constructor.
                SetProperty(_SupplierSortByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductSortByProperty As PropertyInfo(Of PurchasesByProductReportProductSortOrder) = _
            RegisterProperty(Of PurchasesByProductReportProductSortOrder)(Function(c) c.ProductSortBy)

        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(PurchasesByProductReportProductSortOrder), 1, "")> _
        Public Property ProductSortBy() As PurchasesByProductReportProductSortOrder
            Get
                Return GetProperty(_ProductSortByProperty)
            End Get
            Set(ByVal value As PurchasesByProductReportProductSortOrder)
                SetProperty(_ProductSortByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The type is PurchasesBySupplierReportGroupBy, and the constructor starts it at None.
        ''' </summary>
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of PurchasesBySupplierReportGroupBy) = _
            RegisterProperty(Of PurchasesBySupplierReportGroupBy)(Function(c) c.GroupBy)

        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(PurchasesBySupplierReportGroupBy), 2, "")> _
        Public Property GroupBy() As PurchasesBySupplierReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal value As PurchasesBySupplierReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' This field is Protected, unlike the other field infos. It is handed to the shared date
        ''' range rules together with the two date fields.
        ''' </summary>
        Protected Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of Enumerations.FinancialPeriodAndDateChoice) = _
            RegisterProperty(Of Enumerations.FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)

        Public Property PeriodChoice As Enumerations.FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As Enumerations.FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)

        <Required()> _
        <System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.Date)> _
        Public Property StartDate() As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                ' Because SetProperty consults CanWriteProperty, assigning a start date while
                ' PeriodChoice is anything other than Custom is refused. The same applies to
                ' EndDate below.
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)

        <Required()> _
        <System.ComponentModel.DataAnnotations.DataType(System.ComponentModel.DataAnnotations.DataType.Date)> _
        Public Property EndDate() As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Locations)

        ''' <summary>
        ''' The SQL template's {0} takes a list of location IDs for the IN clause. COALESCE leaves
        ''' the variable's first value without a leading comma, so the matched codes are joined with
        ''' commas: three rows with codes A, B and C give 'A,B,C'. The result is returned as a
        ''' single value of up to 255 characters.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [ic].[Location] WHERE [LocationId] IN ({0});SELECT @Output")> _
        Public Property Locations() As String
            Get
                Return GetProperty(_LocationsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_LocationsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Products)

        ''' <summary>
        ''' This uses the same comma-joining template as Locations, reading Code from the product
        ''' table by ProductId.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[Product] WHERE [ProductId] IN ({0});SELECT @Output")> _
        Public Property Products() As String
            Get
                Return GetProperty(_ProductsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ProductsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductGroups)

        ''' <summary>
        ''' This uses the same joining template as Locations, applied to product groups.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});SELECT @Output")> _
        <Required()> _
        Public Property ProductGroups() As String
            Get
                Return GetProperty(_ProductGroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ProductGroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ProductSortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductSortCodes)

        ''' <summary>
        ''' Product sort codes are looked up in the shared [cm].[SortCode] table.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        <Required()> _
        Public Property ProductSortCodes() As String
            Get
                Return GetProperty(_ProductSortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ProductSortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SuppliersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suppliers)

        ''' <summary>
        ''' This uses the same joining template as Locations, reading codes from the supplier table
        ''' by SupplierId.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[Supplier] WHERE [SupplierId] IN ({0});SELECT @Output")> _
        Public Property Suppliers() As String
            Get
                Return GetProperty(_SuppliersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SuppliersProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SupplierGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierGroups)

        ''' <summary>
        ''' This uses the same joining template as Locations, applied to supplier groups.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[SupplierGroup] WHERE [SupplierGroupId] IN ({0});SELECT @Output")> _
        <Required()> _
        Public Property SupplierGroups() As String
            Get
                Return GetProperty(_SupplierGroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SupplierGroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SupplierSortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierSortCodes)

        ''' <summary>
        ''' This reads the same [cm].[SortCode] table as ProductSortCodes, so both filters draw
        ''' their codes from one set of sort codes.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 9, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        <Required()> _
        Public Property SupplierSortCodes() As String
            Get
                Return GetProperty(_SupplierSortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SupplierSortCodesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Decides whether a property may be written. Writes are always allowed while IsSerialized
        ''' is True. StartDate and EndDate may be written only when PeriodChoice is Custom. Every
        ''' other case is left to the base class. For example, with PeriodChoice at CurrentPeriod, a
        ''' check for StartDate returns False, while after switching to Custom the same check falls
        ''' through to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' This test comes before the period test so that writes made while IsSerialized is set
            ' are not blocked by the current period choice.
            If Me.IsSerialized Then
                Return True
            End If

            ' Only the two date fields are restricted here. PeriodChoice itself and every filter
            ' go straight to the base check.
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If Me.PeriodChoice <> Enumerations.FinancialPeriodAndDateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Adds the base rules first, then wires the shared financial date range rules. Those rules
        ''' receive the start, end and period choice field infos, plus UpdatePeriodChoice as the
        ''' handler for period choice changes.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                CommonRules.AddFinancialDateRangeRules(Of PurchasesByProductReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
            End With
        End Sub

        ''' <summary>
        ''' BypassPropertyChecks suspends CSLA's authorization and rule checks for property sets
        ''' made inside the Using block. Without it, a handler that writes StartDate or EndDate
        ''' while PeriodChoice is not Custom would be refused by CanWriteProperty, and each write
        ''' could set off further rule checks.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As PurchasesByProductReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Factory method for creating a purchases by product report object.
        ''' </summary>
        Public Overloads Shared Function GetReport(ByVal defaultTemplate As String) As PurchasesByProductReportPlatform
            ' Delegates to the base factory, passing the report title "Purchases by Product" and
            ' the caller's template name.
            Return ReportingBusinessBase(Of PurchasesByProductReportPlatform).GetObject("Purchases by Product", defaultTemplate)
        End Function

        ''' <summary>
        ''' LoadProperty sets the initial values without going through CanWriteProperty, rules or
        ''' change notification. Each of the seven ID-list filters starts as the string "-2". Both
        ''' sort orders start at Code, and GroupBy starts at None. StartDate and EndDate are not set
        ''' here.
        ''' </summary>
        Public Sub New()
            MyBase.LoadProperty(_ProductsProperty, "-2")
            MyBase.LoadProperty(_ProductSortCodesProperty, "-2")
            MyBase.LoadProperty(_ProductGroupsProperty, "-2")
            MyBase.LoadProperty(_LocationsProperty, "-2")
            MyBase.LoadProperty(_SuppliersProperty, "-2")
            MyBase.LoadProperty(_SupplierSortCodesProperty, "-2")
            MyBase.LoadProperty(_SupplierGroupsProperty, "-2")
            MyBase.LoadProperty(Of PurchasesByProductReportSupplierSortOrder)(_SupplierSortByProperty, PurchasesByProductReportSupplierSortOrder.Code)
            MyBase.LoadProperty(Of PurchasesByProductReportProductSortOrder)(_ProductSortByProperty, PurchasesByProductReportProductSortOrder.Code)
            MyBase.LoadProperty(Of PurchasesBySupplierReportGroupBy)(_GroupByProperty, PurchasesBySupplierReportGroupBy.None)
            MyBase.LoadProperty(Of Enumerations.FinancialPeriodAndDateChoice)(_PeriodChoiceProperty, Enumerations.FinancialPeriodAndDateChoice.CurrentPeriod)

            'Initialise business rules by checking the period choice rules first
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ' The full check then runs every rule, including the Required ones, against the values
            ' loaded above, so the object's validity is known before any edit.
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Opens a company connection of the Platform type and builds a report command for the
        ''' stored procedure [rpt].[PurchasesByProduct]. The Using blocks dispose the command and
        ''' the manager even if the call throws.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[PurchasesByProduct]")
                    ' Each ID-list string is passed through AddTableParameter. All seven filters
                    ' are sent on every run, whatever their values.
                    cmd.Parameters.AddTableParameter("@ProductId", Me.Products)
                    cmd.Parameters.AddTableParameter("@ProductGroupId", Me.ProductGroups)
                    cmd.Parameters.AddTableParameter("@ProductSortCodeId", Me.ProductSortCodes)
                    cmd.Parameters.AddTableParameter("@SupplierId", Me.Suppliers)
                    cmd.Parameters.AddTableParameter("@SupplierGroupId", Me.SupplierGroups)
                    cmd.Parameters.AddTableParameter("@SupplierSortCodeId", Me.SupplierSortCodes)
                    cmd.Parameters.AddTableParameter("@LocationId", Me.Locations)
                    ' The dates go as plain values. By this point they hold whatever the period
                    ' choice rules or a Custom edit left in them.
                    cmd.Parameters.AddWithValue("@StartDate", Me.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", Me.EndDate)
                    ' The base loader gets the command along with the names Company and Purchases
                    ' for the result tables.
                    Return MyBase.LoadDataSet(cmd, New String() {"Company", "Purchases"})
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
