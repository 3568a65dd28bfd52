' Holds the filter, sorting and option values for the customer statement list report as CSLA
' managed properties, and turns the filters into a call to the [rpt].[CustomerStatementList]
' stored procedure. The constructor seeds most properties through LoadProperty. The attributed
' properties are then edited through their setters, and GetReportData reads whatever values are
' current when the report is run. GetReportData opens a platform company connection and sends the
' six selection strings as table parameters, plus the date, the age balance choice and the
' negative-balance flag. It then loads four named result tables into a DataSet. The shared
' GetReport is the entry point that yields an instance for a given template.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Extensions
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Debtors
    ''' <summary>
    ''' Customer Statement List report
    ''' </summary>
    <Serializable()>
    Public Class CustomerStatementListReportPlatform
        Inherits ReportingBusinessBase(Of CustomerStatementListReportPlatform)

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
        ''' Grouping choices held by the SortBy property; None is pinned to -1, so the rest take 0
        ''' to 4 (CustomerGroup 0 through TradingTerms 4), and the constructor starts SortBy at
        ''' None.
        ''' </summary>
        Public Enum CustomerStatementReportSortBy
            None = -1
            CustomerGroup
            SortCode
            Territory
            Industry
            TradingTerms
        End Enum

        ''' <summary>
        ''' Ordering choices held by SecondarySort; Code is 0 and is the value the constructor
        ''' loads.
        ''' </summary>
        Public Enum CustomerStatementReportSecondarySortBy
            Code
            Name
        End Enum

#Region " Business Properties & Methods "

#Region " Properties "

#Region "FilterCriteria"

        ''' <summary>
        ''' Managed field for TransactionDate; the lambda only identifies the property so CSLA can
        ''' register it by name, and the getter and setter below go through this field.
        ''' </summary>
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)

        <ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 1),
         Required(),
         ReportSetSessionDate()>
        Public Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)
        ''' <summary>
        ''' Customer Selection value for report parameters.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2),
         ReportRequired()>
        Public Property Customers As String
            Get
                Return GetProperty(_CustomersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CustomersProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        ''' <summary>
        ''' Group Selection value for report parameters.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3),
         ReportRequired()>
        Public Property Groups As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        ''' <summary>
        ''' Sort Code Selection value for report parameters.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4),
         ReportRequired()>
        Public Property SortCodes As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IndustriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industries)
        ''' <summary>
        ''' Industry Selection value for report parameters.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.IndustryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5),
         ReportRequired()>
        Public Property Industries As String
            Get
                Return GetProperty(_IndustriesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_IndustriesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TerritoriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territories)
        ''' <summary>
        ''' Territory Selection value for report parameters.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.TerritoryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6),
         ReportRequired()>
        Public Property Territories As String
            Get
                Return GetProperty(_TerritoriesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TerritoriesProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TradingTermsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingTerms)
        ''' <summary>
        ''' Trading Terms Selection value for report parameters.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerTradingTermCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7),
         ReportRequired()>
        Public Property TradingTerms As String
            Get
                Return GetProperty(_TradingTermsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TradingTermsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Age balance choice edited through an enumeration lookup built from AgeBalanceDetails;
        ''' the constructor starts it at WithAnyBalance.
        ''' </summary>
        Private Shared ReadOnly _AgeBalanceProperty As PropertyInfo(Of AgeBalanceDetails) = RegisterProperty(Of AgeBalanceDetails)(Function(c) c.AgeBalance)
        ''' <summary>
        ''' Age Balance Selection value for report parameters.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Filtering, GetType(AgeBalanceDetails), 8)>
        Public Property AgeBalance As AgeBalanceDetails
            Get
                Return GetProperty(_AgeBalanceProperty)
            End Get
            Set(ByVal value As AgeBalanceDetails)
                SetProperty(_AgeBalanceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Not loaded in the constructor, so it starts at the Boolean default of False.
        ''' </summary>
        Private Shared ReadOnly _ShowTransactionsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowTransactions)
        ''' <summary>
        ''' Show All Transactions on report value for parameters.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 9)>
        Public Property ShowTransactions As Boolean
            Get
                Return GetProperty(_ShowTransactionsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ShowTransactionsProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _IgnoreNegativeBalancesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IgnoreNegativeBalances)
        ''' <summary>
        ''' Ignore Negative Balance value for report parameters.
        ''' </summary>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 10),
         Required()>
        Public Property IgnoreNegativeBalances As Boolean
            Get
                Return GetProperty(_IgnoreNegativeBalancesProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IgnoreNegativeBalancesProperty, value)
            End Set
        End Property
#End Region

#Region "Sorting and Grouping"

        ''' <summary>
        ''' Backs SecondarySort even though the field is named _SortByProperty; the constructor
        ''' loads SecondarySort through this name, so keep the pairing in mind when editing either
        ''' sort property.
        ''' </summary>
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of CustomerStatementReportSecondarySortBy) = RegisterProperty(Of CustomerStatementReportSecondarySortBy)(Function(c) c.SecondarySort)
        ''' <summary>
        ''' Sort By value for report parameters.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(CustomerStatementReportSecondarySortBy), 0)>
        Public Property SecondarySort As CustomerStatementReportSecondarySortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As CustomerStatementReportSecondarySortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Backs SortBy even though the field is named _GroupByProperty; the constructor starts it
        ''' at None (-1).
        ''' </summary>
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of CustomerStatementReportSortBy) = RegisterProperty(Of CustomerStatementReportSortBy)(Function(c) c.SortBy)
        ''' <summary>
        ''' Group By value for report parameters.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(CustomerStatementReportSortBy), 1)>
        Public Property SortBy As CustomerStatementReportSortBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal value As CustomerStatementReportSortBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property
#End Region

#Region "Options"

        ''' <summary>
        ''' Managed field for the free-text statement message; StringLength on the property limits
        ''' it to 256 characters, and the constructor starts it as an empty string rather than
        ''' Nothing.
        ''' </summary>
        Private Shared ReadOnly _StatementMessageProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.StatementMessage)

        <ReportParameter("DevExpress.XtraEditors.MemoEdit", ParameterControlCategory.Options, 1),
         StringLength(256)>
        Public Property StatementMessage() As String
            Get
                Return GetProperty(_StatementMessageProperty)
            End Get
            Set(value As String)
                SetProperty(_StatementMessageProperty, value)
            End Set
        End Property
#End Region

#End Region

#End Region

        ''' <summary>
        ''' Seeds starting values with LoadProperty, which in CSLA stores a value without running
        ''' business rules or raising change notification, unlike the SetProperty calls in the
        ''' setters.
        ''' </summary>
        Public Sub New()

            ' Every selection string begins as "-2"; GetReportData forwards whatever string is
            ' present, so this is what reaches the procedure unless the user changes it.
            LoadProperty(_CustomersProperty, "-2")
            LoadProperty(_GroupsProperty, "-2")
            LoadProperty(_SortCodesProperty, "-2")
            LoadProperty(_IndustriesProperty, "-2")
            LoadProperty(_TerritoriesProperty, "-2")
            LoadProperty(_TradingTermsProperty, "-2")

            ' The date default is the SystemDate taken from the CM member of the user default
            ' manager when the object is constructed, not when the report runs.
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            ' SecondarySort starts at Code, SortBy at None and AgeBalance at WithAnyBalance.
            LoadProperty(_SortByProperty, CustomerStatementReportSecondarySortBy.Code)
            LoadProperty(_GroupByProperty, CustomerStatementReportSortBy.None)
            LoadProperty(_AgeBalanceProperty, AgeBalanceDetails.WithAnyBalance)
            LoadProperty(_StatementMessageProperty, String.Empty)

        End Sub

        ''' <summary>
        ''' Shared factory that passes the fixed name "Customer Statements" and the caller's
        ''' template to the inherited GetObject.
        ''' </summary>
        Public Overloads Shared Function GetReport(defaultTemplate As String) As CustomerStatementListReportPlatform

            Return GetObject("Customer Statements", defaultTemplate)

        End Function

        ''' <summary>
        ''' Gets the data.
        ''' </summary>
        Public Overrides Function GetReportData() As DataSet

            ' Both Using blocks dispose the connection manager and the command as the method
            ' returns, after LoadDataSet has filled the DataSet.
            Using DataContext As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmdCustomerStatementList As SqlClient.SqlCommand = ConnectionManager.CreateReportCommand(DataContext.Connection, "[rpt].[CustomerStatementList]")
                    ' The six selection strings go through the AddTableParameter extension; these
                    ' parameter names must match those that [rpt].[CustomerStatementList]
                    ' declares.
                    cmdCustomerStatementList.Parameters.AddTableParameter("@CustomerId", Me.Customers)
                    cmdCustomerStatementList.Parameters.AddTableParameter("@GroupId", Me.Groups)
                    cmdCustomerStatementList.Parameters.AddTableParameter("@SortCodeId", Me.SortCodes)
                    cmdCustomerStatementList.Parameters.AddTableParameter("@TerritoryId", Me.Territories)
                    cmdCustomerStatementList.Parameters.AddTableParameter("@IndustryId", Me.Industries)
                    cmdCustomerStatementList.Parameters.AddTableParameter("@TradingTermsId", Me.TradingTerms)
                    ' Scalar filters are added with AddWithValue, so their SQL types are inferred
                    ' from the .NET values: a Date, the AgeBalanceDetails value and a Boolean.
                    cmdCustomerStatementList.Parameters.AddWithValue("@TransactionDate", Me.TransactionDate)
                    cmdCustomerStatementList.Parameters.AddWithValue("@AgeBalance", Me.AgeBalance)
                    cmdCustomerStatementList.Parameters.AddWithValue("@IgnoreNegativeBalances", Me.IgnoreNegativeBalances)

                    ' The four names label the tables of the returned DataSet; anything that looks
                    ' these tables up by name depends on this list and its spelling.
                    Return LoadDataSet(cmdCustomerStatementList, _
                                       "Company", _
                                       "Customer",
                                       "Transaction",
                                       "SavedTransaction")
                End Using
            End Using

        End Function

    End Class

End Namespace
