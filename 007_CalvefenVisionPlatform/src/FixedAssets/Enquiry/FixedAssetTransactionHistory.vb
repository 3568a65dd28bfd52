' Shared base for a fixed asset's transaction-history enquiries: it holds the asset Id and a date
' window that is set either by a DateRange preset or by hand. Fetching loads the Id and sets the
' preset to last month. It then runs the DateRange rule to fill StartDate and EndDate from the
' system date, and calls InvalidateData so the derived class drops its cached lines. Business
' rules keep StartDate no later than EndDate, and CanWriteProperty lets the dates be edited only
' under the Custom preset.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Enquiry

Namespace FixedAssets.Enquiry
''' <summary>
''' T is the derived class itself, so the Shared rule methods receive a typed target.
''' </summary>
<Serializable()> _
Public MustInherit Class FixedAssetTransactionHistory(Of T As {FixedAssetTransactionHistory(Of T)})
    Inherits CalvefenBusinessBase(Of T)
    Implements IInvalidateViewData

#Region " Properties "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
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

#End Region

#Region " Validation "

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' SetStartEndDate is attached to DateRange, so changing the preset recomputes both dates.
        ' The dependent property makes an EndDate change re-run the StartDate check.
        ValidationRules.AddRule(Of T)(AddressOf ValidateStartEnd, _StartDateProperty)
        ValidationRules.AddRule(Of T)(AddressOf SetStartEndDate, _DateRangeProperty)
        ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
    End Sub

    ''' <summary>
    ''' Fails with a message when StartDate is after EndDate. Equal dates pass.
    ''' </summary>
    Private Shared Function ValidateStartEnd(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

        If target.StartDate > target.EndDate Then
            e.Description = "Start date cannot be greater than the end date"
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Used as a rule only for its side effect, and always returns True. LoadProperty writes the
    ''' dates without running their rules, so the StartDate rule is then run by name. Example: a
    ''' system date of 31 March with LastMonth gives 28 or 29 February to 31 March, because
    ''' AddMonths keeps the day within the shorter month. Custom, or any choice not listed, leaves
    ''' the dates as they were.
    ''' </summary>
    Private Shared Function SetStartEndDate(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

        Select Case target.DateRange
            Case Enumerations.DateChoice.LastMonth
                target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-1))
                target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
            Case Enumerations.DateChoice.LastQuarter
                target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-3))
                target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
            Case Enumerations.DateChoice.LastYear
                target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(-1))
                target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
            Case Enumerations.DateChoice.LastThreeYears
                target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(-3))
                target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)
        End Select

        target.ValidationRules.CheckRules(_StartDateProperty.Name)

        Return True

    End Function

    ''' <summary>
    ''' Under any preset other than Custom, StartDate and EndDate are not writable, so user edits
    ''' cannot disagree with the computed range.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

        If propertyName = _StartDateProperty.Name OrElse _
           propertyName = _EndDateProperty.Name Then

            If DateRange <> Enumerations.DateChoice.Custom Then Return False

        End If

        Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Data Access "

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))

        LoadProperty(_IdProperty, criteria.Value)

        LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastMonth) 'default is Last Month

        ValidationRules.CheckRules(_DateRangeProperty.Name)

        ' Runs after the dates are set, so the derived list is fetched for this window on its next
        ' read.
        InvalidateData()

    End Sub

    Public MustOverride Sub InvalidateData() Implements IInvalidateViewData.InvalidateData

#End Region


End Class
End Namespace
