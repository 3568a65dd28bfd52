' Holds one delivery line for a service item, filled from a single row of the delivery history
' reader. Each row carries both the transaction header fields and the line fields, so every item
' repeats its transaction's number, party and audit data.
Namespace Service.Enquiry

    <Serializable>
    Public NotInheritable Class ServiceItemDeliveryLineInfo
        Inherits ServiceItemTransactionLineInfo(Of ServiceItemDeliveryLineInfo)

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Private and named after the CSLA child data-portal convention, so it is reached during a
        ''' child fetch rather than called directly.
        ''' </summary>
        Private Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)
            LoadProperty(_TransactionTypeProperty, edr.GetEnum(Of Core.Enumerations.TransactionType)("TransactionType"))
            LoadProperty(_TransactionIdProperty, edr.GetInteger("TransactionId"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
            ' TransactionDate and DeliveryDate are nullable here. CreatedOn and LastModifiedOn use
            ' the non-nullable getter, so those columns are expected to hold values.
            LoadProperty(_TransactionDateProperty, edr.GetNullableDateTime("TransactionDate"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            ' The party's object type is read from the PartyType column into the ObjectType enum.
            LoadProperty(_PartyObjectTypeProperty, edr.GetEnum(Of Core.Enumerations.ObjectType)("PartyType"))
            LoadProperty(_PartyProperty, edr.GetInteger("PartyId"))
            LoadProperty(_PartyCodeProperty, edr.GetString("PartyCode"))
            ' Column names differ from property names in several places: PartyName feeds the party
            ' description, LineNo the line number, UnitPrice and UnitPriceIncl the exclusive and
            ' inclusive unit cost, Price the extended price and Discount the discount amount.
            LoadProperty(_PartyDescriptionProperty, edr.GetString("PartyName"))
            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

            ' Id comes from LineId, so an item's identity is its line, not its transaction;
            ' TransactionId holds the header key.
            LoadProperty(_IdProperty, edr.GetInteger("LineId"))
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            ' Quantity and every amount from here to Total are nullable, so a row may leave any of
            ' them empty.
            LoadProperty(_QuantityProperty, edr.GetNullableDecimal("Quantity"))
            LoadProperty(_UnitCostExclusiveProperty, edr.GetNullableDecimal("UnitPrice"))
            LoadProperty(_UnitCostInclusiveProperty, edr.GetNullableDecimal("UnitPriceIncl"))
            LoadProperty(_ExtendedPriceProperty, edr.GetNullableDecimal("Price"))
            LoadProperty(_DiscountPercentageProperty, edr.GetNullableDecimal("DiscountPercentage"))
            LoadProperty(_DiscountAmountProperty, edr.GetNullableDecimal("Discount"))
            LoadProperty(_TaxProperty, edr.GetNullableDecimal("Tax"))
            LoadProperty(_TotalProperty, edr.GetNullableDecimal("Total"))
            ' Analysis code, project and tax code each load as an id plus a code and a description
            ' from separate columns.
            LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
            LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))
            LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
            ' The source order fields link this delivery line back to the order line it came from.
            LoadProperty(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))
            LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))
            LoadProperty(_SourceOrderNumberProperty, edr.GetString("SourceOrderNumber"))
            LoadProperty(_SourceOrderReferenceProperty, edr.GetString("SourceOrderReference"))
            LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))
        End Sub

    End Class

End Namespace
