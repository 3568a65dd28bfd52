Imports System.Reflection
Imports System.Xml.Linq
Imports Calvefen.Vision.Platform.Admin.Breakpoints
Imports Calvefen.Vision.Platform.Admin.Customisation
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Enquiry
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

    <Fact>
    Public Sub CashRoundingTakesAValueJustUnderAStepToThatStep()
        Dim currency = CType(Activator.CreateInstance(GetType(CurrencyDetailInfo), True), CurrencyDetailInfo)
        Dim rounding = GetType(CurrencyDetailInfo).GetField("_CashRoundingProperty", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing)
        GetType(Csla.Core.ManagedObjectBase).GetMethod("LoadProperty", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing,
                                                       {GetType(Csla.Core.IPropertyInfo), GetType(Object)}, Nothing).Invoke(currency, {rounding, 0.05D})
        Assert.Equal(12.4D, currency.GetRoundedValue(12.3999D))
        Assert.Equal(-12.4D, currency.GetRoundedValue(-12.3999D))
        Assert.Equal(12.35D, currency.GetRoundedValue(12.37D))
        Assert.Equal(12.4D, currency.GetRoundedValue(12.375D))
    End Sub

    <Fact>
    Public Sub ContractPriceRateRefusesANegativeCharge()
        Dim rate = Csla.DataPortal.FetchChild(Of ContractProductChargeRate)(JobCostingTests.Row("ContractProductChargeRateId ContractProductTypeId ProductId ContractChargeTypeId PriceScaleId ChargeRate",
            "ContractProductChargeRateId", 3, "ContractProductTypeId", 1, "ProductId", 7, "ContractChargeTypeId", 2, "PriceScaleId", 0, "ChargeRate", 10D))
        rate.ChargeRate = -5D
        Assert.Equal("Charge entered cannot be negative", rate.BrokenRulesCollection.GetFirstBrokenRule("ChargeRate").Description)
        rate.ChargeRate = 5D
        Assert.True(rate.IsValid)
    End Sub

    <Fact>
    Public Sub AutoNumberPrefixTakesADayGroup()
        Dim pattern = GetType(TransactionAutoNumber).GetProperty("Prefix").GetCustomAttributes(False).OfType(Of ComponentModel.DataAnnotations.RegularExpressionAttribute).Single()
        Assert.True(pattern.IsValid("INV{yyMMdd}-"))
        Assert.True(pattern.IsValid("INV"))
        Assert.False(pattern.IsValid("INV{"))
    End Sub

    <Fact>
    Public Sub HoursShowAsHoursAndMinutesWithTheSignAndNoSixtyMinutes()
        Assert.Equal("01:30", CommonCommands.FormatHHMM(1.5D))
        Assert.Equal("-01:15", CommonCommands.FormatHHMM(-1.25D))
        Assert.Equal("-00:30", CommonCommands.FormatHHMM(-0.5D))
        Assert.Equal("02:00", CommonCommands.FormatHHMM(1.999D))
        Assert.Equal("", CommonCommands.FormatHHMM(Nothing))
    End Sub

    <Fact>
    Public Sub ChangeLogListsOfSerializableEnquiriesSerialize()
        ' Campaign and Account enquiries hold these lists and are cloned and sent through the data portal.
        For Each listType In {GetType(Calvefen.Vision.Platform.ContactManagement.Enquiry.CampaignChangeLogInfoList),
                              GetType(Calvefen.Vision.Platform.GeneralLedger.Enquiry.ChangeLogInfoList)}
            Dim list = Activator.CreateInstance(listType, True)
            Using stream As New IO.MemoryStream
                Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                formatter.Serialize(stream, list)
                stream.Position = 0
                Assert.IsType(listType, formatter.Deserialize(stream))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub CustomisationFileLoadsItsOwnTypesAndRefusesAnyOther()
        Dim path = IO.Path.GetTempFileName()
        Try
            Dim panel = DirectCast(Activator.CreateInstance(GetType(CustomInformationPanel), True), CustomInformationPanel)
            panel.Description = "Stock on hand"
            panel.ObjectType = ObjectType.Product
            panel.DefaultLayout = {1, 2, 3}
            panel.SaveToBinaryFile(path)
            Dim imported = DirectCast(Activator.CreateInstance(GetType(CustomInformationPanel), True), CustomInformationPanel)
            imported.LoadFromBinaryFile(path)
            Assert.Equal("Stock on hand", imported.Description)
            Assert.Equal(ObjectType.Product, imported.ObjectType)
            Assert.Equal(New Byte() {1, 2, 3}, imported.DefaultLayout)

            Using stream = IO.File.Create(path)
                Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(stream, New Collections.Hashtable From {{"Description", "Stock on hand"}})
            End Using
            For Each customType In {GetType(CustomInformationPanel), GetType(CustomDashboard), GetType(CustomGrid), GetType(CustomPivot), GetType(CustomSearch), GetType(CustomEnquiry)}
                Dim target As Object = Activator.CreateInstance(customType, True)
                Assert.Throws(Of Runtime.Serialization.SerializationException)(Sub() target.LoadFromBinaryFile(path))
            Next
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub PivotAllowsExportThroughTheGridInterfaceAsItsColumnSays()
        Dim pivot = Activator.CreateInstance(GetType(Customisation.CustomPivotDetailInfo), True)
        Dim allowExport = GetType(Customisation.CustomPivotDetailInfo).GetField("_AllowExport", BindingFlags.Instance Or BindingFlags.NonPublic)
        allowExport.SetValue(pivot, True)
        Assert.True(DirectCast(pivot, Customisation.ICustomisableGridInfo).AllowExport)
        allowExport.SetValue(pivot, False)
        Assert.False(DirectCast(pivot, Customisation.ICustomisableGridInfo).AllowExport)
    End Sub

End Class
