' Gives generic enquiry objects over project transaction history a shared date-window model: an
' Id, a DateRange preset, and StartDate and EndDate values derived from it. The type parameter is
' the derived class itself, so the rules, the fetch criteria and the base class are all typed to
' that derived class. The fetch stores the Id, applies the last-month preset through its rule and
' then calls InvalidateData. Each derived class provides InvalidateData to drop whatever data it
' caches.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Enquiry
Imports Csla
Imports Csla.Rules
Imports Csla.Core
Imports Csla.Silverlight
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace GeneralLedger.Enquiry

    <Serializable()> _
Public MustInherit Class ProjectTransactionHistory(Of T As ProjectTransactionHistory(Of T))
        Inherits CalvefenBusinessBase(Of T)
        Implements IInvalidateViewData

        ''' <summary>
        ''' Id has no setter; it is loaded only from the fetch criteria.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Changing DateRange fires SetStartEndDate, which rewrites StartDate and EndDate for every
        ''' preset except Custom.
        ''' </summary>
        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of Enumerations.DateChoice) = RegisterProperty(Of Enumerations.DateChoice)(Function(c) c.DateRange)
        Public Property DateRange As Enumerations.DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(value As Enumerations.DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' StartDate is writable only while DateRange is Custom, as enforced by CanWriteProperty.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        Public Property StartDate As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal Value As DateTime)
                SetProperty(_StartDateProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        Public Property EndDate As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal Value As DateTime)
                SetProperty(_EndDateProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' The constructor is protected because the class is abstract; derived types are built by
        ''' the data portal and filled by DataPortal_Fetch.
        ''' </summary>
        Protected Sub New()
        End Sub

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of T)(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddRule(Of T)(AddressOf SetStartEndDate, _DateRangeProperty)
            ' Tying EndDate to StartDate makes an EndDate change rerun ValidateStartEnd, which is
            ' registered on StartDate only.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

        End Sub

        ''' <summary>
        ''' Equal start and end dates are valid; only a start later than the end breaks the rule.
        ''' </summary>
        Private Shared Function ValidateStartEnd(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' The rule always returns True and is used to set the dates. With a system date of 31
        ''' August, LastMonth yields 31 July to 31 August, and LastQuarter yields 31 May to 31
        ''' August. Custom leaves the dates untouched.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Dim systemDate As DateTime

            Select Case target.DateRange
                Case Enumerations.DateChoice.LastMonth
                    ' The start comes from this stored value, but the end reads the system date
                    ' again through a separate call.
                    systemDate = UserDefaultManager.GetManager.CM.SystemDate
                    ' LoadProperty bypasses CanWriteProperty, which would block these writes
                    ' because DateRange is not Custom here.
                    target.LoadProperty(_StartDateProperty, systemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

                Case Enumerations.DateChoice.LastQuarter
                    systemDate = UserDefaultManager.GetManager.CM.SystemDate
                    target.LoadProperty(_StartDateProperty, systemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

                Case Enumerations.DateChoice.LastYear
                    systemDate = UserDefaultManager.GetManager.CM.SystemDate
                    target.LoadProperty(_StartDateProperty, systemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

                Case Enumerations.DateChoice.LastThreeYears
                    systemDate = UserDefaultManager.GetManager.CM.SystemDate
                    target.LoadProperty(_StartDateProperty, systemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

            End Select

            ' LoadProperty does not trigger rules, so the start-versus-end check is rerun here for
            ' the new dates.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True
        End Function

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                ' For every preset range both dates are read-only; only Custom lets a user edit
                ' them.
                If DateRange <> Enumerations.DateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))
            LoadProperty(_IdProperty, criteria.Value)

            ' Loading the default preset skips rules, so the next line runs them, which fires
            ' SetStartEndDate to fill the dates.
            LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastMonth)
            ValidationRules.CheckRules(_DateRangeProperty.Name)

            Me.InvalidateData()
        End Sub

        ''' <summary>
        ''' Derived classes decide what is cleared; the fetch calls this last, after the dates are
        ''' set.
        ''' </summary>
        Public MustOverride Sub InvalidateData() Implements IInvalidateViewData.InvalidateData

    End Class
End Namespace
