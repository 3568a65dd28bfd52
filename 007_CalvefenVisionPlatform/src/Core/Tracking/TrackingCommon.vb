' Prepares lot and serial number tracking rows for saving and reads tracking facts off transaction
' lines; the class only holds shared members. Callers build an empty DataTable with
' BuildLotNumberUpdateParamTable or BuildSerialNumberUpdateParamTable. They then call the matching
' Add…Row method once per tracking entry, which turns zero ids into DBNull and, for lot stock
' transfers, adds a second destination row. Temporary ids for those extra rows come from a shared
' counter guarded by a lock. GetSerialNumberIds and HasNewSerialCostTrackingItems inspect a line
' only when it implements both the product detail and the tracking line interfaces.
Namespace Core.Tracking

    Public Class TrackingCommon

        ''' <summary>
        ''' Flags, so the values combine bitwise: SerialAndLot is 1 Or 2 = 3, and (value And Lot) =
        ''' Lot holds for both Lot and SerialAndLot.
        ''' </summary>
        <Flags()>
        Public Enum TrackingType As Integer
            None = 0
            Serial = 1
            Lot = 2
            SerialAndLot = Serial Or Lot
        End Enum

#Region " Duplicated code from TrackingBase class "

        ' We use this to give a unique key for our newly-created Tracking records
        Private Shared newId As Integer = Integer.MinValue
        ''' <summary>
        ''' Guards newId so that concurrent calls to AddLotNumberParamTableRow each get a distinct
        ''' temporary id. The increment, the wrap check and the read must all happen inside the same
        ''' lock.
        ''' </summary>
        Private Shared lockObject As Object = New Object

        Private Sub New()
            ' we don't allow instantiation of this class
        End Sub

#End Region

#Region " Lot Numbers "

        ''' <summary>
        ''' Returns an empty table whose column order must match the argument order of the Rows.Add
        ''' call in AddLotNumberParamTableRow, because values are placed by position, not by name.
        ''' Adding, removing or reordering a column here needs the same change there.
        ''' </summary>
        Public Shared Function BuildLotNumberUpdateParamTable() As DataTable

            Dim sourceTable As New DataTable()

            sourceTable.Columns.Add("LotNumberId", GetType(Integer))
            sourceTable.Columns.Add("SourceId", GetType(Integer))
            sourceTable.Columns.Add("LotNumber", GetType(String))
            sourceTable.Columns.Add(New DataColumn("UseByDate", GetType(Date)) With {.AllowDBNull = True})
            sourceTable.Columns.Add("SourceProductId", GetType(Integer))
            sourceTable.Columns.Add("SourceLocationId", GetType(Integer))
            sourceTable.Columns.Add(New DataColumn("DestinationLocationId", GetType(Integer)) With {.AllowDBNull = True})
            sourceTable.Columns.Add("Quantity", GetType(Decimal))
            sourceTable.Columns.Add("TransactionTypeId", GetType(Integer))
            sourceTable.Columns.Add("TransactionLineId", GetType(Integer))
            sourceTable.Columns.Add(New DataColumn("ChildLineId", GetType(Integer)) With {.AllowDBNull = True})
            sourceTable.Columns.Add("IsSaved", GetType(Boolean))
            sourceTable.Columns.Add("IsDeleted", GetType(Boolean))
            sourceTable.Columns.Add("UnitCost", GetType(Decimal))
            sourceTable.Columns.Add(New DataColumn("CustomerId", GetType(Integer)) With {.AllowDBNull = True})
            sourceTable.Columns.Add(New DataColumn("SupplierId", GetType(Integer)) With {.AllowDBNull = True})
            sourceTable.Columns.Add(New DataColumn("JobId", GetType(Integer)) With {.AllowDBNull = True})
            sourceTable.Columns.Add(New DataColumn("ServiceRequestId", GetType(Integer)) With {.AllowDBNull = True})
            sourceTable.Columns.Add(New DataColumn("ServiceItemId", GetType(Integer)) With {.AllowDBNull = True})

            Return sourceTable

        End Function

        ''' <summary>
        ''' Adds one lot row, or two for a qualifying stock transfer. Optional foreign keys arrive
        ''' as plain Integers where 0 means none and is stored as DBNull; useByDate uses Nothing for
        ''' none.
        ''' </summary>
        Public Shared Sub AddLotNumberParamTableRow(ByVal sourceTable As DataTable, _
                                                                   ByVal lotNumberId As Integer, _
                                                                   ByVal sourceId As Integer, _
                                                                   ByVal lotNumber As String, _
                                                                   ByVal useByDate As Date?, _
                                                                   ByVal productId As Integer, _
                                                                   ByVal locationId As Integer, _
                                                                   ByVal destinationLocationId As Integer?, _
                                                                   ByVal quantity As Decimal, _
                                                                   ByVal transactionTypeId As Core.Enumerations.TransactionType, _
                                                                   ByVal transactionLineId As Integer, _
                                                                   ByVal childLineId As Integer, _
                                                                   ByVal isSaved As Boolean, _
                                                                   ByVal isDeleted As Boolean, _
                                                                   ByVal unitCost As Decimal, _
                                                                   ByVal customerId As Integer, _
                                                                   ByVal supplierId As Integer, _
                                                                   ByVal jobId As Integer, _
                                                                   ByVal serviceRequestId As Integer, _
                                                                   ByVal serviceItemId As Integer)

            ' Decided before the row is written, because a split changes this row's destination
            ' and the sign of its quantity.
            Dim splitOnTransfer As Boolean = SplitLotOnTransfer(transactionTypeId, locationId, destinationLocationId.GetValueOrDefault)

            ' IIf evaluates both branches and returns Object, which is harmless here because every
            ' branch is a plain value. For example, locationId 0 and customerId 7 store DBNull in
            ' SourceLocationId and 7 in CustomerId. Without a split, a row with destination 20
            ' keeps 20 and a positive quantity.
            sourceTable.Rows.Add(lotNumberId, _
                                             IIf(sourceId = 0, DBNull.Value, sourceId), _
                                             lotNumber, _
                                             IIf(useByDate.HasValue = False, DBNull.Value, useByDate.GetValueOrDefault), _
                                             productId, _
                                             IIf(locationId = 0, DBNull.Value, locationId), _
                                             IIf(splitOnTransfer OrElse destinationLocationId.GetValueOrDefault = 0, DBNull.Value, destinationLocationId.GetValueOrDefault), _
                                             IIf(splitOnTransfer, Decimal.Negate(quantity), quantity), _
                                             Convert.ToInt32(transactionTypeId), _
                                             transactionLineId, _
                                             IIf(childLineId = 0, DBNull.Value, childLineId), _
                                             isSaved, _
                                             isDeleted, _
                                             unitCost, _
                                             IIf(customerId = 0, DBNull.Value, customerId), _
                                             IIf(supplierId = 0, DBNull.Value, supplierId), _
                                             IIf(jobId = 0, DBNull.Value, jobId), _
                                             IIf(serviceRequestId = 0, DBNull.Value, serviceRequestId), _
                                             IIf(serviceItemId = 0, DBNull.Value, serviceItemId))

            ' The destination half of a transfer gets a fresh negative temporary id and SourceId
            ' 0, so it cannot share an id with the source row and its SourceId is stored as
            ' DBNull.
            If splitOnTransfer Then

                Dim destinationLotNumberId As Integer
                SyncLock lockObject
                    newId += 1
                    ' Keeps ids strictly negative. The first call yields Integer.MinValue + 1.
                    ' After -1 the increment reaches 0, which resets the counter, so
                    ' Integer.MinValue is handed out next.
                    If newId >= 0 Then
                        newId = Integer.MinValue
                    End If
                    destinationLotNumberId = newId
                End SyncLock

                ' The recursive call passes destination 0, so SplitLotOnTransfer is False and the
                ' recursion stops after one level. Example: moving 5 units from location 10 to 20
                ' first gives a row with SourceLocationId 10, null DestinationLocationId and
                ' Quantity -5. It then adds a row with the new id, SourceLocationId 20, null
                ' DestinationLocationId, Quantity 5 and IsDeleted False.
                AddLotNumberParamTableRow(sourceTable, destinationLotNumberId, 0, lotNumber, useByDate, productId, destinationLocationId.Value, 0, quantity, transactionTypeId, transactionLineId, childLineId, isSaved, False, unitCost, customerId, supplierId, jobId, serviceRequestId, serviceItemId)

            End If

        End Sub

        ''' <summary>
        ''' True only for a StockTransfer where both location ids are positive; a zero or negative
        ''' location on either side leaves the row unsplit, with its quantity unchanged.
        ''' </summary>
        Private Shared Function SplitLotOnTransfer(ByVal transactionType As Core.Enumerations.TransactionType, ByVal sourceLocationId As Integer, ByVal destinationLocationId As Integer) As Boolean

            Return transactionType = Enumerations.TransactionType.StockTransfer AndAlso _
                       destinationLocationId > 0 AndAlso _
                       sourceLocationId > 0

        End Function

#End Region

#Region " Serial Numbers "

        ''' <summary>
        ''' Bound to AddSerialNumberParamTableRow by the same positional contract as the lot table,
        ''' so this column order must match its Rows.Add call. Quantity is an Integer here, unlike
        ''' the Decimal lot quantity, and the LotNumberId column links a serial to its lot.
        ''' </summary>
        Public Shared Function BuildSerialNumberUpdateParamTable() As DataTable

            Dim sourceTable As New DataTable()

            sourceTable.Columns.Add("SerialNumberId", GetType(Integer))
            sourceTable.Columns.Add(New DataColumn("SourceId", GetType(Integer)) With {.AllowDBNull = True})
            sourceTable.Columns.Add("SerialNumber", GetType(String))
            sourceTable.Columns.Add("SourceProductId", GetType(Integer))
            sourceTable.Columns.Add(New DataColumn("SourceLocationId", GetType(Integer)) With {.AllowDBNull = True})
            sourceTable.Columns.Add("DestinationLocationId", GetType(Integer))
            sourceTable.Columns.Add("Quantity", GetType(Integer))
            sourceTable.Columns.Add(New DataColumn("LotNumberId", GetType(Integer)) With {.AllowDBNull = True})
            sourceTable.Columns.Add("TransactionTypeId", GetType(Integer))
            sourceTable.Columns.Add("TransactionLineId", GetType(Integer))
            sourceTable.Columns.Add(New DataColumn("ChildLineId", GetType(Integer)) With {.AllowDBNull = True})
            sourceTable.Columns.Add("IsSaved", GetType(Boolean))
            sourceTable.Columns.Add("IsDeleted", GetType(Boolean))
            sourceTable.Columns.Add("UnitCost", GetType(Decimal))
            sourceTable.Columns.Add(New DataColumn("CustomerId", GetType(Integer)) With {.AllowDBNull = True})
            sourceTable.Columns.Add(New DataColumn("SupplierId", GetType(Integer)) With {.AllowDBNull = True})
            sourceTable.Columns.Add(New DataColumn("JobId", GetType(Integer)) With {.AllowDBNull = True})
            sourceTable.Columns.Add(New DataColumn("ServiceRequestId", GetType(Integer)) With {.AllowDBNull = True})
            sourceTable.Columns.Add(New DataColumn("ServiceItemId", GetType(Integer)) With {.AllowDBNull = True})

            Return sourceTable

        End Function

        ''' <summary>
        ''' Writes exactly one row: serial rows are never split, so a transfer keeps its destination
        ''' on the same row with the quantity unchanged. Zero ids, and a lotNumberId or
        ''' destinationLocationId that is Nothing or 0, are stored as DBNull.
        ''' </summary>
        Public Shared Sub AddSerialNumberParamTableRow(ByVal sourceTable As DataTable, _
                                                                       ByVal serialNumberId As Integer, _
                                                                       ByVal sourceId As Integer, _
                                                                       ByVal serialNumber As String, _
                                                                       ByVal productId As Integer, _
                                                                       ByVal locationId As Integer, _
                                                                       ByVal destinationLocationId As Integer?, _
                                                                       ByVal quantity As Integer, _
                                                                       ByVal lotNumberId As Integer?, _
                                                                       ByVal transactionTypeId As Core.Enumerations.TransactionType, _
                                                                       ByVal transactionLineId As Integer, _
                                                                       ByVal childLineId As Integer, _
                                                                       ByVal isSaved As Boolean, _
                                                                       ByVal isDeleted As Boolean, _
                                                                       ByVal unitCost As Decimal, _
                         ByVal customerId As Integer, _
                         ByVal supplierId As Integer, _
                         ByVal jobId As Integer, _
                         ByVal serviceRequestId As Integer, _
                         ByVal serviceItemId As Integer)

            sourceTable.Rows.Add(serialNumberId, _
                                 IIf(sourceId = 0, DBNull.Value, sourceId), _
                                 serialNumber, _
                                 productId, _
                                 IIf(locationId = 0, DBNull.Value, locationId), _
                                 IIf(destinationLocationId.GetValueOrDefault = 0, DBNull.Value, destinationLocationId.GetValueOrDefault), _
                                 quantity, _
                                 IIf(lotNumberId.GetValueOrDefault = 0, DBNull.Value, lotNumberId.GetValueOrDefault), _
                                 Convert.ToInt32(transactionTypeId), _
                                 transactionLineId, _
                                 IIf(childLineId = 0, DBNull.Value, childLineId), _
                                 isSaved, _
                                 isDeleted, _
                                 unitCost, _
                                 IIf(customerId = 0, DBNull.Value, customerId), _
                                 IIf(supplierId = 0, DBNull.Value, supplierId), _
                                 IIf(jobId = 0, DBNull.Value, jobId), _
                                 IIf(serviceRequestId = 0, DBNull.Value, serviceRequestId), _
                                 IIf(serviceItemId = 0, DBNull.Value, serviceItemId))

        End Sub

        ''' <summary>
        ''' Returns Nothing, not an empty collection, when the record lacks either interface or has
        ''' no tracking or serial list. It also returns Nothing when the product is not serial
        ''' tracked with tracking allowed on both stock in and stock out, so callers must test for
        ''' Nothing. The assignments from Object rely on implicit conversion.
        ''' </summary>
        Public Shared Function GetSerialNumberIds(ByVal record As Object) As Collections.ObjectModel.ReadOnlyCollection(Of Integer)

            If TypeOf record Is Inventory.Transaction.IProductDetail AndAlso TypeOf record Is Core.Transaction.ITrackingTransactionLine Then
                Dim line As Core.Transaction.ITrackingTransactionLine = record
                Dim product As Inventory.Transaction.IProductDetail = record

                If Not line.Tracking Is Nothing AndAlso _
                    Not line.Tracking.SerialNumbers Is Nothing AndAlso _
                    product.ProductDetails.IsSerialTracked AndAlso _
                    product.ProductDetails.AllowTrackingOnStockIn AndAlso _
                    product.ProductDetails.AllowTrackingOnStockOut Then

                    ' Serials with SourceId 0 are skipped, so a line whose serials all have
                    ' SourceId 0 gives an empty read-only list; duplicate SourceIds are kept.
                    Return (From obj In line.Tracking.SerialNumbers _
                            Where obj.SourceId <> 0).ToList.ConvertAll(Function(obj) obj.SourceId).AsReadOnly

                End If
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Applies the same interface and product checks as GetSerialNumberIds, then answers
        ''' whether SerialCostTrackingNewNumbers has any entries. Every failed check returns False
        ''' rather than Nothing.
        ''' </summary>
        Public Shared Function HasNewSerialCostTrackingItems(ByVal record As Object) As Boolean
            If TypeOf record Is Inventory.Transaction.IProductDetail AndAlso TypeOf record Is Core.Transaction.ITrackingTransactionLine Then
                Dim line As Core.Transaction.ITrackingTransactionLine = record
                Dim product As Inventory.Transaction.IProductDetail = record

                If Not line.Tracking Is Nothing AndAlso _
                   Not line.Tracking.SerialCostTrackingNewNumbers Is Nothing AndAlso _
                    product.ProductDetails.IsSerialTracked AndAlso _
                    product.ProductDetails.AllowTrackingOnStockIn AndAlso _
                    product.ProductDetails.AllowTrackingOnStockOut Then

                    Return line.Tracking.SerialCostTrackingNewNumbers.Count > 0

                End If

            End If

            Return False

        End Function

#End Region

    End Class

End Namespace
