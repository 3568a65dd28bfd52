Imports Csla
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common

Namespace Reporting.Creditors

    ''' <summary>
    ''' These are the user's parameter choices for the supplier aged balance report.
    ''' ShowTransactions, ShowContactDetails, SortBy and GroupBy are not sent to the procedure by
    ''' GetReportData.
    ''' </summary>
    <Serializable()> _
    Public Class SupplierAgedBalanceListReportPlatform
        Inherits ReportingBusinessBase(Of SupplierAgedBalanceListReportPlatform)

#Region "Business Properties and Methods "

        ''' <summary>
        ''' Holds the TransactionDate value
        ''' </summary>
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        ''' <summary>
        ''' Holds the TransactionDate value
        ''' </summary>
        <Required()> _
        <ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 1)> _
         <ReportSetSessionDate()> _
        Public Property TransactionDate() As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal value As Date)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the temporary Supplier string
        ''' </summary>
        Private Shared ReadOnly _SuppliersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Suppliers)
        ''' <summary>
        ''' Holds the Supplier value
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[Supplier] WHERE [SupplierId] IN ({0});SELECT @Output")> _
        <ReportRequired()> _
        Public Property Suppliers() As String
            Get
                Return GetProperty(_SuppliersProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SuppliersProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the temporary Group string
        ''' </summary>
        Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)
        ''' <summary>
        ''' Holds the Group value
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cr].[SupplierGroup] WHERE [SupplierGroupId] IN ({0});SELECT @Output")> _
        <ReportRequired()> _
        Public Property Groups() As String
            Get
                Return GetProperty(_GroupsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_GroupsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the temporary SortCode string
        ''' </summary>
        Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)
        ''' <summary>
        ''' Holds the SortCode value
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
        <ReportRequired()> _
        Public Property SortCodes() As String
            Get
                Return GetProperty(_SortCodesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_SortCodesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the temporary TradingTerms string
        ''' </summary>
        Private Shared ReadOnly _TradingTermsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingTerms)
        ''' <summary>
        ''' Holds the TradingTerms value
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.SupplierTradingTermCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Description] FROM [cm].[TradingTerm] WHERE [TradingTermId] IN ({0});SELECT @Output")> _
         <ReportRequired()> _
        Public Property TradingTerms() As String
            Get
                Return GetProperty(_TradingTermsProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_TradingTermsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Indicates the value to use to filter the data used for the report
        ''' </summary>
        Private Shared ReadOnly _AgeBalanceProperty As PropertyInfo(Of AgeBalanceDetails) = RegisterProperty(Of AgeBalanceDetails)(Function(c) c.AgeBalance)
        ''' <summary>
        ''' Gets or sets the choice to use for filtering of the data used for the report
        ''' </summary>
        ''' <remarks>Default value is WithAnyBalance</remarks>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Filtering, GetType(AgeBalanceDetails), 6)> _
        Public Property AgeBalance() As AgeBalanceDetails
            Get
                Return GetProperty(_AgeBalanceProperty)
            End Get
            Set(ByVal value As AgeBalanceDetails)
                SetProperty(_AgeBalanceProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the value indicating to shoow transaction records or not.
        ''' </summary>
        Private Shared ReadOnly _ShowTransactionsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowTransactions)
        ''' <summary>
        ''' Gets or sets the value indicating to show transaction records or not.
        ''' </summary>
        ''' <value>True, if the report should show the transactions along with supplier
        ''' details; otherwise will only show supplier details</value>
        ''' <remarks>Default Value is True</remarks>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 7)> _
        Public Property ShowTransactions() As Boolean
            Get
                Return GetProperty(_ShowTransactionsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ShowTransactionsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the value indicating to override trading terms or not.
        ''' </summary>
        Private Shared ReadOnly _OverrideTradingTermsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.OverrideTradingTerms)
        ''' <summary>
        ''' Gets or sets the value indicating to override trading terms or not.
        ''' </summary>
        ''' <value>True, if the report should override trading terms; otherwise will not
        ''' override trading terms</value>
        ''' <remarks>Default Value is False</remarks>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Options, 1)> _
        Public Property OverrideTradingTerms() As Boolean
            Get
                Return GetProperty(_OverrideTradingTermsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_OverrideTradingTermsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the Trading Term to override the Trading Term.
        ''' </summary>
        Private Shared ReadOnly _OverriddenTradingTermProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.OverriddenTradingTerm)
        ''' <summary>
        ''' Gets or sets the Trading Term to override the Trading Term.
        ''' </summary>
        ''' <returns> Trading Term</returns>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.TradingTermLookupEdit", ParameterControlCategory.Options, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Description] FROM [cm].[TradingTerm] WHERE [TradingTermId] IN ({0});SELECT @Output")> _
        Public Property OverriddenTradingTerm() As Integer
            Get
                Return GetProperty(_OverriddenTradingTermProperty)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_OverriddenTradingTermProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the value indicating what field to sort the list by
        ''' </summary>
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of SupplierAgedBalanceReportSortBy) = RegisterProperty(Of SupplierAgedBalanceReportSortBy)(Function(c) c.SortBy)
        ''' <summary>
        ''' SortBy has position 0 under Sorting and GroupBy has 1. Neither is passed to the
        ''' procedure in GetReportData.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(SupplierAgedBalanceReportSortBy), 0)> _
        Public Property SortBy() As SupplierAgedBalanceReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal value As SupplierAgedBalanceReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the value indicating what field to group the list by
        ''' </summary>
        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of SupplierAgedBalanceReportGroupBy) = RegisterProperty(Of SupplierAgedBalanceReportGroupBy)(Function(c) c.GroupBy)
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(SupplierAgedBalanceReportGroupBy), 1)> _
        Public Property GroupBy() As SupplierAgedBalanceReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal value As SupplierAgedBalanceReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Holds the value indicating if contact details should be included
        ''' </summary>
        Private Shared ReadOnly _ShowContactDetailsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowContactDetails)
        ''' <summary>
        ''' Gets or sets the value indicating to show the contact details
        ''' </summary>
        ''' <value>True, if the report should show the contact details; otherwise will not show contact details</value>
        ''' <remarks>Default Value is False</remarks>
        <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 8)> _
        Public Property ShowContactDetails() As Boolean
            Get
                Return GetProperty(_ShowContactDetailsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ShowContactDetailsProperty, value)
            End Set
        End Property

#Region "Methods"

        ''' <summary>
        ''' Asking whether OverriddenTradingTerm is writable has a side effect. While
        ''' OverrideTradingTerms is off, it resets the stored term to 0 and answers False.
        ''' LoadProperty is used so the reset skips the write check and does not run this method
        ''' again. A term picked earlier therefore cannot survive into GetReportData once the
        ''' override is switched off.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            'Serialization should always be allowed to check rules of child objects
            If Me.IsSerialized Then Return True

            ' Only OverriddenTradingTerm gets special handling. Every other property falls through
            ' to the base check.
            If propertyName.Equals(_OverriddenTradingTermProperty.Name) Then
                If OverrideTradingTerms = False Then
                    MyBase.LoadProperty(Of Integer)(_OverriddenTradingTermProperty, 0)
                End If
                Return OverrideTradingTerms
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            With ValidationRules

                .AddRule(Of SupplierAgedBalanceListReportPlatform)(AddressOf ValidOverriddenTradingTerm, _
                        _OverriddenTradingTermProperty)
                ' This links the two properties so that toggling OverrideTradingTerms reruns the
                ' term rule. Switching it on with no term chosen shows "A Trading Term is
                ' required." straight away. Switching it off clears that message.
                .AddDependentProperty(_OverrideTradingTermsProperty, _OverriddenTradingTermProperty)

            End With

        End Sub

        ''' <summary>
        ''' A trading term id above 0 is required only while OverrideTradingTerms is on. Otherwise 0
        ''' is accepted, and CanWriteProperty keeps the value at 0 in that state.
        ''' </summary>
        Private Shared Function ValidOverriddenTradingTerm(ByVal target As SupplierAgedBalanceListReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean

            If target.OverrideTradingTerms Then
                If target.OverriddenTradingTerm <= 0 Then
                    e.Description = "A Trading Term is required."
                    Return False
                End If
            End If

            Return True

        End Function

#End Region

#End Region

#Region "Public Constructors"

        ''' <summary>
        ''' Initialises a new instance of this class.
        ''' </summary>
        Public Sub New()
            ' The four id-list filters start as "-2", the same starting value the purchase summary
            ' report uses. Each is passed unchanged as a table parameter in GetReportData.
            MyBase.LoadProperty(_SuppliersProperty, "-2")
            MyBase.LoadProperty(_GroupsProperty, "-2")
            MyBase.LoadProperty(_SortCodesProperty, "-2")
            MyBase.LoadProperty(_TradingTermsProperty, "-2")
            ' The transaction date starts as the system date from the user default manager.
            MyBase.LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            MyBase.LoadProperty(Of SupplierAgedBalanceReportSortBy)(_SortByProperty, SupplierAgedBalanceReportSortBy.SupplierCode)
            MyBase.LoadProperty(Of SupplierAgedBalanceReportGroupBy)(_GroupByProperty, SupplierAgedBalanceReportGroupBy.None)
            ' With the override off at start, OverriddenTradingTerm stays 0 and its rule passes.
            ' This constructor does not run CheckRules.
            MyBase.LoadProperty(Of Boolean)(_OverrideTradingTermsProperty, False)
            MyBase.LoadProperty(Of AgeBalanceDetails)(_AgeBalanceProperty, AgeBalanceDetails.WithAnyBalance)
            MyBase.LoadProperty(Of Boolean)(_ShowTransactionsProperty, True)
            MyBase.LoadProperty(Of Boolean)(_ShowContactDetailsProperty, False)
        End Sub


#End Region


#Region "Factory Methods"

        ''' <summary>
        ''' "Aged Balances" is the report name handed to the base class along with the default
        ''' template.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As SupplierAgedBalanceListReportPlatform
            Return ReportingBusinessBase(Of SupplierAgedBalanceListReportPlatform).GetObject("Aged Balances", defaultTemplate)
        End Function

#End Region

#Region "Enumerations"

        Public Enum AgeBalanceDetails As Integer
            AllActiveAccounts = 0
            WithAnyBalance = 1
            CurrentBalance = 2
            Age1AndOver = 3
            Age2AndOver = 4
            Age3AndOver = 5
            CreditLimitExceeded = 6
            WithOutstandingTransactions = 7
        End Enum

#End Region


#Region "Overrides"

        ''' <summary>
        ''' Gets the data required for the reports
        ''' </summary>
        ''' <returns>A dataset containing the report data</returns>
        Public Overrides Function GetReportData() As System.Data.DataSet

            ' The Using blocks dispose the command and the connection manager even if loading the
            ' data throws.
            Using cn = ConnectionManager.GetCompanyManager(Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = Platform.Core.Data.ConnectionManager.CreateReportCommand(cn.Connection, "[rpt].[SupplierAgedBalanceList]")
                    ' Each comma-separated id string becomes a table parameter. TradingTerms
                    ' filters suppliers and is separate from the single override term.
                    cmd.Parameters.AddTableParameter("@SupplierId", Me.Suppliers)
                    cmd.Parameters.AddTableParameter("@GroupId", Me.Groups)
                    cmd.Parameters.AddTableParameter("@SortCodeId", Me.SortCodes)
                    cmd.Parameters.AddTableParameter("@TradingTermsId", Me.TradingTerms)

                    ' TransactionDate is marked Required and ReportSetSessionDate.
                    cmd.Parameters.AddWithValue("@TransactionDate", TransactionDate)
                    ' AgeBalance is sent as its enum value, for example WithAnyBalance goes as 1.
                    ' Renumbering AgeBalanceDetails would change what the procedure receives.
                    cmd.Parameters.AddWithValue("@AgeBalance", AgeBalance)

                    ' The override id is added only while the override is on. When it is off the
                    ' parameter is left out of the call rather than sent as 0.
                    If Me.OverrideTradingTerms Then
                        cmd.Parameters.AddWithValue("@OverriddenTradingTermId", OverriddenTradingTerm)
                    End If

                    ' The names Company, Supplier and Transaction are given to the result tables.
                    ' Keep this list in step with the result sets returned by
                    ' [rpt].[SupplierAgedBalanceList].
                    Return LoadDataSet(cmd, New String() {"Company", "Supplier", "Transaction"})
                End Using
            End Using

        End Function

#End Region


#Region "Enumerations"

        ''' <summary>
        ''' SupplierCode (0) is the constructor default.
        ''' </summary>
        Public Enum SupplierAgedBalanceReportSortBy As Integer
            SupplierCode = 0
            SupplierName = 1
        End Enum

        ''' <summary>
        ''' None (0) is the constructor default, so the list starts ungrouped.
        ''' </summary>
        Public Enum SupplierAgedBalanceReportGroupBy As Integer
            None = 0
            SupplierGroup = 1
            SortCode = 2
            TradingTerms = 3
        End Enum

#End Region

    End Class

End Namespace
