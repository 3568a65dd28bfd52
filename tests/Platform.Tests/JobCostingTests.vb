Imports System.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Enquiry

Public Class JobCostingTests

    ' One row of a DataTable, positioned for a single object's Child_Fetch.
    Private Shared Function Row(ParamArray pairs() As Object) As ExtendedSafeDataReader
        Dim table As New DataTable
        For i = 0 To pairs.Length - 1 Step 2
            table.Columns.Add(CStr(pairs(i)), pairs(i + 1).GetType())
        Next
        table.Rows.Add(Enumerable.Range(0, pairs.Length \ 2).Select(Function(i) pairs(i * 2 + 1)).ToArray())
        Dim reader As New ExtendedSafeDataReader(table.CreateDataReader())
        reader.Read()
        Return reader
    End Function

    <Fact>
    Public Sub BudgetLineMarkupIsRevenueOverCostAndZeroWithoutCost()
        Dim line = Csla.DataPortal.FetchChild(Of JobBudgetLine)(Row("JobBudgetId", 5, "JobCostCentreId", 0, "CostCentreId", 0, "CostCentreCode", "", "CostCentreDescription", "",
                                                                    "JobStageId", 0, "StageId", 0, "StageCode", "", "StageDescription", "", "Cost", 200D, "Revenue", 250D))
        Assert.Equal(25D, line.MarkupPercentage)
        line.CheckRules("Revenue")
        Assert.Equal(25D, line.MarkupPercentage)

        Dim free = Csla.DataPortal.FetchChild(Of JobBudgetLine)(Row("JobBudgetId", 6, "JobCostCentreId", 0, "CostCentreId", 0, "CostCentreCode", "", "CostCentreDescription", "",
                                                                    "JobStageId", 0, "StageId", 0, "StageCode", "", "StageDescription", "", "Cost", 0D, "Revenue", 80D))
        Assert.Equal(0D, free.MarkupPercentage)
    End Sub

    <Fact>
    Public Sub JobCostLineShowsInTheViewerAsItsPostingLine()
        Dim info = Csla.DataPortal.FetchChild(Of JobCostLineInfo)(Row("SourceId", 42, "TransactionTypeId", CInt(TransactionType.JobCost), "TransactionDate", New Date(2026, 3, 1),
            "JobId", 7, "Reference", "JC1", "ExternalReference", "X", "Description", "Labour", "Quantity", 0D, "EstimatedCharge", 0D, "CostCentreCode", "", "CostCentreDescription", "",
            "StageCode", "", "StageDescription", "", "CostCategoryCode", "", "CostCategoryDescription", "", "JobLineTypeId", CInt(JobLineType.LB), "AccountId", 3, "AccountCode", "",
            "AccountDescription", "", "ProjectCode", "", "ProjectDescription", "", "BatchNo", 1, "SequenceNo", 1, "AuditNo", "", "Cost", 50D, "Notes", "", "LineNo", 2))
        Dim viewer As ITransactionLineViewerInfo = info
        Assert.Equal(42, viewer.TransactionLineId)
        Assert.Equal(42, viewer.TransactionId)
        Assert.Equal(TransactionType.JobCost, viewer.TransactionType)
        Assert.Equal("Job Cost", viewer.TransactionTypeName)
    End Sub

End Class
