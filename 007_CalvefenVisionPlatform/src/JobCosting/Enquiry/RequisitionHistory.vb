' Holds the date filter for a requisition-line enquiry and supplies the matching lines on demand.
' A fetch stores the requested Id, picks the last-month range and runs the DateRange rule, which
' derives StartDate and EndDate from the system date. It then empties the cached line list.
' LineList fetches lines for Id, StartDate and EndDate on its first read and keeps them until
' InvalidateData clears the cache, so a caller that changes the dates must invalidate before
' reading again. StartDate and EndDate accept writes only while DateRange is Custom.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry

Namespace JobCosting.Enquiry

    <Serializable> _
    Public Class RequisitionHistory
        Inherits CalvefenBusinessBase(Of RequisitionHistory)
        Implements IInvalidateViewData


#Region " Property Registration "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
            RegisterProperty(Of Integer)(Function(c) c.Id)

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = _
            RegisterProperty(Of Date)(Function(c) c.StartDate)

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = _
            RegisterProperty(Of Date)(Function(c) c.EndDate)

        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = _
            RegisterProperty(Of DateChoice)(Function(c) c.DateRange)

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of RequisitionLineInfoList) = _
            RegisterProperty(Of RequisitionLineInfoList)(Function(c) c.LineList)


#End Region

#Region " Public Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal Value As Date)
                SetProperty(_StartDateProperty, Value)
            End Set
        End Property

        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal Value As Date)
                SetProperty(_EndDateProperty, Value)
            End Set
        End Property

        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal Value As DateChoice)
                SetProperty(_DateRangeProperty, Value)
            End Set
        End Property

        Public ReadOnly Property LineList() As RequisitionLineInfoList
            Get

                ' A Nothing slot means the lines are not loaded yet or were invalidated. The fetch
                ' passes Id as the account id, which the list query matches against the JobId
                ' column.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, RequisitionLineInfoList.GetList(Id, StartDate, EndDate))
                End If

                Return GetProperty(_LineListProperty)

            End Get
        End Property

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf ValidateStartEnd, _StartDateProperty)
            ' An EndDate change reruns the StartDate rule, so the start/end check fires whichever
            ' of the two dates moves.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
            ' The preset logic is attached as a rule on DateRange, so every DateRange change
            ' recalculates both dates.
            ValidationRules.AddRule(AddressOf SetStartEndDate, _DateRangeProperty)

        End Sub

        ''' <summary>
        ''' Equal dates pass; only a start strictly later than the end is rejected.
        ''' </summary>
        Private Shared Function ValidateStartEnd(ByVal target As RequisitionHistory, ByVal e As RuleArgs) As Boolean

            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            Else
                Return True

            End If

        End Function

        ''' <summary>
        ''' For a preset range it writes both dates with LoadProperty, which bypasses the
        ''' Custom-only lock in CanWriteProperty. Custom, or any other value, leaves the dates as
        ''' they are. LastQuarter, for example, sets StartDate to three months before the system
        ''' date and EndDate to the system date itself. The method always returns True, so the range
        ''' itself is never flagged as broken.
        ''' </summary>
        Private Shared Function SetStartEndDate(ByVal target As RequisitionHistory, ByVal e As RuleArgs) As Boolean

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

            ' LoadProperty runs no rules, so the start/end check is run here to refresh its
            ' broken-rule state for the new dates.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True

        End Function

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName = _StartDateProperty.Name OrElse _
               propertyName = _EndDateProperty.Name Then

                ' Preset ranges own both dates, so edits are refused and the dates stay consistent
                ' with DateRange.
                If Not Me.DateRange = DateChoice.Custom Then Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " IInvalidateViewData "

        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData

            ' The typed Nothing lets the generic LoadProperty infer the list type. The next
            ' LineList read then queries again with the current dates.
            LoadProperty(_LineListProperty, CType(Nothing, RequisitionLineInfoList))

        End Sub

#End Region

#Region " DataPortal Methods "

        Private Sub New()
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of RequisitionHistory, Integer))

            LoadProperty(_IdProperty, criteria.Value)
            ' DateRange is set with LoadProperty, which runs no rules, so CheckRules is called to
            ' fill StartDate and EndDate. InvalidateData then makes sure the first LineList read
            ' uses those dates.
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ValidationRules.CheckRules(_DateRangeProperty.Name)

            InvalidateData()

        End Sub

#End Region

    End Class

End Namespace
