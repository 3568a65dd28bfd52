' Drives a requisition-line enquiry for one id over a date window. DataPortal_Fetch sets the id,
' defaults the window to last month and runs the DateRange rule, which fills StartDate and EndDate
' from the system date. LineList loads the lines for that window on first read and caches them
' until InvalidateData clears them. The dates are writable only under Custom, and a rule stops
' StartDate from passing EndDate.
Imports Csla
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common

Namespace GeneralLedger.Enquiry
    <Serializable()>
    Public Class RequisitionHistory
        Inherits CalvefenBusinessBase(Of RequisitionHistory)
        Implements IInvalidateViewData

#Region " Business Methods "

        ''' <summary>
        ''' Decides how StartDate and EndDate are filled, and any value other than the four named
        ''' windows leaves the dates unchanged.
        ''' </summary>
        Protected Shared ReadOnly _DateRangeProperty As PropertyInfo(Of Core.Enumerations.DateChoice) = RegisterProperty(Of Core.Enumerations.DateChoice)(Function(c) c.DateRange)
        Public Property DateRange() As Core.Enumerations.DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(value As Core.Enumerations.DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)

        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()
            ' ValidateStartEnd is attached to StartDate, and EndDate is registered as affecting
            ' it, so editing EndDate reruns the same check.
            ValidationRules.AddRule(AddressOf ValidateStartEnd, _StartDateProperty)

            ' Add affects rules
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

            ' Attached as a rule on DateRange so that each change of range recomputes the dates.
            ' It always returns True and never marks the object invalid.
            ValidationRules.AddRule(AddressOf SetStartEndDate, _DateRangeProperty)

        End Sub
        Private Shared Function ValidateStartEnd(target As RequisitionHistory, e As Csla.Validation.RuleArgs) As Boolean
            ' Only a strictly later start fails, so equal dates pass.
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If
            Return True
        End Function
        Private Shared Function SetStartEndDate(target As RequisitionHistory, e As Csla.Validation.RuleArgs) As Boolean
            ' Each named window ends on the system date and starts a fixed span before it.
            ' AddMonths keeps the day of the month but clamps it to a shorter month, so day 31
            ' moved back one month into a 30-day month becomes day 30.
            Select Case target.DateRange
                Case Core.Enumerations.DateChoice.LastMonth
                    ' LoadProperty bypasses the CanWriteProperty block on these dates outside
                    ' Custom, and it runs no rules, which is why StartDate's rules are checked
                    ' explicitly afterwards.
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case Core.Enumerations.DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case Core.Enumerations.DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
                Case Core.Enumerations.DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            End Select
            target.ValidationRules.CheckRules(_StartDateProperty.Name)
            Return True
        End Function
#End Region

#Region " Object Authorisation "

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Start and end are read-only for every choice except Custom, and every other property
            ' defers to the base rules.
            If (propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name) AndAlso DateRange <> Core.Enumerations.DateChoice.Custom Then
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function


#End Region

#Region " Data Access & Factory Methods "

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of RequisitionHistory, Int32))

            ' The order matters here. DateRange is loaded first and its rule is run by hand,
            ' because LoadProperty triggers no rules, and that rule fills the dates that LineList
            ' later uses.
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, Core.Enumerations.DateChoice.LastMonth)
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            ' Clears any list so that the first read of LineList queries the newly set window.
            InvalidateData()
        
        End Sub

        Public ReadOnly Property LineList As RequisitionLineInfoList
            Get
                ' Only a Nothing field triggers a load, so editing the dates keeps the cached list
                ' until InvalidateData clears it.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, RequisitionLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of RequisitionLineInfoList) = RegisterProperty(Of RequisitionLineInfoList)(Function(c) c.LineList)


        Private Sub New()
        End Sub

#End Region

        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, Nothing)
        End Sub


    End Class
End Namespace
