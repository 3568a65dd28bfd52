Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core

Namespace Debtors.Transaction

    ''' <summary>
    ''' Represents a sales transaction header.
    ''' </summary>
    ''' <typeparam name="T">The source object type.</typeparam>
    ''' <typeparam name="L">The transaction line list type.</typeparam>
    ''' <typeparam name="C">The transaction line object type.</typeparam>
    ''' <remarks></remarks>
Partial Public MustInherit Class SalesTransaction(Of T As SalesTransaction(Of T, L, C), _
                                                  L As BusinessListBase(Of L, C), _
                                                  C As {ISalesTransactionLine, Core.Transaction.ICheckRules}) _
                                        : Inherits Core.Transaction.CalvefenTransactionBase(Of T, L, C) _
                                        : Implements ISalesTransaction, ExtendedProperties.IExtendedProperty, _
                                                     Core.Transaction.IForeignExchange, Core.Transaction.ITransactionDocument, _
                                                     Core.ICloneAsNew, Common.Transaction.IMaterials

#Region " Transaction implementation "


#Region " Methods "

        ''' <summary>
        ''' Returns False when the rule is broken. The severity is lowered to Warning only when the
        ''' user holds the over-credit-limit permission or the document is neither a SalesInvoice
        ''' nor a SalesDelivery. In every other case the severity is left as the args carry it.
        ''' </summary>
        Protected Shared Function ValidateOverCreditLimit(ByVal target As T, ByVal e As RuleArgs) As Boolean

            If Not target.Defaults.DR.WarnOnCreditLimitExceeded Then
                'If not checking then get outta here.
                Return True
            Else
                ' A processed document passes only while none of its lines has been changed.
                If target.IsProcessed AndAlso Not target.Lines.Any(Function(obj) obj.IsDirty) Then
                    'If this is a processed head office invoice at the admin level accept because 
                    'if someone can see this and ok the totals then they hauve authority to do so
                    Return True
                Else
                    ' A credit limit of zero or less turns the check off for this customer.
                    If target.InvoiceCustomerDetails.CreditLimit > Decimal.Zero Then
                        'Calculate the outstanding balance for the invoice customer.  This balance will
                        'include the value of the current invoice with changes in the database
                        Dim outstandingBalance As Decimal = target.InvoiceCustomerDetails.OutstandingBalance
                        If target.TransactionType <> Core.Enumerations.TransactionType.SalesInvoice Then
                            ' For every type but invoices, lines with a positive quantity take
                            ' their net invoiced value off the balance before this document's
                            ' totals are added back below. Lines with zero or negative quantity
                            ' take nothing off. Example: 5 net invoiced at 20.00 inclusive removes
                            ' 100.00.
                            outstandingBalance -= target.Lines.Sum(Function(obj) If(obj.Quantity > 0, obj.UnitChargeInclusive * obj.QuantityNetInvoiced, Decimal.Zero))
                        End If

                        ' Example: limit 1000, balance 800, line totals 300 gives 1100, which is
                        ' over the limit, so the rule fails.
                        If outstandingBalance + target.Lines.Sum(Function(obj) obj.Total) > target.InvoiceCustomerDetails.CreditLimit Then
                            'Check whether we allow processing over credit limit based on permission
                            If SalesTransactionExtendedSecurity.CanProcessOverCreditLimit() OrElse (GetType(T) IsNot GetType(SalesInvoice) AndAlso GetType(T) IsNot GetType(SalesDelivery)) Then
                                'Allowed so only warn.
                                e.Severity = RuleSeverity.Warning
                            End If

                            'If the transaction will push the customer over their credit
                            'limit then warn that they are processing this transaction to
                            'the allocated authority of the user.
                            e.Description = "Invoice customer has exceeded credit limit!"
                            ' The description is set on every failing path, so the message still
                            ' shows when the severity is only a warning.
                            Return False
                        End If
                    End If

                    Return True
                End If
            End If

        End Function

		''' <summary>
		''' Rule to check that a transaction contains at least one item.
		''' </summary>
		''' <param name="target">The current transaction.</param>
		''' <param name="e">The conext args.</param>
		''' <returns>True if at least one line has a quantity else false.</returns>
		''' <remarks></remarks>
        Protected Shared Function MustHaveAtLeastOneItem(ByVal target As ISalesTransaction, ByVal e As RuleArgs) As Boolean
            e.Description = String.Format("At least one line must have a {0} quantity", target.GetShortTransactionName().ToLower)
            Return target.Lines.Cast(Of ISalesTransactionLine)().Any(Function(obj) obj.Quantity <> Decimal.Zero)
        End Function

        ''' <summary>
        ''' The checks run in order and stop at the first failure, so only one customer message is
        ''' reported at a time.
        ''' </summary>
        Private Shared Function CustomerValidated(ByVal target As T, ByVal e As RuleArgs) As Boolean

            If target.IsProcessed Then
                Return True
            ElseIf target.OrderCustomer = target.DeliveryCustomer AndAlso target.OrderCustomer = target.InvoiceCustomer Then
                Return True
            ElseIf target.OrderCustomerDetails.DeliveryAccountRequired Then
                If target.OrderCustomerDetails.Group.Currency.Id <> target.DeliveryCustomerDetails.Group.Currency.Id Then
                    e.Description = "Delivery customer must be of the same currency as the order account"
                    Return False
                Else
                    Return True
                End If
            Else

                ' A Count used as a condition is true for any nonzero count, so these checks apply
                ' only when branch accounts exist.
                If target.OrderCustomerDetails.BranchAccounts.Count Then

                    ' An Integer used as a condition is False only for zero, so an account that is
                    ' not nominated is not checked.
                    If target.DeliveryCustomer Then
                        If (Not target.OrderCustomerDetails.BranchAccounts.Any(Function(branch) branch = target.DeliveryCustomer)) Then
                            'Delivery customer must be a branch account of the order customer or the order 
                            'customer if the delivery account isnt nominated then don't perform this check
                            If target.OrderCustomer <> target.DeliveryCustomer Then
                                e.Description = "Delivery customer must be a branch account or the same as the order account"
                                Return False
                            End If
                        End If
                    End If

                    If target.InvoiceCustomer Then
                        If (Not target.OrderCustomerDetails.BranchAccounts.Any(Function(branch) branch = target.InvoiceCustomer)) Then
                            'Invoice customer must be a branch account of the order customer or the order 
                            'customer if the delivery account isnt nominated then don't perform this check
                            If target.OrderCustomer <> target.InvoiceCustomer Then
                                e.Description = "Invoice customer must be a branch account or the same as the order account"
                                Return False
                            End If
                        End If
                    End If

                End If

                If target.InvoiceCustomerDetails.BranchAccounts.Count Then

                    If target.DeliveryCustomer Then
                        If (Not target.InvoiceCustomerDetails.BranchAccounts.Any(Function(branch) branch = target.DeliveryCustomer)) Then
                            'Delivery customer must be a branch account of the invoice customer or the invoice 
                            'customer if the delivery account isnt nominated then don't perform this check
                            If target.InvoiceCustomer <> target.DeliveryCustomer Then
                                e.Description = "Delivery customer must be a branch account or the same as the invoice account"
                                Return False
                            End If
                        End If
                    End If

                    ' Unlike the delivery and invoice accounts, the order customer is checked here
                    ' with no zero guard.
                    If (Not target.InvoiceCustomerDetails.BranchAccounts.Any(Function(branch) branch = target.OrderCustomer)) Then

                        'Order customer must be a branch account of the invoice customer or the invoice 
                        'customer if the deliveru account isnt nominated then don't perform this check
                        If target.InvoiceCustomer <> target.OrderCustomer Then
                            e.Description = "Order customer must be a branch account or the same as the invoice account"
                            Return False
                        End If

                    End If

                End If

                If target.DeliveryCustomerDetails.BranchAccounts.Count Then

                    If (Not target.DeliveryCustomerDetails.BranchAccounts.Any(Function(branch) branch = target.OrderCustomer)) Then

                        'Order customer must be a branch account of the delivery customer or the delivery 
                        'customer is nominated and it equals the order customer, else dont check
                        If target.DeliveryCustomer <> target.OrderCustomer Then
                            e.Description = "Order customer must be a branch account or the same as the delivery account"
                            Return False
                        End If

                    End If

                    If target.InvoiceCustomer Then
                        If (Not target.DeliveryCustomerDetails.BranchAccounts.Any(Function(branch) branch = target.InvoiceCustomer)) Then
                            'Delivery customer must be a branch account of the delivery customer, orderAccount 
                            'customer is the same as the delivery then don't perform this check
                            If target.DeliveryCustomer <> target.InvoiceCustomer Then
                                e.Description = "Invoice customer must be a branch account or the same as the delivery account"
                                Return False
                            End If
                        End If
                    End If

                End If

                If target.DeliveryCustomer AndAlso target.InvoiceCustomer Then
                    ' Three accounts that all differ are rejected outright, even if each pair
                    ' passed the branch checks above.
                    If target.OrderCustomer <> target.DeliveryCustomer AndAlso target.DeliveryCustomer <> target.InvoiceCustomer AndAlso target.OrderCustomer <> target.InvoiceCustomer Then
                        'If we have 3 customers they must be branch account relations can be checked as
                        'there is now branch in common (ie. dev doesnt make sense)
                        e.Description = "There are too many customer accounts nominated"
                        Return False
                    End If
                End If

                'all account must share the same currency because we can only ever have
                'one exchange rate
                If target.DeliveryCustomer AndAlso target.OrderCustomerDetails.Group.Currency.Id <> target.DeliveryCustomerDetails.Group.Currency.Id Then
                    e.Description = "Delivery customer must be of the same currency as the order account"
                    Return False
                ElseIf target.InvoiceCustomer AndAlso target.OrderCustomerDetails.Group.Currency.Id <> target.InvoiceCustomerDetails.Group.Currency.Id Then
                    e.Description = "Invoice customer customer must be of the same currency as the order account"
                    Return False

                    'Check that we dont deliver to a head office account (stupid end users!)
                ElseIf target.OrderCustomerDetails.HeadOffice <> 0 AndAlso target.InvoiceCustomerDetails.HeadOffice <> 0 AndAlso target.DeliveryCustomerDetails.Id = target.OrderCustomerDetails.HeadOffice Then
                    e.Description = "Delivery account cannot be a head office account"
                    Return False

                Else
                    Return True
                End If
            End If

        End Function

		''' <summary>
		''' Rule to check that the delivery account has been populated when required.
		''' </summary>
		''' <param name="target">The current transaction.</param>
		''' <param name="e">The context arguments.</param>
		''' <returns>True when valid else false.</returns>
		''' <remarks></remarks>
        Private Shared Function DeliveryAccountRequired(ByVal target As T, ByVal e As RuleArgs) As Boolean

            ' Only orders and quotes may leave the delivery customer at zero; every other type
            ' needs one.
            If target.TransactionType = Core.Enumerations.TransactionType.SalesOrder OrElse target.TransactionType = Core.Enumerations.TransactionType.SalesQuote Then
                ' the delivery customer is not required for orders or quotes
                Return True
            ElseIf target.DeliveryCustomer = 0 Then
                e.Description = "Delivery customer required"
                Return False
            Else
                Return True
            End If
        End Function

		''' <summary>
		''' Rule to check that the invoice account has been populated when required.
		''' </summary>
		''' <param name="target">The current transaction.</param>
		''' <param name="e">The context arguements.</param>
		''' <returns>True if valid else false.</returns>
		''' <remarks></remarks>
        Private Shared Function InvoiceAccountRequired(ByVal target As T, ByVal e As RuleArgs) As Boolean

            ' Only invoices and credits need an invoice customer; zero means none is nominated.
            If target.TransactionType <> Core.Enumerations.TransactionType.SalesCredit AndAlso target.TransactionType <> Core.Enumerations.TransactionType.SalesInvoice Then
                ' The invocie customer is not required for anything but invoices or credits
                Return True
            ElseIf target.InvoiceCustomer = 0 Then
                e.Description = "Invoice customer required"
                Return False
            Else
                Return True
            End If
        End Function

		''' <summary>
		''' Updates the aging date based on the transaction date.
		''' </summary>
		''' <param name="target">The current transaction.</param>
		''' <param name="e">The context arguments.</param>
		''' <returns>True.</returns>
		''' <remarks>Aging date should equal the transaction date if they changed the transaction date (applies to sales).</remarks>
        Private Shared Function TransactionDateUpdated(ByVal target As T, ByVal e As RuleArgs) As Boolean

            ' Skipped for processed documents and outside the Valid rule state, so a stored aging
            ' date is kept in those cases. LoadProperty sets the value without running that
            ' property's own rules.
            If Not target.IsProcessed AndAlso target.RuleState = ValidationRuleState.Valid Then
                target.LoadProperty(_AgingDateProperty, target.TransactionDate)
            Else
                Return True
            End If

            Return True
        End Function

		''' <summary>
		''' Rule to check that the delivery date is on or after the minimum date.
		''' </summary>
		''' <param name="target">The current transaction.</param>
		''' <param name="e">The context rules args.</param>
		''' <returns>Returns true when the data is after the minimum date.</returns>
		''' <remarks></remarks>
        Private Shared Function DeliveryDateValid(ByVal target As T, ByVal e As RuleArgs) As Boolean

            ' Credits and returns may carry any delivery date, as may processed documents and
            ' checks outside the Valid state.
            If target.IsProcessed OrElse target.RuleState <> ValidationRuleState.Valid OrElse target.TransactionType = Core.Enumerations.TransactionType.SalesCredit OrElse target.TransactionType = Core.Enumerations.TransactionType.SalesReturn Then
                Return True
            End If

            Dim validator As New MinDateAttribute
            ' Boxed to Object because the attribute's IsValid takes an Object.
            Dim objectValue As Object = target.DeliveryDate
            If validator.IsValid(objectValue) = False Then
                e.Description = validator.ErrorMessage
                Return False
            Else
                Return True
            End If
        End Function

		''' <summary>
		''' Rule to check to update the transaction price entry mode.
		''' </summary>
		''' <param name="target">The current transaction.</param>
		''' <param name="e">The context arguments.</param>
		''' <returns>True.</returns>
		''' <remarks></remarks>
        Private Shared Function PriceEntryModeChanged(ByVal target As T, ByVal e As RuleArgs) As Boolean

            ' Lines can be Nothing here; tax is recalculated only in the Valid rule state.
            If target.Lines Is Nothing OrElse target.RuleState <> ValidationRuleState.Valid Then
                Return True
            End If

            ' Copied to a List so ForEach can run RecalculateTax on every line.
            Dim lineList As List(Of C) = target.Lines.ToList()
            lineList.ForEach(Sub(obj) obj.RecalculateTax())

            Return True


        End Function

#End Region

#End Region

#Region " Constructor "

        Protected Sub New()
        End Sub

#End Region

#Region " Factory Methods "
        ''' <summary>
        ''' Tests to see if this sales is valid. If so returns a cloned transaction which remarked as new.
        ''' This will be used during back to back ordering.
        ''' </summary>
        ''' <param name="sourceObject">The purchase order</param>
        ''' <param name="transactionId">The sales transaction id.</param>
		''' <param name="orderCustomerId">The sales order customer account id.</param>
		''' <param name="deliveryCustomerId">The sales deliver customer account id.</param>
		''' <param name="invoiceCustomerId">The sales invoice customer account id.</param>
		''' <returns>The cloned sales transaction.</returns>
		''' <remarks></remarks>
        Public Shared Shadows Function FetchAndClone(ByVal sourceObject As Core.Transaction.ITransaction,
                                                     ByVal transactionId As Integer,
                                                     ByVal orderCustomerId As Integer,
                                                     ByVal deliveryCustomerId As Integer,
                                                     ByVal invoiceCustomerId As Integer) As SalesTransaction(Of T, L, C)

            ' The customer ids are loaded onto the fetched document before cloning, so the clone
            ' carries them.
            Dim transaction As T = Core.Transaction.CalvefenTransactionBase(Of T, L, C).GetObject(sourceObject, transactionId)
            transaction.LoadProperty(_InvoiceCustomerProperty, invoiceCustomerId)
            transaction.LoadProperty(_DeliveryCustomerProperty, deliveryCustomerId)
            transaction.LoadProperty(_OrderCustomerProperty, orderCustomerId)
            ' sourceObject must implement ISalesTransaction, or these casts throw
            ' InvalidCastException.
            transaction.LoadProperty(_DeliveryAddressIdProperty, CType(sourceObject, ISalesTransaction).DeliveryAddressId)
            transaction.LoadProperty(_InstructionsProperty, CType(sourceObject, ISalesTransaction).Instructions)
            transaction.LoadProperty(_DeliveryAddressProperty, CType(sourceObject, ISalesTransaction).DeliveryAddress)
            transaction = CType(Core.ObjectCloner.CloneAsNew(Of T)(transaction), T)
            Dim validateArgs As New RuleArgs(_ValidationOverriddenProperty)
            ' The order customer is updated and checked before the delivery customer, and both
            ' before the invoice customer rules run.
            OrderCustomerValueUpdated(transaction, validateArgs)
            transaction.CheckRules(ValidationRuleState.OnFetch, _OrderCustomerProperty)
            DeliveryCustomerValueUpdated(transaction, New RuleArgs(_DeliveryCustomerProperty))
            transaction.CheckRules(ValidationRuleState.OnFetch, _DeliveryCustomerProperty)
			transaction.CheckRules(ValidationRuleState.OnFetch, _InvoiceCustomerProperty)
            ' Set after the customer updates and before the discount rules.
            transaction.LoadProperty(_PricedViaNewFromProperty, True)
            transaction.CheckRules(_DiscountPercentageProperty)
            Return transaction
        End Function

#End Region

#Region " Data Access "


#Region " Create "

		''' <summary>
		''' Provides a customization point for creating a new object.
		''' </summary>
		''' <remarks></remarks>
        Protected Overrides Sub DataPortal_Create()
            ' A new document has no saved id yet, so the extended properties are listed for id 0
            ' under the transaction type's enum name.
            LoadProperty(_ExtendedPropertiesProperty, Core.ExtendedProperties.ExtendedPropertyList.GetList(System.Enum.GetName(GetType(Core.Enumerations.TransactionType), Me.TransactionType), 0))
            LoadProperty(_IdProperty, GetNextId())
            ' All three dates come from the system date in the user defaults, not from the machine
            ' clock.
            LoadProperty(_TransactionDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_DeliveryDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_AgingDateProperty, Common.UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_HeadBranchOfficeSettingProperty, Core.Enumerations.HeadBranchOfficeSetting.[Default])
            LoadProperty(_PriceEntryModeProperty, Core.Enumerations.TransactionPriceMode.Exclusive)
            LoadProperty(_UsingBackToBackOrderingProperty, False)
            ' OnCreate runs before the base create.
            OnCreate()
            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region " Fetch "

		''' <summary>
		''' Handles the sales transaction dataportal fetch based on the key (id) value.
		''' </summary>
		''' <param name="criteria">The single criteria containing the key (id) value.</param>
		''' <remarks></remarks>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of T, Integer))
            ' The key-only fetch goes through the same path as a read criteria built from that
            ' key.
            Me.DataPortal_Fetch(New ReadObjectViewCriteria(criteria.Value))
        End Sub

		''' <summary>
		''' Handles the sales transaction dataportal fetch based on the read transaction criteria.
		''' </summary>
		''' <param name="criteria">The read transaction criteria.</param>
		''' <remarks></remarks>
		Private Overloads Sub DataPortal_Fetch(ByVal criteria As ReadObjectViewCriteria)
			' These defaults are set before OnFetch, so any value OnFetch loads replaces them.
			LoadProperty(_HeadBranchOfficeSettingProperty, Core.Enumerations.HeadBranchOfficeSetting.[Default])
			LoadProperty(_PriceEntryModeProperty, Core.Enumerations.TransactionPriceMode.Exclusive)
			LoadProperty(_ExtendedPropertiesProperty, Core.ExtendedProperties.ExtendedPropertyList.GetList(System.Enum.GetName(GetType(Core.Enumerations.TransactionType), Me.TransactionType), criteria.Value))
            OnFetch(criteria.Value)

            ' In read-object mode no rules run, so the loaded document is not validated.
            If (Not criteria.ReadObjectMode) Then
                CheckRules(ValidationRuleState.OnFetch)
                CheckRules(ValidationRuleState.OnFetch, _LinesProperty)
            End If

		End Sub

#End Region

#Region " Insert "

		''' <summary>
		''' Handles the sales transaction dataportal insert.
		''' </summary>
		''' <remarks></remarks>
		<Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            ' Insert and update share OnInsertUpdate(False), and each runs inside a
            ' TransactionScope.
            OnInsertUpdate(False)
        End Sub

#End Region

#Region " Update "

		''' <summary>
		''' Handles the sales transaction dataportal update.
		''' </summary>
		''' <remarks></remarks>
		<Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            OnInsertUpdate(False)
        End Sub

#End Region

#Region " Delete "

		''' <summary>
		''' Handles the sales transaction dataportal delete based on the key (id) value.
		''' </summary>
		''' <param name="criteria">The single criteria containing the key (id) value.</param>
		''' <remarks></remarks>
		<Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of T, Integer))
            ' The delete runs inside a TransactionScope.
            OnDelete(criteria.Value)
        End Sub

#End Region

#End Region

#Region " ICloneAsNew "

		''' <summary>
		''' Clone's an object as a new object.
		''' </summary>
		''' <remarks></remarks>
		Protected Overridable Sub CloneAsNew()
            ' MarkNew makes the next save an insert; a fresh id follows so the clone cannot reuse
            ' the source's key.
            MarkNew()
            LoadProperty(_IdProperty, GetNextId())

            If UseAutomaticNumbering Then
                ' With automatic numbering the number is the default auto-number text and
                ' IsAutomatic is set. Otherwise the number is left empty for the user to supply.
                LoadProperty(_TransactionNumberProperty, common.TransactionAutoNumber.GetDefaultText)
                LoadProperty(_IsAutomaticProperty, True)
            Else
                LoadProperty(_TransactionNumberProperty, String.Empty)
            End If

            ' The signature and reference are cleared and all three dates are reset to the system
            ' date, so none of them carry over from the source.
            LoadProperty(_SignatureProperty, Nothing)
            LoadProperty(_ReferenceProperty, String.Empty)
            LoadProperty(_AgingDateProperty, common.UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_DeliveryDateProperty, common.UserDefaultManager.GetManager.CM.SystemDate)
            LoadProperty(_TransactionDateProperty, common.UserDefaultManager.GetManager.CM.SystemDate)
            ' Rules are rechecked after the reset so broken rules reflect the new values.
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

		''' <summary>
		''' Clone's an object as a new object.
		''' </summary>
		''' <remarks></remarks>
		Private Sub ICloneAsNew_CloneAsNew() Implements Core.ICloneAsNew.CloneAsNew
			' The interface call runs the same overridable CloneAsNew, so overrides apply here
			' too.
			Me.CloneAsNew()
		End Sub

#End Region

#Region " Implementation "

#Region " Transaction "

		''' <summary>
		''' Gets or sets the transaction number.
		''' </summary>
		''' <remarks></remarks>
        Private Property ISalesTransaction_TransactionNumber As String Implements ISalesTransaction.TransactionNumber
            Get
                ' Passes straight through to TransactionNumber, so any logic in that property
                ' applies here as well.
                Return Me.TransactionNumber
            End Get
            Set(ByVal value As String)
                Me.TransactionNumber = value
            End Set
        End Property

#End Region

#Region " Item/Payment "

		''' <summary>
		''' Performs a lines validation checking rules.
		''' </summary>
		''' <remarks></remarks>
		Private Sub CheckLineRules() Implements ISalesTransaction.CheckLineRules
			' Rechecks the rules on the lines property, the same call the IMaterials member makes.
			Me.CheckRules(_LinesProperty)
		End Sub

#End Region

#End Region

#Region " IMaterials "

#Region " Properties "

	    ''' <summary>
	    ''' The first read creates an empty list when the field does not exist yet, so this property
	    ''' never returns a list that was never loaded.
	    ''' </summary>
	    Public ReadOnly Property Materials As Common.Transaction.ManufactureMaterialLineList Implements Common.Transaction.IMaterials.Materials, ISalesTransaction.Materials
	        Get

                ' Lazy load the materials.
                If (Not Me.FieldManager.FieldExists(_MaterialsProperty)) Then
                    LoadProperty(_MaterialsProperty, New Common.Transaction.ManufactureMaterialLineList())
	            End If

                Return ReadProperty(_MaterialsProperty)

	        End Get
	    End Property

	    Private ReadOnly Property IMaterials_Id As Integer Implements Common.Transaction.IMaterials.Id
	        Get
	            Return Me.Id
	        End Get
	    End Property

	    Private ReadOnly Property IMaterials_TransactionDate As Date Implements Common.Transaction.IMaterials.TransactionDate
	        Get
                Return Me.TransactionDate
	        End Get
	    End Property

	    Private ReadOnly Property IMaterials_Reference As String Implements Common.Transaction.IMaterials.Reference
	        Get
	            Return Me.Reference
	        End Get
	    End Property

	    Private ReadOnly Property IMaterials_Customer As Integer Implements Common.Transaction.IMaterials.Customer
	        Get
	            Return Me.Customer
	        End Get
	    End Property

#End Region

#Region " Methods "

	    Private Sub IMaterials_CheckLineRules() Implements Common.Transaction.IMaterials.CheckLineRules
	        ' Same check as ISalesTransaction.CheckLineRules.
	        Me.CheckRules(_LinesProperty)
	    End Sub

#End Region

#End Region

End Class
End Namespace
