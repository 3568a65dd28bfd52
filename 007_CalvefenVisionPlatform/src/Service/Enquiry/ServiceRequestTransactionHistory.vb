' Defines a reusable enquiry object whose start and end dates are either filled in from a preset
' period or typed in by hand. Choosing a preset DateRange runs a rule that loads both dates back
' from the system date. Start and end can be written directly only while DateRange is Custom. A
' fetch stores the Id, defaults the range to LastMonth and runs that rule. It then calls the
' subclass's InvalidateData so its view data can be rebuilt.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Service.Enquiry

    <Serializable>
    Public MustInherit Class ServiceRequestTransactionHistory(Of T As ServiceRequestTransactionHistory(Of T))
        Inherits CalvefenBusinessBase(Of T)
        Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData


#Region " Business Properties "

        ''' <summary>
        ''' Read-only; its value is only loaded during the fetch, from the criteria.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _DateRangeProperty As PropertyInfo(Of Enumerations.DateChoice) = RegisterProperty(Of Enumerations.DateChoice)(Function(c) c.DateRange)
        ''' <summary>
        ''' Changing this runs SetStartEndDate, which overwrites both dates for every preset choice.
        ''' </summary>
        Public Property DateRange() As Enumerations.DateChoice
            Get
                Return GetProperty(_DateRangeProperty)
            End Get
            Set(value As Enumerations.DateChoice)
                SetProperty(_DateRangeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        Public Property StartDate() As DateTime
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        Public Property EndDate() As DateTime
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property


#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected so that only derived types and the data portal create instances.
        ''' </summary>
        Protected Sub New()
            ' nothing to do
        End Sub

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Wires the date-range rule and the ordering check on top of any rules the base class
        ''' adds.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(AddressOf ValidateStartEnd, _StartDateProperty)
            ValidationRules.AddRule(AddressOf SetStartEndDate, _DateRangeProperty)

            ' Editing EndDate re-runs StartDate's rules, so the ordering check is repeated
            ' whichever date changes.
            ValidationRules.AddDependentProperty(_EndDateProperty, _StartDateProperty)
        End Sub

        ''' <summary>
        ''' Equal dates pass, so a single-day range is valid.
        ''' </summary>
        Private Shared Function ValidateStartEnd(target As T, e As Csla.Validation.RuleArgs) As Boolean
            If target.StartDate > target.EndDate Then
                e.Description = "Start date cannot be greater than the end date"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Used as a rule, but its purpose is to set values: for Custom or any unlisted choice the
        ''' dates are left as they are. The method always returns True, so the range itself never
        ''' shows a broken rule.
        ''' </summary>
        Private Shared Function SetStartEndDate(target As T, e As Csla.Validation.RuleArgs) As Boolean
            Select Case target.DateRange
                Case Enumerations.DateChoice.LastMonth
                    ' AddMonths clamps to the last valid day, so going back one month from a 31st
                    ' into a 30-day month gives the 30th.
                    target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))

                    target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
                Case Enumerations.DateChoice.LastQuarter
                    target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-3))

                    target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
                Case Enumerations.DateChoice.LastYear
                    target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddYears(-1))
                    target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
                Case Enumerations.DateChoice.LastThreeYears
                    target.LoadProperty(_StartDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate.AddYears(-3))
                    target.LoadProperty(_EndDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            End Select

            ' LoadProperty bypasses rule checking, so the ordering check on the new dates is run
            ' explicitly here.
            target.ValidationRules.CheckRules(_StartDateProperty.Name)
            Return True
        End Function

#End Region

#Region " Methods "

        ''' <summary>
        ''' Locks both dates against editing, including through data binding, unless the range is
        ''' Custom; LoadProperty in the rules still sets them.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If (propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name) AndAlso Not DateRange = Enumerations.DateChoice.Custom Then
                Return False
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " DataPortal Hooks "

        ''' <summary>
        ''' The order matters: DateRange must be loaded before its rule runs, and the dates must be
        ''' filled before InvalidateData reads them.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of T, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastMonth)

            ' Runs SetStartEndDate, so after a fetch the dates cover the month up to the system
            ' date.
            ValidationRules.CheckRules(_DateRangeProperty.Name)
            InvalidateData()
        End Sub

#End Region

        ''' <summary>
        ''' Each derived enquiry supplies this to refresh its data for the current Id and dates.
        ''' </summary>
        Public MustOverride Sub InvalidateData() Implements Calvefen.Vision.Platform.Enquiry.IInvalidateViewData.InvalidateData


    End Class

End Namespace
