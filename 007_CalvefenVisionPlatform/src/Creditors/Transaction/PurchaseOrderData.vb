Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Security

Namespace Creditors.Transaction

    ''' <summary>
    ''' The purchase order's orders made for other purchase documents, its duplicate number rule and
    ''' its data access.
    ''' </summary>
    Partial Public Class PurchaseOrder

#Region " Orders For Other Documents "

        ''' <summary>
        ''' A return, like a credit, only orders lines that back-order without returning anything.
        ''' </summary>
        Public Shared Sub UpdateOrder(Transaction As PurchaseReturn)
            Dim raiseEvents As Boolean = Transaction.Lines.RaiseListChangedEvents
            Try
                Transaction.Lines.RaiseListChangedEvents = False
                UpdateOrder(DirectCast(Transaction, IPurchaseTransaction), False)
            Finally
                Transaction.Lines.RaiseListChangedEvents = raiseEvents
            End Try
        End Sub

        ''' <summary>
        ''' Lines of a delivery, invoice or credit that were entered without an order get one: a
        ''' purchase order is made and processed for them and each line is linked to its order
        ''' line. receivesGoods is False for a credit, where only lines that return nothing are
        ''' ordered.
        ''' </summary>
        Public Shared Sub UpdateOrder(Transaction As IPurchaseTransaction, receivesGoods As Boolean)
            Dim toOrder As List(Of IPurchaseTransactionLine) = Transaction.Lines.Cast(Of IPurchaseTransactionLine).
                Where(Function(obj) obj.SourceOrderLineId = 0 AndAlso obj.Account <> 0 AndAlso obj.QuantityForOrder <> 0D AndAlso
                                    (receivesGoods OrElse obj.QuantityReturn = 0D)).ToList
            If toOrder.Count = 0 Then Return

            Dim order As PurchaseOrder = CreatePurchaseOrderHeader(Transaction)
            Dim orderLines As New List(Of IPurchaseTransactionLine)
            Try
                order.Lines.RaiseListChangedEvents = False
                toOrder.ForEach(Sub(line) orderLines.Add(AddNewOrderLine(order, line)))
            Finally
                order.Lines.RaiseListChangedEvents = True
                order.PropertyHasChanged(_LinesProperty.Name)
            End Try
            order = order.Process()

            ' The processed order's lines keep the order they were added in, so each source line
            ' is linked to the order line made from it.
            For index As Integer = 0 To toOrder.Count - 1
                toOrder(index).SourceOrderId = order.Id
                toOrder(index).SourceOrderLineId = order.Lines(index).Id
                toOrder(index).SourceDocumentId = order.Id
                toOrder(index).SourceDocumentType = GetType(PurchaseOrder).Name
                toOrder(index).SourceDocumentNumber = order.TransactionNumber
                toOrder(index).SourceLineId = order.Lines(index).Id
            Next
        End Sub

        ''' <summary>
        ''' Moves what is still outstanding on each line of source (ordered less the larger of net
        ''' delivered and net invoiced, e.g. 10 ordered and 4 delivered moves 6) onto a new line of
        ''' target, and reduces the source line by it. Returns whether anything moved.
        ''' </summary>
        Friend Shared Function MoveOutstandingLines(source As PurchaseOrder, target As PurchaseOrder) As Boolean
            Dim moved As Boolean = False
            For Each line As PurchaseOrderLine In source.Lines.ToList
                Dim outstanding As Decimal = line.QuantityOrder - Math.Max(line.QuantityNetDelivered, line.QuantityNetInvoiced)
                If outstanding = 0D Then Continue For
                AddNewOrderLine(target, line).QuantityOrder = outstanding
                line.QuantityOrder -= outstanding
                moved = True
            Next
            Return moved
        End Function

#End Region

#Region " Validation "

        ''' <summary>
        ''' A typed number on a new order may not already be a purchase delivery number, since
        ''' deliveries and invoices carry order numbers.
        ''' </summary>
        Private Shared Function PreventDuplicateTransactionNumber(ByVal target As PurchaseOrder, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If Not target.IsNew OrElse TransactionAutoNumber.UseAutoGenerator(target.GetType) Then Return True
            Dim args As New Validation.CommonRules.NoDuplicatesAllowedArgs(_TransactionNumberProperty, "[cr].[PurchaseDelivery]", "PurchaseDeliveryNumber", "PurchaseDeliveryId", Nothing)
            If Not Validation.CommonRules.NoDuplicatesAllowed(target, args) Then
                e.Description = "A Purchase Delivery with this value already exists"
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Data Access "

        Protected Overrides Sub OnFetch(Id As Integer)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getPurchaseOrder]"
                    cmd.Parameters.AddWithValue("@PurchaseOrderId", Id)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If Not dr.Read Then Throw New DoesNotExistException(GetType(PurchaseOrder))
                        With dr
                            LoadProperty(_IdProperty, .GetInteger("PurchaseOrderId"))
                            LoadProperty(_TransactionNumberProperty, .GetString("PurchaseOrderNumber"))
                            LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)
                            LoadProperty(_OrderSupplierProperty, .GetInteger("OrderSupplierId"))
                            LoadProperty(_InvoiceSupplierProperty, .GetInteger("InvoiceSupplierId"))
                            LoadProperty(_ReferenceProperty, .GetString("Reference"))
                            LoadProperty(_DeliveryInstructionsProperty, .GetString("DeliveryInstructions"))
                            LoadProperty(_DeliveryMethodProperty, .GetInteger("DeliveryMethodId"))
                            LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                            LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                            LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                            LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                            LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                            LoadProperty(_NotesProperty, .GetString("Notes"))
                            LoadProperty(_ExchangeRateProperty, .GetDecimal("ExchangeRate"))
                            LoadProperty(_ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))
                            LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                            LoadProperty(_PriceEntryModeProperty, If(.GetBoolean("TaxInclusive"), TransactionPriceMode.Inclusive, TransactionPriceMode.Exclusive))
                            If .GetBoolean("IsPosted") Then MarkProcessed()
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            .NextResult()
                            LoadProperty(_LinesProperty, PurchaseOrderLineList.GetList(dr, CurrencyDetails))
                        End With
                    End Using
                End Using
            End Using
        End Sub

        Protected Overrides Sub OnInsertUpdate(IsPosted As Boolean)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                If IsAutomatic AndAlso IsNew Then LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[mergePurchaseOrder]"
                    Dim idParameter As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@PurchaseOrderId", Me.Id)
                    idParameter.Direction = ParameterDirection.InputOutput
                    Dim lastModified As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
                    lastModified.Direction = ParameterDirection.InputOutput
                    With cmd.Parameters
                        .AddWithValue("@PurchaseOrderNumber", TransactionNumber)
                        .AddWithValue("@OrderSupplierId", OrderSupplier)
                        .AddWithValue("@InvoiceSupplierId", InvoiceSupplier)
                        .AddWithValue("@Reference", Reference)
                        .AddWithValue("@TransactionDate", TransactionDate)
                        .AddWithValue("@DeliveryDate", DeliveryDate)
                        .AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                        .AddWithValue("@IsPosted", IsPosted)
                        .AddWithValue("@AnalysisCodeId", AnalysisCode)
                        .AddWithValue("@ProjectId", Project)
                        .AddWithValue("@LocationId", Location)
                        .AddWithValue("@AutoGenerated", AutoGeneratedTransaction)
                        .AddWithValue("@TaxInclusive", PriceEntryMode = TransactionPriceMode.Inclusive)
                        .AddWithValue("@Notes", Notes)
                        .AddWithValue("@CurrencyId", CurrencyDetails.Id)
                        .AddWithValue("@ExchangeRateIsFixed", ExchangeRateIsFixed)
                        .AddWithValue("@ExchangeRate", ExchangeRate)
                        .AddWithValue("@Total", BaseTotal)
                        .AddWithValue("@ForeignTotal", Total)
                        .AddWithValue("@DeliveryInstructions", DeliveryInstructions)
                        .AddWithValue("@DeliveryMethodId", DeliveryMethod)
                        .AddWithValue("@DiscountPercentage", DiscountPercentage)
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                    End With
                    cmd.ExecuteNonQuery()

                    _LastModifiedBy = Principal.CurrentPrincipal.UserName
                    _LastModifiedDateTime = Convert.ToDateTime(lastModified.Value)
                    If IsPosted Then
                        Admin.ApplicationLog.WriteEntry(Convert.ToInt32(idParameter.Value), Me.GetType, ApplicationLogAction.Process)
                    Else
                        Admin.ApplicationLog.WriteEntry(Convert.ToInt32(idParameter.Value), Me.GetType, If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Edit))
                    End If
                    If IsNew Then
                        LoadProperty(_IdProperty, Convert.ToInt32(idParameter.Value))
                        _CreatedBy = _LastModifiedBy
                        _CreationDateTime = _LastModifiedDateTime
                    End If

                    FieldManager.UpdateChildren(Me)

                    If IsPosted Then
                        ExtendedPropertyList.ArchiveCustomFields(Me, [Enum].GetName(GetType(TransactionType), TransactionType))
                        For Each line As PurchaseOrderLine In Lines
                            ExtendedPropertyList.ArchiveCustomFields(line, String.Format("{0}Line", [Enum].GetName(GetType(TransactionType), TransactionType)))
                        Next
                    End If
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
