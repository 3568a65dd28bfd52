' Holds the choices for the job inactivity report and passes a start date, an inactive-jobs flag
' and a status id list to the [rpt].[JobInactivity] stored procedure. The period choice drives the
' start date. A validation rule attached to PeriodChoice sets StartDate to the first day of a
' month counted back from the system date. CanWriteProperty locks StartDate unless the choice is
' Custom. The constructor seeds defaults and runs the rules, GetReport obtains the instance
' through the inherited factory, and GetReportData loads two named result tables.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Reporting.JobCosting
Imports Calvefen.Vision.Platform.Extensions

Namespace Reporting.JobCosting
    <Serializable()> _
    Public Class JobInactivityReportPlatform
        Inherits ReportingBusinessBase(Of JobInactivityReportPlatform)


#Region " Properties "

        Public Shared _SortByProperty As PropertyInfo(Of JobInactivityReportSortBy) = _
        RegisterProperty(Of JobInactivityReportSortBy)(Function(c) c.SortBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, _
                        GetType(JobInactivityReportSortBy), 0, "")> _
        <Calvefen.Vision.Platform.Validation.Required()> _
        Public Property SortBy() As JobInactivityReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As JobInactivityReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Not seeded in the constructor, so it starts at its enum default LastThreeMonths, which
        ''' has value 0.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of PeriodDateChoice) = RegisterProperty(Of PeriodDateChoice)(Function(c) c.PeriodChoice)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Filtering, _
                         GetType(PeriodDateChoice), 0, "")> _
        Public Property PeriodChoice() As PeriodDateChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As PeriodDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Normally computed by PeriodAndDateChoiceChange; it can be edited by hand only while
        ''' PeriodChoice is Custom.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = _
            RegisterProperty(Of Date)(Function(c) c.StartDate)
        <ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 1, "")> _
        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 2, "")> _
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StatusesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Statuses)
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.JobStatusCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[Status] WHERE [StatusId] IN ({0});SELECT @Output")>
        <Calvefen.Vision.Platform.Validation.ReportRequired()>
        Public Property Statuses() As String
            Get
                Return GetProperty(_StatusesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_StatusesProperty, value)
            End Set
        End Property

#End Region

#Region "Overrides"

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If IsSerialized() Then
                Return True
            End If

            ' A preset period fixes StartDate, so the property is reported read-only for every
            ' choice except Custom.
            If propertyName.Equals(_StartDateProperty.Name) Then
                If PeriodChoice <> PeriodDateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' The rule is attached to PeriodChoice, so it runs when that property changes and
            ' whenever CheckRules runs all rules.
            ValidationRules.AddRule(Of JobInactivityReportPlatform)(AddressOf PeriodAndDateChoiceChange, _
                                          _PeriodChoiceProperty)
        End Sub

        Public Shared Function PeriodAndDateChoiceChange(target As JobInactivityReportPlatform, e As Csla.Validation.RuleArgs) As Boolean
            ' The bypass is needed because CanWriteProperty refuses StartDate for every non-Custom
            ' choice, which is exactly when this rule assigns it.
            Using target.BypassPropertyChecks
                If e.PropertyName = "PeriodChoice" Then
                    Dim systemDate As Date = UserDefaultManager.GetManager.CM.SystemDate
                    Dim StartDate As Date
                    ' The local StartDate shadows the property; for Custom it stays unset and is
                    ' never used.
                    Select Case target.PeriodChoice
                        Case PeriodDateChoice.LastThreeMonths
                            StartDate = systemDate.Date.AddMonths(-3)
                        Case PeriodDateChoice.LastSixMonths
                            StartDate = systemDate.Date.AddMonths(-6)
                        Case PeriodDateChoice.LastNineMonths
                            StartDate = systemDate.Date.AddMonths(-9)
                        Case PeriodDateChoice.LastYear
                            StartDate = systemDate.Date.AddYears(-1)
                        Case PeriodDateChoice.LastTwoYears
                            StartDate = systemDate.Date.AddYears(-2)
                        Case PeriodDateChoice.LastThreeYears
                            StartDate = systemDate.Date.AddYears(-3)
                        Case PeriodDateChoice.Custom

                    End Select

                    If target.PeriodChoice <> PeriodDateChoice.Custom Then
                        ' Snaps to the first of the month. With the system date in month 5 and
                        ' LastSixMonths, AddMonths(-6) lands in month 11 of the previous year, and
                        ' the result is day 1 of that month.
                        target.StartDate = New Date(StartDate.Year, StartDate.Month, 1)
                    End If
                End If
            End Using

            ' Always returns True, so this rule never marks the object invalid; it runs only for
            ' its effect on StartDate.
            Return True
        End Function


#End Region

#Region "Constructors"

        ''' <summary>
        ''' CheckRules also runs the PeriodChoice rule, so with the default LastThreeMonths a new
        ''' instance already has StartDate on day 1, three months back.
        ''' </summary>
        Public Sub New()
            LoadProperty(_SortByProperty, JobInactivityReportSortBy.Code)
            LoadProperty(_IncludeInactiveProperty, True)
            ' The status list starts as the string "-2" and is passed to the procedure unchanged
            ' unless statuses are chosen.
            LoadProperty(_StatusesProperty, "-2")
            ValidationRules.CheckRules()
        End Sub

#End Region

#Region "Data Access"

        Public Shared Function GetReport(ByVal defaultTemplate As String) As JobInactivityReportPlatform
            Return GetObject("Job Inactivity", defaultTemplate)
        End Function

        Public Overrides Function GetReportData() As DataSet
            Using cn As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[JobInactivity]")
                    ' Only StartDate, IncludeInactive and the status list reach
                    ' [rpt].[JobInactivity]; the status id string goes through the
                    ' AddTableParameter extension.
                    cmd.Parameters.AddWithValue("@StartDate", StartDate)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    cmd.Parameters.AddTableParameter("@StatusId", Statuses)

                    ' Names the procedure's result tables Company and Job, in order, for the
                    ' report template to bind to.
                    Return LoadDataSet(cmd, New String() {"Company", "Job"})
                End Using
            End Using
        End Function

#End Region

#Region "Parameter Enumeration"

        Public Enum JobInactivityReportSortBy
            Code
            Name
        End Enum

        ''' <summary>
        ''' Member order gives LastThreeMonths the value 0, which makes it the choice a new instance
        ''' starts with; Custom is 6.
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

    End Class

End Namespace
