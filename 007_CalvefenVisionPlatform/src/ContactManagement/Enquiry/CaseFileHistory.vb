' Holds a date-bounded history view for one object, identified by Id and ObjectType, whose lines
' are loaded lazily through CaseFileInfoList.GetList. DateRange drives the bounds: its rule fills
' StartDate and EndDate from the system date for the preset choices, and CanWriteProperty lets
' callers edit them directly only while the choice is Custom. A fetch sets the Id, selects
' LastMonth, runs the DateRange rule and drops any cached lines, so the first LineList read
' queries with the new bounds.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exceptions
Imports Calvefen.Vision.Platform.Core.Common
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Enquiry

Namespace ContactManagement.Enquiry

  ''' <summary>
  ''' The self-referencing type parameter lets the shared rule methods receive the concrete subclass
  ''' typed as T and call its members directly.
  ''' </summary>
  <Serializable()> _
  Public MustInherit Class CaseFileHistory(Of T As CaseFileHistory(Of T))
    Inherits CalvefenBusinessBase(Of T)
    Implements IInvalidateViewData

#Region " Business Properties "

    Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
      RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return Me.GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) _
      = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)
    ''' <summary>
    ''' Overridable, so a subclass may supply its own value; it is passed with Id to
    ''' CaseFileInfoList.GetList.
    ''' </summary>
    Public Overridable ReadOnly Property ObjectType() As ObjectType
      Get
        Return Me.GetProperty(_ObjectTypeProperty)
      End Get
    End Property

    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of CaseFileInfoList) = RegisterProperty(Of CaseFileInfoList)(Function(c) c.LineList)
    Public ReadOnly Property LineList() As CaseFileInfoList
      Get
        ' The list is queried on first read with the current Id, ObjectType and bounds, then
        ' reused until InvalidateData clears it, so changing the dates alone does not reload it.
        If ReadProperty(_LineListProperty) Is Nothing Then
          LoadProperty(_LineListProperty, CaseFileInfoList.GetList(Id, ObjectType, StartDate, EndDate))
        End If
        Return Me.GetProperty(_LineListProperty)
      End Get
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of System.DateTime) = RegisterProperty(Of System.DateTime)(Function(c) c.StartDate)
    Public Property StartDate() As System.DateTime
      Get
        Return Me.GetProperty(_StartDateProperty)
      End Get
      Set(ByVal value As System.DateTime)
        Me.SetProperty(_StartDateProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of System.DateTime) = RegisterProperty(Of System.DateTime)(Function(c) c.EndDate)
    Public Property EndDate() As System.DateTime
      Get
        Return Me.GetProperty(_EndDateProperty)
      End Get
      Set(ByVal value As System.DateTime)
        Me.SetProperty(_EndDateProperty, value)
      End Set
    End Property

    Protected Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
    Public Property DateRange() As DateChoice
      Get
        Return Me.GetProperty(_DateRangeProperty)
      End Get
      Set(ByVal value As DateChoice)
        Me.SetProperty(_DateRangeProperty, value)
      End Set
    End Property

#End Region

    Public Sub New()
    End Sub

#Region "Validation Rules"

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' AddDependentProperty makes a check of EndDate also rerun StartDate's rules, so the range
      ' error appears on StartDate whichever end changes.
      ValidationRules.AddRule(Of T)(AddressOf ValidateStartEnd, _StartDateProperty)
      ' SetStartEndDate runs whenever DateRange is checked; it works by side effect, filling the
      ' dates, rather than by failing.
      ValidationRules.AddRule(Of T)(AddressOf SetStartEndDate, _DateRangeProperty)
      ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

    End Sub

    Private Shared Function ValidateStartEnd(target As T, e As Csla.Validation.RuleArgs) As Boolean
      ' Equal dates pass; only a start strictly later than the end fails.
      If target.StartDate > target.EndDate Then
        e.Description = "Start date cannot be greater than the end date"
        Return False
      End If
      Return True
    End Function

    ''' <summary>
    ''' Each preset sets EndDate to the system date and StartDate that far back; AddMonths and
    ''' AddYears clamp the day, so the 31st minus one month in a 30-day month gives the 30th. Custom
    ''' leaves the dates as they are. LoadProperty skips CanWriteProperty and runs no rules, hence
    ''' the explicit StartDate check afterwards; the function returns True in every case.
    ''' </summary>
    Private Shared Function SetStartEndDate(target As T, e As Csla.Validation.RuleArgs) As Boolean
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
      target.ValidationRules.CheckRules(_StartDateProperty.Name)
      Return True
    End Function

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

      ' Blocks edits to either bound unless DateRange is Custom, so preset ranges stay fixed; the
      ' rule itself writes through LoadProperty and is unaffected.
      If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
        If Me.DateRange <> DateChoice.Custom Then Return False
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region "Data Access"

    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
      ' Clearing the cached list makes the next LineList read requery with the current bounds.
      LoadProperty(_LineListProperty, DirectCast(Nothing, CaseFileInfoList))
    End Sub

    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))
      LoadProperty(_IdProperty, criteria.Value)
      ' LoadProperty alone runs no rules, so the explicit check is needed for SetStartEndDate to
      ' fill the LastMonth bounds before the lines are loaded.
      LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
      ValidationRules.CheckRules(_DateRangeProperty.Name)
      InvalidateData()
    End Sub

#End Region


  End Class


End Namespace
