Imports System.ComponentModel
Imports System.Data
Imports Calvefen.Vision.Platform.Core.Data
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
        Dim boxes As New DataTable
        For Each name In {"TaxBoxId", "Code", "Description", "IsCalculationSheet", "Expression", "IsEditable", "ShowDecimal", "IsComparable", "TaxCodeActive", "AccountActive", "IsCalculatable", "CalculatedValue", "Value", "TaxPeriodId"}
            boxes.Columns.Add(name, GetType(Object))
        Next
        boxes.Rows.Add(1, "G1", "Sales", False, "", False, True, False, True, False, False, 150.25D, 150.25D, 3)
        Dim reader As New ExtendedSafeDataReader(boxes.CreateDataReader())
        reader.Read()
        Dim box = Csla.DataPortal.FetchChild(Of Calvefen.Vision.Platform.BusinessActivity.Enquiry.TaxBox)(reader)
        Assert.Equal(150.25D, box.CalculatedAmount)

        Dim assignments As New DataTable
        For Each name In {"TaxBoxAssignmentId", "AccountId", "TaxCodeId", "TaxBoxId", "TaxBoxAssignmentTypeId"}
            assignments.Columns.Add(name, GetType(Integer))
        Next
        assignments.Rows.Add(5, 12, 0, 2, 5)
        reader = New ExtendedSafeDataReader(assignments.CreateDataReader())
        reader.Read()
        Dim assignment = Csla.DataPortal.FetchChild(Of Calvefen.Vision.Platform.BusinessActivity.TaxBoxAssignmentInfo)(reader)
        Assert.Equal(12, assignment.GLAccount)
        Assert.Equal(0, assignment.TaxCode)
    End Sub

    <Fact>
    Public Sub UnbatchedReconciliationLineHasNoBatchNumber()
        Dim table As New DataTable
        For Each name In {"TransactionId", "TransactionDate", "BankAccountId", "GroupReference", "Reference", "Description", "Debit", "Credit", "TransactionTypeId", "BatchNo", "TempPresented", "Presented", "ChequeNumber"}
            table.Columns.Add(name, GetType(Object))
        Next
        table.Rows.Add(7, #3/1/2024#, 1, "", "R1", "Deposit", 10D, 0D, 1, DBNull.Value, False, False, "")
        Dim reader As New ExtendedSafeDataReader(table.CreateDataReader())
        reader.Read()
        Dim line = Csla.DataPortal.FetchChild(Of Calvefen.Vision.Platform.Cashbook.Transaction.BankReconciliationDetailLine)(reader)
        Assert.Null(line.BatchNumber)
    End Sub

    <Fact>
    Public Sub FinancialExportLinesDoubleTheQuotesInQuotedText()
        Dim table As New DataTable
        For Each name In {"Reference", "ExternalReference", "TransactionType", "AccountCode", "AlternativeCode", "TransactionDate", "Description", "Debit", "Credit"}
            table.Columns.Add(name, GetType(Object))
        Next
        table.Rows.Add("R""1", "", "", "100", "", #3/1/2024#, "12"" pipe", 5D, 0D)
        Dim reader As New ExtendedSafeDataReader(table.CreateDataReader())
        reader.Read()
        Dim info = Csla.DataPortal.FetchChild(Of Calvefen.Vision.Platform.Export.Transactions.FinancialExport.TransactionInfo)(reader)
        Dim line = New Calvefen.Vision.Platform.Export.Transactions.FinancialExport.MYOB.FinancialTransactionExportDefinition().TransactionConverter(info)
        Assert.Contains(",""R""""1"",", line)
        Assert.Contains(",""12"""" pipe"",", line)
        Assert.StartsWith("""R""""1"",", New Calvefen.Vision.Platform.Export.Transactions.FinancialExport.HandiSoft.FinancialTransactionExportDefinition().TransactionConverter(info))
    End Sub

End Class
