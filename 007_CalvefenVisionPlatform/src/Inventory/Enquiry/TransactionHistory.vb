' Holds the date range and period choice for a transaction history enquiry and lazily loads the
' matching transaction lines. The data portal fetch sets the Id and a CurrentPeriod choice, runs
' the PeriodChoice rules and clears any cached lines. Start and end dates can be written directly
' only when the choice is Custom. The shared financial date range rules are wired to the three
' properties, with UpdatePeriodChoice as a callback. LineList fetches on its first read using the
' current Id and dates, and InvalidateData clears it again.
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Enquiry

Namespace Inventory.Enquiry

    <Serializable()> _
    Public Class TransactionHistory
        Inherits CalvefenBusinessBase(Of TransactionHistory)
        Implements IInvalidateViewData, IDateRange

#Region " Business Properties And Methods "

#Region " Properties and Methods "

#Region " Start Date "

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = _
            RegisterProperty(Of DateTime)(Function(c) c.StartDate)

        Public Property StartDate() As DateTime Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

#End Region

#Region " End Date "

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = _
            RegisterProperty(Of DateTime)(Function(c) c.EndDate)

        Public Property EndDate() As DateTime Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

#End Region

#Region " Period Choice "

        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of Enumerations.FinancialPeriodAndDateChoice) = _
            RegisterProperty(Of Enumerations.FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)

        Public Property PeriodChoice() As Enumerations.FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As Enumerations.FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

#End Region


#Region " Id "

        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

#End Region

#Region " Precision "

        ''' <summary>
        ''' Fetches DefaultInfo on every read and returns its SalesPricePrecision; nothing is cached
        ''' here.
        ''' </summary>
        Public ReadOnly Property Precision As Integer
            Get
                Dim info As DefaultInfo = DefaultInfo.GetObject
                Return info.SalesPricePrecision
            End Get
        End Property

#End Region

#End Region

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules

                ' Hands the start date, end date and period choice properties to the shared date
                ' range rules, together with UpdatePeriodChoice as the rule method they call back.
                Validation.CommonRules.AddFinancialDateRangeRules(Of TransactionHistory)( _
                    ValidationRules, _
                    _StartDateProperty, _
                    _EndDateProperty, _
                    _PeriodChoiceProperty, _
                    AddressOf UpdatePeriodChoice)

            End With
        End Sub

        Private Shared Function UpdatePeriodChoice(ByVal target As TransactionHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' BypassPropertyChecks makes property sets done inside the shared rule skip
            ' authorization. That lets StartDate and EndDate be written even when CanWriteProperty
            ' would refuse them because the choice isn't Custom.
            Using target.BypassPropertyChecks
                Return Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

#End Region

#End Region

#Region " Authorization Rules "

        ''' <summary>
        ''' Example: with PeriodChoice set to CurrentPeriod, a write to StartDate returns False;
        ''' with Custom, the write falls through to the base check. Every other property always goes
        ''' to the base check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name _
              OrElse propertyName = _EndDateProperty.Name Then
                If PeriodChoice <> Enumerations.FinancialPeriodAndDateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Factory Methods "

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TransactionHistory, Integer))
            ' LoadProperty runs no rules, so CheckRules is called for PeriodChoice explicitly to
            ' let its rules see the CurrentPeriod default. InvalidateData then drops any cached
            ' line list.
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_PeriodChoiceProperty, Enumerations.FinancialPeriodAndDateChoice.CurrentPeriod)
            ValidationRules.CheckRules(_PeriodChoiceProperty.Name)
            InvalidateData()
        End Sub

#End Region

#Region " Lazy Loading "

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of TransactionLineInfoList) = _
            RegisterProperty(Of TransactionLineInfoList)(Function(c) c.LineList)
        ''' <summary>
        ''' ReadProperty is used for the null test so the check doesn't go through authorization.
        ''' The list is fetched once with the Id, StartDate and EndDate of that moment, and reused
        ''' until InvalidateData clears it.
        ''' </summary>
        Public ReadOnly Property LineList() As TransactionLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, TransactionLineInfoList.GetList(Id, StartDate, EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property
#End Region

        Private Sub New()

        End Sub

        ''' <summary>
        ''' Setting the backing value to Nothing is what makes the next LineList read fetch again
        ''' with the current dates; the date setters shown don't clear it.
        ''' </summary>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, Nothing)
        End Sub
    End Class

End Namespace
