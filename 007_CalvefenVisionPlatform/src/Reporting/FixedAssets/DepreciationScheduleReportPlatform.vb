' Collects the inputs for the depreciation schedule and runs it: a date range tied to a financial
' period choice, one depreciation book, list filters for assets, groups and locations, and three
' include flags. The constructor loads defaults, including the company book id read from the
' database, and then checks rules. The shared financial date-range rules are registered on the
' three date properties and call UpdatePeriodChoice. CanWriteProperty locks both dates unless the
' choice is Custom. GetReportData passes every value to [rpt].[FixedAssetDepreciationSchedule] and
' returns the result as a DataSet.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Extensions.FinancialYearExtensions
Imports Calvefen.Vision.Platform.Utilities
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.FixedAssets
    <Serializable()> _
    Public Class DepreciationScheduleReportPlatform
        Inherits ReportingBusinessBase(Of DepreciationScheduleReportPlatform)
        Implements IDateRange

#Region " Properties "

        ''' <summary>
        ''' No member has the value 0, so a field left at its Integer default matches none of them;
        ''' the constructor sets Code explicitly.
        ''' </summary>
        Public Enum DepreciationScheduleReportSortBy
            Code = 1
            Description = 2
        End Enum

        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of DepreciationScheduleReportSortBy) = RegisterProperty(Of DepreciationScheduleReportSortBy)(Function(c) c.SortBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookupEdit", ParameterControlCategory.Sorting, GetType(DepreciationScheduleReportPlatform.DepreciationScheduleReportSortBy))> _
        Public Property SortBy() As DepreciationScheduleReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal Value As DepreciationScheduleReportSortBy)
                SetProperty(_SortByProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)

        ''' <summary>
        ''' Implements IDateRange; its value decides whether StartDate and EndDate can be written
        ''' (see CanWriteProperty).
        ''' </summary>
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal Value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)

        ''' <summary>
        ''' Writable through CanWriteProperty only while PeriodChoice is Custom, or while
        ''' IsSerialized is True; the same holds for EndDate.
        ''' </summary>
        Public Property StartDate() As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal Value As Date)
                SetProperty(_StartDateProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)

        Public Property EndDate() As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal Value As Date)
                SetProperty(_EndDateProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _DepreciationBookProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DepreciationBook)
        ''' <summary>
        ''' Required. The SQL template's {0} takes the selected ids, and the query joins the
        ''' matching Code values into one comma-separated string. COALESCE starts the string on the
        ''' first row, so no leading comma appears: for ids whose codes are A and B, the result is
        ''' "A,B".
        ''' </summary>
        <Required(), ReportParameter("Calvefen.Vision.WinUI.Controls.DepreciationBookLookupEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [fa].[DepreciationBook] WHERE [DepreciationBookId] IN ({0}); SELECT @Output")> _
        Public Property DepreciationBook() As Integer
            Get
                Return GetProperty(_DepreciationBookProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_DepreciationBookProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _FixedAssetsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FixedAssets)
        ''' <summary>
        ''' Kept as a string and sent to the procedure as a table parameter. It is marked
        ''' ReportRequired rather than Required, and its template builds the same comma-separated
        ''' code list from FixedAsset rows.
        ''' </summary>
        <ReportRequired(), ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.FixedAssetCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [fa].[FixedAsset] WHERE [FixedAssetId] IN ({0});SELECT @Output")>
        Public Property FixedAssets() As String
            Get
                Return GetProperty(_FixedAssetsProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_FixedAssetsProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        ''' <summary>
        ''' Same code-list template as FixedAssets, read from FixedAssetGroup by FixedAssetGroupId.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.FixedAssetGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [fa].[FixedAssetGroup] WHERE [FixedAssetGroupId] IN ({0});SELECT @Output")>
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_GroupsProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _LocationsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Locations)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @OutPut NVARCHAR(255) SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [fa].[Location] WHERE [LocationId] IN ({0}); SELECT @Output")>
        Public Property Locations() As String
            Get
                Return GetProperty(_LocationsProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_LocationsProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 7)> _
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IncludeInactiveProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeZeroDepreciationAndNetValueProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeZeroDepreciationAndNetValue)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8)> _
        Public Property IncludeZeroDepreciationAndNetValue() As Boolean
            Get
                Return GetProperty(_IncludeZeroDepreciationAndNetValueProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IncludeZeroDepreciationAndNetValueProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeEstimatedDataProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeEstimatedData)
        ''' <summary>
        ''' Defaults to False in the constructor, while the other two include flags default to True.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 10)> _
        Public Property IncludeEstimatedData() As Boolean
            Get
                Return GetProperty(_IncludeEstimatedDataProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_IncludeEstimatedDataProperty, Value)
            End Set
        End Property

#End Region

#Region " Overrides "

        ''' <summary>
        ''' Setting the source list replaces only the FixedAssets filter, and the value cannot be
        ''' read back through this property.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(ByVal value As String)
                FixedAssets = value
            End Set
        End Property

        ''' <summary>
        ''' Grants every property while IsSerialized is True. Otherwise StartDate and EndDate are
        ''' refused unless PeriodChoice is Custom: with CurrentYear a call for StartDate returns
        ''' False, and with Custom it falls through to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If IsSerialized Then Return True

            If ((propertyName = _StartDateProperty.Name) OrElse (propertyName = _EndDateProperty.Name)) AndAlso (PeriodChoice <> FinancialPeriodAndDateChoice.Custom) Then Return False

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                ' Registers the shared financial date-range rules on StartDate, EndDate and
                ' PeriodChoice, passing UpdatePeriodChoice as the delegate the rules call.
                Calvefen.Vision.Platform.Validation.CommonRules.AddFinancialDateRangeRules(Of DepreciationScheduleReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
            End With
        End Sub

        ''' <summary>
        ''' Runs the shared FinancialPeriodAndDateChoiceChange rule inside BypassPropertyChecks, so
        ''' any property sets it makes skip the authorization and rule checks. Without the bypass,
        ''' CanWriteProperty would refuse StartDate and EndDate whenever PeriodChoice is not Custom.
        ''' The Using block ends the bypass even if the rule throws.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As DepreciationScheduleReportPlatform, ByVal e As RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return Calvefen.Vision.Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Uses LoadProperty throughout, which sets values without authorization checks, rule runs
        ''' or change notification, so every default is in place before any rule is checked.
        ''' </summary>
        Public Sub New()
            ' Reads the DepreciationBookId of the book flagged IsCompanyBook = 1 as the default
            ' book; the SQL is assembled only from fixed literals.
            LoadProperty(_DepreciationBookProperty, ScalarCommand.Execute(Of Integer?)( _
                    String.Format("SELECT {0}
									   FROM {1}
									  WHERE {2} = 1", "DepreciationBookId", "[fa].[DepreciationBook]", "IsCompanyBook")))

            LoadProperty(_SortByProperty, DepreciationScheduleReportSortBy.Code)
            ' With CurrentYear, CanWriteProperty keeps both dates locked until PeriodChoice
            ' becomes Custom.
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentYear)
            LoadProperty(_FixedAssetsProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_LocationsProperty, "-2")
            LoadProperty(_IncludeInactiveProperty, True)
            LoadProperty(_IncludeZeroDepreciationAndNetValueProperty, True)
            LoadProperty(_IncludeEstimatedDataProperty, False)

            ' Rules tied to PeriodChoice are checked on their own first, then every rule is
            ' checked, since LoadProperty ran none of them.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Factory "

        ''' <summary>
        ''' Creates the object through the base GetObject under the name "Depreciation Schedule"
        ''' with the caller's default template.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As DepreciationScheduleReportPlatform
            Return GetObject("Depreciation Schedule", defaultTemplate)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Opens a Platform company connection, fills the procedure's parameters from the current
        ''' properties and loads the results. Both Using blocks dispose the command and the
        ''' connection manager on return or on error.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = ConnectionManager.CreateReportCommand(manager.Connection, "[rpt].[FixedAssetDepreciationSchedule]")
                    command.Parameters.AddWithValue("@StartDate", Me.StartDate)
                    command.Parameters.AddWithValue("@EndDate", Me.EndDate)
                    command.Parameters.AddWithValue("@DepreciationBookId", Me.DepreciationBook)
                    ' The three list filters are sent as table parameters built from their strings
                    ' by AddTableParameter, while scalar values go through AddWithValue.
                    command.Parameters.AddTableParameter("@FixedAssetId", Me.FixedAssets)
                    command.Parameters.AddTableParameter("@GroupId", Me.Groups)
                    command.Parameters.AddTableParameter("@LocationId", Me.Locations)
                    command.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)
                    command.Parameters.AddWithValue("@IncludeZeroDepreciationAndNetValue", Me.IncludeZeroDepreciationAndNetValue)
                    command.Parameters.AddWithValue("@IncludeEstimatedData", Me.IncludeEstimatedData)

                    ' LoadDataSet receives the table names Company and FixedAssets for the
                    ' returned results.
                    Return LoadDataSet(command, "Company", "FixedAssets")
                End Using
            End Using
        End Function

#End Region

    End Class
End Namespace
