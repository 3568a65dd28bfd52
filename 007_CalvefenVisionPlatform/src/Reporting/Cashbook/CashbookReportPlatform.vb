Imports System.Data.SqlClient
Imports Csla
Imports Csla.Security
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Cashbook
''' <summary>
''' Lists bank payments and receipts for the chosen bank accounts between StartDate and EndDate. The
''' dates can only be written when PeriodChoice is Custom; otherwise they follow the period choice.
''' </summary>
<Serializable()> _
Public Class CashbookReportPlatform
    Inherits ReportingBusinessBase(Of CashbookReportPlatform)
    Implements IDateRange

#Region " Declarations "

    Public Enum CashbookReportSortBy
        AccountCode
        AccountDescription
        TransactionNumber
    End Enum

#End Region

#Region " Properties "

    Private Shared ReadOnly _SortByProperty As PropertyInfo(Of CashbookReportSortBy) = RegisterProperty(Of CashbookReportSortBy)(Function(c) c.SortBy)
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(CashbookReportSortBy), 0, "")>
    Public Property SortBy() As CashbookReportSortBy
        Get
            Return GetProperty(_SortByProperty)
        End Get
        Set(value As CashbookReportSortBy)
            SetProperty(_SortByProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
    Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
        Get
            Return GetProperty(_PeriodChoiceProperty)
        End Get
        Set(value As FinancialPeriodAndDateChoice)
            SetProperty(_PeriodChoiceProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
    Public Property StartDate() As Date Implements IDateRange.StartDate
        Get
            Return GetProperty(_StartDateProperty)
        End Get
        Set(value As Date)
            SetProperty(_StartDateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
    Public Property EndDate() As Date Implements IDateRange.EndDate
        Get
            Return GetProperty(_EndDateProperty)
        End Get
        Set(value As Date)
            SetProperty(_EndDateProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _BankAccountProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.BankAccount)
    <Required()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.BankAccountCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [AccountCode] FROM [gl].[AccountExpanded] WHERE [AccountId] IN ({0}); SELECT @Output")>
    Public Property BankAccount() As String
        Get
            Return GetProperty(_BankAccountProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_BankAccountProperty, value)
        End Set
    End Property

    Public Shared ReadOnly _IncludePaymentsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludePayments)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 4, "")>
    Public Property IncludePayments() As Boolean
        Get
            Return GetProperty(_IncludePaymentsProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IncludePaymentsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly _IncludeReceiptsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeReceipts)
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 5, "")>
    Public Property IncludeReceipts() As Boolean
        Get
            Return GetProperty(_IncludeReceiptsProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IncludeReceiptsProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
    <Required()>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 6, "")>
    Public Property IncludeInactive() As Boolean
        Get
            Return GetProperty(_IncludeInactiveProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IncludeInactiveProperty, value)
        End Set
    End Property

#End Region

#Region " Business Methods "

    ''' <summary>
    ''' Decides whether a property setter may change a value. StartDate and EndDate are refused
    ''' unless PeriodChoice is Custom, and every other case goes to the base class. For example,
    ''' with PeriodChoice at CurrentPeriod, setting StartDate returns False here, while setting
    ''' SortBy falls through to the base check.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        ' While IsSerialized is set every property reports writable, so the period check below
        ' does not block the dates.
        If IsSerialized Then Return True

        ' The chosen period fixes the dates, and only Custom lets the user edit them.
        If propertyName.Equals(_StartDateProperty.Name) OrElse propertyName.Equals(_EndDateProperty.Name) Then
            ' PeriodChoice is read here on every write check, so changing PeriodChoice to Custom
            ' makes the two dates writable at once, and changing it away locks them again.
            If Not Me.PeriodChoice.Equals(FinancialPeriodAndDateChoice.Custom) Then Return False
        End If

        ' Reached for every property other than the dates, and for the dates when Custom is
        ' chosen, so the base class's own write rules still apply to them.
        Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Runs the base rules first, then ties StartDate, EndDate and PeriodChoice together through
    ''' the shared financial date range rules, with UpdatePeriodChoice passed as the handler that
    ''' reacts to a period change.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        With ValidationRules
            ' Dates
            CommonRules.AddFinancialDateRangeRules(Of CashbookReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)
        End With
    End Sub

    ''' <summary>
    ''' Shared rule handler taking the target object and its RuleArgs. Its Boolean result is
    ''' returned straight from the common handler, so whether the rule passes is decided there.
    ''' </summary>
    Private Shared Function UpdatePeriodChoice(ByVal target As CashbookReportPlatform, ByVal e As RuleArgs) As Boolean
        ' Inside BypassPropertyChecks, property sets skip the CanWriteProperty check above, which
        ' would otherwise refuse the dates whenever PeriodChoice is not Custom.
        Using target.BypassPropertyChecks
            ' The Return sits inside the Using block, so the bypass is disposed and checks resume
            ' even when the common handler throws.
            Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
        End Using
    End Function

#End Region

#Region " Factory Methods "

    Public Shared Function GetReport(ByVal defaultTemplate As String) As CashbookReportPlatform
        ' The report title is fixed here, and only the template varies between callers.
        Return GetObject("Payments & Receipts", defaultTemplate)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Defaults give a usable report at once: sort by account code, the current period, both
    ''' payments and receipts included, and inactive accounts left out.
    ''' </summary>
    Public Sub New()
        ' LoadProperty sets values without running rules, so these defaults raise no checks until
        ' the calls below.
        LoadProperty(_SortByProperty, CashbookReportSortBy.AccountCode)
        LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
        ' BankAccount starts as this fixed string rather than empty. It is what GetReportData
        ' sends as the table parameter until the user picks accounts in the checked combo.
        LoadProperty(_BankAccountProperty, "-2")
        LoadProperty(_IncludePaymentsProperty, True)
        LoadProperty(_IncludeReceiptsProperty, True)
        LoadProperty(_IncludeInactiveProperty, False)

        ' The PeriodChoice rules run first, so whatever they set from CurrentPeriod is in place
        ' before the full check below.
        ValidationRules.CheckRules(_PeriodChoiceProperty)
        ' The full pass runs every rule, including the Required attributes on BankAccount and
        ' IncludeInactive, so the object's broken rules reflect the defaults from the moment it is
        ' created.
        ValidationRules.CheckRules()
    End Sub

    Public Overrides Function GetReportData() As DataSet
        ' Both Using blocks dispose the command and the connection manager even if the procedure
        ' call or the DataSet load throws.
        Using CompanyManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' All filters reach the stored procedure as named parameters, so their names must
            ' match the procedure's parameter list exactly.
            Using cmd = ConnectionManager.CreateReportCommand(CompanyManager.Connection, "[rpt].[CashbookList]")
                ' Add parameters
                cmd.Parameters.AddWithValue("@StartDate", StartDate)
                ' The dates sent are either the ones the period rules derived from PeriodChoice or
                ' the user's own values when PeriodChoice is Custom.
                cmd.Parameters.AddWithValue("@EndDate", EndDate)
                cmd.Parameters.AddWithValue("@IncludePayments", IncludePayments)
                cmd.Parameters.AddWithValue("@IncludeReceipts", IncludeReceipts)
                ' The three Boolean flags are sent exactly as they stand. Their constructor
                ' defaults are True, True and False unless the user changes them.
                cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                ' Sent as a table parameter rather than a scalar, since BankAccount may carry
                ' several account ids from the checked combo.
                cmd.Parameters.AddTableParameter("@BankAccountId", Me.BankAccount)

                ' Table names for the result sets of [rpt].[CashbookList].
                Return LoadDataSet(cmd, {"Company", "Cashbook"})
            End Using
        End Using
    End Function

#End Region

End Class
End Namespace
