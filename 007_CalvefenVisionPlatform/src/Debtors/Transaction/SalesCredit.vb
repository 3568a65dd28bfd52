' Implements the sales credit document on top of the shared sales transaction base, with its own
' header data, credit lines and manufacture material lines. Bulk methods rewrite the credit,
' return or back order quantities of every line while list notifications are switched off, then
' raise one change for the Lines property. Validation rules cover duplicate numbers across
' credits, orders and returns, duplicate references, tax invoice details and default order and
' delivery customers. Data access uses stored procedures, and fetching reads the header, lines and
' materials from one reader in that order.
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Licensing
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Debtors.Transaction

    ''' <summary>
    ''' Sales Credit Business Object
    ''' </summary>
    <Serializable()>
    Public Class SalesCredit
        Inherits SalesTransaction(Of SalesCredit, SalesCreditLineList, SalesCreditLine)

#Region "Business Methods"

        ''' <summary>
        ''' A new list is built on every read from the current module licence rights, so a credit
        ''' may be sourced from orders, invoices, both or nothing when neither right is held.
        ''' </summary>
        Public Overrides ReadOnly Property AllowedSourceTransactionTypes() As List(Of Enumerations.TransactionType)
            Get
                Dim list As New List(Of Enumerations.TransactionType)
                If LicenseRights.ModuleRights.HasSalesOrders Then
                    list.Add(Enumerations.TransactionType.SalesOrder)
                End If
                If LicenseRights.ModuleRights.HasSalesInvoices Then
                    list.Add(Enumerations.TransactionType.SalesInvoice)
                End If
                Return list
            End Get
        End Property

        Public Overrides ReadOnly Property TransactionType() As Enumerations.TransactionType
            Get
                Return Enumerations.TransactionType.SalesCredit
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowsTracking() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Customer details for a credit always come from the invoice customer, matching the
        ''' Customer property below.
        ''' </summary>
        Protected Overrides ReadOnly Property CustomerDetails As CustomerDetailInfo
            Get
                Return InvoiceCustomerDetails
            End Get
        End Property

        ''' <summary>
        ''' The generic Customer value is stored in InvoiceCustomer, so setting it runs the rules
        ''' attached to the invoice customer property.
        ''' </summary>
        Public Overrides Property Customer As Integer
            Get
                Return InvoiceCustomer
            End Get
            Set(value As Integer)
                InvoiceCustomer = value
            End Set
        End Property

        ''' <summary>
        ''' The Lines rules run again when a change comes from the line list itself, but only while
        ''' list notifications are on.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            ' The bulk methods below turn RaiseListChangedEvents off, so child changes during a
            ' bulk update skip this rule check and rely on the single PropertyHasChanged raised at
            ' the end instead.
            If Lines.RaiseListChangedEvents Then
                If TypeOf e.ChildObject Is SalesCreditLineList Then
                    CheckRules(_LinesProperty)
                End If
            End If
        End Sub

        Protected Overrides Function GetShortTransactionName() As String
            Return "Credit"
        End Function

        ''' <summary>
        ''' Lines linked to a source order line get their full net invoiced quantity as the credit
        ''' and, where writable, their net delivered quantity as the return. Lines without a source
        ''' keep their credit, and their return is set equal to that credit.
        ''' </summary>
        Public Sub CreditAll()
            Try
                ' Turning notifications off stops each line assignment from re-running the Lines
                ' rules and refreshing bound lists one line at a time.
                Lines.RaiseListChangedEvents = False
                Lines.ToList().ForEach(Sub(line)
                                           ' SourceOrderLineId of zero marks a line with no
                                           ' source, so its current QuantityCredit is assigned
                                           ' back to itself unchanged.
                                           line.QuantityCredit = If(line.SourceOrderLineId <> 0, line.QuantityNetInvoiced, line.QuantityCredit)
                                           If line.CanWriteProperty("QuantityReturn") Then
                                               ' For a line with no source, QuantityCredit here is
                                               ' the value just kept on the line above, so the
                                               ' return is made equal to the credit.
                                               line.QuantityReturn = If(line.SourceOrderLineId <> 0, line.QuantityNetDelivered, line.QuantityCredit)
                                           End If
                                       End Sub)
            Finally
                ' The Finally block restores notifications even if a line assignment throws, then
                ' raises a single change for Lines so its rules and bindings update once.
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' Kept only as a pass-through to CreditAll, which does the same work.
        ''' </summary>
        <Obsolete("Use CreditAll() method instead")>
        Public Sub CreditAllInvoiced()
            CreditAll()
        End Sub

        ''' <summary>
        ''' Applies the same per-line assignments as CreditAll: net invoiced as the credit and net
        ''' delivered as the return for sourced lines, with the credit copied to the return
        ''' otherwise.
        ''' </summary>
        Public Sub CreditAndReturnAll()
            Try
                Lines.RaiseListChangedEvents = False
                Lines.ToList().ForEach(Sub(line)
                                           line.QuantityCredit = If(line.SourceOrderLineId <> 0, line.QuantityNetInvoiced, line.QuantityCredit)
                                           If line.CanWriteProperty("QuantityReturn") Then
                                               line.QuantityReturn = If(line.SourceOrderLineId <> 0, line.QuantityNetDelivered, line.QuantityCredit)
                                           End If
                                       End Sub)
            Finally
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' Need to calculate the difference between the qtycredit and qtyreturn since that is how much is yet to be credited.
        ''' Most likely the user would have returned everything and credited the goods they decided to keep
        ''' </summary>
        Public Sub CreditAllReturned()
            Try
                Lines.RaiseListChangedEvents = False
                Lines.ToList().ForEach(Sub(line)
                                           ' changeDir is -1 for lines with a negative ordered
                                           ' quantity, so the comparison below is done in the
                                           ' line's own sign direction.
                                           Dim changeDir As Integer = If(line.QuantityOrdered < 0, -1, 1)
                                           line.QuantityCredit = 0
                                           If line.CanWriteProperty("QuantityReturn") Then
                                               line.QuantityReturn = 0
                                           End If
                                           ' The test compares the returned excess over delivery
                                           ' with the credited excess over invoicing. For example,
                                           ' returned 5, delivered 0, credited 2 and invoiced 0
                                           ' gives 5 - 2 = 3, which is not negative, so the line
                                           ' gets 3 to credit.
                                           If (line.QuantityReturned - line.QuantityDelivered) * changeDir - (line.QuantityCredited - line.QuantityInvoiced) * changeDir >= 0 Then
                                               ' The assigned value is the unscaled difference, so
                                               ' a negative line gets a negative credit. With
                                               ' ordered below zero, returned -5 and credited -2,
                                               ' the test gives 5 - 2 = 3, and the credit becomes
                                               ' -5 - (-2) = -3.
                                               line.QuantityCredit = (line.QuantityReturned - line.QuantityDelivered) - (line.QuantityCredited - line.QuantityInvoiced)
                                               If line.CanWriteProperty("QuantityReturn") Then
                                                   line.QuantityReturn = 0
                                               End If
                                           End If
                                       End Sub)
            Finally
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        ''' <summary>
        ''' Clears all backorder qty's for this transaction
        ''' </summary>
        Public Sub ClearBackOrderQtys()
            Try
                Lines.RaiseListChangedEvents = False
                Lines.ToList().ForEach(Sub(line)
                                           With line
                                               ' Lines where the back order quantity cannot be
                                               ' written are left untouched.
                                               If line.CanWriteProperty("QuantityBackOrder") Then
                                                   .QuantityBackOrder = 0
                                                   ' Zero is tried first, and only when that leaves an
                                                   ' error-severity broken rule on QuantityBackOrder is
                                                   ' a fallback value computed.
                                                   If line.BrokenRulesCollection.Any(Function(p) p.Property = "QuantityBackOrder" AndAlso p.Severity = Csla.Validation.RuleSeverity.Error) Then
                                                       ' When return minus credit is at least the
                                                       ' backordered quantity, the result equals return
                                                       ' minus credit. For example, return 5, credit 1 and
                                                       ' backordered 3 give 3 + 1 = 4. Otherwise it is
                                                       ' backordered minus return, so return 2, credit 1
                                                       ' and backordered 3 give 3 - 2 = 1.
                                                       .QuantityBackOrder = .QuantityBackOrdered - If(((.QuantityReturn - .QuantityCredit) >= .QuantityBackOrdered), -(.QuantityReturn - .QuantityCredit - .QuantityBackOrdered), .QuantityReturn)
                                                   End If
                                               End If
                                           End With
                                       End Sub)
            Finally
                Lines.RaiseListChangedEvents = True
                PropertyHasChanged(_LinesProperty.Name)
            End Try
        End Sub

        Protected Overrides Sub DoCheckRulesWithLocking()
            'In the case of a fixed rate we still have to lock the currency becuase the line base values will get updated
            Using dt As New DataTable
                dt.Columns.Add("CurrencyId", GetType(Integer))
                dt.Rows.Add(CurrencyDetails.Id)
                ' A currency lock is requested for any non-base currency, fixed rate or not. It
                ' is passed as a one-row table of CurrencyId and is taken before the base rules
                ' run.
                If Not CurrencyDetails.IsBaseCurrency Then
                    ScalarCommand.ExecuteNonQuery("[gl].[lockCurrencyProcessing]", _
                                                        New Dictionary(Of String, Object) From {
                                                            {"@Currencies", dt}}, False)
                End If
            End Using
            ' The base checks always run, after any currency lock request, and they also run for
            ' the base currency.
            MyBase.DoCheckRulesWithLocking()
        End Sub

        ''' <summary>
        ''' Customer and the tax invoice name, address and number fields get their own write rules
        ''' here. Everything else uses the base rules, except DeliveryDate.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals("Customer") Then
                ' The customer can only be changed when the base allows it and the order customer
                ' requires neither a separate delivery account nor a separate invoice account.
                Return MyBase.CanWriteProperty(propertyName) AndAlso (Not OrderCustomerDetails.DeliveryAccountRequired AndAlso Not OrderCustomerDetails.InvoiceAccountRequired)
            ElseIf propertyName.Equals(_CustomerNameProperty.Name) AndAlso InvoiceCustomerDetails.IsValid Then
                ' With valid invoice customer details, these tax fields are writable exactly when
                ' tax information is required, and the base check is bypassed. Without valid
                ' details, they fall through to the base check.
                Return TaxInformationRequired
            ElseIf propertyName.Equals(_TaxNumberProperty.Name) AndAlso InvoiceCustomerDetails.IsValid Then
                Return TaxInformationRequired
            ElseIf propertyName.Equals(_StreetProperty.Name) AndAlso InvoiceCustomerDetails.IsValid Then
                Return TaxInformationRequired
            ElseIf propertyName.Equals(_StateProperty.Name) AndAlso InvoiceCustomerDetails.IsValid Then
                Return TaxInformationRequired
            ElseIf propertyName.Equals(_SuburbProperty.Name) AndAlso InvoiceCustomerDetails.IsValid Then
                Return TaxInformationRequired
            ElseIf propertyName.Equals(_PostCodeProperty.Name) AndAlso InvoiceCustomerDetails.IsValid Then
                Return TaxInformationRequired
            ElseIf propertyName.Equals(_CountryProperty.Name) AndAlso InvoiceCustomerDetails.IsValid Then
                Return TaxInformationRequired
            ElseIf propertyName.Equals(_DeliveryDateProperty.Name) Then
                ' Delivery date is never user-editable on a credit, and fetching loads it from the
                ' system date.
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function
#End Region

#Region "Validation"

        ''' <summary>
        ''' The base rules are added first. The priority arguments of 1 and 2 order the rules within
        ''' a property, so InvoiceCustomerUpdated runs before UpdateTaxInfo on the invoice customer.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            'Transaction Number
            ValidationRules.AddRule(Of SalesCredit, NoAutoNumberDuplicatesAllowedArgs)(AddressOf NoDuplicateAutoTransactionNumberAllowed, New NoAutoNumberDuplicatesAllowedArgs(_TransactionNumberProperty, _IdProperty.Name, _IsAutomaticProperty.Name, "[dr].[SalesCredit]", "SalesCreditNumber", "SalesCreditId", Nothing))
            ' On top of the auto-number check against the credit table, a manually entered number
            ' is also checked against the sales order and sales return tables.
            ValidationRules.AddRule(Of SalesCredit)(AddressOf PreventDuplicateTransactionNumber, _TransactionNumberProperty, 1)

            'CustomerId
            ValidationRules.AddRule(Of SalesCredit)(AddressOf UpdateTaxInfo, _InvoiceCustomerProperty, 2)
            ' Attached to Lines, this rule is re-run by OnChildChanged and after each bulk line
            ' update.
            ValidationRules.AddRule(Of SalesCredit)(AddressOf MustHaveAtLeastOneItem, _LinesProperty)
            ValidationRules.AddRule(Of SalesCredit)(AddressOf InvoiceCustomerUpdated, _InvoiceCustomerProperty, 1)

            ' A reference that is already used is checked per invoice customer against the credit
            ' table. The rule's name marks it as a warning on a repeated reference rather than a
            ' blocking rule.
            ValidationRules.AddRule(Of SalesCredit, NoDuplicateReferenceAllowedArgs)(AddressOf WarnOnDuplicateReference,
                                                                                    New NoDuplicateReferenceAllowedArgs(_ReferenceProperty,
                                                                                    _InvoiceCustomerProperty, "[dr].[SalesCredit]", "SalesCreditId", "CustomerId",
                                                                                    "Reference",
                                                                                    GetType(SalesCredit).Name.ToFriendlyName, Nothing))

            ' Changing the invoice customer re-checks the reference, since the duplicate lookup is
            ' scoped to that customer.
            ValidationRules.AddDependentProperty(_InvoiceCustomerProperty, _ReferenceProperty)

            ValidationRules.AddRule(Of SalesCredit)(AddressOf TaxInvoiceInformationRequired, _TaxNumberProperty)
            ' Tax number rules depend on the lines and, through the two-way dependencies flagged
            ' True, on the street and customer name.
            ValidationRules.AddDependentProperty(_LinesProperty, _TaxNumberProperty)
            ValidationRules.AddDependentProperty(_StreetProperty, _TaxNumberProperty, True)
            ValidationRules.AddDependentProperty(_CustomerNameProperty, _TaxNumberProperty, True)
        End Sub

        ''' <summary>
        ''' Always sets the description, but it only matters when valid is False, and then it names
        ''' whichever table found the duplicate.
        ''' </summary>
        Private Shared Function PreventDuplicateTransactionNumber(target As SalesCredit, e As Csla.Validation.RuleArgs) As Boolean
            Dim message As String = ""
            Dim valid As Boolean = True
            ' Only new credits with a manually entered number are checked, so fetched or
            ' auto-numbered credits always pass.
            If target.IsNew AndAlso Not target.IsAutomatic Then
                ' Each table is checked only when that transaction type does not auto-generate its
                ' numbers.
                If Not TransactionAutoNumber.UseAutoGenerator(GetType(SalesOrder)) Then
                    'Only do the validation if the sales orders dont have automatic numbers
                    valid = NoDuplicatesAllowed(target, New NoDuplicatesAllowedArgs(_TransactionNumberProperty, "[dr].[SalesOrder]", "SalesOrderNumber", "SalesOrderId", Nothing))
                    message = "Sales Order"
                End If
                ' The return table is skipped once the order table has already found a duplicate,
                ' so the message keeps "Sales Order".
                If valid AndAlso Not TransactionAutoNumber.UseAutoGenerator(GetType(SalesReturn)) Then
                    'Only do the validation if the sales returns dont have automatic numbers
                    valid = NoDuplicatesAllowed(target, New NoDuplicatesAllowedArgs(_TransactionNumberProperty, "[dr].[SalesReturn]", "SalesReturnNumber", "SalesReturnId", Nothing))
                    message = "Sales Return"
                End If
            End If

            e.Description = String.Format("A {0} with this value already exists", message)
            Return valid
        End Function

        ''' <summary>
        ''' Runs only for its side effects on the order and delivery customers, and it returns True
        ''' on every path, so it never breaks.
        ''' </summary>
        Private Shared Function InvoiceCustomerUpdated(target As SalesCredit, e As Csla.Validation.RuleArgs) As Boolean

            'Dont do this rule when processed
            If target.RuleState <> Validation.ValidationRuleState.None OrElse target.IsProcessed Then
                ' Skipped while another rule state is active or once the credit is processed, so
                ' fetched or posted data is not rewritten.
                Return True
            End If

            ' The chosen invoice customer and its details are captured before any reassignment
            ' below can change them.
            Dim existingInvoiceCustomer As Integer = target.InvoiceCustomer
            Dim invoiceDetails As CustomerDetailInfo = target.InvoiceCustomerDetails

            ' When both the order and delivery customers demand a separate invoice account, the
            ' selection is treated as finished and nothing is defaulted.
            If target.OrderCustomerDetails.InvoiceAccountRequired AndAlso _
               target.DeliveryCustomerDetails.InvoiceAccountRequired Then
                ' account selection completed
                Return True
            End If

            ' AndAlso binds tighter than OrElse, so this block runs either when the invoice
            ' customer is nonzero and differs from the order head office, or whenever it differs
            ' from the delivery head office.
            If target.InvoiceCustomer <> 0 AndAlso
               target.OrderCustomerDetails.HeadOffice <> existingInvoiceCustomer OrElse
               target.DeliveryCustomerDetails.HeadOffice <> existingInvoiceCustomer Then
                ' new customer selected

                ' if no lines, then reset the ordered parties - in case a cash customer was previously selected
                If Not target.Lines.Any Then
                    ' if existing customer is true, reset to correct value after account updates
                    target.LoadProperty(_OrderCustomerProperty, If(target.OrderCustomer = target.InvoiceCustomer AndAlso target.OrderCustomerDetails.DeliveryAccountRequired,
                                                                     target.OrderCustomer,
                                                                     existingInvoiceCustomer))
                End If
                ' credits dont have the concept of branches at this time since we assume they wont have had a delivery yet
                ' therefore the delivery customer will be the same as the invoice customer, unless a delivery account is required
                target.LoadProperty(_DeliveryCustomerProperty,
                                If(invoiceDetails.DeliveryAccountRequired OrElse invoiceDetails.BranchAccounts.Any, 0, existingInvoiceCustomer))
                ' delivery, order and invoice should default to 
                ' the selected customers head office unless the
                ' head office has the flag set to no head office entries
                ' in which case = 0
                target.InvoiceCustomer = If(target.OrderCustomerDetails.InvoiceAccountRequired,
                                            0,
                                            existingInvoiceCustomer)

                ' need to call name rules since the invoice address etc. may have changed
                target.CheckRules(_OrderCustomerProperty)
                ' The rules on the order and delivery customers are re-run after their values were
                ' loaded directly, since LoadProperty does not trigger them.
                target.CheckRules(_DeliveryCustomerProperty)

            End If

            Return True
        End Function
#End Region

#Region "Data Access"
        ''' <summary>
        ''' The constructor is private, so instances come only from the shared factory and data
        ''' portal methods.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns a new object from the data store with the given source
        ''' </summary>
        ''' <param name="sourceObject">Must Implement ITransaction Interface</param>
        ''' <returns>The base business object or inhertited object with the relevent values copied across</returns>
        Public Overloads Shared Function GetObject(ByVal sourceObject As Core.Transaction.ITransaction,
                                                   ByVal transactionNumber As String) As SalesCredit
            ' Looks up the credit id by its number using a parameterised number value. A missing
            ' row gives Nothing.
            Dim id As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @TransactionNumber", "SalesCreditId", "[dr].[SalesCredit]", "SalesCreditNumber"),
                                                    "@TransactionNumber", transactionNumber)
            ' When the number is unknown, DoesNotExistException is thrown rather than an empty
            ' credit being returned.
            If Not id Is Nothing Then
                Return GetObject(sourceObject, id.Value)
            Else
                Throw New Core.Exception.DoesNotExistException(GetType(SalesCredit))
            End If
        End Function

        ''' <summary>
        ''' This method is called on a newly created object after all DB defaults have been set
        ''' </summary>
        Protected Overrides Sub OnCreate()
            ' A new credit starts with an empty line list, and lines are added afterwards.
            LoadProperty(_LinesProperty, SalesCreditLineList.NewList)
        End Sub

        ''' <summary>
        ''' Reads three result sets in order: header, credit lines, then manufacture material lines.
        ''' </summary>
        Protected Overrides Sub OnFetch(ByVal Id As Integer)

            Using ApplicationConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command As SqlClient.SqlCommand = ApplicationConnection.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[dr].[getSalesCredit]"

                    command.Parameters.AddWithValue("@SalesCreditId", Id)

                    Using objectReader As New ExtendedSafeDataReader(command.ExecuteReader)
                        ' No header row means the id does not exist, and an exception is thrown
                        ' before any property is loaded.
                        If Not objectReader.Read() Then
                            Throw New Core.Exception.DoesNotExistException(GetType(SalesCredit))
                        End If

                        With objectReader
                            LoadProperty(_IdProperty, .GetInteger("SalesCreditId"))
                            LoadProperty(_TransactionNumberProperty, .GetString("SalesCreditNumber"))
                            ' IsAutomatic is only ever set to True here and is not read from the
                            ' row, so it reflects the current numbering setting rather than stored
                            ' data.
                            If UseAutomaticNumbering Then
                                LoadProperty(_IsAutomaticProperty, True)
                            End If
                            LoadProperty(_OrderCustomerProperty, .GetInteger("OrderCustomerId"))
                            LoadProperty(_DeliveryCustomerProperty, .GetInteger("DeliveryCustomerId"))
                            LoadProperty(_InvoiceCustomerProperty, .GetInteger("InvoiceCustomerId"))
                            LoadProperty(_ReferenceProperty, .GetString("Reference"))
                            LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                            LoadProperty(_AgingDateProperty, .GetDateTime("AgingDate"))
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
                            LoadProperty(_CustomerNameProperty, .GetString("CustomerName"))
                            LoadProperty(_StreetProperty, .GetString("Street"))
                            LoadProperty(_SuburbProperty, .GetString("Suburb"))
                            LoadProperty(_StateProperty, .GetString("State"))
                            LoadProperty(_PostCodeProperty, .GetString("PostCode"))
                            LoadProperty(_CountryProperty, .GetString("Country"))
                            LoadProperty(_TaxNumberProperty, .GetString("TaxNumber"))
                            ' The delivery date is always the current system date, not a stored
                            ' value.
                            LoadProperty(_DeliveryDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

                            ' A posted credit is marked as processed, which makes
                            ' InvoiceCustomerUpdated skip its defaulting.
                            If .GetBoolean("IsPosted") Then MarkProcessed()

                            If .GetBoolean("TaxInclusive") Then
                                LoadProperty(_PriceEntryModeProperty, TransactionPriceMode.Inclusive)
                            Else
                                LoadProperty(_PriceEntryModeProperty, TransactionPriceMode.Exclusive)
                            End If

                            ' The delivery address text comes from the matching entry in
                            ' DeliveryAddressList. When no entry matches, it stays unloaded.
                            For Each address As DeliveryAddressDetailInfo In Me.DeliveryAddressList
                                If address.Id = DeliveryAddressId Then
                                    LoadProperty(_DeliveryAddressProperty, address.ToString)
                                End If
                            Next

                            'audit values
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            ' Moves the reader to the line result set. The line and material lists
                            ' read from this same reader, so this order must match the stored
                            ' procedure output.
                            .NextResult()

                            ' Lines are built with the credit's currency details, which are
                            ' resolved from the header values loaded above.
                            LoadProperty(_LinesProperty, SalesCreditLineList.GetList(objectReader, CurrencyDetails))
                            .NextResult()
                            ' The third result set holds the manufacture material lines for the
                            ' sales credit transaction type.
                            LoadProperty(_MaterialsProperty, Common.Transaction.ManufactureMaterialLineList.GetList(objectReader, Enumerations.TransactionType.SalesCredit))

                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The application log entry for the deletion is written before the delete procedure runs,
        ''' inside the same connection scope.
        ''' </summary>
        Protected Overrides Sub OnDelete(ByVal Id As Integer)
            Using ApplicationConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                'Make entry in Application log
                ApplicationLog.WriteEntry(Id, Me.GetType(), ApplicationLogAction.Delete)

                Using command As SqlClient.SqlCommand = ApplicationConnection.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[dr].[deleteSalesCredit]"
                    With command.Parameters
                        .AddWithValue("@SalesCreditId", Id)
                    End With
                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub
#End Region

    End Class

End Namespace
