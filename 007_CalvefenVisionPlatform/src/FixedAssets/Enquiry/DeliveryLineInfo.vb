Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace FixedAssets.Enquiry
''' <summary>
''' Loads one read-only purchase delivery or purchase return line from the current row of a data
''' reader into the shared transaction-line shape of its base class. Child_Fetch records the
''' transaction type and then passes the reader to FetchDelivery or FetchReturn, chosen by that
''' type. Each helper reads the header columns first, then the line columns, from the same row. The
''' two helpers read mostly the same aliases. Returns read their own Id, number and quantity
''' columns, negate their amount totals and never load DeliveryDate.
''' </summary>
<Serializable()>
Public Class DeliveryLineInfo
    Inherits FixedAssetTransactionLineInfo(Of DeliveryLineInfo)


#Region " Data Access "

    ''' <summary>
    ''' fetchType decides which set of columns is read. Any other type loads only the type and
    ''' leaves every other property unset.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal fetchType As TransactionType)

        ' Both helpers load this same value again, so calling either one directly still leaves the
        ' type matching the columns it read.
        LoadProperty(_TransactionTypeProperty, fetchType)

        ' These are two independent If blocks rather than ElseIf. A single value can match at most
        ' one of them, so each row runs at most one helper.
        If fetchType = TransactionType.PurchaseDelivery Then
            Me.FetchDelivery(edr)
        End If

        If fetchType = TransactionType.PurchaseReturn Then
            Me.FetchReturn(edr)
        End If

    End Sub

    ''' <summary>
    ''' Reads header and line values from one joined row, so the reader must already be positioned
    ''' on a current row when this is called.
    ''' </summary>
    Private Overloads Sub FetchDelivery(ByVal edr As ExtendedSafeDataReader)

        LoadProperty(_TransactionTypeProperty, TransactionType.PurchaseDelivery)

        ' Header columns of the delivery. Every line row carries them, so lines from one delivery
        ' repeat the same values.
        LoadProperty(_TransactionIdProperty, edr.GetInteger("PurchaseDeliveryId"))
        LoadProperty(_TransactionNumberProperty, edr.GetString("PurchaseDeliveryNumber"))
        LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
        LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
        ' The generic Party properties hold the supplier: its Id, code and name.
        LoadProperty(_PartyProperty, edr.GetInteger("SupplierId"))
        LoadProperty(_PartyCodeProperty, edr.GetString("SupplierCode"))
        LoadProperty(_PartyDescriptionProperty, edr.GetString("SupplierName"))
        LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
        LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
        LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
        LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
        LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))


        ' Line-level columns start here.
        LoadProperty(_IdProperty, edr.GetInteger("PurchaseDeliveryLineId"))
        LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
        LoadProperty(_NotesProperty, edr.GetString("Notes"))
        LoadProperty(_DescriptionProperty, edr.GetString("Description"))
        ' The date is nullable here. Return rows have no delivery date, so it stays unset for
        ' them.
        LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
        ' The delivered quantity keeps its stored sign. FetchReturn negates the matching value.
        LoadProperty(_QuantityProperty, edr.GetDecimal("QuantityDeliver"))
        LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCost"))
        LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitCostIncl"))
        ' ExtendedPrice comes from the Cost column, and the discount columns follow it.
        LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Cost"))
        LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
        LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount"))
        LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))
        LoadProperty(_TotalProperty, edr.GetDecimal("Total"))
        ' Analysis code, project and tax code each load an Id plus a code and a description from
        ' joined columns.
        LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
        LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
        LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
        LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
        LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
        LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))
        LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
        LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
        LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
        ' The source order Id and line Id tie this line back to the purchase order line it came
        ' from.
        LoadProperty(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))
        LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))
        ' The source order number and reference come from the purchase order columns.
        LoadProperty(_SourceOrderNumberProperty, edr.GetString("PurchaseOrderNumber"))
        LoadProperty(_SourceOrderReferenceProperty, edr.GetString("PurchaseOrderReference"))


    End Sub

    ''' <summary>
    ''' Fills the same properties as FetchDelivery from a return row, except DeliveryDate, which is
    ''' never loaded here.
    ''' </summary>
    Private Overloads Sub FetchReturn(ByVal edr As ExtendedSafeDataReader)

        LoadProperty(_TransactionTypeProperty, TransactionType.PurchaseReturn)
        ' Return header columns use the same aliases as deliveries, apart from the Id and number.
        LoadProperty(_TransactionIdProperty, edr.GetInteger("PurchaseReturnId"))
        LoadProperty(_TransactionNumberProperty, edr.GetString("PurchaseReturnNumber"))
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

        ' The line key comes from the return line column, so Id values from deliveries and returns
        ' can coincide in one list.
        LoadProperty(_IdProperty, edr.GetInteger("PurchaseReturnLineId"))
        LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
        LoadProperty(_NotesProperty, edr.GetString("Notes"))
        LoadProperty(_DescriptionProperty, edr.GetString("Description"))
        ' Return amounts are negated so they net against deliveries. For example, a returned
        ' quantity of 5 shows as -5 and a Cost of 100 shows as -100.
        LoadProperty(_QuantityProperty, edr.GetDecimal("QuantityReturn") * -1D)
        ' Unit costs and the discount percentage keep their sign because they are rates, not
        ' totals.
        LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCost"))
        LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitCostIncl"))
        ' Multiplying by -1D keeps decimal arithmetic, and a zero value stays zero. For example,
        ' Discount 10, Tax 13.5 and Total 103.5 load as -10, -13.5 and -103.5.
        LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Cost") * -1D)
        LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
        LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount") * -1D)
        LoadProperty(_TaxProperty, edr.GetDecimal("Tax") * -1D)
        LoadProperty(_TotalProperty, edr.GetDecimal("Total") * -1D)
        ' Reference data such as analysis code, project and tax code is loaded unchanged, with the
        ' same aliases used for deliveries.
        LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
        LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
        LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
        LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
        LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
        LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))
        LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
        LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
        LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
        ' Source order columns use the purchase order aliases, as in FetchDelivery, so a return
        ' links to its order the same way a delivery does.
        LoadProperty(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))
        LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))
        LoadProperty(_SourceOrderNumberProperty, edr.GetString("PurchaseOrderNumber"))
        LoadProperty(_SourceOrderReferenceProperty, edr.GetString("PurchaseOrderReference"))


    End Sub

#End Region

End Class
End Namespace
