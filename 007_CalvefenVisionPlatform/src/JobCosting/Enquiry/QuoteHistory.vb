' Holds a quote enquiry for one Id over a date window and loads the matching quote lines only when
' they are first asked for. A fetch sets Id, chooses LastMonth as DateRange and runs the DateRange
' rule, which fills StartDate and EndDate from the system date. It then clears the cached line
' list. LineList queries QuoteLineInfoList with the Id and dates current at that moment and keeps
' the result until InvalidateData clears it. A change of dates alone does not refresh it.
' StartDate and EndDate accept writes only while DateRange is Custom.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common


Namespace JobCosting.Enquiry

    <Serializable()> _
    Public Class QuoteHistory
        Inherits CalvefenBusinessBase(Of QuoteHistory)
        Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData

#Region " Properties "

        ''' <summary>
        ''' Id has no setter and is loaded only from the fetch criteria, so it is fixed for the
        ''' object's lifetime.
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

        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Cached result of the line query; Nothing means not yet loaded, and InvalidateData puts
        ''' it back to that state.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of QuoteLineInfoList) = RegisterProperty(Of QuoteLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As QuoteLineInfoList
            Get
                ' The stored value is read directly to test for the unloaded state before any load
                ' is attempted.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    ' The dates used here are those current at the first read. Later edits to
                    ' StartDate or EndDate keep this list until InvalidateData clears it.
                    LoadProperty(_LineListProperty, QuoteLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' The ordering check is attached to StartDate only. The dependent-property link below
            ' re-runs StartDate's rules whenever EndDate changes, so the error always shows
            ' against StartDate, whichever date was edited.
            ValidationRules.AddRule(Of QuoteHistory)(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

            ' Registered as a rule on DateRange so that it runs whenever DateRange changes or its
            ' rules are checked. It always returns True and serves to fill the dates rather than
            ' to reject a value.
            ValidationRules.AddRule(Of QuoteHistory)(AddressOf SetStartEndDate, _DateRangeProperty)

        End Sub

        Private Shared Function ValidateStartEnd( _
            ByVal target As QuoteHistory, _
            ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Equal dates pass; a start one day after the end fails with the message below.
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If
            Return True

        End Function

        Private Shared Function SetStartEndDate( _
            target As QuoteHistory, _
            e As Csla.Validation.RuleArgs) As Boolean

            ' Each preset sets EndDate to the system date and moves StartDate back by one month,
            ' three months, one year or three years from it. LoadProperty is used because
            ' CanWriteProperty rejects date writes while a preset is active.
            Select Case target.DateRange
                Case DateChoice.LastMonth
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
                ' Custom, and any other value, leaves the current dates untouched, so the user's
                ' own dates survive.
                Case Else
                    ' Do nothing when DateChoice.Custom
            End Select
            ' LoadProperty does not run rules, so the start/end ordering check is triggered
            ' explicitly after the dates change.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)
            Return True

        End Function

        ''' <summary>
        ''' Blocks writes to both dates whenever a preset range is chosen, so edits cannot
        ''' contradict the preset. Switching to Custom unlocks them with the last preset's dates as
        ''' starting values. All other properties follow the base rule.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If DateRange <> DateChoice.Custom Then Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Only Id comes from the criteria. The dates come from the LastMonth preset through the
        ''' rule check, and the cleared list makes the first LineList read query with those dates.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of QuoteHistory, Integer))

            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            Me.ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()

        End Sub

        Private Sub New()
        End Sub

#End Region

#Region " IInvalidateViewData "

        ''' <summary>
        ''' Clears the cached lines so that the next LineList read queries again with the current
        ''' Id, StartDate and EndDate.
        ''' </summary>
        Public Sub InvalidateData() Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, CType(Nothing, QuoteLineInfoList))
        End Sub

#End Region

    End Class

End Namespace
