' An enquiry object for one account id that holds a date window, a structured-product flag and a
' lazily loaded list of invoice lines for that window. GetObject creates a new object when the id
' is not positive; otherwise it fetches through ProductCriteria. The fetch sets the range choice
' to LastMonth and runs the range rule, which loads start and end dates from the system date, then
' clears the cached list. The first read of LineList queries with the dates current at that
' moment. Nothing in this class clears the list when the dates change, so callers use
' InvalidateData to get a fresh query.
Imports Calvefen.Vision.Platform.Core

Namespace Inventory.Enquiry

  <Serializable()> _
  Public Class SalesInvoiceHistory
    Inherits Core.CalvefenBusinessBase(Of SalesInvoiceHistory)
    Implements Platform.Enquiry.IInvalidateViewData

#Region " Business Methods "

#Region " Properties "
    Private Shared ReadOnly _IdProperty As Csla.PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _StartDateProperty As Csla.PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
    Public Property StartDate() As DateTime
      Get
        Return GetProperty(_StartDateProperty)
      End Get
      Set(ByVal value As DateTime)
        SetProperty(_StartDateProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As Csla.PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
    Public Property EndDate() As DateTime
      Get
        Return GetProperty(_EndDateProperty)
      End Get
      Set(ByVal value As DateTime)
        SetProperty(_EndDateProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _DateRangeProperty As Csla.PropertyInfo(Of Enumerations.DateChoice) = RegisterProperty(Of Enumerations.DateChoice)(Function(c) c.DateRange)
    Public Property DateRange() As Enumerations.DateChoice
      Get
        Return GetProperty(_DateRangeProperty)
      End Get
      Set(ByVal value As Enumerations.DateChoice)
        SetProperty(_DateRangeProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _LineListProperty As Csla.PropertyInfo(Of InvoiceLineInfoList) = RegisterProperty(Of InvoiceLineInfoList)(Function(c) c.LineList)
    Public ReadOnly Property LineList() As InvoiceLineInfoList
      Get
        ' ReadProperty reads the field without the permission check GetProperty applies, so the
        ' null test works as a plain cache check.
        If ReadProperty(_LineListProperty) Is Nothing Then
          ' Id, dates and flag are captured at first read; later edits to them are not reflected
          ' until InvalidateData sets the field back to Nothing.
          LoadProperty(_LineListProperty, InvoiceLineInfoList.GetList(Me.Id, StartDate, EndDate, Me.StructuredProduct))
        End If
        Return GetProperty(_LineListProperty)
      End Get
    End Property

    Private Shared ReadOnly _StructuredProductProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.StructuredProduct)
    Public Property StructuredProduct() As Boolean
      Get
        Return GetProperty(_StructuredProductProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_StructuredProductProperty, value)
      End Set
    End Property

#End Region

#Region " Validation Rules "
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ' The start/end ordering rule lives on StartDate only.
      ValidationRules.AddRule(Of SalesInvoiceHistory)(AddressOf ValidateStartEnd, _StartDateProperty)

      ' Registered so that a change to EndDate rechecks StartDate's rules, making ValidateStartEnd
      ' run when either date changes.
      ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

      ' Attached as a rule so that assigning DateRange recomputes both dates; it always returns
      ' True, so it never marks the object invalid.
      ValidationRules.AddRule(Of SalesInvoiceHistory)(AddressOf SetStartEndDate, _DateRangeProperty)
    End Sub

    Private Shared Function ValidateStartEnd(ByVal target As SalesInvoiceHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' Equal dates pass, so a single-day window is valid.
      If target.StartDate > target.EndDate Then

        e.Description = "Start date cannot be greater than the end date"

        Return False
      Else
        Return True
      End If
    End Function

    Private Shared Function SetStartEndDate(ByVal target As SalesInvoiceHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean

      ' LoadProperty bypasses CanWriteProperty, which refuses the dates for any choice but Custom,
      ' and does not fire rules. Custom, or any value without a case, leaves the dates as they
      ' were.
      Select Case target.DateRange
        Case Enumerations.DateChoice.LastMonth
          ' AddMonths clamps to the month's end, so a system date on the 31st of a month following
          ' a 30-day month gives a start on the 30th.
          target.LoadProperty(_StartDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-1))
          target.LoadProperty(_EndDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate)
        Case Enumerations.DateChoice.LastQuarter
          target.LoadProperty(_StartDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-3))
          target.LoadProperty(_EndDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate)
        Case Enumerations.DateChoice.LastYear
          target.LoadProperty(_StartDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate.AddYears(-1))
          target.LoadProperty(_EndDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate)
        Case Enumerations.DateChoice.LastThreeYears
          target.LoadProperty(_StartDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate.AddYears(-3))
          target.LoadProperty(_EndDateProperty, Platform.Common.UserDefaultManager.GetManager().CM.SystemDate)
      End Select
      ' Needed because LoadProperty skipped validation; this re-evaluates the start/end rule
      ' against the new dates.
      target.ValidationRules.CheckRules(_StartDateProperty.Name)

      Return True
    End Function
#End Region

#Region " Property Permissions "
    ''' <summary>
    ''' Makes the dates read-only to bound views unless the range choice is Custom.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
        If Me.DateRange <> Enumerations.DateChoice.Custom Then Return False
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function
#End Region

#End Region

#Region " Factory Methods "

    Private Sub New()
      ' require use of factory methods
      StructuredProduct = False
    End Sub

    ''' <summary>
    ''' A zero or negative id needs add permission; a positive id needs either edit or access
    ''' permission.
    ''' </summary>
    Public Shared Function GetObject(ByVal id As Integer, ByVal StructuredProduct As Boolean) As SalesInvoiceHistory
      Dim result As SalesInvoiceHistory

      If id <= 0 Then
        If Not CanAdd() Then _
            Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(SalesInvoiceHistory).Name))

        result = Csla.DataPortal.Create(Of SalesInvoiceHistory)()
      Else
        If Not CanEdit() AndAlso Not CanAccess() Then _
            Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(SalesInvoiceHistory).Name))

        ' Goes to the ProductCriteria fetch, which carries the structured-product flag through to
        ' the data load.
        result = Csla.DataPortal.Fetch(Of SalesInvoiceHistory)(New ProductCriteria(id, StructuredProduct))
      End If

      Return result
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Fetch by a plain id; the structured-product flag is always loaded as False here.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of SalesInvoiceHistory, Integer))
      LoadProperty(_IdProperty, criteria.Value)
      LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastMonth)
      LoadProperty(_StructuredProductProperty, False)
      ' Runs SetStartEndDate to turn the LastMonth choice into concrete start and end dates before
      ' the list is ever read.
      ValidationRules.CheckRules(_DateRangeProperty.Name)
      ' Clears the list after the dates are set, so the first LineList read loads using them.
      InvalidateData()
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As ProductCriteria)
      LoadProperty(_IdProperty, criteria.AccountId)
      LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastMonth)
      LoadProperty(_StructuredProductProperty, criteria.StructuredProduct)
      ValidationRules.CheckRules(_DateRangeProperty.Name)
      InvalidateData()
    End Sub

#End Region

    ''' <summary>
    ''' Serializable so the data portal can carry the account id and flag to the fetch.
    ''' </summary>
    <Serializable()> _
    Private Class ProductCriteria
      Inherits Csla.CriteriaBase

      Private _accountId As Integer
      Private _StructuredProduct As Boolean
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

      ''' <summary>
      ''' The flag defaults to False when omitted.
      ''' </summary>
      Public Sub New(ByVal accountId As Integer, Optional ByVal StructuredProduct As Boolean = False)
        _accountId = accountId
        _StructuredProduct = StructuredProduct
      End Sub
    End Class

    ''' <summary>
    ''' Dropping the cached list forces the next LineList read to query again with the current Id,
    ''' dates and flag.
    ''' </summary>
    Public Sub InvalidateData() Implements Platform.Enquiry.IInvalidateViewData.InvalidateData
      LoadProperty(_LineListProperty, CType(Nothing, InvoiceLineInfoList))

    End Sub
  End Class

End Namespace
