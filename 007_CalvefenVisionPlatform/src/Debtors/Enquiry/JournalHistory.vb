' Debtor journal-history enquiry: an editable object holding a customer id, a date window and a
' lazily loaded JournalLineInfoList for that window. Choosing a DateRange runs a rule that sets
' StartDate and EndDate back from the system date and then revalidates the window. StartDate and
' EndDate can be written by callers only while DateRange is Custom. Fetching reads nothing itself:
' it sets the id, applies LastMonth and clears the line list. The list loads on the first LineList
' read and is not reloaded when dates change until InvalidateData clears it.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Enquiry

Namespace Debtors.Enquiry

<Serializable()> _
Public Class JournalHistory
    Inherits CalvefenBusinessBase(Of JournalHistory)
    Implements IInvalidateViewData

#Region " Business Methods "
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = _
    RegisterProperty(Of Date)(Function(c) c.StartDate)
    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = _
    RegisterProperty(Of Date)(Function(c) c.EndDate)
    Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of Core.Enumerations.DateChoice) = _
    RegisterProperty(Of Core.Enumerations.DateChoice)(Function(c) c.DateRange)
    ''' <summary>
    ''' Cache for the line list; Nothing means it is not loaded yet.
    ''' </summary>
    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of Debtors.Enquiry.JournalLineInfoList) = _
    RegisterProperty(Of Debtors.Enquiry.JournalLineInfoList)(Function(c) c.LineList)

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' SetProperty goes through CanWriteProperty, so this setter is refused unless DateRange is
    ''' Custom.
    ''' </summary>
    Public Property StartDate() As Date
        Get
            Return GetProperty(_StartDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_StartDateProperty, value)
        End Set
    End Property

    Public Property EndDate() As Date
        Get
            Return GetProperty(_EndDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_EndDateProperty, value)
        End Set
    End Property

    Public Property DateRange() As Core.Enumerations.DateChoice
        Get
            Return GetProperty(_DateRangeProperty)
        End Get
        Set(ByVal value As Core.Enumerations.DateChoice)
            SetProperty(_DateRangeProperty, value)
        End Set
    End Property

    Public ReadOnly Property LineList() As Debtors.Enquiry.JournalLineInfoList
        Get
            ' ReadProperty only tests the cache. The list is built from Id, StartDate and EndDate
            ' as they are at that moment and then reused.
            If ReadProperty(_LineListProperty) Is Nothing Then
                LoadProperty(_LineListProperty, Debtors.Enquiry.JournalLineInfoList.GetList(Id, StartDate, EndDate))
            End If
            Return GetProperty(_LineListProperty)
        End Get
    End Property

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' The window check is attached to StartDate, and the dependency on the next line reruns it
        ' whenever EndDate changes.
        ValidationRules.AddRule(Of JournalHistory)(AddressOf ValidateStartEnd, _StartDateProperty)

        ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
        ' Attached as a rule, so it runs each time DateRange changes. It returns True in every
        ' case, so it never records a broken rule.
        ValidationRules.AddRule(Of JournalHistory)(AddressOf SetStartEndDate, _DateRangeProperty)
    End Sub

    Private Shared Function ValidateStartEnd(ByVal target As JournalHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
        ' Equal dates pass, so a one-day window is valid.
        If target.StartDate > target.EndDate Then
            e.Description = "Start date cannot be greater than the end date"
            Return False
        End If
        Return True
    End Function

    Private Shared Function SetStartEndDate(ByVal target As JournalHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean

        ' Each preset ends on the system date and starts a fixed span earlier. AddMonths clamps
        ' the day, so on the 31st LastMonth starts on the last day of the shorter previous month.
        ' Custom matches no case and keeps the current dates.
        Select Case target.DateRange
            Case Core.Enumerations.DateChoice.LastMonth
                ' LoadProperty bypasses CanWriteProperty, so this rule can set the dates even
                ' though callers cannot while the range is not Custom.
                target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

            Case Core.Enumerations.DateChoice.LastQuarter
                target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

            Case Core.Enumerations.DateChoice.LastYear
                target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

            Case Core.Enumerations.DateChoice.LastThreeYears
                target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

                'Custom is left as is
        End Select
        ' LoadProperty does not run rules, so the start/end check is rerun here by name after the
        ' dates change.
        target.ValidationRules.CheckRules(_StartDateProperty.Name)
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Blocks only StartDate and EndDate while the range is not Custom; every other property defers
    ''' to the base check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        If propertyName = _StartDateProperty.Name _
        OrElse propertyName = _EndDateProperty.Name Then
            If Not DateRange = Core.Enumerations.DateChoice.Custom Then
                Return False
            End If
        End If

        Return MyBase.CanWriteProperty(propertyName)
    End Function

#Region " Factory Methods "

    ''' <summary>
    ''' Nothing is read from the database here. Running the DateRange rule fills the LastMonth
    ''' dates, and clearing the list makes the first LineList read use them.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JournalHistory, Integer))
        LoadProperty(_IdProperty, criteria.Value)
        LoadProperty(_DateRangeProperty, Core.Enumerations.DateChoice.LastMonth)
        ValidationRules.CheckRules(_DateRangeProperty.Name)
        InvalidateData()

    End Sub

    ''' <summary>
    ''' An id of zero or less creates a new object and needs add rights; otherwise the fetch needs
    ''' either edit or access rights.
    ''' </summary>
    Public Shared Shadows Function GetObject(ByVal id As Integer, ByVal StructuredProduct As Boolean) As JournalHistory
        If id <= 0 Then
            If Not CanAdd() Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(JournalHistory).Name))
            End If
            Return DataPortal.Create(Of JournalHistory)()
        Else
            If Not CanEdit() AndAlso Not CanAccess() Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(JournalHistory).Name))
            End If
            Return DataPortal.Fetch(Of JournalHistory)(New SingleCriteria(Of JournalHistory, Integer)(id))
        End If
    End Function

#End Region

#Region " Helpers "

    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData

        ' Setting the cached list to Nothing makes the next LineList read rebuild it from the
        ' current Id and dates.
        LoadProperty(_LineListProperty, CType(Nothing, Debtors.Enquiry.JournalLineInfoList))

    End Sub

#End Region

End Class
End Namespace
