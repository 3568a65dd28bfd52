' Keeps a date window for a sales transaction enquiry consistent. Picking a preset DateRange
' recomputes StartDate and EndDate back from the system date, a rule flags a start later than the
' end, and the two dates can only be written when the range is Custom. Fetching loads the Id,
' defaults the range to LastMonth and runs its rule so the dates are filled. It then calls
' InvalidateData, which each derived class must supply to refresh its own data.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Calvefen.Vision.Platform.Common
Namespace Debtors.Enquiry

    ''' <summary>
    ''' T refers back to the concrete subclass, so the shared rule methods receive a strongly typed
    ''' target and can reach its members.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class SalesTransactionHistory(Of T As SalesTransactionHistory(Of T))

        Inherits Core.CalvefenBusinessBase(Of T)
        Implements Platform.Enquiry.IInvalidateViewData

        Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)

        ''' <summary>
        ''' DateRange and Id are Protected so subclasses can load or read them directly.
        ''' </summary>
        Protected Shared ReadOnly _DateRangeProperty As PropertyInfo(Of DateChoice) = RegisterProperty(Of DateChoice)(Function(c) c.DateRange)
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)

#Region " Properties "
        Public Property StartDate() As Date
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property
        Public Property EndDate() As Date
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Public Property DateRange() As DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(ByVal value As DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of T)(AddressOf ValidateStartEnd, _StartDateProperty)
            ' Changing EndDate re-runs the StartDate rules, so the ordering error appears
            ' whichever of the two dates was edited.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)

            ' Registered as a rule, but it always returns True, so it never marks the object
            ' invalid and serves only to react when DateRange changes.
            ValidationRules.AddRule(Of T)(AddressOf SetStartEndDate, _DateRangeProperty)
        End Sub

        Private Shared Function ValidateStartEnd(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

            Dim retVal As Boolean = False

            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                retVal = False
            Else
                retVal = True
            End If

            Return retVal
        End Function

        Private Shared Function SetStartEndDate(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

            Select Case target.DateRange
                Case DateChoice.LastMonth
                    ' If the system date is 15 March, the start becomes 15 February and the end 15
                    ' March. For 31 March, AddMonths clamps the start to the last day of February.
                    ' Custom and any unlisted choice leave both dates as they were.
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

            ' LoadProperty does not run rules itself, so the start/end check is run here to raise
            ' or clear the ordering error for the new dates.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)

            Return True

        End Function
#End Region

#Region " Permissions "

        ''' <summary>
        ''' While a preset range is active, both dates are reported read-only, so a user cannot type
        ''' dates that contradict the chosen preset.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If DateRange <> DateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Int32))

            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, DateChoice.LastMonth)

            ' The range is set with LoadProperty, which skips rules, so this check is what
            ' actually fills StartDate and EndDate.
            ValidationRules.CheckRules(_DateRangeProperty.Name)

            ' Runs only after the dates are set, so the subclass refreshes against the default
            ' one-month window.
            InvalidateData()

        End Sub

        Public MustOverride Sub InvalidateData() Implements Platform.Enquiry.IInvalidateViewData.InvalidateData

#End Region

    End Class

End Namespace
