' Holds the filter for a meter servicing history enquiry and lazily loads the matching servicing
' lines. The filter is a key, a date range choice and explicit start and end dates. Choosing any
' DateRange other than Custom runs a rule that overwrites both dates from the system date, and
' CanWriteProperty then stops callers from setting the dates directly. A fetch sets the key,
' defaults the range to LastMonth and runs that rule, so the dates are filled before LineList is
' first read. LineList caches its result, so InvalidateData must be called after the filter
' changes for the next read to query again.
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Service.Transactions
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Common

Namespace Service.Enquiry

    <Serializable()> _
    Public MustInherit Class MeterServicingHistory(Of T As MeterServicingHistory(Of T))
        Inherits CalvefenBusinessBase(Of T)
        Implements IInvalidateViewData

#Region "Business Properties"

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(Of Integer)(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Property StartDate As Date
            Get
                Return GetProperty(Of Date)(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(Of Date)(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property EndDate As Date
            Get
                Return GetProperty(Of Date)(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(Of Date)(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property DateRange As DateChoice
            Get
                Return GetProperty(Of DateChoice)(_DateRangeProperty)
            End Get
            Set(ByVal value As DateChoice)
                SetProperty(Of DateChoice)(_DateRangeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        Public ReadOnly Property LineList As MeterServicingLineInfolist
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    ' The query uses the key, dates and ObjectTypeId current at the first read.
                    ' Changing them later does not refresh a list that is already loaded.
                    LoadProperty(_LineListProperty, Enquiry.MeterServicingLineInfolist.GetList(Me.Id, Me.StartDate, Me.EndDate, Me.ObjectTypeId))
                End If
                Return GetProperty(Of MeterServicingLineInfolist)(_LineListProperty)
            End Get
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of MeterServicingLineInfolist) = RegisterProperty(Of MeterServicingLineInfolist)(Function(c) c.LineList)

#End Region

#Region "Business Methods"

        ''' <summary>
        ''' Each subclass supplies this value. It is passed to the line list query, and every line
        ''' stores it to decide which object the row links to.
        ''' </summary>
        Public MustOverride Property ObjectTypeId As Core.Enumerations.ObjectType

#End Region

#Region "Data Access"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of T)(AddressOf ValidateStartEnd, _StartDateProperty)
            ' EndDate changes rerun the StartDate rules. The start/end check is therefore
            ' re-evaluated whichever date is edited, and its error is always reported against
            ' StartDate.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
            ValidationRules.AddRule(Of T)(AddressOf SetStartEndDate, _DateRangeProperty)
        End Sub

        Private Shared Function ValidateStartEnd(target As T, e As Csla.Validation.RuleArgs) As Boolean
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' This rule on DateRange always passes and exists for its side effect. The dates are
        ''' written with LoadProperty, which skips CanWriteProperty and validation, so the StartDate
        ''' rules are run explicitly afterwards. For example, with the system date on the 15th of a
        ''' month, LastQuarter sets the start to the 15th three months earlier and the end to the
        ''' system date. AddMonths clamps to the end of the month, so one month back from the 31st
        ''' lands on the last day of a shorter month. Custom matches no case and leaves both dates
        ''' as they are.
        ''' </summary>
        Private Shared Function SetStartEndDate(source As T, e As Csla.Validation.RuleArgs) As Boolean
            Select Case source.DateRange
                Case DateChoice.LastMonth
                    source.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-1))
                    source.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)

                Case DateChoice.LastQuarter
                    source.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-3))
                    source.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)

                Case DateChoice.LastYear
                    source.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(-1))
                    source.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)

                Case DateChoice.LastThreeYears
                    source.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(-3))
                    source.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
            End Select

            source.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True
        End Function

        ''' <summary>
        ''' CSLA consults this before SetProperty writes. StartDate and EndDate therefore cannot be
        ''' set by callers unless DateRange is Custom. SetStartEndDate uses LoadProperty and is not
        ''' affected.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If DateRange <> DateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, CType(Nothing, Enquiry.MeterServicingLineInfolist))
        End Sub

        ''' <summary>
        ''' LoadProperty runs no rules, so CheckRules on DateRange is called to fill StartDate and
        ''' EndDate from the LastMonth default. InvalidateData then clears any list, so LineList
        ''' fetches with those dates.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)

            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()
        End Sub

#End Region

    End Class
End Namespace
