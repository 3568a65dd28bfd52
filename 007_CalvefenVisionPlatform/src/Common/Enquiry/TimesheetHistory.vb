' Holds a generic, editable enquiry header: an owner Id, a date-range choice with its start and
' end dates, and a lazily loaded list of timesheet lines. A fetch by SingleCriteria sets the Id,
' defaults the range to LastMonth and runs the rules, which calculate the dates. LineList then
' loads TimeSheetLineInfoList on first read, using the current Id, the two dates and the
' subclass's ObjectTypeId. InvalidateData clears that cached list so that the next read fetches it
' again.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry

Namespace Common.Enquiry

    ''' <summary>
    ''' The self-referencing constraint lets the shared rule methods receive the concrete subclass
    ''' as a typed target.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class TimesheetHistory(Of T As {TimesheetHistory(Of T)})

        Inherits CalvefenBusinessBase(Of T)

        Implements IInvalidateViewData

#Region "Properties"

        Public MustOverride Property ObjectTypeId As ObjectType

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Property StartDate As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)

        Public Property EndDate As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)

        Public Property DateRange As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)

        ''' <summary>
        ''' The list is fetched only when the stored value is Nothing. Changing StartDate, EndDate
        ''' or DateRange does not clear it, so InvalidateData must be called for new dates to take
        ''' effect.
        ''' </summary>
        Public ReadOnly Property LineList() As TimeSheetLineInfoList
            Get
                If GetProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, TimeSheetLineInfoList.GetList(Id, StartDate, EndDate, ObjectTypeId))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of TimeSheetLineInfoList) = RegisterProperty(Of TimeSheetLineInfoList)(Function(c) c.LineList)

#End Region

#Region "Constructor"

        Protected Sub New()
            ' Deliberately Blank
        End Sub

#End Region

#Region "Business Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The start-versus-end check is attached to StartDate. The dependency re-runs
            ' StartDate's rules whenever EndDate changes, so an error shows whichever date is
            ' edited.
            ValidationRules.AddRule(Of T)(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

            ' This method is registered as a rule but is used to recalculate the dates whenever
            ' DateRange changes. It always reports success.
            ValidationRules.AddRule(Of T)(AddressOf SetStartEndDate, _DateRangeProperty)
        End Sub

        Private Shared Function ValidateStartEnd(ByVal target As T, e As RuleArgs) As Boolean
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' For example, with a system date of 31 March, LastMonth gives a start of 28 or 29
        ''' February (AddMonths clamps to the month's last day) and an end of 31 March. Custom and
        ''' any other value leave both dates unchanged. LoadProperty bypasses CanWriteProperty and
        ''' the rules, which is why the StartDate rules are checked explicitly afterwards.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As T, e As RuleArgs) As Boolean
            Select Case target.DateRange
                Case Enumerations.DateChoice.LastMonth
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case Enumerations.DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case Enumerations.DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case Enumerations.DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            End Select
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True
        End Function

#End Region

#Region "Auth Rules"

        ''' <summary>
        ''' The dates can be written only when DateRange is Custom. With any preset range, the dates
        ''' are owned by SetStartEndDate.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If DateRange <> DateChoice.Custom Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Child list data "

        ' The details of the lines
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            ' Clearing the stored list makes the next LineList read call GetList again.
            Me.LoadProperty(_LineListProperty, CType(Nothing, TimeSheetLineInfoList))
        End Sub

#End Region

#Region " Criteria "

        ''' <summary>
        ''' The order matters. The Id must be set before the range, because checking the DateRange
        ''' rules fills in the dates. Clearing the list afterwards ensures that no lines load until
        ''' LineList is first read.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ValidationRules.CheckRules(_DateRangeProperty.Name)

            InvalidateData()
        End Sub

#End Region

    End Class

End Namespace
