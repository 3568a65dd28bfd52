' Holds the inputs and results of a saved transaction enquiry for one job: the job id, a date
' range choice, start and end dates, and header and line lists. The lists are fetched the first
' time they are read, using the id and dates current at that moment, and stay cached until
' InvalidateData clears them. Choosing a preset range fills both dates from the system date
' through a rule on DateRange, and the dates can only be edited when the range is Custom. Fetching
' sets the id, applies the last-month preset and clears the lists, so no transaction data is read
' until a list is accessed.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Enquiry

Namespace JobCosting.Enquiry

<Serializable()> _
Public Class JobSavedTransactionHistory
    Inherits CalvefenBusinessBase(Of JobSavedTransactionHistory)
    Implements IInvalidateViewData

#Region " Business Methods "

    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of JobSavedTransactionHeaderInfoList) = RegisterProperty(Of JobSavedTransactionHeaderInfoList)(GetType(JobSavedTransactionHistory), New PropertyInfo(Of JobSavedTransactionHeaderInfoList)("HeaderList"))
    Public ReadOnly Property HeaderList As JobSavedTransactionHeaderInfoList
        Get
            ' The fetch runs on first read, or after InvalidateData has set the field to Nothing;
            ' later changes to the dates are not picked up until the list is cleared again.
            If Not FieldManager.FieldExists(_HeaderListProperty) OrElse ReadProperty(_HeaderListProperty) Is Nothing Then
                LoadProperty(_HeaderListProperty, JobSavedTransactionHeaderInfoList.GetList(Id, StartDate, EndDate))
            End If
            Return GetProperty(_HeaderListProperty)
        End Get
    End Property

    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of JobSavedTransactionLineInfoList) = RegisterProperty(Of JobSavedTransactionLineInfoList)(GetType(JobSavedTransactionHistory), New PropertyInfo(Of JobSavedTransactionLineInfoList)("LineList"))
    Public ReadOnly Property LineList As JobSavedTransactionLineInfoList
        Get
            ' Same lazy load as HeaderList, with the same id and dates, so the two lists stay in
            ' step only if both are cleared together.
            If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
                LoadProperty(_LineListProperty, JobSavedTransactionLineInfoList.GetList(Id, StartDate, EndDate))
            End If
            Return GetProperty(_LineListProperty)
        End Get
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
    Public Property StartDate As Date
        Get
            Return GetProperty(_StartDateProperty)
        End Get
        Set(value As Date)
            SetProperty(_StartDateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
    Public Property EndDate As Date
        Get
            Return GetProperty(_EndDateProperty)
        End Get
        Set(value As Date)
            SetProperty(_EndDateProperty, value)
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



    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

        ' Preset ranges own the dates, so both date setters are blocked unless DateRange is
        ' Custom; SetStartEndDate writes them with LoadProperty, which skips this check.
        If (propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name) AndAlso DateRange <> DateChoice.Custom Then

            Return False

        Else

            Return MyBase.CanWriteProperty(propertyName)

        End If
    End Function

#Region " Validation and Auth "

    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()

        ' Equal dates pass; only a start after the end fails, and the error is shown on StartDate.
        ValidationRules.AddRule(Of JobSavedTransactionHistory)(AddressOf ValidateStartEnd, _StartDateProperty)
        ' The rule is attached to StartDate only, so a change to EndDate must also re-run it.
        ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

        ' This rule never fails; it acts as a hook that fills the dates whenever DateRange
        ' changes.
        ValidationRules.AddRule(Of JobSavedTransactionHistory)(AddressOf SetStartEndDate, _DateRangeProperty)

    End Sub

    Private Shared Function ValidateStartEnd(target As JobSavedTransactionHistory, e As Csla.Validation.RuleArgs) As Boolean

        If target.StartDate > target.EndDate Then
            e.Description = "Start date cannot be greater than the end date"
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Custom and any unlisted choice leave the dates untouched. Example: with a system date of 15
    ''' June, LastQuarter gives StartDate 15 March and EndDate 15 June.
    ''' </summary>
    Private Shared Function SetStartEndDate(target As JobSavedTransactionHistory, e As Csla.Validation.RuleArgs) As Boolean

        Select Case target.DateRange
            Case DateChoice.LastMonth
                ' AddMonths clamps the day, so a system date of 31 March gives a start of 28 or 29
                ' February.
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

        ' LoadProperty runs no rules, so the start/end check is triggered here to validate the new
        ' dates.
        target.ValidationRules.CheckRules(_StartDateProperty.Name)

        Return True

    End Function

#End Region

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

#End Region

#Region " Data Access "

    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of JobSavedTransactionHistory, Integer))

        LoadProperty(_IdProperty, criteria.Value)

        ' Loaded without rules, so the dates are not set until CheckRules runs below.
        LoadProperty(_DateRangeProperty, DateChoice.LastMonth)


        ' Runs SetStartEndDate, which fills the dates for the last month before any list is
        ' fetched.
        ValidationRules.CheckRules(_DateRangeProperty.Name)

        InvalidateData()

    End Sub

    Protected Overrides Sub DataPortal_Create()

        ' New objects default to the LastYear range, set before the base create logic runs.
        LoadProperty(_DateRangeProperty, DateChoice.LastYear)

        MyBase.DataPortal_Create()

    End Sub


#End Region

#Region " Actions "

    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData

        ' The cast selects the typed LoadProperty overload; storing Nothing makes each list getter
        ' refetch on its next read.
        LoadProperty(_HeaderListProperty, DirectCast(Nothing, JobSavedTransactionHeaderInfoList))
        LoadProperty(_LineListProperty, DirectCast(Nothing, JobSavedTransactionLineInfoList))

    End Sub

#End Region

End Class

End Namespace
