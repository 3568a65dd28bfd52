' Acts as the criteria object behind a customer's statement archive enquiry. It holds the customer
' id, a preset or custom date range, and a lazily loaded StatementInfoList for that range.
' Choosing a DateRange runs a rule that fills StartDate and EndDate from the user's system date.
' Those dates can be typed only when the range is Custom. A validation rule on StartDate ensures
' it does not fall after EndDate. InvalidateData clears the cached list, so the next read of
' StatementList runs the query again with the current dates.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common

Namespace Debtors.Enquiry
<Serializable()>
Public Class StatementArchive
    Inherits CalvefenGeneralBusinessBase(Of StatementArchive)
    Implements IInvalidateViewData

#Region "Properties"

    Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
    Public Property StartDate() As Date
        Get
            Return GetProperty(_StartDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_StartDateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
    Public Property EndDate() As Date
        Get
            Return GetProperty(_EndDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_EndDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Choosing a value runs SetStartEndDate, which may overwrite StartDate and EndDate.
    ''' </summary>
    Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
    Public Property DateRange() As DateChoice
        Get
            Return GetProperty(_DateRangeProperty)
        End Get
        Set(ByVal value As DateChoice)
            SetProperty(_DateRangeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StatementListProperty As PropertyInfo(Of StatementInfoList) = RegisterProperty(Of StatementInfoList)(Function(c) c.StatementList)
    Public ReadOnly Property StatementList() As StatementInfoList
        Get
            ' The list is fetched on first read after a fetch or an InvalidateData call, using
            ' whatever Id and dates are current at that moment. Later date changes do not reach
            ' the cached list until it is invalidated.
            If ReadProperty(_StatementListProperty) Is Nothing Then
                LoadProperty(_StatementListProperty, StatementInfoList.GetList(Me))
            End If
            Return GetProperty(_StatementListProperty)
        End Get
    End Property

#End Region

#Region "Validation Rules"

    ''' <summary>
    ''' StartDate and EndDate are writable only when DateRange is Custom; for every other choice the
    ''' rule-computed dates are protected from direct edits.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

        Select Case propertyName
            Case _StartDateProperty.Name, _EndDateProperty.Name
                If DateRange <> DateChoice.Custom Then
                    Return False
                Else
                    Return MyBase.CanWriteProperty(propertyName)
                End If
            Case Else
                Return MyBase.CanWriteProperty(propertyName)
        End Select

    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        With ValidationRules

            ' The StartDate rule checks the start/end order. The DateRange rule is used for its
            ' side effect of computing the dates.
            .AddRule(Of StatementArchive)(AddressOf ValidateStartEnd, _StartDateProperty)
            .AddRule(Of StatementArchive)(AddressOf SetStartEndDate, _DateRangeProperty)

            ' Changing EndDate re-runs the StartDate rules, so the order check is repeated
            ' whichever date changes.
            .AddDependentProperty(_EndDateProperty, _StartDateProperty)
        End With

    End Sub

    Private Shared Function ValidateStartEnd(ByVal target As StatementArchive, ByVal e As Csla.Validation.RuleArgs) As Boolean


        If target.StartDate > target.EndDate Then
            e.Description = "Start date cannot be the greater than the end date"
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Each preset ends on the system date and starts one month, three months, one year or three
    ''' years before it. AddMonths clamps the day, so a system date on the 31st gives a one-month
    ''' start on the last day of a shorter previous month. Custom, or any other value, leaves the
    ''' dates as they are.
    ''' </summary>
    Private Shared Function SetStartEndDate(ByVal target As StatementArchive, ByVal e As Csla.Validation.RuleArgs) As Boolean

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
        End Select

        ' LoadProperty does not trigger rules, so the order check is run explicitly after the
        ' dates are loaded.
        target.ValidationRules.CheckRules(_StartDateProperty.Name)

        ' Always valid, so DateRange itself never carries a broken rule; any problem shows on
        ' StartDate.
        Return True

    End Function

#End Region

#Region "Factory Methods"

    Private Sub New()
        ' require use of factory method
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Stores the id, defaults the range to LastMonth, runs the date rule to fill StartDate and
    ''' EndDate, and clears any list. The dates therefore exist before StatementList is first read.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StatementArchive, Integer))

        LoadProperty(_IdProperty, criteria.Value)
        LoadProperty(_DateRangeProperty, DateChoice.LastMonth)

        ValidationRules.CheckRules(_DateRangeProperty)

        InvalidateData()

    End Sub

#End Region

#Region "IInvalidateViewData Implementation"

    ''' <summary>
    ''' Sets the cached list back to Nothing rather than refilling it; the query runs again only on
    ''' the next read of StatementList.
    ''' </summary>
    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData

        LoadProperty(_StatementListProperty, Nothing)

    End Sub

#End Region

End Class
End Namespace
