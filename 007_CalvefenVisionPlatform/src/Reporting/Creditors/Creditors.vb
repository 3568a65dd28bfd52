' Defines three report objects for creditors: a supplier journal, supplier statements and supplier
' transaction history. Each holds its settings as registered CSLA properties, and most of them
' carry ReportParameter attributes. A shared GetReport passes a report name and a default template
' to GetObject. GetReportData opens a platform company connection, builds a report command for one
' stored procedure, binds the settings as parameters and loads named tables into a DataSet. The
' history report also ties StartDate and EndDate to PeriodChoice, through a CanWriteProperty
' override and date-range business rules.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports System.Data.SqlClient
Imports Csla

Namespace Reporting.Creditors

#Region " Supplier Journal "

    ''' <summary>
    ''' Reports on one supplier journal transaction through ITransactionReporting. It has no public
    ''' constructor, so it can only be obtained through GetReport.
    ''' </summary>
    <Serializable>
    Public Class SupplierJournalReportPlatform
        Inherits ReportingBusinessBase(Of SupplierJournalReportPlatform)
        Implements ITransactionReporting

        ''' <summary>
        ''' These PropertyInfo fields are the keys that GetProperty, SetProperty and LoadProperty
        ''' use. Each lambda must name the public property the field backs, or the registration
        ''' points at the wrong member.
        ''' </summary>
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.TransactionId)
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(d) d.TransactionType)

        Public Property TransactionId As Integer Implements ITransactionReporting.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
            Set(value As Integer)
                SetProperty(_TransactionIdProperty, value)
            End Set
        End Property

        Public Property TransactionType As TransactionType Implements ITransactionReporting.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
            Set(value As TransactionType)
                SetProperty(_TransactionTypeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Kept private so code outside the class cannot create the object directly and must go
        ''' through GetReport.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' "Supplier Journal" is the report name handed to GetObject together with the caller's
        ''' default template.
        ''' </summary>
        Public Shared Function GetReport(defaultTemplate As String) As SupplierJournalReportPlatform
            Return GetObject("Supplier Journal", defaultTemplate)
        End Function

        ''' <summary>
        ''' Both Using blocks end after LoadDataSet has produced the return value, so the command
        ''' and the connection manager are disposed on return or on an exception.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[SupplierJournal]")
                    ' Only TransactionId reaches the procedure, under the name @SupplierJournalId;
                    ' TransactionType is stored on the object but not sent.
                    cmd.Parameters.AddWithValue("@SupplierJournalId", TransactionId)
                    ' Six table names are passed in this order. Renaming or reordering them
                    ' changes what LoadDataSet receives for the procedure's results.
                    Return LoadDataSet(cmd, "Company", "Journal", "JournalLine", "SupplierTable", "AnalysisTable", "AccountTable")
                End Using
            End Using

        End Function

    End Class

#End Region

#Region " Supplier Statements "

    ''' <summary>
    ''' Reports supplier statements filtered by date, supplier, group, sort code, trading terms and
    ''' balance ageing. The last argument of each ReportParameter orders the controls within their
    ''' category: Filtering uses 1, 2, 3, 4, 7, 8 and 9, Sorting uses 0 and 1, and Options uses 1.
    ''' </summary>
    <Serializable()>
    Public Class SupplierStatementListReportPlatform
        Inherits ReportingBusinessBase(Of SupplierStatementListReportPlatform)

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Private Shared ReadOnly _SuppliersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suppliers)
        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        Private Shared ReadOnly _TradingTermsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingTerms)
        Private Shared ReadOnly _AgeBalanceProperty As PropertyInfo(Of AgeBalanceDetails) = RegisterProperty(Of AgeBalanceDetails)(Function(c) c.AgeBalance)
        Private Shared ReadOnly _ShowTransactionsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowTransactions)
        ''' <summary>
        ''' The field names are crossed over: _SortByProperty backs SecondarySort and
        ''' _GroupByProperty backs SortBy. Keep that in mind when editing the constructor or the
        ''' accessors.
        ''' </summary>
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of SupplierStatementReportSecondarySortBy) = RegisterProperty(Of SupplierStatementReportSecondarySortBy)(Function(c) c.SecondarySort)
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of SupplierStatementReportSortBy) = RegisterProperty(Of SupplierStatementReportSortBy)(Function(c) c.SortBy)
        Private Shared ReadOnly _StatementMessageProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StatementMessage)

        ''' <summary>
        ''' Marked Required and ReportSetSessionDate, and the constructor fills it with the system
        ''' date, so a new report starts with a value.
        ''' </summary>
        <Required>
        <ReportSetSessionDate>
        <ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 1)>
        Public Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Each of the four string filters is ReportRequired and starts as "-2". The string goes to
        ''' AddTableParameter as it stands rather than to AddWithValue.
        ''' </summary>
        <ReportRequired>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2)>
        Public Property Suppliers() As String
            Get
                Return GetProperty(_SuppliersProperty)
            End Get
            Set(value As String)
                SetProperty(_SuppliersProperty, value)
            End Set
        End Property

        <ReportRequired>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3)>
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        <ReportRequired>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4)>
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        <ReportRequired>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierTradingTermCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7)>
        Public Property TradingTerms() As String
            Get
                Return GetProperty(_TradingTermsProperty)
            End Get
            Set(value As String)
                SetProperty(_TradingTermsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The GetType argument names the enum that the EnumerationLookUpEdit lists, so the values
        ''' shown are the AgeBalanceDetails members.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Filtering, GetType(AgeBalanceDetails), 8)>
        Public Property AgeBalance() As AgeBalanceDetails
            Get
                Return GetProperty(_AgeBalanceProperty)
            End Get
            Set(value As AgeBalanceDetails)
                SetProperty(_AgeBalanceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' ShowTransactions, SecondarySort, SortBy and StatementMessage are not sent to the stored
        ''' procedure in GetReportData. Any effect they have comes from outside that method.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 9)>
        Public Property ShowTransactions() As Boolean
            Get
                Return GetProperty(_ShowTransactionsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ShowTransactionsProperty, value)
            End Set
        End Property

        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(SupplierStatementReportSecondarySortBy), 0)>
        Public Property SecondarySort() As SupplierStatementReportSecondarySortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(value As SupplierStatementReportSecondarySortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(SupplierStatementReportSortBy), 1)>
        Public Property SortBy() As SupplierStatementReportSortBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(value As SupplierStatementReportSortBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' StringLength caps the message at 256 characters through a validation attribute.
        ''' </summary>
        <StringLength(256)>
        <ReportParameter("DevExpress.XtraEditors.MemoEdit", ParameterControlCategory.Options, 1)>
        Public Property StatementMessage() As String
            Get
                Return GetProperty(_StatementMessageProperty)
            End Get
            Set(value As String)
                SetProperty(_StatementMessageProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' LoadProperty sets the starting values without running business rules or going through
        ''' the property setters.
        ''' </summary>
        Public Sub New()
            LoadProperty(_SuppliersProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_TradingTermsProperty, "-2")
            ' Takes the date from the current user-default manager's SystemDate, so the default
            ' follows that manager rather than the machine clock.
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            ' Secondary sort starts at Code (0) and primary SortBy at None (-1).
            LoadProperty(_SortByProperty, SupplierStatementReportSecondarySortBy.Code)
            LoadProperty(_GroupByProperty, SupplierStatementReportSortBy.None)
            LoadProperty(_AgeBalanceProperty, AgeBalanceDetails.WithAnyBalance)
            LoadProperty(_ShowTransactionsProperty, True)
            LoadProperty(_StatementMessageProperty, "")
        End Sub

        Public Shared Function GetReport(defaultTemplate As String) As SupplierStatementListReportPlatform
            Return GetObject("Supplier Statements", defaultTemplate)
        End Function

        ''' <summary>
        ''' The members are implicitly numbered 0 to 7, for example WithAnyBalance = 1.
        ''' GetReportData sends the value as its underlying integer, so reordering or inserting
        ''' members changes the numbers the procedure receives.
        ''' </summary>
        Public Enum AgeBalanceDetails
            AllActiveAccounts
            WithAnyBalance
            CurrentBalance
            Age1AndOver
            Age2AndOver
            Age3AndOver
            CreditLimitExceeded
            WithOutstandingTransactions
        End Enum

        ''' <summary>
        ''' Implicitly numbered, so Code is 0 and Name is 1.
        ''' </summary>
        Public Enum SupplierStatementReportSecondarySortBy
            Code
            Name
        End Enum

        ''' <summary>
        ''' None is -1, so the following members number from 0: SupplierGroup = 0, SortCode = 1,
        ''' TradingTerms = 2.
        ''' </summary>
        Public Enum SupplierStatementReportSortBy
            None = -1
            SupplierGroup
            SortCode
            TradingTerms
        End Enum

        ''' <summary>
        ''' Sends the four filter lists, the statement date and the ageing choice, then loads four
        ''' named tables.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[SupplierStatementList]")
                    cmd.Parameters.AddTableParameter("@SupplierId", Suppliers)
                    cmd.Parameters.AddTableParameter("@GroupId", Groups)
                    cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)
                    cmd.Parameters.AddTableParameter("@TradingTermsId", TradingTerms)
                    cmd.Parameters.AddWithValue("@TransactionDate", TransactionDate)
                    ' AddWithValue infers the SQL type from the enum's underlying Int32, so the
                    ' default WithAnyBalance arrives as 1.
                    cmd.Parameters.AddWithValue("@AgeBalance", AgeBalance)
                    Return LoadDataSet(cmd, "Company", "Supplier", "Transaction", "SavedTransaction")
                End Using
            End Using

        End Function

    End Class

#End Region

#Region " Supplier History "

    ''' <summary>
    ''' Reports supplier transaction history over a date range through IDateRange. StartDate and
    ''' EndDate are governed by PeriodChoice through CanWriteProperty and the financial date-range
    ''' rules.
    ''' </summary>
    <Serializable()>
    Public Class TransactionHistoryReportPlatform
        Inherits ReportingBusinessBase(Of TransactionHistoryReportPlatform)
        Implements IDateRange

        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of TransactionHistoryReportSortBy) = RegisterProperty(Of TransactionHistoryReportSortBy)(Function(c) c.SortBy)
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of TransactionHistoryReportGroupBy) = RegisterProperty(Of TransactionHistoryReportGroupBy)(Function(c) c.GroupBy)
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        ''' <summary>
        ''' The second argument to RegisterProperty gives the friendly name "Supplier", which CSLA
        ''' uses in place of the property name in rule messages.
        ''' </summary>
        Private Shared ReadOnly _SupplierIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SupplierId, "Supplier")
        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        Private Shared ReadOnly _IncludeInactiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        Private Shared ReadOnly _IncludeOnlyWithTransactionsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeOnlyWithTransactions)

        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TransactionHistoryReportSortBy), 0)>
        Public Property SortBy() As TransactionHistoryReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(value As TransactionHistoryReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TransactionHistoryReportGroupBy), 1)>
        Public Property GroupBy() As TransactionHistoryReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(value As TransactionHistoryReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Public Property StartDate As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Public Property EndDate As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The fourth ReportParameter argument is a SQL template in which {0} receives the selected
        ''' ids inside IN (...). It joins the matching suppliers' Code values with commas, so ids 3
        ''' and 7 would give their two Codes as "codeA,codeB".
        ''' </summary>
        <ReportRequired>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[Supplier] WHERE [SupplierId] IN ({0});SELECT @Output")>
        Public Property SupplierId() As String
            Get
                Return GetProperty(_SupplierIdProperty)
            End Get
            Set(value As String)
                SetProperty(_SupplierIdProperty, value)
            End Set
        End Property

        <ReportRequired>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[SupplierGroup] WHERE [SupplierGroupId] IN ({0});SELECT @Output")>
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        <ReportRequired>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' IncludeInactive and IncludeOnlyWithTransactions are sent as bit parameters. They start
        ''' as False and True respectively.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 6)>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 7)>
        Public Property IncludeOnlyWithTransactions() As Boolean
            Get
                Return GetProperty(_IncludeOnlyWithTransactionsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeOnlyWithTransactionsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Assigning a source list goes through the SupplierId setter, so it replaces the supplier
        ''' selection and is subject to the same write checks as a direct assignment.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList As String
            Set(value As String)
                SupplierId = value
            End Set
        End Property

        ''' <summary>
        ''' Decides whether a property may be written, with StartDate and EndDate locked to
        ''' PeriodChoice.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' A serialized object skips every permission check, including the date lock below.
            If IsSerialized Then
                'on a serialized business object you should be able to set any property without checking for permission to write or read
                Return True
            Else
                ' With PeriodChoice at CurrentPeriod, for example, this returns False for
                ' StartDate and EndDate. Only Custom leaves the dates to the base class's
                ' decision; every other property goes straight to the base check.
                If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
                    If Me.PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then
                        Return False
                    End If
                End If
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

        ''' <summary>
        ''' Calls the base rules first, then adds the shared financial date-range rules over
        ''' StartDate, EndDate and PeriodChoice, with UpdatePeriodChoice as the callback.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()
            Dim validationRules = Me.ValidationRules

            CommonRules.AddFinancialDateRangeRules(Of TransactionHistoryReportPlatform)(validationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpdatePeriodChoice)

        End Sub

        ''' <summary>
        ''' Runs CommonRules.FinancialPeriodAndDateChoiceChange inside BypassPropertyChecks, so the
        ''' rule code is not stopped by the CanWriteProperty date lock. The Using block ends the
        ''' bypass even if the helper throws, and the helper's Boolean becomes the rule result.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(target As TransactionHistoryReportPlatform, e As RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

        ''' <summary>
        ''' Numbered from 1 rather than 0, so Code = 1 and Name = 2.
        ''' </summary>
        Public Enum TransactionHistoryReportSortBy
            Code = 1
            Name = 2
        End Enum

        ''' <summary>
        ''' None = 1, so Group = 2 and SortCode = 3. Neither SortBy nor GroupBy is sent to the
        ''' stored procedure.
        ''' </summary>
        Public Enum TransactionHistoryReportGroupBy
            None = 1
            Group
            SortCode
        End Enum

        ''' <summary>
        ''' StartDate and EndDate are not loaded here. They keep their default Date values unless
        ''' the rules run at the end of the constructor change them.
        ''' </summary>
        Public Sub New()
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_SupplierIdProperty, "-2")
            LoadProperty(_SortByProperty, TransactionHistoryReportSortBy.Code)
            LoadProperty(_GroupByProperty, TransactionHistoryReportGroupBy.None)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            LoadProperty(_IncludeInactiveProperty, False)
            LoadProperty(_IncludeOnlyWithTransactionsProperty, True)

            ' LoadProperty does not trigger rules, so they are run explicitly. The PeriodChoice
            ' rules run first, and then every rule runs so the date checks see whatever the first
            ' pass produced.
            ValidationRules.CheckRules(_PeriodChoiceProperty)
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' "Transaction History" is the report name passed to GetObject.
        ''' </summary>
        Public Shared Function GetReport(defaultTemplate As String) As TransactionHistoryReportPlatform
            Return GetObject("Transaction History", defaultTemplate)
        End Function

        ''' <summary>
        ''' Binds three filter lists, two flags and the date range, then loads three named tables.
        ''' The connection and the command are disposed when the method returns.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[SupplierTransactionHistory]")
                    ' SupplierId, Groups and SortCodes all go through AddTableParameter, just as
                    ' the statement report's filters do.
                    cmd.Parameters.AddTableParameter("@SupplierId", SupplierId)
                    cmd.Parameters.AddTableParameter("@GroupId", Groups)
                    cmd.Parameters.AddTableParameter("@SortCodeId", SortCodes)
                    cmd.Parameters.AddWithValue("@IncludeInactive", IncludeInactive)
                    ' The dates are sent as they stand, so their values depend on PeriodChoice,
                    ' the rules, or a Custom entry made by the user.
                    cmd.Parameters.AddWithValue("@StartDate", StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", EndDate)
                    cmd.Parameters.AddWithValue("@IncludeOnlyWithTransactions", IncludeOnlyWithTransactions)
                    Return LoadDataSet(cmd, "Company", "Supplier", "TransactionHistory")
                End Using
            End Using

        End Function

    End Class

#End Region

End Namespace
