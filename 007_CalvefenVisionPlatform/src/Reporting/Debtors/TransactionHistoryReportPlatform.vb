' Holds the parameters for a customer transaction history report and runs the stored procedure
' that produces its data. The parameters are five multi-select filters held as strings, a sort
' choice, a grouping choice, a date range tied to a financial period choice, and two flags. The
' constructor loads defaults and then runs validation. The business rules keep the dates in line
' with the period choice through UpdatePeriodChoice, and CanWriteProperty locks the dates unless
' the choice is Custom. GetReport obtains an instance through the base class under the report
' name. GetReportData passes the filters as table parameters and everything else as scalar values,
' then loads three named tables.
Imports System.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Debtors
    <Serializable()>
    Public Class TransactionHistoryReportPlatform
        Inherits ReportingBusinessBase(Of TransactionHistoryReportPlatform)
        Implements IDateRange

#Region " Business Properties and Methods "

        ''' <summary>
        ''' Sort choice offered as a lookup. Numbering starts at 1, so Code is 1 and Name is 2.
        ''' </summary>
        Public Enum TransactionHistoryReportSortBy
            Code = 1
            Name
        End Enum

        ''' <summary>
        ''' Grouping choice. None is 1, and the later members follow in declared order, so Territory
        ''' is 5.
        ''' </summary>
        Public Enum TransactionHistoryReportGroupBy
            None = 1
            [Group]
            [SortCode]
            Industry
            Territory
        End Enum

        ''' <summary>
        ''' The "Customers" argument is the friendly name registered for the property. The
        ''' attribute's lookup query joins the Code of each matching customer into one
        ''' comma-separated string, with the selected ids substituted at {0}.
        ''' </summary>
        Private Shared ReadOnly _CustomerIdProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerId, "Customers")
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
        Public Property CustomerId() As String
            Get
                Return GetProperty(_CustomerIdProperty)
            End Get
            Set(value As String)
                SetProperty(_CustomerIdProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Sort choice passed with ordering position 0 in the Sorting category. The constructor
        ''' sets it to Code. It is not sent to the stored procedure in GetReportData.
        ''' </summary>
        Private Shared ReadOnly _SortByProperty As Csla.PropertyInfo(Of TransactionHistoryReportSortBy) = RegisterProperty(Of TransactionHistoryReportSortBy)(Function(c) c.SortBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TransactionHistoryReportSortBy), 0, "")>
        Public Property SortBy As TransactionHistoryReportSortBy
            Get

                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As TransactionHistoryReportSortBy)

                SetProperty(_SortByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Grouping choice at position 1 in the Sorting category, so it follows SortBy. The
        ''' constructor sets it to None. Like SortBy, it is not passed to the stored procedure.
        ''' </summary>
        Private Shared ReadOnly _GroupByProperty As Csla.PropertyInfo(Of TransactionHistoryReportGroupBy) = RegisterProperty(Of TransactionHistoryReportGroupBy)(Function(c) c.GroupBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(TransactionHistoryReportGroupBy), 1, "")>
        Public Property GroupBy As TransactionHistoryReportGroupBy
            Get

                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal value As TransactionHistoryReportGroupBy)

                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Drives the date range: it decides whether StartDate and EndDate can be edited, and it
        ''' feeds the shared financial date range rules.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As Csla.PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Public Property PeriodChoice As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice

            Get

                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal value As FinancialPeriodAndDateChoice)

                SetProperty(_PeriodChoiceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _StartDateProperty As Csla.PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate As Date Implements IDateRange.StartDate

            Get

                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal value As Date)

                SetProperty(_StartDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As Csla.PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate As Date Implements IDateRange.EndDate

            Get

                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal value As Date)

                SetProperty(_EndDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' While IsSerialized is True, every property is writable and the date lock is skipped.
        ''' Otherwise, with PeriodChoice at CurrentPeriod, a write to StartDate returns False. With
        ''' Custom, the decision falls through to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If IsSerialized Then Return True
            If (propertyName = _StartDateProperty.Name OrElse
                propertyName = _EndDateProperty.Name) AndAlso
                PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then

                Return False
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Registers the base class rules first, then the shared financial date range rules on the
        ''' start, end and period properties. UpdatePeriodChoice is the callback for period changes.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            With ValidationRules

                Platform.Validation.CommonRules.AddFinancialDateRangeRules(Of TransactionHistoryReportPlatform)(
                                                                                  ValidationRules,
                                                                                  _StartDateProperty,
                                                                                  _EndDateProperty,
                                                                                  _PeriodChoiceProperty,
                                                                                  AddressOf UpdatePeriodChoice)
            End With
        End Sub


        ''' <summary>
        ''' Rule callback for the period choice. Running inside BypassPropertyChecks lets the shared
        ''' handler write the date properties even when CanWriteProperty would refuse them. The
        ''' Using block ends the bypass once the handler returns, including on exceptions. The
        ''' handler's Boolean becomes the rule result.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As TransactionHistoryReportPlatform, ByVal e As RuleArgs) As Boolean

            Using target.BypassPropertyChecks

                Return Platform.Validation.CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

        ''' <summary>
        ''' Customer group filter at position 3, shown before the customer filter at 7. Its lookup
        ''' query joins the group codes for the selected ids into a comma-separated string.
        ''' </summary>
        Private Shared ReadOnly _GroupsProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output")>
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Sort code filter at position 4. Its lookup reads the SortCode table in a different
        ''' schema from the other filters.
        ''' </summary>
        Private Shared ReadOnly _SortCodesProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TerritoriesProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territories)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.TerritoryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Territory] WHERE [TerritoryId] IN ({0});SELECT @Output")>
        Public Property Territories() As String
            Get
                Return GetProperty(_TerritoriesProperty)
            End Get
            Set(value As String)
                SetProperty(_TerritoriesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IndustriesProperty As Csla.PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industries)
        <ReportRequired()>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.IndustryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Industry] WHERE [IndustryId] IN ({0});SELECT @Output")>
        Public Property Industries() As String
            Get
                Return GetProperty(_IndustriesProperty)
            End Get
            Set(value As String)
                SetProperty(_IndustriesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeInactiveProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeInactive)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8, "")>
        Public Property IncludeInactive() As Boolean
            Get
                Return GetProperty(_IncludeInactiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeInactiveProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IncludeOnlyWithTransactionsProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IncludeOnlyWithTransactions)
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 9, "")>
        Public Property IncludeOnlyWithTransactions() As Boolean
            Get
                Return GetProperty(_IncludeOnlyWithTransactionsProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_IncludeOnlyWithTransactionsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Write-only entry point that sends an incoming value into CustomerId, so setting
        ''' SourceList replaces the customer filter.
        ''' </summary>
        Public Overrides WriteOnly Property SourceList() As String
            Set(value As String)
                CustomerId = value
            End Set
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Loads the defaults with LoadProperty, which in CSLA sets values without running rules or
        ''' authorization. That is why the date lock does not interfere here. All five filters start
        ''' at the string "-2".
        ''' </summary>
        Public Sub New()

            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_CustomerIdProperty, "-2")
            LoadProperty(_IndustriesProperty, "-2")
            LoadProperty(_TerritoriesProperty, "-2")
            LoadProperty(_SortByProperty, TransactionHistoryReportSortBy.Code)
            LoadProperty(_GroupByProperty, TransactionHistoryReportGroupBy.None)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            LoadProperty(_IncludeInactiveProperty, False)
            LoadProperty(_IncludeOnlyWithTransactionsProperty, True)

            ' Runs the rules once after every default is in place, so the initial broken rule
            ' state reflects the CurrentPeriod choice and the loaded values.
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Obtains an instance through the base class's GetObject, passing the report name
        ''' "Transaction History" and the caller's template.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As TransactionHistoryReportPlatform

            Return ReportingBusinessBase(Of TransactionHistoryReportPlatform).GetObject("Transaction History", defaultTemplate)
        End Function

#End Region

#Region " Data Access & Factory Methods "

        ''' <summary>
        ''' Opens a platform connection manager and a report command for the stored procedure. Both
        ''' are disposed by the nested Using blocks, even if loading throws.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[CustomerTransactionHistory]")

                    ' The five filter strings go in as table parameters, and the flags and dates
                    ' are added as plain values. SortBy and GroupBy are not sent.
                    command.Parameters.AddTableParameter("@CustomerId", Me.CustomerId)
                    command.Parameters.AddTableParameter("@GroupId", Me.Groups)
                    command.Parameters.AddTableParameter("@SortCodeId", Me.SortCodes)
                    command.Parameters.AddTableParameter("@IndustryId", Me.Industries)
                    command.Parameters.AddTableParameter("@TerritoryId", Me.Territories)
                    command.Parameters.AddWithValue("@IncludeInactive", Me.IncludeInactive)
                    command.Parameters.AddWithValue("@StartDate", Me.StartDate)
                    command.Parameters.AddWithValue("@EndDate", Me.EndDate)
                    command.Parameters.AddWithValue("@IncludeOnlyWithTransactions", Me.IncludeOnlyWithTransactions)

                    ' Loads the command's results into a DataSet, with table names supplied in the
                    ' order Company, Customer, TransactionHistory.
                    Return LoadDataSet(command, {"Company", "Customer", "TransactionHistory"})
                End Using
            End Using
        End Function

#End Region

    End Class

End Namespace
