' Provides a generic enquiry object that holds the cashbook lines for an Id over a start and end
' date window. Callers get a derived instance through GetObject, and the fetch sets the window to
' the LastMonth preset. Any DateRange other than Custom triggers a rule that recomputes StartDate
' and EndDate from the system date, and while it holds, writes to those dates are refused.
' LineList loads on first read from Id, the dates and the derived type's LedgerType.
' InvalidateData drops the cached list so the next read reloads it with the current window.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core

Namespace Common.Enquiry

    <Serializable()> _
    Public MustInherit Class CashbookHistory(Of T As CashbookHistory(Of T))
        Inherits CalvefenBusinessBase(Of T)
        Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData


#Region " Properties and Methods "

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Derived classes must override this, because the base getter throws and LineList cannot
        ''' load without a ledger type.
        ''' </summary>
        Public Overridable ReadOnly Property LedgerType() As LedgerType
            Get
                Throw New NotImplementedException("LedgerType not set")
            End Get
        End Property

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(IdProperty)
            End Get
        End Property

#End Region

#Region " Business Methods "

        Public Property StartDate() As Date
            Get
                Return GetProperty(StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(StartDateProperty, value)
            End Set
        End Property

        Public Property EndDate() As Date
            Get
                Return GetProperty(EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(EndDateProperty, value)
            End Set
        End Property

        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(DateRangeProperty)
            End Get
            Set(ByVal value As DateChoice)
                SetProperty(DateRangeProperty, value)
            End Set
        End Property

        Public ReadOnly Property LineList() As CashbookLineInfoList
            Get
                ' The list is fetched only while the stored value is Nothing, so later date
                ' changes are not reflected until InvalidateData clears it. ReadProperty is used
                ' here so the check skips the authorization path.
                If ReadProperty(LineListProperty) Is Nothing Then
                    LoadProperty(LineListProperty, CashbookLineInfoList.GetList(Id, StartDate, EndDate, LedgerType))
                End If
                Return GetProperty(LineListProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Ordering is checked on StartDate, and marking EndDate as dependent makes an EndDate
            ' change rerun the StartDate rules, so editing either date revalidates the pair.
            ValidationRules.AddRule(Of T)(AddressOf ValidateStartEnd, StartDateProperty)
            ValidationRules.AddDependentProperty(EndDateProperty, StartDateProperty)

            ' Whenever DateRange changes, this rule recalculates the dates. It always returns
            ' True, so it never marks the object invalid itself.
            ValidationRules.AddRule(Of T)(AddressOf SetStartEndDate, DateRangeProperty)

        End Sub

        Private Shared Function ValidateStartEnd(ByVal target As T, _
                                                  ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Equal dates pass; a start one day after the end fails with the description below.
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            Else
                Return True
            End If

        End Function

        Private Shared Function SetStartEndDate(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Each preset sets EndDate to the system date and moves StartDate back by that period;
            ' for example, LastQuarter starts three months before the system date. LoadProperty
            ' skips the write check that CanWriteProperty would apply. Custom and any other value
            ' leave the current dates as they are.
            Select Case target.DateRange
                Case DateChoice.LastMonth
                    target.LoadProperty(StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastQuarter
                    target.LoadProperty(StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastYear
                    target.LoadProperty(StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case DateChoice.LastThreeYears
                    target.LoadProperty(StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            End Select

            ' The dates were loaded without SetProperty, so no rules ran for them; the start/end
            ' check is rerun here to refresh validity.
            target.ValidationRules.CheckRules(StartDateProperty.Name)
            Return True
        End Function

#End Region

#Region " Authorization Rules "

        ''' <summary>
        ''' StartDate and EndDate can be written only while DateRange is Custom, because for the
        ''' presets SetStartEndDate derives them.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = StartDateProperty.Name OrElse _
                        propertyName = EndDateProperty.Name Then
                If DateRange <> DateChoice.Custom Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Constructor "

        Protected Sub New()
            ' require use of factory method
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' No rows are read here. The fetch records the id and applies LastMonth, and running the
        ''' DateRange rule fills both dates. InvalidateData then makes sure no list is held, so
        ''' LineList loads with those dates.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))
            LoadProperty(IdProperty, criteria.Value)
            LoadProperty(DateRangeProperty, DateChoice.LastMonth)
            ValidationRules.CheckRules(DateRangeProperty.Name)
            InvalidateData()
        End Sub

        ''' <summary>
        ''' An id of zero or below creates a new object and needs add permission. A positive id
        ''' fetches, and either edit or access permission is enough.
        ''' </summary>
        Public Shared Function GetObject(ByVal id As Integer, ByVal StructuredProduct As Boolean) As T
            If id <= 0 Then
                If Not CanAdd() Then
                    Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetType(T).Name))
                End If
                Return DataPortal.Create(Of T)()
            Else
                If Not CanEdit() AndAlso Not CanAccess() Then
                    Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(T).Name))
                End If
                Return DataPortal.Fetch(Of T)(New SingleCriteria(Of T, Integer)(id))
            End If
        End Function

        Public Sub InvalidateData() Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData.InvalidateData
            ' Setting Nothing marks the list as not loaded, so the next LineList read fetches
            ' again.
            LoadProperty(LineListProperty, CType(Nothing, CashbookLineInfoList))
        End Sub

#End Region

#Region " Property Declarations "


        ' Business
        Private Shared ReadOnly IdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly StartDateProperty As PropertyInfo(Of Date) = _
            RegisterProperty(Of Date)(Function(c) c.StartDate)
        Private Shared ReadOnly EndDateProperty As PropertyInfo(Of Date) = _
            RegisterProperty(Of Date)(Function(c) c.EndDate)
        Private Shared ReadOnly DateRangeProperty As PropertyInfo(Of DateChoice) = _
            RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        ''' <summary>
        ''' A value of Nothing here means the list has not been loaded yet or was invalidated.
        ''' </summary>
        Private Shared ReadOnly LineListProperty As PropertyInfo(Of CashbookLineInfoList) = _
            RegisterProperty(Of CashbookLineInfoList)(Function(c) c.LineList)


#End Region



    End Class


End Namespace
