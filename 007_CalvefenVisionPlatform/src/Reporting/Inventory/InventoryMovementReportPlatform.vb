' Holds the parameters for two inventory reports, product movement and product significance, and
' runs each report's stored procedure with them. Each class loads its defaults in the constructor,
' then runs its validation rules once so that period-driven values are settled before any user
' edit. The UI edits the properties described by their ReportParameter attributes, while
' CanWriteProperty locks fields whose value comes from a preset choice. Rule callbacks run under
' BypassPropertyChecks so they can write those locked fields. GetReportData then copies the
' current values into SQL parameters and loads the result tables into a DataSet.
Imports Csla
Imports System.ComponentModel
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports System.Text.RegularExpressions


Namespace Reporting.Inventory


    ''' <summary>
    ''' Movement report parameters: product, group, sort-code and location filters, inactive and
    ''' zero-quantity switches, a financial date range, and sort and group choices.
    ''' </summary>
    <Serializable()> _
    Public Class InventoryMovementReportPlatform : Inherits ReportingBusinessBase(Of InventoryMovementReportPlatform) _
                                 : Implements IDateRange

#Region "Constructors"

        ''' <summary>
        ''' LoadProperty stores each default directly, without the rule checks or change
        ''' notification that SetProperty would trigger, so the rules run only in the two explicit
        ''' calls below.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            LoadProperty(_ProductsProperty, "-2")
            LoadProperty(_ProductSortCodesProperty, "-2")
            LoadProperty(_ProductGroupsProperty, "-2")
            LoadProperty(_LocationsProperty, "-2")
            LoadProperty(_IncludeInactiveProductsProperty, False)
            LoadProperty(_ShowProductsWithZeroQuantityProperty, False)
            LoadProperty(_SortByProperty, InventoryMovementReportSortOrder.ProductCode)
            LoadProperty(_GroupByProperty, InventoryMovementReportGroupBy.None)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)

            ' This report has more complexity around the date ranges and requirements so rather than manage each of the 
            ' rules we simply re-evaluate all the rules when there is a period change    
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ' The full pass runs after the PeriodChoice rules, so any values those rules derive
            ' from CurrentPeriod are in place before every other rule is evaluated against them.
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region "Properties & Methods"

        ' Sort and group by properties

        Public Enum InventoryMovementReportSortOrder
            ''' <summary>
            ''' The values start at 1, so a zero value does not match any member of this enum.
            ''' </summary>
            ProductDescription = 1
            ProductCode = 2
        End Enum

        ''' <summary>
        ''' None is the constructor's default; with it, no grouping is chosen.
        ''' </summary>
        Public Enum InventoryMovementReportGroupBy
            None = 1
            Location = 2
            GroupCode = 3
            SortCode = 4
        End Enum

''' <summary>
''' In the Sorting category, this takes order 0 and GroupBy takes order 1. The control name refers
''' to a lookup editor that is filled from the enum type given here.
''' </summary>
<ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", _
       ParameterControlCategory.Sorting, _
       GetType(InventoryMovementReportSortOrder), 0)> _
        Public Property SortBy As InventoryMovementReportSortOrder
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(value As InventoryMovementReportSortOrder)
                SetProperty(_SortByProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of InventoryMovementReportSortOrder) _
            = RegisterProperty(Of InventoryMovementReportSortOrder)(Function(c) c.SortBy)

<ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", _
       ParameterControlCategory.Sorting, _
       GetType(InventoryMovementReportGroupBy), 1)> _
        Public Property GroupBy As InventoryMovementReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(value As InventoryMovementReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of InventoryMovementReportGroupBy) _
            = RegisterProperty(Of InventoryMovementReportGroupBy)(Function(c) c.GroupBy)

        ' IDateRange Implementation
         
        Protected Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        <ReportParameter("DevExpress.XtraEditors.DateEdit", _
            ParameterControlCategory.Filtering, _
            0)> _
        Public Property StartDate As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        <ReportParameter("DevExpress.XtraEditors.DateEdit", _
            ParameterControlCategory.Filtering, _
            1)> _
        Public Property EndDate As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Locations)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit", _
            ParameterControlCategory.Filtering, _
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
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductCheckedComboBoxEdit", _
            ParameterControlCategory.Filtering, _
            4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[Product] WHERE [ProductId] IN ({0});SELECT @Output")> _
        Public Property Products As String
            Get
                Return GetProperty(_ProductsProperty)
            End Get
            Set(value As String)
                SetProperty(_ProductsProperty, value)

            End Set
        End Property

        ' The first setting of value will check the all state so set to '-2'
        Private Shared ReadOnly _ProductGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductGroups)
        ''' <summary>
        ''' Products and Locations do not carry Required, but this list does. The constructor still
        ''' loads it with "-2" so the value starts out non-empty.
        ''' </summary>
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", _
            ParameterControlCategory.Filtering, _
            5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});SELECT @Output")> _
        Public Property ProductGroups As String
            Get
                Return GetProperty(_ProductGroupsProperty)
            End Get
            Set(value As String)
                SetProperty(_ProductGroupsProperty, value)
            End Set
        End Property

        ' The first setting of value will check the all state so set to '-2'
        Private Shared ReadOnly _ProductSortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductSortCodes)
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit", _
            ParameterControlCategory.Filtering, _
            6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        Public Property ProductSortCodes As String
            Get
                Return GetProperty(_ProductSortCodesProperty)
            End Get
            Set(value As String)
                SetProperty(_ProductSortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProductsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactiveProducts)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", _
       ParameterControlCategory.Filtering, _
       7)> _
        Public Property IncludeInactiveProducts As Boolean
            Get
                Return GetProperty(_IncludeInactiveProductsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProductsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ShowProductsWithZeroQuantityProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowProductsWithZeroQuantity)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", _
       ParameterControlCategory.Filtering, _
       8)> _
        Public Property ShowProductsWithZeroQuantity As Boolean
            Get
                Return GetProperty(_ShowProductsWithZeroQuantityProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ShowProductsWithZeroQuantityProperty, value)
            End Set
        End Property

#End Region

#Region "Validation & Rules"

        ' Enable or disable dates
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' While IsSerialized is set, every property is writable. The date lock below therefore
            ' does not block writes made in that state.
            If Me.IsSerialized Then
                Return True
            Else

                ' Start and end date only enabled if personalise date selected
                If propertyName.Equals(_StartDateProperty.Name) OrElse
                    propertyName.Equals(_EndDateProperty.Name) Then
                    ' Any choice other than Custom makes both dates read-only, because the period
                    ' rules supply them. Other property names, and the dates under Custom, go on
                    ' to the base check.
                    If Not Me.PeriodChoice = FinancialPeriodAndDateChoice.Custom Then
                        Return False
                    End If
                End If
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        Protected Overrides Sub AddBusinessRules()
            ' The base rules are added first. The shared financial date-range rules are then
            ' attached to the start date, end date and period choice properties, with
            ' UpdatePeriodChoice as the callback used when a period must be re-evaluated.
            MyBase.AddBusinessRules()
            With ValidationRules
                ' Standard start and end date range rules
                Platform.Validation.CommonRules.AddFinancialDateRangeRules(Of InventoryMovementReportPlatform)(Me.ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
            End With
        End Sub

        ' Handles changes to the end date, re-evaluate which period the end date matches
        Private Shared Function UpdatePeriodChoice(target As InventoryMovementReportPlatform, e As RuleArgs) As Boolean
            Dim returnValue As Boolean
            ' BypassPropertyChecks makes property writes inside the helper skip authorization and
            ' rule checks. Without it, CanWriteProperty above would reject date writes whenever
            ' PeriodChoice is not Custom. Disposing the Using block turns the checks back on even
            ' if the helper throws.
            Using target.BypassPropertyChecks
                returnValue = Platform.Validation.CommonRules. _
                    FinancialPeriodAndDateChoiceChange(target, e)
            End Using
            ' The helper's Boolean result is what the rule reports as valid or broken for this
            ' object.
            Return returnValue
        End Function

#End Region

#Region "Object Creation & Fetching"

        Public Shared Function GetReport(defaultTemplate As String) As InventoryMovementReportPlatform
            ' The report name passed here and the caller's template are all that GetObject
            ' receives to build the instance.
            Return GetObject("Product Movement", defaultTemplate)
        End Function

#End Region

#Region "Data Access"

        ''' <summary>
        ''' The outer Using releases the connection manager and the inner Using disposes the
        ''' command. Both still happen when Return runs inside them or when LoadDataSet throws.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            ' Execute the relevant stored procedure
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[InventoryMovement]")
                    ' The four id-list strings, including any "-2" defaults, are passed as table
                    ' parameters through the AddTableParameter extension. The procedure receives
                    ' them exactly as stored.
                    cmd.Parameters.AddTableParameter("@ProductId", Products)
                    cmd.Parameters.AddTableParameter("@ProductGroupId", ProductGroups)
                    cmd.Parameters.AddTableParameter("@ProductSortCodeId", ProductSortCodes)
                    cmd.Parameters.AddTableParameter("@LocationId", Locations)
                    cmd.Parameters.AddWithValue("@IncludeInactiveProducts", IncludeInactiveProducts)
                    cmd.Parameters.AddWithValue("@ShowProductsWithZeroQty", ShowProductsWithZeroQuantity)
                    ' Under Custom, these dates are the ones the user typed. Under any other
                    ' choice, they are whatever the period rules last wrote.
                    cmd.Parameters.AddWithValue("@StartDate", StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", EndDate)

                    ' The name array gives labels for the returned tables, "Company" and
                    ' "Product", which is how the report layout refers to them.
                    Return LoadDataSet(cmd, New String() {"Company", "Product"})
                End Using
            End Using
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Significance report parameters: group and sort-code filters, a financial date range, a sort
    ''' order, and a top-N limit. The limit is either taken from a preset or typed in when Custom is
    ''' chosen.
    ''' </summary>
    <Serializable()> _
    Public Class InventorySignificanceListReportPlatform : Inherits ReportingBusinessBase(Of InventorySignificanceListReportPlatform) _
                                   : Implements IDateRange

#Region "Constructors"

        Public Sub New()
            MyBase.New()
            LoadProperty(_ProductSortCodesProperty, "-2")
            LoadProperty(_ProductGroupsProperty, "-2")
            LoadProperty(_SortByProperty, InventorySignificanceListReportSortOrder.GrossProfit)
            ' TopTen and 10 must be loaded as a matching pair here, because LoadProperty does not
            ' fire UpdateTopNumberChoice, which normally keeps the two in step.
            LoadProperty(_TopNumberChoiceProperty, TopNumberRecordChoice.TopTen)
            LoadProperty(_TopRecordsProperty, 10)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            ' As in the movement report, the PeriodChoice rules run before the full pass, so the
            ' dates are derived from CurrentPeriod first.
            Me.ValidationRules.CheckRules(_PeriodChoiceProperty) ' The rule we want to check
            Me.ValidationRules.CheckRules() ' We also want to initialise any other rules
        End Sub

#End Region

#Region "Properties and methods"

        Public Enum InventorySignificanceListReportSortOrder
            GrossProfit = 1
            SalesValue = 2
        End Enum

<ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", _
       ParameterControlCategory.Sorting, _
       GetType(InventorySignificanceListReportSortOrder), 0)> _
        Public Property SortBy As InventorySignificanceListReportSortOrder
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(value As InventorySignificanceListReportSortOrder)
                SetProperty(_SortByProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of InventorySignificanceListReportSortOrder) _
            = RegisterProperty(Of InventorySignificanceListReportSortOrder)(Function(c) c.SortBy)

        Public Enum PeriodDateChoice As Integer
            LastThreeMonths = 0
            LastSixMonths = 1
            LastNineMonths = 2
            LastYear = 3
            LastTwoYears = 4
            LastThreeYears = 5
            Custom = 6
        End Enum

        ' IDateRange Implementation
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
        ''' Unlike the movement report, neither date here has a ReportParameter attribute. Both are
        ''' still locked by CanWriteProperty unless PeriodChoice is Custom.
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

        ' The first setting of value will check the all state so set to '-2'
        Private Shared ReadOnly _ProductGroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductGroups)
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", _
            ParameterControlCategory.Filtering, _
            3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});SELECT @Output")> _
        Public Property ProductGroups As String
            Get
                Return GetProperty(_ProductGroupsProperty)
            End Get
            Set(value As String)
                SetProperty(_ProductGroupsProperty, value)
            End Set
        End Property

        ' The first setting of value will check the all state so set to '-2'
        Private Shared ReadOnly _ProductSortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProductSortCodes)
        <Required()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductSortCodeCheckedComboBoxEdit", _
            ParameterControlCategory.Filtering, _
            4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        Public Property ProductSortCodes As String
            Get
                Return GetProperty(_ProductSortCodesProperty)
            End Get
            Set(value As String)
                SetProperty(_ProductSortCodesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Every choice except Custom maps to a fixed count in UpdateTopNumberChoice, and All maps
        ''' to 0. Custom sets no count and leaves TopRecords as it was.
        ''' </summary>
        Public Enum TopNumberRecordChoice As Integer
            All = 0
            TopTen = 1
            TopTwenty = 2
            TopFifty = 3
            TopHundred = 4
            Custom = 5
        End Enum

        ''' <summary>
        ''' UpdateTopNumberChoice is added as a rule on this property, so changing the choice
        ''' rewrites TopRecords.
        ''' </summary>
        Protected Shared ReadOnly _TopNumberChoiceProperty As PropertyInfo(Of TopNumberRecordChoice) = _
            RegisterProperty(Of TopNumberRecordChoice)(Function(c) c.TopNumberChoice)
<ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", _
            ParameterControlCategory.Filtering, _
            GetType(TopNumberRecordChoice), 5)>
        Public Property TopNumberChoice As TopNumberRecordChoice
            Get
                Return GetProperty(_TopNumberChoiceProperty)
            End Get
            Set(value As TopNumberRecordChoice)
                SetProperty(_TopNumberChoiceProperty, value)
            End Set
        End Property

        Protected Shared ReadOnly _TopRecordsProperty As PropertyInfo(Of Integer) _
            = RegisterProperty(Of Integer)(Function(c) c.TopRecords)
''' <summary>
''' With Range(0, 1000000), TopRecords is bounded at 0 and 1,000,000. The spin editor can only
''' change it while TopNumberChoice is Custom.
''' </summary>
<ReportParameter("DevExpress.XtraEditors.SpinEdit", _
       ParameterControlCategory.Filtering, _
       6)>
        <Range(0, 1000000)>
        Public Property TopRecords As Integer
            Get
                Return GetProperty(_TopRecordsProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TopRecordsProperty, value)
            End Set
        End Property

#End Region

#Region "Object Creation & Fetching"

        Public Shared Function GetReport(defaultTemplate As String) As InventorySignificanceListReportPlatform
            Return GetObject("Product Significance", defaultTemplate)
        End Function

#End Region

#Region "Validation & Rules"

        ' Enable or disable dates and the number of top records
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' While IsSerialized is set, every property is writable, including TopRecords and the
            ' dates.
            If Me.IsSerialized Then
                Return True
            Else

                ' Start and end date only enabled if personalise date selected
                If propertyName = _StartDateProperty.Name OrElse
                    propertyName = _EndDateProperty.Name Then
                    If Not Me.PeriodChoice = FinancialPeriodAndDateChoice.Custom Then
                        Return False
                    End If
                End If

                ' Top records only enabled if a custom number is chosen
                If propertyName = _TopRecordsProperty.Name AndAlso Not Me.TopNumberChoice = TopNumberRecordChoice.Custom Then
                    Return False
                Else
                    Return MyBase.CanWriteProperty(propertyName)
                End If
            End If
        End Function

#End Region

#Region "Data Access"

        Public Overrides Function GetReportData() As DataSet
            ' Execute the relevant stored procedure
            Using cm As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' Only the group and sort-code lists go as table parameters here; there is no
                ' product or location filter.
                Using cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[InventorySignificance]")
                    cmd.Parameters.AddTableParameter("@ProductGroupId", ProductGroups)
                    cmd.Parameters.AddTableParameter("@ProductSortCodeId", ProductSortCodes)
                    cmd.Parameters.AddWithValue("@StartDate", StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", EndDate)
                    ' TopRecords is passed as @TopNumber. Choosing All therefore sends 0, and
                    ' TopHundred sends 100.
                    cmd.Parameters.AddWithValue("@TopNumber", TopRecords)
                    ' The enum value is passed directly, so the procedure receives its numeric
                    ' value, 1 or 2.
                    cmd.Parameters.AddWithValue("@SortOrder", SortBy)
                    Return LoadDataSet(cmd, New String() {"Company", "Product"})
                End Using

            End Using
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            With Me.ValidationRules
                ' Standard start and end date range rules
                Platform.Validation.CommonRules.AddFinancialDateRangeRules(Of InventorySignificanceListReportPlatform)( _
                                                        Me.ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
                ' Number of Top products rules
                .AddRule(Of InventorySignificanceListReportPlatform)(AddressOf UpdateTopNumberChoice, _TopNumberChoiceProperty)
            End With
        End Sub

        ' Handles changes to the end date, re-evaluate which period the end date matches
        Private Shared Function UpdatePeriodChoice(ByVal target As InventorySignificanceListReportPlatform, ByVal e As RuleArgs) As Boolean
            Dim returnValue As Boolean
            Using target.BypassPropertyChecks
                returnValue = Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
            Return returnValue
        End Function

        ' Rule that sets the number of top records when the top number choice changes
        Private Shared Function UpdateTopNumberChoice(ByVal target As InventorySignificanceListReportPlatform, ByVal e As RuleArgs) As Boolean
            ' The literal has to match the property name. If TopNumberChoice were renamed, this
            ' test would quietly stop matching and no preset would apply.
            If e.PropertyName = "TopNumberChoice" Then
                ' BypassPropertyChecks is needed because the presets are applied exactly when
                ' CanWriteProperty locks TopRecords, that is, whenever the choice is not Custom.
                Using target.BypassPropertyChecks
                    ' For example, switching to TopFifty sets TopRecords to 50. Switching then to
                    ' Custom matches no case, so 50 stays and becomes editable.
                    Select Case target.TopNumberChoice
                        Case TopNumberRecordChoice.All
                            target.TopRecords = 0
                        Case TopNumberRecordChoice.TopTen
                            target.TopRecords = 10
                        Case TopNumberRecordChoice.TopTwenty
                            target.TopRecords = 20
                        Case TopNumberRecordChoice.TopFifty
                            target.TopRecords = 50
                        Case TopNumberRecordChoice.TopHundred
                            target.TopRecords = 100
                    End Select
                End Using
            End If
            ' This rule always returns True, so it only syncs values and never marks the object
            ' invalid.
            Return True
        End Function

        ' Removes mention of top records if only one of the preset choices is used
        Public Overrides Function GetParameters() As System.Collections.Generic.Dictionary(Of String, Object)
            Dim parameters = MyBase.GetParameters()
            ' This requires the base dictionary to hold a String under "ParameterText". A missing
            ' key or a non-string value would throw here.
            If Not DirectCast(parameters("ParameterText"), String).Contains("Top Number Choice: Custom") Then
                ' [0-9]* also matches zero digits, so "Top Records: " is removed even with no
                ' number after it. Any separators around the removed text are left in place. For
                ' example, with TopTen chosen, "Top Records: 10" is removed, and with Custom
                ' chosen, the text is kept unchanged.
                parameters("ParameterText") = Regex.Replace(DirectCast(parameters("ParameterText"), String), "Top Records: [0-9]*", "")
            End If
            Return parameters
        End Function

#End Region

    End Class

End Namespace
