' Fills one read-only saved transaction line from the current row of an ExtendedSafeDataReader.
' Header fields for the transaction, party and audit, and line fields for quantities, prices and
' codes, are copied into registered properties with LoadProperty. The party's object type is not
' read from the row. It is derived from the transaction type, so the reader must already sit on a
' row and TransactionType must be loaded before that choice is made.
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service.Enquiry

    <Serializable()>
    Public NotInheritable Class ServiceRequestSavedTransactionLineInfo
        Inherits ServiceRequestTransactionLineInfo(Of ServiceRequestSavedTransactionLineInfo)

        Public Sub New()

        End Sub

#Region " Data Access "

#Region " Data Access & Factory Methods "

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            ' TransactionType is loaded first because the Select Case below reads it to decide the
            ' party kind.
            LoadProperty(_TransactionTypeProperty, edr.GetEnum(Of TransactionType)("TransactionType"))
            LoadProperty(_TransactionIdProperty, edr.GetInteger("TransactionId"))
            LoadProperty(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
            LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(_PartyProperty, edr.GetInteger("PartyId"))
            LoadProperty(_PartyCodeProperty, edr.GetString("PartyCode"))
            LoadProperty(_PartyDescriptionProperty, edr.GetString("PartyName"))

            ' Purchase-side types mark the party as a supplier, so a PurchaseOrder row gives
            ' ObjectType.Supplier. Every other value, including types not named here, falls
            ' through to Customer.
            Select Case TransactionType
                Case TransactionType.PurchaseInvoice, TransactionType.PurchaseRequisition, TransactionType.PurchaseOrder, _
                     TransactionType.PurchaseReturn, TransactionType.PurchaseCredit
                    LoadProperty(_PartyObjectTypeProperty, ObjectType.Supplier)
                Case Else
                    LoadProperty(_PartyObjectTypeProperty, ObjectType.Customer)
            End Select

            LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            ' The row's LineId becomes this object's Id, while the parent transaction's id stays
            ' in TransactionId.
            LoadProperty(_IdProperty, edr.GetInteger("LineId"))
            LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            ' DeliveryDate, and Total below, are read with nullable getters, so those columns may
            ' be empty without stopping the load. The other columns use non-nullable getters.
            LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
            ' Column names differ from property names here: UnitPrice, UnitPriceIncl, Price and
            ' Discount fill the exclusive unit cost, inclusive unit cost, extended price and
            ' discount amount.
            LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitPrice"))
            LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitPriceIncl"))
            LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Price"))
            LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount"))
            LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))
            LoadProperty(_TotalProperty, edr.GetNullableDecimal("Total"))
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
        End Sub

#End Region

#End Region

    End Class

End Namespace
