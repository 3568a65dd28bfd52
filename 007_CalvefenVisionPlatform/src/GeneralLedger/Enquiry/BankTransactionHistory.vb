Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Enquiry
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace GeneralLedger.Enquiry

    <Serializable()> _
    Public Class BankTransactionHistory
        Inherits CalvefenBusinessBase(Of BankTransactionHistory)
        Implements IFinancialPeriodRange
        Implements IInvalidateViewData

#Region " Properties "


        Private Shared ReadOnly _StartPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StartPeriod)
        ''' <summary>
        ''' GL Financial Start Period
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public Property StartPeriod() As Integer Implements IFinancialPeriodRange.StartPeriod
            Get
                Return GetProperty(_StartPeriodProperty)
            End Get
            Set(ByVal value As Integer)
                ' Goes through SetProperty, so the write is subject to CanWriteProperty and fails
                ' unless PeriodChoice is Custom.
                SetProperty(_StartPeriodProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndPeriodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.EndPeriod)
        ''' <summary>
        ''' GL Financial End Period
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public Property EndPeriod() As Integer Implements IFinancialPeriodRange.EndPeriod
            Get
                Return GetProperty(_EndPeriodProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_EndPeriodProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        ''' <summary>
        ''' 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IFinancialPeriodRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The Id of the bank account whose transactions are listed
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Adds the business rules.
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                ' Both ends of the range get the same financial period check. This class does not
                ' itself check that StartPeriod is not after EndPeriod.
                .AddRule(AddressOf CommonRules.ValidFinancialPeriod, _StartPeriodProperty)
                .AddRule(AddressOf CommonRules.ValidFinancialPeriod, _EndPeriodProperty)

                ' This rule ensures that if the FinancialPeriodAndDateChoice is changed to custom, then neither of the
                ' dates are bypassed.
                .AddRule(AddressOf UpdatePeriodChoice, _PeriodChoiceProperty)
            End With
        End Sub

        ''' <summary>
        ''' Updates the FinancialPeriodAndDateChoice if a Start or End date has been changed
        ''' </summary>
        ''' <param name="target">The target.</param>
        ''' <param name="e">The e.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function UpdatePeriodChoice(ByVal target As BankTransactionHistory, ByVal e As RuleArgs) As Boolean

            ' Property checks are bypassed while the shared rule runs, so that any StartPeriod or
            ' EndPeriod write it makes is not refused by CanWriteProperty, which denies those
            ' writes unless PeriodChoice is Custom.
            Using target.BypassPropertyChecks

                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)

            End Using

        End Function

        ''' <summary>
        ''' If a period range is selected, then the custom dates become ReadOnly.
        ''' </summary>
        ''' <param name="propertyName">Name of the property.</param>
        ''' <returns>True if the property is writeable, otherwise false.</returns>
        ''' <remarks></remarks>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            ' StartPeriod and EndPeriod are read-only for every choice except Custom. All other
            ' properties get the base answer.
            If propertyName = _StartPeriodProperty.Name OrElse propertyName = _EndPeriodProperty.Name Then

                If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Initialises a <see cref="BankTransactionHistory">BankTransactionHistory</see> object for the specified bank account.
        ''' </summary>
        ''' <param name="criteria">The criteria, which indicates the unique identifier
        ''' of the object to be loaded.</param>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of BankTransactionHistory, Integer))

            ' The criteria value is the bank account Id that LineList passes to the stored
            ' procedure.
            LoadProperty(_IdProperty, criteria.Value)

            ' Set default values
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)

            ' LoadProperty runs no rules, so the PeriodChoice rules are run here explicitly.
            ' Without this, the default CurrentPeriod choice would not be applied to the period
            ' range.
            ValidationRules.CheckRules(_PeriodChoiceProperty.Name)

            ' Clears any loaded lines so that the first read of LineList queries with the Id and
            ' periods set above.
            InvalidateData()
        End Sub

#End Region

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of BankTransactionLineInfoList) = RegisterProperty(Of BankTransactionLineInfoList)(Function(sr) sr.LineList)
        ''' <summary>
        ''' List of <see cref="BankTransactionLineInfo">BankTransactionLineInfo</see> occuring as part of the BankTransactionHistory
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property LineList() As BankTransactionLineInfoList
            Get
                ' The lines are loaded on first read using the Id, StartPeriod and EndPeriod
                ' current at that moment. Later period changes are not reflected until
                ' InvalidateData clears the cached list.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, BankTransactionLineInfoList.GetList(Me.Id, Me.StartPeriod, Me.EndPeriod))
                End If

                Return GetProperty(_LineListProperty)
            End Get
        End Property

#Region "Factory Methods "

        Private Sub New()
            ' Force use of the factory methods
        End Sub
#End Region

        Public Sub InvalidateData() Implements IInvalidateViewData.InvalidateData

            ' Setting the list to Nothing makes the next LineList read fetch again from the
            ' database.
            LoadProperty(_LineListProperty, Nothing)

        End Sub

    End Class

End Namespace
