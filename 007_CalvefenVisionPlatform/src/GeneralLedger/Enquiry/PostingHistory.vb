' Holds an enquiry over an Id, a date range and a period choice, and exposes the posting lines for
' that range. Fetch loads the Id, defaults the choice to CurrentPeriod and runs that property's
' rules, including the shared financial date range rules that call UpdatePeriodChoice. Start and
' end dates can be written only when the choice is Custom. LineList is fetched on its first read
' and kept until InvalidateData clears it, so the next read fetches again with the dates current
' at that time.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace GeneralLedger.Enquiry

    <Serializable()> _
    Public NotInheritable Class PostingHistory
        Inherits CalvefenBusinessBase(Of PostingHistory)
        Implements Platform.Enquiry.IInvalidateViewData
        Implements Validation.IDateRange

#Region " Properties "

        ''' <summary>
        ''' Id has no setter; it is only loaded from the fetch criteria.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        ''' <summary>
        ''' SetProperty consults CanWriteProperty below, so assigning a start date while
        ''' PeriodChoice is not Custom is refused.
        ''' </summary>
        Public Property StartDate As Date Implements Validation.IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate As Date Implements Validation.IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of Core.Enumerations.FinancialPeriodAndDateChoice) = RegisterProperty(Of Core.Enumerations.FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Public Property PeriodChoice As Core.Enumerations.FinancialPeriodAndDateChoice Implements Validation.IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(value As Core.Enumerations.FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of PostingLineInfoList) = RegisterProperty(Of PostingLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList As PostingLineInfoList
            Get
                ' FieldExists covers a field that has never been loaded. The Nothing test covers
                ' the field after InvalidateData has cleared it.
                If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
                    ' The list reflects the dates at the moment of this read. Changing the dates
                    ' later does not refresh it until InvalidateData runs.
                    LoadProperty(_LineListProperty, PostingLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Constructors "

        Private Sub New()
            ' require use of factory method.
        End Sub

#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Making the dependency bidirectional means that changing either date reruns the rules
            ' on the other, so the start-before-end check is re-evaluated whichever date is
            ' edited.
            ValidationRules.AddRule(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty, True)

            ' The shared range rules receive UpdatePeriodChoice as the handler for changes to the
            ' period choice.
            Validation.CommonRules.AddFinancialDateRangeRules(Of PostingHistory)( _
                Me.ValidationRules, _StartDateProperty, _EndDateProperty, _
                _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
        End Sub

        Private Shared Function ValidateStartEnd(ByVal target As PostingHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Equal dates pass this check. For example, a start of 5 May with an end of 4 May
            ' fails with this message.
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            Else
                Return True
            End If
        End Function

        Private Shared Function UpdatePeriodChoice(ByVal target As PostingHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' Inside BypassPropertyChecks, any properties the shared routine sets skip the
            ' CanWriteProperty check, which would otherwise block date writes while the choice is
            ' not Custom.
            Using target.BypassPropertyChecks
                Return Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                ' Only the two date properties are gated here; every other property falls through
                ' to the base check.
                If PeriodChoice <> Core.Enumerations.FinancialPeriodAndDateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Data Access "

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of PostingHistory, Integer))
            ' LoadProperty does not run rules, so the Id is set directly from the criteria value.
            LoadProperty(_IdProperty, criteria.Value)

            ' copy this from other hosts.
            LoadProperty(_PeriodChoiceProperty, Core.Enumerations.FinancialPeriodAndDateChoice.CurrentPeriod)
            ' Because LoadProperty skipped the rules for PeriodChoice, they are run explicitly
            ' here so that the CurrentPeriod default is processed.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
        End Sub

#End Region

#Region " IInvalidateViewData "

        Public Sub InvalidateData() Implements Platform.Enquiry.IInvalidateViewData.InvalidateData
            ' The DirectCast gives Nothing a type so the typed LoadProperty overload is chosen.
            ' Clearing the field makes the next LineList read fetch a fresh list.
            LoadProperty(_LineListProperty, DirectCast(Nothing, PostingLineInfoList))
        End Sub

#End Region

    End Class

End Namespace
