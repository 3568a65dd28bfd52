Imports System.Security.Permissions
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Csla
Imports Csla.Validation

Namespace Service.Enquiry

    ''' <summary>
    ''' Represents the common properties of a business transactions between two companies
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <remarks></remarks>
    <Serializable()> _
    Public MustInherit Class ServiceModelTransactionHistory(Of T As ServiceModelTransactionHistory(Of T))
        Inherits CalvefenBusinessBase(Of T)
        Implements IInvalidateViewData


        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


        ''' <summary>
        ''' Setting this reruns SetStartEndDate, which recalculates both dates for every choice
        ''' except Custom.
        ''' </summary>
        Protected Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        ''' <summary>
        ''' Gets or sets the period to which the queries should be bound
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        ''' <summary>
        ''' Gets or sets the starting date to which the queries should be bound
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        ''' <summary>
        ''' Gets or sets the ending date to which the queries should be bound
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property


        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' ValidateStartEnd is attached to StartDate and SetStartEndDate to DateRange. The
            ' dependency makes a change to EndDate rerun the StartDate rules, so the
            ' start-after-end error appears whichever date is edited.
            ValidationRules.AddRule(Of T)(New Csla.Validation.RuleHandler(Of T, RuleArgs)(AddressOf ValidateStartEnd), _StartDateProperty)
            ValidationRules.AddRule(Of T)(New Csla.Validation.RuleHandler(Of T, RuleArgs)(AddressOf SetStartEndDate), _DateRangeProperty)
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
        End Sub

        ''' <summary>
        ''' Checks to ensure that the start date is before the end date.
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function ValidateStartEnd(target As T, e As RuleArgs) As Boolean
            ' Equal dates are allowed; only a start later than the end breaks the rule.
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Set the start and end date based on the correlation to the DateRange cho
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function SetStartEndDate(ByVal target As T, ByVal e As RuleArgs) As Boolean

            ' Dates are relative to the system date from the user default manager. With a system
            ' date of 31 March, LastMonth gives a start of 28 or 29 February, because AddMonths
            ' clamps to the last day of the month. Custom and any other value leave both dates
            ' unchanged.
            Select Case target.DateRange
                Case DateChoice.LastMonth
                    ' LoadProperty is used because CanWriteProperty refuses these dates unless the
                    ' choice is Custom. It also runs no rules, so this rule cannot trigger itself.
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
            ' Rechecks the start and end rule against the newly loaded dates. Always returning
            ' True means DateRange itself is never marked broken.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)
            Return True
        End Function

        ''' <summary>
        ''' Checks to see when the start or end date can be updated
        ''' </summary>
        ''' <param name="propertyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Outside Custom, both dates are derived from DateRange and are read-only to callers
            ' and bound controls.
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If DateRange <> DateChoice.Custom Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Sets the start and end date based on the date choice
        ''' </summary>
        ''' <param name="criteria"></param>
        ''' <remarks></remarks>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of T, Integer))
            ' Order matters. Id must be set before InvalidateData so the data reloads for this
            ' model. The DateRange rule must run first so the dates are filled before the list
            ' reads them. A fetched object starts on LastMonth, not the LastYear set in the
            ' constructor.
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()
        End Sub

        ''' <summary>
        ''' Each subclass drops its cached data here, so the data is fetched again with the current
        ''' Id and dates.
        ''' </summary>
        Public MustOverride Sub InvalidateData() Implements IInvalidateViewData.InvalidateData

    End Class

End Namespace
