Imports System.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Creditors.Enquiry
Imports Calvefen.Vision.Platform.Creditors.MassUpdate
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Core.Enumerations

Public Class CreditorsTests

    ''' <summary>
    ''' A suggested order line read the way the suggest-orders procedure returns it.
    ''' </summary>
    Private Shared Function SuggestLine(id As Integer, code As String, description As String, supplierCode As String, Optional setUp As Action(Of DataRow) = Nothing) As PurchaseOrderLineSuggest
        Dim table As New DataTable
        For Each name In {"Id", "ProductId", "UnitOfMeasureId", "LocationId", "DaysToDeliver", "SupplierUnitOfMeasureId"}
            table.Columns.Add(name, GetType(Integer))
        Next
        For Each name In {"ProductCode", "ProductDescription", "GroupCode", "GroupDescription", "SortCodeCode", "SortCodeDescription",
                          "StockReplenishmentOption", "SupplierProductCode", "LocationCode", "LocationDescription"}
            table.Columns.Add(name, GetType(String))
        Next
        For Each name In {"HasPriorityOrder", "HasSpecialPrices", "Selected"}
            table.Columns.Add(name, GetType(Boolean))
        Next
        For Each name In {"UnitOfMeasureFactor", "SupplierUnitOfMeasureFactor", "SupplierUnitOfMeasureQuantity", "SupplierUnitOfMeasureMinimumQuantity",
                          "ReorderLevel", "MaximumLevel", "QuantityOnHand", "CustomerOrders", "SupplierOrders", "SalesHistory", "MovementHistory",
                          "ForceReorder", "SuggestOrder", "StockPerMonth", "StockFactor", "UnitPrice", "SupplierSellRate", "SuggestedUnitPrice",
                          "QuantityToOrder", "UnitCostExclusive"}
            table.Columns.Add(name, GetType(Decimal))
        Next
        Dim row = table.NewRow()
        For Each column As DataColumn In table.Columns
            row(column) = If(column.DataType Is GetType(String), CObj(""), If(column.DataType Is GetType(Boolean), CObj(False), CObj(0)))
        Next
        row("Id") = id
        row("ProductCode") = code
        row("ProductDescription") = description
        row("SupplierProductCode") = supplierCode
        row("UnitOfMeasureFactor") = 1D
        row("SupplierSellRate") = 1D
        If setUp IsNot Nothing Then setUp(row)
        table.Rows.Add(row)
        Using reader As New ExtendedSafeDataReader(table.CreateDataReader())
            reader.Read()
            Return Csla.DataPortal.FetchChild(Of PurchaseOrderLineSuggest)(reader)
        End Using
    End Function

    <Fact>
    Public Sub SuggestedLinesAreFoundByCodeDescriptionOrSupplierCodeIgnoringCase()
        Dim list = Csla.DataPortal.CreateChild(Of PurchaseOrderLineSuggestList)()
        Dim bolt = SuggestLine(1, "BOLT-10", "Hex bolt", "")
        Dim nut = SuggestLine(2, "NUT-10", "Hex nut", "ACME-77")
        list.Add(bolt)
        list.Add(nut)

        Assert.True(list.HasSearchText("hex"))
        Assert.Same(nut, list.SearchTextRecord("acme-7"))
        Assert.Same(bolt, list.SearchTextRecord("Bolt"))
        Assert.False(list.HasSearchText("washer"))
        Assert.Null(list.SearchTextRecord("washer"))
    End Sub

    <Fact>
    Public Sub NegativeCustomerOrdersAddNoMonthsOfStock()
        Dim line = SuggestLine(1, "BOLT-10", "Hex bolt", "", Sub(row)
                                                                  row("StockReplenishmentOption") = "Standard"
                                                                  row("StockPerMonth") = 10D
                                                                  row("CustomerOrders") = -30D
                                                              End Sub)
        Assert.Equal(0D, line.MonthsOfStockFactor)
    End Sub

    <Fact>
    Public Sub SupplierMassUpdateChecksTextLengthAndNonNumericValue()
        Dim wizard = SupplierMassUpdateWizard.GetObject()
        wizard.PropertyToChange = "PromptPaymentText"
        wizard.ValueToChange = New String("x"c, 51)
        Assert.Equal("The field Prompt Payment Text cannot exceed 50 characters", wizard.BrokenRulesCollection.GetFirstBrokenRule("ValueToChange")?.Description)
        wizard.PropertyToChange = "CreditLimit"
        Assert.Equal(0, wizard.ValueToChange)
        Assert.Null(wizard.BrokenRulesCollection.GetFirstBrokenRule("ValueToChange"))
    End Sub

    <Fact>
    Public Sub SavedPurchaseLineWithoutDeliveryDateHasNoDeliveryDate()
        Dim columns = "TransactionNumber HeaderId CreatedOn CreatedBy LastModifiedOn LastModifiedBy Reference TransactionDate TransactionType LineId LineNo " &
            "AccountId AccountCode AccountDescription Description AnalysisCodeId AnalysisCodeCode AnalysisCodeDescription ProjectId ProjectCode " &
            "ProjectDescription Quantity UnitCostExclusive Cost Total UnitCostInclusive DiscountPercentage DiscountAmount TaxCodeId TaxCodeCode " &
            "TaxCodeDescription Tax DeliveryDate Notes SourceDocumentId SourceDocumentType SourceDocumentNumber SourceLineId LocationCode " &
            "LocationDescription SourceOrderId SourceOrderLineId"
        Dim undated = Csla.DataPortal.FetchChild(Of PurchaseSavedTransactionLineInfo)(JobCostingTests.Row(columns, "TransactionType", CInt(TransactionType.Cashbook)))
        Dim dated = Csla.DataPortal.FetchChild(Of PurchaseSavedTransactionLineInfo)(JobCostingTests.Row(columns, "TransactionType", CInt(TransactionType.Cashbook),
                                                                                                        "DeliveryDate", #3/1/2024#))
        Assert.Null(undated.DeliveryDate)
        Assert.Equal(#3/1/2024#, dated.DeliveryDate.Value)
    End Sub

End Class
