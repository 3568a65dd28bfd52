Imports System.Data
Imports System.Xml.Linq
Imports Calvefen.Vision.Platform.Admin.Breakpoints
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.RENBEVIK

Public Class CommonTests

    <Fact>
    Public Sub AppointmentBreakpointRunsEveryHandlerAndKeepsTheCancel()
        Dim breakpoints = CommonLedgerBreakpoints.GetBreakpoint()
        Assert.Same(breakpoints, CommonLedgerBreakpoints.GetBreakpoint())
        Dim seen As New List(Of Object)
        Dim cancel As CommonLedgerBreakpoints.BeforeAppointmentAddedEventHandler = Sub(a, e) e.Cancel = True
        Dim record As CommonLedgerBreakpoints.BeforeAppointmentAddedEventHandler = Sub(a, e) seen.Add(a)
        AddHandler breakpoints.BeforeAppointmentAdded, cancel
        AddHandler breakpoints.BeforeAppointmentAdded, record
        Try
            Dim args As New BreakpointAppointmentCancelEventArgs(Nothing, SchedulerAppointmentType.Job, Nothing, Nothing)
            breakpoints.OnBeforeAppointmentAdded("appointment", args)
            Assert.True(args.Cancel)
            Assert.Equal("appointment", Assert.Single(seen))
        Finally
            RemoveHandler breakpoints.BeforeAppointmentAdded, cancel
            RemoveHandler breakpoints.BeforeAppointmentAdded, record
        End Try
    End Sub

    <Fact>
    Public Sub RenbevikImportFileNeedsTheCalvefenTypeAndGivesTheFirstHeadersStore()
        Dim doc = XDocument.Parse("<HOFILE TYPE=""calvefen""><HEADER STORE="" 0042 ""/><HEADER STORE=""9""/></HOFILE>")
        Assert.True(RENBEVIKHelper.IsValidCalvefenFile(doc))
        Assert.Equal("0042", RENBEVIKHelper.SiteNo(doc))
        Assert.False(RENBEVIKHelper.IsValidCalvefenFile(XDocument.Parse("<HOFILE TYPE=""OTHER""><HEADER/></HOFILE>")))
        Assert.False(RENBEVIKHelper.IsValidCalvefenFile(XDocument.Parse("<FILE TYPE=""CALVEFEN""/>")))
        Assert.Null(RENBEVIKHelper.SiteNo(XDocument.Parse("<HOFILE><HEADER/></HOFILE>")))
    End Sub

    Private Class ChangeLog
        Inherits ChangeLogInfoList(Of ChangeLog)
        Protected Overrides ReadOnly Property LogType As ChangeLogTypes
            Get
                Return ChangeLogTypes.Customer
            End Get
        End Property
        Public Sub New(ParamArray rows() As ChangeLogInfo)
            IsReadOnly = False
            For Each r In rows
                Add(r)
            Next
        End Sub
    End Class

    Private Shared Function Change(updateType As String, fieldName As String, changeTime As Date) As ChangeLogInfo
        Return Csla.DataPortal.FetchChild(Of ChangeLogInfo)(JobCostingTests.Row("TriggerType CalcOldValue CalcNewValue ParentCode ParentDescription TableName PKValue " &
            "FieldName UpdateTime TreeLevel UpdateType MachineName UserName SQLUser", "FieldName", fieldName, "UpdateTime", changeTime,
            "UpdateType", updateType, "PKValue", 7, "TreeLevel", 0, "UserName", "anna"))
    End Function

    <Fact>
    Public Sub ChangeLogCutsOnlyAnIdSuffixAndGivesEachMassUpdateItsOwnHeading()
        Assert.Equal("Customer", Change("P", "CustomerId", #1/2/2024#).Field)
        Assert.Equal("Is Paid", Change("P", "IsPaid", #1/2/2024#).Field)

        Dim log As New ChangeLog(Change("M", "Customer", #1/2/2024 9:00:00 AM#), Change("M", "Customer", #1/3/2024 9:00:00 AM#),
                                 Change("M", "Customer", #1/3/2024 9:00:00 AM#))
        Dim html = log.GetLog(ChangeLog.ChangeLogOrder.Ascending)
        Assert.Equal(2, html.Split({"changes were made"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub CashbookLineDiscountPercentageIsTheShareOfTheGrossAmount()
        Dim line = Csla.DataPortal.FetchChild(Of CashbookLineInfo)(JobCostingTests.Row("CashbookLineId LineNo Description ProjectId ProjectCode ProjectDescription " &
            "AnalysisCodeId AnalysisCodeCode AnalysisCodeDescription TransactionDate Reference GroupReference Payment Deposit ForeignPayment " &
            "ForeignDeposit Payee WithHoldingAmount ForeignWithHoldingAmount VoluntaryAmount ForeignVoluntaryAmount Tax ForeignTax DiscountAmount " &
            "ForeignDiscountAmount Cash Presented EFT ExchangeRate SystemExchangeRate ExchangeRateIsFixed TaxCode TaxCodeDescription Cheque " &
            "ChequeNumber BankAccountId BankAccountCode BankAccountDescription CashBookDescription CashbookId CashbookNumber CreatedBy CreatedOn " &
            "LastModifiedBy LastModifiedOn AuditNo HasDocument", "Payment", 40D, "ForeignPayment", 40D, "DiscountAmount", 10D))
        Assert.Equal(10D, line.DiscountAmount)
        Assert.Equal(20D, line.DiscountPercentage)
    End Sub

End Class
