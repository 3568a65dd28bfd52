' Holds the parameters for a supplier inactivity report and fetches its data. When a period is
' chosen, a rule rewrites StartDate to the first day of a month counted back from the system date.
' CanWriteProperty locks StartDate against edits unless the period is Custom, so a preset period
' and the date stay in step. The constructor loads defaults and runs the rules once, which also
' fills StartDate. GetReportData then sends StartDate and IncludeInactive to the
' [rpt].[SupplierInactivity] procedure.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common

Namespace Reporting.Creditors

    <Serializable()> _
    Public Class SupplierInactivityReportPlatform
        Inherits ReportingBusinessBase(Of SupplierInactivityReportPlatform)

#Region " Supports "

        Public Enum SupplierInactivityReportSortBy
            Code
            Name
        End Enum

        ''' <summary>
        ''' PeriodAndDateChoiceChange maps each value except Custom to a fixed look-back span;
        ''' Custom leaves StartDate to the user.
        ''' </summary>
        Public Enum PeriodDateChoice
            LastThreeMonths
            LastSixMonths
            LastNineMonths
            LastYear
            LastTwoYears
            LastThreeYears
            Custom
        End Enum

#End Region

#Region "Business Properties & Methods"

        Public Shared _SortByProperty As PropertyInfo(Of SupplierInactivityReportSortBy) = RegisterProperty(Of SupplierInactivityReportSortBy)(Function(c) c.SortBy)
        <Platform.Validation.Required()> _
        <ReportParameterAttribute("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit",
                            ParameterControlCategory.Sorting,
                            GetType(SupplierInactivityReportSortBy))>
        Public Property SortBy As SupplierInactivityReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(value As SupplierInactivityReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of PeriodDateChoice) = RegisterProperty(Of PeriodDateChoice)(Function(c) c.PeriodChoice)
        <ReportParameterAttribute("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit",
                            ParameterControlCategory.Filtering,
                            GetType(PeriodDateChoice))>
        Public Property PeriodChoice As PeriodDateChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(value As PeriodDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The period rule fills this for every preset period, and CanWriteProperty lets the user
        ''' edit it only when PeriodChoice is Custom.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        <ReportParameterAttribute("DevExpress.XtraEditors.DateEdit",
                            ParameterControlCategory.Filtering,
                            1)>
        Public Property StartDate As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameterAttribute("DevExpress.XtraEditors.CheckEdit",
                                  ParameterControlCategory.Filtering,
                                  2)>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property
#End Region

#Region " Customizations "

        ''' <summary>
        ''' Refuses writes to StartDate while a preset period is chosen, so it cannot drift from the
        ''' computed month start; other properties fall through to the base checks.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            ' While IsSerialized is set, every property is writable and the StartDate lock below
            ' is skipped.
            If IsSerialized Then Return True
            If propertyName.Equals(_StartDateProperty.Name) AndAlso PeriodChoice <> PeriodDateChoice.Custom Then Return False

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' The rule is attached only to PeriodChoice, so it runs when the period changes and on
            ' a full CheckRules, not when StartDate changes.
            ValidationRules.AddRule(Of SupplierInactivityReportPlatform)(AddressOf PeriodAndDateChoiceChange, _PeriodChoiceProperty)
        End Sub

        ''' <summary>
        ''' Always returns True, so it never marks the object invalid; it runs only to recompute
        ''' StartDate.
        ''' </summary>
        Public Shared Function PeriodAndDateChoiceChange(target As SupplierInactivityReportPlatform, e As Csla.Validation.RuleArgs) As Boolean
            ' Bypassing property checks lets the rule write StartDate even though CanWriteProperty
            ' rejects that write for preset periods.
            Using target.BypassPropertyChecks
                ' The literal must match the PeriodChoice property name, or the rule does nothing.
                If e.PropertyName = "PeriodChoice" Then
                    Dim dtMonth As Date
                    Dim cm = UserDefaultManager.GetManager().CM
                    ' The span is counted from the system date held by the user default manager,
                    ' not from the machine clock.
                    Dim currentDate As Date = cm.SystemDate


                    Select Case target.PeriodChoice
                        Case PeriodDateChoice.LastThreeMonths
                            dtMonth = currentDate.Date.AddMonths(-3)
                        Case PeriodDateChoice.LastSixMonths
                            dtMonth = currentDate.Date.AddMonths(-6)
                        Case PeriodDateChoice.LastNineMonths
                            dtMonth = currentDate.Date.AddMonths(-9)
                        Case PeriodDateChoice.LastYear
                            dtMonth = currentDate.Date.AddYears(-1)
                        Case PeriodDateChoice.LastTwoYears
                            dtMonth = currentDate.Date.AddYears(-2)
                        Case PeriodDateChoice.LastThreeYears
                            dtMonth = currentDate.Date.AddYears(-3)
                        ' Custom leaves dtMonth unset, and the guard below keeps it from reaching
                        ' StartDate.
                        Case PeriodDateChoice.Custom
                    End Select

                    If Not target.PeriodChoice = PeriodDateChoice.Custom Then
                        ' Only the year and month are kept. With a system date in month 2,
                        ' LastThreeMonths steps back to month 11 of the previous year and
                        ' StartDate becomes the 1st of that month, so any day clamping done by
                        ' AddMonths is discarded.
                        target.StartDate = New DateTime(dtMonth.Year, dtMonth.Month, 1)
                    End If
                End If
            End Using
            Return True

        End Function
#End Region

#Region " Report Code "

        ''' <summary>
        ''' LoadProperty sets the defaults without running rules, so CheckRules is called next; it
        ''' also fires the period rule, which gives StartDate its first value from LastThreeMonths.
        ''' </summary>
        Public Sub New()
            LoadProperty(_SortByProperty, SupplierInactivityReportSortBy.Code)
            LoadProperty(_PeriodChoiceProperty, PeriodDateChoice.LastThreeMonths)
            LoadProperty(_IncludeInactiveProperty, True)
            'Validate root object so we know at the start whether or not to enable 'OK' button.
            ValidationRules.CheckRules()
        End Sub

        Public Shared Function GetReport(defaultTemplate As String) As SupplierInactivityReportPlatform

            ' Passes the fixed report name and the caller's template to the base factory.
            Return GetObject("Supplier Inactivity", defaultTemplate)

        End Function

        ''' <summary>
        ''' Only StartDate and IncludeInactive go to the procedure; the nested Using blocks dispose
        ''' the command and connection once LoadDataSet returns.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet
            Using mgr = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = Core.Data.ConnectionManager.CreateReportCommand(mgr.Connection, "[rpt].[SupplierInactivity]")
                    cmd.Parameters.AddWithValue("@StartDate", Me.StartDate)
                    cmd.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)
                    Return LoadDataSet(cmd, {"Company", "Supplier"})
                End Using
            End Using

        End Function

#End Region

    End Class


End Namespace
