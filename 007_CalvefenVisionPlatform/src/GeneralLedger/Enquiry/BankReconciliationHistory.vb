' Holds an enquiry over bank reconciliation history for one record Id, with a date window picked
' either as a preset range or as custom dates. The data portal fetch stores the Id, selects the
' last-month preset and runs that preset's rule, which fills StartDate and EndDate from the system
' date. The header and line lists are fetched lazily with the current Id and dates, and stay
' cached until InvalidateData clears them. StartDate and EndDate accept writes only when DateRange
' is Custom.
Imports Csla
Imports Csla.Rules
Imports Csla.Core
Imports Csla.Silverlight
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry

Namespace GeneralLedger.Enquiry

    <Serializable()> _
        Public Class BankReconciliationHistory
        Inherits CalvefenBusinessBase(Of BankReconciliationHistory)
        Implements IInvalidateViewData

        ''' <summary>
        ''' StartDate and EndDate are the window passed to both list fetches; for the preset ranges
        ''' they are filled by SetStartEndDate rather than typed in.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        Public Property StartDate As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal Value As DateTime)
                SetProperty(_StartDateProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        Public Property EndDate As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal Value As DateTime)
                SetProperty(_EndDateProperty, Value)
            End Set
        End Property

        Protected Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        Public Property DateRange As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Id has no setter; it is loaded only from the fetch criteria and is the first argument of
        ''' both list fetches.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of BankReconciliationHeaderInfoList) = RegisterProperty(Of BankReconciliationHeaderInfoList)(Function(c) c.HeaderList)
        Public ReadOnly Property HeaderList As BankReconciliationHeaderInfoList
            Get
                ' The list is fetched on first read and then cached, so changing the dates has no
                ' effect on it until InvalidateData sets it back to Nothing.
                If ReadProperty(_HeaderListProperty) Is Nothing Then
                    LoadProperty(_HeaderListProperty, BankReconciliationHeaderInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_HeaderListProperty)
            End Get
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of BankReconciliationLineInfoList) = RegisterProperty(Of BankReconciliationLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList As BankReconciliationLineInfoList
            Get
                ' Same lazy fetch and cache as HeaderList, using the same Id and date window.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, BankReconciliationLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        ''' <summary>
        ''' The constructor is private, so instances come from the data portal, which then runs
        ''' DataPortal_Fetch.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            ' LoadProperty clears the cached lists without running rules, so the next read of
            ' HeaderList or LineList fetches again with the current dates.
            LoadProperty(_HeaderListProperty, CType(Nothing, BankReconciliationHeaderInfoList))
            LoadProperty(_LineListProperty, CType(Nothing, BankReconciliationLineInfoList))
        End Sub

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of BankReconciliationHistory)(AddressOf ValidateStartEnd, _StartDateProperty)
            ' Registering EndDate as a dependency means that changing EndDate also reruns the
            ' StartDate rule, so the start-before-end check sees both edits.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

            ' The date-range rule is used as a change hook: it rewrites the dates whenever
            ' DateRange changes and never reports a broken rule.
            ValidationRules.AddRule(Of BankReconciliationHistory)(AddressOf SetStartEndDate, _DateRangeProperty)

        End Sub

        ''' <summary>
        ''' Equal dates pass; only a start strictly later than the end is broken.
        ''' </summary>
        Private Shared Function ValidateStartEnd(ByVal target As BankReconciliationHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be the greater than the end date"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' With a system date of 31 March, LastMonth gives 28 or 29 February to 31 March, because
        ''' AddMonths clamps to the month's last day; LastQuarter gives 31 December to 31 March.
        ''' Custom and any other value leave both dates as they are.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As BankReconciliationHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Select Case target.DateRange
                Case DateChoice.LastMonth
                    ' LoadProperty is used because SetProperty would be refused by
                    ' CanWriteProperty while a preset is selected.
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

                Case DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

                Case DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

                Case DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

            End Select
            ' LoadProperty runs no rules, so the start-versus-end check is run here by hand to
            ' refresh its state for the new dates.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True
        End Function

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                ' Any range other than Custom makes both dates read-only, so the preset is the
                ' only thing that sets them.
                If Me.DateRange <> DateChoice.Custom Then Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of BankReconciliationHistory, Integer))

            LoadProperty(_IdProperty, criteria.Value)

            ' LoadProperty does not fire SetStartEndDate, so the rules are checked explicitly on
            ' the next line to fill the dates for the last-month default.
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ValidationRules.CheckRules(_DateRangeProperty.Name)

            ' The lists are cleared after the dates are set, so the first read fetches with the
            ' final window.
            Me.InvalidateData()
        End Sub

    End Class
End Namespace
