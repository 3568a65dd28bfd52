' Expands structured product lines into per-product lines, removes blank ones, and pushes header
' values (discount, location, delivery date, customer) down to the lines of a generic sales
' transaction. It also decides which properties can be written and extends rule checking to
' materials. The line-editing methods share one pattern: they switch off list-changed events on
' Lines, edit the list in bulk, then restore events in a Finally block, usually raising a single
' change notification for Lines. AddSPLines and RemoveBlankSPLines work as a pair: the first
' inserts zero-quantity product lines read from the database, and the second prunes those still
' unused. ChangeCustomer relies on CanChangeCustomer and throws when it returns False.
Imports System.ComponentModel
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation.Annotations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Debtors

Namespace Debtors.Transaction

    Partial Public MustInherit Class SalesTransaction(Of T As SalesTransaction(Of T, L, C), L As BusinessListBase(Of L, C), C As {ISalesTransactionLine, Core.Transaction.ICheckRules})
        Inherits Core.Transaction.CalvefenTransactionBase(Of T, L, C)
        Implements ISalesTransaction

#Region " Properties & Methods "

#Region " Methods "

        ''' <summary>
        ''' Inserts one copied line per product returned by the matrix products procedure, directly
        ''' after the structured product line at index. Each new line goes to index + 1, so rows
        ''' read later end up nearer the source line. An out-of-range index fails on the first
        ''' Lines(index) access.
        ''' </summary>
        Private Sub ISalesTransaction_AddSPLines(ByVal index As Integer) Implements ISalesTransaction.AddSPLines

            ' The source line must implement IStructuredProductDetail; any other line type is
            ' rejected with an ArgumentException before anything changes.
            If Not TypeOf Lines(index) Is Platform.Inventory.Transaction.IStructuredProductDetail Then
                Throw New ArgumentException("Invalid line index passed")
            End If

            ' Returns and credits may only expand structured products that have no SourceOrderId
            ' (0 or less).
            If TransactionType = TransactionType.SalesReturn OrElse _
               TransactionType = TransactionType.SalesCredit Then
                If Lines(index).SourceOrderId > 0 Then
                    Throw New System.Exception($"Can not create SP Lines with a SourceOrderId for {TransactionType.ToString.ToFriendlyName}")
                End If
            End If

            Try

                ' Events stay off while lines are inserted so bound lists are not refreshed once
                ' per row; the Finally block sets them back to True.
                Lines.RaiseListChangedEvents = False

                Dim lineLocation As Integer = Lines(index).Location
                ' A line without its own location takes the header Location, so the duplicate
                ' check and the new lines share one location.
                If lineLocation = 0 Then lineLocation = Location

                'Check if the structured product has already been added
                Dim existingLines As List(Of C) = Lines.Where(Function(obj) obj.AccountType = SalesLineType.SP AndAlso
                                                                            obj.Location = lineLocation).ToList
                ' Joins the distinct Account2 values of all SP lines already at this location into
                ' one comma-separated string, which is then passed as a table parameter.
                Dim existingProductIds As String = (From obj In existingLines Select productId = obj.Account2.ToString).Distinct.ToList.ToDelimeterSeparatedString(",")

                ' The Using blocks dispose the command and the company connection manager even if
                ' the reader throws part way through.
                Using cm As Csla.Data.ConnectionManager(Of System.Data.SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using cmd As System.Data.SqlClient.SqlCommand = cm.Connection.CreateCommand

                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandText = "[ic].[getMatrixProducts]"

                        cmd.Parameters.AddWithValue("@StructuredProductId", Lines(index).Account)
                        cmd.Parameters.AddTableParameter("@ProductId", existingProductIds)

                        Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                            While dr.Read
                                ' The copy carries over the source line's account and other
                                ' settings; only the fields set below are changed.
                                Dim productLine = CType(Lines(index).Copy, C)
                                ' Lines(index) still points at the source line after this insert,
                                ' because the new line goes after it.
                                Lines.Insert(index + 1, productLine)

                                productLine.Account2 = dr.GetInteger("ProductId")
                                ' lineLocation is still 0 only if both the line and the header had
                                ' no location, in which case the copied location is kept.
                                If lineLocation <> 0 Then productLine.Location = lineLocation
                                productLine.SourceOrderId = Lines(index).SourceOrderId
                                ' Zeroes the working quantities for the current transaction type
                                ' so each new product line starts empty until the user enters
                                ' amounts.
                                Select Case TransactionType
                                    Case TransactionType.SalesDelivery
                                        productLine.QuantityDeliver = 0
                                    Case TransactionType.SalesInvoice
                                        productLine.QuantityInvoice = 0
                                        productLine.QuantityDeliver = 0
                                    Case TransactionType.SalesCredit
                                        productLine.QuantityCredit = 0
                                        productLine.QuantityReturn = 0
                                        productLine.QuantityBackOrder = 0
                                    Case TransactionType.SalesReturn
                                        productLine.QuantityReturn = 0
                                        productLine.QuantityBackOrder = 0
                                End Select
                                ' QuantityOrder is cleared for every transaction type, not only
                                ' for those handled above.
                                If productLine.QuantityOrder <> 0 Then
                                    productLine.QuantityOrder = 0
                                End If
                            End While
                        End Using
                    End Using
                End Using
            Finally
                Lines.RaiseListChangedEvents = True
            End Try

        End Sub

        ''' <summary>
        ''' Removes SP lines for the given structured product that did not come from a source order
        ''' line. It removes them when they have no product (Account2 = 0) or when every quantity
        ''' field is zero.
        ''' </summary>
        Private Sub ISalesTransaction_RemoveBlankSPLines(ByVal structuredProductId As Integer) Implements ISalesTransaction.RemoveBlankSPLines

            Try

                Lines.RaiseListChangedEvents = False

                ' Walks backwards so RemoveAt does not shift lines that have not been visited yet.
                For idx As Integer = Lines.Count - 1 To 0 Step -1
                    Dim line As C = Lines(idx)

                    'Handle to products implicitly added to the transaction
                    If line.AccountType = SalesLineType.SP Then
                        ' Lines with a SourceOrderLineId are kept even when blank, because they
                        ' are tied to a source order line.
                        If line.Account = structuredProductId AndAlso
                           line.SourceOrderLineId = 0 Then

                            If line.Account2 = 0 Then
                                Lines.RemoveAt(idx)
                            ElseIf line.Quantity = 0 AndAlso
                               line.QuantityOrder = 0 AndAlso
                               line.QuantityDeliver = 0 AndAlso
                               line.QuantityDelivered = 0 AndAlso
                               line.QuantityInvoice = 0 AndAlso
                               line.QuantityReturn = 0 AndAlso
                               line.QuantityReturned = 0 AndAlso
                               line.QuantityCredit = 0 AndAlso
                               line.QuantityBackOrder = 0 AndAlso
                               line.QuantityCredited = 0 Then
                                Lines.RemoveAt(idx)
                                Continue For
                            End If
                        End If
                    End If
                Next

            Finally
                Lines.RaiseListChangedEvents = True
                ' One notification for Lines after the whole pass, instead of one per removal.
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' Copies the header DiscountPercentage to every line not priced with SpecialPrice,
        ''' skipping lines whose CanWriteProperty refuses DiscountPercentage.
        ''' </summary>
        Private Sub ISalesTransaction_UpdateLineDiscountValues() Implements ISalesTransaction.UpdateLineDiscountValues
            For Each line As ISalesTransactionLine In Lines
                If line.PricingMethod <> PricingMethod.SpecialPrice Then
                    If TryCast(line, Csla.Core.BusinessBase).CanWriteProperty("DiscountPercentage") Then
                        line.DiscountPercentage = DiscountPercentage
                    End If
                End If
            Next
        End Sub

        Private Function ISalesTransaction_IsCustomerValid() As Boolean Implements ISalesTransaction.IsCustomerValid
            ' The customer counts as valid when no broken rule in the collection is attached to
            ' the order customer property.
            Return Not BrokenRulesCollection.Any(Function(obj) obj.Property = _OrderCustomerProperty.Name)
        End Function

        Public Sub UpdateAllEmptyLocations() Implements ISalesTransaction.UpdateAllEmptyLocations

            ' Without a positive header location there is nothing to copy, so the lines are left
            ' unchanged.
            If Location <= 0 Then Exit Sub

            ' The earlier event state is saved and restored, rather than set to True, so a caller
            ' that has already turned events off keeps them off.
            Dim rlConcludeState As Boolean = Lines.RaiseListChangedEvents
            Try
                Lines.RaiseListChangedEvents = False
                ' Only IC, IR and SP lines that still have no location are candidates.
                For Each line As ISalesTransactionLine In (From o As C In Lines Where (o.AccountType = SalesLineType.IC OrElse
                                                                                       o.AccountType = SalesLineType.IR OrElse
                                                                                       o.AccountType = SalesLineType.SP) AndAlso
                                                                                       o.Location = 0)

                    ' Lines that do not expose product details are skipped, because the location
                    ' cannot be checked for them.
                    Dim productDetail = TryCast(line, Platform.Inventory.Transaction.IProductDetail)
                    If productDetail IsNot Nothing Then
                        Dim cachedLocationDetail = productDetail.ProductDetails.
                                                ProductLocations.FirstOrDefault(Function(obj) obj.Id = Location)

                        ' The header location is applied only if the product's cached locations
                        ' include it and allow sales. For example, a product stocked only at
                        ' locations 3 and 5 is left unset when the header location is 7.
                        If cachedLocationDetail IsNot Nothing AndAlso cachedLocationDetail.AllowSales Then
                            line.Location = Location
                        End If
                    End If
                Next

            Finally
                Lines.RaiseListChangedEvents = rlConcludeState
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        Public Sub UpdateAllInvalidLocations() Implements ISalesTransaction.UpdateAllInvalidLocations

            If Location <= 0 Then Exit Sub

            Dim rlConcludeState As Boolean = Lines.RaiseListChangedEvents
            Try
                Lines.RaiseListChangedEvents = False
                ' Unlike the empty-location pass, this one only touches stock (IC) lines, not
                ' markup (IR) or SP lines.
                For Each line As ISalesTransactionLine In (From o As C In Lines Where o.AccountType = SalesLineType.IC AndAlso
                                                                                      o.LocationIsValid = False)

                    Dim productDetail = TryCast(line, Platform.Inventory.Transaction.IProductDetail)
                    If productDetail IsNot Nothing Then
                        Dim cachedLocationDetail = productDetail.ProductDetails.
                                                ProductLocations.FirstOrDefault(Function(obj) obj.Id = Location)

                        If cachedLocationDetail IsNot Nothing AndAlso cachedLocationDetail.AllowSales Then
                            line.Location = Location
                        End If
                    End If
                Next

            Finally
                Lines.RaiseListChangedEvents = rlConcludeState
                PropertyHasChanged(_LinesProperty.Name)
            End Try

        End Sub

        Public Sub UpdateAllDeliveryDates() Implements ISalesTransaction.UpdateAllDeliveryDates

            Dim rlConcludeState As Boolean = Lines.RaiseListChangedEvents
            Try
                Lines.RaiseListChangedEvents = False

                ' Only lines with an outstanding quantity get the header DeliveryDate. A line
                ' ordered 10 with 4 net delivered has 6 outstanding and is updated; a line with 10
                ' of 10 delivered is left as is. ToList takes a snapshot before the lines are
                ' modified.
                Lines.Where(Function(obj) obj.QuantityOrder - obj.QuantityNetDelivered > 0).ToList.ForEach(
                    Sub(line)
                        line.DeliveryDate = Me.DeliveryDate
                    End Sub)

            Finally
                Lines.RaiseListChangedEvents = rlConcludeState
                PropertyHasChanged(_LinesProperty.Name)
            End Try

        End Sub

        ''' <summary>
        ''' Indicates wether or not to customer of the transaction can be changed
        ''' </summary>
        Public Function CanChangeCustomer() As Boolean Implements ISalesTransaction.CanChangeCustomer

            ' The customer is locked when the transaction is processed and writes after processing
            ' are not allowed, when it was created from a source document, or when the current
            ' customer details are invalid.
            If (Me.IsProcessed AndAlso Not Me.AllowWriteAfterProcess) OrElse _
               Me.HasSourceDocument OrElse Not Me.CustomerDetails.IsValid Then Return False

            If Me.TransactionType = TransactionType.SalesOrder OrElse Me.TransactionType = TransactionType.SalesQuote Then
                'For Orders and Quotes, they can't change the customer after (line used)
                If Me.Lines.Any(Function(obj) obj.LineUsed) Then Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Changes the customer of the transaction
        ''' </summary>
        ''' <param name="customer">ID of the customer to change</param>
        Public Sub ChangeCustomer(ByVal customer As Integer) Implements ISalesTransaction.ChangeCustomer

            ' Callers should check CanChangeCustomer first; a disallowed change throws
            ' InvalidOperationException.
            If Not CanChangeCustomer() Then Throw New InvalidOperationException("Customer change is not allowed")

            ' BypassPropertyChecks loads the values without running authorization or rules per
            ' property. Delivery and invoice customers are reset to 0, and the order customer
            ' takes the new id.
            Using BypassPropertyChecks
                LoadProperty(_DeliveryCustomerProperty, 0)
                LoadProperty(_InvoiceCustomerProperty, 0)
                LoadProperty(_OrderCustomerProperty, customer)
                Me.Customer = customer
            End Using

            ' Raises a change only for the customer property that the concrete type works with, so
            ' that property's rules and bindings fire. Any other subclass gets no notification
            ' here.
            If Me.GetType.Equals(GetType(SalesInvoice)) OrElse Me.GetType.Equals(GetType(SalesCredit)) Then
                PropertyHasChanged(_InvoiceCustomerProperty.Name)
            ElseIf Me.GetType.Equals(GetType(SalesDelivery)) OrElse Me.GetType.Equals(GetType(SalesReturn)) Then
                PropertyHasChanged(_DeliveryCustomerProperty.Name)
            ElseIf Me.GetType.Equals(GetType(SalesOrder)) OrElse _
                   Me.GetType.Equals(GetType(SalesQuote)) OrElse _
                   Me.GetType.Equals(GetType(PeriodicBill)) Then
                PropertyHasChanged(_OrderCustomerProperty.Name)
            End If

            ' Charges are refreshed for the new customer before the full rule check, so the rules
            ' see the updated charges.
            RefreshCharges()
            CheckRules(Validation.ValidationRuleState.OnUpdate)

        End Sub

#End Region

#End Region

#Region " Excluded Members "

        ''' <summary>
        ''' These explicit ITransactionDocument members map the document view onto this
        ''' transaction's own values. TransactionType serves as both the source and the current
        ''' transaction type.
        ''' </summary>
        Private ReadOnly Property ITransactionDocument_AccountId() As Integer Implements Core.Transaction.ITransactionDocument.AccountId
            Get
                Return Customer
            End Get
        End Property

        Private ReadOnly Property ITransactionDocument_SourceTransactionType() As TransactionType Implements Core.Transaction.ITransactionDocument.SourceTransactionType
            Get
                Return TransactionType
            End Get
        End Property

        Private ReadOnly Property ITransactionDocument_TransactionId() As Integer Implements Core.Transaction.ITransactionDocument.TransactionId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property ITransactionDocument_TransactionReference() As String Implements Core.Transaction.ITransactionDocument.TransactionReference
            Get
                Return TransactionNumber
            End Get
        End Property

        Private ReadOnly Property ITransactionDocument_TransactionType() As TransactionType Implements Core.Transaction.ITransactionDocument.TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        ''' <summary>
        ''' Overrides the CanWriteProperty method for custom checks
        ''' </summary>
        ''' <param name="propertyName">Property being checked</param>
        ''' <remarks></remarks>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            'Allow for all sales transactions to write the AutoGenerated flag
            If propertyName.Equals("ValidationOverridden") _
            OrElse propertyName.Equals("AutoGeneratedTransaction") Then
                Return True

            ElseIf propertyName.Equals(_TransactionDateProperty.Name) Then
                ' The transaction date is frozen once the transaction is processed.
                If IsProcessed Then Return False

            ElseIf propertyName.Equals(_AgingDateProperty.Name) Then
                ' The aging date is editable only on invoices and credits.
                If TransactionType <> TransactionType.SalesInvoice AndAlso
                   TransactionType <> TransactionType.SalesCredit Then Return False

            ElseIf propertyName.Equals(_OrderCustomerProperty.Name) Then
                ' The order customer cannot be set directly once any line exists; ChangeCustomer
                ' is the path for that.
                If Me.Lines.Count > 0 Then Return False

            ElseIf propertyName.Equals(_DeliveryCustomerProperty.Name) OrElse _
                   propertyName.Equals(_InvoiceCustomerProperty.Name) Then
                If Me.GetType.Equals(GetType(SalesQuote)) Then Return False

            ElseIf propertyName.Equals(_ExchangeRateIsFixedProperty.Name) OrElse
                   propertyName.Equals(_ExchangeRateProperty.Name) Then
                ' Exchange-rate fields are writable only for a valid non-base currency. This
                ' result is returned as is, without consulting the base check.
                Return CurrencyDetails.IsValid AndAlso Not CurrencyDetails.IsBaseCurrency

            ElseIf propertyName.Equals("Customer") Then
                If Me.Lines.Count > 0 Then Return False

            ElseIf propertyName.Equals(_CustomerNameProperty.Name) OrElse
                   propertyName.Equals(_TaxNumberProperty.Name) OrElse
                   propertyName.Equals(_StreetProperty.Name) OrElse
                   propertyName.Equals(_StateProperty.Name) OrElse
                   propertyName.Equals(_SuburbProperty.Name) OrElse
                   propertyName.Equals(_PostCodeProperty.Name) OrElse
                   propertyName.Equals(_CountryProperty.Name) Then
                ' Name, tax number and address fields are never writable on a sales transaction.
                Return False

            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

        ''' <summary>
        ''' After the base rules, each material is checked with the current RuleState, so materials
        ''' follow the same rule stage as the transaction.
        ''' </summary>
        Public Overrides Sub CheckRules()
            MyBase.CheckRules()

            Materials.ToList.ForEach(Sub(mat) mat.CheckRules(RuleState))

        End Sub

#End Region

    End Class

End Namespace
