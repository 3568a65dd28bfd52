Imports System.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction

Public Class InventoryTests

    <Fact>
    Public Sub MaterialsGroupOnlyWhenProductLocationUnitAndLineAllMatch()
        Dim key As New ProductLocationLineKey(5, 2, 1, 40)
        Assert.True(key = New ProductLocationLineKey(5, 2, 1, 40))
        Assert.True(key <> New ProductLocationLineKey(5, 2, 1, 41))
        Assert.True(key <> New ProductLocationLineKey(5, 2, 3, 40))
        Assert.Equal(2, {key, New ProductLocationLineKey(5, 2, 1, 40), New ProductLocationLineKey(5, 3, 1, 40)}.Distinct().Count())
    End Sub

    <Fact>
    Public Sub AssemblyReplaceLineKeepsADecimalQuantity()
        Dim line = Csla.DataPortal.FetchChild(Of AssemblyReplaceWizardLine)(JobCostingTests.Row(
            "AssemblyComponentId Code Description AssemblyCode SortCodeCode SortCodeDescription GroupCode GroupDescription ComponentItemTypeId Quantity",
            "AssemblyComponentId", 3, "Quantity", 2.5D))
        Assert.Equal(2.5D, line.Quantity)
    End Sub

    <Fact>
    Public Sub LotRowWithoutUseByDateHasNoUseByDate()
        Dim lot = Csla.DataPortal.FetchChild(Of Enquiry.LotNumbersInfo)(JobCostingTests.Row(
            "LotNumber UseByDate Quantity UnitCost TransactionDate TransactionType ProductCode ProductDescription LocationCode LocationDescription " &
            "CustomerCode CustomerName SupplierCode SupplierName", "LotNumber", "L7"))
        Assert.Null(lot.UseByDate)
    End Sub

    <Fact>
    Public Sub StocktakeWizardRowAlreadyInAStocktakeLoadsUnticked()
        Dim line = Csla.DataPortal.FetchChild(Of StocktakeWizardLine)(JobCostingTests.Row(
            "ProductId Code Description SortCodeCode SortCodeDescription GroupCode GroupDescription LocationCode LocationDescription BinNo StocktakeNumber",
            "ProductId", 5, "StocktakeNumber", "ST1"))
        Assert.False(line.Include)
    End Sub

    <Fact>
    Public Sub AllocateStockFiltersOnTheProductIdsGiven()
        Dim allocate = AllocateStock.GetObject(0, New List(Of Integer) From {5, 7}, DateChoice.Custom, #1/1/2024#, #1/31/2024#, False)
        Assert.Equal("5,7", allocate.ProductId)
    End Sub

    <Fact>
    Public Sub SupplierTakingAnotherRowsPriorityShiftsThatRowAndStaysValid()
        Dim table As New DataTable
        For Each name In {"StructuredProductSupplierId", "SupplierId", "Code", "Notes", "IsBackToBackSupplier", "SupplierPriority"}
            table.Columns.Add(name, GetType(Object))
        Next
        table.Rows.Add(1, 10, "", "", False, 1)
        table.Rows.Add(2, 11, "", "", False, 2)
        Dim suppliers = Csla.DataPortal.CreateChild(Of StructuredProductSupplierList)()
        Using reader As New ExtendedSafeDataReader(table.CreateDataReader())
            While reader.Read()
                suppliers.Add(Csla.DataPortal.FetchChild(Of StructuredProductSupplier)(reader))
            End While
        End Using

        suppliers(1).SupplierPriority = 1
        Assert.Equal({2, 1}, suppliers.Select(Function(s) s.SupplierPriority))
        Assert.True(suppliers(1).IsValid)
    End Sub

End Class
