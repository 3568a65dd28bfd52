' Builds one delivery or return line for a service model's transaction history from a reader row.
' GetObject accepts only the four delivery and return transaction types, then hands the reader and
' type to Child_Fetch. Child_Fetch fills the properties inherited from
' ServiceModelTransactionLineInfo: the transaction header, party, audit fields, line detail,
' amounts, analysis, project, tax and source order.
Imports Csla

Namespace Service.Enquiry

    <Serializable()> _
    Public NotInheritable Class ServiceModelDeliveryLineInfo
        Inherits ServiceModelTransactionLineInfo(Of ServiceModelDeliveryLineInfo)

#Region " Properties "

#End Region

#Region " Business Methods "

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Shadows replaces the base factory with one that also takes the transaction type. The row's
    ''' own columns carry no type, so the caller must say which kind of line it is reading.
    ''' </summary>
    Friend Shared Shadows Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal LineTransactionType As Core.Enumerations.TransactionType) As ServiceModelDeliveryLineInfo
        ' Only purchase and sales deliveries and returns pass. For example, a sales order line
        ' type reaches the Throw, and no fetch happens.
        If Not (LineTransactionType = Core.Enumerations.TransactionType.PurchaseDelivery OrElse _
          LineTransactionType = Core.Enumerations.TransactionType.PurchaseReturn OrElse _
          LineTransactionType = Core.Enumerations.TransactionType.SalesDelivery OrElse _
          LineTransactionType = Core.Enumerations.TransactionType.SalesReturn) Then

            Throw New InvalidOperationException("Invalid Transaction Type")
        End If

        Return DataPortal.FetchChild(Of ServiceModelDeliveryLineInfo)(edr, LineTransactionType)
    End Function

    ''' <summary>
    ''' Load a ServiceModelDeliveryLine
    ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal LineTransactionType As Core.Enumerations.TransactionType)
            With edr
                ' The transaction type comes from the argument, not the reader, so the value
                ' checked in GetObject is the one stored.
                LoadProperty(_TransactionTypeProperty, LineTransactionType)
                LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))
                LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                ' TransactionDate is read as nullable, but CreatedOn and LastModifiedOn are not,
                ' so those two columns must hold values.
                LoadProperty(_TransactionDateProperty, .GetNullableDateTime("TransactionDate"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_PartyObjectTypeProperty, .GetEnum(Of Core.Enumerations.ObjectType)("PartyType"))
                LoadProperty(_PartyProperty, .GetInteger("PartyId"))
                LoadProperty(_PartyCodeProperty, .GetString("PartyCode"))
                ' Party and line columns map to differently named properties: PartyName loads
                ' PartyDescription, LineId loads Id, and LineNo loads LineNumber.
                LoadProperty(_PartyDescriptionProperty, .GetString("PartyName"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))


                LoadProperty(_IdProperty, .GetInteger("LineId"))
                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))

                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))

                LoadProperty(_QuantityProperty, .GetNullableDecimal("Quantity"))
                ' Amount columns are renamed too: UnitPrice and UnitPriceIncl load the exclusive
                ' and inclusive unit costs, Price loads ExtendedPrice, and Discount loads
                ' DiscountAmount. All of them keep database nulls as Nothing.
                LoadProperty(_UnitCostExclusiveProperty, .GetNullableDecimal("UnitPrice"))
                LoadProperty(_UnitCostInclusiveProperty, .GetNullableDecimal("UnitPriceIncl"))
                LoadProperty(_ExtendedPriceProperty, .GetNullableDecimal("Price"))
                LoadProperty(_DiscountPercentageProperty, .GetNullableDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetNullableDecimal("Discount"))
                LoadProperty(_TaxProperty, .GetNullableDecimal("Tax"))
                LoadProperty(_TotalProperty, .GetNullableDecimal("Total"))

                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                LoadProperty(_AnalysisCodeCodeProperty, .GetString("AnalysisCodeCode"))
                LoadProperty(_AnalysisCodeDescriptionProperty, .GetString("AnalysisCodeDescription"))

                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))

                LoadProperty(_TaxCodeProperty, .GetInteger("TaxCodeId"))
                LoadProperty(_TaxCodeCodeProperty, .GetString("TaxCodeCode"))
                LoadProperty(_TaxCodeDescriptionProperty, .GetString("TaxCodeDescription"))

                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

                LoadProperty(_SourceOrderIdProperty, .GetInteger("SourceOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SourceOrderLineId"))
                LoadProperty(_SourceOrderNumberProperty, .GetString("SourceOrderNumber"))
                LoadProperty(_SourceOrderReferenceProperty, .GetString("SourceOrderReference"))

                LoadProperty(_AuditNoProperty, .GetString("AuditNo"))
            End With
        End Sub

#End Region

  End Class
End Namespace
