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
        Dim columns = "StructuredProductSupplierId SupplierId Code Notes IsBackToBackSupplier SupplierPriority"
        Dim suppliers = Csla.DataPortal.CreateChild(Of StructuredProductSupplierList)()
        suppliers.Add(Csla.DataPortal.FetchChild(Of StructuredProductSupplier)(JobCostingTests.Row(columns, "StructuredProductSupplierId", 1, "SupplierId", 10,
            "Code", "", "Notes", "", "IsBackToBackSupplier", False, "SupplierPriority", 1)))
        suppliers.Add(Csla.DataPortal.FetchChild(Of StructuredProductSupplier)(JobCostingTests.Row(columns, "StructuredProductSupplierId", 2, "SupplierId", 11,
            "Code", "", "Notes", "", "IsBackToBackSupplier", False, "SupplierPriority", 2)))

        suppliers(1).SupplierPriority = 1
        Assert.Equal({2, 1}, suppliers.Select(Function(s) s.SupplierPriority))
        Assert.True(suppliers(1).IsValid)
    End Sub

    <Fact>
    Public Sub StructuredProductElsewhereLocationHasNoOrdersAndNeedsNoDatabase()
        Assert.Equal(0D, StructuredProductLocationDetailInfo.GetElsewhereLocation().QuantityOnSalesOrder)
    End Sub

End Class
