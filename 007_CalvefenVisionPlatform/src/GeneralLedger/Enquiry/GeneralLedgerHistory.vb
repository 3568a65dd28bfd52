' Holds the date filter for a project's general ledger enquiry and loads the matching ledger lines
' on demand. A fetch stores the id and a LastMonth range, then runs the rules so that
' SetStartEndDate fills both dates from the system date. The start and end dates can be written
' only under a Custom range; every other range sets them through LoadProperty. LineList is fetched
' on its first read with the current dates and kept until InvalidateData clears it, so date
' changes reach the lines only after that call.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace GeneralLedger.Enquiry

  Public Class GeneralLedgerHistory
    Inherits CalvefenBusinessBase(Of GeneralLedgerHistory)
    Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData

#Region " Business Properties "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c As GeneralLedgerHistory) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the Start Date value.
    ''' </summary>
    ''' <value>The Start Date value.</value>
    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c As GeneralLedgerHistory) c.StartDate)
    Public Property StartDate() As DateTime
      Get
        Return GetProperty(_StartDateProperty)
      End Get
      Set(ByVal value As DateTime)
        SetProperty(_StartDateProperty, value)
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the End Date value.
    ''' </summary>
    ''' <value>The End Date value.</value>
    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c As GeneralLedgerHistory) c.EndDate)
    Public Property EndDate() As DateTime
      Get
        Return GetProperty(_EndDateProperty)
      End Get
      Set(ByVal value As DateTime)
        SetProperty(_EndDateProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c As GeneralLedgerHistory) c.DateRange)
    Public Property DateRange() As DateChoice
      Get
        Return GetProperty(_DateRangeProperty)
      End Get
      Set(ByVal value As DateChoice)
        SetProperty(_DateRangeProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of GeneralLedgerLineInfoList) = RegisterProperty(Of GeneralLedgerLineInfoList)(Function(c As GeneralLedgerHistory) c.LineList)
    Public ReadOnly Property LineList() As GeneralLedgerLineInfoList
      Get
        ' The list is cached in the field and fetched only while the field is Nothing, which is
        ' its state after InvalidateData; Id is passed as the project id.
        If ReadProperty(_LineListProperty) Is Nothing Then
          LoadProperty(_LineListProperty, GeneralLedgerLineInfoList.GetList(Id, StartDate, EndDate))
        End If
        Return GetProperty(_LineListProperty)
      End Get
    End Property

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' Through the dependency, a change to EndDate also reruns the start-date rule, so the
      ' start-before-end check fires whichever date is edited.
      ValidationRules.AddRule(Of GeneralLedgerHistory)(AddressOf ValidateStartEnd, _StartDateProperty)
      ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

      ' Runs whenever DateRange changes and rewrites both dates to match the chosen range.
      ValidationRules.AddRule(Of GeneralLedgerHistory)(AddressOf SetStartEndDate, _DateRangeProperty)

    End Sub

    Private Shared Function ValidateStartEnd(target As GeneralLedgerHistory, e As Csla.Validation.RuleArgs) As Boolean
      ' Equal dates pass; only a start date strictly after the end date fails.
      If target.StartDate > target.EndDate Then
        e.Description = "Start date cannot be greater than the end date"
        Return False
      End If

      Return True
    End Function

    Private Shared Function SetStartEndDate(target As GeneralLedgerHistory, e As Csla.Validation.RuleArgs) As Boolean

      ' Each range ends on the system date and starts that far back. For example, LastQuarter with
      ' a system date of 15 May gives 15 Feb to 15 May, and LastMonth from 31 March gives 28 or 29
      ' February, since AddMonths clamps to the last day of the month. Custom and any other value
      ' leave the dates unchanged.
      Select Case target.DateRange
        Case DateChoice.LastMonth
          ' LoadProperty writes the value even though CanWriteProperty blocks these dates outside
          ' Custom, and it does not trigger rule checks on its own.
          target.LoadProperty(_StartDateProperty, Platform.Common.UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
          target.LoadProperty(_EndDateProperty, Platform.Common.UserDefaultManager.GetManager.CM.SystemDate)
        Case DateChoice.LastQuarter
          target.LoadProperty(_StartDateProperty, Platform.Common.UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
          target.LoadProperty(_EndDateProperty, Platform.Common.UserDefaultManager.GetManager.CM.SystemDate)
        Case DateChoice.LastYear
          target.LoadProperty(_StartDateProperty, Platform.Common.UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
          target.LoadProperty(_EndDateProperty, Platform.Common.UserDefaultManager.GetManager.CM.SystemDate)
        Case DateChoice.LastThreeYears
          target.LoadProperty(_StartDateProperty, Platform.Common.UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
          target.LoadProperty(_EndDateProperty, Platform.Common.UserDefaultManager.GetManager.CM.SystemDate)
      End Select

      ' The start-date rule is rechecked here because the LoadProperty calls above did not run it.
      target.ValidationRules.CheckRules(_StartDateProperty.Name)

      'Return True, this is the evil trigger rule.
      Return True
    End Function

#End Region

#Region " Authorization Rules "

    ''' <summary>
    ''' Start and end dates are read-only unless DateRange is Custom; all other properties fall back
    ''' to the base check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      Select Case propertyName
        Case _StartDateProperty.Name, _EndDateProperty.Name
          If DateRange <> DateChoice.Custom Then
            Return False
          End If
      End Select
      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region


#Region " Factory Methods "

#Region "Data Access"

    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of GeneralLedgerHistory, Integer))

      ' Both values are loaded directly, which marks nothing dirty and runs no rules on its own.
      LoadProperty(_IdProperty, criteria.Value)
      LoadProperty(_DateRangeProperty, DateChoice.LastMonth)

      'force rules to run if we are pretending these are changes
      ValidationRules.CheckRules(_DateRangeProperty.Name)
      ' Clears any cached lines so that the first LineList read uses the dates just computed.
      InvalidateData()

    End Sub

#End Region

#End Region

    Private Sub New()
      ' require use of factory methods.
    End Sub

    ''' <summary>
    ''' Drops the cached lines; the next LineList read fetches them again with the current Id and
    ''' dates. Setting StartDate or EndDate does not call this by itself.
    ''' </summary>
    Public Sub InvalidateData() Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData.InvalidateData
      LoadProperty(_LineListProperty, Nothing)
    End Sub

  End Class

End Namespace
