' Holds one purchase or sales order line linked to a service request, read-only and filled from a
' data reader row. The list class passes each row to GetObject with a transaction type. GetObject
' accepts only purchase or sales orders and asks the data portal for a child fetch, which lands in
' Child_Fetch. Child_Fetch stores the type and then picks the purchase or sales mapping, each
' reading its own column names into the shared properties of the base class. The three properties
' declared here add completion status and outstanding quantity, split into due in for purchases
' and due out for sales.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla

Namespace Service.Enquiry

    <Serializable()> _
    Public NotInheritable Class ServiceRequestOrderLineInfo
        Inherits ServiceRequestTransactionLineInfo(Of ServiceRequestOrderLineInfo)

#Region " Public Properties & Methods "

#Region " Properties "

        ''' <summary>
        ''' True when the source row's IsLineOutstanding column is zero.
        ''' </summary>
        Protected Shared ReadOnly _CompletedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Completed)
        Public ReadOnly Property Completed() As Boolean
            Get
                Return GetProperty(_CompletedProperty)
            End Get
        End Property

        ''' <summary>
        ''' Quantity still to be received on a purchase order line; sales lines always load zero.
        ''' </summary>
        Private Shared ReadOnly _DueInProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DueIn)
        Public ReadOnly Property DueIn() As Decimal
            Get
                Return GetProperty(_DueInProperty)
            End Get
        End Property

        ''' <summary>
        ''' Quantity still to be sent on a sales order line; purchase lines always load zero.
        ''' </summary>
        Private Shared ReadOnly _DueOutProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DueOut)
        Public ReadOnly Property DueOut() As Decimal
            Get
                Return GetProperty(_DueOutProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Parameterless constructor the data portal uses to create the instance before Child_Fetch
        ''' fills it.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Rejects any transaction type other than purchase or sales order with
        ''' InvalidOperationException, so invoice or credit types cannot reach the order mappings;
        ''' the reader must already be positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader, LineTransactionType As Enumerations.TransactionType) As ServiceRequestOrderLineInfo
            Dim obj As ServiceRequestOrderLineInfo
            If (LineTransactionType = Enumerations.TransactionType.PurchaseOrder) OrElse (LineTransactionType = Enumerations.TransactionType.SalesOrder) Then
                obj = DataPortal.FetchChild(Of ServiceRequestOrderLineInfo)(edr, LineTransactionType)
            Else
                Throw New InvalidOperationException("Invalid Transaction Type")
            End If
            Return obj
        End Function

#End Region

#Region " Data Access "

#Region " Fetch "

        ''' <summary>
        ''' Called by the data portal with the arguments passed to FetchChild, in the same order.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal LineTransactionType As Enumerations.TransactionType)

            ' Stored first because the checks below read it back through the TransactionType
            ' property; for the types GetObject accepts, exactly one of the two mappings runs.
            LoadProperty(_TransactionTypeProperty, LineTransactionType)

            If TransactionType = Enumerations.TransactionType.PurchaseOrder Then
                FetchPurchaseOrder(edr)
            End If

            If TransactionType = Enumerations.TransactionType.SalesOrder Then
                FetchSalesOrder(edr)
            End If

        End Sub

        ''' <summary>
        ''' Maps a purchase order line row: the party is the supplier, prices come from the cost
        ''' columns, and the line is recorded as its own source order line.
        ''' </summary>
        Private Sub FetchPurchaseOrder(edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_TransactionTypeProperty, Enumerations.TransactionType.PurchaseOrder)
                LoadProperty(_TransactionIdProperty, .GetInteger("PurchaseOrderId"))
                LoadProperty(_TransactionNumberProperty, .GetString("PurchaseOrderNumber"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_PartyObjectTypeProperty, Enumerations.ObjectType.Supplier)

                ' Supplier id, code and name fill the generic party fields so purchase and sales
                ' lines share one shape.
                LoadProperty(_PartyProperty, .GetInteger("SupplierId"))
                LoadProperty(_PartyCodeProperty, .GetString("SupplierCode"))
                LoadProperty(_PartyDescriptionProperty, .GetString("SupplierName"))

                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))

                LoadProperty(_IdProperty, .GetInteger("PurchaseOrderLineId"))
                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

                LoadProperty(_DescriptionProperty, .GetString("Description"))

                ' Delivery date and total are read as nullable; the other columns use non-nullable
                ' getters.
                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))

                LoadProperty(_QuantityProperty, .GetDecimal("QuantityOrdered"))

                ' Cost, cost including tax and extended cost fill the same price properties that
                ' the sales mapping fills from charge columns.
                LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("UnitCost"))
                LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("UnitCostIncl"))
                LoadProperty(_ExtendedPriceProperty, .GetDecimal("Cost"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))
                LoadProperty(_TaxProperty, .GetDecimal("Tax"))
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
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                ' A zero IsLineOutstanding means the line is complete; any other value leaves
                ' Completed false.
                LoadProperty(_CompletedProperty, .GetInteger("IsLineOutstanding") = 0)
                ' Outstanding quantity is ordered minus delivered plus returned, since returns
                ' reopen quantity; for 10 ordered, 7 delivered and 2 returned, DueIn is 10 - 7 + 2
                ' = 5. Nothing is ever due out on a purchase line.
                LoadProperty(_DueInProperty, .GetDecimal("QuantityOrdered") - .GetDecimal("QuantityDelivered") + .GetDecimal("QuantityReturned"))
                LoadProperty(_DueOutProperty, 0)

                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

                ' Source order ids repeat this row's own order and line ids.
                LoadProperty(_SourceOrderIdProperty, .GetInteger("PurchaseOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("PurchaseOrderLineId"))
            End With
        End Sub

        ''' <summary>
        ''' Maps a sales order line row: the party is the order customer, prices come from the
        ''' charge columns, and sales representative fields are filled, which the purchase mapping
        ''' leaves unset.
        ''' </summary>
        Private Sub FetchSalesOrder(edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_TransactionTypeProperty, Enumerations.TransactionType.SalesOrder)
                LoadProperty(_TransactionIdProperty, .GetInteger("SalesOrderId"))
                LoadProperty(_TransactionNumberProperty, .GetString("SalesOrderNumber"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_PartyObjectTypeProperty, Enumerations.ObjectType.Customer)

                LoadProperty(_PartyObjectTypeProperty, Enumerations.ObjectType.Customer)
                LoadProperty(_PartyProperty, .GetInteger("CustomerId"))
                ' Customer code and name come from the OrderCustomer columns, not plain customer
                ' columns.
                LoadProperty(_PartyCodeProperty, .GetString("OrderCustomerCode"))
                LoadProperty(_PartyDescriptionProperty, .GetString("OrderCustomerName"))

                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))

                LoadProperty(_IdProperty, .GetInteger("SalesOrderLineId"))
                LoadProperty(_LineNumberProperty, .GetInteger("LineNo"))
                LoadProperty(_NotesProperty, .GetString("Notes"))

                LoadProperty(_DescriptionProperty, .GetString("Description"))

                LoadProperty(_DeliveryDateProperty, .GetNullableDateTime("DeliveryDate"))

                LoadProperty(_QuantityProperty, .GetDecimal("QuantityOrdered"))

                ' Charge columns fill the price properties that the purchase mapping fills from
                ' cost columns.
                LoadProperty(_UnitCostExclusiveProperty, .GetDecimal("UnitCharge"))
                LoadProperty(_UnitCostInclusiveProperty, .GetDecimal("UnitChargeIncl"))
                LoadProperty(_ExtendedPriceProperty, .GetDecimal("Charge"))
                LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                LoadProperty(_DiscountAmountProperty, .GetDecimal("Discount"))
                LoadProperty(_TaxProperty, .GetDecimal("Tax"))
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
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_UnitOfMeasureCodeProperty, .GetString("UnitOfMeasureCode"))
                LoadProperty(_UnitOfMeasureDescriptionProperty, .GetString("UnitOfMeasureDescription"))

                ' Sales representative id, code and name are loaded only on sales lines.
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeDescriptionProperty, .GetString("SalesRepresentativeName"))

                LoadProperty(_CompletedProperty, .GetInteger("IsLineOutstanding") = 0)
                LoadProperty(_DueInProperty, 0)
                ' Same outstanding formula as purchases but stored as DueOut, with DueIn fixed at
                ' zero; for 4 ordered, 4 delivered and 1 returned, DueOut is 1.
                LoadProperty(_DueOutProperty, .GetDecimal("QuantityOrdered") - .GetDecimal("QuantityDelivered") + .GetDecimal("QuantityReturned"))

                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))

                ' As with purchases, the line names itself as its source order line.
                LoadProperty(_SourceOrderIdProperty, .GetInteger("SalesOrderId"))
                LoadProperty(_SourceOrderLineIdProperty, .GetInteger("SalesOrderLineId"))
            End With
        End Sub

#End Region

#End Region

#Region " Support methods "

#End Region

    End Class

End Namespace
