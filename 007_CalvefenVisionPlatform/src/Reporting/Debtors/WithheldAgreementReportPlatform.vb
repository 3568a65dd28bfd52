' Gathers the data for a report of customer withheld agreements over a date range. Its properties
' each carry a ReportParameter attribute naming an editing control and category. The constructor
' loads defaults and runs the validation rules, and the financial date range rules registered in
' AddBusinessRules tie StartDate and EndDate to PeriodChoice. CanWriteProperty keeps the dates
' read-only unless the choice is Custom. GetReportData passes the customer filters, tax flag and
' dates to [rpt].[CustomerWithheldAgreement] and loads three named tables.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager

Namespace Reporting.Debtors

<Serializable()> _
Public Class WithheldAgreementReportPlatform : Inherits ReportingBusinessBase(Of WithheldAgreementReportPlatform) : Implements IDateRange

#Region " Enumerations "

    Public Enum WithheldAgreementReportSortBy
        Code = 1
        Name = 2
    End Enum

    Public Enum WithheldAgreementReportGroupBy
        None = 0
        SortCode = 1
        GroupCode = 2
    End Enum

    Public Enum WithheldAgreementType
        Voluntary = 1
        Withholding = 2
    End Enum

#End Region

    ''' <summary>
    ''' Each PropertyInfo is the key that GetProperty, SetProperty and LoadProperty use for its
    ''' field. CanWriteProperty also compares against the Name of the start and end date infos.
    ''' </summary>
    Private Shared ReadOnly _SortByProperty As PropertyInfo(Of WithheldAgreementReportSortBy) = RegisterProperty(Of WithheldAgreementReportSortBy)(Function(c) c.SortBy)
    Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of WithheldAgreementReportGroupBy) = RegisterProperty(Of WithheldAgreementReportGroupBy)(Function(c) c.GroupBy)
    Private Shared ReadOnly _AgreementTypeProperty As PropertyInfo(Of WithheldAgreementType) = RegisterProperty(Of WithheldAgreementType)(Function(c) c.AgreementType)
    Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)


    Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customer)
    Private Shared ReadOnly _CustomerSortCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerSortCode)
    ''' <summary>
    ''' Only this registration passes a friendly name, so CSLA shows "Customer Group" in place of
    ''' the property name, for example in rule messages.
    ''' </summary>
    Private Shared ReadOnly _CustomerGroupIdProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerGroupId, "Customer Group")
    Private Shared ReadOnly _CustomerWithTaxNumberOnlyProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CustomerWithTaxNumberOnly)

    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(WithheldAgreementReportSortBy), 0)> _
    Public Property SortBy() As WithheldAgreementReportSortBy
        Get
            Return GetProperty(_SortByProperty)
        End Get
        Set(ByVal value As WithheldAgreementReportSortBy)
            SetProperty(_SortByProperty, value)
        End Set
    End Property

    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(WithheldAgreementReportGroupBy), 1)> _
    Public Property GroupBy() As WithheldAgreementReportGroupBy
        Get
            Return GetProperty(_GroupByProperty)
        End Get
        Set(ByVal value As WithheldAgreementReportGroupBy)
            SetProperty(_GroupByProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The constructor loads Voluntary, so the property never starts at 0, a value with no named
    ''' member in WithheldAgreementType.
    ''' </summary>
    <Required()> _
    <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(WithheldAgreementType), 2)> _
    Public Property AgreementType() As WithheldAgreementType
        Get
            Return GetProperty(_AgreementTypeProperty)
        End Get
        Set(ByVal value As WithheldAgreementType)
            SetProperty(_AgreementTypeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' PeriodChoice, StartDate and EndDate implement IDateRange, and the dates can be written
    ''' directly only while PeriodChoice is Custom.
    ''' </summary>
    Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
        Get
            Return GetProperty(_PeriodChoiceProperty)
        End Get
        Set(ByVal value As FinancialPeriodAndDateChoice)
            SetProperty(_PeriodChoiceProperty, value)
        End Set
    End Property

    Public Property StartDate() As Date Implements IDateRange.StartDate
        Get
            Return GetProperty(_StartDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_StartDateProperty, value)
        End Set
    End Property

    Public Property EndDate() As Date Implements IDateRange.EndDate
        Get
            Return GetProperty(_EndDateProperty)
        End Get
        Set(ByVal value As Date)
            SetProperty(_EndDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' With {0} replaced by a comma-separated id list, the attribute's query joins the matching
    ''' [Code] values with commas. For example, customers coded A and B give "A,B". COALESCE keeps a
    ''' comma off the front of the first code, and the result is bounded by NVARCHAR(255).
    ''' </summary>
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")> _
    Public Property Customer As String
        Get
            Return GetProperty(Of String)(_CustomerProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(Of String)(_CustomerProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Uses the same code-joining query as Customer, run against [cm].[SortCode].
    ''' </summary>
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerSortCodeCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [cm].[SortCode] WHERE [SortCodeId] IN ({0});SELECT @Output")> _
    Public Property CustomerSortCode As String
        Get
            Return GetProperty(Of String)(_CustomerSortCodeProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(Of String)(_CustomerSortCodeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Uses the same code-joining query, run against [dr].[CustomerGroup].
    ''' </summary>
    <ReportRequired()> _
    <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerGroupCheckedComboBoxEdit", ParameterControlCategory.Filtering, 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[CustomerGroup] WHERE [CustomerGroupId] IN ({0});SELECT @Output")> _
    Public Property CustomerGroupId As String
        Get
            Return GetProperty(Of String)(_CustomerGroupIdProperty)
        End Get
        Set(ByVal value As String)
            SetProperty(Of String)(_CustomerGroupIdProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The constructor defaults this to True, and it reaches the procedure as a Boolean value.
    ''' </summary>
    <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 7)> _
    Public Property CustomerWithTaxNumberOnly() As Boolean
        Get
            Return GetProperty(_CustomerWithTaxNumberOnlyProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_CustomerWithTaxNumberOnlyProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Do not allow write of start and end dates if the period choice is not custom.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

        ' Returns True at once while IsSerialized is set, ahead of the date restriction.
        If Me.IsSerialized Then Return True

        ' StartDate and EndDate are writable only under the Custom choice. For example, with
        ' CurrentPeriod, the constructor's default, both return False here. Every other property
        ' falls through to the base check.
        If propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name Then
            If Me.PeriodChoice <> FinancialPeriodAndDateChoice.Custom Then Return False
        End If

        Return MyBase.CanWriteProperty(propertyName)

    End Function

    Protected Overrides Sub AddBusinessRules()
         MyBase.AddBusinessRules()
         Dim rules = ValidationRules

         ' Registers the shared financial date range rules over the start, end and period choice
         ' properties, with UpDatePeriodChioice supplied as the callback.
         CommonRules.AddFinancialDateRangeRules(Of WithheldAgreementReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, AddressOf UpDatePeriodChioice)
    End Sub

    Private Shared Function UpDatePeriodChioice(ByVal target As WithheldAgreementReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean

        ' BypassPropertyChecks lets FinancialPeriodAndDateChoiceChange set properties on the
        ' target without the CanWriteProperty check. That check would otherwise refuse StartDate
        ' and EndDate unless PeriodChoice is Custom. The Using block restores the checks on exit,
        ' even if the call throws.
        Using target.BypassPropertyChecks
            Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
        End Using

    End Function

    ''' <summary>
    ''' Shadows the base factory so the result is typed as this class, and passes "Withheld
    ''' Agreement" with the template to GetObject.
    ''' </summary>
    Public Shared Shadows Function GetReport(ByVal defaultTemplate As String) As WithheldAgreementReportPlatform

        Return GetObject("Withheld Agreement", defaultTemplate)

    End Function

    Public Sub New()

        ' LoadProperty stores each default without running rules or write checks. The rules run
        ' explicitly once every default is in place.
        LoadProperty(_SortByProperty, WithheldAgreementReportSortBy.Code)
        LoadProperty(_GroupByProperty, WithheldAgreementReportGroupBy.None)
        ' All three customer filters start as the string "-2", which AddTableParameter receives if
        ' the user leaves them unchanged.
        LoadProperty(_CustomerProperty, "-2")
        LoadProperty(_CustomerGroupIdProperty, "-2")
        LoadProperty(_CustomerSortCodeProperty, "-2")
        LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
        LoadProperty(_CustomerWithTaxNumberOnlyProperty, True)
        LoadProperty(_AgreementTypeProperty, WithheldAgreementType.Voluntary)

        ' Rules on PeriodChoice run first, so the date range rules tied to it act on the
        ' CurrentPeriod default. Then every rule is checked to set the object's initial validity.
        ValidationRules.CheckRules(_PeriodChoiceProperty)
        ValidationRules.CheckRules()

    End Sub

    Public Overrides Function GetReportData() As DataSet

        Using cmgr As ConnectionManager(Of SqlConnection) = GetCompanyManager(ConnectionType.Platform)
            Using cmd As SqlCommand = CreateReportCommand(cmgr.Connection, "[rpt].[CustomerWithheldAgreement]")
                ' The filter strings go through the AddTableParameter extension, while the tax
                ' flag and dates are added as plain values with AddWithValue.
                cmd.Parameters.AddTableParameter("@CustomerId", Customer)
                cmd.Parameters.AddTableParameter("@CustomerSortCodeId", CustomerSortCode)
                cmd.Parameters.AddTableParameter("@CustomerGroupId", CustomerGroupId)
                cmd.Parameters.AddWithValue("@CustomerWithTaxNumberOnly", CustomerWithTaxNumberOnly)
                ' The dates are sent as they stand, whether typed under Custom or set through the
                ' period choice rules.
                cmd.Parameters.AddWithValue("@StartDate", StartDate)
                cmd.Parameters.AddWithValue("@EndDate", EndDate)


                Return LoadDataSet(cmd, "Company", "Customer", "TransactionsTable")
            End Using
        End Using

    End Function

End Class

End Namespace
