' Loads a service item's order history as a read-only list of order lines and adds
' outstanding-quantity and completion figures to the shared line fields.
' ServiceItemOrderLineInfoList.GetList sends the id and date range through the Csla data portal to
' DataPortal_Fetch. That method runs the getServiceItemOrderHistory procedure and adds one
' ServiceItemOrderLineInfo per returned row. Child_Fetch fills the inherited properties, derives
' DueIn or DueOut from the delivered and returned quantities according to the transaction type,
' and marks the line completed from its outstanding flag. The list is writable only while it is
' being filled.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service.Enquiry

    ''' <summary>
    ''' Represents a collapsed ServiceItemTransaction row to provide BindingList support
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ServiceItemOrderLineInfo

        Inherits ServiceItemTransactionLineInfo(Of ServiceItemOrderLineInfo)

#Region " Properties "

        ''' <summary>
        ''' True when the procedure reports the line as no longer outstanding. It is set in
        ''' Child_Fetch and exposed read-only.
        ''' </summary>
        Protected Shared ReadOnly _CompletedProperty As Csla.PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Completed)
        Public ReadOnly Property Completed As Boolean
            Get
                Return GetProperty(_CompletedProperty)
            End Get
        End Property

        ''' <summary>
        ''' Quantity still expected to arrive. It is zero on every line that is not a purchase
        ''' order.
        ''' </summary>
        Private Shared ReadOnly _DueInProperty As Csla.PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.DueIn)
        Public ReadOnly Property DueIn As Decimal?
            Get
                Return GetProperty(_DueInProperty)
            End Get
        End Property

        ''' <summary>
        ''' Quantity still to be sent out. It is zero on purchase-order lines, where DueIn carries
        ''' the figure instead.
        ''' </summary>
        Private Shared ReadOnly _DueOutProperty As Csla.PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.DueOut)
        Public ReadOnly Property DueOut As Decimal?
            Get
                Return GetProperty(_DueOutProperty)
            End Get
        End Property

#End Region

#Region " Business Methods "
#Region " Child Data Access "

        ''' <summary>
        ''' Load defaults for the List item.
        ''' </summary>
        ''' <param name="edr"></param>
        ''' <remarks></remarks>
        Private Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)

            ' TransactionType must be loaded before the DueIn/DueOut branch below, because that
            ' branch reads it back through Me.TransactionType.
            LoadProperty(Of TransactionType)(_TransactionTypeProperty, edr.GetEnum(Of TransactionType)("TransactionType"))
            LoadProperty(Of Integer)(_TransactionIdProperty, edr.GetInteger("TransactionId"))
            LoadProperty(Of String)(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
            LoadProperty(Of Date?)(_TransactionDateProperty, edr.GetNullableDateTime("TransactionDate"))
            LoadProperty(Of String)(_ReferenceProperty, edr.GetString("Reference"))
            LoadProperty(Of ObjectType)(_PartyObjectTypeProperty, edr.GetEnum(Of ObjectType)("PartyType"))
            LoadProperty(Of Integer)(_PartyProperty, edr.GetInteger("PartyId"))
            LoadProperty(Of String)(_PartyCodeProperty, edr.GetString("PartyCode"))
            LoadProperty(Of String)(_PartyDescriptionProperty, edr.GetString("PartyName"))
            LoadProperty(Of String)(_CreatedByProperty, edr.GetString("CreatedBy"))
            LoadProperty(Of Date)(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(Of String)(_LastModifiedByProperty, edr.GetString("LastModifiedBy"))
            LoadProperty(Of Date)(_LastModifiedOnProperty, edr.GetDateTime("LastModifiedOn"))

            ' LineId becomes the item's Id and is reused below as the line's own source order line
            ' id.
            LoadProperty(Of Integer)(_IdProperty, edr.GetInteger("LineId"))
            LoadProperty(Of Integer)(_LineNumberProperty, edr.GetInteger("LineNo"))
            LoadProperty(Of String)(_NotesProperty, edr.GetString("Notes"))
            LoadProperty(Of String)(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(Of Date?)(_DeliveryDateProperty, edr.GetNullableDateTime("DeliveryDate"))
            LoadProperty(Of Decimal?)(_QuantityProperty, edr.GetNullableDecimal("Quantity"))
            LoadProperty(Of Decimal?)(_UnitCostExclusiveProperty, edr.GetNullableDecimal("UnitPrice"))
            LoadProperty(Of Decimal?)(_UnitCostInclusiveProperty, edr.GetNullableDecimal("UnitPriceIncl"))
            LoadProperty(Of Decimal?)(_ExtendedPriceProperty, edr.GetNullableDecimal("Price"))
            LoadProperty(Of Decimal?)(_DiscountPercentageProperty, edr.GetNullableDecimal("DiscountPercentage"))
            LoadProperty(Of Decimal?)(_DiscountAmountProperty, edr.GetNullableDecimal("Discount"))
            LoadProperty(Of Decimal?)(_TaxProperty, edr.GetNullableDecimal("Tax"))
            LoadProperty(Of Decimal?)(_TotalProperty, edr.GetNullableDecimal("Total"))

            LoadProperty(Of Integer)(_AnalysisCodeProperty, edr.GetInteger("AnalysisCodeId"))
            LoadProperty(Of String)(_AnalysisCodeCodeProperty, edr.GetString("AnalysisCodeCode"))
            LoadProperty(Of String)(_AnalysisCodeDescriptionProperty, edr.GetString("AnalysisCodeDescription"))
            LoadProperty(Of Integer)(_ProjectProperty, edr.GetInteger("ProjectId"))
            LoadProperty(Of String)(_ProjectCodeProperty, edr.GetString("ProjectCode"))
            LoadProperty(Of String)(_ProjectDescriptionProperty, edr.GetString("ProjectDescription"))

            LoadProperty(Of Integer)(_TaxCodeProperty, edr.GetInteger("TaxCodeId"))
            LoadProperty(Of String)(_TaxCodeCodeProperty, edr.GetString("TaxCodeCode"))
            LoadProperty(Of String)(_TaxCodeDescriptionProperty, edr.GetString("TaxCodeDescription"))

            ' Unlike invoice lines, this method reads no SourceOrderNumber, SourceOrderReference
            ' or AuditNo columns, so those properties are not loaded here.
            LoadProperty(Of Boolean)(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

            If Me.TransactionType = TransactionType.PurchaseOrder Then
                ' The outstanding quantity is ordered minus delivered plus returned, because
                ' returned goods are due again. For example, Quantity 10, QuantityDelivered 7 and
                ' QuantityReturned 2 give DueIn 5. Nullable arithmetic yields Nothing if any of
                ' the three columns comes back empty.
                LoadProperty(_DueInProperty, (edr.GetNullableDecimal("Quantity") - edr.GetNullableDecimal("QuantityDelivered")) + edr.GetNullableDecimal("QuantityReturned"))
                LoadProperty(_DueOutProperty, 0D)
            Else
                ' Every other transaction type puts the same figure in DueOut and zero in DueIn,
                ' so at most one of the two can be non-zero.
                LoadProperty(_DueOutProperty, (edr.GetNullableDecimal("Quantity") - edr.GetNullableDecimal("QuantityDelivered")) + edr.GetNullableDecimal("QuantityReturned"))
                LoadProperty(_DueInProperty, 0D)

            End If

            ' IsLineOutstanding is read as an integer flag. A value of 0 gives Completed True, and
            ' any other value, such as 1, gives False.
            LoadProperty(_CompletedProperty, edr.GetInteger("IsLineOutstanding") = 0)

            ' An order line is its own source order, so the source ids repeat the transaction and
            ' line ids read above rather than coming from separate columns.
            LoadProperty(Of Integer)(_SourceOrderIdProperty, edr.GetInteger("TransactionId"))
            LoadProperty(Of Integer)(_SourceOrderLineIdProperty, edr.GetInteger("LineId"))

        End Sub

#End Region
#End Region

    End Class

    ''' <summary>
    ''' This will hold a list of ServiceItemOrderLineInfo objects.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public NotInheritable Class ServiceItemOrderLineInfoList

        Inherits CalvefenReadOnlyListBase(Of ServiceItemOrderLineInfoList, ServiceItemOrderLineInfo)

#Region "Factory Methods"
#Region " Factory Methods "

        ''' <summary>
        ''' Friend factory whose criteria type selects DataPortal_Fetch below. Each call runs the
        ''' procedure again; the owning history object does the caching.
        ''' </summary>
        Friend Shared Function GetList(ServiceItemId As Integer, startDate As Date, endDate As Date) As ServiceItemOrderLineInfoList
            Return Csla.DataPortal.Fetch(Of ServiceItemOrderLineInfoList)(New ServiceItemTransactionViewCriteria(ServiceItemId, startDate, endDate))
        End Function

        ''' <summary>
        ''' Initializes a new instance of the <see cref="ServiceItemOrderLineInfoList"/> class.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
        End Sub

#End Region
#End Region

#Region " Business Methods "
#Region " Data Access "

        ''' <summary>
        ''' Fetches the specified ServiceItem id.
        ''' </summary>
        ''' <param name="criteria">The criteria.</param>
        ''' <remarks></remarks>
        Private Sub DataPortal_Fetch(criteria As ServiceItemTransactionViewCriteria)

            ' A read-only Csla list refuses Add, so the lock is lifted before filling. ListChanged
            ' is suppressed to avoid one notification per row.
            Me.IsReadOnly = False
            RaiseListChangedEvents = False

            Using Context = Data.ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)

                Using cm = Context.Connection.CreateCommand()

                    cm.CommandType = CommandType.StoredProcedure
                    ' The parameters are the same as the invoice list's; only the procedure name
                    ' and the row type differ.
                    cm.CommandText = "[sv].[getServiceItemOrderHistory]"
                    cm.Parameters.AddWithValue("@ServiceItemId", criteria.ServiceItemId)
                    cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using sdr As New Data.ExtendedSafeDataReader(cm.ExecuteReader)

                        While sdr.Read
                            ' The new item shares the reader at its current row, so it must read
                            ' all of its columns before the loop calls Read again.
                            Me.Add(ServiceItemOrderLineInfo.GetObject(sdr))
                        End While

                    End Using

                End Using

            End Using

            ' Locks the finished list again and turns notifications back on.
            Me.IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region
#End Region

    End Class

End Namespace
