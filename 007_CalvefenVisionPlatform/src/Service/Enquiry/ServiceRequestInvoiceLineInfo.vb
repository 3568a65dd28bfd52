' Builds read-only service-request enquiry lines from database rows for purchase invoices,
' purchase credits, sales invoices and sales credits. GetObject checks the transaction type and
' passes the reader and type to the CSLA data portal, which calls Child_Fetch with the same
' arguments. Child_Fetch stores the type and then routes to one of four fetch methods, each
' copying named columns from the reader's current row into properties inherited from the generic
' base. Credit lines get their quantity and money amounts negated, while unit prices and discount
' percentage keep the stored sign. Purchase lines take the supplier as the party; sales lines take
' the invoice customer as the party and also load a sales representative.
#Region " Imports "
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
#End Region

Namespace Service.Enquiry
    ''' <summary>
    ''' Serializable so CSLA can serialize the object through the data portal. The generic base is
    ''' closed over this class itself, and NotInheritable keeps that pairing from being extended.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ServiceRequestInvoiceLineInfo
        Inherits ServiceRequestTransactionLineInfo(Of ServiceRequestInvoiceLineInfo)

#Region " Business Methods "

#End Region


#Region " Child Factory Methods "

        ''' <summary>
        ''' Friend factory for use inside this assembly. It does not move the reader, so the caller
        ''' must already have it positioned on the row for this line.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal LineTransactionType As TransactionType) As ServiceRequestInvoiceLineInfo
            Select Case LineTransactionType
                ' These four cases must stay in step with the four branches in Child_Fetch. Adding
                ' a type here without a matching fetch method would produce a line with only its
                ' transaction type loaded.
                Case TransactionType.PurchaseInvoice, TransactionType.PurchaseCredit, TransactionType.SalesInvoice, TransactionType.SalesCredit
                    Return DataPortal.FetchChild(Of ServiceRequestInvoiceLineInfo)(edr, LineTransactionType)
                Case Else

                    ' Any other type fails here, before the data portal is called, so no partly
                    ' loaded object is returned.
                    Throw New InvalidOperationException("Invalid Transaction Type")
            End Select

        End Function

        ''' <summary>
        ''' The CSLA data portal invokes this by reflection with the arguments given to FetchChild,
        ''' which is why it can be Private. LoadProperty sets values directly, without the checks a
        ''' normal property setter would run.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal LineTransactionType As TransactionType)

            ' The type is loaded first because the tests below read it back through
            ' Me.TransactionType. The tests are separate If blocks, but only one can match because
            ' the property holds a single enum value.
            Me.LoadProperty(_TransactionTypeProperty, LineTransactionType)

            If Me.TransactionType = TransactionType.PurchaseInvoice Then
                Me.FetchPurchaseInvoice(edr)
            End If


            If Me.TransactionType = TransactionType.PurchaseCredit Then
                Me.FetchPurchaseCredit(edr)
            End If


            If Me.TransactionType = TransactionType.SalesInvoice Then
                Me.FetchSalesInvoice(edr)
            End If

            If Me.TransactionType = TransactionType.SalesCredit Then
                Me.FetchSalesCredit(edr)
            End If
        End Sub

        ''' <summary>
        ''' Purchase invoice: the supplier is the party, and the row's cost columns supply the price
        ''' fields. Every amount keeps the sign stored in the row.
        ''' </summary>
        Private Sub FetchPurchaseInvoice(ByVal edr As ExtendedSafeDataReader)
            ' Repeats the value Child_Fetch already loaded. This keeps the method correct if it is
            ' ever called on its own.
            Me.LoadProperty(_TransactionTypeProperty, TransactionType.PurchaseInvoice)
            Me.LoadProperty(_TransactionIdProperty, edr.GetInteger("PurchaseInvoiceId"))
            Me.LoadProperty(_TransactionNumberProperty, edr.GetString("PurchaseInvoiceNumber"))
            Me.LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            Me.LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            ' The party kind is fixed by the transaction type, not read from the row. The next
            ' three lines fill the party id, code and name from supplier columns.
            Me.LoadProperty(_PartyObjectTypeProperty, ObjectType.Supplier)
            Me.LoadProperty(_PartyProperty, edr.GetInteger("SupplierId"))
            Me.LoadProperty(_PartyCodeProperty, edr.GetString("SupplierCode"))
            Me.LoadProperty(_PartyDescriptionProperty, edr.GetString("SupplierName"))
            Me.LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            Me.LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            Me.LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            Me.LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            ' _IdProperty holds the line's own id, while _TransactionIdProperty holds the id of
            ' the invoice that owns it. Several lines of one invoice therefore share a
            ' TransactionId but have different Ids.
            Me.LoadProperty(_IdProperty, edr.GetInteger("PurchaseInvoiceLineId"))
            Me.LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            Me.LoadProperty(_NotesProperty, edr.GetString("Notes"))
            Me.LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            ' Only the invoice methods load a delivery date, and they read it as nullable. Credit
            ' lines leave this property at whatever value the base gives it.
            Me.LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            ' The invoiced quantity is stored positive, the sign credits flip.
            Me.LoadProperty(_QuantityProperty, edr.GetDecimal("QuantityInvoice"))
            ' UnitCost feeds the exclusive unit price and UnitCostIncl the inclusive one. Cost is
            ' the line's extended amount.
            Me.LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCost"))
            Me.LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitCostIncl"))
            Me.LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Cost"))
            Me.LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            Me.LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount"))
            Me.LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))
            ' Total is read as nullable, so a database null stays null rather than becoming zero.
            Me.LoadProperty(_TotalProperty, edr.GetNullableDecimal("Total"))
            Me.LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            Me.LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            Me.LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
            Me.LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            Me.LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            Me.LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))
            Me.LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            Me.LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            Me.LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
            Me.LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            Me.LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            Me.LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))

            ' These columns link the invoice line back to the order line it came from, along with
            ' a flag saying whether a document is attached.
            Me.LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
            Me.LoadProperty(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))
            Me.LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))
            Me.LoadProperty(_SourceOrderNumberProperty, edr.GetString("SourceOrderNumber"))
            Me.LoadProperty(_SourceOrderReferenceProperty, edr.GetString("SourceOrderReference"))

            Me.LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))

        End Sub
        ''' <summary>
        ''' Purchase credit: the same columns as a purchase invoice, but the line id and the
        ''' quantity column use credit names. Quantity and amounts are negated so that credits
        ''' subtract when summed with invoices.
        ''' </summary>
        Private Sub FetchPurchaseCredit(ByVal edr As ExtendedSafeDataReader)
            Me.LoadProperty(_TransactionTypeProperty, TransactionType.PurchaseCredit)
            Me.LoadProperty(_TransactionIdProperty, edr.GetInteger("PurchaseCreditId"))
            Me.LoadProperty(_TransactionNumberProperty, edr.GetString("PurchaseCreditNumber"))
            Me.LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            Me.LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            Me.LoadProperty(_PartyObjectTypeProperty, ObjectType.Supplier)
            Me.LoadProperty(_PartyProperty, edr.GetInteger("SupplierId"))
            Me.LoadProperty(_PartyCodeProperty, edr.GetString("SupplierCode"))
            Me.LoadProperty(_PartyDescriptionProperty, edr.GetString("SupplierName"))
            Me.LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            Me.LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            Me.LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            Me.LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            Me.LoadProperty(_IdProperty, edr.GetInteger("PurchaseCreditLineId"))
            Me.LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            Me.LoadProperty(_NotesProperty, edr.GetString("Notes"))
            Me.LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            ' Example: a credit of 3 units at a unit cost of 15.00 with tax of 2.25 loads Quantity
            ' -3, ExtendedPrice -45.00, Tax -2.25 and Total -47.25. UnitCost stays 15.00, so -3 ×
            ' 15.00 still gives the extended price.
            Me.LoadProperty(_QuantityProperty, -edr.GetDecimal("QuantityCredit"))
            ' Unit prices are not negated. Only the quantity carries the credit sign at unit
            ' level.
            Me.LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCost"))
            Me.LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitCostIncl"))
            Me.LoadProperty(_ExtendedPriceProperty, -edr.GetDecimal("Cost"))
            ' The discount percentage stays positive, but the discount amount below is negated
            ' along with the other money values.
            Me.LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            Me.LoadProperty(_DiscountAmountProperty, -edr.GetDecimal("Discount"))
            Me.LoadProperty(_TaxProperty, -edr.GetDecimal("Tax"))
            ' Unary minus on a nullable Decimal is lifted in Visual Basic, so a null Total stays
            ' null instead of raising an error.
            Me.LoadProperty(_TotalProperty, -edr.GetNullableDecimal("Total"))
            Me.LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            Me.LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            Me.LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
            Me.LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            Me.LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            Me.LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))
            Me.LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            Me.LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            Me.LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
            Me.LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            Me.LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            Me.LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))

            Me.LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
            Me.LoadProperty(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))
            Me.LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))
            Me.LoadProperty(_SourceOrderNumberProperty, edr.GetString("SourceOrderNumber"))
            Me.LoadProperty(_SourceOrderReferenceProperty, edr.GetString("SourceOrderReference"))

            Me.LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))
        End Sub

        ''' <summary>
        ''' Sales invoice: the party is a customer, and the selling-charge columns fill the same
        ''' price properties that purchase lines fill with cost. This method also loads the sales
        ''' representative, which purchase lines never set.
        ''' </summary>
        Private Sub FetchSalesInvoice(ByVal edr As ExtendedSafeDataReader)
            Me.LoadProperty(_TransactionTypeProperty, TransactionType.SalesInvoice)
            Me.LoadProperty(_TransactionIdProperty, edr.GetInteger("SalesInvoiceId"))
            Me.LoadProperty(_TransactionNumberProperty, edr.GetString("SalesInvoiceNumber"))
            Me.LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            Me.LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            Me.LoadProperty(_PartyObjectTypeProperty, ObjectType.Customer)
            ' The party id comes from CustomerId, but its code and name come from the
            ' invoice-customer columns. A row whose invoice customer differs from CustomerId would
            ' show the invoice customer's code and name beside that id.
            Me.LoadProperty(_PartyProperty, edr.GetInteger("CustomerId"))
            Me.LoadProperty(_PartyCodeProperty, edr.GetString("InvoiceCustomerCode"))
            Me.LoadProperty(_PartyDescriptionProperty, edr.GetString("InvoiceCustomerName"))
            Me.LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            Me.LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            Me.LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            Me.LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            Me.LoadProperty(_IdProperty, edr.GetInteger("SalesInvoiceLineId"))
            Me.LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            Me.LoadProperty(_NotesProperty, edr.GetString("Notes"))
            Me.LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            Me.LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            Me.LoadProperty(_QuantityProperty, edr.GetDecimal("QuantityInvoice"))
            ' UnitCharge and UnitChargeIncl map onto the cost-named unit price properties.
            ' Consumers therefore read one set of fields whether the line is a purchase or a sale.
            Me.LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCharge"))
            Me.LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitChargeIncl"))
            ' Charge is the sales counterpart of the purchase Cost column and becomes the extended
            ' price.
            Me.LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Charge"))
            Me.LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            Me.LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount"))
            Me.LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))
            Me.LoadProperty(_TotalProperty, edr.GetNullableDecimal("Total"))
            Me.LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            Me.LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            Me.LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
            Me.LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            Me.LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            Me.LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))
            Me.LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            Me.LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            Me.LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
            ' Sales representative id, code and name are loaded only by the two sales methods. On
            ' purchase lines these properties keep their base defaults.
            Me.LoadProperty(_SalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
            Me.LoadProperty(_SalesRepresentativeCodeProperty, edr.GetString("SalesRepresentativeCode"))
            Me.LoadProperty(_SalesRepresentativeDescriptionProperty, edr.GetString("SalesRepresentativeName"))
            Me.LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            Me.LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            Me.LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))

            ' These are the same source order and document fields as on purchase lines, read from
            ' identically named columns.
            Me.LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
            Me.LoadProperty(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))
            Me.LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))
            Me.LoadProperty(_SourceOrderNumberProperty, edr.GetString("SourceOrderNumber"))
            Me.LoadProperty(_SourceOrderReferenceProperty, edr.GetString("SourceOrderReference"))

            Me.LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))
        End Sub

        ''' <summary>
        ''' Sales credit: the customer and sales representative mapping of a sales invoice, plus the
        ''' sign flips of a purchase credit. No delivery date is read.
        ''' </summary>
        Private Sub FetchSalesCredit(ByVal edr As ExtendedSafeDataReader)
            Me.LoadProperty(_TransactionTypeProperty, TransactionType.SalesCredit)
            Me.LoadProperty(_TransactionIdProperty, edr.GetInteger("SalesCreditId"))
            Me.LoadProperty(_TransactionNumberProperty, edr.GetString("SalesCreditNumber"))
            Me.LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            Me.LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            Me.LoadProperty(_PartyObjectTypeProperty, ObjectType.Customer)
            Me.LoadProperty(_PartyProperty, edr.GetInteger("CustomerId"))
            Me.LoadProperty(_PartyCodeProperty, edr.GetString("InvoiceCustomerCode"))
            Me.LoadProperty(_PartyDescriptionProperty, edr.GetString("InvoiceCustomerName"))
            Me.LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            Me.LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            Me.LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            Me.LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            Me.LoadProperty(_IdProperty, edr.GetInteger("SalesCreditLineId"))
            Me.LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            Me.LoadProperty(_NotesProperty, edr.GetString("Notes"))
            Me.LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            ' Example: crediting 2 units at a unit charge of 40.00 loads Quantity -2 and
            ' ExtendedPrice -80.00, while UnitCostExclusive stays 40.00.
            Me.LoadProperty(_QuantityProperty, -edr.GetDecimal("QuantityCredit"))
            Me.LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCharge"))
            Me.LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitChargeIncl"))
            ' Charge, Discount, Tax and Total are all negated together, so the line's money fields
            ' keep the same relation to one another as on an invoice, just with the opposite sign.
            Me.LoadProperty(_ExtendedPriceProperty, -edr.GetDecimal("Charge"))
            Me.LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            Me.LoadProperty(_DiscountAmountProperty, -edr.GetDecimal("Discount"))
            Me.LoadProperty(_TaxProperty, -edr.GetDecimal("Tax"))
            ' As with purchase credits, a null Total stays null after negation.
            Me.LoadProperty(_TotalProperty, -edr.GetNullableDecimal("Total"))
            Me.LoadProperty(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            Me.LoadProperty(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            Me.LoadProperty(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
            Me.LoadProperty(_ProjectProperty, edr.GetInteger("ProjectId"))
            Me.LoadProperty(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            Me.LoadProperty(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))
            Me.LoadProperty(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            Me.LoadProperty(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            Me.LoadProperty(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
            Me.LoadProperty(_SalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
            Me.LoadProperty(_SalesRepresentativeCodeProperty, edr.GetString("SalesRepresentativeCode"))
            Me.LoadProperty(_SalesRepresentativeDescriptionProperty, edr.GetString("SalesRepresentativeName"))
            Me.LoadProperty(_UnitOfMeasureProperty, edr.GetInteger("UnitOfMeasureId"))
            Me.LoadProperty(_UnitOfMeasureCodeProperty, edr.GetString("UnitOfMeasureCode"))
            Me.LoadProperty(_UnitOfMeasureDescriptionProperty, edr.GetString("UnitOfMeasureDescription"))

            ' These fields are shared with the other three methods, so a change to these column
            ' names must be made in all four.
            Me.LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
            Me.LoadProperty(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))
            Me.LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))
            Me.LoadProperty(_SourceOrderNumberProperty, edr.GetString("SourceOrderNumber"))
            Me.LoadProperty(_SourceOrderReferenceProperty, edr.GetString("SourceOrderReference"))

            ' AuditNo is loaded last here, the same as in the other three fetch methods.
            Me.LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))
        End Sub

#End Region


    End Class
End Namespace
