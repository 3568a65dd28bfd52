' View model for a job's transaction history enquiry: a date-range filter plus a transaction line
' list that is fetched lazily. A fetch stores the id, sets the period choice to the current period
' and runs validation rules, and the shared financial date-range rules then fill in the dates.
' LineList queries on first read using the id and the current dates, then caches the result.
' InvalidateData clears that cache so the next read reflects changed filters. Start and end dates
' can only be edited through the property setters when the period choice is Custom.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Validation

Namespace JobCosting.Enquiry
    ''' <summary>
    ''' View Model for the Transaction History Enquiry screen
    ''' </summary>
    <Serializable()>
    Public Class TransactionHistory
        Inherits CalvefenBusinessBase(Of TransactionHistory)
        Implements IInvalidateViewData
        Implements IDateRange

#Region "Properties"
        ' Date Range Filter properties
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) =
            RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)

        Public Property StartDate As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Public Property EndDate As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        ' Imported Properties
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ' Calculated Properties
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of TransactionLineInfoList) = RegisterProperty(Of TransactionLineInfoList)(Function(c) c.LineList)

        ''' <summary>
        ''' Read from the inventory defaults on every access, not cached, and used as the number of
        ''' decimal places for displaying prices.
        ''' </summary>
        Public ReadOnly Property Precision As Integer
            Get
                Return Inventory.DefaultInfo.GetObject().SalesPricePrecision
            End Get
        End Property
#End Region

#Region "RuleAssignment"

        ''' <summary>
        ''' Links start date, end date and period choice through the common financial date-range
        ''' rules, with UpdatePeriodChoice as the handler for period-choice changes.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            'Add common rules

            With ValidationRules
                ' Period Choice and Date Range Assignment
                Calvefen.Vision.Platform.Validation.CommonRules.AddFinancialDateRangeRules(Of TransactionHistory)(ValidationRules, TransactionHistory._StartDateProperty, TransactionHistory._EndDateProperty, _
                        TransactionHistory._PeriodChoiceProperty, AddressOf UpdatePeriodChoice)

            End With
        End Sub

        ''' <summary>
        ''' Runs under BypassPropertyChecks so the date properties can be written even when
        ''' CanWriteProperty would reject them because the choice is not Custom.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As TransactionHistory, ByVal e As RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return Calvefen.Vision.Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

        ''' <summary>
        ''' For example, with PeriodChoice = CurrentPeriod, a request to write "StartDate" returns
        ''' False. With Custom, the decision is left to the base rules. Properties other than the
        ''' two dates are never blocked here.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If Me.PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                    Return False
                End If
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region "Factory Methods"
        ''' <summary>
        ''' Id is stored with LoadProperty because the property has no setter. The period choice is
        ''' loaded without running rules, so CheckRules is called explicitly to trigger them.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As Csla.SingleCriteria(Of TransactionHistory, Integer))
            LoadProperty(_IdProperty, criteria.Value)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            ' Apply the financial period to the filter date range
            ValidationRules.CheckRules(_PeriodChoiceProperty.Name)

            ' Clears any cached list so the first read of LineList queries using the dates just
            ' set.
            InvalidateData()
        End Sub

#End Region

#Region "Data Access"
        ''' <summary>
        ''' Reads with ReadProperty so the null check avoids authorization checks. If the dates
        ''' change after the first read, the cached list stays stale until InvalidateData is called.
        ''' </summary>
        Public ReadOnly Property LineList As TransactionLineInfoList
            Get
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, TransactionLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property
#End Region

#Region "Construction"
        Private Sub New()

        End Sub
#End Region

        ''' <summary>
        ''' The explicit cast lets the generic LoadProperty infer the list type when passing
        ''' Nothing.
        ''' </summary>
        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            LoadProperty(_LineListProperty, CType(Nothing, TransactionLineInfoList))
        End Sub
    End Class

End Namespace
