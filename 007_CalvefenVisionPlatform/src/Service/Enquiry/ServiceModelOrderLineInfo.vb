' Represents one order line in a service model's order history, read from the current row of a
' shared reader. GetObject hands the reader to the data portal, which calls Child_Fetch. That
' method copies the common transaction columns into base-class properties, then derives the
' order-only values: quantity still due in or out, whether the line is complete, and the source
' order references. These derived steps depend on the transaction type having already been loaded
' from the same row.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Namespace Service.Enquiry

    <Serializable()> _
      Public NotInheritable Class ServiceModelOrderLineInfo
        Inherits ServiceModelTransactionLineInfo(Of ServiceModelOrderLineInfo)

#Region " Property Objects "

        ''' <summary>
        ''' Completed, DueIn and DueOut exist only on order lines; Child_Fetch fills them, and they
        ''' are exposed read-only.
        ''' </summary>
        Protected Shared ReadOnly _CompletedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Completed)

        'order specific
        Private Shared ReadOnly _DueInProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DueIn)
        Private Shared ReadOnly _DueOutProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DueOut)

#End Region

#Region " Constructors "

        Public Sub New()

        End Sub

#End Region

#Region " Public "

        Public ReadOnly Property Completed As Boolean
            Get
                Return GetProperty(_CompletedProperty)
            End Get
        End Property

        Public ReadOnly Property DueIn As Decimal
            Get
                Return GetProperty(_DueInProperty)
            End Get
        End Property

        Public ReadOnly Property DueOut As Decimal
            Get
                Return GetProperty(_DueOutProperty)
            End Get
        End Property


#End Region

#Region " Factory Methods "

        Friend Shared Function GetObject(edr As Data.ExtendedSafeDataReader) As ServiceModelOrderLineInfo

            ' The Object array is FetchChild's parameter array, so Child_Fetch gets the reader as
            ' its only argument.
            Return DataPortal.FetchChild(Of ServiceModelOrderLineInfo)(New Object() {edr})

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reads only the current row, since the calling list's loop advances the reader. Every
        ''' column name used here must exist in the reader's result set.
        ''' </summary>
        Private Overloads Sub Child_Fetch(edr As Data.ExtendedSafeDataReader)
            LoadProperty(Of Core.Enumerations.TransactionType)(Me._TransactionTypeProperty, edr.GetEnum(Of Enumerations.TransactionType)("TransactionType"))
            LoadProperty(Of Integer)(Me._TransactionIdProperty, edr.GetInteger("TransactionId"))
            LoadProperty(Of String)(Me._TransactionNumberProperty, edr.GetString("TransactionNumber"))
            LoadProperty(Of DateTime?)(Me._TransactionDateProperty, edr.GetNullableDateTime("TransactionDate"))
            LoadProperty(Of String)(Me._ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(Of Enumerations.ObjectType)(Me._PartyObjectTypeProperty, edr.GetEnum(Of Enumerations.ObjectType)("PartyType"))
            LoadProperty(Of Integer)(Me._PartyProperty, edr.GetInteger("PartyId"))
            LoadProperty(Of String)(Me._PartyCodeProperty, edr.GetString("PartyCode"))
            LoadProperty(Of String)(Me._PartyDescriptionProperty, edr.GetString("PartyName"))
            LoadProperty(Of String)(Me._CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(Of DateTime)(Me._CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(Of String)(Me._LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(Of DateTime)(Me._LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))
            LoadProperty(Of Integer)(Me._IdProperty, edr.GetInteger("LineId"))
            LoadProperty(Of Integer)(Me._LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(Of String)(Me._NotesProperty, edr.GetString("Notes"))
            LoadProperty(Of String)(Me._DescriptionProperty, edr.GetString("Description"))
            LoadProperty(Of DateTime?)(Me._DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            LoadProperty(Of Decimal?)(Me._QuantityProperty, edr.GetNullableDecimal("Quantity"))
            LoadProperty(Of Decimal?)(Me._UnitCostExclusiveProperty, edr.GetNullableDecimal("UnitPrice"))
            LoadProperty(Of Decimal?)(Me._UnitCostInclusiveProperty, edr.GetNullableDecimal("UnitPriceIncl"))
            LoadProperty(Of Decimal?)(Me._ExtendedPriceProperty, edr.GetNullableDecimal("Price"))
            LoadProperty(Of Decimal?)(Me._DiscountPercentageProperty, edr.GetNullableDecimal("DiscountPercentage"))
            LoadProperty(Of Decimal?)(Me._DiscountAmountProperty, edr.GetNullableDecimal("Discount"))
            LoadProperty(Of Decimal?)(Me._TaxProperty, edr.GetNullableDecimal("Tax"))
            LoadProperty(Of Decimal?)(Me._TotalProperty, edr.GetNullableDecimal("Total"))
            LoadProperty(Of Integer)(Me._AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(Of String)(Me._AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(Of String)(Me._AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
            LoadProperty(Of Integer)(Me._ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(Of String)(Me._ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(Of String)(Me._ProjectDescriptionProperty, edr.GetString("ProjectDescription"))
            LoadProperty(Of Integer)(Me._TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(Of String)(Me._TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(Of String)(Me._TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))
            LoadProperty(Of Boolean)(Me._HasDocumentProperty, edr.GetBoolean("HasDocument"))

            ' This test reads the TransactionType loaded at the top of the method, so it must stay
            ' after that call. Purchase orders count as due in and every other type as due out.
            ' The amount is Quantity minus QuantityDelivered plus QuantityReturned, with nulls
            ' taken as zero: for example, 10 ordered, 7 delivered and 2 returned gives 10 - 7 + 2
            ' = 5.
            If Me.TransactionType = Enumerations.TransactionType.PurchaseOrder Then
                '    , ((dl.Quantity - dl.QuantityDelivered) + dl.QuantityReturned) / terms.ServiceUnitRatio AS QuantityDue
                LoadProperty(_DueInProperty, ((edr.GetNullableDecimal("Quantity").GetValueOrDefault - edr.GetNullableDecimal("QuantityDelivered").GetValueOrDefault) + edr.GetNullableDecimal("QuantityReturned").GetValueOrDefault))
                ' Zeroing the other side means at most one of DueIn and DueOut is nonzero for a
                ' line.
                LoadProperty(_DueOutProperty, 0)
            Else
                ' Same formula, used for any transaction type other than PurchaseOrder. Nulls
                ' count as zero, so a null Quantity with 3 delivered and none returned gives -3.
                LoadProperty(_DueOutProperty, ((edr.GetNullableDecimal("Quantity").GetValueOrDefault - edr.GetNullableDecimal("QuantityDelivered").GetValueOrDefault) + edr.GetNullableDecimal("QuantityReturned").GetValueOrDefault))
                LoadProperty(_DueInProperty, 0)
            End If

            ' Completed is true only when IsLineOutstanding is 0; any nonzero value, positive or
            ' negative, marks the line as open.
            LoadProperty(_CompletedProperty, Not (edr.GetInteger("IsLineOutstanding") <> 0))

            ' Source PartCan be used for Despatching, Delivery and Return.
            ' For Quotes/Orders these are also source order details.
            LoadProperty(Of Integer)(Me._SourceOrderIdProperty, edr.GetInteger("TransactionId"))
            ' Together with the line above, this makes an order line's source order id and line id
            ' equal to its own TransactionId and LineId. SourceOrderNumber and
            ' SourceOrderReference are not loaded here, unlike on the invoice line.
            LoadProperty(Of Integer)(Me._SourceOrderLineIdProperty, edr.GetInteger("LineId"))

        End Sub

#End Region

    End Class


End Namespace
