' Holds the options for the job Actual vs Budget report and loads its data for one job. Grouping,
' sorting, job and zero-record options carry ReportParameter attributes describing the editor and
' category to show for each. The currency settings form a chain: changing Currency reloads
' CurrencyDetails, which may force the valuation method to Average. The dependent-property link
' then reruns the valuation rule, which copies the matching rate into ExchangeRate.
' CanWriteProperty locks ValuationMethod for the base currency and ExchangeRate unless a custom
' rate is chosen. GetReportData sends only the job and zero-record flag to the procedure.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation

Namespace Reporting.JobCosting
''' <summary>
''' Report class for the Job Actual vs Budget Report.
''' </summary>
<Serializable()> _
Public Class ActualVsBudgetReportPlatform
    Inherits ReportingBusinessBase(Of ActualVsBudgetReportPlatform)
    Implements ICurrencyReport

#Region " Declarations "

    ''' <summary>
    ''' Choices offered for grouping report rows. The constructor defaults to CostCentre.
    ''' </summary>
    Public Enum ActualVsBudgetReportGroupBy
        None
        CostCentre
        Stage
    End Enum

    ''' <summary>
    ''' Choices for ordering rows. The constructor defaults to Code.
    ''' </summary>
    Public Enum ActualVsBudgetReportSortBy
        Code
        Name
    End Enum

#End Region

#Region " Properties "

    Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of ActualVsBudgetReportGroupBy) = RegisterProperty(Of ActualVsBudgetReportGroupBy)(Function(d) d.GroupBy)
    ''' <summary>
    ''' The attribute passes an editor type name, the Sorting category, the enum that fills the
    ''' list, and 0 as its position. The 1 on SortBy places it after this one.
    ''' </summary>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ActualVsBudgetReportGroupBy), 0, "")>
    Public Property GroupBy() As ActualVsBudgetReportGroupBy
        Get
            Return GetProperty(_GroupByProperty)
        End Get
        Set(value As ActualVsBudgetReportGroupBy)
            SetProperty(_GroupByProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SortByProperty As PropertyInfo(Of ActualVsBudgetReportSortBy) = RegisterProperty(Of ActualVsBudgetReportSortBy)(Function(d) d.SortBy)
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ActualVsBudgetReportSortBy), 1, "")>
    Public Property SortBy() As ActualVsBudgetReportSortBy
        Get
            Return GetProperty(_SortByProperty)
        End Get
        Set(value As ActualVsBudgetReportSortBy)
            SetProperty(_SortByProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _JobIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(d) d.JobId)
    ''' <summary>
    ''' The last ReportParameter argument is a SQL template whose {0} takes the selected job id(s).
    ''' It builds the text "Code (Description)" for the chosen job.
    ''' </summary>
    <Required>
    <ReportParameter("Calvefen.Vision.WinUI.Controls.JobLookUpEdit", ParameterControlCategory.Filtering, 0, "DECLARE @Output NVARCHAR(255) SELECT @Output = [Code] + ' (' + [Description] + ')' FROM [jc].[Job] WHERE [JobId] IN ({0});SELECT @Output")>
    Public Property JobId() As Integer
        Get
            Return GetProperty(_JobIdProperty)
        End Get
        Set(value As Integer)
            SetProperty(_JobIdProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _IncludeZeroRecordsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(d) d.IncludeZeroRecords)
    ''' <summary>
    ''' The ordinal 1 places this check box after the job filter, which has ordinal 0.
    ''' </summary>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 1, "")>
    Public Property IncludeZeroRecords() As Boolean
        Get
            Return GetProperty(_IncludeZeroRecordsProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_IncludeZeroRecordsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Holds a currency id, not the details object. CurrencyDetails is looked up from this value.
    ''' </summary>
    Private Shared ReadOnly _CurrencyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Currency)
    Public Property Currency() As Integer Implements ICurrencyReport.Currency
        Get
            Return GetProperty(_CurrencyProperty)
        End Get
        Set(value As Integer)
            SetProperty(_CurrencyProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of CurrencyDetailInfo) = RegisterProperty(Of CurrencyDetailInfo)(Function(c) c.CurrencyDetails)
    Private ReadOnly Property CurrencyDetails() As CurrencyDetailInfo Implements ICurrencyReport.CurrencyDetails
        Get
            ' Lazy load. The first read fetches details for the current Currency when the field
            ' has never been set. The rule below replaces the cached value whenever Currency
            ' changes, so this path only matters before that rule has run.
            If Not FieldManager.FieldExists(_CurrencyDetailsProperty) Then
                LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(Currency))
            End If
            Return GetProperty(_CurrencyDetailsProperty)
        End Get
    End Property

    Private Shared ReadOnly _ValuationMethodProperty As PropertyInfo(Of CurrencyValuationMethod) = RegisterProperty(Of CurrencyValuationMethod)(Function(c) c.ValuationMethod)
    Public Property ValuationMethod() As CurrencyValuationMethod Implements ICurrencyReport.ValuationMethod
        Get
            Return GetProperty(_ValuationMethodProperty)
        End Get
        Set(value As CurrencyValuationMethod)
            SetProperty(_ValuationMethodProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExchangeRate)
    Public Property ExchangeRate() As Decimal Implements ICurrencyReport.ExchangeRate
        Get
            Return GetProperty(_ExchangeRateProperty)
        End Get
        Set(value As Decimal)
            SetProperty(_ExchangeRateProperty, value)
        End Set
    End Property

#End Region

#Region " General Business Methods "

    ''' <summary>
    ''' Extends the base parameter set with the chosen currency id. Dictionary.Add throws if the key
    ''' already exists, so the base dictionary must not already contain "CurrencyId".
    ''' </summary>
    Public Overrides Function GetParameters() As Dictionary(Of String, Object)
        Dim parameters = MyBase.GetParameters()
        parameters.Add("CurrencyId", Currency)
        Return parameters
    End Function

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        ' While serialized, every property is reported writable, bypassing the currency checks
        ' below.
        If IsSerialized Then Return True

        Select Case propertyName
            ' Worked case: with the base currency selected, IsBaseCurrency is True and the
            ' valuation method is locked, staying at the Average that UpdateCurrencyDetails
            ' forces.
            Case _ValuationMethodProperty.Name
                Return Not CurrencyDetails.IsBaseCurrency
            ' Only a custom valuation lets the user type a rate. For Average, Buy or Sell the rate
            ' comes from UpdateExchangeRate.
            Case _ExchangeRateProperty.Name
                Return ValuationMethod = CurrencyValuationMethod.CustomExchangeRate

            Case Else
                Return MyBase.CanWriteProperty(propertyName)
        End Select
    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' The rule order matters. The Currency rule refreshes CurrencyDetails first, and the
    ''' dependency then reruns the ValuationMethod rule so the rate is taken from the new currency.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        With ValidationRules
            ' Update currency and rates on currency change
            .AddRule(AddressOf UpdateCurrencyDetails, _CurrencyProperty)
            .AddRule(AddressOf UpdateExchangeRate, _ValuationMethodProperty)
            ' Whenever Currency's rules are checked, ValuationMethod's rules are checked too.
            ' Without this link, changing currency would leave a stale exchange rate.
            .AddDependentProperty(_CurrencyProperty, _ValuationMethodProperty)
        End With
    End Sub

    Private Shared Function UpdateCurrencyDetails(target As ActualVsBudgetReportPlatform, e As RuleArgs) As Boolean
        ' Always reloads the details, replacing any value cached by the lazy getter, so the rate
        ' lookups below see the new currency.
        target.LoadProperty(_CurrencyDetailsProperty, CurrencyDetailInfo.GetObject(target.Currency))
        ' LoadProperty skips rules and authorization, so forcing Average here does not run
        ' UpdateExchangeRate by itself. The dependent-property link is what triggers it.
        If target.CurrencyDetails.IsBaseCurrency Then target.LoadProperty(_ValuationMethodProperty, CurrencyValuationMethod.Average)

        ' Returns True in every case, so this rule never marks the object invalid. It exists only
        ' for its side effects.
        Return True
    End Function

    ''' <summary>
    ''' Maps the valuation method to a rate from CurrencyDetails. For example, choosing Buy when
    ''' BuyRate is 1.25 sets ExchangeRate to 1.25.
    ''' </summary>
    Private Shared Function UpdateExchangeRate(target As ActualVsBudgetReportPlatform, e As RuleArgs) As Boolean
        Dim exchangeRate As Decimal
        Select Case target.ValuationMethod
            Case CurrencyValuationMethod.Average
                exchangeRate = target.CurrencyDetails.AverageRate
            Case CurrencyValuationMethod.Buy
                exchangeRate = target.CurrencyDetails.BuyRate
            Case CurrencyValuationMethod.Sell
                exchangeRate = target.CurrencyDetails.SellRate
            ' Any other method, such as CustomExchangeRate, leaves ExchangeRate at whatever the
            ' user entered.
            Case Else
                Return True
        End Select

        target.LoadProperty(_ExchangeRateProperty, exchangeRate)

        Return True
    End Function

#End Region

#Region " Factory Methods "

    Public Sub New()
        LoadProperty(_GroupByProperty, ActualVsBudgetReportGroupBy.CostCentre)
        LoadProperty(_SortByProperty, ActualVsBudgetReportSortBy.Code)
        LoadProperty(_IncludeZeroRecordsProperty, False)
        LoadProperty(_CurrencyProperty, CurrencyDetailInfo.GetBaseCurrency().Id)
        LoadProperty(_ValuationMethodProperty, CurrencyValuationMethod.Average)
        ' This first read of CurrencyDetails triggers the lazy load for the base currency and
        ' takes its average rate as the starting exchange rate.
        LoadProperty(_ExchangeRateProperty, CurrencyDetails.AverageRate)

        ' Runs every rule once, so the currency rules recompute CurrencyDetails and ExchangeRate
        ' and the initial broken-rule state is established.
        ValidationRules.CheckRules()
    End Sub

    Public Shared Function GetReport(ByVal defaultTemplate As String) As ActualVsBudgetReportPlatform
        Return GetObject("Actual vs Budget", defaultTemplate)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Only JobId and IncludeZeroRecords are sent to the procedure. Grouping, sorting and currency
    ''' settings are not passed in this call.
    ''' </summary>
    Public Overrides Function GetReportData() As DataSet
        Using CompanyManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ConnectionManager.CreateReportCommand(CompanyManager.Connection, "[rpt].[JobActualVsBudget]")
                cmd.Parameters.AddWithValue("@JobId", JobId)
                cmd.Parameters.AddWithValue("@IncludeZeroRecords", IncludeZeroRecords)

                ' These three names go to LoadDataSet along with the command and must match the
                ' result sets the procedure returns.
                Return LoadDataSet(cmd, {"Company", "ActualVsBudget", "Job"})
            End Using
        End Using
    End Function

#End Region

End Class
End Namespace
