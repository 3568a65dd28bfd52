' Defines the sales order business object. It decides which follow-on documents (pick, delivery,
' invoice) a processed order can raise, and its validation rules manage the order, delivery and
' invoice customers. After processing it can raise back-to-back purchase orders, grouped by
' supplier, for lines that are marked for it. Shared methods build and save a new order from
' another sales document's unsourced lines, and push the quantities other documents deliver,
' invoice, return or credit back onto the order lines they came from. Reads and deletes go through
' stored procedures, and the line updates go through a private data-portal command.
Imports Csla
Imports System.Data.SqlClient
Imports System.Security.Permissions
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Contacts
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.General
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Assembly
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Costing
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Customer
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.ExtendedProperties
Imports Calvefen.Vision.Platform.General.Resource
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Locking
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Serials
Imports Calvefen.Vision.Platform.Supplier

Namespace Debtors.Transaction

    <Serializable()> Partial Public Class SalesOrder
        Inherits SalesTransaction(Of SalesOrder, SalesOrderLineList, SalesOrderLine)

        ''' <summary>
        ''' Running tally, keyed as "productId-locationId", of the base-unit quantity that earlier
        ''' lines have already claimed from stock during one back-to-back run.
        ''' CreatePurchaseOrderHeader replaces it with an empty dictionary for each supplier group,
        ''' so the tally only counts lines of the same supplier.
        ''' </summary>
        Dim _stockUsedQuantity As SortedDictionary(Of String, Decimal)


#Region "Properties"

        ''' <summary>
        ''' A sales quote is the only possible source document, and only when the licence includes
        ''' sales quotes; otherwise the list is empty.
        ''' </summary>
        Public Overrides ReadOnly Property AllowedSourceTransactionTypes As List(Of TransactionType)
            Get
                Dim types As New List(Of TransactionType)
                If LicenseRights.ModuleRights.HasSalesQuotes Then
                    types.Add(TransactionType.SalesQuote)
                End If
                Return types
            End Get
        End Property

        Public Overrides ReadOnly Property TransactionType As TransactionType
            Get
                Return Enumerations.TransactionType.SalesOrder
            End Get
        End Property

        ''' <summary>
        ''' A processed order cannot be saved, even when the base rules would allow it.
        ''' </summary>
        Public Overrides ReadOnly Property IsSavable As Boolean
            Get
                Return MyBase.IsSavable AndAlso Not IsProcessed
            End Get
        End Property

#End Region

#Region "Methods"
        ''' <summary>
        ''' Returns 0 for every sales order, whatever its state.
        ''' </summary>
        Protected Overrides Function GetBatchNo() As Integer
            Return 0
        End Function

        ''' <summary>
        ''' Delivery, invoice and pick each use their own outstanding-quantity check; any other
        ''' target type is left to the base class.
        ''' </summary>
        Public Overrides Function CanCreateTransactionFrom(transactionType As TransactionType) As Boolean

            Select Case transactionType
                Case TransactionType.SalesDelivery
                    Return Me.CanDeliver
                Case TransactionType.SalesInvoice
                    Return Me.CanInvoice
                Case TransactionType.SalesPick
                    Return Me.CanPick
                Case Else
                    Return MyBase.CanCreateTransactionFrom(transactionType)
            End Select

        End Function

        ''' <summary>
        ''' A processed order can be picked, delivered or invoiced while some line still has that
        ''' much outstanding and the customer it goes to is active; picking also needs the
        ''' inventory licence.
        ''' </summary>
        Private ReadOnly Property CanPick As Boolean
            Get
                Return Licensing.LicenseRights.ModuleRights.HasInventoryLedgerMaintenance AndAlso CanDeliver
            End Get
        End Property

        Private ReadOnly Property CanDeliver As Boolean
            Get
                ' Only one line needs to be outstanding: with lines of 10 ordered and 10
                ' delivered, and 5 ordered and 3 delivered, the second line makes this true.
                Return IsProcessed AndAlso DeliveryCustomerDetails.Active AndAlso Lines.Any(Function(obj) obj.QuantityOrdered > obj.QuantityNetDelivered)
            End Get
        End Property

        Private ReadOnly Property CanInvoice As Boolean
            Get
                ' This is independent of delivery, so a fully delivered order can still be
                ' invoiced while its invoiced quantities lag behind.
                Return IsProcessed AndAlso InvoiceCustomerDetails.Active AndAlso Lines.Any(Function(obj) obj.QuantityOrdered > obj.QuantityNetInvoiced)
            End Get
        End Property

        ''' <summary>
        ''' Builds the reminder or exception text for a purchase order that could not be saved or
        ''' processed. It includes the supplier code and only the first broken rule of Error
        ''' severity, so warnings and any later errors are left out.
        ''' </summary>
        Private Function GenerateSaveErrorMessage(doc As PurchaseOrder) As String
            Dim message As String = String.Format("Cannot save Back to Back Order {0}{1}", Environment.NewLine, Environment.NewLine)

            ' A supplier id of zero or less is reported as invalid rather than looked up.
            If doc.Supplier > 0 Then
                message = String.Format("{0} Supplier Code: {1} {2}{3}", message, Creditors.SupplierDetailInfo.GetObject(doc.Supplier).Code, Environment.NewLine, Environment.NewLine)
            Else
                message = String.Format("{0} Invalid Supplier Code {1}{2}", message, Environment.NewLine, Environment.NewLine)
            End If

            Dim brokenRule = doc.BrokenRulesCollection.FirstOrDefault(Function(obj) obj.Severity = Csla.Validation.RuleSeverity.Error)
            If brokenRule IsNot Nothing Then
                message = String.Format("{0} {1} ", message, brokenRule.Description)
            End If

            Return message
        End Function

        ''' <summary>
        ''' Saves one supplier reminder per user, each carrying the same message. The setting "-2"
        ''' sends it to every user in the lookup list; any other value is read as comma-separated
        ''' user ids, and an entry that is not an integer makes Convert.ToInt32 throw before any
        ''' reminder is saved.
        ''' </summary>
        Private Sub SendReminder(errorMessage As String, supplierId As Integer)
            Dim users As New List(Of Integer)

            If Me.Defaults.DR.BackToBackOrderingReminderUsers = "-2" Then
                users = UserLookupInfoList.GetList().ToList().ConvertAll(Function(obj) obj.Id)
            Else
                users = Me.Defaults.DR.BackToBackOrderingReminderUsers.Split(","c).ToList().ConvertAll(Function(obj) Convert.ToInt32(obj))
            End If

            For Each userId As Integer In users
                ' A reminder object is obtained and saved on each pass, so each user gets a
                ' separate record.
                Dim reminder As SupplierReminder = SupplierReminder.GetObject(0, supplierId, True)
                reminder.AssignedUser = userId
                reminder.Description = errorMessage
                reminder.Save()
            Next
        End Sub

        ''' <summary>
        ''' Starts an unsaved purchase order for one supplier, dated like this order and referencing
        ''' this order's number, and resets the stock tally for the new supplier group.
        ''' </summary>
        Private Function CreatePurchaseOrderHeader(supplier As Integer) As PurchaseOrder
            _stockUsedQuantity = New SortedDictionary(Of String, Decimal)

            Dim order As PurchaseOrder = CalvefenTransactionBase(Of PurchaseOrder, PurchaseOrderLineList, PurchaseOrderLine).NewObject(Nothing, True, False)
            order.Supplier = supplier
            order.TransactionDate = TransactionDate
            order.Reference = TransactionNumber

            ' The project is copied only where it can be written. If that breaks a rule whose name
            ' mentions Project, the default back-to-back project replaces it; the replacement is
            ' not checked again here.
            If order.CanWriteProperty("Project") Then
                order.Project = Project
                If order.BrokenRulesCollection.Count > 0 Then
                    If order.BrokenRulesCollection.Any(Function(r) r.RuleName.Contains("Project")) Then
                        order.Project = Me.Defaults.DR.BackToBackOrderingProject
                    End If
                End If
            End If

            ' The analysis code follows the same copy-then-fall-back-to-default pattern as the
            ' project.
            If order.CanWriteProperty("AnalysisCode") Then
                order.AnalysisCode = AnalysisCode
                If order.BrokenRulesCollection.Count > 0 Then
                    If order.BrokenRulesCollection.Any(Function(r) r.RuleName.Contains("AnalysisCode")) Then
                        order.AnalysisCode = Me.Defaults.DR.BackToBackOrderingAnalysisCode
                    End If
                End If
            End If

            Return order
        End Function

        ''' <summary>
        ''' Adds to the tally for a product and location, starting a new entry on first use.
        ''' </summary>
        Private Sub AddToStockUsed(Id As String, valueToAdd As Decimal)
            If _stockUsedQuantity.ContainsKey(Id) Then
                _stockUsedQuantity(Id) += valueToAdd
            Else
                _stockUsedQuantity.Add(Id, valueToAdd)
            End If
        End Sub

        ''' <summary>
        ''' Returns zero for a product and location that no earlier line has touched.
        ''' </summary>
        Private Function StockUsed(Id As String) As Decimal
            If _stockUsedQuantity.ContainsKey(Id) Then
                Return _stockUsedQuantity(Id)
            Else
                Return 0D
            End If
        End Function

        ''' <summary>
        ''' Raises the back-to-back purchase orders of a processed order: one for each supplier, with
        ''' a line for each of this order's lines that can be ordered back to back, taken in line
        ''' order and linked back to it. Always orders the quantity ordered; WhenOutOfStock orders
        ''' what the location's stock on hand, less what earlier lines took, does not cover. The
        ''' orders are saved when the defaults say so and processed otherwise. One that cannot be
        ''' becomes a reminder when reminders are on, and stops the processing when they are not.
        ''' </summary>
        Private Sub CreateBackToBackOrders()
            Dim saveOrders As Boolean = Me.Defaults.DR.BackToBackOrderingSaveOrders

            ' Takes only eligible back-to-back lines, sorts them by line number, then groups them
            ' by supplier. GroupBy keeps the sorted order inside each group, so earlier lines draw
            ' on stock first.
            For Each supplierLines In Lines.OfType(Of IBackToBackOrderLine).Where(Function(obj) obj.CanBackToBackOrderLine).OrderBy(Function(obj) obj.OrderLineNo).GroupBy(Function(obj) obj.BackToBackSupplierId)
                Dim order As PurchaseOrder = CreatePurchaseOrderHeader(supplierLines.Key)
                Dim orderedLines As New List(Of SalesOrderLine)

                For Each line As SalesOrderLine In supplierLines
                    Dim product As ProductDetailInfo = DirectCast(line, Inventory.Transaction.IProductDetail).ProductDetails
                    ' Starts from the full ordered quantity in the line's own unit, which is what
                    ' the Always method keeps.
                    Dim quantity As Decimal = line.QuantityOrder

                    If DirectCast(line, IBackToBackOrderLine).BackToBackOrderingMethod = BackToBackOrderingMethod.WhenOutOfStock Then
                        Dim stockId As String = String.Format("{0}-{1}", product.Id, line.Location)
                        ' Stock is converted from base units into the line's unit. For example,
                        ' with 30 on hand, 12 already used and a factor of 6, inStock is 3, so an
                        ' order of 5 buys 2. The line's whole base quantity is then added to the
                        ' tally, including the part bought from the supplier.
                        Dim inStock As Decimal = (product.GetStockOnHand(line.Location) - StockUsed(stockId)) / line.UnitOfMeasureFactor
                        AddToStockUsed(stockId, line.BaseQuantityOrder)
                        ' Max keeps the quantity from going negative when stock covers the line.
                        ' Min caps it at the ordered quantity when earlier lines have overdrawn
                        ' stock: an inStock of -2 would otherwise give 7 for an order of 5.
                        quantity = Math.Min(quantity, Math.Max(quantity - inStock, 0D))
                    End If

                    ' A line fully covered by stock gets no purchase line and is not linked.
                    If quantity > 0D Then
                        ' The cost passed is replaced by the supplier's price for the final quantity.
                        Dim orderLine As ICPurchaseOrderLine = DirectCast(order.Lines.AddNew(PurchaseLineType.IC, True), ICPurchaseOrderLine)
                        ' The sales line's own id is passed as the final argument, which ties the
                        ' purchase line back to it; the line has that id because this runs after
                        ' the order's lines are written.
                        orderLine.PopulateSuggestOrderLineData(order.Project, order.AnalysisCode, product.Id, line.Location, line.UnitOfMeasure, quantity, 0D, line.Id)
                        DirectCast(orderLine, IPurchaseTransactionLine).RefreshCost()
                        ' Only lines that actually produced a purchase line are collected, so only
                        ' they receive the purchase order's details later.
                        orderedLines.Add(line)
                    End If
                Next

                ' A supplier whose lines are all covered by stock produces no purchase order.
                If orderedLines.Count = 0 Then Continue For

                ' Checked before the order goes to the data portal, so a refused order does not
                ' abort the processing transaction this runs in.
                If If(saveOrders, order.IsSavable, order.IsProcessable) Then
                    ' Save and Process return the persisted object, so the variable is replaced to
                    ' pick up the new Id and TransactionNumber.
                    order = If(saveOrders, order.Save(), order.Process())
                    orderedLines.ForEach(Sub(line) line.SetBackToBackPurchaseOrderLineInfo(order.Id, order.TransactionNumber))
                ElseIf Me.Defaults.DR.BackToBackOrderingCreateReminders Then
                    ' With reminders on, the unsaved order is discarded and processing carries on
                    ' with the next supplier.
                    SendReminder(GenerateSaveErrorMessage(order), order.Supplier)
                Else
                    Throw New Core.Exception.BackToBackOrderingProcessingException(GenerateSaveErrorMessage(order))
                End If
            Next
        End Sub

        ''' <summary>
        ''' An order processed with back-to-back ordering raises its purchase orders last, in the
        ''' same processing transaction, once its lines are written and have their ids.
        ''' </summary>
        Protected Overrides Sub DoAfterProcess()
            MyBase.DoAfterProcess()
            If UsingBackToBackOrdering Then CreateBackToBackOrders()
        End Sub

        ''' <summary>
        ''' Re-runs the Lines rules (processed-line deletion and credit limit) only when the list
        ''' itself changes, not when a single line is edited. Nothing runs while list change events
        ''' are switched off.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            If Lines.RaiseListChangedEvents AndAlso TypeOf e.ChildObject Is SalesOrderLineList Then
                CheckRules(_LinesProperty)
            End If
        End Sub

        Protected Overrides Function GetShortTransactionName() As String
            Return "Order"
        End Function

        ''' <summary>
        ''' Before the base rule checks, passes the distinct inventory product ids of the order as a
        ''' one-column table to [ic].[lockProductProcessing], so those checks run with the products
        ''' locked. An order with no inventory lines skips the call.
        ''' </summary>
        Protected Overrides Sub DoCheckRulesWithLocking()
            Using products As New DataTable
                products.Columns.Add("ProductId", GetType(Integer))

                ' Distinct sends a product that appears on several lines only once.
                For Each productId As Integer In Lines.Cast(Of ISalesTransactionLine).Where(Function(obj) obj.AccountType = SalesLineType.IC).Select(Function(obj) obj.Account).Distinct()
                    products.Rows.Add(productId)
                Next

                If products.Rows.Count > 0 Then
                    ScalarCommand.ExecuteNonQuery("[ic].[lockProductProcessing]", New Dictionary(Of String, Object) From {{"@Products", products}}, False)
                End If
            End Using

            MyBase.DoCheckRulesWithLocking()
        End Sub
#End Region


#Region "Shared Methods"

        ''' <summary>
        ''' This Method Will Be Used To Update The QuantityAvailable Based On The PeriodicBill
        ''' Updating Available Quantity For The Lines
        ''' </summary>
        ''' <param name="Transaction">Source Transaction</param>
        ''' <remarks></remarks>
        Public Shared Function CreateOrder(Transaction As PeriodicBill, OverrideAutomaticNumbering As Boolean) As Integer
            ' A periodic bill produces a new order with a forced sequence increment. Its lines are
            ' not linked back, and the order's id is returned, or 0 when nothing was left on
            ' order.
            Return UpdateOrder(Transaction, False, OverrideAutomaticNumbering, True)
        End Function

        ''' <summary>
        ''' This Method Will Be Used To Update The QuantityAvailable Based On The SalesDelivery
        ''' Updating Available Quantity For The Lines
        ''' </summary>
        ''' <param name="Transaction">Source Transaction</param>
        ''' <remarks></remarks>
        Public Shared Sub UpdateOrder(Transaction As SalesDelivery)
            ' A delivery's unsourced lines become a new order, and the lines are linked to it.
            UpdateOrder(Transaction, True, False, False)
        End Sub

        ''' <summary>
        ''' This Method Will Be Used To Update The QuantityAvailable Based On The SalesInvoice
        ''' Updating Available Quantity For The Lines
        ''' </summary>
        ''' <param name="Transaction">Source Transaction</param>
        ''' <remarks></remarks>
        Public Shared Sub UpdateOrder(Transaction As SalesInvoice)
            ' An invoice is handled like a delivery, so its unsourced lines are linked to the new
            ' order.
            UpdateOrder(Transaction, True, False, False)
        End Sub

        ''' <summary>
        ''' This Method Will Be Used To Update The QuantityAvailable Based On The SalesCredit
        ''' Updating Available Quantity For The Lines
        ''' </summary>
        ''' <param name="Transaction">Source Transaction</param>
        ''' <remarks></remarks>
        Public Shared Sub UpdateOrder(Transaction As SalesCredit)
            ' A credit creates an order only when at least one line has a quantity for order and
            ' nothing returned. Once that is true, every qualifying line goes on the order,
            ' including lines with returns, and the lines are not linked back.
            If (Transaction.Lines.Cast(Of ISalesTransactionLine).Any(Function(obj) obj.QuantityForOrder <> 0 AndAlso obj.QuantityReturn = 0)) Then
                UpdateOrder(Transaction, False, False, False)
            End If
        End Sub

        ''' <summary>
        ''' Puts what a document leaves on order, from its lines not drawn from an order, onto a
        ''' new sales order generated from it and saves that order. With linkLines the document's
        ''' lines are pointed at the order lines made for them, so that UpdateQuantities records
        ''' what they transact against the order. Returns the new order's id, or 0 when nothing is
        ''' left on order.
        ''' </summary>
        Private Shared Function UpdateOrder(Transaction As ISalesTransaction, linkLines As Boolean, OverrideAutomaticNumbering As Boolean, ForceSequenceNumberIncrement As Boolean) As Integer
            ' Qualifying lines need an account, must not already come from an order, and must have
            ' a non-zero quantity for order; negative quantities pass the filter.
            Dim lines = Transaction.Lines.Cast(Of ISalesTransactionLine).Where(Function(obj) obj.Account <> 0 AndAlso obj.SourceOrderLineId = 0 AndAlso obj.QuantityForOrder <> 0).ToList()
            If lines.Count = 0 Then Return 0

            Dim order As SalesOrder = CreateSalesOrderHeader(Transaction, OverrideAutomaticNumbering, ForceSequenceNumberIncrement)
            ' Lines are added in the same order as the list, which the index-based linking below
            ' depends on.
            lines.ForEach(Sub(line) AddNewOrderLine(order, line, Transaction))
            order = order.Save()

            If linkLines Then
                For index As Integer = 0 To lines.Count - 1
                    lines(index).SourceOrderId = order.Id
                    ' Links by position, so it relies on the saved order keeping its lines in the
                    ' order they were added.
                    lines(index).SourceOrderLineId = order.Lines(index).Id
                Next
            End If

            Return order.Id
        End Function

        ''' <summary>
        ''' Creates the base UoM Sales Order object. This object will contain no lines.
        ''' </summary>
        ''' <param name="Transaction">Source transaction.</param>
        ''' <returns>New Sales Order</returns>
        Private Shared Function CreateSalesOrderHeader(Transaction As ISalesTransaction, OverrideAutomaticNumbering As Boolean, ForceSequenceNumberIncrement As Boolean) As SalesOrder
            Dim order As SalesOrder = NewObject(Transaction, True, ForceSequenceNumberIncrement)

            With order
                .ExtendedProperties.CopyExtendedProperties(Transaction)
                .AutoGeneratedTransaction = True

                .OrderCustomer = Transaction.OrderCustomer

                ' Delivery and invoice customers are copied only where they can be written;
                ' otherwise the values set by CustomerUpdated stay.
                If .CanWriteProperty(SalesTransaction(Of SalesOrder, SalesOrderLineList, SalesOrderLine)._DeliveryCustomerProperty.Name) Then _
                    .DeliveryCustomer = Transaction.DeliveryCustomer

                If .CanWriteProperty(SalesTransaction(Of SalesOrder, SalesOrderLineList, SalesOrderLine)._InvoiceCustomerProperty.Name) Then _
                    .InvoiceCustomer = Transaction.InvoiceCustomer

                .Reference = Transaction.Reference
                .AnalysisCode = Transaction.AnalysisCode
                .Project = Transaction.Project
                .TransactionDate = Transaction.TransactionDate
                .DiscountPercentage = Transaction.DiscountPercentage
                .Notes = Transaction.Notes
                .PriceEntryMode = Transaction.PriceEntryMode
                .SalesRepresentative = Transaction.SalesRepresentative
                .Instructions = Transaction.Instructions
                .PriceEntryMode = Transaction.PriceEntryMode

                ' LoadProperty sets the address id and text directly, without rules or
                ' authorization checks, so they are copied even where the property cannot be
                ' written.
                .LoadProperty(SalesTransaction(Of SalesOrder, SalesOrderLineList, SalesOrderLine)._DeliveryAddressIdProperty, Transaction.DeliveryAddressId)
                .LoadProperty(SalesTransaction(Of SalesOrder, SalesOrderLineList, SalesOrderLine)._DeliveryAddressProperty, Transaction.DeliveryAddress)

                If .CanWriteProperty(SalesTransaction(Of SalesOrder, SalesOrderLineList, SalesOrderLine)._DeliveryDateProperty.Name) Then _
                   .DeliveryDate = Transaction.DeliveryDate

                ' Note: An automatic transaction will cause a new value to be generated when created by the data access object
                If (Not .IsAutomatic OrElse OverrideAutomaticNumbering) Then
                    ' The source number is used when the order is not automatic, or when an
                    ' override is given; with an override, automatic numbering is switched off so
                    ' the data layer keeps the copied number. An automatic order with no override
                    ' keeps its generated number.
                    If (.IsAutomatic) Then
                        .IsAutomatic = False
                    End If
                    .TransactionNumber = Transaction.TransactionNumber
                End If

                ' Rules run once, after every header value is in place.
                order.CheckRules(ValidationRuleState.OnFetch)

                ' The exchange rate is copied only for a valid foreign currency.
                ' BypassPropertyChecks sets it without running rules or authorization.
                If Transaction.CurrencyDetails.IsValid AndAlso Not Transaction.CurrencyDetails.IsBaseCurrency Then
                    Using order.BypassPropertyChecks
                        .ExchangeRateIsFixed = Transaction.ExchangeRateIsFixed
                        .ExchangeRate = Transaction.ExchangeRate
                    End Using
                End If

            End With

            Return order
        End Function

        ''' <summary>
        ''' Copies one source line onto a new order line of the same account type. The quantity
        ''' still for order becomes the quantity ordered.
        ''' </summary>
        Private Shared Function AddNewOrderLine(order As SalesOrder, line As ISalesTransactionLine, sourceTransaction As ISalesTransaction) As ISalesTransactionLine
            Dim newLine As SalesOrderLine = order.Lines.AddNew(line.AccountType, True)

            With newLine
                .ExtendedProperties.CopyExtendedProperties(line)
                .Account = line.Account
                .Account2 = line.Account2
                ' Location, unit, assembly, discount and base cost are each copied only where the
                ' new line allows writing them.
                If newLine.CanWriteProperty("Location") Then _
                    .Location = line.Location
                If newLine.CanWriteProperty("UnitOfMeasure") Then _
                   .UnitOfMeasure = line.UnitOfMeasure
                If newLine.CanWriteProperty("Assembly") Then _
                    .Assembly = line.Assembly

                .AnalysisCode = line.AnalysisCode
                .DeliveryDate = line.DeliveryDate
                .Description = line.Description
                .Notes = line.Notes
                .Project = line.Project
                .SalesRepresentative = line.SalesRepresentative
                .QuantityOrder = line.QuantityForOrder
                .TaxCode = line.TaxCode
                .Priority = line.Priority

                ' Only the price that matches the order's entry mode is copied from the source
                ' line.
                If order.PriceEntryMode = TransactionPriceMode.Exclusive Then
                    .UnitChargeExclusive = line.UnitChargeExclusive
                Else
                    .UnitChargeInclusive = line.UnitChargeInclusive
                End If

                If newLine.CanWriteProperty("DiscountPercentage") Then _
                    .DiscountPercentage = line.DiscountPercentage
                .PricingMethod = line.PricingMethod

                If .CanWriteProperty("BaseUnitCost") Then _
                    .BaseUnitCost = line.BaseUnitCost

                ' Only periodic bills are recorded as the source document, using the enum name
                ' given by the "g" format.
                If sourceTransaction.TransactionType = Enumerations.TransactionType.PeriodicBill Then
                    .SourceDocumentType = sourceTransaction.TransactionType.ToString("g")
                    .SourceDocumentId = sourceTransaction.TransactionId
                End If

            End With

            Return newLine
        End Function

        ''' <summary>
        ''' Skipped for quotes and orders. For any other document, it sends each line's delivered,
        ''' invoiced, returned and credited quantities to its source order line, then asks the
        ''' database to update the status of each distinct source order.
        ''' </summary>
        Public Shared Sub UpdateQuantities(Transaction As ISalesTransaction)
            If Not TypeOf Transaction Is SalesQuote AndAlso Not TypeOf Transaction Is SalesOrder Then

                ' ToList iterates over a snapshot of the lines.
                For Each line As ISalesTransactionLine In Transaction.Lines.ToList()
                    If line.SourceDocumentType = GetType(SalesOrder).Name Then
                        If TypeOf Transaction Is SalesInvoice OrElse TypeOf Transaction Is SalesDelivery Then
                            DataPortal.Execute(New UpdateLineQuantitiesCommand(line.SourceOrderLineId, line.QuantityDeliver, line.QuantityInvoice, line.QuantityReturn, line.QuantityCredit))
                        ElseIf TypeOf Transaction Is SalesCredit OrElse TypeOf Transaction Is SalesReturn Then
                            DataPortal.Execute(New UpdateLineQuantitiesCommand(line.SourceOrderLineId, line.QuantityDeliver, line.QuantityInvoice, line.QuantityReturn, line.QuantityCredit))
                        End If
                    Else
                        DataPortal.Execute(New UpdateLineQuantitiesCommand(line.SourceOrderLineId, line.QuantityDeliver, line.QuantityInvoice, line.QuantityReturn, line.QuantityCredit))
                    End If
                Next

                For Each orderId As Integer In Transaction.Lines.Cast(Of ISalesTransactionLine).Select(Function(pod) pod.SourceOrderId).Distinct().ToList()
                    ' Each source order id is sent once, after all of its line quantities have
                    ' been written.
                    ScalarCommand.ExecuteNonQuery("[dr].[updateSalesOrderStatus]", "@SalesOrderId", orderId, True)
                Next

            End If
        End Sub

#End Region

#Region "Business Rules"

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' At priority -4, this runs before the default-priority rules on the same property. On
            ' a processed order that allows writing, an unchanged field stops its remaining rules,
            ' so old values are not checked again.
            ValidationRules.AddRule(Of SalesOrder)(AddressOf IgnoreRulesWhenNotDirty, _LocationProperty, -4)
            ValidationRules.AddRule(Of SalesOrder)(AddressOf IgnoreRulesWhenNotDirty, _AnalysisCodeProperty, -4)
            ValidationRules.AddRule(Of SalesOrder)(AddressOf IgnoreRulesWhenNotDirty, _ProjectProperty, -4)
            ValidationRules.AddRule(Of SalesOrder)(AddressOf IgnoreRulesWhenNotDirty, _SalesRepresentativeProperty, -4)

            ' Checks that the transaction number is not already used in [dr].[SalesOrder], taking
            ' the automatic-numbering flag into account.
            ValidationRules.AddRule(Of SalesOrder, CommonRules.NoAutoNumberDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicateAutoTransactionNumberAllowed, New CommonRules.NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[dr].[SalesOrder]", "SalesOrderNumber", "SalesOrderId", Nothing))

            ValidationRules.AddRule(Of SalesOrder)(AddressOf PreventDeleteOfProcessedLines, _LinesProperty)
            ValidationRules.AddRule(Of SalesOrder)(AddressOf ValidateOverCreditLimit, _LinesProperty, 1)
            ValidationRules.AddRule(Of SalesOrder)(AddressOf StopOrdersValidated, _OrderCustomerProperty, 5)
            ' At priority 0, the customer defaults are filled in before the stop-orders check at
            ' priority 5.
            ValidationRules.AddRule(Of SalesOrder)(AddressOf CustomerUpdated, _OrderCustomerProperty, 0)

            ' Reference duplicates only produce a warning, checked per order customer; the
            ' dependent property below re-runs that check whenever the customer changes.
            ValidationRules.AddRule(Of SalesOrder, CommonRules.NoDuplicateReferenceAllowedArgs)(AddressOf CommonRules.WarnOnDuplicateReference, New CommonRules.NoDuplicateReferenceAllowedArgs(_ReferenceProperty, _OrderCustomerProperty, "[dr].[SalesOrder]", "SalesOrderId", "CustomerId", "Reference", GetType(SalesOrder).Name.ToFriendlyName(), Nothing))

            ValidationRules.AddDependentProperty(_OrderCustomerProperty, _ReferenceProperty)
        End Sub

        ''' <summary>
        ''' Always returns True, so its only effect is StopProcessing. First throws if no registered
        ''' property matches the rule's property name.
        ''' </summary>
        Private Shared Function IgnoreRulesWhenNotDirty(target As SalesOrder, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed AndAlso target.AllowWriteAfterProcess AndAlso Not target.FieldManager.IsFieldDirty(target.FieldManager.GetRegisteredProperties().First(Function(prop) prop.Name.Equals(e.PropertyName, StringComparison.CurrentCultureIgnoreCase))) Then
                e.StopProcessing = True
            End If
            Return True
        End Function

        Private Shared Function StopOrdersValidated(target As SalesOrder, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed OrElse target.AutoGeneratedTransaction Then
                Return True
            ElseIf target.OrderCustomerDetails.StopOrders Then
                If Not String.IsNullOrWhiteSpace(target.OrderCustomerDetails.CreditHoldReason.Trim()) Then
                    e.Description = String.Format("Customer is flagged to stop orders! {0} Reason: {1}", Environment.NewLine, target.OrderCustomerDetails.CreditHoldReason)
                Else
                    e.Description = "Customer is flagged to stop orders!"
                End If
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Breaks only when the processed order has lines waiting to be deleted; on an unprocessed
        ''' order, deleting lines is allowed.
        ''' </summary>
        Private Shared Function PreventDeleteOfProcessedLines(target As SalesOrder, e As Csla.Validation.RuleArgs) As Boolean
            If target.IsProcessed AndAlso target.Lines.ContainsDeleted() Then
                e.Description = "Cannot delete lines after order has been processed"
                Return False
            Else
                Return True
            End If
        End Function

        Private Shared Function CustomerUpdated(target As SalesOrder, e As Csla.Validation.RuleArgs) As Boolean
            ' Does nothing unless RuleState is 0.
            If target.RuleState <> 0 Then
                Return True
            Else
                ' A branch of a head office is invoiced at the head office and delivered to
                ' itself, and its delivery instructions are loaded from the delivery customer.
                If target.OrderCustomerDetails.HeadOffice <> 0 Then
                    Dim customerId As Integer = target.OrderCustomer
                    target.LoadProperty(_InvoiceCustomerProperty, target.OrderCustomerDetails.HeadOffice)
                    target.LoadProperty(_DeliveryCustomerProperty, customerId)
                    target.CheckRules(_InvoiceCustomerProperty)
                    target.CheckRules(_DeliveryCustomerProperty)
                    target.LoadProperty(_InstructionsProperty, target.DeliveryCustomerDetails.DeliveryInstructions)
                Else
                    ' Otherwise the delivery customer is left at 0 when a delivery account is
                    ' required or branches exist, and the invoice customer is left at 0 when an
                    ' invoice account is required, so the user must choose. LoadProperty avoids
                    ' triggering rules again, and the explicit CheckRules calls then validate the
                    ' result.
                    target.LoadProperty(_DeliveryCustomerProperty, If(target.OrderCustomerDetails.DeliveryAccountRequired OrElse target.OrderCustomerDetails.BranchAccounts.Any(), 0, target.OrderCustomer))
                    target.LoadProperty(_InvoiceCustomerProperty, If(target.OrderCustomerDetails.InvoiceAccountRequired, 0, target.OrderCustomer))
                    target.CheckRules(_DeliveryCustomerProperty)
                    target.CheckRules(_InvoiceCustomerProperty)
                End If
                Return True
            End If
        End Function

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' The private constructor makes callers use the factory methods.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Overloads Shared Function GetObject(sourceObject As ITransaction, transactionNumber As String) As SalesOrder
            ' Finds the order id from its number with a parameterised query; if no row matches,
            ' DoesNotExistException is thrown.
            Dim salesOrderId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}" & vbCrLf & "                                                    WHERE {2} = @TransactionNumber", "SalesOrderId", "[dr].[SalesOrder]", "SalesOrderNumber"), "@TransactionNumber", transactionNumber)

            If salesOrderId.HasValue Then
                Return GetObject(sourceObject, salesOrderId.Value)
            Else
                Throw New Core.Exception.DoesNotExistException(GetType(SalesOrder))
            End If
        End Function

        ''' <summary>
        ''' Creates a blank order that records the document it is being created from.
        ''' </summary>
        Public Shared Function NewObjectFrom(sourceObject As ITransaction, transactionType As TransactionType, TransactionId As Integer) As SalesOrder
            Dim order As SalesOrder = NewObject(sourceObject, False, False)
            order.AddSourceDocument(TransactionId, transactionType)
            Return order
        End Function

#End Region

#Region "Data Access"

        Protected Overrides Sub OnCreate()
            ' A new order starts with an empty line list.
            MyBase.LoadProperty(_LinesProperty, SalesOrderLineList.NewList())
        End Sub

        Protected Overrides Sub OnFetch(Id As Integer)
            Using manager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = manager.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[dr].[getSalesOrder]"
                    command.Parameters.AddWithValue("@SalesOrderId", Id)

                    Using dataReader As New ExtendedSafeDataReader(command.ExecuteReader)
                        ' The result sets come in the order header, lines, materials.
                        If Not dataReader.Read Then Throw New Core.Exception.DoesNotExistException(GetType(SalesOrder))

                        With dataReader
                            LoadProperty(_IdProperty, .GetInteger("SalesOrderId"))
                            LoadProperty(_TransactionNumberProperty, .GetString("SalesOrderNumber"))
                            ' The automatic flag is set only when automatic numbering is in use;
                            ' otherwise it keeps its default.
                            If UseAutomaticNumbering Then LoadProperty(_IsAutomaticProperty, True)
                            LoadProperty(_OrderCustomerProperty, .GetInteger("OrderCustomerId"))
                            LoadProperty(_DeliveryCustomerProperty, .GetInteger("DeliveryCustomerId"))
                            LoadProperty(_InvoiceCustomerProperty, .GetInteger("InvoiceCustomerId"))
                            LoadProperty(_ReferenceProperty, .GetString("Reference"))
                            LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                            LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                            LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))
                            LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                            LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                            LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                            LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                            LoadProperty(_NotesProperty, .GetString("Notes"))
                            LoadProperty(_ExchangeRateProperty, .GetDecimal("ExchangeRate"))
                            LoadProperty(_ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))
                            LoadProperty(_DeliveryAddressIdProperty, .GetInteger("DeliveryAddressId"))
                            LoadProperty(_InstructionsProperty, .GetString("DeliveryInstructions"))
                            LoadProperty(_DeliveryMethodProperty, .GetInteger("DeliveryMethodId"))
                            LoadProperty(_SignatureProperty, DirectCast(.GetValue("Signature"), Byte()))
                            ' A posted order is marked processed, which makes IsSavable false and
                            ' gates picking, delivery and invoicing.
                            If .GetBoolean("IsPosted") Then MarkProcessed()
                            LoadProperty(_PriceEntryModeProperty, If(.GetBoolean("TaxInclusive"), TransactionPriceMode.Inclusive, TransactionPriceMode.Exclusive))

                            ' The address text comes from the matching delivery address entry;
                            ' with no match, it stays unset.
                            For Each address As DeliveryAddressDetailInfo In DeliveryAddressList
                                If address.Id = DeliveryAddressId Then LoadProperty(_DeliveryAddressProperty, address.ToString)
                            Next

                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                            .NextResult()
                            ' Lines are read after the header because they use the currency
                            ' details the header has just loaded.
                            LoadProperty(_LinesProperty, SalesOrderLineList.GetList(dataReader, CurrencyDetails))

                            .NextResult()
                            LoadProperty(_MaterialsProperty, Common.Transaction.ManufactureMaterialLineList.GetList(dataReader, TransactionType.SalesOrder))
                        End With
                    End Using
                End Using
            End Using
        End Sub

        Protected Overrides Sub OnDelete(Id As Integer)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The deletion is logged before the stored procedure runs.
                ApplicationLog.WriteEntry(Id, MyBase.GetType(), ApplicationLogAction.Delete)
                Using cm As SqlCommand = ctx.Connection.CreateCommand()
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[dr].[deleteSalesOrder]"
                    With cm
                        .Parameters.AddWithValue("@SalesOrderId", Id)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

#Region "Commands"

        ''' <summary>
        ''' Carries one order line's transacted quantities through the data portal to the database.
        ''' </summary>
        <Serializable()> Private Class UpdateLineQuantitiesCommand
            Inherits CommandBase

            Private _OrderLineId As Integer
            Private _QuantityDeliver As Decimal
            Private _QuantityInvoice As Decimal
            Private _QuantityReturn As Decimal
            Private _QuantityCredit As Decimal

            Public ReadOnly Property QuantityDeliver As Decimal
                Get
                    Return _QuantityDeliver
                End Get
            End Property

            Public ReadOnly Property QuantityInvoice As Decimal
                Get
                    Return _QuantityInvoice
                End Get
            End Property

            Public ReadOnly Property QuantityReturn As Decimal
                Get
                    Return _QuantityReturn
                End Get
            End Property

            Public ReadOnly Property QuantityCredit As Decimal
                Get
                    Return _QuantityCredit
                End Get
            End Property

            Public ReadOnly Property OrderLineId As Integer
                Get
                    Return _OrderLineId
                End Get
            End Property

            Public Sub New(OrderLineId As Integer, QuantityDeliver As Decimal, QuantityInvoice As Decimal, QuantityReturn As Decimal, QuantityCredit As Decimal)
                _OrderLineId = OrderLineId
                _QuantityDeliver = QuantityDeliver
                _QuantityInvoice = QuantityInvoice
                _QuantityCredit = QuantityCredit
                _QuantityReturn = QuantityReturn
            End Sub

            Protected Overrides Sub DataPortal_Execute()
                ' A line with no source order line (id 0) is skipped without touching the
                ' database.
                If OrderLineId > 0 Then
                    Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                        Using cm As SqlCommand = ctx.Connection.CreateCommand()
                            cm.CommandType = CommandType.StoredProcedure
                            cm.CommandText = "[dr].[updateSalesOrderLineQuantities]"
                            cm.Parameters.AddWithValue("@SalesOrderLineId", _OrderLineId)
                            cm.Parameters.AddWithValue("@QuantityDelivered", QuantityDeliver)
                            cm.Parameters.AddWithValue("@QuantityInvoiced", QuantityInvoice)
                            cm.Parameters.AddWithValue("@QuantityCredited", QuantityCredit)
                            cm.Parameters.AddWithValue("@QuantityReturned", QuantityReturn)
                            ' The allocated quantity is passed as the negative of the delivered
                            ' quantity, so delivering 4 sends -4.
                            cm.Parameters.AddWithValue("@QuantityAllocated", -QuantityDeliver)
                            cm.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                            cm.ExecuteNonQuery()
                        End Using
                    End Using
                End If
            End Sub
        End Class

#End Region

    End Class

End Namespace
