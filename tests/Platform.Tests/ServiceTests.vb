Imports System.Data
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Service.Enquiry

Public Class ServiceTests

    ' One row of a service request's saved transaction lines, positioned for a Child_Fetch.
    Private Shared Function SavedLine(type As TransactionType, transactionId As Integer, lineId As Integer) As ExtendedSafeDataReader
        Dim table As New DataTable
        For Each name In ("TransactionType TransactionId TransactionNumber TransactionDate Reference PartyType PartyId PartyCode PartyName CreatedBy CreatedOn " &
                          "LastModifiedBy LastModifiedOn LineId LineNo Notes Description DeliveryDate Quantity UnitPrice UnitPriceIncl Price " &
                          "DiscountPercentage Discount Tax Total AnalysisCodeId AnalysisCodeCode AnalysisCodeDescription ProjectId ProjectCode " &
                          "ProjectDescription TaxCodeId TaxCodeCode TaxCodeDescription HasDocument SourceOrderId SourceOrderLineId SourceOrderNumber SourceOrderReference AuditNo").Split(" "c)
            table.Columns.Add(name, GetType(Object))
        Next
        Dim data = table.NewRow()
        data("TransactionType") = CInt(type)
        data("TransactionId") = transactionId
        data("PartyType") = CInt(ObjectType.Customer)
        data("LineId") = lineId
        table.Rows.Add(data)
        Dim reader As New ExtendedSafeDataReader(table.CreateDataReader())
        reader.Read()
        Return reader
    End Function

    <Fact>
    Public Sub SavedLinePartyIsSupplierForPurchasesAndCustomerOtherwise()
        ' As the list's GetObject(dr, type) fetches it: the line's Child_Fetch takes the reader alone.
        Dim credit = Csla.DataPortal.FetchChild(Of ServiceRequestSavedTransactionLineInfo)(SavedLine(TransactionType.PurchaseCredit, 7, 21), TransactionType.PurchaseCredit)
        Assert.Equal(ObjectType.Supplier, DirectCast(credit, IEnquiryDetail).ObjectType)

        Dim invoice = Csla.DataPortal.FetchChild(Of ServiceRequestSavedTransactionLineInfo)(SavedLine(TransactionType.SalesInvoice, 8, 22), TransactionType.SalesInvoice)
        Assert.Equal(ObjectType.Customer, DirectCast(invoice, IEnquiryDetail).ObjectType)

        ' The transaction line viewer opens the line's own transaction at that line.
        Dim viewer As ITransactionLineViewerInfo = invoice
        Assert.Equal(8, viewer.TransactionId)
        Assert.Equal(22, viewer.TransactionLineId)
        Assert.Equal(TransactionType.SalesInvoice, viewer.TransactionType)
    End Sub

    <Fact>
    Public Sub ModelDeliveryLineLoadsWhereItsBaseRegistersANameTwice()
        ' ServiceModelTransactionLineInfo registers PartyCode under two fields.
        Dim line = Csla.DataPortal.FetchChild(Of ServiceModelDeliveryLineInfo)(SavedLine(TransactionType.SalesDelivery, 7, 21), TransactionType.SalesDelivery)
        Assert.Equal(21, line.Id)
    End Sub

    <Fact>
    Public Sub ModelProductsAndBulletinsLoadTheRowTheListHasRead()
        Dim table As New DataTable
        For Each name In "ServiceModelProductId ServiceModelBulletinId Code IsActive ProductId Description ActivationDate Remarks".Split(" "c)
            table.Columns.Add(name, GetType(Object))
        Next
        table.Rows.Add(11, 21, "first", True)
        table.Rows.Add(12, 22, "second", False)
        Dim reader As New ExtendedSafeDataReader(table.CreateDataReader())
        Dim loaded As New List(Of String)
        ' Each list's loop reads the row, then hands the reader to its item.
        While reader.Read
            Dim product = Csla.DataPortal.FetchChild(Of ServiceModelProductDetailInfo)(reader)
            Dim bulletin = Csla.DataPortal.FetchChild(Of ServiceModelBulletinDetailInfo)(reader)
            loaded.Add($"{product.Id} {bulletin.Id} {product.Code}")
        End While
        Assert.Equal({"11 21 first", "12 22 second"}, loaded)
    End Sub

    <Fact>
    Public Sub ModelMeterRowLoadsItsUnitCost()
        Dim columns = "ServiceModelMeterId ServiceModelId MeterId IsActive ServiceExpiryMethodId ServiceMonths ServiceOccurrences ServiceUseTemplate " &
            "ServiceRequestTemplateId ServiceRequestTypeId ServicePriorityId ServiceStatusId ServiceAreaId ServiceDepartmentId ServiceIssue ServiceWarning " &
            "ServiceWarningLevel ServiceWarningMessage ServiceOrderReference BillingExpiryMethodId BillingMonths BillingOccurrences BillingMinimumCharge " &
            "BillingReportingUnitCost BillingCharge BillingSalesControlId BillingUseMeterChargeBreaks BillingOrderReference BillingWarning BillingWarningLevel BillingWarningMessage"
        Dim meter = Csla.DataPortal.FetchChild(Of ServiceModelMeterDetailInfo)(JobCostingTests.Row(columns, "ServiceModelMeterId", 4, "BillingReportingUnitCost", 2.5D))
        Assert.Equal(2.5D, meter.UnitCost)
    End Sub

    <Fact>
    Public Sub RowsWithoutADateHaveNoDate()
        ' The saved-line row leaves DeliveryDate empty.
        Dim delivery = Csla.DataPortal.FetchChild(Of ServiceItemDeliveryLineInfo)(SavedLine(TransactionType.SalesDelivery, 7, 21))
        Assert.Null(delivery.DeliveryDate)

        Dim bulletin = Csla.DataPortal.FetchChild(Of ServiceModelBulletinInfo)(JobCostingTests.Row("ServiceModelId Code Description IsActive ActivationDate Remarks", "ServiceModelId", 3))
        Assert.Null(bulletin.ActivationDate)
    End Sub

    <Fact>
    Public Sub ReadOnlyChargeBreakClonesAsANewLine()
        ' A break outside a meter's list is read-only, as under a meter with service usage.
        Dim line = Csla.DataPortal.CreateChild(Of ServiceItemMeterChargeBreak)()
        Dim sourceId = line.Id
        DirectCast(line, ICloneAsNew).CloneAsNew()
        Assert.True(line.IsNew)
        Assert.NotEqual(sourceId, line.Id)
    End Sub

    <Fact>
    Public Sub SchedulerServiceRequestLoadsItsGroup()
        Dim reader = JobCostingTests.Row("ServiceRequestId ServiceRequestNumber Description CustomerCode CustomerName PriorityCode PriorityDescription StatusCode StatusDescription " &
                                         "RequestTypeCode RequestTypeDescription DepartmentCode DepartmentDescription AreaCode AreaDescription GroupCode GroupDescription " &
                                         "ModelCode ModelDescription HasAppointment", "ServiceRequestId", 5, "GroupCode", "G1", "GroupDescription", "Pumps")
        Dim request = Csla.DataPortal.FetchChild(Of Calvefen.Vision.Platform.Common.SchedulerServiceRequestInfo)(reader)
        Assert.Equal("G1 (Pumps)", request.Group)
    End Sub

End Class
