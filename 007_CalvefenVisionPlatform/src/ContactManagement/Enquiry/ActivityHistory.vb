' Base for enquiry objects that list the activities of one object over a date window; a subclass
' fixes T and may override ObjectType. DataPortal_Fetch stores the id, chooses LastMonth and runs
' the rules, so SetStartEndDate derives StartDate and EndDate from the system date. LineList asks
' ActivityInfoList for rows on first read and keeps them until InvalidateData clears the cache.
' StartDate and EndDate can only be written directly while DateRange is Custom.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Exception
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Extensions
Imports Csla
Imports Csla.Validation

Namespace ContactManagement.Enquiry
    <Serializable()> _
    Public MustInherit Class ActivityHistory(Of T As ActivityHistory(Of T))
        Inherits CalvefenBusinessBase(Of T)
        Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData

#Region " Property Variables "

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _ObjectTypeProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectType)
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of ActivityInfoList) = RegisterProperty(Of ActivityInfoList)(Function(c) c.LineList)
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        Protected Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)

#End Region

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public Overridable ReadOnly Property ObjectType As ObjectType
            Get
                Return GetProperty(_ObjectTypeProperty)
            End Get
        End Property

        Public ReadOnly Property LineList As ActivityInfoList
            Get
                ' ReadProperty tests the cache without a read check; the query runs only while the
                ' list is empty, so date changes do not reach the list until InvalidateData is
                ' called.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, ActivityInfoList.GetList(Id, ObjectType, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

        Public Property StartDate As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_StartDateProperty, value)

            End Set
        End Property

        Public Property EndDate As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_EndDateProperty, value)

            End Set
        End Property

        Public Property DateRange As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

#End Region

        Public Sub New()
        End Sub

#Region " Methods "

#Region " Criteria "

#End Region

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' EndDate depends on StartDate, so a change to either re-runs ValidateStartEnd, which is
        ''' attached to StartDate only.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddRule(AddressOf SetStartEndDate, _DateRangeProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
        End Sub

        Private Shared Function ValidateStartEnd(ByVal target As T, ByVal e As RuleArgs) As Boolean

            ' Equal dates pass; only a start strictly after the end is broken, and the message is
            ' shown on StartDate.
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If
            Return True
        End Function

        Private Shared Function SetStartEndDate(target As T, e As RuleArgs) As Boolean
            ' Each preset ends at the system date and starts one month, three months, one year or
            ' three years before it; Custom leaves the dates as they are. AddMonths clamps the
            ' day, so the 31st minus one month lands on the 30th of a 30-day month.
            Select Case target.DateRange
                Case DateChoice.LastMonth
                    ' LoadProperty is used instead of the setters because CanWriteProperty refuses
                    ' them unless DateRange is Custom, and it runs no rules.
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)

                Case DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)

                Case DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)

                Case DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager().CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager().CM.SystemDate)

            End Select

            ' LoadProperty ran no rules, so the start/end check is run here against the new dates;
            ' this rule itself always returns True.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True
        End Function

        ''' <summary>
        ''' SetProperty consults this check, so StartDate and EndDate stay read-only for every
        ''' preset range; other properties fall through to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If DateRange <> DateChoice.Custom Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Clearing the cached list makes the next LineList read query again with the current Id,
        ''' ObjectType and dates.
        ''' </summary>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, Nothing)
        End Sub

#End Region

#Region " Csla Methods "

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of T, Integer))

            LoadProperty(_IdProperty, criteria.Value)
            ' DateRange is loaded without rules, so CheckRules runs SetStartEndDate explicitly to
            ' fill the dates; the id is set first because LineList uses it.
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ValidationRules.CheckRules(_DateRangeProperty.Name)

            ' Drops any cached list so the first read uses the dates just computed.
            InvalidateData()

        End Sub

#End Region

    End Class
End Namespace
