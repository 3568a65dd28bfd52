' Defines the purchase order business object: a purchase transaction whose lines can come from a
' suggested-order screen or from another purchase document, or be trimmed back to what has been
' delivered or invoiced. Suggested orders enter through AddSuggestOrderDocument, which fills the
' header and then calls GenerateSuggestOrderLinePurchaseOrderLines for each suggestion while
' list-change events are muted. Deliveries, invoices and credits call the shared UpdateOrder
' overloads, which mute their own line events before passing to the interface-based UpdateOrder.
' UpdateQuantities writes line quantities back through the private UpdateLineQuantitiesCommand and
' then refreshes each referenced order's status.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.Transaction
    <Serializable>
    Partial Public Class PurchaseOrder
        Inherits PurchaseTransaction(Of PurchaseOrder, PurchaseOrderLineList, PurchaseOrderLine)

#Region " Authorisation Rules "

        ''' <summary>
        ''' A processed order can never be saved, whatever the base class allows.
        ''' </summary>
        Public Overrides ReadOnly Property IsSavable As Boolean
            Get
                Return MyBase.IsSavable AndAlso Not IsProcessed
            End Get
        End Property

#End Region

#Region " Common Properties & Methods "

        ''' <summary> The Type of Transaction </summary>
        ''' <value></value>
        ''' <returns>The Transaction Type</returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property TransactionType() As TransactionType
            Get
                Return TransactionType.PurchaseOrder
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing rather than an empty list, so callers must handle a null list for
        ''' orders.
        ''' </summary>
        Public Overrides ReadOnly Property AllowedSourceTransactionTypes As List(Of TransactionType)
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary> Runs series of processes which cleans lines up on order which are no longer valid and maintains integrity of transaction. </summary>
        ''' <remarks></remarks>
        Public Sub CleanseOrder()
            ' Loops over a ToList snapshot so Lines.Remove can run inside the loop without
            ' changing the collection being walked. The branches are tested in order: unused lines
            ' are dropped; a used line with nothing invoiced and nothing net delivered gets an
            ' order quantity of zero; otherwise the order quantity becomes the larger of net
            ' delivered and net invoiced, and a tie goes to delivered. For example, net delivered
            ' 5 and net invoiced 3 gives 5, while delivered 2 and invoiced 4 gives 4.
            Lines.ToList.ForEach(
                Sub(obj)
                    'Remove the unused line
                    If Not obj.LineUsed Then
                        Lines.Remove(obj)
                        'Reset the order quantity if the line has no deliveries or invoices linked
                        'for that given line.
                    ElseIf obj.QuantityInvoiced = 0D AndAlso obj.QuantityNetDelivered = 0D Then
                        obj.QuantityOrder = 0D
                        'Set the order quantity to be the same as the net delivery 
                    ElseIf obj.QuantityNetDelivered >= obj.QuantityNetInvoiced Then
                        obj.QuantityOrder = obj.QuantityNetDelivered
                        'Set the order quantity to be the same as the net invoice 
                    ElseIf obj.QuantityNetInvoiced > obj.QuantityNetDelivered Then
                        obj.QuantityOrder = obj.QuantityNetInvoiced
                    End If
                End Sub)
        End Sub

        ''' <summary>
        ''' Re-runs the Lines rules, including the two that AddBusinessRules attaches to Lines, only
        ''' when the line list itself raised the change and its events are on. The bulk-add paths
        ''' mute RaiseListChangedEvents, so they skip a rule pass for each added line and check once
        ''' at the end instead.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If Lines.RaiseListChangedEvents AndAlso TypeOf e.ChildObject Is PurchaseOrderLineList Then
                CheckRules(_LinesProperty)
            End If
        End Sub

        Protected Overrides Function GetShortTransactionName() As String
            Return "Order"
        End Function

        Protected Overrides Function GetBatchNo() As Integer
            'Purchase Order does not use the batch class a
            'a method of record keeping for orders.
            Return 0
        End Function

        ''' <summary>
        ''' Copies the header from a suggestion header and its root parent, then adds lines.
        ''' Analysis code and project are copied only when the creditor defaults set them at header
        ''' level. Price entry is forced to exclusive to match the exclusive unit cost given to
        ''' every generated line. The reference is cleared when the supplier does not require one.
        ''' The transaction number is taken from the source only when this type has no auto-number
        ''' generator.
        ''' </summary>
        Friend Sub AddSuggestOrderDocument(source As PurchaseOrderHeaderSuggest)
            Supplier = source.SupplierId
            If Defaults.CR.AnalysisCodeLevel = TransactionLevelMethod.ByHeader Then AnalysisCode = source.RootParent.AnalysisCode
            If Defaults.CR.ProjectLevel = TransactionLevelMethod.ByHeader Then Project = source.RootParent.Project
            TransactionDate = source.RootParent.TransactionDate
            Location = source.LocationId
            PriceEntryMode = TransactionPriceMode.Exclusive
            If Not SupplierDetails.ReferenceRequired Then
                Reference = String.Empty
            Else
                Reference = source.RootParent.Reference
            End If
            If Not TransactionAutoNumber.UseAutoGenerator(Me.GetType()) Then
                TransactionNumber = source.RootParent.TransactionNumber
            End If
            ' The current flag is saved so the Finally block restores the caller's setting, not
            ' just True.
            Dim raiseEvents As Boolean = Lines.RaiseListChangedEvents
            Try
                ' With events muted, OnChildChanged does not recheck the Lines rules for each line
                ' added.
                Lines.RaiseListChangedEvents = False

                ' Add all lines via supplier --> product hierarchy
                source.SuggestedOrderLines.ToList.ForEach(Sub(obj) GenerateSuggestOrderLinePurchaseOrderLines(obj))
            Finally
                Lines.RaiseListChangedEvents = raiseEvents
                ' Because this is in Finally, rules and the Lines change notification run once
                ' after all lines are added, and also when adding fails part way.
                CheckRules(ValidationRuleState.OnFetch)
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' Suggestions that are not selected are skipped. When auto-allocation is on and customer
        ''' orders exceed supplier orders, the quantity to order is split across outstanding sales
        ''' order lines in the same unit of measure. Each split becomes an IC line linked to that
        ''' sales order line's id, and any leftover becomes an unlinked line with link id 0.
        ''' </summary>
        Private Sub GenerateSuggestOrderLinePurchaseOrderLines(line As PurchaseOrderLineSuggest)
            If line.Selected Then
                If Defaults.CR.AutoAllocateOnSuggestOrder AndAlso line.QuantityCustomerOrder > line.QuantitySupplierOrder Then
                    ' remaining counts down from the quantity to order as linked lines are
                    ' created.
                    Dim remaining As Decimal = line.QuantityToOrder

                    ' Only according to what the Supplier has allocated to the Customer should we give...
                    Dim orderDecrement As Decimal = line.QuantitySupplierOrder - line.OrderHistoryLines.Where(Function(obj) obj.TransactionTypeId.HasValue AndAlso
                                                                                                                            obj.TransactionTypeId.Value = TransactionType.PurchaseOrder AndAlso
                                                                                                                            obj.LinkedOrderLineId.HasValue).Sum(Function(obj) obj.QuantityOutstanding.GetValueOrDefault)

                    ' Identify any supply order lines...
                    For Each source In line.OrderHistoryLines.Where(Function(obj) obj.TransactionTypeId.HasValue AndAlso obj.TransactionTypeId.Value = TransactionType.SalesOrder AndAlso
                                                                    obj.UnitOfMeasureId = line.UnitOfMeasureId AndAlso
                                                                    obj.QuantityOutstanding.GetValueOrDefault - obj.QuantityAllocated.GetValueOrDefault > 0D).ToList

                        ' Copied into a local so the Sum lambda below compares against this sales
                        ' line's id.
                        Dim sourceOrderLineId As Integer = source.OrderLineId

                        ' Acquire what has been allocated to the specific Order Line Id...
                        Dim allocatedToCurrentLine As Decimal = line.OrderHistoryLines.Sum(Function(obj) If(obj.TransactionTypeId.HasValue AndAlso
                                                                                                               obj.TransactionTypeId.Value = TransactionType.PurchaseOrder AndAlso
                                                                                                               obj.LinkedOrderLineId.HasValue AndAlso obj.LinkedOrderLineId.Value = sourceOrderLineId, obj.QuantityOutstanding.GetValueOrDefault, 0D))

                        ' How much is actually outstanding...
                        Dim qtyOutstanding As Decimal = If(remaining >= source.QuantityOutstanding.GetValueOrDefault - source.QuantityAllocated.GetValueOrDefault - allocatedToCurrentLine,
                                                           source.QuantityOutstanding.GetValueOrDefault - source.QuantityAllocated.GetValueOrDefault - allocatedToCurrentLine,
                                                           remaining - allocatedToCurrentLine)

                        ' Ignore what has been linked to the current Puchase Order...
                        Dim quantityToAllocate As Decimal = qtyOutstanding

                        ' Before this line, qtyOutstanding is the sales line's free quantity
                        ' (outstanding minus allocated minus what linked purchase order lines
                        ' already cover) when remaining can cover it, and otherwise remaining less
                        ' that linked amount. This line takes away any unlinked supplier quantity
                        ' still held in orderDecrement, floored at zero, and the next line lowers
                        ' orderDecrement by what was used up. Example: free 5, remaining 8 and
                        ' orderDecrement 3 give 2 to order and leave orderDecrement at 0.
                        qtyOutstanding = If(orderDecrement <= 0D, qtyOutstanding, If(orderDecrement >= qtyOutstanding, 0D, qtyOutstanding - orderDecrement))

                        ' Store the difference is order decrement hasn't been solely consumed by the current Purchase Order Line Id...
                        orderDecrement -= quantityToAllocate - qtyOutstanding

                        ' A sales line already fully covered by existing supply adds nothing, and
                        ' remaining falls only by what is actually ordered.
                        If qtyOutstanding > 0D Then

                            remaining -= qtyOutstanding

                            ' Each linked line passes source.OrderLineId as its last argument; the
                            ' leftover and non-allocating paths pass 0 instead.
                            DirectCast(Lines.AddNew(PurchaseLineType.IC, True), ICPurchaseOrderLine).
                                PopulateSuggestOrderLineData(line.RootParent.Project, line.RootParent.AnalysisCode,
                                                             line.ProductId, line.LocationId, line.UnitOfMeasureId, qtyOutstanding,
                                                             line.UnitCostExclusive, source.OrderLineId)
                        End If
                        ' Stops scanning sales lines once the whole quantity to order has been
                        ' linked.
                        If remaining = 0D Then Exit For
                    Next

                    ' Any quantity not linked to a sales line becomes one more unlinked line. For
                    ' example, 8 to order with 5 linked leaves a line of 3.
                    If remaining > 0D Then
                        DirectCast(Lines.AddNew(PurchaseLineType.IC, True), ICPurchaseOrderLine).
                            PopulateSuggestOrderLineData(line.RootParent.Project, line.RootParent.AnalysisCode,
                                                         line.ProductId, line.LocationId, line.UnitOfMeasureId, remaining,
                                                         line.UnitCostExclusive, 0)
                    End If
                Else
                    ' Without auto-allocation, or when supplier orders already meet customer
                    ' orders, the whole quantity to order goes on a single unlinked line.
                    DirectCast(Lines.AddNew(PurchaseLineType.IC, True), ICPurchaseOrderLine).
                                PopulateSuggestOrderLineData(line.RootParent.Project, line.RootParent.AnalysisCode,
                                                             line.ProductId, line.LocationId, line.UnitOfMeasureId, line.QuantityToOrder,
                                                             line.UnitCostExclusive, 0)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Mutes the delivery's line events during the order update and restores the earlier
        ''' setting in Finally, even if the update throws. Deliveries and invoices pass True to the
        ''' interface overload; credits pass False.
        ''' </summary>
        Public Shared Sub UpdateOrder(Transaction As PurchaseDelivery)
            Dim raiseEvents As Boolean = Transaction.Lines.RaiseListChangedEvents
            Try
                Transaction.Lines.RaiseListChangedEvents = False
                PurchaseOrder.UpdateOrder(DirectCast(Transaction, IPurchaseTransaction), True)
            Finally
                Transaction.Lines.RaiseListChangedEvents = raiseEvents
            End Try
        End Sub

        ''' <summary>
        ''' Same muting and restore as the delivery overload, applied to an invoice's lines.
        ''' </summary>
        Public Shared Sub UpdateOrder(Transaction As PurchaseInvoice)
            Dim raiseEvents As Boolean = Transaction.Lines.RaiseListChangedEvents
            Try
                Transaction.Lines.RaiseListChangedEvents = False
                PurchaseOrder.UpdateOrder(DirectCast(Transaction, IPurchaseTransaction), True)
            Finally
                Transaction.Lines.RaiseListChangedEvents = raiseEvents
            End Try
        End Sub

        ''' <summary>
        ''' A credit updates the order only when at least one line has a non-zero order quantity and
        ''' no return quantity. So a credit whose ordered lines all carry returns leaves the order
        ''' alone.
        ''' </summary>
        Public Shared Sub UpdateOrder(Transaction As PurchaseCredit)
            Dim raiseEvents As Boolean = Transaction.Lines.RaiseListChangedEvents
            Try
                Transaction.Lines.RaiseListChangedEvents = False
                If Transaction.Lines.Cast(Of IPurchaseTransactionLine).Any(Function(obj) obj.QuantityForOrder <> 0D AndAlso obj.QuantityReturn = 0D) Then
                    PurchaseOrder.UpdateOrder(DirectCast(Transaction, IPurchaseTransaction), False)
                End If
            Finally
                Transaction.Lines.RaiseListChangedEvents = raiseEvents
            End Try
        End Sub

        Private Shared Function CreatePurchaseOrderHeader(Transaction As IPurchaseTransaction) As PurchaseOrder
            Dim PurchaseOrder As PurchaseOrder = NewObject(Transaction, True, False)

            With PurchaseOrder
                .ExtendedProperties.CopyExtendedProperties(DirectCast(Transaction, IExtendedProperty))
                .AutoGeneratedTransaction = True
                .OrderSupplier = Transaction.OrderSupplier
                If Transaction.Defaults.CR.EnterOrderDetails AndAlso (Transaction.TransactionType = TransactionType.PurchaseDelivery OrElse Transaction.TransactionType = TransactionType.PurchaseInvoice) Then
                    .Reference = Transaction.OrderReference
                Else
                    .Reference = Transaction.Reference
                End If
                .AnalysisCode = Transaction.AnalysisCode
                .Project = Transaction.Project
                .TransactionDate = Transaction.TransactionDate
                .DeliveryDate = Transaction.DeliveryDate
                .Notes = Transaction.Notes
                .DeliveryInstructions = Transaction.DeliveryInstructions
                .PriceEntryMode = Transaction.PriceEntryMode

                If .CanWriteProperty(_DeliveryDateProperty.Name) Then .DeliveryDate = Transaction.DeliveryDate
                ' IsAutomatic is copied only where write access allows; otherwise it keeps its
                ' default, which the number test below then uses.
                If .CanWriteProperty("IsAutomatic") Then .IsAutomatic = Transaction.IsOrderAutomatic
                If Not .IsAutomatic Then
                    If Transaction.Defaults.CR.EnterOrderDetails AndAlso (Transaction.TransactionType = TransactionType.PurchaseDelivery OrElse Transaction.TransactionType = TransactionType.PurchaseInvoice) Then
                        .TransactionNumber = Transaction.OrderNumber
                    Else
                        .TransactionNumber = Transaction.TransactionNumber
                    End If
                End If

                .CheckRules(ValidationRuleState.OnFetch)
                If Transaction.CurrencyDetails.IsValid AndAlso Not Transaction.CurrencyDetails.IsBaseCurrency Then
                    ' BypassPropertyChecks sets both exchange values without authorisation or rule
                    ' checks, after CheckRules has already run above.
                    Using .BypassPropertyChecks
                        .ExchangeRateIsFixed = Transaction.ExchangeRateIsFixed
                        .ExchangeRate = Transaction.ExchangeRate
                    End Using
                End If
            End With

            Return PurchaseOrder
        End Function

        ''' <summary>
        ''' Adds an order line of the same account type as the source line and returns it through
        ''' the function name. The Select Case copies only the fields that fit each type: IC takes
        ''' location and unit; JC takes cost centre, category and stage; JS takes those plus second
        ''' account and unit; SV takes second account and unit; SP takes both accounts, location and
        ''' unit. The order quantity is the source's QuantityForOrder.
        ''' </summary>
        Private Shared Function AddNewOrderLine(order As PurchaseOrder, line As IPurchaseTransactionLine) As IPurchaseTransactionLine
            AddNewOrderLine = order.Lines.AddNew(line.AccountType, True)

            With AddNewOrderLine
                .ExtendedProperties.CopyExtendedProperties(DirectCast(line, IExtendedProperty))

                .Account = line.Account
                Select Case AddNewOrderLine.AccountType
                    Case PurchaseLineType.IC
                        .Location = line.Location
                        .UnitOfMeasure = line.UnitOfMeasure
                    Case PurchaseLineType.JC
                        .CostCentre = line.CostCentre
                        .CostCategory = line.CostCategory
                        .Stage = line.Stage
                    Case PurchaseLineType.JS
                        .CostCentre = line.CostCentre
                        .CostCategory = line.CostCategory
                        .Stage = line.Stage
                        .Account2 = line.Account2
                        .UnitOfMeasure = line.UnitOfMeasure
                    Case PurchaseLineType.SV
                        .Account2 = line.Account2
                        .UnitOfMeasure = line.UnitOfMeasure
                    Case PurchaseLineType.SP
                        .Account = line.Account
                        .Account2 = line.Account2
                        .Location = line.Location
                        .UnitOfMeasure = line.UnitOfMeasure
                End Select

                .AnalysisCode = line.AnalysisCode
                .DeliveryDate = line.DeliveryDate
                .Description = line.Description
                .TaxCode = line.TaxCode
                .QuantityOrder = line.QuantityForOrder

                ' Only the unit cost that matches the order's price entry mode is copied; the
                ' other side is left to the line.
                If order.PriceEntryMode = TransactionPriceMode.Exclusive Then
                    .UnitCostExclusive = line.UnitCostExclusive
                Else
                    .UnitCostInclusive = line.UnitCostInclusive
                End If

                .DiscountPercentage = line.DiscountPercentage
                .PricingMethod = line.PricingMethod
                .Notes = line.Notes

                ' JC lines never copy the project.
                If .AccountType <> PurchaseLineType.JC Then .Project = line.Project

                If .AccountType = PurchaseLineType.JS OrElse .AccountType = PurchaseLineType.JC OrElse .AccountType = PurchaseLineType.SV Then
                    ' The charge is scaled per unit: the source charge divided by the source
                    ' quantity, times this line's quantity. For example, a charge of 100 over 4
                    ' units, with 2 units here, gives 50.
                    .Charge = line.Charge.SafeDivide(line.Quantity) * .Quantity
                End If
            End With
        End Function

        ''' <summary>
        ''' Requisitions and orders return at once. For any other transaction, lines whose source is
        ''' an order send their deliver, invoice, return and credit quantities to SourceOrderLineId
        ''' when the transaction is an invoice, delivery, credit or return; lines from other sources
        ''' send theirs regardless. Each send is a separate data portal call, and the command skips
        ''' ids of zero or less.
        ''' </summary>
        Public Shared Sub UpdateQuantities(Transaction As IPurchaseTransaction)
            ' Whilst creating a Pruchase Order or Purchase Requisition... Quantities
            ' do not need to be handled internally within the trans...
            If TypeOf Transaction Is PurchaseRequisition OrElse TypeOf Transaction Is PurchaseOrder Then Return
            ' Update any of the source order line quantities if applicable
            For Each line As IPurchaseTransactionLine In Transaction.Lines
                ' Compares against the class name, so SourceDocumentType holds the type name as
                ' text.
                If line.SourceDocumentType = GetType(PurchaseOrder).Name Then
                    If TypeOf Transaction Is PurchaseInvoice OrElse TypeOf Transaction Is PurchaseDelivery Then
                        DataPortal.Execute(New UpdateLineQuantitiesCommand(line.SourceOrderLineId, line.QuantityDeliver, line.QuantityInvoice, line.QuantityReturn, line.QuantityCredit))
                    ElseIf TypeOf Transaction Is PurchaseCredit OrElse TypeOf Transaction Is PurchaseReturn Then
                        DataPortal.Execute(New UpdateLineQuantitiesCommand(line.SourceOrderLineId, line.QuantityDeliver, line.QuantityInvoice, line.QuantityReturn, line.QuantityCredit))
                    End If
                Else
                    DataPortal.Execute(New UpdateLineQuantitiesCommand(line.SourceOrderLineId, line.QuantityDeliver, line.QuantityInvoice, line.QuantityReturn, line.QuantityCredit))
                End If
            Next

            ' Distinct runs the status procedure once for each order, even when several lines
            ' point to the same one.
            For Each purchaseOrderId In Transaction.Lines.Cast(Of IPurchaseTransactionLine).Select(Function(pod) pod.SourceOrderId).Distinct
                ScalarCommand.ExecuteNonQuery("[cr].[updatePurchaseOrderStatus]", "@PurchaseOrderId", purchaseOrderId, True)
            Next

        End Sub

        ''' <summary>
        ''' Adds order rules on top of the base transaction rules. They cover duplicate auto-numbers
        ''' in the order table, line deletion after processing, the invoice supplier following the
        ''' order supplier, a warning on a duplicate reference for the same supplier, plus
        ''' PreventDuplicateTransactionNumber on the number and MinimumOrderAndFreeFreightValidate
        ''' on Lines. The trailing integers on the generic AddRule calls are CSLA rule priorities.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf CommonRules.NoDuplicateAutoTransactionNumberAllowed,
                                    New CommonRules.NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name,
                                                                                      _IsAutomaticProperty.Name, "[cr].[PurchaseOrder]", "PurchaseOrderNumber", "PurchaseOrderId", Nothing))
            ValidationRules.AddRule(AddressOf PreventDeleteOfProcessedLines, _LinesProperty)
            ValidationRules.AddRule(Of PurchaseOrder)(AddressOf OrderSupplierUpdated, _OrderSupplierProperty, 0)
            ValidationRules.AddRule(AddressOf CommonRules.WarnOnDuplicateReference, New CommonRules.NoDuplicateReferenceAllowedArgs(_ReferenceProperty, _OrderSupplierProperty, "[cr].[PurchaseOrder]", "PurchaseOrderId", "SupplierId", "Reference", GetType(PurchaseOrder).Name.ToFriendlyName, Nothing))
            ValidationRules.AddRule(Of PurchaseOrder)(AddressOf PreventDuplicateTransactionNumber, _TransactionNumberProperty, 1)
            ValidationRules.AddRule(AddressOf MinimumOrderAndFreeFreightValidate, _LinesProperty)
        End Sub

        ''' <summary>
        ''' Acts only when the rule fires from a property change, so fetches and bulk rule checks do
        ''' not overwrite the invoice supplier. The invoice supplier becomes the order supplier's
        ''' head office when that is non-zero, and otherwise the order supplier itself. LoadProperty
        ''' raises no change event, so the invoice supplier's rules are checked explicitly. It
        ''' always returns True, so it never breaks.
        ''' </summary>
        Private Shared Function OrderSupplierUpdated(ByVal target As PurchaseOrder, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.PropertyHasChanged Then Return True

            If target.OrderSupplierDetails.HeadOffice <> 0 Then
                target.LoadProperty(_InvoiceSupplierProperty, target.OrderSupplierDetails.HeadOffice)
                target.CheckRules(_InvoiceSupplierProperty)
            Else
                target.LoadProperty(_InvoiceSupplierProperty, target.OrderSupplier)
                target.CheckRules(_InvoiceSupplierProperty)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Breaks only when the order is processed and the line list holds deleted lines, so such
        ''' deletions show as a broken rule on Lines and, through IsValid, block saving.
        ''' </summary>
        Private Shared Function PreventDeleteOfProcessedLines(ByVal target As PurchaseOrder, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed AndAlso target.Lines.ContainsDeleted Then
                e.Description = "Cannot delete lines after order has been processed"
                Return False
            End If
            Return True
        End Function

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Private, so instances come only from the shared factory methods and the data portal.
        ''' </summary>
        Private Sub New()
            ' must use factory
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Looks up the order id by order number in one scalar query, passing the number as a
        ''' parameter; only the fixed table and column names are formatted into the text. It then
        ''' loads by id. An unknown number throws DoesNotExistException rather than returning
        ''' Nothing.
        ''' </summary>
        Public Overloads Shared Function GetObject(ByVal sourceObject As ITransaction, ByVal transactionNumber As String) As PurchaseOrder
            Dim Id As Integer?
            Id = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber", "PurchaseOrderId", "[cr].[PurchaseOrder]", "PurchaseOrderNumber"),
                                                    "@TransactionNumber", transactionNumber)

            If Id.HasValue Then
                Return GetObject(sourceObject, Id.Value)
            Else
                Throw New DoesNotExistException(GetType(PurchaseOrder))
            End If
        End Function

        ''' <summary>
        ''' A new order starts with an empty line list, so Lines is never Nothing on a created
        ''' order.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            LoadProperty(_LinesProperty, PurchaseOrderLineList.NewList)
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The delete is logged first, then the order is removed by the delete procedure on the
        ''' platform connection.
        ''' </summary>
        Protected Overrides Sub OnDelete(Id As Integer)
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(Id, Me.GetType(), ApplicationLogAction.Delete)
                Using cmd As SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[deletePurchaseOrder]"
                    With cmd
                        .Parameters.AddWithValue("@PurchaseOrderId", Id)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Serializable so CSLA's data portal can carry one order line's id and four quantities to
        ''' where the stored procedure runs.
        ''' </summary>
        <Serializable>
        Private Class UpdateLineQuantitiesCommand
            Inherits CommandBase

            Public ReadOnly Property QuantityDeliver As Decimal
                Get
                    Return _quantityDeliver
                End Get
            End Property
            Private _quantityDeliver As Decimal

            Public ReadOnly Property QuantityInvoice As Decimal
                Get
                    Return _quantityInvoice
                End Get
            End Property
            Private _quantityInvoice As Decimal

            Public ReadOnly Property QuantityReturn As Decimal
                Get
                    Return _quantityReturn
                End Get
            End Property
            Private _quantityReturn As Decimal

            Public ReadOnly Property QuantityCredit As Decimal
                Get
                    Return _quantityCredit
                End Get
            End Property
            Private _quantityCredit As Decimal

            Public ReadOnly Property OrderLineId As Integer
                Get
                    Return _orderLineId
                End Get
            End Property
            Private _orderLineId As Integer

            ''' <summary>
            ''' The parameters run deliver, invoice, return, credit, and UpdateQuantities passes its
            ''' values in that order.
            ''' </summary>
            Public Sub New(OrderLineId As Integer, QuantityDeliver As Decimal, QuantityInvoice As Decimal, QuantityReturn As Decimal, QuantityCredit As Decimal)
                Me._orderLineId = OrderLineId
                Me._quantityDeliver = QuantityDeliver
                Me._quantityInvoice = QuantityInvoice
                Me._quantityCredit = QuantityCredit
                Me._quantityReturn = QuantityReturn
            End Sub

            ''' <summary>
            ''' Ids of zero or less are skipped, so lines with no source order line cause no
            ''' database call.
            ''' </summary>
            Protected Overrides Sub DataPortal_Execute()
                If OrderLineId > 0 Then
                    Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                        Using cmd As SqlCommand = cm.Connection.CreateCommand
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandText = "[cr].[updatePurchaseOrderLineQuantities]"
                            With cmd
                                .Parameters.AddWithValue("@PurchaseOrderLineId", Me._orderLineId)
                                .Parameters.AddWithValue("@QuantityDelivered", Me._quantityDeliver)
                                .Parameters.AddWithValue("@QuantityInvoiced", Me._quantityInvoice)
                                .Parameters.AddWithValue("@QuantityCredited", Me._quantityCredit)
                                .Parameters.AddWithValue("@QuantityReturned", Me._quantityReturn)
                                .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                                .ExecuteNonQuery()
                            End With
                        End Using
                    End Using
                End If
            End Sub
        End Class

#End Region

    End Class

End Namespace
