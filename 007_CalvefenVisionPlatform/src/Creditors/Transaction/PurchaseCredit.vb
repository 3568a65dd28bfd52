' Models a supplier purchase credit: the header fields, a list of credit lines, bulk helpers that
' fill credit, return and back-order quantities, validation rules, and data access through stored
' procedures. OnCreate starts with an empty line list. OnFetch reads the header row, then the line
' rows from a second result set. DoCheckRulesWithLocking takes a currency lock before the base
' rule check. OnInsertUpdate assigns the number, handles posting side effects, merges the header
' and then saves the lines. The bulk line helpers turn off list change events and raise a single
' Lines change at the end, so OnChildChanged does not re-run the Lines rules once per line.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Creditors.Order
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Creditors.Interfaces
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Csla.Validation
Imports Csla.Core
Imports Calvefen.Vision.Platform.Creditors.Interfaces.Enums
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.Transaction

    ''' <summary>
    ''' A purchase transaction typed to its own line list and line class. It is marked serializable
    ''' so the whole object graph, lines included, can be serialized as a unit.
    ''' </summary>
    <Serializable()> _
    Public Class PurchaseCredit
        Inherits PurchaseTransaction(Of PurchaseCredit, PurchaseCreditLineList, PurchaseCreditLine)

        ''' <summary>
        ''' Supplier is an alias for the invoice supplier, in both directions. Code that sets
        ''' Supplier through the base type changes InvoiceSupplier. OrderSupplier is a separate
        ''' value, kept in step by InvoiceSupplierUpdated.
        ''' </summary>
        Public Overrides Property Supplier() As Integer
            Get
                Return InvoiceSupplier()
            End Get
            Set(value As Integer)
                InvoiceSupplier() = value
            End Set
        End Property

        ''' <summary>
        ''' The list is rebuilt from the license module rights on every read, with purchase orders
        ''' added before purchase invoices. If the license grants neither right, the list is empty.
        ''' </summary>
        Public Overrides ReadOnly Property AllowedSourceTransactionTypes() As Generic.List(Of TransactionType)
            Get
                Dim allowedTypes As New List(Of TransactionType)
                If LicenseRights.ModuleRights.HasPurchaseOrders Then allowedTypes.Add(TransactionType.PurchaseOrder)
                If LicenseRights.ModuleRights.HasPurchaseInvoices Then allowedTypes.Add(TransactionType.PurchaseInvoice)

                Return allowedTypes
            End Get
        End Property
        ''' <summary>
        ''' The value is fixed. OnInsertUpdate also uses its enum name as the custom-field archive
        ''' key.
        ''' </summary>
        Public Overrides ReadOnly Property TransactionType() As Platform.Core.Enumerations.TransactionType
            Get
                Return TransactionType.PurchaseCredit
            End Get
        End Property
        '================================================
        ' Allows Tracking
        '================================================

        Protected Overrides ReadOnly Property AllowsTracking() As Boolean
            Get
                ' Returns True unconditionally, which opts every purchase credit into the base
                ' class's tracking behaviour.
                Return True
            End Get
        End Property

#Region " Provider Implementation "

        ''' <summary>
        ''' Resolved from the invoice supplier, so it always agrees with Supplier.
        ''' </summary>
        Public Overrides ReadOnly Property SupplierDetails() As SupplierDetailInfo
            Get
                Return InvoiceSupplierDetails()
            End Get
        End Property

        '================================================
        ' OnChildChanged
        '================================================

        Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
            ' The base handling runs first. After that, the Lines rules run again only when list
            ' events are on and the changed child is the line list itself. The bulk helpers switch
            ' events off, so this branch is skipped for each line and replaced by their single
            ' PropertyHasChanged call.
            MyBase.OnChildChanged(e)

            If Lines.RaiseListChangedEvents AndAlso TypeOf e.ChildObject Is PurchaseCreditLineList Then
                CheckRules(_LinesProperty)
            End If
        End Sub

#End Region

#Region " Test "

        '================================================
        ' GetShortTransactionName
        '================================================

        Protected Overrides Function GetShortTransactionName() As String
            ' The short display name that the base transaction uses for this type.
            Return "Credit"
        End Function

        '================================================
        '================================================

        Public Sub CreditAll()
            ' Lines linked to a source order line (SourceOrderLineId not 0) get a credit quantity
            ' equal to their net invoiced quantity. Unlinked lines keep their current credit
            ' quantity. Every line whose return quantity is writable has it set to 0. Example: a
            ' linked line with a net invoiced quantity of 5 ends with credit 5 and return 0.
            Try
                ' Events are switched off so that setting each line's quantities does not start a
                ' Lines rule check per line.
                Lines.RaiseListChangedEvents = False
                ' ToList iterates a snapshot of the lines rather than the live collection.
                Lines.ToList.ForEach(Sub(line)
                                         ' SourceOrderLineId <> 0 then only update credit not returns
                                         line.QuantityCredit = If(line.SourceOrderLineId <> 0, line.QuantityNetInvoiced, line.QuantityCredit())
                                         If line.CanWriteProperty("QuantityReturn") Then line.QuantityReturn = 0
                                     End Sub)
            Finally
                ' This runs in Finally, so events come back on even if a line setter throws.
                ' PropertyHasChanged then performs one Lines rule check and one notification.
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        '================================================
        '================================================

        <Obsolete("Use CreditAll() method instead")>
        Public Sub CreditAllInvoiced()
            ' Kept only as a wrapper: it delegates straight to CreditAll.
            Call CreditAll()
        End Sub

        '================================================
        '================================================

        Public Sub CreditAndReturnAll()
            ' The credit quantity follows the same rule as CreditAll. The return quantity is then
            ' set to the net delivered quantity for linked lines, or to the line's credit quantity
            ' for unlinked lines. Example: a linked line with net invoiced 4 and net delivered 2
            ' ends with credit 4 and return 2. An unlinked line with credit 3 gets return 3.
            Try
                Lines.RaiseListChangedEvents = False
                Lines.ToList.ForEach(Sub(line)
                                         ' SourceOrderLineId <> 0 then only update credit not returns
                                         line.QuantityCredit = If(line.SourceOrderLineId <> 0, line.QuantityNetInvoiced, line.QuantityCredit())
                                         If line.CanWriteProperty("QuantityReturn") Then line.QuantityReturn = If(line.SourceOrderLineId <> 0, line.QuantityNetDelivered, line.QuantityCredit)
                                     End Sub)
            Finally
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        '================================================
        '================================================

        Public Sub CreditAllReturned()
            ' Credits only the part that has been returned but not yet credited. The sign
            ' multiplier lets the test work for lines with a negative ordered quantity.
            Try
                Lines.RaiseListChangedEvents = False
                Lines.ToList.ForEach(Sub(line)

                                         ' returns multiplier
                                         Dim multiplier = If(line.QuantityOrdered < 0, -1, 1)

                                         ' Both quantities are reset first, so a line that fails
                                         ' the test below ends with credit 0 and return 0.
                                         line.QuantityCredit = 0
                                         If line.CanWriteProperty("QuantityReturn") Then line.QuantityReturn = 0

                                         ' If the quantity-net-return-delivered and quantity-net-credited same as quantity-returned-credited then
                                         ' just set quantity-credit
                                         If ((line.QuantityReturned - line.QuantityDelivered) * multiplier) - ((line.QuantityCredited - line.QuantityInvoiced) * multiplier) >= 0 Then
                                             ' The credit keeps the line's own sign, because no
                                             ' multiplier is applied here. Example with multiplier
                                             ' 1: returned 2, delivered 0, credited 0, invoiced 0
                                             ' gives 2 - 0 >= 0, so the credit is 2. With ordered
                                             ' -5 (multiplier -1) and returned -2, the test value
                                             ' is 2 and the credit is -2.
                                             line.QuantityCredit = (line.QuantityReturned - line.QuantityDelivered) - (line.QuantityCredited - line.QuantityInvoiced)
                                             ' The return quantity is zeroed again after the
                                             ' credit is assigned, so the line finishes with no
                                             ' return whatever the credit assignment did.
                                             If line.CanWriteProperty("QuantityReturn") Then line.QuantityReturn = 0
                                         End If

                                     End Sub)
            Finally
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        '================================================
        '================================================

        Public Sub ClearBackOrderQtys()
            ' Tries to clear each writable back-order quantity to 0. If that leaves an
            ' Error-severity broken rule on QuantityBackOrder, it falls back to a computed value.
            ' Warnings and information-level results keep the 0.
            Try
                Lines.RaiseListChangedEvents = False
                Lines.ToList.ForEach(Sub(line)

                                         If line.CanWriteProperty("QuantityBackOrder") Then
                                             line.QuantityBackOrder = 0
                                             If line.BrokenRulesCollection.Any(Function(p) p.Property = "QuantityBackOrder" AndAlso p.Severity = RuleSeverity.Error) Then
                                                 ' Let d be QuantityReturn minus QuantityCredit. When
                                                 ' d >= QuantityBackOrdered the result simplifies to
                                                 ' d; otherwise it is QuantityBackOrdered minus
                                                 ' QuantityReturn. Example: return 5, credit 2,
                                                 ' back-ordered 1 gives 3. Return 5, credit 2,
                                                 ' back-ordered 4 gives -1.
                                                 line.QuantityBackOrder = line.QuantityBackOrdered - If(((line.QuantityReturn - line.QuantityCredit) >= line.QuantityBackOrdered), -(line.QuantityReturn - line.QuantityCredit - line.QuantityBackOrdered), line.QuantityReturn)
                                             End If
                                         End If

                                     End Sub)
            Finally
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub
        ''' <summary>
        ''' Builds a one-row table containing the transaction's currency id and passes it to the
        ''' lock procedure as a table parameter. The column name and type must match what that
        ''' parameter expects. No lock is taken when the exchange rate is fixed or the currency is
        ''' the base currency.
        ''' </summary>
        Protected Overrides Sub DoCheckRulesWithLocking()
            Using currencies As New DataTable()
                currencies.Columns.Add("CurrencyId", GetType(Integer))
                currencies.Rows.Add(CurrencyDetails.Id)

                ' need to lock exchange rate table otherwise concurrent result sets can occur with multiple concurrent transactions saving
                If Not ExchangeRateIsFixed And Not CurrencyDetails.IsBaseCurrency Then
                    Call ScalarCommand.ExecuteNonQuery("[gl].[lockCurrencyProcessing]",
                                                       New Dictionary(Of String, Object) From {{"@Currencies", currencies}},
                                                       False)
                End If
            End Using

            ' The base rule check runs only after the lock call, so the rules read exchange rates
            ' while the lock is held.
            MyBase.DoCheckRulesWithLocking()
        End Sub

        ''' <summary>
        ''' Base rules are registered first, then the credit-specific ones. Rules with an explicit
        ''' priority run in priority order.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' Checks an automatically assigned number against existing PurchaseCreditNumber
            ' values. The Id and IsAutomatic property names are passed so the shared rule can read
            ' them from the target.
            ValidationRules.AddRule(Of PurchaseCredit, NoAutoNumberDuplicatesAllowedArgs)(
                AddressOf NoDuplicateAutoTransactionNumberAllowed,
                New NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty,
                                                      _IdProperty.Name,
                                                      _IsAutomaticProperty.Name,
                                                      "[cr].[PurchaseCredit]",
                                                      "PurchaseCreditNumber",
                                                      "PurchaseCreditId"))

            ' Prevent a change in the Transaction Number while saving; otherwise there might
            ' be the possibility that two (or more) unsaved, unposted transactions (though checked
            ' on-the-fly before) might both get the same Transaction Number
            ValidationRules.AddRule(Of PurchaseCredit)(AddressOf PreventDuplicateTransactionNumber, _TransactionNumberProperty, 1)

            ' Both rules are attached to Lines. They re-run whenever OnChildChanged or a bulk
            ' helper's PropertyHasChanged checks that property.
            ValidationRules.AddRule(Of PurchaseCredit)(AddressOf PreventDeleteOfProcessedLines, _LinesProperty)
            ValidationRules.AddRule(Of PurchaseCredit)(AddressOf MustHaveAtLeastOneItem, _LinesProperty)

            ' Runs at priority 0. Because Reference is registered as dependent on InvoiceSupplier,
            ' changing the supplier also re-runs the duplicate-reference check, which is scoped by
            ' supplier.
            ValidationRules.AddRule(Of PurchaseCredit)(AddressOf InvoiceSupplierUpdated, _InvoiceSupplierProperty, 0)
            ValidationRules.AddDependentProperty(_InvoiceSupplierProperty, _ReferenceProperty)

            ' Compares Reference against other PurchaseCredit rows for the same SupplierId. The
            ' type's friendly name is passed for use in the message.
            ValidationRules.AddRule(Of PurchaseCredit, NoDuplicateReferenceAllowedArgs)(
                AddressOf Calvefen.Vision.Platform.Validation.CommonRules.WarnOnDuplicateReference,
                New NoDuplicateReferenceAllowedArgs(_ReferenceProperty,
                                                    _InvoiceSupplierProperty,
                                                    "[cr].[PurchaseCredit]",
                                                    "PurchaseCreditId",
                                                    "SupplierId",
                                                    "Reference",
                                                    GetType(PurchaseCredit).Name.ToFriendlyName))

        End Sub

        ''' <summary>
        ''' Always returns True and never breaks a rule; its only work is keeping OrderSupplier in
        ''' step with InvoiceSupplier. It does nothing unless it was triggered by a property change
        ''' on a credit that is not processed.
        ''' </summary>
        Private Shared Function InvoiceSupplierUpdated(target As PurchaseCredit, e As RuleArgs) As Boolean
            ' Do not execute check again if we are in the process if an execute
            ' A save action will immediately after a check
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged OrElse target.IsProcessed Then Return True

            Dim supplier = target.InvoiceSupplier

            ' No action is taken when the supplier is cleared (0), or when the order supplier's
            ' head office already equals the new invoice supplier.
            If target.InvoiceSupplier = 0 OrElse target.OrderSupplierDetails().HeadOffice = supplier Then
                Return True
            End If

            If Not target.Lines.Any() Then
                ' Both branches of the If yield the invoice supplier, so a credit with no lines
                ' gets OrderSupplier set to InvoiceSupplier. Example: invoice supplier 12, order
                ' supplier 7 whose head office is 3, no lines: OrderSupplier becomes 12. A credit
                ' that has lines keeps its order supplier.
                target.LoadProperty(_OrderSupplierProperty, If(target.OrderSupplier() = target.InvoiceSupplier(), target.OrderSupplier(), supplier))
            End If

            ' LoadProperty does not run rules, so the OrderSupplier rules are checked explicitly
            ' here, whether or not the value changed.
            target.CheckRules(_OrderSupplierProperty)

            Return True
        End Function

        Private Shared Function PreventDeleteOfProcessedLines(target As PurchaseCredit, e As RuleArgs) As Boolean
            ' Any deleted line on a processed credit breaks the rule. Unprocessed credits may
            ' delete lines freely.
            If target.IsProcessed AndAlso target.Lines.ContainsDeleted Then
                e.Description = "Cannot delete lines after credit has been processed"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Applies only to new credits that are numbered by hand. The number is checked against
        ''' purchase orders, then against purchase returns, and each check is skipped when that type
        ''' uses its own auto-generator. The returns check runs only if the orders check passed, so
        ''' checkType names the table where the clash was found.
        ''' </summary>
        Private Shared Function PreventDuplicateTransactionNumber(target As PurchaseCredit, e As RuleArgs) As Boolean
            Dim isValid As Boolean = True
            Dim checkType As String = ""

            ' We only need to do these checks if this object is brand new
            If target.IsNew AndAlso Not target.IsAutomatic Then
                ' Make sure it's not elsewhere
                If Not TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseOrder)) Then
                    isValid = NoDuplicatesAllowed(target, New NoDuplicatesAllowedArgs(_TransactionNumberProperty, "[cr].[PurchaseOrder]", "PurchaseOrderNumber", "PurchaseOrderId"))
                    checkType = "Purchase Order"
                End If
                If isValid AndAlso Not TransactionAutoNumber.UseAutoGenerator(GetType(PurchaseReturn)) Then
                    isValid = NoDuplicatesAllowed(target, New NoDuplicatesAllowedArgs(_TransactionNumberProperty, "[cr].[PurchaseReturn]", "PurchaseReturnNumber", "PurchaseReturnId"))
                    checkType = "Purchase Return"
                End If
            End If

            e.Description = String.Format("A {0} with this value already exists", checkType)
            Return isValid
        End Function

#End Region

#Region " Constructors "
        ''' <summary>
        ''' Private, so instances come only from the factory and data methods.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

#Region " Factory Methods "

        '================================================
        ' GetObject
        '================================================
        Public Shared Function GetObject(sourceObject As ITransaction, transactionNumber As String) As PurchaseCredit
            ' Looks up the credit's id from its number, then loads the credit through the id-based
            ' GetObject. If no id is found, it throws DoesNotExistException instead of returning
            ' Nothing.
            Dim invoiceId As Nullable(Of Integer)

            invoiceId = ScalarCommand.Execute(Of Nullable(Of Integer))("SELECT PurchaseCreditId FROM [cr].[PurchaseCredit]" & vbCrLf &
                                                    "                                                    WHERE PurchaseCreditNumber = @TransactionNumber", "@TransactionNumber", transactionNumber)
            If invoiceId IsNot Nothing Then
                Return GetObject(sourceObject, invoiceId.Value)
            Else
                Throw New DoesNotExistException(GetType(PurchaseCredit))
            End If
        End Function

        '================================================
        '================================================
        Protected Overrides Sub OnCreate()
            ' A new credit starts with an empty line list, so Lines is never Nothing for the rules
            ' and bulk helpers.
            LoadProperty(_LinesProperty, PurchaseCreditLineList.NewList())
        End Sub

        '================================================
        '================================================
        Protected Overrides Sub OnFetch(Id As Integer)

            ' The procedure returns two result sets: one header row, then the line rows. If the
            ' header row is missing, DoesNotExistException is thrown before any property is
            ' loaded.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getPurchaseCredit]"
                    cmd.Parameters.AddWithValue("@PurchaseCreditId", Id)

                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader())
                        If (Not reader.Read()) Then
                            Throw New DoesNotExistException(GetType(PurchaseCredit))
                        End If

                        ' load parent properties
                        With reader
                            LoadProperty(PurchaseCredit._IdProperty, .GetInteger("PurchaseCreditId"))
                            LoadProperty(_TransactionNumberProperty, .GetString("PurchaseCreditNumber"))
                            ' IsAutomatic is set only when automatic numbering is in use;
                            ' otherwise the property keeps its default.
                            If Me.UseAutomaticNumbering Then
                                LoadProperty(_IsAutomaticProperty, True)
                            End If
                            LoadProperty(_OrderSupplierProperty, .GetInteger("OrderSupplierId"))
                            LoadProperty(_InvoiceSupplierProperty, .GetInteger("InvoiceSupplierId"))
                            LoadProperty(_ReferenceProperty, .GetString("Reference"))
                            LoadProperty(_DeliveryInstructionsProperty, .GetString("DeliveryInstructions"))
                            LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                            LoadProperty(_AgingDateProperty, .GetDateTime("AgingDate"))
                            LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                            LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                            LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                            LoadProperty(_NotesProperty, .GetString("Notes"))
                            LoadProperty(_ExchangeRateProperty, .GetDecimal("ExchangeRate"))
                            LoadProperty(_ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))
                            LoadProperty(_DiscountPercentageProperty, .GetDecimal("DiscountPercentage"))

                            ' The stored TaxInclusive flag is mapped to the price entry mode.
                            ' OnInsertUpdate maps it back the same way.
                            If .GetBoolean("TaxInclusive") Then
                                LoadProperty(_PriceEntryModeProperty, TransactionPriceMode.Inclusive)
                            Else
                                LoadProperty(_PriceEntryModeProperty, TransactionPriceMode.Exclusive)
                            End If

                            ' A posted row marks the object as processed. That is what the
                            ' processed checks in PreventDeleteOfProcessedLines and
                            ' InvoiceSupplierUpdated test.
                            If .GetBoolean("IsPosted") Then
                                MarkProcessed()
                            End If

                            ' The audit values are written straight to their fields, bypassing
                            ' property rules and change tracking.
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                            ' load child collection
                            .NextResult()
                            ' NextResult moves the reader to the line rows. The lines are built
                            ' with CurrencyDetails, which is read here, after the header's
                            ' supplier and exchange-rate values are loaded.
                            LoadProperty(_LinesProperty, PurchaseCreditLineList.GetList(reader, CurrencyDetails))

                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Order of work: assign the auto-number, then when posting create the return and update
        ''' the order, then merge the header, write the log, save the children, and finally update
        ''' order quantities and archive custom fields.
        ''' </summary>
        Protected Overrides Sub OnInsertUpdate(IsPosted As Boolean)

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' Set the Transaction Number to the given auto-number if automatic
                If IsAutomatic AndAlso IsNew Then
                    ' The auto-number is taken only at the first save of an automatically numbered
                    ' credit, so the number is fixed at save time.
                    LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType()))
                End If

                If IsPosted Then
                    PurchaseReturn.CreateReturn(Me)
                    PurchaseOrder.UpdateOrder(Me)
                End If

                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[mergePurchaseCredit]"

                    ' The id is sent in and read back as InputOutput. For a new credit, the
                    ' returned value becomes the real Id further down.
                    Dim idParameter = cmd.Parameters.AddWithValue("@PurchaseCreditId", Me.Id)
                    idParameter.Direction = ParameterDirection.InputOutput

                    ' The current time is sent as a starting value. The value the procedure
                    ' returns becomes the last-modified time held on the object.
                    Dim lastModifiedOnParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Date.Now)
                    lastModifiedOnParameter.Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@PurchaseCreditNumber", TransactionNumber)
                    cmd.Parameters.AddWithValue("@OrderSupplierId", OrderSupplier)
                    cmd.Parameters.AddWithValue("@InvoiceSupplierId", InvoiceSupplier)
                    cmd.Parameters.AddWithValue("@Reference", Reference)
                    cmd.Parameters.AddWithValue("@DeliveryInstructions", DeliveryInstructions)
                    cmd.Parameters.AddWithValue("@TransactionDate", TransactionDate)
                    cmd.Parameters.AddWithValue("@AgingDate", AgingDate)
                    cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal().UserId)
                    cmd.Parameters.AddWithValue("@IsPosted", IsPosted)
                    ' Inclusive mode is stored as True and Exclusive as False, matching the
                    ' mapping in OnFetch.
                    cmd.Parameters.AddWithValue("@TaxInclusive", CBool(If(PriceEntryMode = TransactionPriceMode.Inclusive, 1, 0)))
                    cmd.Parameters.AddWithValue("@AnalysisCodeId", AnalysisCode)
                    cmd.Parameters.AddWithValue("@ProjectId", Project)
                    cmd.Parameters.AddWithValue("@LocationId", Location)
                    cmd.Parameters.AddWithValue("@Notes", Notes)
                    ' The base-currency total goes to @Total and the transaction-currency total
                    ' goes to @ForeignTotal.
                    cmd.Parameters.AddWithValue("@Total", BaseTotal)
                    cmd.Parameters.AddWithValue("@ForeignTotal", Total)
                    cmd.Parameters.AddWithValue("@CurrencyId", CurrencyDetails().Id)
                    cmd.Parameters.AddWithValue("@ExchangeRateIsFixed", ExchangeRateIsFixed)
                    cmd.Parameters.AddWithValue("@ExchangeRate", ExchangeRate)
                    cmd.Parameters.AddWithValue("@DiscountPercentage", DiscountPercentage)
                    cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)

                    cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    ' If the transaction is posted then create batch variables
                    If IsPosted Then
                        ' Batch and sequence numbers are sent only when posting. Unposted saves
                        ' omit both parameters.
                        cmd.Parameters.AddWithValue("@BatchNo", BatchNo)
                        cmd.Parameters.AddWithValue("@SequenceNo", SequenceNo)
                    End If

                    cmd.ExecuteNonQuery()

                    _LastModifiedBy = Principal.CurrentPrincipal().UserName
                    _LastModifiedDateTime = Convert.ToDateTime(lastModifiedOnParameter.Value)

                    If (IsPosted) Then
                        ' IsNew is still true at this point for a first save, so an unposted new
                        ' credit is logged as Create and an existing one as Update. A posted save
                        ' is logged as Process.
                        Call ApplicationLog.WriteEntry(Convert.ToInt32(idParameter.Value), Me.GetType(), ApplicationLogAction.Process)
                    Else
                        Call ApplicationLog.WriteEntry(Convert.ToInt32(idParameter.Value), Me.GetType(), If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
                    End If

                    If IsNew Then
                        ' The new id is loaded before the children are saved, so the lines see the
                        ' parent's database id.
                        LoadProperty(_IdProperty, Convert.ToInt32(idParameter.Value))
                        _CreatedBy = _LastModifiedBy
                        _CreationDateTime = _LastModifiedDateTime
                    End If

                    ' Update any child objects we might have
                    MyBase.FieldManager.UpdateChildren(Me, IsPosted)

                    ' Runs only after the lines are saved. Header custom fields are archived under
                    ' the enum name of the transaction type, and each line's under that name
                    ' followed by "Line".
                    If (IsPosted) Then
                        PurchaseOrder.UpdateQuantities(Me)
                        ExtendedPropertyList.ArchiveCustomFields(Me, System.Enum.GetName(GetType(TransactionType), Me.TransactionType()))
                        For Each line In Lines
                            ExtendedPropertyList.ArchiveCustomFields(line, System.Enum.GetName(GetType(TransactionType), Me.TransactionType) & "Line")
                        Next
                    End If
                End Using

            End Using

        End Sub

        '================================================
        ' OnDelete
        '================================================

        Protected Overrides Sub OnDelete(Id As Integer)
            ' The delete is logged before the procedure runs, inside the same connection manager
            ' scope.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ApplicationLog.WriteEntry(Id, Me.GetType(), ApplicationLogAction.Delete)
                Using cmd = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[deletePurchaseCredit]"

                    With cmd
                        .Parameters.AddWithValue("@PurchaseCreditId", Id)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
