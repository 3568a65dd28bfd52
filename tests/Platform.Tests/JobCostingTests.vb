Imports System.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.JobCosting.Enquiry
Imports Calvefen.Vision.Platform.JobCosting.MassUpdate

Public Class JobCostingTests

    ' One row holding every named column (DBNull unless given), positioned for a Child_Fetch.
    Friend Shared Function Row(columns As String, ParamArray values() As Object) As ExtendedSafeDataReader
        Dim table As New DataTable
        For Each name In columns.Split(" "c)
            table.Columns.Add(name, GetType(Object))
        Next
        Dim data = table.NewRow()
        For i = 0 To values.Length - 1 Step 2
            data(CStr(values(i))) = values(i + 1)
        Next
        table.Rows.Add(data)
        Dim reader As New ExtendedSafeDataReader(table.CreateDataReader())
        reader.Read()
        Return reader
    End Function

    <Fact>
    Public Sub JobDeliveryLineGoesOutNegativeAndShowsInTheViewerAsItsLine()
        Dim columns = "SalesDeliveryLineId QuantityDeliver UnitCharge Charge Total LineNo Description TaxCodeId DeliveryDate DiscountPercentage Discount " &
            "UnitChargeIncl AnalysisCodeId ProjectId ProjectCode ProjectDescription AnalysisCodeCode AnalysisCodeDescription SalesRepresentativeCode " &
            "SalesRepresentativeName TaxCodeCode TaxCodeDescription UnitOfMeasureCode UnitOfMeasureDescription Notes Tax SalesRepresentativeId SourceOrderId " &
            "SourceOrderLineId SalesOrderNumber SalesOrderReference SalesDeliveryId SalesDeliveryNumber TransactionDate OrderCustomerId OrderCustomerCode " &
            "OrderCustomerName CreatedBy CreatedOn LastModifiedBy LastModifiedOn Reference AuditNo HasDocument"
        Dim line = Csla.DataPortal.FetchChild(Of DeliveryLineInfo)(Row(columns, "SalesDeliveryLineId", 11, "SalesDeliveryId", 4, "QuantityDeliver", 5D,
                                                                       "UnitCharge", 10D, "Charge", 50D, "Total", 60D), TransactionType.SalesDelivery)
        Assert.Equal(-5D, line.Quantity)
        Assert.Equal(-50D, line.ExtendedPrice)
        Assert.Equal(-60D, line.Total)

        Dim viewer As ITransactionLineViewerInfo = line
        Assert.Equal(11, viewer.TransactionLineId)
        Assert.Equal(4, viewer.TransactionId)
        Assert.Equal(TransactionType.SalesDelivery, viewer.TransactionType)
        Assert.Equal("Sales Delivery", viewer.TransactionTypeName)
    End Sub

    <Fact>
    Public Sub JobReturnLineNamesTheCustomerItShows()
        Dim columns = "SalesReturnLineId QuantityReturn UnitCharge Charge Total LineNo Description TaxCodeId DiscountPercentage Discount UnitChargeIncl " &
            "AnalysisCodeId ProjectId Tax SalesRepresentativeId SourceOrderId SourceOrderLineId ProjectCode ProjectDescription AnalysisCodeCode " &
            "AnalysisCodeDescription SalesRepresentativeCode SalesRepresentativeName TaxCodeCode TaxCodeDescription UnitOfMeasureCode " &
            "UnitOfMeasureDescription Notes SalesOrderNumber SalesOrderReference SalesReturnId SalesReturnNumber TransactionDate CustomerId " &
            "OrderCustomerId OrderCustomerCode OrderCustomerName CreatedBy CreatedOn LastModifiedBy LastModifiedOn Reference AuditNo HasDocument"
        Dim line = Csla.DataPortal.FetchChild(Of DeliveryLineInfo)(Row(columns, "SalesReturnLineId", 12, "CustomerId", 5, "OrderCustomerId", 9,
                                                                       "OrderCustomerCode", "ACME"), TransactionType.SalesReturn)
        Assert.Equal(9, line.PartyId)
        Assert.Equal("ACME", line.PartyCode)
    End Sub

    <Fact>
    Public Sub CostHistoryLineNamesItsParentSourceType()
        Dim columns = "TransactionId TransactionDate Reference TransactionType TransactionTypeId ExternalReference Description SourceId Cost Charge " &
            "CostOffset OrderId AuditNo LedgerType PartyId PartyName PartyCode ParentSourceTransactionTypeId ParentSourceId"
        Dim line = Csla.DataPortal.FetchChild(Of TransactionLineInfo)(Row(columns, "TransactionId", 4, "TransactionTypeId", CInt(TransactionType.JobCost),
                                                                          "LedgerType", 0, "ParentSourceTransactionTypeId", CInt(TransactionType.SalesInvoice)),
                                                                      0D, 0D, 0D)
        Assert.Equal("Sales Invoice", line.ParentSourceTransactionType)
    End Sub

    <Fact>
    Public Sub MassUpdateJobRowKeepsItsActiveState()
        Dim columns = "JobId Code Description JobGroupId SortCodeId PriorityId StatusId TaxCodeId LabourMarkUp MaterialMarkUp PurchaseMarkUp " &
            "SubContractMarkUp EquipmentMarkUp IsActive"
        Dim job = Csla.DataPortal.FetchChild(Of JobSourceDetail)(Row(columns, "JobId", 3, "Code", "J3", "IsActive", True))
        Assert.True(job.Active)
    End Sub

End Class
