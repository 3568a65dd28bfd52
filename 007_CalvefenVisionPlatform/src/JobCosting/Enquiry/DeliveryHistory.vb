' CSLA business object that holds a job's delivery date window and lazily loads the delivery lines
' inside it. Fetch stores the job id, picks the last-month preset and runs its rules, which derive
' start and end from the system date. Start and end can be edited only when the range is Custom,
' and a rule keeps start no later than end. The line list is cached from first read until
' InvalidateData clears it, so callers must invalidate after changing dates.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common

Namespace JobCosting.Enquiry

    <Serializable()> _
    Public Class DeliveryHistory
        Inherits Core.CalvefenBusinessBase(Of DeliveryHistory) : Implements Platform.Enquiry.IInvalidateViewData

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Loaded only by the fetch; it has no setter and keys the delivery line lookup.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        Public Property StartDate() As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        Public Property EndDate() As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of Enumerations.DateChoice) = RegisterProperty(Of Enumerations.DateChoice)(Function(c) c.DateRange)
        Public Property DateRange() As Enumerations.DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As Enumerations.DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of DeliveryLineInfoList) = RegisterProperty(Of DeliveryLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As DeliveryLineInfoList
            Get
                ' Uses the dates current at first read; later date changes do not reload the list
                ' until InvalidateData resets it to Nothing.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, DeliveryLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' The check is attached to StartDate and the dependency below reruns it when EndDate
            ' changes, so the broken-rule message appears against StartDate.
            ValidationRules.AddRule(AddressOf ValidateStartEnd, _
                new RuleArgs(_StartDateProperty))
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

            ' Registered as a DateRange rule but used for its side effect: each check of DateRange
            ' recomputes both dates and never fails.
            ValidationRules.AddRule(AddressOf SetStartEndDate, _
                new RuleArgs(_DateRangeProperty))
        End Sub

        Private Shared Function ValidateStartEnd(ByVal target As DeliveryHistory, ByVal e As RuleArgs) As Boolean

            If target.StartDate > target.EndDate Then

                e.Description = "Start date cannot be greater than the end date"
                Return False

            End If

            Return True

        End Function

        Private Shared Function SetStartEndDate(ByVal target As DeliveryHistory, ByVal e As RuleArgs) As Boolean

            ' Each preset ends at the system date; AddMonths clamps the day, so LastMonth from the
            ' 31st starts on the last day of a shorter month. Custom and any other value leave the
            ' dates untouched.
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

            ' LoadProperty skips rule checking, so the start/end rule is run explicitly after the
            ' dates are replaced.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True

        End Function

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName = _StartDateProperty.Name OrElse _
                propertyName = _EndDateProperty.Name Then

                ' Refuses manual date edits while a preset is active; other properties fall back
                ' to the base check.
                If Me.DateRange <> Enumerations.DateChoice.Custom Then
                    Return False
                End If

            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of DeliveryHistory, Integer))

            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastMonth)

            ' Running the DateRange rules invokes SetStartEndDate to fill both dates.
            ValidationRules.CheckRules(_DateRangeProperty.Name)

            ' Clears any cached list so the first LineList read fetches with the derived dates.
            InvalidateData()

        End Sub

#End Region

#Region " Constructors "

        Private Sub New()
            ' force use of factory method.
        End Sub

#End Region

#Region " IInvalidateViewData "

        Public Sub InvalidateData() Implements Platform.Enquiry.IInvalidateViewData.InvalidateData

            ' Nothing is the value the LineList getter tests for to trigger a fresh fetch.
            LoadProperty(_LineListProperty, Nothing)

        End Sub

#End Region

    End Class

End Namespace
