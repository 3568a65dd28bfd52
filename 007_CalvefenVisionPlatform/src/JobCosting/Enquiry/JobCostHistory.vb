' Holds the settings for a job's cost history enquiry and lazily supplies the matching transaction
' lines. A fetch by job id sets DateRange to LastMonth and runs its rule, which derives StartDate
' and EndDate from the system date. Later DateRange changes derive the dates the same way. Start
' and end can be written directly only when DateRange is Custom, and a rule keeps the start on or
' before the end. LineList is loaded on first read from the current id and dates, and
' InvalidateData clears it so the next read queries again.
Imports System.Reflection
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports sc = Calvefen.Vision.Platform.Common
Imports sg = Calvefen.Vision.Platform.General
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.JobCosting.Enquiry.Common
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Enquiry


Namespace JobCosting.Enquiry

    <Serializable()> _
    Public Class JobCostHistory
        Inherits CalvefenBusinessBase(Of JobCostHistory)
        Implements IInvalidateViewData

#Region " Business Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Job Id
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        ''' <summary>
        ''' Start Date
        ''' </summary>
        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        ''' <summary>
        ''' End Date
        ''' </summary>
        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        ''' <summary>
        ''' Date Range for Start date and end date property
        ''' </summary>
        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of JobCostLineInfoList) = RegisterProperty(Of JobCostLineInfoList)(GetType(JobCostHistory), New PropertyInfo(Of JobCostLineInfoList)("LineList"))
        ''' <summary>
        ''' Gets the List of Job Transactions
        ''' </summary>
        Public ReadOnly Property LineList() As JobCostLineInfoList
            Get
                ' Once loaded, the list is cached. Changing StartDate, EndDate or DateRange does
                ' not reload it by itself, so InvalidateData must be called before the new range
                ' takes effect.
                If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, JobCostLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The date-order rule is attached to StartDate only. The dependency makes an EndDate
            ' change rerun StartDate's rules, so either edit reports the error against StartDate.
            ValidationRules.AddRule(Of JobCostHistory)(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

            ValidationRules.AddRule(Of JobCostHistory)(AddressOf SetStartEndDate, _DateRangeProperty)
        End Sub

        ''' <summary>
        ''' Equal dates pass; only a start strictly later than the end fails.
        ''' </summary>
        Private Shared Function ValidateStartEnd(ByVal target As JobCostHistory, ByVal e As RuleArgs) As Boolean
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Each preset ends at the current system date and starts one month, three months, one year
        ''' or three years before it. AddMonths and AddYears clamp to the target month's last day
        ''' when that day does not exist there. Custom, and any other choice, matches no case and
        ''' leaves the dates untouched.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As JobCostHistory, ByVal e As RuleArgs) As Boolean
            'Setting start and end date from the date range choice.
            Select Case target.DateRange
                Case DateChoice.LastMonth
                    ' LoadProperty is used so these writes are not refused by CanWriteProperty,
                    ' which blocks date writes while a preset range is selected.
                    target.LoadProperty(_StartDateProperty, sc.UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, sc.UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty, sc.UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, sc.UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, sc.UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, sc.UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, sc.UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, sc.UserDefaultManager.GetManager.CM.SystemDate)
            End Select
            ' Loaded values do not trigger rules, so StartDate's rules are rerun here to validate
            ' the new pair. The function returns True, so DateRange itself never shows as broken.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)
            Return True
        End Function

#End Region

#End Region

#Region "Authorization Rules"
        ''' <summary>
        ''' Denies writes to StartDate and EndDate unless DateRange is Custom. All other properties,
        ''' and the dates under Custom, defer to the base authorization.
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

#Region " PortalCode "

        Private Sub New()
            ' require use of factory methods
        End Sub

        ''' <summary>
        ''' Loading DateRange does not run rules, so CheckRules is called explicitly. Without it,
        ''' StartDate and EndDate would stay at Date's default value.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of JobCostHistory, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ValidationRules.CheckRules(_DateRangeProperty)
        End Sub

#End Region

#Region "IInvalidateViewData Implementation"
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            ' Setting the field to Nothing makes the next LineList read fetch again with the id
            ' and dates current at that moment.
            LoadProperty(_LineListProperty, Nothing)
        End Sub
#End Region

    End Class

End Namespace
