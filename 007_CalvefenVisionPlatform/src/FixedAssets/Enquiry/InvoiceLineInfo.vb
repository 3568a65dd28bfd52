' Builds one read-only line of a fixed asset's purchase history from a data reader row, covering
' either a supplier invoice line or a supplier credit line. Child_Fetch records the transaction
' type and hands the reader to FetchInvoice or FetchCredit. Those two copy the shared header,
' supplier, audit, line, cost, analysis, project, tax code and matched-order columns into the
' inherited properties. Credit lines are stored with their quantity and money amounts negated, so
' both kinds can sit in one list and be added together.
Namespace FixedAssets.Enquiry

    <Serializable()> _
    Public Class InvoiceLineInfo
        Inherits FixedAssetTransactionLineInfo(Of InvoiceLineInfo)

#Region " Factory Methods "

        ''' <summary>
        ''' Takes a reader already positioned on a row, along with the type that tells which column
        ''' layout that row has; the reader is not advanced here. Any type other than
        ''' PurchaseInvoice or PurchaseCredit leaves only the transaction type loaded and every
        ''' other property at its default.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal transactionType As Core.Enumerations.TransactionType)
            LoadProperty(_TransactionTypeProperty, transactionType)
            If transactionType = Core.Enumerations.TransactionType.PurchaseInvoice Then
                FetchInvoice(edr)
            End If

            ' The two checks exclude each other, so at most one fetch runs per row.
            If transactionType = Core.Enumerations.TransactionType.PurchaseCredit Then
                FetchCredit(edr)
            End If

        End Sub

        ''' <summary>
        ''' Reads the invoice layout: the header key and number come from the PurchaseInvoice
        ''' columns, and every amount is loaded with the sign stored in the row. Each named column
        ''' must exist in the current result set.
        ''' </summary>
        Private Sub FetchInvoice(ByVal edr As Core.Data.ExtendedSafeDataReader)

            ' The type is set here as well, so this method yields a complete invoice line on its
            ' own.
            LoadProperty(_TransactionTypeProperty, Core.Enumerations.TransactionType.PurchaseInvoice)
            LoadProperty(_TransactionIdProperty, edr.GetInteger("PurchaseInvoiceId"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("PurchaseInvoiceNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))

            LoadProperty(_PartyProperty, edr.GetInteger("SupplierId"))
            LoadProperty(_PartyCodeProperty, edr.GetString("SupplierCode"))
            LoadProperty(_PartyDescriptionProperty, edr.GetString("SupplierName"))

            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

            ' Id is the line's own key, while TransactionId above is the key of the invoice it
            ' belongs to.
            LoadProperty(_IdProperty, edr.GetInteger("PurchaseInvoiceLineId"))
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))

            ' Delivery date may be null in the row, so the nullable read is used instead of
            ' GetDateTime.
            LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))

            ' Quantity comes from the invoiced quantity column, and ExtendedPrice comes from Cost.
            LoadProperty(_QuantityProperty, edr.GetDecimal("QuantityInvoice"))
            LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCost"))
            LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitCostIncl"))
            LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Cost"))
            LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount"))
            LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))
            LoadProperty(_TotalProperty, edr.GetDecimal("Total"))

            LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))

            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))

            LoadProperty(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))        'order to which the line is matched
            LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))
            LoadProperty(_SourceOrderNumberProperty, edr.GetString("PurchaseOrderNumber"))
            LoadProperty(_SourceOrderReferenceProperty, edr.GetString("PurchaseOrderReference"))

        End Sub

        ''' <summary>
        ''' Reads the credit layout, which matches the invoice layout except for four differences:
        ''' the PurchaseCredit key, number and line id columns; the QuantityCredit column; amounts
        ''' that are negated; and no delivery date read, so this method does not set that property.
        ''' </summary>
        Private Sub FetchCredit(ByVal edr As Core.Data.ExtendedSafeDataReader)


            LoadProperty(_TransactionTypeProperty, Core.Enumerations.TransactionType.PurchaseCredit)
            LoadProperty(_TransactionIdProperty, edr.GetInteger("PurchaseCreditId"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("PurchaseCreditNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))

            LoadProperty(_PartyProperty, edr.GetInteger("SupplierId"))
            LoadProperty(_PartyCodeProperty, edr.GetString("SupplierCode"))
            LoadProperty(_PartyDescriptionProperty, edr.GetString("SupplierName"))

            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))


            LoadProperty(_IdProperty, edr.GetInteger("PurchaseCreditLineId"))
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))

            ' Quantity, extended price, discount amount, tax and total are multiplied by -1 so a
            ' credit reduces any sum; for example a row with QuantityCredit 2, Cost 100 and Total
            ' 115 loads as -2, -100 and -115.
            LoadProperty(_QuantityProperty, edr.GetDecimal("QuantityCredit") * -1)
            ' Unit costs and the discount percentage keep their stored sign, so a negated quantity
            ' times a positive unit cost still matches the negated extended price, e.g. -2 × 50 =
            ' -100.
            LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCost"))
            LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitCostIncl"))
            LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Cost") * -1)
            LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount") * -1)
            LoadProperty(_TaxProperty, edr.GetDecimal("Tax") * -1)
            LoadProperty(_TotalProperty, edr.GetDecimal("Total") * -1)

            LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))

            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))

            LoadProperty(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))        'order to which the line is matched
            LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))
            ' As for invoices, order number and reference come from the purchase order columns
            ' carried on the row.
            LoadProperty(_SourceOrderNumberProperty, edr.GetString("PurchaseOrderNumber"))
            LoadProperty(_SourceOrderReferenceProperty, edr.GetString("PurchaseOrderReference"))

        End Sub

#End Region

    End Class

End Namespace
