Imports System.Data.SqlClient
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Inventory

''' <summary>
''' Product inactivity report. StartDate is derived from PeriodChoice by a business rule, and it can
''' only be edited by hand when PeriodChoice is Custom.
''' </summary>
<Serializable()> _
Public Class InactivityReportPlatform
    Inherits ReportingBusinessBase(Of InactivityReportPlatform)

#Region "Business Rules"

    ''' <summary>
    ''' Add the business rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        ' The rule is attached to PeriodChoice only, so editing StartDate never runs it.
        ValidationRules.AddRule(Of InactivityReportPlatform)(AddressOf PeriodAndDateChoiceChange, PeriodChoiceProperty)
    End Sub

    ''' <summary>
    ''' Do not allow the day to be changed when
    ''' one of the preset Period Choices are used.
    ''' </summary>
    Public Shared Function PeriodAndDateChoiceChange(ByVal target As InactivityReportPlatform, ByVal e As RuleArgs) As Boolean
        ' This rule is used only for its side effect on StartDate. It always returns True, so it
        ' never leaves the object with a broken rule.
        Dim selectedDate, dateToReturn As DateTime
        ' BypassPropertyChecks is needed because CanWriteProperty refuses StartDate unless
        ' PeriodChoice is Custom. Without it, the assignment below would be rejected for every
        ' preset period.
        Using target.BypassPropertyChecks
            ' The name check keeps the rule inert if it is ever run for another property.
            If e.PropertyName = "PeriodChoice" Then
                selectedDate = UserDefaultManager.GetManager.CM.SystemDate
                Select Case target.PeriodChoice
                    Case PeriodDateChoice.LastThreeMonths
                        ' AddMonths clamps the day to the end of the target month. For example, 31
                        ' May minus 3 months gives 28 or 29 February. The day is then discarded
                        ' below, so StartDate becomes 1 February.
                        dateToReturn = selectedDate.Date.AddMonths(-3)
                    Case PeriodDateChoice.LastSixMonths
                        dateToReturn = selectedDate.Date.AddMonths(-6)
                    Case PeriodDateChoice.LastNineMonths
                        dateToReturn = selectedDate.Date.AddMonths(-9)
                    Case PeriodDateChoice.LastYear
                        dateToReturn = selectedDate.Date.AddYears(-1)
                    Case PeriodDateChoice.LastTwoYears
                        dateToReturn = selectedDate.Date.AddYears(-2)
                    Case PeriodDateChoice.LastThreeYears
                        dateToReturn = selectedDate.Date.AddYears(-3)
                    ' Custom deliberately computes nothing, so dateToReturn stays at its default
                    ' value. The check below ensures that value is never written, and a custom
                    ' StartDate keeps whatever the user entered.
                    Case PeriodDateChoice.Custom
                End Select
                If target.PeriodChoice <> PeriodDateChoice.Custom Then
                    ' StartDate is snapped to the first day of the month. For example, 17 August
                    ' minus 6 months gives 17 February, which is stored as 1 February.
                    target.StartDate = New DateTime(dateToReturn.Year, dateToReturn.Month, 1)
                End If
            End If
        End Using
        Return True
    End Function

#End Region

#Region "Properties"

#Region "Enums"

    ''' <summary>
    ''' The period choice for aged sales analysis.
    ''' </summary>
    ''' <remarks>
    ''' Override enum messages w/ local resource file due to unique visions
    ''' </remarks>
    Public Enum PeriodDateChoice
        ''' <summary>
        ''' The members have no explicit values, so they number from 0 by position. LastThreeMonths
        ''' is 0 and is also the enum's default. Inserting a member shifts the numbers of every
        ''' member after it.
        ''' </summary>
        LastThreeMonths
        LastSixMonths
        LastNineMonths
        LastYear
        LastTwoYears
        LastThreeYears
        Custom
    End Enum

    ''' <summary>
    ''' Enum to hold the list of sort options
    ''' </summary>
    ''' <remarks>
    ''' Override enum messages w/ local resource file due to unique visions
    ''' </remarks>
    Public Enum InactivityReportSortBy
        ''' <summary>
        ''' Starts at 1, so the default value 0 is not a member. The constructor loads Code
        ''' explicitly.
        ''' </summary>
        Code = 1
        Description = 2
    End Enum

    ''' <summary>
    ''' Enum to hold the list of Group By options
    ''' </summary>
    ''' <remarks>
    ''' Override enum messages w/ local resource file due to unique visions
    ''' </remarks>
    Public Enum InactivityReportGroupBy
        ''' <summary>
        ''' Starts at 1 like the sort order. None has to be loaded explicitly.
        ''' </summary>
        None = 1
        [Group] = 2
        SortCode = 3
    End Enum

#End Region

#Region "Period Choice"

    ''' <summary>
    ''' Gets or sets the period choice used.
    ''' </summary>
    ''' <value>The period choice.</value>
    ''' <returns>A value of type <see cref="PeriodDateChoice"> PeriodChoice </see></returns>
    ''' <remarks></remarks>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Filtering, GetType(PeriodDateChoice), 0)> _
    Public Property PeriodChoice() As PeriodDateChoice
        Get
            Return GetProperty(PeriodChoiceProperty)
        End Get
        Set(ByVal Value As PeriodDateChoice)
            SetProperty(PeriodChoiceProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly PeriodChoiceProperty As PropertyInfo(Of PeriodDateChoice) = RegisterProperty(Of PeriodDateChoice)(Function(c) c.PeriodChoice)

#End Region

#Region "Start Date"

    ''' <summary>
    ''' Gets or sets the <see cref="Date">Start Date</see>.
    ''' </summary>
    ''' <value>The start date.</value>
    ''' <returns>A value of type <see cref="Date"> start date </see></returns>
    ''' <remarks></remarks>
    <ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 1)> _
    Public Property StartDate() As Date
        Get
            Return GetProperty(StartDateProperty)
        End Get
        Set(ByVal Value As Date)
            SetProperty(StartDateProperty, Value)
        End Set
    End Property
    ''' <summary>
    ''' The constructor never loads StartDate. Its first value comes from the PeriodChoice rule when
    ''' CheckRules runs.
    ''' </summary>
    Private Shared ReadOnly StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)

#End Region

#Region "IncludeInactive"

    ''' <summary>
    ''' Gets or sets the <see cref="Boolean"> IncludeInactive </see>.
    ''' </summary>
    ''' <value>If we are to print inactive items.</value>
    ''' <returns>A value of type <see cref="Boolean"> IncludeInactive </see></returns>
    ''' <remarks></remarks>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 5)> _
    Public Property IncludeInactive() As Boolean
        Get
            Return GetProperty(IncludeInactiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(IncludeInactiveProperty, value)
        End Set
    End Property
    Private Shared ReadOnly IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)

#End Region

#Region "Exclude Zero Quantities"

    ''' <summary>
    ''' Gets or sets the <see cref="Boolean"> ExcludeZeroQuantities </see>.
    ''' </summary>
    ''' <value>If we are to exclude zero quantities.</value>
    ''' <returns>A value of type <see cref="Boolean"> ExcludeZeroQuantities </see></returns>
    ''' <remarks></remarks>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 6)> _
    Public Property ExcludeZeroQuantities() As Boolean
        Get
            Return GetProperty(ExcludeZeroQuantitiesProperty)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(ExcludeZeroQuantitiesProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly ExcludeZeroQuantitiesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ExcludeZeroQuantities)

#End Region

#Region "Groups"

    ''' <summary>
    ''' The Group IDs to include.
    ''' </summary>
    ''' <returns>A string in CSV format of ids</returns>
    ''' <remarks></remarks>
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ProductGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] " & _
                                                                                                                                         "FROM [ic].[ProductGroup] WHERE [ProductGroupId] IN ({0});" & _
                                                                                                                                         "SELECT @Output")> _
    Public Property Groups() As String
        Get
            Return GetProperty(GroupsProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(GroupsProperty, Value)
        End Set
    End Property
    ''' <summary>
    ''' The attribute's SQL reads names from [ic].[ProductGroup] by ProductGroupId, so the ids in
    ''' this CSV are product group ids.
    ''' </summary>
    Private Shared ReadOnly GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)

#End Region

#Region "Sort Codes"

    ''' <summary>
    ''' The Sort Code IDs to include.
    ''' </summary>
    ''' <returns>A string in CSV format of ids</returns>
    ''' <remarks></remarks>
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] " & _
                                                                                                                                             "FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});" & _
                                                                                                                                             "SELECT @Output")> _
    Public Property SortCodes() As String
        Get
            Return GetProperty(SortCodesProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(SortCodesProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)

#End Region

#Region "Locations"

    ''' <summary>
    ''' The Location IDs to include.
    ''' </summary>
    ''' <returns>A string in CSV format of ids</returns>
    ''' <remarks></remarks>
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] " & _
                                                                                                                                                   "FROM [ic].[Location] WHERE [LocationId] IN ({0});" & _
                                                                                                                                                   "SELECT @Output")> _
    Public Property Locations() As String
        Get
            Return GetProperty(LocationsProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(LocationsProperty, Value)
        End Set
    End Property
    Private Shared ReadOnly LocationsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Locations)

#End Region

#Region "Sort By"

    ''' <summary>
    ''' gets or sets the Sort By type.
    ''' </summary>
    ''' <value>The sort by type.</value>
    ''' <returns>A value of type <see cref="InactivityReportSortBy">InactivityReportSortBy</see></returns>
    ''' <remarks></remarks>
    <Required()> _
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(InactivityReportSortBy), 0)> _
    Public Property SortBy() As InactivityReportSortBy
        Get
            Return GetProperty(SortByProperty)
        End Get
        Set(ByVal value As InactivityReportSortBy)
            SetProperty(SortByProperty, value)
        End Set
    End Property
    Private Shared ReadOnly SortByProperty As PropertyInfo(Of InactivityReportSortBy) = RegisterProperty(Of InactivityReportSortBy)(Function(c) c.SortBy)

#End Region

#Region "Group By"

    ''' <summary>
    ''' gets or sets the Group By type.
    ''' </summary>
    ''' <value>The Group by type.</value>
    ''' <returns>A value of type <see cref="InactivityReportGroupBy">InactivityReportGroupBy</see></returns>
    ''' <remarks></remarks>
    <Required()> _
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(InactivityReportGroupBy), 1)> _
    Public Property GroupBy() As InactivityReportGroupBy
        Get
            Return GetProperty(GroupByProperty)
        End Get
        Set(ByVal value As InactivityReportGroupBy)
            SetProperty(GroupByProperty, value)
        End Set
    End Property
    Private Shared ReadOnly GroupByProperty As PropertyInfo(Of InactivityReportGroupBy) = RegisterProperty(Of InactivityReportGroupBy)(Function(c) c.GroupBy)

#End Region

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Creates an instance of the report.
    ''' </summary>
    Public Sub New()
        ' Initialise data
        LoadProperty(Of String)(GroupsProperty, "-2")
        ' Like the other report, each id list starts as the literal "-2" rather than empty, and it
        ' reaches the procedure unchanged unless a selection replaces it.
        LoadProperty(Of String)(SortCodesProperty, "-2")
        LoadProperty(Of String)(LocationsProperty, "-2")
        LoadProperty(Of InactivityReportGroupBy)(GroupByProperty, InactivityReportGroupBy.None)
        LoadProperty(Of InactivityReportSortBy)(SortByProperty, InactivityReportSortBy.Code)
        ' The default period is LastThreeMonths. The CheckRules call below runs the PeriodChoice
        ' rule, which turns this into StartDate. If CheckRules is removed, StartDate stays at the
        ' Date default.
        LoadProperty(Of PeriodDateChoice)(PeriodChoiceProperty, PeriodDateChoice.LastThreeMonths)
        ' Inactive items are included by default here. In the gross profit report,
        ' IncludeInactiveProducts starts as False.
        LoadProperty(Of Boolean)(IncludeInactiveProperty, True)
        LoadProperty(Of Boolean)(ExcludeZeroQuantitiesProperty, False)
        ' CheckRules must come after PeriodChoice is loaded, because the rule reads PeriodChoice
        ' to compute StartDate.
        ValidationRules.CheckRules()
    End Sub

#End Region

#Region "Common"

    Public Shared Function GetReport(ByVal defaultTemplate As String) As InactivityReportPlatform
        Return GetObject("Product Inactivity", defaultTemplate)
    End Function

#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' Gets or sets whether a property is available to be set.
    ''' </summary>
    ''' <param name="propertyName">Name of property.</param>
    ''' <returns>A value of <see langword="True"/> if the property can be written to.</returns>
    ''' <remarks></remarks>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        ' While IsSerialized is true, every property is writable and the Custom check below is
        ' skipped.
        If IsSerialized Then Return True
        ' StartDate is read-only for every preset period. Only Custom lets it be set through the
        ' property, and the rule writes it only through BypassPropertyChecks.
        If propertyName.Equals(StartDateProperty.Name) Then
            If PeriodChoice <> PeriodDateChoice.Custom Then
                Return False
            End If
        End If
        Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region "Methods"

    ''' <summary>
    ''' Runs [rpt].[ProductInactivityList] with the current filters. The command is disposed before
    ''' the manager that owns its connection, including on the early Return.
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[ProductInactivityList]")
                ' For a preset period this is always the first day of a month. For Custom, it is
                ' the date exactly as entered and is not snapped.
                cmd.Parameters.AddWithValue("@StartDate", StartDate)
                cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                cmd.Parameters.AddWithValue("@ExcludeZeroQuantities", ExcludeZeroQuantities)
                cmd.Parameters.AddTableParameter("@LocationId", Locations)
                cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)
                cmd.Parameters.AddTableParameter("@GroupId", Groups)
                Return LoadDataSet(cmd, "Company", "Product")
            End Using
        End Using
    End Function

#End Region

End Class

End Namespace
