' Holds the parameters of a customer inactivity report and loads its data from the stored
' procedure [rpt].[CustomerInactivity]. The constructor sets defaults, and each list filter starts
' as "-2". It then runs the validation rules, which derive StartDate from the period choice. Each
' later change to PeriodChoice runs the rule again and moves StartDate to the first day of a month
' counted back from the system date. StartDate can be typed in directly only when the choice is
' Custom. GetReportData sends the dates, the inactive flag and every filter to the procedure and
' returns two named tables.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Reporting.Core
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Debtors

    ''' <summary>
    ''' Serializable because the object may be copied across boundaries; CanWriteProperty checks
    ''' IsSerialized so property writes still succeed in that state.
    ''' </summary>
    <Serializable>
    Public Class CustomerInactivityReportPlatform
        Inherits ReportingBusinessBase(Of CustomerInactivityReportPlatform)

#Region "Enumerations"

        ''' <summary>
        ''' Choices offered in the Sorting section of the parameter form; the constructor selects
        ''' Code.
        ''' </summary>
        Public Enum CustomerInactivityReportSortBy
            Code
            Name
        End Enum

        ''' <summary>
        ''' Each choice except Custom maps to a month or year offset in PeriodAndDateChoiceChange;
        ''' Custom is the only choice under which StartDate stays editable.
        ''' </summary>
        Public Enum PeriodDateChoice
            LastMonth
            LastThreeMonths
            LastSixMonths
            LastNineMonths
            LastYear
            LastTwoYears
            LastThreeYears
            Custom
        End Enum

#End Region

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Registered CSLA metadata behind SortBy; the constructor and the property accessors go
        ''' through it.
        ''' </summary>
        Public Shared _SortByProperty As PropertyInfo(Of CustomerInactivityReportSortBy) = RegisterProperty(Of CustomerInactivityReportSortBy)(Function(c) c.SortBy)
        ''' <summary>
        ''' SortBy is not among the parameters GetReportData sends to the stored procedure; it
        ''' reaches the report only through its ReportParameter attribute.
        ''' </summary>
        <Required>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(CustomerInactivityReportSortBy), 0)>
        Public Property SortBy() As CustomerInactivityReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As CustomerInactivityReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' PeriodChoice is never loaded in the constructor, so it begins at the enum's first
        ''' member, LastMonth.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of PeriodDateChoice) = RegisterProperty(Of PeriodDateChoice)(Function(c) c.PeriodChoice)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Filtering, GetType(PeriodDateChoice), 0)>
        Public Property PeriodChoice() As PeriodDateChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As PeriodDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' StartDate has two writers: the period rule, and the user when PeriodChoice is Custom;
        ''' CanWriteProperty refuses direct writes in all other cases.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        <ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 1)>
        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 2)>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The selected customer IDs are formatted into {0} of the attribute's SQL, which joins
        ''' their codes with commas for display; COALESCE keeps the first code free of a leading
        ''' comma, and the NVARCHAR(255) variable limits how long the joined text can be.
        ''' </summary>
        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customer)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) " &
                         "SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});" &
                         "SELECT @Output")>
        Public Property Customer() As String
            Get
                Return GetProperty(_CustomerProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CustomerProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Group)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) " &
                         "SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});" &
                         "SELECT @Output")>
        Public Property Group() As String
            Get
                Return GetProperty(_GroupProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCode)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) " &
                         "SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});" &
                         "SELECT @Output")>
        Public Property SortCode() As String
            Get
                Return GetProperty(_SortCodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TerritoryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territory)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.TerritoryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) " &
                         "SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Territory] WHERE [TerritoryId] IN ({0});" &
                         "SELECT @Output")>
        Public Property Territory() As String
            Get
                Return GetProperty(_TerritoryProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TerritoryProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IndustryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industry)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.IndustryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) " &
                         "SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Industry] WHERE [IndustryId] IN ({0});" &
                         "SELECT @Output")>
        Public Property Industry() As String
            Get
                Return GetProperty(_IndustryProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_IndustryProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerAnalysisCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 8, "DECLARE @Output NVARCHAR(255) " &
                         "SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [cm].[AnalysisCode] WHERE [AnalysisCodeId] IN ({0});" &
                         "SELECT @Output")>
        Public Property AnalysisCode() As String
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentative)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SalesRepresentativeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 9, "DECLARE @Output NVARCHAR(255) " &
                         "SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [dr].[SalesRepresentative] WHERE [SalesRepresentativeId] IN ({0});" &
                         "SELECT @Output")>
        Public Property SalesRepresentative() As String
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SalesRepresentativeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LocationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Location)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.LocationCheckedComboBoxEdit", ParameterControlCategory.Filtering, 10, "DECLARE @Output NVARCHAR(255) " &
                         "SELECT @Output = COALESCE(@Output + ',', '') + [Code] FROM [ic].[Location] WHERE [LocationId] IN ({0});" &
                         "SELECT @Output")>
        Public Property Location() As String
            Get
                Return GetProperty(_LocationProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_LocationProperty, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Decides whether a property may be written through its setter; LoadProperty and
        ''' BypassPropertyChecks do not pass through this check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' When IsSerialized is set, every property is writable, so restored values are not
            ' refused.
            If IsSerialized Then
                Return True
            End If

            ' Direct edits to StartDate are refused unless PeriodChoice is Custom, which keeps the
            ' date in step with the chosen period.
            If propertyName.Equals(_StartDateProperty.Name) AndAlso Not (PeriodChoice = PeriodDateChoice.Custom) Then
                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

        ''' <summary>
        ''' This is to add business rules
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' The rule is attached to PeriodChoice, so it runs each time that property is set and
            ' again when the constructor calls CheckRules.
            ValidationRules.AddRule(Of CustomerInactivityReportPlatform)(AddressOf PeriodAndDateChoiceChange, _PeriodChoiceProperty)
        End Sub

        ''' <summary>
        ''' The rule always returns True, so it never marks the object invalid; its only purpose is
        ''' to set StartDate as a side effect.
        ''' </summary>
        Public Shared Function PeriodAndDateChoiceChange(ByVal target As CustomerInactivityReportPlatform, ByVal e As RuleArgs) As Boolean

            ' The bypass is needed because the rule writes StartDate while PeriodChoice is not
            ' Custom, and CanWriteProperty would otherwise refuse that write.
            Using target.BypassPropertyChecks
                Dim periodStart As Date

                ' The rule only acts when it was raised for PeriodChoice; any other property name
                ' leaves StartDate untouched.
                If e.PropertyName = "PeriodChoice" Then
                    ' Every offset below is measured back from this system date with its time part
                    ' removed, not from the machine clock.
                    Dim sysdate As Date = UserDefaultManager.GetManager.CM.SystemDate
                    Select Case target.PeriodChoice
                        Case PeriodDateChoice.LastMonth
                            ' AddMonths clamps to the last valid day of the target month. The day
                            ' is reset to 1 below, so only the year and month from this result
                            ' matter.
                            periodStart = sysdate.Date.AddMonths(-1)
                        Case PeriodDateChoice.LastThreeMonths
                            periodStart = sysdate.Date.AddMonths(-3)
                        Case PeriodDateChoice.LastSixMonths
                            periodStart = sysdate.Date.AddMonths(-6)
                        Case PeriodDateChoice.LastNineMonths
                            periodStart = sysdate.Date.AddMonths(-9)
                        Case PeriodDateChoice.LastYear
                            periodStart = sysdate.Date.AddYears(-1)
                        Case PeriodDateChoice.LastTwoYears
                            periodStart = sysdate.Date.AddYears(-2)
                        Case PeriodDateChoice.LastThreeYears
                            periodStart = sysdate.Date.AddYears(-3)
                        ' periodStart stays at Date's default here, which is harmless only because
                        ' the If below skips the assignment for Custom; StartDate keeps whatever
                        ' value it already had.
                        Case PeriodDateChoice.Custom
                            'Do Nothing
                            'start date is default to system's default date
                    End Select

                    If Not target.PeriodChoice = PeriodDateChoice.Custom Then
                        ' The date is snapped to the first day of its month. For example, a system
                        ' date on the 20th of month M with LastThreeMonths gives day 1 of month
                        ' M-3; with LastYear it gives day 1 of month M in the previous year.
                        target.StartDate = New Date(periodStart.Year, periodStart.Month, 1)
                    End If
                End If

            End Using

            Return True

        End Function


#Region " Constructor "

        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New()
            ' LoadProperty sets defaults without running rules or write checks; the rules run
            ' once, all together, at the end of the constructor.
            LoadProperty(_SortByProperty, CustomerInactivityReportSortBy.Code)
            LoadProperty(_IncludeInactiveProperty, True)
            ' Every list filter starts as the same "-2" string, which is also what GetReportData
            ' sends when the user picks nothing.
            LoadProperty(_CustomerProperty, "-2")
            LoadProperty(_GroupProperty, "-2")
            LoadProperty(_SortCodeProperty, "-2")
            LoadProperty(_TerritoryProperty, "-2")
            LoadProperty(_IndustryProperty, "-2")
            LoadProperty(_AnalysisCodeProperty, "-2")
            LoadProperty(_SalesRepresentativeProperty, "-2")
            LoadProperty(_LocationProperty, "-2")

            ' Runs PeriodAndDateChoiceChange against the default PeriodChoice, so a new report
            ' already has a StartDate on the first day of the previous month.
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Creates the report object
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As CustomerInactivityReportPlatform
            ' Hands the report name "Customer Inactivity" and the caller's template name to the
            ' base class's GetObject, which builds the instance.
            Return GetObject("Customer Inactivity", defaultTemplate)
        End Function

#End Region

        Public Overrides Function GetReportData() As DataSet

            ' Opens the company connection of the Platform type; the nested Using blocks dispose
            ' the command before the connection.
            Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[CustomerInactivity]")

                    ' StartDate is whatever the rule or the user last set; no other value is
                    ' worked out here.
                    cmd.Parameters.AddWithValue("@StartDate", Me.StartDate)
                    cmd.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)

                    ' Each filter string is passed unchanged through the AddTableParameter
                    ' extension, so the string's format must match what that extension and the
                    ' procedure expect.
                    cmd.Parameters.AddTableParameter("@CustomerId", Customer)
                    cmd.Parameters.AddTableParameter("@GroupId", Group)
                    cmd.Parameters.AddTableParameter("@SortCodeId", Me.SortCode)
                    cmd.Parameters.AddTableParameter("@TerritoryId", Me.Territory)
                    cmd.Parameters.AddTableParameter("@IndustryId", Me.Industry)
                    cmd.Parameters.AddTableParameter("@AnalysisCodeId", Me.AnalysisCode)
                    cmd.Parameters.AddTableParameter("@SalesRepId", Me.SalesRepresentative)
                    cmd.Parameters.AddTableParameter("@LocationId", Me.Location)

                    ' The result sets are loaded into tables named Company and Customer, in that
                    ' order.
                    Return LoadDataSet(cmd, New String() {"Company", "Customer"})

                End Using

            End Using

        End Function

#End Region

    End Class

End Namespace
