' Holds the settings of a journal enquiry for one record id: a date range choice, the start and
' end dates it implies, and a lazily loaded list of journal lines for that id and period. Choosing
' a DateRange fires a rule that fills both dates from the system date; the dates are writable only
' when the choice is Custom. Fetching sets the id, defaults the range to LastMonth, runs the rules
' to set the dates, then clears the line list. The list is read from JournalLineInfoList on first
' access and again after each InvalidateData call, using whatever dates are current then.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Namespace FixedAssets.Enquiry

    <Serializable()> _
    Public Class JournalHistory
        Inherits CalvefenBusinessBase(Of JournalHistory)
        Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData

#Region " Business Properties & Methods "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(Of Integer)(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Property StartDate As DateTime
            Get
                Return GetProperty(Of DateTime)(_StartDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)

        Public Property EndDate As DateTime
            Get
                Return GetProperty(Of DateTime)(_EndDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)

        Public Property DateRange As DateChoice
            Get
                Return GetProperty(Of DateChoice)(_DateRangeProperty)
            End Get
            Set(value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)

        ''' <summary>
        ''' The lines load on the first read after a fetch or InvalidateData, not when the dates
        ''' change, so callers that change the dates must call InvalidateData to see lines for the
        ''' new period.
        ''' </summary>
        Public ReadOnly Property LineList As JournalLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, JournalLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of JournalLineInfoList) = RegisterProperty(Of JournalLineInfoList)(Function(c) c.LineList)

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' The start-versus-end check is attached to StartDate only; the dependency below makes
            ' a change to EndDate rerun StartDate's rules, so either edit can raise or clear the
            ' error.
            ValidationRules.AddRule(Of JournalHistory)(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
            ' Attached to DateRange, this rule acts as a setter rather than a check: each change
            ' of choice recomputes the dates.
            ValidationRules.AddRule(Of JournalHistory)(AddressOf SetStartEndDate, _DateRangeProperty)
        End Sub

        Private Shared Function ValidateStartEnd(ByVal target As JournalHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
            'perform shared rule that will apply to all instances of this type of object
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' LoadProperty writes the dates without running their own rules or write checks, so
        ''' StartDate's rules are rerun explicitly at the end to revalidate the pair. Custom, and
        ''' any choice not listed, leaves the dates untouched. Returning True keeps DateRange itself
        ''' from being flagged broken. AddMonths keeps the day but clamps it to the month's length,
        ''' so a system date on the 31st gives a LastMonth start on the last day of a shorter month.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As JournalHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Select Case target.DateRange
                Case DateChoice.LastMonth
                    target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            End Select

            target.ValidationRules.CheckRules(_StartDateProperty.Name)
            Return True
        End Function

#End Region

#Region " Authorization Rules "

        ''' <summary>
        ''' Start and end dates can be edited only when the range is Custom; for any preset they are
        ''' read-only, so the rule-derived values stay in place. Other properties fall back to the
        ''' base checks.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If Me.DateRange <> DateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' No data is read here. The default LastMonth, together with CheckRules on DateRange, runs
        ''' SetStartEndDate to fill the dates. InvalidateData then leaves the line list empty until
        ''' LineList is first read.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of JournalHistory, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()
        End Sub

#End Region

#Region " Static Methods "

        ''' <summary>
        ''' An id of zero or less creates a new object and needs add permission; a positive id
        ''' fetches and needs either edit or access permission. Callers without permission get a
        ''' SecurityException before any data portal call.
        ''' </summary>
        Public Overloads Shared Function GetObject(ByVal id As Integer, ByVal StructuredProduct As Boolean) As JournalHistory
            If id <= 0 Then ' new document
                If Not CanAdd() Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(JournalHistory).Name))
                Return Csla.DataPortal.Create(Of JournalHistory)()
            Else
                If Not (CanEdit() OrElse CanAccess()) Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(JournalHistory).Name))
                Return Csla.DataPortal.Fetch(Of JournalHistory)(New Csla.SingleCriteria(Of JournalHistory, Integer)(id))
            End If
        End Function

#End Region

#Region "Invalidate Data"

        ''' <summary>
        ''' Setting the list to Nothing makes the next LineList read query again with the current id
        ''' and dates.
        ''' </summary>
        Public Sub InvalidateData() Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData.InvalidateData
            'Reload everything
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region

    End Class

End Namespace
