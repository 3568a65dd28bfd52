' Holds the parameters for the customer aged balances report and fetches its data. Each parameter
' is a registered CSLA property with a `ReportParameter` attribute that names an editor control, a
' category and a position. The constructor loads defaults, and `GetReport` obtains an instance
' through the base class. Writes to `OverriddenTradingTerm` are gated by `OverrideTradingTerms` in
' `CanWriteProperty`, and a validation rule rechecks it whenever either value changes.
' `GetReportData` sends the filters and options to the `[rpt].[CustomerAgedBalanceList]` stored
' procedure and returns the results as a `DataSet`.
Imports Csla
Imports Csla.Data
Imports System.Reflection
Imports System.Data.SqlClient
Imports System.Data
Imports Calvefen.Vision.Platform.Common
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.Debtors
<Serializable()> _
Public Class CustomerAgedBalanceReportPlatform
    Inherits ReportingBusinessBase(Of CustomerAgedBalanceReportPlatform)


#Region " Enumerations "
   Public Enum AgeBalanceDetails
      AllActiveAccounts = 0
      WithAnyBalance
      CurrentBalance
      Age1AndOver
      Age2AndOver
      Age3AndOver
      CreditLimitExceeded
      WithOutstandingTransactions
   End Enum
        ''' <summary>
        ''' `CustomerCode` is 0 and `CustomerName` is 1. The constructor defaults to `CustomerCode`.
        ''' </summary>
        Public Enum CustomerAgedBalanceReportSortBy
            CustomerCode = 0
            CustomerName
        End Enum

        ''' <summary>
        ''' `None` is 0 and the other members follow in order up to `TradingTerms` = 5. The
        ''' constructor defaults to `None`.
        ''' </summary>
        Public Enum CustomerAgedBalanceReportGroupBy
            None = 0
            CustomerGroup
            SortCode
            Territory
            Industry
            TradingTerms
        End Enum
#End Region

#Region " Properties "

    ''' <summary>
    ''' The lambda passed to `RegisterProperty` ties each field to the property of the same name, so
    ''' `GetProperty` and `SetProperty` route through CSLA's field manager and its rules.
    ''' </summary>
    Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)

    ' -2(Null) => All Customers
    ' else "a, b, c"
    Private Shared ReadOnly _CustomersProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customers)

    ' -2(Null) => All Groups
    ' else "a, b, c"
    Private Shared ReadOnly _GroupsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Groups)

    ' -2(Null) => All SortCodes
    ' else "a, b, c"
    Private Shared ReadOnly _SortCodesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SortCodes)

    ' -2(Null) => All Industries
    ' else "a, b, c"
    Private Shared ReadOnly _IndustriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Industries)

    ' -2(Null) => All Territories
    ' else "a, b, c"
    Private Shared ReadOnly _TerritoriesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Territories)

    ' -2(Null) => All TradingTerms
    ' else "a, b, c"
    Private Shared ReadOnly _TradingTermsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TradingTerms)

    ''' <summary>
    ''' Defaults to `WithAnyBalance` in the constructor.
    ''' </summary>
    Private Shared ReadOnly _AgeBalanceProperty As PropertyInfo(Of AgeBalanceDetails) = RegisterProperty(Of AgeBalanceDetails)(Function(c) c.AgeBalance)

    ''' <summary>
    ''' Defaults to True in the constructor.
    ''' </summary>
    Private Shared ReadOnly _ShowTransactionsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowTransactions)

    ' OverrideTradingTerms: True(override) / False(keep the actual/existing trading terms)
    Private Shared ReadOnly _OverrideTradingTermsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.OverrideTradingTerms)

    ' OverriddenTradingTerm: TradingTermsId
    Private Shared ReadOnly _OverriddenTradingTermProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.OverriddenTradingTerm)

        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of CustomerAgedBalanceReportSortBy) = RegisterProperty(Of CustomerAgedBalanceReportSortBy)(Function(c) c.SortBy)

        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of CustomerAgedBalanceReportGroupBy) = RegisterProperty(Of CustomerAgedBalanceReportGroupBy)(Function(c) c.GroupBy)


    ''' <summary>
    ''' Defaults to False in the constructor.
    ''' </summary>
    Private Shared ReadOnly _ShowContactDetailsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowContactDetails)

    ''' <summary>
    ''' The constructor seeds the value, so `Required` is only broken if a caller clears it
    ''' afterwards.
    ''' </summary>
    <Required()>
    <ReportParameter("DevExpress.XtraEditors.DateEdit", ParameterControlCategory.Filtering, 1)>
    <ReportSetSessionDate()>
    Public Property TransactionDate As DateTime
        Get
            Return GetProperty(_TransactionDateProperty)
        End Get
        Set(ByVal value As DateTime)
            SetProperty(_TransactionDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The SQL template takes the selected ids in place of `{0}` and uses `COALESCE` to join the
    ''' matching customer codes into one comma-separated string. For example, ids 3 and 9 with codes
    ''' A and B give "A,B".
    ''' </summary>
    <ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
    Public Property Customers As String
        Get
            Return GetProperty(_CustomersProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_CustomersProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as `Customers`, but it reads `[Code]` from `[dr].[CustomerGroup]`.
    ''' </summary>
    <ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output")>
    Public Property Groups As String
        Get
            Return GetProperty(_GroupsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_GroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The codes come from `[cm].[SortCode]`.
    ''' </summary>
    <ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")>
    Public Property SortCodes As String
        Get
            Return GetProperty(_SortCodesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_SortCodesProperty, value)
        End Set
    End Property

    <ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.IndustryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Industry] WHERE [IndustryId] IN ({0});SELECT @Output")>
    Public Property Industries As String
        Get
            Return GetProperty(_IndustriesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_IndustriesProperty, value)
        End Set
    End Property

    <ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.TerritoryCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Territory] WHERE [TerritoryId] IN ({0});SELECT @Output")>
    Public Property Territories As String
        Get
            Return GetProperty(_TerritoriesProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_TerritoriesProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other lookups, this template joins `[Description]` values rather than codes.
    ''' </summary>
    <ReportRequired()>
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerTradingTermCheckedComboBoxEdit", ParameterControlCategory.Filtering, 7, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Description] FROM [cm].[TradingTerm] WHERE [TradingTermId] IN ({0});SELECT @Output")>
    Public Property TradingTerms As String
        Get
            Return GetProperty(_TradingTermsProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(_TradingTermsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The `GetType` argument passes the enum so the lookup editor can offer its members.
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

    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 9)>
    Public Property ShowTransactions As Boolean
        Get
            Return GetProperty(_ShowTransactionsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ShowTransactionsProperty, value)
        End Set
    End Property

    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Options, 1)>
    Public Property OverrideTradingTerms As Boolean
        Get
            Return GetProperty(_OverrideTradingTermsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_OverrideTradingTermsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The value is a single trading term id, yet it uses the same `IN ({0})` template as the
    ''' multi-select lists, so it resolves to one description.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.TradingTermLookupEdit", ParameterControlCategory.Options, 2, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Description] FROM [cm].[TradingTerm] WHERE [TradingTermId] IN ({0});SELECT @Output")>
    Public Property OverriddenTradingTerm As Integer
        Get
            Return GetProperty(_OverriddenTradingTermProperty)
        End Get
        Set(ByVal value As Integer)
            ' `SetProperty` consults `CanWriteProperty`, so a write here is refused while
            ' `OverrideTradingTerms` is False.
            SetProperty(_OverriddenTradingTermProperty, value)
        End Set
    End Property

        ''' <summary>
        ''' Lives in the Sorting category at position 0, and `GroupBy` follows at position 1.
        ''' </summary>
        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, getType(CustomerAgedBalanceReportSortBy), 0)> _
        Public Property SortBy As CustomerAgedBalanceReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(value As CustomerAgedBalanceReportSortBy)
                SetProperty(_SortByProperty, value)
            End Set
        End Property

        <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(CustomerAgedBalanceReportGroupBy), 1)> _
        Public Property GroupBy As CustomerAgedBalanceReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(value As CustomerAgedBalanceReportGroupBy)
                SetProperty(_GroupByProperty, value)
            End Set
        End Property

    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 10)>
    Public Property ShowContactDetails As Boolean
        Get
            Return GetProperty(_ShowContactDetailsProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ShowContactDetailsProperty, value)
        End Set
    End Property

#End Region

#Region " Additional Business Rules "

    ''' <summary>
    ''' During deserialisation every property is writable, so stored values can be restored
    ''' regardless of the override flag.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
        ' Allow deserialisation of property.
        If Me.IsSerialized Then
            Return True
        End If

        ' For `OverriddenTradingTerm` the answer depends on the flag, and asking also clears the
        ' value when the flag is off. For example, with `OverrideTradingTerms` False and a term of
        ' 5, the check loads 0 and returns False. `LoadProperty` is used because it bypasses this
        ' same write check.
        If propertyName.Equals(_OverriddenTradingTermProperty.Name) Then
            If Not Me.OverrideTradingTerms Then
                LoadProperty(_OverriddenTradingTermProperty, 0)
            End If
            Return Me.OverrideTradingTerms
        Else
            ' All other properties fall back to the base class's write rules.
            Return MyBase.CanWriteProperty(propertyName)
        End If

    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
        With ValidationRules
            ' The rule is attached to `OverriddenTradingTerm`, but the dependent property below
            ' makes it rerun when `OverrideTradingTerms` changes. Turning the flag on while the
            ' term is 0 therefore breaks the rule immediately.
            .AddRule(AddressOf ValidOverriddenTradingTerm, _OverriddenTradingTermProperty)
            .AddDependentProperty(_OverrideTradingTermsProperty, _OverriddenTradingTermProperty)
        End With
    End Sub

    ''' <summary>
    ''' The rule passes whenever the override is off. With the override on, any id of 0 or below
    ''' fails with "A Trading Term is required." A term of 0 passes with the flag off and fails with
    ''' it on, while 7 passes either way.
    ''' </summary>
    Private Shared Function ValidOverriddenTradingTerm(target As CustomerAgedBalanceReportPlatform, e As Csla.Validation.RuleArgs) As Boolean
        If Not target.OverrideTradingTerms Then
            Return True
        End If

        If target.OverriddenTradingTerm <= 0 Then
            e.Description = "A Trading Term is required."
            Return False
        End If

        Return True
    End Function

#End Region

   ''' <summary>
   ''' The defaults are loaded rather than set, so they skip the per-property write checks. The six
   ''' list filters start as "-2", `AgeBalance` as `WithAnyBalance` and `ShowTransactions` as True.
   ''' </summary>
   Public Sub New()
      LoadProperty(Of String)(_CustomersProperty, "-2")
      LoadProperty(Of String)(_GroupsProperty, "-2")
      LoadProperty(Of String)(_SortCodesProperty, "-2")
      LoadProperty(Of String)(_IndustriesProperty, "-2")
      LoadProperty(Of String)(_TerritoriesProperty, "-2")
      LoadProperty(Of String)(_TradingTermsProperty, "-2")
         ' The date comes from `UserDefaultManager.GetManager.CM.SystemDate`, so a new report
         ' opens on that date rather than the machine clock.
         LoadProperty(Of DateTime)(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
      LoadProperty(Of CustomerAgedBalanceReportSortBy)(_SortByProperty, CustomerAgedBalanceReportSortBy.CustomerCode)
      LoadProperty(Of CustomerAgedBalanceReportGroupBy)(_GroupByProperty, CustomerAgedBalanceReportGroupBy.None)
      LoadProperty(Of Boolean)(_OverrideTradingTermsProperty, False)
      LoadProperty(Of AgeBalanceDetails)(_AgeBalanceProperty, AgeBalanceDetails.WithAnyBalance)
      LoadProperty(Of Boolean)(_ShowTransactionsProperty, True)
      LoadProperty(Of Boolean)(_ShowContactDetailsProperty, False)
   End Sub

   ''' <summary>
   ''' Passes the report name "Aged Balances" and the caller's template to the base `GetObject`,
   ''' which creates the instance.
   ''' </summary>
   Public Shared Function GetReport(defaultTemplate As String) As CustomerAgedBalanceReportPlatform
      Return ReportingBusinessBase(Of CustomerAgedBalanceReportPlatform).GetObject("Aged Balances", defaultTemplate)
   End Function

   Public Overrides Function GetReportData() As DataSet

      ' The nested `Using` blocks dispose the command before the company connection, including
      ' when the method returns from inside them.
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

         Using cmd As SqlCommand = ConnectionManager.CreateReportCommand(ctx.Connection, "[rpt].[CustomerAgedBalanceList]")

            ' user inputs as comma separated list of customer ids
            ' to be processed as table valued parameter in stored proc.
            cmd.Parameters.AddTableParameter("@CustomerId", Me.Customers)
            ' Each list filter is passed exactly as stored, so the default "-2" reaches the
            ' procedure unchanged alongside any real id lists.
            cmd.Parameters.AddTableParameter("@GroupId", Me.Groups)
            cmd.Parameters.AddTableParameter("@SortCodeId", Me.SortCodes)
            cmd.Parameters.AddTableParameter("@TerritoryId", Me.Territories)
            cmd.Parameters.AddTableParameter("@IndustryId", Me.Industries)
            cmd.Parameters.AddTableParameter("@TradingTermsId", Me.TradingTerms)

            ' user inputs
            cmd.Parameters.AddWithValue("@TransactionDate", TransactionDate)
            ' `AddWithValue` takes the enum's underlying integer, so `Age2AndOver` goes to the
            ' procedure as 4.
            cmd.Parameters.AddWithValue("@AgeBalance", AgeBalance)

            ' `@OverriddenTradingTermId` is added only when the override is on. With it off, the
            ' procedure receives no such parameter at all, rather than a 0.
            If Me.OverrideTradingTerms Then
               cmd.Parameters.AddWithValue("@OverriddenTradingTermId", Me.OverriddenTradingTerm)
            End If

            ' The three names label the tables of the returned `DataSet`.
            Return LoadDataSet(cmd, "Company", "Customer", "Transaction")

         End Using

      End Using

   End Function

End Class
End Namespace
