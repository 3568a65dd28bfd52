' Holds the date filter for a general ledger account's journal enquiry and loads the matching
' journal lines on demand. GetObject checks rights and fetches by account id; DataPortal_Fetch
' stores the id, selects LastMonth and runs the DateRange rule, which fills StartDate and EndDate
' from the system date, then clears the cached lines. LineList loads lines for the current id and
' dates on first read and keeps them until InvalidateData clears them, so after the dates change a
' caller must invalidate before reading the lines again. StartDate and EndDate accept writes only
' under a custom range, and a rule keeps the start no later than the end.
Imports Csla
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace GeneralLedger.Enquiry

    <Serializable()> _
    Public Class JournalHistory
        Inherits CalvefenBusinessBase(Of JournalHistory)
        Implements IInvalidateViewData

#Region " Business Properties & Methods "

#Region " Properties "

        ''' <summary>
        ''' Id has no setter; it is loaded only from the fetch criteria.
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
        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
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
        ''' LineList has no setter; it is filled lazily by its getter and cleared by InvalidateData.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of JournalLineInfoList) = RegisterProperty(Of JournalLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As JournalLineInfoList
            Get
                ' Nothing means not yet loaded: the list is then fetched with the current Id,
                ' StartDate and EndDate and reused on later reads.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, JournalLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Construtors "

        Public Sub New()

        End Sub

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Registering EndDate as a dependent of StartDate means a change to EndDate reruns the
            ' StartDate check, so either edit can raise or clear the ordering error.
            ValidationRules.AddRule(Of JournalHistory)(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
            ' Attaching SetStartEndDate as a rule on DateRange makes every DateRange change
            ' recompute the dates.
            ValidationRules.AddRule(Of JournalHistory)(AddressOf SetStartEndDate, _DateRangeProperty)

        End Sub

#End Region

#Region " Rules "

        Private Shared Function ValidateStartEnd(ByVal target As JournalHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' A start one day after the end breaks the rule with the message below; equal dates
            ' pass.
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' This rule only has side effects and always passes; Custom and any other unlisted choice
        ''' leave both dates as they are.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As JournalHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Select Case target.DateRange

                Case DateChoice.LastMonth
                    ' LoadProperty skips CanWriteProperty, which refuses date writes for preset
                    ' ranges, and runs no rules. AddMonths clamps to the month's end, so a system
                    ' date on the 31st gives a start on the last day of a shorter month.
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

            'check for valid dates
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True
        End Function

#End Region

#Region " Authorisation "

        ''' <summary>
        ''' SetProperty in the date setters consults this, so assigning StartDate or EndDate under a
        ''' preset range is refused, while the rule's LoadProperty calls still go through.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' we allow start/end date if we're working with a custom date range option the dates are not changable
            If (propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name) AndAlso DateRange <> DateChoice.Custom Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function


#End Region

#Region " Data Access "

        ''' <summary>
        ''' Setup the Journal History
        ''' </summary>
        ''' <param name="criteria"></param>
        ''' <remarks></remarks>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JournalHistory, Integer))
            ' LoadProperty keeps these initial values from running rules or write checks; the
            ' rules are run once explicitly below.
            Me.LoadProperty(_IdProperty, criteria.Value)
            Me.LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ' Running the DateRange rule here fills StartDate and EndDate for the last month
            ' before anyone reads LineList.
            Me.ValidationRules.CheckRules(_DateRangeProperty.Name)

            'Invalidate existing data
            Me.InvalidateData()

        End Sub


        ''' <summary>
        ''' An id of zero or below creates a new object and needs add rights; a positive id fetches
        ''' and needs edit or access rights.
        ''' </summary>
        Public Shared Function GetObject(ByVal id As Integer, Optional ByVal StructuredProduct As Boolean = False) As JournalHistory

            If id <= 0 Then
                If Not CanAdd() Then
                    Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(JournalHistory).Name))
                End If
                Return DataPortal.Create(Of JournalHistory)()
            Else
                ' Either edit or access rights is enough for the fetch to go ahead.
                If Not CanEdit() AndAlso Not CanAccess() Then
                    Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(JournalHistory).Name))
                End If
                Return DataPortal.Fetch(Of JournalHistory)(New SingleCriteria(Of JournalHistory, Integer)(id))
            End If

        End Function

#End Region

#Region " IInvalidateViewData "

        ''' <summary>
        ''' Flags the line list property dataset to be blanked after the current transaction or when retrieved for display.
        ''' </summary>
        ''' <remarks></remarks>
        ''' <history></history>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData

            ' Setting Nothing makes the next LineList read fetch again with the dates current at
            ' that moment.
            LoadProperty(_LineListProperty, Nothing)

        End Sub


#End Region

#End Region

    End Class

End Namespace
