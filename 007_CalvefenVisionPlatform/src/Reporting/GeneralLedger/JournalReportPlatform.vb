' Builds the Journals report over a date range. The constructor starts PeriodChoice at
' CurrentPeriod and runs the validation rules. AddBusinessRules wires the shared financial
' date-range rules across PeriodChoice, StartDate and EndDate, with UpdatePeriodChoice as the
' callback that lets those rules change properties. CanWriteProperty locks both dates unless
' PeriodChoice is Custom, so the dates can be edited directly only in Custom mode. GetReportData
' then sends the two dates to the report stored procedure.
Imports Csla
Imports Calvefen.Vision.Platform.GeneralLedger.Enumerations
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Csla.Validation

Namespace Reporting.GeneralLedger
    <Serializable()> _
    Public Class JournalReportPlatform
        Inherits ReportingBusinessBase(Of JournalReportPlatform)
        Implements IDateRange


#Region " Business Methods "

#Region "Properties"

        ''' <summary>
        ''' The managed field behind StartDate. CanWriteProperty refuses writes through it unless
        ''' PeriodChoice is Custom.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        ''' <summary>
        ''' Gets or sets the transaction start date.
        ''' </summary>
        Public Property StartDate() As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The managed field behind EndDate. It is locked in the same way as StartDate.
        ''' </summary>
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        ''' <summary>
        ''' Gets or sets the transaction end date.
        ''' </summary>
        Public Property EndDate() As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The managed field behind PeriodChoice. Its value decides whether the two date properties
        ''' are writable.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        ''' <summary>
        ''' Gets or sets the period choice.
        ''' </summary>
        <Required()> _
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

#End Region

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Gets a new <see cref="JournalReportPlatform"/> report.
        ''' </summary>
        ''' <returns>A reference to the newly created <see cref="JournalReportPlatform"/>.</returns>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As JournalReportPlatform
            Return ReportingBusinessBase(Of JournalReportPlatform).GetObject("Journals", defaultTemplate)
        End Function

        ''' <summary>
        ''' Initialises a new instance of the <see cref="JournalReportPlatform"/> class.
        ''' </summary>
        ''' <remarks>This constructor is required by the Csla base object factory methods.</remarks>
        Public Sub New()


            ' LoadProperty stores the value without the authorization and rule checks that
            ' SetProperty would run, so the explicit CheckRules calls that follow are what
            ' evaluate the rules on this starting value.
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            ' The rules for PeriodChoice run first and then the full rule set runs, so any rule
            ' that depends on the period choice is evaluated after the period choice rules.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ValidationRules.CheckRules()

        End Sub

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            With ValidationRules
                ' The shared helper registers the rules that link the three properties, and
                ' UpdatePeriodChoice is the delegate it attaches.
                Platform.Validation.CommonRules.AddFinancialDateRangeRules(Of JournalReportPlatform)(ValidationRules,
                                                                                _StartDateProperty,
                                                                                _EndDateProperty,
                                                                                _PeriodChoiceProperty,
                                                                                AddressOf UpdatePeriodChoice)
            End With
        End Sub

        Private Shared Function UpdatePeriodChoice(ByVal target As JournalReportPlatform,
                                                   ByVal e As RuleArgs) As Boolean
            ' BypassPropertyChecks lets the shared rule write properties without the
            ' CanWriteProperty lock below. Without it, writes to StartDate and EndDate would be
            ' refused whenever PeriodChoice is not Custom.
            Using target.BypassPropertyChecks
                Return Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using

        End Function


#End Region

#Region " Data Access "

        Public Overrides Function GetReportData() As DataSet

            Using Manager As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)


                Using Cmd As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(Manager.Connection, "[rpt].[Journals]")
                    ' The two bounds are sent as entered. Their order is not checked here, so that
                    ' is left to the validation rules and the procedure.
                    Cmd.Parameters.AddWithValue("@StartDate", StartDate)
                    Cmd.Parameters.AddWithValue("@EndDate", EndDate)
                    Return LoadDataSet(Cmd, "Company", "Journals", "JournalLines")
                End Using
            End Using

        End Function


#End Region

#Region " Other Overrides "

        ''' <summary>
        ''' Example: with PeriodChoice set to CurrentPeriod, a request for "StartDate" returns
        ''' False. With Custom, the base class check decides.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' While IsSerialized is true every property is writable, so the period lock never
            ' applies in that state.
            If IsSerialized Then Return True

            If propertyName = _StartDateProperty.Name OrElse
               propertyName = _EndDateProperty.Name Then

                If PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then Return False

            End If

            ' Properties other than the two dates, and the dates when PeriodChoice is Custom, are
            ' left to the base class authorization.
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

    End Class

End Namespace
