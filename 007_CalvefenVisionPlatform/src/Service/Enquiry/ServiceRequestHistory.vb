' Business object for a single service request that holds a date range and loads its history lines
' for that range only when first read. Fetch stores the id, sets the period choice to the current
' period and runs the rules registered for that choice. It then clears any cached lines, so the
' first later read of LineList loads them with the Id, StartDate and EndDate current at that
' moment. InvalidateData clears the cache again so the next read reloads with any changed dates.
' StartDate and EndDate can be written only when PeriodChoice is Custom.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Service.Enquiry.ServiceRequestHistoryLineInfoList
Imports Calvefen.Vision.Platform.Validation

Namespace Service.Enquiry
  <Serializable()>
  Public NotInheritable Class ServiceRequestHistory
    Inherits CalvefenBusinessBase(Of ServiceRequestHistory)
    Implements IInvalidateViewData, IDateRange

#Region "Properties"

    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(p) p.Id)
    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(p) p.PeriodChoice)
    Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
      Get
        Return GetProperty(_PeriodChoiceProperty)
      End Get
      Set(value As FinancialPeriodAndDateChoice)
        SetProperty(_PeriodChoiceProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.StartDate)
    Public Property StartDate As DateTime Implements IDateRange.StartDate
      Get
        Return GetProperty(_StartDateProperty)
      End Get
      Set(value As DateTime)
        SetProperty(_StartDateProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(p) p.EndDate)
    Public Property EndDate As DateTime Implements IDateRange.EndDate
      Get
        Return GetProperty(_EndDateProperty)
      End Get
      Set(value As DateTime)
        SetProperty(_EndDateProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ServiceRequestHistoryLineInfoList) = RegisterProperty(Of ServiceRequestHistoryLineInfoList)(Function(p) p.LineList)
    Public ReadOnly Property LineList As ServiceRequestHistoryLineInfoList
      Get
        ' A Nothing value means the list was never loaded or was invalidated. Because the dates
        ' are captured at this read, later date changes show up only after InvalidateData is
        ' called.
        If ReadProperty(_LineListProperty) Is Nothing Then
          LoadProperty(_LineListProperty, ServiceRequestHistoryLineInfoList.GetList(Id, StartDate, EndDate))
        End If
        Return GetProperty(_LineListProperty)
      End Get
    End Property


#End Region

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ' Registers the shared date-range rules over start, end and period choice, passing
      ' UpdatePeriodChoice as the callback the rule invokes.
      CommonRules.AddFinancialDateRangeRules(Of ServiceRequestHistory)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
    End Sub

    Private Shared Function UpdatePeriodChoice(target As ServiceRequestHistory, e As Csla.Validation.RuleArgs) As Boolean
      ' While the handler runs, property writes skip the authorization and rule checks SetProperty
      ' would apply. This includes CanWriteProperty, which would otherwise refuse date writes
      ' unless PeriodChoice is Custom.
      Using target.BypassPropertyChecks
        Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
      End Using
    End Function

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
        ' For example, when PeriodChoice is CurrentPeriod, writing StartDate is refused.
        If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then Return False
      End If
      Return MyBase.CanWriteProperty(propertyName)
    End Function

    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
      ' LoadProperty clears the cache without running rules or marking the object changed.
      LoadProperty(_LineListProperty, Nothing)
    End Sub

    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of ServiceRequestHistory, Integer))

      LoadProperty(_IdProperty, criteria.Value)
      ' LoadProperty does not trigger rules, so CheckRules is called explicitly for PeriodChoice.
      LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
      ValidationRules.CheckRules(_PeriodChoiceProperty.Name)
      ' The cache is cleared after the rules run, so LineList is loaded with the dates the rules
      ' have settled on.
      InvalidateData()
    End Sub

  End Class

End Namespace
