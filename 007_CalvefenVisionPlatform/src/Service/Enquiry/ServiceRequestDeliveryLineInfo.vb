' Builds read-only enquiry lines for four delivery-style transaction types (purchase delivery,
' purchase return, sales delivery and sales return) from one row of an extended safe data reader.
' GetObject checks the type and passes the reader to the CSLA data portal's FetchChild, which
' creates an instance and calls Child_Fetch on it. Child_Fetch records the type and then runs one
' of four loaders. Each loader maps its own table's column names onto the shared header and line
' properties inherited from the base class. The return loaders negate quantities and money
' amounts, so a return shows as negative next to a delivery. The reader must already sit on a row
' that has every column the chosen loader reads.
Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Service.Enquiry

    ''' <summary>
    ''' Serializable lets the data portal carry the object between its client and server sides. The
    ''' class passes its own type as the generic argument of the base line class, so base members
    ''' typed by that argument work with this class.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ServiceRequestDeliveryLineInfo
        Inherits ServiceRequestTransactionLineInfo(Of ServiceRequestDeliveryLineInfo)

#Region " Factory Method "

        ''' <summary>
        ''' Friend scope keeps the factory inside the assembly. Any transaction type other than the
        ''' four listed throws InvalidOperationException before the data portal is called, so no
        ''' object comes back with only its defaults loaded.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As Data.ExtendedSafeDataReader, ByVal LineTransactionType As Enumerations.TransactionType) As ServiceRequestDeliveryLineInfo
            ' This list of accepted types must stay in step with the dispatch in Child_Fetch. A
            ' type added here but not there would produce a line whose header and line fields were
            ' never loaded.
            If LineTransactionType = Enumerations.TransactionType.PurchaseDelivery OrElse _
                LineTransactionType = Enumerations.TransactionType.PurchaseReturn OrElse _
                LineTransactionType = Enumerations.TransactionType.SalesDelivery OrElse _
                LineTransactionType = Enumerations.TransactionType.SalesReturn Then
                ' FetchChild finds the private Child_Fetch whose parameters match (reader,
                ' transaction type) and calls it on a new child instance. Changing that method's
                ' signature breaks this call at run time, not at compile time.
                Return DataPortal.FetchChild(Of ServiceRequestDeliveryLineInfo)(edr, LineTransactionType)
            Else
                Throw New InvalidOperationException("Invalid Transaction Type")
            End If
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The data portal calls this method through FetchChild. Overloads shows that it sits
        ''' beside other Child_Fetch members from the base class. It chooses a loader by the type
        ''' recorded in the step below.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader, ByVal LineTransactionType As Enumerations.TransactionType)

            ' The type must be stored before the checks below, because each check reads it back
            ' through the TransactionType property. Without this step no loader would run and
            ' every field would keep its default.
            LoadProperty(_TransactionTypeProperty, LineTransactionType)

            ' These are separate If statements rather than ElseIf. Only one of them matches,
            ' because each loader sets TransactionType back to the same value that chose it, so
            ' later checks still see that type and skip.
            If Me.TransactionType = Enumerations.TransactionType.PurchaseDelivery Then Me.FetchPurchaseDelivery(edr)

            If Me.TransactionType = Enumerations.TransactionType.PurchaseReturn Then Me.FetchPurchaseReturn(edr)

            If Me.TransactionType = Enumerations.TransactionType.SalesDelivery Then Me.FetchSalesDelivery(edr)

            If Me.TransactionType = Enumerations.TransactionType.SalesReturn Then Me.FetchSalesReturn(edr)

        End Sub

        ''' <summary>
        ''' Loads a purchase delivery row. The party is always a supplier, cost columns fill the
        ''' shared unit cost and price properties, and every amount keeps the sign stored in the
        ''' row.
        ''' </summary>
        Private Sub FetchPurchaseDelivery(ByVal edr As Data.ExtendedSafeDataReader)

            'Header Information

            Me.LoadProperty(_TransactionTypeProperty, Enumerations.TransactionType.PurchaseDelivery)
            ' The header id comes from the delivery header column, while the line's own Id is
            ' loaded further down from the line id column. A single row therefore carries both
            ' header and line data, so the line stands alone in an enquiry.
            Me.LoadProperty(_TransactionIdProperty, edr.GetInteger("PurchaseDeliveryId"))
            Me.LoadProperty(_TransactionNumberProperty, edr.GetString("PurchaseDeliveryNumber"))
            Me.LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            Me.LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            ' The party object type is set as a fixed value, not read from the row. That tells
            ' consumers the party id, code and name that follow refer to a supplier.
            Me.LoadProperty(_PartyObjectTypeProperty, Enumerations.ObjectType.Supplier)
            Me.LoadProperty(_PartyProperty, edr.GetInteger("SupplierId"))
            Me.LoadProperty(_PartyCodeProperty, edr.GetString("SupplierCode"))
            Me.LoadProperty(_PartyDescriptionProperty, edr.GetString("SupplierName"))
            Me.LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            Me.LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            Me.LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            Me.LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

            'Line Information

            Me.LoadProperty(_IdProperty, edr.GetInteger("PurchaseDeliveryLineId"))
            Me.LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            Me.LoadProperty(_NotesProperty, edr.GetString("Notes"))
            Me.LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            ' Only the two delivery loaders read a delivery date, and it is nullable. The return
            ' loaders never set DeliveryDate, so on return lines it keeps its default.
            Me.LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            ' The delivered quantity is stored as it is in the row. Compare the return loaders,
            ' which negate the returned quantity.
            Me.LoadProperty(_QuantityProperty, edr.GetDecimal("QuantityDeliver"))
            ' The purchase cost columns fill the UnitCost properties. The sales loaders put their
            ' charge columns into these same properties, so consumers read one set of fields for
            ' both directions.
            Me.LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCost"))
            Me.LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitCostIncl"))
            Me.LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Cost"))
            Me.LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            Me.LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount"))
            Me.LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))
            ' Total is read as a nullable decimal, so a row with no total leaves the property
            ' empty rather than zero.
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
            Me.LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
            ' These fields link the line back to the order line it was raised from. They are
            ' loaded the same way in all four loaders.
            Me.LoadProperty(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))
            Me.LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))
            Me.LoadProperty(_SourceOrderNumberProperty, edr.GetString("SourceOrderNumber"))
            Me.LoadProperty(_SourceOrderReferenceProperty, edr.GetString("SourceOrderReference"))
            Me.LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))

        End Sub

        ''' <summary>
        ''' Loads a purchase return row. The mapping matches the purchase delivery loader, except
        ''' that it reads the return id columns, has no delivery date, and negates the amounts.
        ''' </summary>
        Private Sub FetchPurchaseReturn(ByVal edr As Data.ExtendedSafeDataReader)

            'Header Information

            Me.LoadProperty(_TransactionTypeProperty, Enumerations.TransactionType.PurchaseReturn)
            Me.LoadProperty(_TransactionIdProperty, edr.GetInteger("PurchaseReturnId"))
            Me.LoadProperty(_TransactionNumberProperty, edr.GetString("PurchaseReturnNumber"))
            Me.LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            Me.LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            Me.LoadProperty(_PartyObjectTypeProperty, Enumerations.ObjectType.Supplier)
            Me.LoadProperty(_PartyProperty, edr.GetInteger("SupplierId"))
            Me.LoadProperty(_PartyCodeProperty, edr.GetString("SupplierCode"))
            Me.LoadProperty(_PartyDescriptionProperty, edr.GetString("SupplierName"))
            Me.LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            Me.LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            Me.LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            Me.LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

            'Line Information

            Me.LoadProperty(_IdProperty, edr.GetInteger("PurchaseReturnLineId"))
            Me.LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            Me.LoadProperty(_NotesProperty, edr.GetString("Notes"))
            Me.LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            ' Negating the quantity makes returns offset deliveries when lines are added up. For
            ' example, a stored QuantityReturn of 5 loads as -5.
            Me.LoadProperty(_QuantityProperty, -edr.GetDecimal("QuantityReturn"))
            ' Unit cost and discount percentage are not negated, so signs stay consistent. For
            ' example, -5 units at a unit cost of 24 gives the loaded extended price of -120.
            Me.LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCost"))
            Me.LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitCostIncl"))
            ' Cost, discount and tax are all negated like the quantity. For example, a stored Cost
            ' of 120 loads as -120.
            Me.LoadProperty(_ExtendedPriceProperty, -edr.GetDecimal("Cost"))
            Me.LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            Me.LoadProperty(_DiscountAmountProperty, -edr.GetDecimal("Discount"))
            Me.LoadProperty(_TaxProperty, -edr.GetDecimal("Tax"))
            ' Multiplying by -1 uses Visual Basic's lifted nullable arithmetic. A null Total stays
            ' null, while a stored 130 loads as -130.
            Me.LoadProperty(_TotalProperty, -1 * edr.GetNullableDecimal("Total"))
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
        ''' Loads a sales delivery row. The party is a customer, the charge columns fill the shared
        ''' cost properties, a sales representative is added, and amounts keep their stored sign.
        ''' </summary>
        Private Sub FetchSalesDelivery(ByVal edr As Data.ExtendedSafeDataReader)

            'Header Information

            Me.LoadProperty(_TransactionTypeProperty, Enumerations.TransactionType.SalesDelivery)
            Me.LoadProperty(_TransactionIdProperty, edr.GetInteger("SalesDeliveryId"))
            Me.LoadProperty(_TransactionNumberProperty, edr.GetString("SalesDeliveryNumber"))
            Me.LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            Me.LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            ' The party object type is fixed as Customer, so the party fields below describe the
            ' customer rather than a supplier.
            Me.LoadProperty(_PartyObjectTypeProperty, Enumerations.ObjectType.Customer)
            Me.LoadProperty(_PartyProperty, edr.GetInteger("CustomerId"))
            ' The party id comes from CustomerId, but the code and name come from the delivery
            ' customer columns. These three party fields are therefore read from two different
            ' column groups.
            Me.LoadProperty(_PartyCodeProperty, edr.GetString("DeliveryCustomerCode"))
            Me.LoadProperty(_PartyDescriptionProperty, edr.GetString("DeliveryCustomerName"))
            Me.LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            Me.LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            Me.LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            Me.LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

            'Line Information

            Me.LoadProperty(_IdProperty, edr.GetInteger("SalesDeliveryLineId"))
            Me.LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            Me.LoadProperty(_NotesProperty, edr.GetString("Notes"))
            Me.LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            Me.LoadProperty(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            Me.LoadProperty(_QuantityProperty, edr.GetDecimal("QuantityDeliver"))
            ' The sales charge columns fill the UnitCost properties, matching how the purchase
            ' loaders fill them from cost columns.
            Me.LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCharge"))
            Me.LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitChargeIncl"))
            Me.LoadProperty(_ExtendedPriceProperty, edr.GetDecimal("Charge"))
            Me.LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            Me.LoadProperty(_DiscountAmountProperty, edr.GetDecimal("Discount"))
            Me.LoadProperty(_TaxProperty, edr.GetDecimal("Tax"))
            ' A nullable Total stays null here as well, and sales deliveries keep its stored sign.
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
            ' Only the two sales loaders set the sales representative fields. On purchase lines
            ' these fields keep their defaults.
            Me.LoadProperty(_SalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
            Me.LoadProperty(_SalesRepresentativeCodeProperty, edr.GetString("SalesRepresentativeCode"))
            Me.LoadProperty(_SalesRepresentativeDescriptionProperty, edr.GetString("SalesRepresentativeName"))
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
        ''' Loads a sales return row. The mapping matches the sales delivery loader, except that it
        ''' reads the return id columns, has no delivery date, and negates the amounts.
        ''' </summary>
        Private Sub FetchSalesReturn(ByVal edr As Data.ExtendedSafeDataReader)

            'Header Information

            Me.LoadProperty(_TransactionTypeProperty, Enumerations.TransactionType.SalesReturn)
            Me.LoadProperty(_TransactionIdProperty, edr.GetInteger("SalesReturnId"))
            Me.LoadProperty(_TransactionNumberProperty, edr.GetString("SalesReturnNumber"))
            Me.LoadProperty(_TransactionDateProperty, edr.GetDateTime("TransactionDate"))
            Me.LoadProperty(_ReferenceProperty, edr.GetString("Reference"))
            Me.LoadProperty(_PartyObjectTypeProperty, Enumerations.ObjectType.Customer)
            Me.LoadProperty(_PartyProperty, edr.GetInteger("CustomerId"))
            Me.LoadProperty(_PartyCodeProperty, edr.GetString("DeliveryCustomerCode"))
            Me.LoadProperty(_PartyDescriptionProperty, edr.GetString("DeliveryCustomerName"))
            Me.LoadProperty(_CreatedByProperty, edr.GetString("CreatedBy"))
            Me.LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            Me.LoadProperty(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            Me.LoadProperty(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

            'Line Information

            Me.LoadProperty(_IdProperty, edr.GetInteger("SalesReturnLineId"))
            Me.LoadProperty(_LineNumberProperty, edr.GetInteger("LineNo"))
            Me.LoadProperty(_NotesProperty, edr.GetString("Notes"))
            Me.LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            ' The returned quantity is negated so that sales returns offset sales deliveries. For
            ' example, a stored 3 loads as -3.
            Me.LoadProperty(_QuantityProperty, -edr.GetDecimal("QuantityReturn"))
            Me.LoadProperty(_UnitCostExclusiveProperty, edr.GetDecimal("UnitCharge"))
            Me.LoadProperty(_UnitCostInclusiveProperty, edr.GetDecimal("UnitChargeIncl"))
            ' The charge is negated while the unit charge stays positive. For example, -3 units at
            ' a unit charge of 10 gives a loaded charge of -30.
            Me.LoadProperty(_ExtendedPriceProperty, -edr.GetDecimal("Charge"))
            Me.LoadProperty(_DiscountPercentageProperty, edr.GetDecimal("DiscountPercentage"))
            ' Discount and tax are negated like the charge, but the discount percentage is not, so
            ' the percentage reads the same on deliveries and returns.
            Me.LoadProperty(_DiscountAmountProperty, -edr.GetDecimal("Discount"))
            Me.LoadProperty(_TaxProperty, -edr.GetDecimal("Tax"))
            ' As in the purchase return loader, -1 times a null Total gives null, and any stored
            ' value loads with its sign flipped.
            Me.LoadProperty(_TotalProperty, -1 * edr.GetNullableDecimal("Total"))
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
            Me.LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))
            Me.LoadProperty(_SourceOrderIdProperty, edr.GetInteger("SourceOrderId"))
            Me.LoadProperty(_SourceOrderLineIdProperty, edr.GetInteger("SourceOrderLineId"))
            Me.LoadProperty(_SourceOrderNumberProperty, edr.GetString("SourceOrderNumber"))
            Me.LoadProperty(_SourceOrderReferenceProperty, edr.GetString("SourceOrderReference"))
            ' The audit number is the last column read. Every loader reads it, so each row must
            ' include an AuditNo column.
            Me.LoadProperty(_AuditNoProperty, edr.GetString("AuditNo"))

        End Sub

#End Region

    End Class

End Namespace
