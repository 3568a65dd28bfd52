' An editable enquiry object for one service model that holds a period choice with a start and end
' date, and lazily loads transaction lines for that range. Fetching sets the id and the
' CurrentPeriod choice, runs the period rules, then clears any cached lines. CanWriteProperty and
' the financial date-range rules keep the dates tied to the period choice. Only the Custom choice
' lets callers edit the dates directly.
#Region " Imports "

Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Validation

#End Region

Namespace Service.Enquiry

    ''' <summary>
    ''' Implements IDateRange, so the shared rules can work with any date-range object. Implements
    ''' IInvalidateViewData, so enquiry screens can ask it to drop cached data.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceModelTransactionHistory
        Inherits CalvefenBusinessBase(Of ServiceModelTransactionHistory)
        Implements IInvalidateViewData, IDateRange

#Region " Business Properties and Methods "

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = _
           RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(p) p.PeriodChoice)
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = _
            RegisterProperty(Of DateTime)(Function(p) p.StartDate)
        Public Property StartDate() As DateTime Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = _
            RegisterProperty(Of DateTime)(Function(p) p.EndDate)
        Public Property EndDate() As DateTime Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceModelTransactionLineInfoList) = _
                 RegisterProperty(Of ServiceModelTransactionLineInfoList)(Function(p) p.LineList)

        ''' <summary>
        ''' Runs the query on the first read after a fetch or an InvalidateData, then returns the
        ''' same list until it is cleared again.
        ''' </summary>
        Public ReadOnly Property LineList() As ServiceModelTransactionLineInfoList
            Get
                If Me.ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, ServiceModelTransactionLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Constructor "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Outside Custom, StartDate and EndDate cannot be written. For example, with PeriodChoice
        ''' at CurrentPeriod, a write to StartDate is denied, and with Custom the base class
        ''' decides.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            With ValidationRules
                ' Registers the shared financial date-range rules for the three properties, with
                ' UpdatePeriodChoice as the callback when the choice changes.
                CommonRules.AddFinancialDateRangeRules(Of ServiceModelTransactionHistory)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
            End With
        End Sub

        ''' <summary>
        ''' Runs the shared change handling through IDateRange inside BypassPropertyChecks. That
        ''' lets the rule write the dates even though CanWriteProperty denies them outside Custom.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(target As ServiceModelTransactionHistory, e As Csla.Validation.RuleArgs) As Boolean
            Dim valid As Boolean
            Using target.BypassPropertyChecks
                valid = CommonRules.FinancialPeriodAndDateChoiceChange(CType(target, IDateRange), e)
            End Using
            Return valid
        End Function

        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, Nothing)
        End Sub

        ''' <summary>
        ''' Order matters here: the id and the period choice are loaded, the rules for PeriodChoice
        ''' run, and then the cached lines are cleared. The next LineList read then queries with the
        ''' dates those rules leave in place.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of ServiceModelTransactionHistory, Integer))

            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            ValidationRules.CheckRules(_PeriodChoiceProperty.Name)
            InvalidateData()
        End Sub

#End Region

    End Class

End Namespace
