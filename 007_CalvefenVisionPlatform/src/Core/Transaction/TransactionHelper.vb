' Allocates a quantity from a source order line across that line's open transaction lines, oldest
' first, either to price it or to record it against those lines. GetCost walks the rows of a query
' supplied by the caller and adds up cost, an optional charge and the matched quantity without
' writing anything. UpdatePickQuantities and UpdateTransactionQuantities choose, by document type
' and an override type, which read function and stored procedure apply, then pass the work to
' UpdateLineQuantities. That method runs the same allocation walk and calls UpdateLineQty once for
' each line it consumes, each call on a fresh platform connection. Every query must return
' OutstandingQuantity and the ordering columns TransactionDate, BatchNo and SequenceNo.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data

Namespace Core.Transaction

    Public Module TransactionHelper

        ''' <summary>
        ''' Prices Quantity against the rows of commandText in date, batch and sequence order. For
        ''' example, Quantity 10 over rows with outstanding 4 at cost 2 and 8 at cost 3 takes 4 from
        ''' the first row, leaving 6, then 6 from the second, giving TotalCost 26 and
        ''' HistoricalQuantity 10.
        ''' </summary>
        Friend Sub GetCost(commandText As String, SourceOrderLineId As Integer, Quantity As Decimal,
                           ByRef TotalCost As Decimal, ByRef HistoricalQuantity As Decimal,
                           Optional ByRef TotalCharge As Nullable(Of Decimal) = Nothing)

            ' Assigning Nothing to a Decimal gives zero, so both totals restart at zero on each
            ' call.
            TotalCost = Nothing
            HistoricalQuantity = 0

            ' The charge is added up only when the caller passes in a value. With the default
            ' Nothing it stays Nothing and every charge step is skipped.
            If TotalCharge.HasValue Then TotalCharge = 0

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    ' The ordering is appended here, so commandText must be a bare SELECT with no
                    ' ORDER BY of its own. It makes the earliest transaction get consumed first.
                    cmd.CommandText = String.Format("{0} ORDER BY TransactionDate ASC, BatchNo ASC, SequenceNo ASC", commandText)
                    cmd.Parameters.AddWithValue("@SourceOrderLineId", SourceOrderLineId)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())

                        While dr.Read()

                            Dim outstandingQty As Decimal = dr.GetDecimal("OutstandingQuantity")

                            ' Once the quantity is fully allocated, the loop stops at the next row
                            ' and leaves later rows untouched.
                            If (Quantity = 0) Then Exit While

                            ' Magnitudes are compared, so the sign of either value does not decide
                            ' the branch. This branch means the row can absorb the whole
                            ' remainder.
                            If Math.Abs(Quantity) <= Math.Abs(outstandingQty) Then

                                ' The unit cost is taken as an absolute value, so the sign of the
                                ' result follows the quantity. The unit charge is also rounded to
                                ' four places, away from zero, before multiplying, but the unit
                                ' cost is not.
                                TotalCost += (Quantity * Math.Abs(dr.GetDecimal("UnitCost")))
                                If TotalCharge.HasValue Then _
                                    TotalCharge += (Quantity * Math.Round(Math.Abs(dr.GetDecimal("UnitCharge")), 4, MidpointRounding.AwayFromZero))
                                HistoricalQuantity += Quantity

                                ' This sets the remainder to zero, which ends the loop on the next
                                ' row.
                                Quantity -= Quantity

                            Else

                                ' The row only partly covers the remainder, so its whole
                                ' outstanding quantity is taken and the rest carries on. If the
                                ' rows run out first, the unmatched rest is dropped, and
                                ' HistoricalQuantity can then be less than the requested quantity.
                                Quantity -= outstandingQty
                                HistoricalQuantity += outstandingQty
                                TotalCost += (outstandingQty * Math.Abs(dr.GetDecimal("UnitCost")))
                                If TotalCharge.HasValue Then _
                                    TotalCharge += (outstandingQty * Math.Round(Math.Abs(dr.GetDecimal("UnitCharge")), 4, MidpointRounding.AwayFromZero))

                            End If

                        End While

                    End Using

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Only SalesDelivery documents lead to database work here. The override chooses between
        ''' the source pick function and the plain pick function, and both are written back through
        ''' the same procedure.
        ''' </summary>
        Friend Sub UpdatePickQuantities(ByVal documentTransactionType As TransactionType,
                                        ByVal SourceLineId As Integer,
                                        ByVal Quantity As Decimal,
                                        ByVal overrideTransactionType As TransactionType)

            ' A zero line id or quantity leaves nothing to allocate, so no connection is opened.
            If SourceLineId = 0 OrElse Quantity = 0 Then Exit Sub

            Select Case documentTransactionType

                Case TransactionType.SalesDelivery

                    If overrideTransactionType = TransactionType.SalesPick Then
                        UpdateLineQuantities("SELECT * FROM [dr].[getSalesPickSourceQuantities](@SourceOrderLineId)",
                                  "[dr].[updateSalesPickDeliveredQuantity]", SourceLineId, Quantity)
                    Else
                        UpdateLineQuantities("SELECT * FROM [dr].[getSalesPickQuantities](@SourceOrderLineId)",
                                  "[dr].[updateSalesPickDeliveredQuantity]", SourceLineId, Quantity)
                    End If

            End Select

        End Sub

        ''' <summary>
        ''' Maps a document type to one or more read and update pairs. Credits and returns apply the
        ''' full quantity to several earlier documents in turn. The default override of Journal
        ''' selects the non-source branch unless the caller asks otherwise.
        ''' </summary>
        Friend Sub UpdateTransactionQuantities(ByVal documentTransactionType As TransactionType,
                                               ByVal SourceLineId As Integer,
                                               ByVal Quantity As Decimal,
                                               Optional UnitCost As Decimal = 0,
                                               Optional CurrencyDecimals As Integer = 0,
                                               Optional ByVal overrideTransactionType As TransactionType = TransactionType.Journal)

            If SourceLineId = 0 OrElse Quantity = 0 Then Exit Sub

            Select Case documentTransactionType

                Case TransactionType.SalesInvoice

                    If overrideTransactionType = TransactionType.SalesDelivery Then
                        UpdateLineQuantities("SELECT * FROM [dr].[getSalesDeliverySourceInvoiceCost](@SourceOrderLineId)",
                                             "[dr].[updateSalesDeliveryInvoicedQuantity]", SourceLineId, Quantity)
                    Else
                        UpdateLineQuantities("SELECT * FROM [dr].[getSalesDeliveryCost](@SourceOrderLineId)",
                                             "[dr].[updateSalesDeliveryInvoicedQuantity]", SourceLineId, Quantity)
                    End If

                Case TransactionType.SalesDelivery
                    UpdateLineQuantities("SELECT * FROM [dr].[getSalesInvoiceCost](@SourceOrderLineId)",
                                         "[dr].[updateSalesInvoiceDeliveredQuantity]", SourceLineId, Quantity, UnitCost,
                                         CurrencyDecimals)

                Case TransactionType.SalesCredit

                    If overrideTransactionType = TransactionType.SalesInvoice Then
                        UpdateLineQuantities("SELECT * FROM [dr].[getSalesInvoiceSourceCreditCost](@SourceOrderLineId)",
                                             "[dr].[updateSalesInvoiceCreditedQuantity]", SourceLineId, Quantity)
                    Else
                        UpdateLineQuantities("SELECT * FROM [dr].[getSalesInvoiceCreditCost](@SourceOrderLineId)",
                                                 "[dr].[updateSalesInvoiceCreditedQuantity]", SourceLineId, Quantity)
                    End If
                    ' After the invoice credit, the same quantity is also allocated against the
                    ' return lines of the source line.
                    UpdateLineQuantities("SELECT * FROM [dr].[getSalesReturnCost](@SourceOrderLineId)",
                                         "[dr].[updateSalesReturnCreditedQuantity]", SourceLineId, Quantity)

                Case TransactionType.SalesReturn
                    UpdateLineQuantities("SELECT * FROM [dr].[getSalesDeliveryReturnCost](@SourceOrderLineId)",
                                         "[dr].[updateSalesDeliveryReturnedQuantity]", SourceLineId, Quantity)
                    ' This step and the SalesDelivery case are the only ones that pass UnitCost
                    ' and CurrencyDecimals on, so only their lines receive a computed cost.
                    UpdateLineQuantities("SELECT * FROM [dr].[getSalesCreditCost](@SourceOrderLineId)",
                                         "[dr].[updateSalesCreditReturnedQuantity]", SourceLineId, Quantity, UnitCost,
                                         CurrencyDecimals)
                    UpdateLineQuantities("SELECT * FROM [dr].[getSalesInvoiceReturnCost](@SourceOrderLineId)",
                                         "[dr].[updateSalesInvoiceReturnedQuantity]", SourceLineId, Quantity)

                Case TransactionType.PurchaseInvoice

                    If overrideTransactionType = TransactionType.PurchaseDelivery Then
                        UpdateLineQuantities("SELECT * FROM [dr].[getPurchaseDeliverySourceInvoiceStockValue](@SourceOrderLineId)",
                                             "[dr].[updateSalesDeliveryInvoicedQuantity]", SourceLineId, Quantity)
                    Else
                        UpdateLineQuantities("SELECT * FROM [cr].[getPurchaseDeliveryStockValue](@SourceOrderLineId)",
                                        "[cr].[updatePurchaseDeliveryInvoicedQuantity]", SourceLineId, Quantity)
                    End If

                Case TransactionType.PurchaseDelivery
                    UpdateLineQuantities("SELECT * FROM [cr].[getPurchaseInvoiceStockValue](@SourceOrderLineId)",
                                         "[cr].[updatePurchaseInvoiceDeliveredQuantity]", SourceLineId, Quantity)

                Case TransactionType.PurchaseCredit
                    UpdateLineQuantities("SELECT * FROM [cr].[getPurchaseInvoiceCreditStockValue](@SourceOrderLineId)",
                                         "[cr].[updatePurchaseInvoiceCreditedQuantity]", SourceLineId, Quantity)
                    UpdateLineQuantities("SELECT * FROM [cr].[getPurchaseReturnStockValue](@SourceOrderLineId)",
                                         "[cr].[updatePurchaseReturnCreditedQuantity]", SourceLineId, Quantity)

                Case TransactionType.PurchaseReturn
                    UpdateLineQuantities("SELECT * FROM [cr].[getPurchaseDeliveryReturnStockValue](@SourceOrderLineId)",
                                         "[cr].[updatePurchaseDeliveryReturnedQuantity]", SourceLineId, Quantity)
                    UpdateLineQuantities("SELECT * FROM [cr].[getPurchaseCreditStockValue](@SourceOrderLineId)",
                                         "[cr].[updatePurchaseCreditReturnedQuantity]", SourceLineId, Quantity)
                    UpdateLineQuantities("SELECT * FROM [cr].[getPurchaseInvoiceReturnStockValue](@SourceOrderLineId)",
                                         "[cr].[updatePurchaseInvoiceReturnedQuantity]", SourceLineId, Quantity)
            End Select

        End Sub

        Private Sub UpdateLineQuantities(ByVal commandText As String,
                                         ByVal routineName As String,
                                         ByVal SourceOrderLineId As Integer,
                                         ByVal Quantity As Decimal)
            UpdateLineQuantities(commandText, routineName, SourceOrderLineId, Quantity, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Runs the same ordered walk as GetCost but writes each allocated slice through
        ''' UpdateLineQty, keyed by the row's LineId. For example, Quantity 5 over outstanding 3 and
        ''' 4 writes 3 to the first line and 2 to the second.
        ''' </summary>
        Private Sub UpdateLineQuantities(ByVal commandText As String,
                                         ByVal routineName As String,
                                         ByVal SourceOrderLineId As Integer,
                                         ByVal Quantity As Decimal,
                                         ByVal UnitCost As Nullable(Of Decimal),
                                         ByVal Decimals As Nullable(Of Integer))

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("{0} ORDER BY TransactionDate ASC, BatchNo ASC, SequenceNo ASC", commandText)
                    cmd.Parameters.AddWithValue("@SourceOrderLineId", SourceOrderLineId)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())

                        While dr.Read()

                            Dim outstandingQty As Decimal = dr.GetDecimal("OutstandingQuantity")

                            If (Quantity = 0) Then Exit While

                            If Math.Abs(Quantity) <= Math.Abs(outstandingQty) Then

                                ' The whole remainder is written to this line and then zeroed, so
                                ' the next row read ends the loop.
                                UpdateLineQty(routineName, dr.GetInteger("LineId"), Quantity, UnitCost, Decimals)
                                Quantity -= Quantity

                            Else

                                Quantity -= outstandingQty
                                ' The call uses outstandingQty, not the reduced Quantity, so the
                                ' line above does not change what is written.
                                UpdateLineQty(routineName, dr.GetInteger("LineId"), outstandingQty, UnitCost, Decimals)

                            End If

                        End While

                    End Using

                End Using
            End Using
        End Sub

        Private Sub UpdateLineQty(ByVal routineName As String, ByVal LineId As Integer, ByVal Quantity As Decimal, ByVal UnitCost As Nullable(Of Decimal), ByVal Decimals As Nullable(Of Integer))
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = routineName
                    cmd.Parameters.AddWithValue("@LineId", LineId)
                    cmd.Parameters.AddWithValue("@Quantity", Quantity)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    If Decimals.HasValue Then cmd.Parameters.AddWithValue("@DecimalRounding", Decimals)
                    If UnitCost.HasValue Then
                        ' The cost is quantity times unit cost, rounded to Decimals places away
                        ' from zero, so 3 × 1.005 = 3.015 at 2 places becomes 3.02. Decimals must
                        ' have a value whenever UnitCost does, and the callers in this module pass
                        ' both or neither.
                        cmd.Parameters.AddWithValue("@Cost", Math.Round(Quantity * UnitCost.Value, Decimals.Value, MidpointRounding.AwayFromZero))
                    End If
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

    End Module

End Namespace
