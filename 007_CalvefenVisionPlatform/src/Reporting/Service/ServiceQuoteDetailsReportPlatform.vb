' Holds the parameters for a service quote details report and fetches its data from the stored
' procedure [rpt].[ServiceQuoteDetails]. Every parameter is a CSLA managed property registered
' once as a shared PropertyInfo. Its ReportParameter attribute gives the editor control, the
' category, the position and, for ID filters, a SQL template that turns the chosen IDs into a
' comma list of codes. The constructor loads the defaults and runs the rules once, and GetReport
' creates instances through the base GetObject. The date range is tied to PeriodChoice:
' CanWriteProperty locks StartDate and EndDate unless the choice is Custom, and the financial date
' range rules call UpdatePeriodChoice when the dates or the period change. GetReportData sends the
' filters and dates to the procedure and loads three named tables.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Reporting.Service
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Namespace Reporting.Service

    <Serializable()> _
    Public Class ServiceQuoteDetailsReportPlatform
        Inherits ReportingBusinessBase(Of ServiceQuoteDetailsReportPlatform)
        Implements IDateRange

        ''' <summary>
        ''' Grouping choices shown in the sorting category; None is 0 and is the constructor
        ''' default.
        ''' </summary>
        Public Enum ServiceQuoteDetailsReportGroupBy
            None = 0
            ServiceItem = 1
            Customer = 2
        End Enum

        ''' <summary>
        ''' Sort choices start at 1, so none of them is the zero value of the enum.
        ''' </summary>
        Public Enum ServiceQuoteDetailsReportSortBy
            ServiceItemCode = 1
            ServiceItemDescription = 2
            CustomerCode = 3
            CustomerName = 4
        End Enum


#Region " Business Methods "


#Region " Business Properties And Methods "

#Region " Properties "

        ''' <summary>
        ''' Sort field shown first in the sorting category (position 0); the constructor sets it to
        ''' CustomerCode.
        ''' </summary>
        Private Shared ReadOnly _SortByProperty As PropertyInfo(Of ServiceQuoteDetailsReportSortBy) = RegisterProperty(Of ServiceQuoteDetailsReportSortBy)(Function(c) c.SortBy)
        <Required()> _
            <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ServiceQuoteDetailsReportSortBy), 0, "")>
        Public Property SortBy() As ServiceQuoteDetailsReportSortBy
            Get
                Return GetProperty(_SortByProperty)
            End Get
            Set(ByVal Value As ServiceQuoteDetailsReportSortBy)
                SetProperty(_SortByProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _GroupByProperty As PropertyInfo(Of ServiceQuoteDetailsReportGroupBy) = RegisterProperty(Of ServiceQuoteDetailsReportGroupBy)(Function(c) c.GroupBy)
        <Required()> _
            <ReportParameter("Calvefen.Vision.WinUI.Controls.EnumerationLookUpEdit", ParameterControlCategory.Sorting, GetType(ServiceQuoteDetailsReportGroupBy), 1, "")>
        Public Property GroupBy() As ServiceQuoteDetailsReportGroupBy
            Get
                Return GetProperty(_GroupByProperty)
            End Get
            Set(ByVal Value As ServiceQuoteDetailsReportGroupBy)
                SetProperty(_GroupByProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' The financial period choice that drives the date range; CanWriteProperty and the date
        ''' range rules both read it.
        ''' </summary>
        Private Shared ReadOnly _PeriodChoiceProperty As PropertyInfo(Of FinancialPeriodAndDateChoice) = RegisterProperty(Of FinancialPeriodAndDateChoice)(Function(c) c.PeriodChoice)
        Public Property PeriodChoice() As FinancialPeriodAndDateChoice Implements IDateRange.PeriodChoice
            Get
                Return GetProperty(_PeriodChoiceProperty)
            End Get
            Set(ByVal Value As FinancialPeriodAndDateChoice)
                SetProperty(_PeriodChoiceProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Writable through CanWriteProperty only while PeriodChoice is Custom; otherwise the
        ''' period rules set it.
        ''' </summary>
        Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
        Public Property StartDate() As Date Implements IDateRange.StartDate
            Get
                Return GetProperty(_StartDateProperty)
            End Get
            Set(ByVal Value As Date)
                SetProperty(_StartDateProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)
        Public Property EndDate() As Date Implements IDateRange.EndDate
            Get
                Return GetProperty(_EndDateProperty)
            End Get
            Set(ByVal Value As Date)
                SetProperty(_EndDateProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Holds service request IDs as one string. The attribute's SQL puts that string into an IN
        ''' list in place of {0} and joins the matching request numbers with commas for display. The
        ''' constructor starts it at "-2".
        ''' </summary>
        Private Shared ReadOnly _ServiceRequestProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceRequest, "ServiceRequest")
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceRequestCheckedComboBoxEdit", ParameterControlCategory.Filtering, 3, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [ServiceRequestNumber] FROM [sv].[ServiceRequest] WHERE [ServiceRequestId] IN ({0});SELECT @Output")>
        Public Property ServiceRequest() As String
            Get
                Return GetProperty(_ServiceRequestProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_ServiceRequestProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Service item ID list; its display SQL joins the matching item codes and it also starts
        ''' at "-2".
        ''' </summary>
        Private Shared ReadOnly _ServiceItemProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItem, "ServiceItem")
        <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.ServiceItemCheckedComboBoxEdit", ParameterControlCategory.Filtering, 4, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [sv].[ServiceItem] WHERE [ServiceItemId] IN ({0});SELECT @Output")>
        Public Property ServiceItem() As String
            Get
                Return GetProperty(_ServiceItemProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_ServiceItemProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Customer, "Customer")
        ''' <summary>
        ''' Customer ID list; marked Required, and the constructor starts it at "-2" like the other
        ''' filters.
        ''' </summary>
        <Required()> _
            <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.CustomerCheckedComboBoxEdit", ParameterControlCategory.Filtering, 5, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [Code] FROM [dr].[Customer] WHERE [CustomerId] IN ({0});SELECT @Output")>
        Public Property Customer() As String
            Get
                Return GetProperty(_CustomerProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_CustomerProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _StatusProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Status)
        ''' <summary>
        ''' Status ID list whose editor gets its choices from the ServiceQuoteStatus enumeration;
        ''' the display SQL looks the names up in [core].[ServiceQuoteStatus].
        ''' </summary>
        <Required()> _
            <ReportParameter("Calvefen.Vision.WinUI.Reporting.Controls.EnumerationCheckedComboBoxEdit", ParameterControlCategory.Filtering, GetType(ServiceQuoteStatus), 6, "DECLARE @Output NVARCHAR(255) SELECT @Output = COALESCE(@Output +',', '') + [ServiceQuoteStatus] FROM [core].[ServiceQuoteStatus] WHERE [ServiceQuoteStatusId] IN ({0});SELECT @Output")>
        Public Property Status() As String
            Get
                Return GetProperty(_StatusProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_StatusProperty, Value)
            End Set
        End Property

        Private Shared ReadOnly _ShowTransactionLinesProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ShowTransactionLines)
        <Required()> _
            <ReportParameter("DevExpress.XtraEditors.CheckEdit", ParameterControlCategory.Filtering, 7, "")>
        Public Property ShowTransactionLines() As Boolean
            Get
                Return GetProperty(_ShowTransactionLinesProperty)
            End Get
            Set(ByVal Value As Boolean)
                SetProperty(_ShowTransactionLinesProperty, Value)
            End Set
        End Property
#End Region

#Region " Methods "

        ''' <summary>
        ''' Can the specified property's value be written by the current user?
        ''' </summary>
        ''' <param name="propertyName">The name of the property to check.</param>
        ''' <returns>A value indicating whether the current user
        ''' can write the specified property's value.</returns>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' While IsSerialized is set, every property is writable, so the period check below
            ' does not block values being put back in.
            If Me.IsSerialized Then Return True
            ' Locks both dates unless the period is Custom. With the default CurrentPeriod, a
            ' write to StartDate is refused and the rules set the dates instead.
            If (propertyName = _StartDateProperty.Name OrElse propertyName = _EndDateProperty.Name) AndAlso (Me.PeriodChoice <> FinancialPeriodAndDateChoice.Custom) Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Add business rules to the object.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' Base rules are added first, then the financial date range rules, which link
            ' StartDate, EndDate and PeriodChoice and use UpdatePeriodChoice as their handler.
            MyBase.AddBusinessRules()
            ' Add new rules.
            CommonRules.AddFinancialDateRangeRules(Of ServiceQuoteDetailsReportPlatform)(ValidationRules, _StartDateProperty, _EndDateProperty, _PeriodChoiceProperty, New Csla.Validation.RuleHandler(Of ServiceQuoteDetailsReportPlatform, Csla.Validation.RuleArgs)(AddressOf UpdatePeriodChoice))
        End Sub
        ''' <summary>
        ''' Rule handler that runs the shared FinancialPeriodAndDateChoiceChange logic and returns
        ''' its result as the rule outcome. BypassPropertyChecks is in force for the call, so its
        ''' writes skip the property checks, including the Custom-only lock in CanWriteProperty.
        ''' </summary>
        Private Shared Function UpdatePeriodChoice(ByVal target As ServiceQuoteDetailsReportPlatform, ByVal e As Csla.Validation.RuleArgs) As Boolean
            Using (target.BypassPropertyChecks)
                Return CommonRules.FinancialPeriodAndDateChoiceChange(target, e)
            End Using
        End Function

#End Region

#End Region

#Region " Factory Methods "


        ''' <summary>
        ''' LoadProperty sets each default without running rules or write checks, so the dates can
        ''' be loaded even though PeriodChoice is not Custom. CheckRules then runs once against the
        ''' full set of defaults. StartDate is the user's system date moved back one month with
        ''' AddMonths, and EndDate is the system date itself.
        ''' </summary>
        Public Sub New()
            LoadProperty(_SortByProperty, ServiceQuoteDetailsReportSortBy.CustomerCode)
            LoadProperty(_GroupByProperty, ServiceQuoteDetailsReportGroupBy.None)
            LoadProperty(_PeriodChoiceProperty, FinancialPeriodAndDateChoice.CurrentPeriod)
            LoadProperty(_StartDateProperty, UserDefaultManager.GetManager.CM.SystemDate.AddMonths(-1))
            LoadProperty(_EndDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_ServiceRequestProperty, "-2")
            LoadProperty(_ServiceItemProperty, "-2")
            LoadProperty(_CustomerProperty, "-2")
            LoadProperty(_StatusProperty, "-2")
            LoadProperty(_ShowTransactionLinesProperty, True)
            ValidationRules.CheckRules()
        End Sub

        ''' <summary>
        ''' Passes the report title and the caller's template name to the base GetObject, which
        ''' supplies the instance.
        ''' </summary>
        Public Shared Function GetReport(ByVal defaultTemplate As String) As ServiceQuoteDetailsReportPlatform
            Return ReportingBusinessBase(Of ServiceQuoteDetailsReportPlatform).GetObject("Service Quote Details", defaultTemplate)
        End Function

#End Region

#End Region

#Region " Report Methods "
        Public Overrides Function GetReportData() As DataSet
            ' The company manager and the command are both in Using blocks, so they are disposed
            ' once the data set is loaded or an error is raised.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmdGet = ConnectionManager.CreateReportCommand(cm.Connection, "[rpt].[ServiceQuoteDetails]")

                    ' Each ID list string goes in as a table parameter through the
                    ' AddTableParameter extension, while the dates and the flag are plain values.
                    ' Parameters are matched by name, so the order they are added in does not
                    ' matter.
                    cmdGet.Parameters.AddTableParameter("@ServiceRequestId", Me.ServiceRequest)
                    cmdGet.Parameters.AddTableParameter("@ServiceItemId", Me.ServiceItem)
                    cmdGet.Parameters.AddTableParameter("@CustomerId", Me.Customer)
                    cmdGet.Parameters.AddTableParameter("@StatusId", Me.Status)
                    cmdGet.Parameters.AddWithValue("@EndDate", Me.EndDate)
                    cmdGet.Parameters.AddWithValue("@StartDate", Me.StartDate)
                    cmdGet.Parameters.AddWithValue("@ShowTransactionLines", Me.ShowTransactionLines)

                    ' Names the loaded tables Company, ServiceQuote and ServiceQuoteLineTable in
                    ' the order the procedure's results are expected to arrive.
                    Return LoadDataSet(cmdGet, New String() {"Company", "ServiceQuote", "ServiceQuoteLineTable"})
                End Using
            End Using
        End Function
#End Region



    End Class

End Namespace
