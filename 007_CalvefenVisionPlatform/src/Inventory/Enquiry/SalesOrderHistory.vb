' Holds the settings of a sales order history enquiry (an id, start and end dates, a preset date
' range and a structured-product flag) and lazily loads the matching SalesOrderLineInfoList from
' them. Choosing a preset DateRange rewrites both dates from the system date. The dates can be
' typed only when the range is Custom, and a rule keeps the start no later than the end. The
' loaded list is cached until InvalidateData clears it; changing a date or the flag does not clear
' it by itself. Both fetch paths start an instance on the last-month range.
Option Strict On
Option Explicit On
Option Infer Off

Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Security.SecurityBase
Imports System.Reflection

Namespace Inventory.Enquiry

<Serializable()> _
Public Class SalesOrderHistory
  Inherits CalvefenBusinessBase(Of SalesOrderHistory)
  Implements IInvalidateViewData

#Region " Business Methods "

  Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
  Public Overrides ReadOnly Property [Id]() As Integer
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

  Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
  Public Property DateRange() As DateChoice
    Get
      Return GetProperty(_DateRangeProperty)
    End Get
    Set(ByVal value As DateChoice)
      SetProperty(_DateRangeProperty, value)
    End Set
  End Property

  Private Shared ReadOnly _LineListProperty As PropertyInfo(Of SalesOrderLineInfoList) = RegisterProperty(Of SalesOrderLineInfoList)(Function(c) c.LineList)
  Public ReadOnly Property LineList() As SalesOrderLineInfoList
    Get
      ' Lazy load: the list is fetched on first read with the current Id, dates and flag, then
      ' reused. LoadProperty fills the cache without marking the object dirty or running rules.
      If ReadProperty(_LineListProperty) Is Nothing Then
        LoadProperty(_LineListProperty, SalesOrderLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate, Me.StructuredProduct))
      End If
      Return GetProperty(_LineListProperty)
    End Get
  End Property

  Private Shared ReadOnly _StructuredProductProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StructuredProduct)
  Public Property StructuredProduct() As Boolean
    Get
      Return GetProperty(_StructuredProductProperty)
    End Get
    Set(ByVal value As Boolean)
      SetProperty(_StructuredProductProperty, value)
    End Set
  End Property

#End Region

#Region " Business Rules "

  ''' <summary>
  ''' StartDate carries the start-before-end check, and StartDate is registered as dependent on
  ''' EndDate, so a change to either date reruns it. A change to DateRange runs SetStartEndDate,
  ''' which recomputes the dates.
  ''' </summary>
  Protected Overrides Sub AddBusinessRules()
    MyBase.AddBusinessRules()

    ValidationRules.AddRule(AddressOf ValidateStartEnd, _
      _StartDateProperty)
    ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

    ValidationRules.AddRule(AddressOf SetStartEndDate, _
      _DateRangeProperty)

  End Sub

  ''' <summary>
  ''' Fails with a description when StartDate is later than EndDate; equal dates pass.
  ''' </summary>
  Private Shared Function ValidateStartEnd(ByVal target As SalesOrderHistory, ByVal e As RuleArgs) As Boolean

    If target.StartDate > target.EndDate Then
      e.Description = "Start date cannot be greater than the end date"
      Return False
    End If

    Return True
  End Function

  ''' <summary>
  ''' Written as a rule so it fires whenever DateRange changes. Each preset sets EndDate to the
  ''' system date and moves StartDate back from it. For a system date of 31 March, LastMonth gives
  ''' 28 or 29 February to 31 March, since AddMonths clamps to the month's last day. Custom leaves
  ''' both dates as they are. LoadProperty bypasses CanWriteProperty, which refuses date writes
  ''' under a preset, and runs no rules, so StartDate's rules are rerun by hand. Always returns
  ''' True.
  ''' </summary>
  Private Shared Function SetStartEndDate(ByVal target As SalesOrderHistory, ByVal e As RuleArgs) As Boolean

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

  ''' <summary>
  ''' Dates are editable only under DateRange Custom; with a preset, writes to StartDate or EndDate
  ''' are refused so the computed range cannot be overridden. Other properties fall to the base
  ''' check.
  ''' </summary>
  Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
    If propertyName = _StartDateProperty.Name OrElse _
      propertyName = _EndDateProperty.Name Then
      If Me.DateRange <> DateChoice.Custom Then
        Return False
      End If
    End If
    Return MyBase.CanWriteProperty(propertyName)
  End Function

#End Region

#Region " Data Access "

  ''' <summary>
  ''' Fetch by plain id: starts on the last-month range with StructuredProduct False, runs the
  ''' DateRange rule to compute the dates, and clears any cached list so LineList loads on first
  ''' read.
  ''' </summary>
  Private Overloads Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of SalesOrderHistory, Integer))
    Me.LoadProperty(_IdProperty, criteria.Value)
    Me.LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
    Me.LoadProperty(_StructuredProductProperty, False)
    MyBase.ValidationRules.CheckRules(_DateRangeProperty.Name)
    InvalidateData()
  End Sub
  ''' <summary>
  ''' Same as the fetch above, except the flag comes from the criteria.
  ''' </summary>
  Private Overloads Sub DataPortal_Fetch(ByVal criteria As ProductCriteria)
    Me.LoadProperty(_IdProperty, criteria.AccountId)
    Me.LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
    Me.LoadProperty(_StructuredProductProperty, criteria.StructuredProduct)
    MyBase.ValidationRules.CheckRules(_DateRangeProperty.Name)
    InvalidateData()
  End Sub
#End Region

#Region " Factory Methods "

  Private Sub New()
    ' require use of factory methods
    Me.StructuredProduct = False

  End Sub

  ''' <summary>
  ''' An id of zero or less creates a new object and needs add rights. A positive id fetches with
  ''' the given flag and needs edit or access rights. Either check throws SecurityException before
  ''' the data portal is called.
  ''' </summary>
  Public Shared Function GetObject(ByVal id As Integer, StructuredProduct As Boolean) As SalesOrderHistory
    If id <= 0 Then
      If Not CanAdd() Then
        Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(SalesOrderHistory).Name))
      End If
      Return DataPortal.Create(Of SalesOrderHistory)()
    Else
      If Not (CanEdit() OrElse CanAccess()) Then
        Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(SalesOrderHistory).Name))
      End If
      Return DataPortal.Fetch(Of SalesOrderHistory)(New ProductCriteria(id, StructuredProduct))
    End If
  End Function

#End Region

#Region " Other Methods "

  ' Triggers refresh of property
  Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
    ' Setting the cached list to Nothing makes the next LineList read fetch again with the current
    ' Id, dates and flag.
    LoadProperty(_LineListProperty, CType(Nothing, SalesOrderLineInfoList))
  End Sub

#End Region

#Region "Nested Class"
  ''' <summary>
  ''' Criteria whose type selects the ProductCriteria fetch overload; StructuredProduct defaults to
  ''' False.
  ''' </summary>
  <Serializable()> _
    Private Class ProductCriteria
    Inherits CriteriaBase
    ' Define the values that will define the criteria.
    Private _accountId As Integer
    Private _StructuredProduct As Boolean

    ' Define the properties to get the values.
    Public ReadOnly Property AccountId() As Integer
      Get
        Return _accountId
      End Get
    End Property
    Public ReadOnly Property StructuredProduct() As Boolean
      Get
        Return _StructuredProduct
      End Get
    End Property


    Public Sub New(ByVal accountId As Integer, Optional ByVal StructuredProduct As Boolean = False)

      ' When creating the criteria, populate it with the arguments.

      _accountId = accountId
      _StructuredProduct = StructuredProduct
    End Sub
  End Class
#End Region

End Class
End Namespace
