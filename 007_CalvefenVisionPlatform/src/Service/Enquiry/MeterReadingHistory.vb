Imports Csla
Imports Csla.Validation
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.DataAnnotations
Imports Calvefen.Vision.Platform.Enquiry

Namespace Service.Enquiry
  ' Base Enquiry Business object
  <Serializable()> _
  Public MustInherit Class MeterReadingHistory(Of T As MeterReadingHistory(Of T))
    Inherits CalvefenBusinessBase(Of T)
    Implements IInvalidateViewData

#Region " Business Methods "

    ''' <summary>
    ''' Passed to the line fetch as the enquiry's object type. It also decides which object each
    ''' line links to through IEnquiryDetail.
    ''' </summary>
    Public MustOverride Property ObjectTypeId() As Enumerations.ObjectType

#End Region

#Region " Properties "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    ' Unique identifier ( ie. AccountId )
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
      Set(ByVal value As DateTime)
        SetProperty(_StartDateProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
    Public Property EndDate() As DateTime
      Get
        Return GetProperty(_EndDateProperty)
      End Get
      Set(ByVal value As DateTime)
        SetProperty(_EndDateProperty, value)
      End Set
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

    Private Shared ReadOnly _LineListProperty As PropertyInfo(Of MeterReadingLineInfoList) = RegisterProperty(Of MeterReadingLineInfoList)(Function(c) c.LineList)
    Public ReadOnly Property LineList() As MeterReadingLineInfoList
      Get
        ' Nothing marks the list as not yet loaded. It is fetched with the Id and dates current at
        ' first read, and later date changes do not refetch it until InvalidateData clears it.
        If ReadProperty(_LineListProperty) Is Nothing Then
          LoadProperty(_LineListProperty, MeterReadingLineInfoList.GetList(Id, StartDate, EndDate, ObjectTypeId))
        End If
        Return GetProperty(_LineListProperty)
      End Get
    End Property

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(Of T)(AddressOf ValidateStartEnd, _StartDateProperty)
      ' Changing EndDate reruns the start/end rule, so the error always shows on StartDate.
      ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

      ' Runs as a rule so that every DateRange change recomputes the dates, and it never fails.
      ' Custom matches no case and keeps the dates as entered.
      ValidationRules.AddRule(Of T)(AddressOf SetStartEndDate, _DateRangeProperty)
    End Sub

    Private Overloads Shared Function ValidateStartEnd(ByVal target As T, ByVal e As RuleArgs) As Boolean
      ' Equal dates pass.
      If target.StartDate > target.EndDate Then
        e.Description = "Start date cannot be greater than the end date"
        Return False
      Else
        Return True
      End If

    End Function

    Private Overloads Shared Function SetStartEndDate(ByVal target As T, ByVal e As RuleArgs) As Boolean

      Select Case target.DateRange
        Case Calvefen.Vision.Platform.Core.Enumerations.DateChoice.LastMonth
          ' LoadProperty bypasses CanWriteProperty, which blocks these dates unless Custom, and
          ' runs no rules. Months clamp, so a system date of 31 March gives 28 or 29 February.
          target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
          target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)

        Case Calvefen.Vision.Platform.Core.Enumerations.DateChoice.LastQuarter
          target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
          target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)

        Case Calvefen.Vision.Platform.Core.Enumerations.DateChoice.LastYear
          target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
          target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)

        Case Calvefen.Vision.Platform.Core.Enumerations.DateChoice.LastThreeYears
          target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
          target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)

      End Select

      ' Needed because LoadProperty above ran no validation.
      target.ValidationRules.CheckRules(_StartDateProperty.Name)
      Return True
    End Function

#End Region

#Region " Authorisation Rules "

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
        If Not Me.DateRange = Enumerations.DateChoice.Custom Then
          Return False
        End If
      End If
      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Business Methods "

    Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
      LoadProperty(_LineListProperty, CType(Nothing, MeterReadingLineInfoList))
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' DateRange must be loaded before CheckRules, so the LastMonth dates exist when the list is
    ''' cleared for its first lazy load.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))
      LoadProperty(_IdProperty, criteria.Value)
      LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastMonth)
      ValidationRules.CheckRules(_DateRangeProperty.Name)
      InvalidateData()
    End Sub

#End Region

  End Class

End Namespace
