' Provides a date-filtered enquiry over manufacture transaction lines for one object, with each
' concrete subclass supplying the object type and transaction type to query. A DateRange choice
' drives the start and end dates through a validation rule, and CanWriteProperty lets callers edit
' the dates directly only when that choice is Custom. LineList fetches its lines lazily from the
' current Id, dates and the two overridden type values. It keeps them until InvalidateData clears
' the cache. Fetching by Id sets the range to the last month, which fills in the dates, and then
' drops any cached lines.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Enquiry

Namespace Inventory.Enquiry
    ''' <summary>
    ''' T is the concrete subclass itself, so the shared rule methods receive a typed target and can
    ''' read its properties and call LoadProperty on it.
    ''' </summary>
    <Serializable()> _
     Public MustInherit Class ManufactureHistory(Of T As ManufactureHistory(Of T))
        Inherits CalvefenBusinessBase(Of T)
        Implements IInvalidateViewData

#Region " Business Methods "
#Region " Properties "
        Private Shared _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return MyBase.GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate() As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate() As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        Public MustOverride Property ObjectTypeId() As ObjectType
        Public MustOverride Property TransactionTypeId() As TransactionType

        Private Shared _LineListProperty As PropertyInfo(Of ManufactureLineInfoList) = RegisterProperty(Of ManufactureLineInfoList)(Function(c) c.LineList)
        ''' <summary>
        ''' The list is filled on first read and then cached. Changing the dates or Id alone does
        ''' not reload it; only InvalidateData resetting it to Nothing makes the next read query
        ''' again with the current filter.
        ''' </summary>
        Public ReadOnly Property LineList() As ManufactureLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    ' LoadProperty stores the fetched list without running validation rules or the
                    ' write check, so the lazy fill is not treated as an edit.
                    LoadProperty(ManufactureHistory(Of T)._LineListProperty, ManufactureLineInfoList.GetList(Id,
                                                                                                             StartDate,
                                                                                                             EndDate,
                                                                                                             ObjectTypeId,
                                                                                                             TransactionTypeId))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(AddressOf ValidateStartEnd, _StartDateProperty)
            ' A change to EndDate re-runs StartDate's rules, so the start-after-end check stays
            ' current whichever date is edited.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
            ' This rule on DateRange derives the dates rather than validating anything, and it
            ' reports success for every choice.
            ValidationRules.AddRule(AddressOf SetStartEndDate, _DateRangeProperty)

        End Sub

        ''' <summary>
        ''' The rule fails only when the start is strictly later than the end, so equal dates pass.
        ''' </summary>
        Private Shared Function ValidateStartEnd(ByVal target As T, ByVal e As RuleArgs) As Boolean
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Each preset ends on the system date from UserDefaultManager and starts one month, three
        ''' months, one year or three years earlier. AddMonths keeps the day of month where it
        ''' exists, so a system date on day 31 gives a LastMonth start on the last day of a 30-day
        ''' month. Custom and any unlisted choice leave both dates unchanged.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As T, ByVal e As RuleArgs) As Boolean
            Select Case target.DateRange
                Case DateChoice.LastMonth
                    ' The dates are loaded directly because CanWriteProperty refuses writes to
                    ' them while a preset is selected, so SetProperty would not be allowed here.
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
            ' LoadProperty does not run rules, so the start/end check is triggered explicitly to
            ' set or clear its broken rule for the newly loaded dates.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)
            Return True
        End Function

#End Region


#End Region

#Region " Extended properties "

        ''' <summary>
        ''' With a preset range the dates are derived, so both are reported as not writable. Every
        ''' other property, and the dates under Custom, fall through to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = ManufactureHistory(Of T)._StartDateProperty.Name OrElse propertyName = ManufactureHistory(Of T)._EndDateProperty.Name Then
                If Me.DateRange <> DateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Public Sub InvalidateData() Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData.InvalidateData
            ' Resetting the cached list to Nothing makes the next LineList read run the query
            ' again with the current Id and dates.
            LoadProperty(_LineListProperty, CType(Nothing, ManufactureLineInfoList))
        End Sub
#End Region

#Region " Data Access "
        '''<summary>
        ''' Loads default values for the <see cref="ManufactureHistory(Of T)"></see> object.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))
            ' Order matters here. The range is loaded and its rule run so that both dates exist
            ' before anything reads LineList, and InvalidateData then drops any list already
            ' cached.
            LoadProperty(_IdProperty, criteria.Value)
            Me.LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            Me.ValidationRules.CheckRules(_DateRangeProperty.Name)

            Me.InvalidateData()
        End Sub
#End Region

    End Class
End Namespace
