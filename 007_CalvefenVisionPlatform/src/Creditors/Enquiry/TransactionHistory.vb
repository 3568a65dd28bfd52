' Holds a supplier enquiry made of an Id, a start and end date and a period choice, and supplies
' that supplier's transaction lines for the chosen range. DataPortal_Fetch loads the Id from the
' criteria, defaults PeriodChoice to CurrentPeriod, runs the rules registered for that property,
' and clears any cached lines. LineList fetches TransactionLineInfoList on its first read using
' the current Id and dates, and keeps it until InvalidateData drops it. CanWriteProperty locks
' both dates unless PeriodChoice is Custom. UpdatePeriodChoice bypasses that lock while the shared
' date-range rule runs.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Creditors.Enquiry

    <Serializable()> _
    Public Class TransactionHistory
        Inherits CalvefenBusinessBase(Of TransactionHistory)
        Implements Global.Calvefen.Vision.Platform.Enquiry.IInvalidateViewData
        Implements Validation.IDateRange

#Region "Properties"

        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
        ''' <summary>
        ''' Get or set Date From - First Possible Date
        ''' </summary>
        Public Property StartDate() As DateTime Implements Validation.IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
        ''' <summary>
        ''' Get or set Date To - Last Possible Date
        ''' </summary>
        Public Property EndDate() As DateTime Implements Validation.IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of Enumerations.FinancialPeriodAndDateChoice) = RegisterProperty(Of Enumerations.FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        ''' <summary>
        ''' Get or set Period Selection
        ''' </summary>
        Public Property PeriodChoice() As Enumerations.FinancialPeriodAndDateChoice Implements Validation.IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As Enumerations.FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Shadows the base property so that Id reads this class's field. It has no setter, is
        ''' loaded only from the fetch criteria, and is passed as the supplier id when the line list
        ''' is fetched.
        ''' </summary>
        Protected Shared Shadows ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

#End Region

#Region "Child Lists"

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of TransactionLineInfoList) = RegisterProperty(Of TransactionLineInfoList)(Function(c) c.LineList)
        ''' <summary>
        ''' Get - Retrieve the list of Transaction Lines
        ''' </summary>
        Public ReadOnly Property LineList() As TransactionLineInfoList
            Get
                ' The list is fetched with the dates current at its first read and then kept.
                ' Changing StartDate or EndDate afterwards does not refetch it until
                ' InvalidateData clears it.
                If ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, TransactionLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If

                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region "Constructores and Factory Methods"

        Private Sub New()

        End Sub

#End Region

#Region "Methods"

        Public Sub InvalidateData() Implements Global.Calvefen.Vision.Platform.Enquiry.IInvalidateViewData.InvalidateData
            ' Storing a typed Nothing makes the next read of LineList run a fresh fetch.
            Me.LoadProperty(_LineListProperty, CType(Nothing, TransactionLineInfoList))
        End Sub

#End Region

#Region "Data Access"

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TransactionHistory, Integer))

            LoadProperty(_IdProperty, criteria.Value)

            ' LoadProperty does not trigger validation rules, so the rules registered for
            ' PeriodChoice are run by name on the next line to act on this default.
            LoadProperty(_PeriodChoiceProperty, Enumerations.FinancialPeriodAndDateChoice.CurrentPeriod)

            Me.ValidationRules.CheckRules(_PeriodChoiceProperty.Name)

            ' Clears any cached list, so that the first LineList read uses the dates as they stand
            ' after those rules ran.
            InvalidateData()

        End Sub

#End Region

#Region "Business Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                ' The shared date-range rules receive the three properties, plus
                ' UpdatePeriodChoice as a callback.
                Validation.CommonRules.AddFinancialDateRangeRules(Of TransactionHistory)(ValidationRules, _
                                                                                         _StartDateProperty, _
                                                                                         _EndDateProperty, _
                                                                                         _PeriodChoiceProperty, _
                                                                                         AddressOf UpdatePeriodChoice)
            End With

        End Sub

        Private Shared Function UpdatePeriodChoice(ByVal target As TransactionHistory, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' BypassPropertyChecks lets property writes made through target inside this block skip
            ' CanWriteProperty. Otherwise CanWriteProperty would refuse StartDate and EndDate
            ' whenever PeriodChoice is not Custom.
            Using target.BypassPropertyChecks

                Return Validation.CommonRules.FinancialPeriodAndDateChoiceChange(DirectCast(target, Validation.IDateRange), e)

            End Using

        End Function

#End Region

#Region "Access Control"

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            ' Example: with PeriodChoice = CurrentPeriod, CanWriteProperty("StartDate") returns
            ' False. With Custom, or for any other property name, the base class decides.
            If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                If Me.PeriodChoice <> Enumerations.FinancialPeriodAndDateChoice.Custom Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

    End Class

End Namespace
