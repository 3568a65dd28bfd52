' Holds one order-history enquiry in CSLA: an Id, a start and end date, a preset date range, and
' the order lines found for that Id between the two dates. Fetch stores the Id, picks the
' last-month range and runs that range's rule, which derives both dates from the system date. The
' line list is cached and loaded lazily on first read using the current Id and dates.
' InvalidateData clears the cache so the next read queries again. Start and end dates can only be
' written by callers while the range is Custom.
#Region " Imports "

Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Enquiry

#End Region

Namespace JobCosting.Enquiry

    <Serializable()> _
    Public Class OrderHistory
        Inherits CalvefenBusinessBase(Of OrderHistory)
        Implements IInvalidateViewData

#Region " Constructor "

#End Region

#Region " Properties and Methdos "

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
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
            Set(ByVal Value As DateTime)
                SetProperty(_StartDateProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        Public Property EndDate() As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal Value As DateTime)
                SetProperty(_EndDateProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal Value As DateChoice)
                SetProperty(_DateRangeProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' A null cached value means the list must be fetched, so later date changes do not refresh
        ''' it until InvalidateData clears it.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of OrderLineInfoList) = RegisterProperty(Of OrderLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As OrderLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, OrderLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Validations "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The dependency makes an EndDate change re-run this rule as well, so a reversed range
            ' is always reported against StartDate.
            ValidationRules.AddRule(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

            ' Registered as a rule only so that it runs whenever DateRange changes; it always
            ' passes and works through its side effects.
            ValidationRules.AddRule(AddressOf SetStartEndDate, _DateRangeProperty)
        End Sub

        Private Shared Function ValidateStartEnd(ByVal target As OrderHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
            'Start date cannot be greator than the end date
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Presets end at the system date. For example, with a system date of 31 May, LastMonth
        ''' gives 30 April, because AddMonths clamps the day, and LastQuarter gives 28 or 29
        ''' February. Custom and any unlisted choice leave both dates unchanged.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As OrderHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean

            Select Case target.DateRange
                Case DateChoice.LastMonth
                    ' LoadProperty is used instead of SetProperty so the write skips
                    ' CanWriteProperty, which refuses these dates whenever the range is not
                    ' Custom.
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
            ' LoadProperty runs no rules, so the start/end check is run explicitly against the
            ' newly loaded dates.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)
            Return True
        End Function

#End Region

#Region " Security "

        ''' <summary>
        ''' Fixed ranges keep their dates read-only. With Custom, the decision falls to the base
        ''' class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If Me.DateRange <> Core.Enumerations.DateChoice.Custom Then Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#End Region

#Region " Implementation "

        ''' <summary>
        ''' Clearing the cache forces the next LineList read to query again with the current Id and
        ''' dates.
        ''' </summary>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, CType(Nothing, OrderLineInfoList))
        End Sub

#End Region

#Region " Data Access "

        Private Sub New()
            ' Require use of factory methods
        End Sub

        ''' <summary>
        ''' The order matters: the Id and dates must be set before the list is cleared, so the lazy
        ''' load uses them.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of OrderHistory, Int32))
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, Core.Enumerations.DateChoice.LastMonth)
            ' LoadProperty does not trigger rules, so this call is what fills StartDate and
            ' EndDate from the LastMonth choice.
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()
        End Sub

#End Region

    End Class

End Namespace
