Imports System.ComponentModel
Imports Calvefen.Vision.Platform.GeneralLedger

Public Class LedgerTests

    <Fact>
    Public Sub EndOfMonthCarriesMonthEndsOrTheDayCappedToLaterPeriods()
        Dim periods = Csla.DataPortal.CreateChild(Of PeriodList)()
        periods.CreateNewYear(3)
        periods(0).EndDate = #4/30/2021#
        periods(1).EndDate = #7/10/2021#
        periods(2).EndDate = #2/10/2021#
        periods.ApplyEndOfMonth(0, ListSortDirection.Ascending)
        Assert.Equal(#7/31/2021#, periods(1).EndDate)
        Assert.Equal(#2/28/2021#, periods(2).EndDate)

        periods(0).EndDate = #3/30/2021#
        periods.ApplyEndOfMonth(0, ListSortDirection.Ascending)
        Assert.Equal(#7/30/2021#, periods(1).EndDate)
        Assert.Equal(#2/28/2021#, periods(2).EndDate)
    End Sub

    <Fact>
    Public Sub PeriodEndingAfterALaterPeriodIsRefused()
        Dim periods = Csla.DataPortal.CreateChild(Of PeriodList)()
        periods.CreateNewYear(2)
        ' New periods take falling ids, and a lower id must end earlier.
        periods(1).EndDate = #1/31/2021#
        periods(0).EndDate = #2/28/2021#
        Assert.True(periods(0).IsValid)
        periods(1).EndDate = #3/31/2021#
        Assert.False(periods(1).IsValid)
        Assert.Equal("This date invalidates future periods.", periods(1).BrokenRulesCollection(0).Description)
    End Sub

    <Fact>
    Public Sub SinglePeriodPermissionFromTheLastOrFirstPeriodCopiesNothing()
        Dim periods = Csla.DataPortal.CreateChild(Of PeriodList)()
        periods.CreateNewYear(2)
        periods.ApplyPermission(1, True, ListSortDirection.Ascending)
        periods.ApplyPermission(0, True, ListSortDirection.Descending)
    End Sub

    <Fact>
    Public Sub TaxRowsLoadTheirCalculatedValueAndAccountType()
        Dim box = Csla.DataPortal.FetchChild(Of Calvefen.Vision.Platform.BusinessActivity.Enquiry.TaxBox)(JobCostingTests.Row(
            "TaxBoxId Code Description IsCalculationSheet Expression IsEditable ShowDecimal IsComparable TaxCodeActive AccountActive IsCalculatable CalculatedValue Value TaxPeriodId",
            "TaxBoxId", 1, "Code", "G1", "Description", "Sales", "IsCalculationSheet", False, "Expression", "", "IsEditable", False, "ShowDecimal", True,
            "IsComparable", False, "TaxCodeActive", True, "AccountActive", False, "IsCalculatable", False, "CalculatedValue", 150.25D, "Value", 150.25D, "TaxPeriodId", 3))
        Assert.Equal(150.25D, box.CalculatedAmount)

        Dim assignment = Csla.DataPortal.FetchChild(Of Calvefen.Vision.Platform.BusinessActivity.TaxBoxAssignmentInfo)(JobCostingTests.Row(
            "TaxBoxAssignmentId AccountId TaxCodeId TaxBoxId TaxBoxAssignmentTypeId",
            "TaxBoxAssignmentId", 5, "AccountId", 12, "TaxCodeId", 0, "TaxBoxId", 2, "TaxBoxAssignmentTypeId", 5))
        Assert.Equal(12, assignment.GLAccount)
        Assert.Equal(0, assignment.TaxCode)
    End Sub

    <Fact>
    Public Sub UnbatchedReconciliationLineHasNoBatchNumber()
        Dim line = Csla.DataPortal.FetchChild(Of Calvefen.Vision.Platform.Cashbook.Transaction.BankReconciliationDetailLine)(JobCostingTests.Row(
            "TransactionId TransactionDate BankAccountId GroupReference Reference Description Debit Credit TransactionTypeId BatchNo TempPresented Presented ChequeNumber",
            "TransactionId", 7, "TransactionDate", #3/1/2024#, "BankAccountId", 1, "GroupReference", "", "Reference", "R1", "Description", "Deposit",
            "Debit", 10D, "Credit", 0D, "TransactionTypeId", 1, "TempPresented", False, "Presented", False, "ChequeNumber", ""))
        Assert.Null(line.BatchNumber)
    End Sub

    <Fact>
    Public Sub FinancialExportLinesDoubleTheQuotesInQuotedText()
        Dim info = Csla.DataPortal.FetchChild(Of Calvefen.Vision.Platform.Export.Transactions.FinancialExport.TransactionInfo)(JobCostingTests.Row(
            "Reference ExternalReference TransactionType AccountCode AlternativeCode TransactionDate Description Debit Credit",
            "Reference", "R""1", "ExternalReference", "", "TransactionType", "", "AccountCode", "100", "AlternativeCode", "",
            "TransactionDate", #3/1/2024#, "Description", "12"" pipe", "Debit", 5D, "Credit", 0D))
        Dim line = New Calvefen.Vision.Platform.Export.Transactions.FinancialExport.MYOB.FinancialTransactionExportDefinition().TransactionConverter(info)
        Assert.Contains(",""R""""1"",", line)
        Assert.Contains(",""12"""" pipe"",", line)
        Assert.StartsWith("""R""""1"",", New Calvefen.Vision.Platform.Export.Transactions.FinancialExport.HandiSoft.FinancialTransactionExportDefinition().TransactionConverter(info))
    End Sub

    <Fact>
    Public Sub DepreciationRunWithLinesNeedsTheProjectForcedAtHeaderLevel()
        Dim instance = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
        Dim statics = Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic
        Dim load = GetType(Csla.Core.ManagedObjectBase).GetMethod("LoadProperty", instance, Nothing, {GetType(Csla.Core.IPropertyInfo), GetType(Object)}, Nothing)
        Dim defaults = New Calvefen.Vision.Platform.FixedAssets.DefaultInfo
        load.Invoke(defaults, {GetType(Calvefen.Vision.Platform.FixedAssets.DefaultInfo).GetField("_ForceProjectProperty", statics).GetValue(Nothing), True})
        load.Invoke(defaults, {GetType(Calvefen.Vision.Platform.FixedAssets.DefaultInfo).GetField("_ProjectLevelProperty", statics).GetValue(Nothing), Calvefen.Vision.Platform.Core.Enumerations.TransactionLevelMethod.ByHeader})
        Dim runType = GetType(Calvefen.Vision.Platform.FixedAssets.Transaction.DepreciationRun)
        Dim run = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(runType), Calvefen.Vision.Platform.FixedAssets.Transaction.DepreciationRun)
        GetType(Calvefen.Vision.Platform.Common.DefaultManager).GetField("_FADefaults", instance).SetValue(run.Defaults, defaults)
        Dim lines = CType(Activator.CreateInstance(GetType(Calvefen.Vision.Platform.FixedAssets.Transaction.DepreciationRunLineList), True), Calvefen.Vision.Platform.FixedAssets.Transaction.DepreciationRunLineList)
        lines.Add(CType(Activator.CreateInstance(GetType(Calvefen.Vision.Platform.FixedAssets.Transaction.DepreciationRunLine), True), Calvefen.Vision.Platform.FixedAssets.Transaction.DepreciationRunLine))
        load.Invoke(run, {Calvefen.Vision.Platform.FixedAssets.Transaction.DepreciationRun._LinesProperty, lines})
        Dim args As New Csla.Validation.RuleArgs("Project")
        Assert.False(CBool(runType.GetMethod("ProjectRequired", statics).Invoke(Nothing, {run, args})))
        Assert.Equal("A project is required", args.Description)
    End Sub

End Class
