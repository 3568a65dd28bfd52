Imports System.Transactions
Imports Csla
Imports Csla.Validation
Imports Csla.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Creditors.Masters
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Admin
Imports InvoiceUpdateType = Calvefen.Vision.Platform.Debtors.Transaction.SalesInvoice.InvoiceUpdateType

Namespace Creditors.Transaction

    ''' <summary>
    ''' Represents a Purchase Invoice
    ''' </summary>
    ''' <remarks>Derives from the <see cref="PurchaseTransaction"/> as apart of the creditors dataset</remarks>
    <Serializable()> _
    Partial Public Class PurchaseInvoice
        Inherits PurchaseTransaction(Of PurchaseInvoice, PurchaseInvoiceLineList, PurchaseInvoiceLine)

        ''' <summary>
        ''' The supplier that this Invoice has been received from
        ''' </summary>
        Public Overrides Property Supplier As Integer
            Get
                ' Supplier is an alias for the invoice supplier; setting it changes the invoice
                ' supplier and so resets Block Invoice Payment.
                Return InvoiceSupplier
            End Get
            Set(ByVal value As Integer)
                InvoiceSupplier = value
            End Set
        End Property

        ''' <summary>
        ''' Purchase Invoices can be copied from Purchase Orders and Deliveries
        ''' </summary>
        ''' <value>Purchase Order/Delivery based on module rights</value>
        Public Overrides ReadOnly Property AllowedSourceTransactionTypes As List(Of TransactionType)
            Get

                Dim types As New List(Of TransactionType)

                ' Without purchase order rights the list is empty, so nothing can be copied into
                ' an invoice.
                If LicenseRights.ModuleRights.HasPurchaseOrders Then
                    types.Add(TransactionType.PurchaseOrder)
                    types.Add(TransactionType.PurchaseDelivery)
                End If

                Return types

            End Get
        End Property

        ''' <summary>
        ''' Gets the type of this transaction
        ''' </summary>
        ''' <value><see cref="Enumerations.TransactionType.PurchaseInvoice"/></value>
        Public Overrides ReadOnly Property TransactionType As Enumerations.TransactionType
            Get
                Return Enumerations.TransactionType.PurchaseInvoice
            End Get
        End Property

        ''' <summary>
        ''' Tracking is only available in Vision Advanced (same as Serial and Batch numbers) and cannot be disabled - serial and batch tracking is
        ''' all about the flow of tracked items, therefore tracking must be enabled.
        ''' </summary>
        ''' <value>Always True</value>
        Protected Overrides ReadOnly Property AllowsTracking As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Backing Field for the <see cref="BlockInvoicePayment"/> property
        ''' </summary>
        Private Shared ReadOnly _BlockInvoicePaymentProperty As PropertyInfo(Of Boolean) = _
            RegisterProperty(Of Boolean)(Function(c) c.BlockInvoicePayment)

        ''' <summary>
        ''' Indicates whether the applicable supplier's account(s) may be or not be paid for this invoice.
        ''' </summary>
        ''' <value>
        ''' * True: This invoice cannot be paid when processing cheques, cash or electronic payments (Standard and Corporate Banking) 
        '''         in this company.
        ''' * False: All the supplier accounts related to this company that are flagged as normal, future or prepaid, are included in the 
        '''          Payment processing function (Standard and Corporate Banking) 
        ''' </value>
        Public Property BlockInvoicePayment() As Boolean
            Get
                Return GetProperty(_BlockInvoicePaymentProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_BlockInvoicePaymentProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Return the Invoice Supplier details
        ''' </summary>
        ''' <value>Invoice Supplier Details</value>
        Public Overrides ReadOnly Property SupplierDetails As SupplierDetailInfo
            Get
                Return InvoiceSupplierDetails
            End Get
        End Property

        ''' <summary>
        ''' Override the default property changed handler to default the Block Invoice Payment flag from the invoice supplier
        ''' </summary>
        ''' <param name="propertyName">Name of the property that has changed</param>
        Protected Overrides Sub OnPropertyChanged(ByVal propertyName As String)

            MyBase.OnPropertyChanged(propertyName)

            ' Changing the invoice supplier overwrites any manual Block Invoice Payment value with
            ' the supplier's default. SetProperty is used so the change is tracked and raised. The
            ' base handler runs first.
            If propertyName.Equals(_InvoiceSupplierProperty.Name) Then

                'Set supplier to Block Payments
                SetProperty(_BlockInvoicePaymentProperty, InvoiceSupplierDetails.BlockInvoicePayments)

            End If

        End Sub


        ''' <summary>
        ''' Override the Child changed handler to check the rules of the lines when a line has been modified
        ''' </summary>
        ''' <param name="e">Event Arguments containing information about the changed child</param>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)

            MyBase.OnChildChanged(e)

            ' This check stays quiet while the multi-select methods have events switched off.
            ' Those methods trigger a single check through PropertyHasChanged instead.
            If Lines.RaiseListChangedEvents AndAlso TypeOf e.ChildObject Is PurchaseInvoiceLineList Then

                CheckRules(_LinesProperty)

            End If

        End Sub

#Region " Work Flow "

        ''' <summary>
        ''' Return the short transaction name
        ''' </summary>
        ''' <returns>Invoice</returns>
        Protected Overrides Function GetShortTransactionName() As String
            Return "Invoice"
        End Function

#End Region

#Region " Multi-Select Values "

        ''' <summary>
        ''' Invoice all items
        ''' </summary>
        Public Sub InvoiceAll()

            Try

                ' List events are suppressed so that each line edit does not rerun the Lines
                ' rules. The Finally block restores them, even if a line throws, and raises one
                ' change for the whole batch.
                Lines.RaiseListChangedEvents = False

                Lines.ToList.ForEach(Sub(line)
                                         If line.CanWriteProperty("QuantityInvoice") Then
                                             ' The invoice quantity is the uninvoiced remainder of
                                             ' the order. For example, ordered 10 and invoiced 4
                                             ' gives 6. Delivery is cleared because these items
                                             ' are invoiced, not received.
                                             line.QuantityInvoice = line.QuantityOrder - line.QuantityNetInvoiced
                                         End If
                                         If line.CanWriteProperty("QuantityDeliver") Then
                                             line.QuantityDeliver = 0
                                         End If
                                     End Sub)
            Finally

                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)

            End Try

        End Sub

        ''' <summary>
        ''' Invoice all delivered items
        ''' </summary>
        Public Sub InvoiceAllDelivered()

            Try

                Lines.RaiseListChangedEvents = False

                Lines.ToList.ForEach(Sub(line)
                                         ' The multiplier flips the sign for negative orders so
                                         ' the check means "more delivered than invoiced" in the
                                         ' order's own direction. For example, ordered -10,
                                         ' delivered -6, invoiced -2 gives 6 - 2 = 4, so -4 is
                                         ' invoiced. Lines invoiced beyond their delivered
                                         ' quantity are left unchanged.
                                         Dim multiplier As Integer = If(line.QuantityOrdered < 0, -1, 1)

                                         If line.QuantityNetDelivered * multiplier - line.QuantityNetInvoiced * multiplier >= 0 Then
                                             If line.CanWriteProperty("QuantityInvoice") Then
                                                 line.QuantityInvoice = line.QuantityNetDelivered - line.QuantityNetInvoiced
                                             End If
                                             If line.CanWriteProperty("QuantityDeliver") Then
                                                 line.QuantityDeliver = 0
                                             End If
                                         End If
                                     End Sub)

            Finally

                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)

            End Try

        End Sub

        ''' <summary>
        ''' Invoice and deliver all items
        ''' </summary>
        Public Sub InvoiceAndDeliverAll()
            Try

                Lines.RaiseListChangedEvents = False

                Lines.ToList.ForEach(Sub(line)
                                         If line.CanWriteProperty("QuantityInvoice") Then
                                             line.QuantityInvoice = line.QuantityOrder - line.QuantityNetInvoiced
                                         End If
                                         If line.CanWriteProperty("QuantityDeliver") Then
                                             ' The delivery quantity is the undelivered remainder.
                                             ' For example, ordered 10 and delivered 3 gives 7.
                                             line.QuantityDeliver = line.QuantityOrder - line.QuantityNetDelivered
                                         End If
                                     End Sub)
            Finally

                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)

            End Try
        End Sub

#End Region

#Region " Check Rules "

        ''' <summary>
        ''' Implement the DoCheckRulesWithLocking method
        ''' </summary>
        Protected Overrides Sub DoCheckRulesWithLocking()

            ' Single CurrencyId column whose shape is passed as the @Currencies table parameter of
            ' the lock procedure.
            Using currencies As New DataTable

                With currencies
                    .Columns.Add("CurrencyId", GetType(Integer))
                    .Rows.Add(CurrencyDetails.Id)
                End With

                ' The lock is taken only for a floating rate in a foreign currency; a fixed rate
                ' or the base currency needs no lock. Both conditions are evaluated because And
                ' does not short-circuit.
                If Not ExchangeRateIsFixed And Not CurrencyDetails.IsBaseCurrency Then
                    'Lock Invoice Currency
                    ScalarCommand.ExecuteNonQuery("[gl].[lockCurrencyProcessing]", New Dictionary(Of String, Object) From
                                                      {
                                                          {"@Currencies", currencies}
                                                      }, False)
                End If

            End Using

            'Lock the Order currency
            MyBase.DoCheckRulesWithLocking()

        End Sub

        ''' <summary>
        ''' Implement property level specific can write checks
        ''' </summary>
        ''' <param name="propertyName">Name of the property to check</param>
        ''' <returns>
        ''' This method overrides the default property can write check with behavior as per the AllowEdit setting and
        ''' the property level permission check. Override this method to implement rules based on property and/or
        ''' current object state
        ''' </returns>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            ' The landed cost method is always writable and bypasses the base write check.
            If propertyName.Equals("LandedCostMethod") Then

                Return True

            ElseIf propertyName.Equals("LandedCost") Then

                ' A landed cost can only be entered once a calculation method other than None is
                ' chosen.
                Return LandedCostMethod <> Enumerations.LandedCostCalculationMethod.None

            ElseIf propertyName.Equals("UseForeignCurrencyLandedCost") Then

                ' A foreign landed cost needs both an editable landed cost and an invoice currency
                ' other than the base currency.
                Return CanWriteProperty("LandedCost") AndAlso Not CurrencyDetails.Id = BaseCurrencyDetails.Id

            Else

                Return MyBase.CanWriteProperty(propertyName)

            End If

        End Function

        ''' <summary>
        ''' Add any object specific business rules.
        ''' </summary>
        ''' <remarks>Override this method to add specific business rules for this object.</remarks>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            'No duplicate transaction numbers
            ValidationRules.AddRule(Of PurchaseInvoice, NoAutoNumberDuplicatesAllowedArgs)(
                AddressOf Validation.CommonRules.NoDuplicateAutoTransactionNumberAllowed,
                New NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name,
                                                      "[cr].[PurchaseInvoice]", "PurchaseInvoiceNumber", "PurchaseInvoiceId", Nothing))

            'Only issue a warning if the supplier already has a transaction with this Reference number
            ValidationRules.AddRule(Of PurchaseInvoice, NoDuplicateReferenceAllowedArgs)(
                    AddressOf WarnOnDuplicateReference,
                    New NoDuplicateReferenceAllowedArgs(_ReferenceProperty,
                                                        _InvoiceSupplierProperty,
                                                        "[cr].[PurchaseInvoice]",
                                                        "PurchaseInvoiceId", "SupplierId",
                                                        "Reference",
                                                        GetType(PurchaseInvoice).Name.ToFriendlyName(),
                                                        Nothing))

            'Do the same for the Order Reference
            ValidationRules.AddRule(Of PurchaseInvoice, NoDuplicateReferenceAllowedArgs)(
                        AddressOf WarnOnDuplicateReference,
                        New NoDuplicateReferenceAllowedArgs(_OrderReferenceProperty,
                                                            _OrderSupplierProperty,
                                                            "[cr].[PurchaseOrder]",
                                                            "PurchaseOrderId", "SupplierId",
                                                            "Reference",
                                                            GetType(PurchaseOrder).Name.ToFriendlyName(),
                                                            "Reference"))

            'Prevent Duplicate Order Number
            ValidationRules.AddRule(Of PurchaseInvoice)(AddressOf PreventDuplicateTransactionNumber, _OrderNumberProperty)

            'Prevent Duplicate Invoice Number
            ValidationRules.AddRule(Of PurchaseInvoice)(AddressOf PreventDuplicateTransactionNumber, _TransactionNumberProperty, 1)

            'Prevent the deleting of any lines after the invoice has been processed to avoid Invoiced items being skipped
            ValidationRules.AddRule(Of PurchaseInvoice)(AddressOf PreventDeleteOfProcessedLines, _LinesProperty)

            ValidationRules.AddRule(Of PurchaseInvoice)(AddressOf MustHaveAtLeastOneItem, _LinesProperty)

            'Allow Child Supplier to be changed to the HeadOffice - Main Supplier
            ValidationRules.AddRule(Of PurchaseInvoice)(AddressOf InvoiceSupplierUpdated, _InvoiceSupplierProperty, 0)

            'Dependent Properties
            ValidationRules.AddDependentProperty(_InvoiceSupplierProperty, _ReferenceProperty)
            ' Switching automatic order numbering on or off rechecks the order number rule.
            ValidationRules.AddDependentProperty(_IsOrderAutomaticProperty, _OrderNumberProperty)

        End Sub

        ''' <summary>
        ''' Add Supplier to the Head Office - Main Supplier
        ''' </summary>
        Private Shared Function InvoiceSupplierUpdated(ByVal target As PurchaseInvoice, ByVal e As RuleArgs) As Boolean

            ' This rule never breaks; it always returns True and exists only for its side effect
            ' on the order supplier. It is skipped when the rule state is Other or the invoice is
            ' processed.
            If Not target.RuleState = Validation.ValidationRuleState.OnUpdate _
                AndAlso Not target.IsProcessed Then

                Dim supplierId As Integer = target.InvoiceSupplier

                ' Nothing happens when no supplier is chosen (0) or when the invoice supplier is
                ' already the head office of the order supplier.
                If Not target.InvoiceSupplier = 0 AndAlso Not target.OrderSupplierDetails.HeadOffice = supplierId Then

                    If Not target.Lines.Any() Then

                        ' Both branches give the invoice supplier id, so with no lines the order
                        ' supplier always follows the invoice supplier. LoadProperty raises no
                        ' change or rule events, which is why the rules are checked explicitly
                        ' below.
                        target.LoadProperty(_OrderSupplierProperty, If(target.OrderSupplier = target.InvoiceSupplier, target.OrderSupplier, supplierId))

                    End If

                    target.CheckRules(_OrderSupplierProperty)

                End If

            End If

            Return True

        End Function

        ''' <summary>
        ''' Prevent Lines from being removed from a processed Invoice
        ''' </summary>
        ''' <param name="target">Instance of the Invoice to check the rule for</param>
        ''' <param name="e">Rule Arguments</param>
        ''' <returns>If the Rule is broken or not</returns>
        Private Shared Function PreventDeleteOfProcessedLines(ByVal target As PurchaseInvoice,
                                                              ByVal e As RuleArgs) As Boolean

            ' ContainsDeleted covers lines removed from the list but not yet deleted from the
            ' database.
            If target.IsProcessed AndAlso target.Lines.ContainsDeleted Then

                e.Description = "Cannot delete lines after invoice has been processed"

                Return False

            End If

            Return True

        End Function

        ''' <summary>
        ''' Prevent altering an automatic number to an identical number
        ''' </summary>
        ''' <param name="target">Invoice that will be checked</param>
        ''' <param name="e">Rule Arguments</param>
        ''' <remarks>
        ''' Used for both Invoice Number and Order Number as the Delivery Number is used with Orders and the Invoice Number for Invoices
        ''' </remarks>
        Private Shared Function PreventDuplicateTransactionNumber(ByVal target As PurchaseInvoice, ByVal e As RuleArgs) As Boolean

            Dim IsValid As Boolean = True
            Dim Message As String = ""

            Dim NumberProperty As PropertyInfo(Of String) = _TransactionNumberProperty
            Dim NumberIsAutomaticProperty As PropertyInfo(Of Boolean) = _IsAutomaticProperty

            ' One rule serves both number properties; the property being checked decides which
            ' number and automatic flag are used.
            If e.PropertyName.Equals(_OrderNumberProperty.Name) Then
                NumberProperty = _OrderNumberProperty
                NumberIsAutomaticProperty = _IsOrderAutomaticProperty
            End If

            'Prevent Duplicate Delivery Number
            Dim deliveryArgs As New Validation.CommonRules.NoAutoNumberDuplicatesAllowedArgs(NumberProperty,
                                                                                  NumberIsAutomaticProperty.Name,
                                                                                  "[cr].[PurchaseDelivery]", "PurchaseDeliveryNumber")

            'Prevent Duplicate Order Number
            Dim orderArgs As New Validation.CommonRules.NoAutoNumberDuplicatesAllowedArgs(NumberProperty, NumberIsAutomaticProperty.Name,
                                                                               "[cr].[PurchaseOrder]", "PurchaseOrderNumber")

            ' The delivery numbers are checked first; the order numbers are checked only when the
            ' delivery check passes. The description always comes from the last check that ran.
            IsValid = Validation.CommonRules.NoDuplicateAutoTransactionNumberAllowed(target, deliveryArgs)
            If Not IsValid Then
                e.Description = deliveryArgs.Description
                Message = "Purchase Delivery"

            Else
                IsValid = Validation.CommonRules.NoDuplicateAutoTransactionNumberAllowed(target, orderArgs)
                Message = "Purchase Order"
                e.Description = orderArgs.Description

            End If

            ' Only the generic duplicate text is rewritten to name the document type. Any other
            ' description is kept as returned.
            If e.Description = "A record with this value already exists" Then
                e.Description = String.Format("A {0} with this value already exists", Message)
            End If

            Return IsValid

        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Prevent direct construction
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Create a new instance from a source transaction (Integration / Colleage Import / UI)
        ''' </summary>
        ''' <param name="sourceObject">Transaction that originated this transaction</param>
        ''' <param name="transactionNumber">Transaction Number of the source</param>
        Public Overloads Shared Function GetObject(ByVal sourceObject As ITransaction,
                                         ByVal transactionNumber As String) As PurchaseInvoice

            ' Only the invoice number is a parameter; the table and column names are fixed text.
            Dim Id As Integer? = ScalarCommand.Execute(Of Integer?)(
                                            String.Format("SELECT {0} FROM {1}" & vbCrLf &
                                                          "                                                    WHERE {2} = @TransactionNumber",
                                            "PurchaseInvoiceId", "[cr].[PurchaseInvoice]", "PurchaseInvoiceNumber"), "@TransactionNumber", transactionNumber)

            If Id.HasValue Then
                Return GetObject(sourceObject, Id.Value)
            End If

            ' Raised when no invoice has this number.
            Throw New DoesNotExistException(GetType(PurchaseInvoice))

        End Function

        ''' <summary>
        ''' Create a new Invoice object with the details of the source object
        ''' </summary>
        ''' <param name="sourceObject">Transaction that this is being copied from</param>
        ''' <param name="transactionType">The object type of the source</param>
        ''' <param name="TransactionId">The Id of the source document</param>
        Public Shared Function NewObjectFrom(ByVal sourceObject As ITransaction,
                                             ByVal transactionType As TransactionType,
                                             ByVal TransactionId As Integer,
                                             ByVal updateMode As InvoiceUpdateType) As PurchaseInvoice

            Dim newInvoice As PurchaseInvoice = NewObject(sourceObject, False, False)

            ' The source lines are copied first; the update mode then sets their quantities. Any
            ' other mode leaves the copied quantities as they are.
            newInvoice.AddSourceDocument(TransactionId, transactionType)

            'What do we update the lines to?
            Select Case updateMode

                Case InvoiceUpdateType.InvoiceAllDelivered

                    newInvoice.InvoiceAllDelivered()

                Case InvoiceUpdateType.InvoiceAll

                    newInvoice.InvoiceAll()

                Case InvoiceUpdateType.InvoiceAndDeliverAll

                    newInvoice.InvoiceAndDeliverAll()

            End Select

            Return newInvoice

        End Function

        ''' <summary>
        ''' Create a new Invoice object with the details of the source object
        ''' </summary>
        ''' <param name="sourceObject">Transaction that this is being copied from</param>
        ''' <param name="transactionType">The object type of the source</param>
        ''' <param name="TransactionIds">The Ids of the source documents</param>
        Public Shared Function NewObjectFrom(ByVal sourceObject As ITransaction,
                                             ByVal transactionType As TransactionType,
                                             ByVal TransactionIds As List(Of Integer),
                                             ByVal updateMode As InvoiceUpdateType) As PurchaseInvoice

            Dim newInvoice As PurchaseInvoice = NewObject(sourceObject, False, False)

            ' Every id is added with the same transaction type. An empty list produces an invoice
            ' with no lines, which the at least one item rule then rejects.
            For Each Id As Integer In TransactionIds

                newInvoice.AddSourceDocument(Id, transactionType)

            Next

            'What do we update the lines to?
            Select Case updateMode

                Case InvoiceUpdateType.InvoiceAllDelivered

                    newInvoice.InvoiceAllDelivered()

                Case InvoiceUpdateType.InvoiceAll

                    newInvoice.InvoiceAll()

                Case InvoiceUpdateType.InvoiceAndDeliverAll

                    newInvoice.InvoiceAndDeliverAll()

            End Select

            Return newInvoice

        End Function


        ''' <summary>
        ''' Implementation of OnCreate Factory method
        ''' </summary>
        Protected Overrides Sub OnCreate()

            LoadProperty(_LinesProperty, PurchaseInvoiceLineList.NewList)
            LoadProperty(_BlockInvoicePaymentProperty, False)

            'Default the value for Automatic Order Number field
            LoadProperty(_IsOrderAutomaticProperty, UseOrderAutomaticNumbering)

            ' The placeholder default text stands in until a real order number is drawn on
            ' posting.
            If UseOrderAutomaticNumbering Then

                LoadProperty(_OrderNumberProperty, TransactionAutoNumber.GetDefaultText)

            End If

        End Sub

        ''' <summary>
        ''' Load the object from the database
        ''' </summary>
        ''' <param name="Id">Id of the object to load</param>
        Protected Overrides Sub OnFetch(ByVal Id As Integer)

            Using connectionManager As ConnectionManager(Of SqlClient.SqlConnection) = _
                            Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)


                Using cmd As SqlClient.SqlCommand = connectionManager.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getPurchaseInvoice]"
                    cmd.Parameters.AddWithValue("@PurchaseInvoiceId", Id)

                    Using drMasterData As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' An id with no header row raises DoesNotExistException instead of
                        ' returning an empty invoice.
                        If Not drMasterData.Read() Then
                            Throw New DoesNotExistException(GetType(PurchaseInvoice))
                        End If

                        With drMasterData

                            LoadProperty(_IdProperty, .GetInteger("PurchaseInvoiceId"))
                            LoadProperty(_TransactionNumberProperty, .GetString("PurchaseInvoiceNumber"))
                            ' The automatic flags are not stored; they come from the current
                            ' numbering settings each time the invoice is loaded.
                            LoadProperty(_IsAutomaticProperty, UseAutomaticNumbering)
                            LoadProperty(_IsOrderAutomaticProperty, UseOrderAutomaticNumbering)
                            LoadProperty(_OrderSupplierProperty, .GetInteger("OrderSupplierId"))
                            LoadProperty(_InvoiceSupplierProperty, .GetInteger("InvoiceSupplierId"))
                            LoadProperty(_ReferenceProperty, .GetString("Reference"))
                            LoadProperty(_DeliveryInstructionsProperty, .GetString("DeliveryInstructions"))
                            LoadProperty(_DeliveryMethodProperty, .GetInteger("DeliveryMethodId"))
                            LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                            LoadProperty(_DeliveryDateProperty, .GetDateTime("DeliveryDate"))
                            LoadProperty(_AgingDateProperty, .GetDateTime("AgingDate"))
                            LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))
                            LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                            LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                            LoadProperty(_NotesProperty, .GetString("Notes"))

                            LoadProperty(_ExchangeRateProperty, .GetDecimal("ExchangeRate"))
                            LoadProperty(_ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))
                            LoadProperty(_LandedCostMethodProperty, .GetEnum(Of LandedCostCalculationMethod)("LandedCostCalculationMethodId"))
                            LoadProperty(_LandedCostProperty, .GetDecimal("ForeignLandedCost"))
                            ' Only the currency id is stored; the flag is true whenever it differs
                            ' from the base currency.
                            LoadProperty(_UseForeignCurrencyLandedCostProperty, .GetInteger("LandedCostCurrencyId") <> BaseCurrencyDetails.Id)
                            LoadProperty(_BlockInvoicePaymentProperty, .GetBoolean("BlockInvoicePayment"))
                            LoadProperty(_DiscountPercentageProperty, _
                                                    .GetDecimal("DiscountPercentage"))
                            LoadProperty(_OrderNumberProperty, .GetString("OrderNumber"))
                            LoadProperty(_OrderReferenceProperty, .GetString("OrderReference"))

                            If .GetBoolean("TaxInclusive") Then
                                LoadProperty(_PriceEntryModeProperty, TransactionPriceMode.Inclusive)
                            Else
                                LoadProperty(_PriceEntryModeProperty, TransactionPriceMode.Exclusive)
                            End If

                            If .GetBoolean("IsPosted") Then
                                ' A posted invoice is marked processed, which drives the rules
                                ' that block line deletion and supplier changes.
                                Me.MarkProcessed()
                            End If

                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                            ' The lines come from the second result set of the same procedure and
                            ' are read in the invoice currency.
                            .NextResult()

                            LoadProperty(_LinesProperty, _
                                PurchaseInvoiceLineList.GetList( _
                                     drMasterData, Me.CurrencyDetails))

                        End With

                    End Using

                    'Added to assign value for Automatic Order Number field.
                    If (Me.IsOrderAutomatic AndAlso String.IsNullOrEmpty(Me.OrderNumber)) Then
                        ' An automatic invoice saved without an order number gets the placeholder
                        ' back so it can be drawn on posting.
                        LoadProperty(_OrderNumberProperty, TransactionAutoNumber.GetDefaultText)
                    End If

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Create or update the object
        ''' </summary>
        ''' <param name="IsPosted">Has this transaction been posted?</param>
        Protected Overrides Sub OnInsertUpdate(ByVal IsPosted As Boolean)

            Using connectionManager = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                ' Only new automatic invoices take the next number; existing invoices keep the
                ' number they were saved with.
                If Me.IsAutomatic AndAlso Me.IsNew Then
                    LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType()))
                End If

                If Me.Defaults.CR.EnterOrderDetails AndAlso Me.UseOrderAutomaticNumbering AndAlso Me.IsOrderAutomatic Then

                    ' The order number is only drawn from the PurchaseOrder sequence on posting,
                    ' and only while it still holds the placeholder text. Unposted saves keep the
                    ' placeholder.
                    If IsPosted AndAlso Me.OrderNumber.Equals(TransactionAutoNumber.GetDefaultText()) Then
                        'If posting and we have an automatic number then we need to bypass this when 
                        'saving the Invoice but it needs setting above what the Delivery and Order is using as a number
                        LoadProperty(_OrderNumberProperty, TransactionAutoNumber.GetNext(GetType(PurchaseOrder)))
                    End If

                End If

                ' These calls run before the merge, so for a new invoice Id is still unassigned
                ' and IsNew is still True.
                If IsPosted Then

                    'Create a delivery to match & delete for receipt in DeleteChild method
                    PurchaseDelivery.CreateDelivery(Me)

                    PurchaseOrder.UpdateOrder(Me)

                End If

                Using cmd As SqlClient.SqlCommand = connectionManager.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[mergePurchaseInvoice]"

                    ' InputOutput lets the procedure return the generated Id for a new row. For an
                    ' existing row the current Id goes in.
                    Dim Id As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@PurchaseInvoiceId", MyBase.Id)
                    Id.Direction = ParameterDirection.InputOutput
                    ' The value sent is replaced by the timestamp the procedure returns, which
                    ' then becomes the last-modified time.
                    Dim lastModified As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
                    lastModified.Direction = ParameterDirection.InputOutput

                    cmd.Parameters.AddWithValue("@PurchaseInvoiceNumber", Me.TransactionNumber)
                    cmd.Parameters.AddWithValue("@OrderSupplierId", Me.OrderSupplier)
                    cmd.Parameters.AddWithValue("@InvoiceSupplierId", Me.InvoiceSupplier)
                    cmd.Parameters.AddWithValue("@Reference", Me.Reference)
                    cmd.Parameters.AddWithValue("@DeliveryInstructions", Me.DeliveryInstructions)
                    cmd.Parameters.AddWithValue("@DeliveryMethodId", Me.DeliveryMethod)
                    cmd.Parameters.AddWithValue("@TransactionDate", Me.TransactionDate)
                    cmd.Parameters.AddWithValue("@DeliveryDate", Me.DeliveryDate)
                    cmd.Parameters.AddWithValue("@AgingDate", Me.AgingDate)
                    cmd.Parameters.AddWithValue("@UserId", Principal.CurrentPrincipal.UserId)
                    cmd.Parameters.AddWithValue("@IsPosted", IsPosted)
                    cmd.Parameters.AddWithValue("@TaxInclusive", (Me.PriceEntryMode = TransactionPriceMode.Inclusive))
                    cmd.Parameters.AddWithValue("@AnalysisCodeId", Me.AnalysisCode)
                    cmd.Parameters.AddWithValue("@ProjectId", Me.Project)
                    cmd.Parameters.AddWithValue("@LocationId", Me.Location)
                    cmd.Parameters.AddWithValue("@Notes", Me.Notes)
                    cmd.Parameters.AddWithValue("@Total", Me.BaseTotal)
                    cmd.Parameters.AddWithValue("@ForeignTotal", Me.Total)
                    cmd.Parameters.AddWithValue("@CurrencyId", Me.CurrencyDetails.Id)
                    cmd.Parameters.AddWithValue("@ExchangeRateIsFixed", Me.ExchangeRateIsFixed)
                    cmd.Parameters.AddWithValue("@ExchangeRate", Me.ExchangeRate)
                    cmd.Parameters.AddWithValue("@LandedCostCalculationMethodId", Me.LandedCostMethod)
                    cmd.Parameters.AddWithValue("@LandedCostCurrencyId", If(Me.UseForeignCurrencyLandedCost, Me.CurrencyDetails.Id, Me.BaseCurrencyDetails.Id))
                    cmd.Parameters.AddWithValue("@ForeignLandedCost", Me.LandedCost)
                    cmd.Parameters.AddWithValue("@BaseLandedCost", Me.BaseLandedCost)
                    cmd.Parameters.AddWithValue("@BlockInvoicePayment", Me.BlockInvoicePayment)
                    cmd.Parameters.AddWithValue("@LastModifiedBy", Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal.UserName)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                    cmd.Parameters.AddWithValue("@DiscountPercentage", Me.DiscountPercentage)

                    ' Order number and reference are sent only for manual numbering on an unposted
                    ' save with order details enabled. In every other case the parameters are
                    ' omitted altogether.
                    If Defaults.CR.EnterOrderDetails AndAlso Not IsPosted AndAlso Not Me.IsOrderAutomatic Then
                        cmd.Parameters.AddWithValue("@OrderNumber", Me.OrderNumber)
                        cmd.Parameters.AddWithValue("@OrderReference", Me.OrderReference)
                    End If

                    ' Batch and sequence numbers belong to posting and are not sent otherwise.
                    If IsPosted Then
                        cmd.Parameters.AddWithValue("@BatchNo", Me.BatchNo)
                        cmd.Parameters.AddWithValue("@SequenceNo", Me.SequenceNo)
                    End If

                    cmd.ExecuteNonQuery()
                    _LastModifiedBy = Principal.CurrentPrincipal.UserName
                    _LastModifiedDateTime = Convert.ToDateTime(lastModified.Value)

                    If IsPosted Then
                        ApplicationLog.WriteEntry(Convert.ToInt32(Id.Value), Me.GetType, Enumerations.ApplicationLogAction.Process)
                    Else
                        ' IsNew is still True here on a first save, so the log records Create
                        ' rather than Edit.
                        ApplicationLog.WriteEntry(Convert.ToInt32(Id.Value), Me.GetType, If(Me.IsNew, Enumerations.ApplicationLogAction.Create, Enumerations.ApplicationLogAction.Edit))
                    End If

                    ' The Id and creation details are filled from the save only for a new object;
                    ' existing objects keep their loaded values.
                    If MyBase.IsNew Then

                        LoadProperty(_IdProperty, Convert.ToInt32(Id.Value))
                        _CreatedBy = _LastModifiedBy
                        _CreationDateTime = _LastModifiedDateTime

                    End If

                    ' Children are saved after the Id is known and after the invoice row exists.
                    FieldManager.UpdateChildren(Me, IsPosted)

                    If IsPosted Then
                        ' Order quantities are updated only after the lines have been saved with
                        ' the invoice.
                        PurchaseOrder.UpdateQuantities(Me)
                        'Save any Extended Property History
                        ExtendedPropertyList.ArchiveCustomFields(Me, [Enum].GetName(GetType(TransactionType), TransactionType))

                        For Each line As PurchaseInvoiceLine In Lines
                            ExtendedPropertyList.ArchiveCustomFields(line, String.Format("{0}Line", [Enum].GetName(GetType(TransactionType), TransactionType)))
                        Next

                    End If

                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Delete the Object from the database
        ''' </summary>
        ''' <param name="Id">Id of the object to delete</param>
        Protected Overrides Sub OnDelete(ByVal Id As Integer)

            Using connectionManager As ConnectionManager(Of SqlClient.SqlConnection) = _
                           Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                ' The log entry is written before the delete runs.
                ApplicationLog.WriteEntry(Id, Me.GetType, Enumerations.ApplicationLogAction.Delete)

                Using cmd As SqlClient.SqlCommand = connectionManager.Connection.CreateCommand()

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[deletePurchaseInvoice]"

                    With cmd
                        .Parameters.AddWithValue("@PurchaseInvoiceId", Id)
                        .ExecuteNonQuery()
                    End With

                End Using

            End Using

        End Sub

#End Region

    End Class

End Namespace
