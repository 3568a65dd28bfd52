' Defines the abstract base for every sales document: quotes, orders, deliveries, invoices,
' credits, returns and periodic bills. Header fields live in CSLA-registered managed properties,
' and the line items live in the `Lines` list of type `C`. Customer, address and currency details
' are read from `DetailInfoCache` by customer id each time they are asked for. Those details feed
' the delivery-address text, the foreign-exchange members and `UnRealisedGain`, which in turn
' shape the debtor and job ledger postings for invoices and credits. Saving runs in a fixed order
' inside one company connection: posted documents first update their source orders, then the
' header is merged by a stored procedure named after the transaction type, and the new id is
' loaded. After that the children are updated and, when posting, the order quantities.
Imports Csla
Imports Calvefen.Vision.Platform.Common.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Sales.Transaction
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.UnitManagement

Namespace Debtors.Transaction

    ''' <summary>Base class for all types of Sales Transactions</summary>
    ''' <typeparam name="T">Concrete type of the Transaction being defined</typeparam>
    ''' <typeparam name="L">Concrete type of the List being defined</typeparam>
    ''' <typeparam name="C">Concrete type of of the ChildList Items whose parent is the Transaction</typeparam>
    Partial Public MustInherit Class SalesTransaction(Of T As SalesTransaction(Of T, L, C),
                                                  L As BusinessListBase(Of L, C),
                                                  C As {ISalesTransactionLine, ICheckRules})
        Inherits CalvefenTransactionBase(Of T, L, C)
        Implements ISalesTransaction, IExtendedProperty, Core.Transaction.IForeignExchange,
        Core.Transaction.ITransactionDocument, ICloneAsNew, IMaterials

#Region " Property Registration "

        ''' <summary>
        ''' Each field is registered once per closed generic type so that `GetProperty`,
        ''' `SetProperty`, `ReadProperty` and `LoadProperty` can track it. `Id` has no public
        ''' setter; it is loaded only after the first insert returns the new key from the merge
        ''' procedure.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Id"))
        ''' <summary>
        ''' The three customer ids can differ. An id of 0 for delivery or invoice is shown as
        ''' "Unspecified" by `DeliveryAddress`, and quotes save only the order customer.
        ''' </summary>
        Protected Shared ReadOnly _OrderCustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("OrderCustomer"))
        Protected Shared ReadOnly _DeliveryCustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("DeliveryCustomer"))
        Protected Shared ReadOnly _InvoiceCustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("InvoiceCustomer"))
        ''' <summary>
        ''' String fields register `String.Empty` as their default, so a new document reads empty
        ''' text rather than Nothing for these properties.
        ''' </summary>
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Reference", "Reference", String.Empty))
        ''' <summary>
        ''' `TransactionDate` is the only date returned by `TransactionDatesToCheck`, and only for
        ''' types other than periodic bill, quote and order.
        ''' </summary>
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("TransactionDate"))
        Protected Shared ReadOnly _DeliveryDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("DeliveryDate"))
        ''' <summary>
        ''' `AgingDate` is sent to the database and to the debtor posting only for invoices and
        ''' credits.
        ''' </summary>
        Protected Shared ReadOnly _AgingDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(New PropertyInfo(Of Date)("AgingDate"))
        Protected Shared ReadOnly _DiscountPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("DiscountPercentage"))
        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("AnalysisCode"))
        Protected Shared ReadOnly _ProjectProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Project"))
        Protected Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("SalesRepresentative"))
        Protected Shared ReadOnly _LocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("Location"))
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Notes", "Notes", String.Empty))
        Protected Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("ExchangeRateIsFixed"))
        ''' <summary>
        ''' `ExchangeRate` defaults to 1. It is the divisor used to convert the invoice offset on
        ''' credits, so it must not be zero when such a credit is posted.
        ''' </summary>
        Protected Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("ExchangeRate", "ExchangeRate", 1D))
        ''' <summary>
        ''' `DeliveryAddressId` and `DeliveryAddress` are written together, only through
        ''' `ChangeDeliveryAddress`, so the stored text matches the chosen id.
        ''' </summary>
        Protected Shared ReadOnly _DeliveryAddressIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("DeliveryAddressId"))
        Protected Shared ReadOnly _DeliveryAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("DeliveryAddress", "DeliveryAddress", String.Empty))
        Protected Shared ReadOnly _InstructionsProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Instructions", "Instructions", String.Empty))
        Protected Shared ReadOnly _DeliveryMethodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(New PropertyInfo(Of Integer)("DeliveryMethod"))
        Protected Shared ReadOnly _PriceEntryModeProperty As PropertyInfo(Of TransactionPriceMode) = RegisterProperty(Of TransactionPriceMode)(New PropertyInfo(Of TransactionPriceMode)("PriceEntryMode"))
        Protected Shared ReadOnly _HeadBranchOfficeSettingProperty As PropertyInfo(Of HeadBranchOfficeSetting) = RegisterProperty(Of HeadBranchOfficeSetting)(New PropertyInfo(Of HeadBranchOfficeSetting)("HeadBranchOfficeSetting"))
        Protected Shared ReadOnly _CustomerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("CustomerName", "CustomerName", String.Empty))
        Protected Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Street", "Street", String.Empty))
        Protected Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Suburb", "Suburb", String.Empty))
        Protected Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("State", "State", String.Empty))
        Protected Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("PostCode", "PostCode", String.Empty))
        Protected Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("Country", "Country", String.Empty))
        Protected Shared ReadOnly _TaxNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(New PropertyInfo(Of String)("TaxNumber", "TaxNumber", String.Empty))
        ''' <summary>
        ''' `Signature` is saved as an image parameter for orders, deliveries and invoices, with
        ''' DBNull sent when no bytes are held.
        ''' </summary>
        Protected Shared ReadOnly _SignatureProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(New PropertyInfo(Of Byte())("Signature"))
        Protected Shared ReadOnly _AllowWriteAfterProcessProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("AllowWriteAfterProcess"))
        Protected Shared ReadOnly _ValidationOverriddenProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("ValidationOverridden"))
        Protected Shared ReadOnly _PricedViaNewFromProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("PricedViaNewFrom"))
        Protected Shared ReadOnly _UsingBackToBackOrderingProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(New PropertyInfo(Of Boolean)("UsingBackToBackOrdering"))
        Protected Shared ReadOnly _UnitValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("UnitValue"))
        ''' <summary>
        ''' `InvoiceOffset` is read when a credit drawn from invoices is posted. Its `Amount` is in
        ''' document currency and reduces the credit's outstanding value.
        ''' </summary>
        Protected Shared ReadOnly _InvoiceOffsetProperty As PropertyInfo(Of SalesOffset) = RegisterProperty(Of SalesOffset)(New PropertyInfo(Of SalesOffset)("InvoiceOffset"))
        Protected Shared ReadOnly _ReceiptProperty As PropertyInfo(Of Receipt) = RegisterProperty(Of Receipt)(New PropertyInfo(Of Receipt)("Receipt"))
        Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(New PropertyInfo(Of ExtendedPropertyList)("ExtendedProperties"))
        Protected Shared ReadOnly _LinesExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyTemplateItemInfoList) = RegisterProperty(Of ExtendedPropertyTemplateItemInfoList)(New PropertyInfo(Of ExtendedPropertyTemplateItemInfoList)("LinesExtendedProperties"))
        Protected Shared ReadOnly _MaterialsProperty As PropertyInfo(Of Common.Transaction.ManufactureMaterialLineList) = RegisterProperty(Of Common.Transaction.ManufactureMaterialLineList)(New PropertyInfo(Of Common.Transaction.ManufactureMaterialLineList)("Materials"))

#End Region

#Region " Properties & Methods "

#Region " ISalesTransaction "

#Region " Properties "

        ''' <summary>
        ''' `Id` is read-only and also serves as the parent id for extended properties. Until the
        ''' first save it holds the `Integer` default of 0, which the merge procedure receives as
        ''' its id input.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements IExtendedProperty.ParentID
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' The order customer is the default source of customer details, currency and postal
        ''' address, through `CustomerDetails`.
        ''' </summary>
        Public Property OrderCustomer As Integer Implements ISalesTransaction.OrderCustomer
            Get
                Return GetProperty(_OrderCustomerProperty)
            End Get
            Set(value As Integer)
                SetProperty(_OrderCustomerProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' The delivery customer supplies `PhysicalAddress` and the owner of `DeliveryAddressList`.
        ''' </summary>
        Public Property DeliveryCustomer As Integer Implements ISalesTransaction.DeliveryCustomer
            Get
                Return GetProperty(_DeliveryCustomerProperty)
            End Get
            Set(value As Integer)
                SetProperty(_DeliveryCustomerProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' The invoice customer is the account the debtor ledger posting is raised against for
        ''' invoices and credits.
        ''' </summary>
        Public Property InvoiceCustomer As Integer Implements ISalesTransaction.InvoiceCustomer
            Get
                Return GetProperty(_InvoiceCustomerProperty)
            End Get
            Set(value As Integer)
                SetProperty(_InvoiceCustomerProperty, Value)
            End Set
        End Property

        ''' <summary>Order Customer Id</summary>
        ''' <value>Numeric Identification of the Customer</value>
        ''' <returns>Numeric Identification of the Customer</returns>
        Public Overridable Property Customer As Integer Implements ISalesTransaction.Customer
            Get
                ' `Customer` is an alias of `OrderCustomer` that derived types may override.
                ' Quotes save it as `@CustomerId`, and job costing income is posted against it.
                Return Me.OrderCustomer
            End Get
            Set(value As Integer)
                Me.OrderCustomer = value
            End Set
        End Property

        ''' <summary>Customers Purchase Order/Reference</summary>
        ''' <value>Character based User created transaction identifier</value>
        ''' <returns>Character based User created transaction identifier</returns>
        Public Property Reference As String Implements ISalesTransaction.Reference
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(value As String)
                SetProperty(_ReferenceProperty, Value)
            End Set
        End Property

        ''' <summary>Transaction Date</summary>
        Public Property TransactionDate As DateTime Implements ISalesTransaction.TransactionDate
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_TransactionDateProperty, Value)
            End Set
        End Property

        ''' <summary>Delivery Date</summary>
        Public Property DeliveryDate As DateTime Implements ISalesTransaction.DeliveryDate
            Get
                Return GetProperty(_DeliveryDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_DeliveryDateProperty, Value)
            End Set
        End Property

        Public Property AgingDate As DateTime Implements ISalesTransaction.AgingDate
            Get
                Return GetProperty(_AgingDateProperty)
            End Get
            Set(value As DateTime)
                SetProperty(_AgingDateProperty, Value)
            End Set
        End Property

        ''' <summary>Invoice Discount Percentage</summary>
        Public Property DiscountPercentage As Decimal Implements ISalesTransaction.DiscountPercentage
            Get
                Return GetProperty(_DiscountPercentageProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_DiscountPercentageProperty, Value)
            End Set
        End Property

        ''' <summary>Optional Analysis Code assigned to the transaction as a whole</summary>
        ''' <value>Id of the Analysis Code</value>
        ''' <returns>Id of the Analysis Code</returns>
        Public Property AnalysisCode As Integer Implements ISalesTransaction.AnalysisCode
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_AnalysisCodeProperty, Value)
            End Set
        End Property

        ''' <summary>Optional Project Assigned to this Sales Document</summary>
        ''' <value>Id of the Project</value>
        ''' <returns>Id of the Project</returns>
        Public Property Project As Integer Implements ISalesTransaction.Project
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(value As Integer)
                SetProperty(_ProjectProperty, Value)
            End Set
        End Property

        ''' <summary>Optional Employee(User) associated with the Sales Transaction</summary>
        ''' <value>Id of the <see cref="Employee">Employee</see></value>
        ''' <returns>Id of the <see cref="Employee">Employee</see></returns>
        Public Property SalesRepresentative As Integer Implements ISalesTransaction.SalesRepresentative
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
            Set(value As Integer)
                SetProperty(_SalesRepresentativeProperty, Value)
            End Set
        End Property

        ''' <summary>Optional Operating Department associated with the Transaction</summary>
        Public Property Location As Integer Implements ISalesTransaction.Location
            Get
                Return GetProperty(_LocationProperty)
            End Get
            Set(value As Integer)
                SetProperty(_LocationProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' `CustomerDetails` is overridable and defaults to the order customer. `PostalAddress`,
        ''' `CurrencyDetails` and `UseForeignExchange` all follow whatever this returns.
        ''' </summary>
        Protected Overridable ReadOnly Property CustomerDetails As CustomerDetailInfo Implements ISalesTransaction.CustomerDetails
            Get
                Return Me.OrderCustomerDetails
            End Get
        End Property

        Protected ReadOnly Property OrderCustomerDetails As CustomerDetailInfo Implements ISalesTransaction.OrderCustomerDetails
            Get
                ' The details are fetched from the shared cache on every read by the current id,
                ' so changing `OrderCustomer` changes the result at once without any reset here.
                Return DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(Me.OrderCustomer)
            End Get
        End Property

        Protected ReadOnly Property DeliveryCustomerDetails As CustomerDetailInfo Implements ISalesTransaction.DeliveryCustomerDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(Me.DeliveryCustomer)
            End Get
        End Property

        Protected ReadOnly Property InvoiceCustomerDetails As CustomerDetailInfo Implements ISalesTransaction.InvoiceCustomerDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(Me.InvoiceCustomer)
            End Get
        End Property

        ''' <summary>
        ''' `PostalAddress` comes from `CustomerDetails`, while `PhysicalAddress` comes from the
        ''' delivery customer. The two can therefore describe different customers.
        ''' </summary>
        Public ReadOnly Property PostalAddress As String Implements ISalesTransaction.PostalAddress
            Get
                Return Me.CustomerDetails.PostalAddress.ToString
            End Get
        End Property
        Public ReadOnly Property PhysicalAddress As String Implements ISalesTransaction.PhysicalAddress
            Get
                Return Me.DeliveryCustomerDetails.PhysicalAddress.ToString
            End Get
        End Property

        Public Property Instructions As String Implements ISalesTransaction.Instructions
            Get
                Return GetProperty(_InstructionsProperty)
            End Get
            Set(value As String)
                SetProperty(_InstructionsProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Builds the multi-line delivery text. For every type except quotes, a block of customer
        ''' lines comes first; then the "Delivery Address:" heading and the stored address text
        ''' follow.
        ''' </summary>
        Public ReadOnly Property DeliveryAddress As String Implements ISalesTransaction.DeliveryAddress
            Get
                Dim temp As New System.Text.StringBuilder()

                If Not Me.TransactionType = TransactionType.SalesQuote Then
                    'Only Display Delivery and Invoice Customers if They 
                    'Are Different from the Order Customer
                    If Not (Me.OrderCustomer = Me.DeliveryCustomer AndAlso
                        Me.OrderCustomer = Me.InvoiceCustomer) Then
                        temp.AppendLine(String.Format("Order: {0} ({1})",
                            Me.OrderCustomerDetails.Code, Me.OrderCustomerDetails.Name))
                    End If
                    If Not (Me.OrderCustomer = Me.DeliveryCustomer AndAlso
                        Me.DeliveryCustomer = Me.InvoiceCustomer) Then
                        ' A zero delivery id is shown as "Unspecified" without a cache lookup. The
                        ' order customer line has no such guard.
                        If Me.DeliveryCustomer = 0 Then
                            temp.AppendLine(String.Format("Delivery: Unspecified"))
                        Else
                            temp.AppendLine(String.Format("Delivery: {0} ({1})",
                                Me.DeliveryCustomerDetails.Code, Me.DeliveryCustomerDetails.Name))
                        End If
                    End If
                    If Not (Me.OrderCustomer = Me.InvoiceCustomer AndAlso
                        Me.DeliveryCustomer = Me.InvoiceCustomer) Then
                        If Me.InvoiceCustomer = 0 Then
                            ' The blank line after the invoice line separates the customer block
                            ' from the "Delivery Address:" heading.
                            temp.AppendLine(String.Format("Invoice: Unspecified"))
                            temp.AppendLine()
                        Else
                            temp.AppendLine(String.Format("Invoice: {0} ({1})",
                                Me.InvoiceCustomerDetails.Code, Me.InvoiceCustomerDetails.Name))
                            temp.AppendLine()
                        End If
                    End If
                End If

                temp.AppendLine("Delivery Address:")

                ' An address that is null, empty or only whitespace is reported as missing.
                ' Otherwise the trimmed text is appended with no trailing newline, so it ends the
                ' result.
                If String.IsNullOrEmpty(ReadProperty(_DeliveryAddressProperty)) OrElse
                    String.IsNullOrWhiteSpace(ReadProperty(_DeliveryAddressProperty).Trim) Then
                    temp.AppendLine("No delivery address details provided")
                Else
                    temp.Append(ReadProperty(_DeliveryAddressProperty).Trim)
                End If

                Return temp.ToString
            End Get
        End Property

        ''' <summary>
        ''' `DeliveryAddressId` is public but read-only; `ChangeDeliveryAddress` is the way to
        ''' change it.
        ''' </summary>
        Public ReadOnly Property DeliveryAddressId As Integer Implements ISalesTransaction.DeliveryAddressId
            Get
                Return Me.GetProperty(_DeliveryAddressIdProperty)
            End Get
        End Property

        Public ReadOnly Property DeliveryAddressList As DeliveryAddressDetailInfoList Implements ISalesTransaction.DeliveryAddressList
            Get
                ' A fresh list is built on each read from the delivery customer and the current
                ' address id.
                Return DeliveryAddressDetailInfoList.GetList(Me.DeliveryCustomer, Me.DeliveryAddressId)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' The document currency is that of the customer group of `CustomerDetails`, which is the
        ''' order customer unless overridden. It is not stored on the document.
        ''' </summary>
        Public ReadOnly Property CurrencyDetails As CurrencyDetailInfo Implements ISalesTransaction.CurrencyDetails, IForeignExchange.CurrencyDetails
            Get
                Return Me.CustomerDetails.Group.Currency
            End Get
        End Property

        ''' <summary>
        ''' `UnRealisedGain` is non-zero only for documents whose runtime type is exactly
        ''' `SalesInvoice` or `SalesCredit` and whose rate is not fixed. `Return Nothing` from a
        ''' `Decimal` property yields 0.
        ''' </summary>
        Public ReadOnly Property UnRealisedGain As Decimal
            Get
                If Not Me.ExchangeRateIsFixed AndAlso
                    (Me.GetType Is GetType(SalesInvoice) OrElse Me.GetType Is GetType(SalesCredit)) Then

                    ' There is no gain when the currency is the base currency, or when the
                    ' document rate already equals the currency's current buy rate.
                    If Me.CurrencyDetails.IsBaseCurrency Then Return Nothing
                    If Me.ExchangeRate.Equals(Me.CurrencyDetails.BuyRate) Then Return Nothing

                    ' Credits drawn from invoices return 0 here. Their difference is settled
                    ' through `InvoiceOffset` in `DebtorLedgerPostings` instead.
                    If Me.GetType Is GetType(SalesCredit) AndAlso Me.HasSourceDocument _
                        AndAlso (From o As C In Me.Lines
                                 Where o.SourceDocumentType = GetType(SalesInvoice).Name).Any Then
                        Return Nothing
                    End If

                    ' The gain is the foreign total revalued at the buy rate, rounded to the base
                    ' currency's decimals, less `BaseTotal`. The sign is flipped for credits. For
                    ' example, with Total 110, BuyRate 1.1, 2 decimals and `BaseTotal` 98: 100.00
                    ' − 98 = 2.00 for an invoice, or −2.00 for a credit.
                    Return _
                        (If(Me.GetType Is GetType(SalesInvoice), 1, -1)) *
                        ((Math.Round(Me.Total / Me.CurrencyDetails.BuyRate, Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)) - Me.BaseTotal)
                Else
                    Return Nothing
                End If

            End Get
        End Property

        ''' <summary>
        ''' Periodic bills, quotes and orders give the base class no dates to check. Every other
        ''' type gives only its `TransactionDate`.
        ''' </summary>
        Protected Overrides ReadOnly Property TransactionDatesToCheck As IEnumerable(Of Date)
            Get
                If Me.TransactionType = Platform.Core.Enumerations.TransactionType.PeriodicBill OrElse
                    Me.TransactionType = Platform.Core.Enumerations.TransactionType.SalesQuote OrElse
                    Me.TransactionType = Platform.Core.Enumerations.TransactionType.SalesOrder Then

                    Return New List(Of Date)
                Else
                    Return New List(Of Date)({Me.TransactionDate})
                End If
            End Get
        End Property

#End Region 'ISalesTransaction

        Public Property PriceEntryMode As TransactionPriceMode Implements ISalesTransaction.PriceEntryMode
            Get
                Return GetProperty(_PriceEntryModeProperty)
            End Get
            Set(value As TransactionPriceMode)
                SetProperty(_PriceEntryModeProperty, Value)
            End Set
        End Property

        Public Property Notes As String Implements ISalesTransaction.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(value As String)
                SetProperty(_NotesProperty, Value)
            End Set
        End Property

        ''' <summary>Is the Exchange Rate on the Transaction Fixed?</summary>
        ''' <value>True if the Exchange Rate is fixed</value>
        ''' <returns>True if the Exchange Rate is fixed</returns>
        Public Property ExchangeRateIsFixed As Boolean Implements ISalesTransaction.ExchangeRateIsFixed, IForeignExchange.ExchangeRateIsFixed
            Get
                Return GetProperty(_ExchangeRateIsFixedProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ExchangeRateIsFixedProperty, Value)
            End Set
        End Property

        ''' <summary>Foreign Exchange Rate to Apply to the Transaction</summary>
        ''' <value>Exchange Rate</value>
        ''' <returns>Exchange Rate</returns>
        Public Property ExchangeRate As Decimal Implements Core.Transaction.IForeignExchange.ExchangeRate, ISalesTransaction.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_ExchangeRateProperty, Value)
            End Set
        End Property

        ''' <summary>
        ''' Foreign exchange applies only when the currency is not the base currency and both the
        ''' customer and currency details report themselves valid.
        ''' </summary>
        Public Overridable ReadOnly Property UseForeignExchange As Boolean Implements Core.Transaction.IForeignExchange.UseForeignExchange
            Get
                Return Not Me.CurrencyDetails.IsBaseCurrency AndAlso
                    Me.CustomerDetails.IsValid AndAlso
                    Me.CurrencyDetails.IsValid
            End Get
        End Property

        ''' <summary>
        ''' Always reports to `IForeignExchange` that this document's currency details are not
        ''' inverted.
        ''' </summary>
        Private ReadOnly Property CurrencyDetailsInverted As Boolean Implements Core.Transaction.IForeignExchange.CurrencyDetailsInverted
            Get
                Return False
            End Get
        End Property

#End Region 'Properties & Methods

#Region " ITransactionDocument "

        ''' <summary>
        ''' True when any line carries a `SourceDocumentId` above 0. An empty document has none.
        ''' </summary>
        Protected ReadOnly Property HasSourceDocument As Boolean Implements ISalesTransaction.HasSourceDocument
            Get
                Return Me.Lines.Any(Function(obj As C) obj.SourceDocumentId > 0)
            End Get
        End Property

        ''' <summary>
        ''' A document with no allowed source types, whether the list is Nothing or empty, cannot
        ''' take a source. Neither can one whose lines already reference a source document.
        ''' </summary>
        Protected ReadOnly Property CanAddSourceDocument As Boolean Implements ISalesTransaction.CanAddSourceDocument
            Get
                If Me.AllowedSourceTransactionTypes Is Nothing Then
                    Return False
                Else
                    Return Me.AllowedSourceTransactionTypes.Count > 0 AndAlso Not Me.HasSourceDocument
                End If
            End Get
        End Property

        ''' <summary>
        ''' True when any line was drawn from an order, meaning its `SourceOrderId` is above 0.
        ''' </summary>
        Public ReadOnly Property HasOrder As Boolean Implements ISalesTransaction.HasOrder
            Get
                If Me.Lines.FirstOrDefault(Function(obj As C) obj.SourceOrderId > 0) IsNot Nothing Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

#End Region

#Region " Generate Ledger Postings "


#Region " General Ledger Postings "

        ''' <summary>
        ''' `InvoiceOffset` is the offset applied when posting a credit against invoices, passed to
        ''' `DRPosting` as its only offset.
        ''' </summary>
        Protected ReadOnly Property InvoiceOffset As SalesOffset
            Get
                Return Me.GetProperty(_InvoiceOffsetProperty)
            End Get
        End Property

#Region " Debtor Ledger Postings "

        ''' <summary>
        ''' Builds one debtor posting for exact `SalesInvoice` and `SalesCredit` types and returns
        ''' Nothing for every other type. Invoices fill the first of each base and foreign triple
        ''' with the totals and a positive third value; credits fill the second and negate the
        ''' third.
        ''' </summary>
        Protected NotOverridable Overrides ReadOnly Property DebtorLedgerPostings As IEnumerable(Of IPostDRTransactionLine)
            Get
                If Me.GetType Is GetType(SalesInvoice) Then
                    Dim temp As New List(Of IPostDRTransactionLine)

                    ' A positive `UnRealisedGain` goes into the first gain argument and a negative
                    ' one, as its absolute value, into the second. For example, a gain of −3 is
                    ' passed as 0 and 3.
                    temp.Add(DRPosting.NewObject(Me.InvoiceCustomer, Me.Id, Me.BaseTotal _
                    , 0, Me.BaseTotal, Me.Total _
                    , 0, Me.Total, Me.CurrencyDetails.Id _
                    , Me.ExchangeRateIsFixed, Me.ExchangeRate _
                    , Me.GetType.Name.ToFriendlyName, Me.TransactionNumber _
                    , Me.Reference, Me.TransactionDate, Me.AgingDate, Me.TransactionType _
                    , Nothing, If(Me.UnRealisedGain > 0D, Me.UnRealisedGain, 0D) _
                    , If(Me.UnRealisedGain > 0D, 0D, Math.Abs(Me.UnRealisedGain))))

                    Return temp

                ElseIf Me.GetType Is GetType(SalesCredit) Then
                    ' A credit with any line sourced from a `SalesInvoice` is posted with its
                    ' outstanding value reduced by `InvoiceOffset`, and carries that offset and
                    ' zero gain.
                    If Me.HasSourceDocument AndAlso
                        (From o As C In Me.Lines
                         Where o.SourceDocumentType = GetType(SalesInvoice).Name).Any Then

                        Dim invoiceLines = From o As C In Me.Lines
                                           Where o.SourceDocumentType = GetType(SalesInvoice).Name

                        Dim temp As New List(Of IPostDRTransactionLine)

                        ' The reduced base value is −(`BaseTotal` − round(offset /
                        ' `ExchangeRate`)). For example, `BaseTotal` 100 with an offset of 55 at
                        ' rate 1.1 gives 100 − 50.00, posted as −50; the foreign value is −(110 −
                        ' 55) = −55.
                        temp.Add(DRPosting.NewObject(Me.InvoiceCustomer, Me.Id _
                        , 0, Me.BaseTotal, -(Me.BaseTotal - (Math.Round(Me.InvoiceOffset.Amount / Me.ExchangeRate, Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))) _
                        , 0, Me.Total, -(Me.Total - Me.InvoiceOffset.Amount), Me.CurrencyDetails.Id _
                        , Me.ExchangeRateIsFixed, Me.ExchangeRate _
                        , Me.GetType.Name.ToFriendlyName, Me.TransactionNumber _
                        , Me.Reference, Me.TransactionDate, Me.AgingDate, Me.TransactionType _
                        , New List(Of ITransactionOffset)({Me.InvoiceOffset}), 0D, 0D))

                        Return temp

                    End If

                    Dim temp2 As New List(Of IPostDRTransactionLine)

                    ' A credit without invoice-sourced lines credits its full totals and passes
                    ' its unrealised gain split the same way as an invoice.
                    temp2.Add(DRPosting.NewObject(Me.InvoiceCustomer, Me.Id _
                    , 0D, Me.BaseTotal, -Me.BaseTotal _
                    , 0, Me.Total, -Me.Total, Me.CurrencyDetails.Id _
                    , Me.ExchangeRateIsFixed, Me.ExchangeRate _
                    , Me.GetType.Name.ToFriendlyName, Me.TransactionNumber _
                    , Me.Reference, Me.TransactionDate, Me.AgingDate, Me.TransactionType _
                    , Nothing, If(Me.UnRealisedGain > 0D, Me.UnRealisedGain, 0D) _
                    , If(Me.UnRealisedGain > 0D, 0D, Math.Abs(Me.UnRealisedGain))))

                    Return temp2

                Else
                    Return Nothing
                End If
            End Get
        End Property

#End Region

#Region " Job Costing Postings "

        ''' <summary>
        ''' Job costing income is posted only for exact invoice and credit types, and only for lines
        ''' whose `AccountType` is JC. Other types get an empty list rather than Nothing.
        ''' </summary>
        Protected NotOverridable Overrides ReadOnly Property JobLedgerPostings As IEnumerable(Of IPostJCTransactionLine)
            Get
                Dim temp As New List(Of IPostJCTransactionLine)

                If Me.GetType Is GetType(SalesInvoice) Then
                    ' On an invoice, every JC line must be a `JCSalesInvoiceLine`, since `Cast`
                    ' throws `InvalidCastException` otherwise. The amount excluding tax is posted
                    ' in the second amount slot along with the line cost.
                    For Each line In (From obj As C In Me.Lines
                                      Where obj.AccountType = SalesLineType.JC).Cast(Of JCSalesInvoiceLine)

                        temp.Add(JCPosting.NewIncome(line.Account, Me.Customer, line.Id, Me.Id, Me.TransactionType,
                                                                0, (line.BaseTotal - line.BaseTax), line.BaseCost, line.Description,
                                                                Me.TransactionNumber, Me.Reference, Me.TransactionDate,
                                                                Me.TransactionType, line.Offsets))
                    Next
                End If

                If Me.GetType Is GetType(SalesCredit) Then
                    ' On a credit, JC lines must be `JCSalesCreditLine`. The amount excluding tax
                    ' goes in the first amount slot instead, reversing the invoice's direction.
                    For Each line In (From obj As C In Me.Lines
                                      Where obj.AccountType = SalesLineType.JC).Cast(Of JCSalesCreditLine)

                        temp.Add(JCPosting.NewIncome(line.Account, Me.Customer, line.Id, Me.Id, Me.TransactionType,
                                                                (line.BaseTotal - line.BaseTax), 0, line.BaseCost, line.Description,
                                                                Me.TransactionNumber, Me.Reference, Me.TransactionDate,
                                                                Me.TransactionType, line.Offsets))
                    Next
                End If

                Return temp
            End Get
        End Property

#End Region

#End Region

#End Region 'Generate Ledger Postings

#Region " Data Access Members "

        ''' <summary>
        ''' Concrete types supply their own create, fetch and delete logic; only insert and update
        ''' are shared here.
        ''' </summary>
        Protected MustOverride Sub OnCreate()
        Protected MustOverride Sub OnFetch(Id As Integer)
        Protected MustOverride Sub OnDelete(Id As Integer)

        ''' <summary>
        ''' The parameters a document type's merge procedure takes beyond the shared header ones.
        ''' </summary>
        Protected Overridable Sub AddMergeParameters(parameters As SqlClient.SqlParameterCollection)
        End Sub

        ''' <summary>
        ''' Saves the header through [dr].[merge&lt;type&gt;], then the lines and other children. Each
        ''' type's procedure takes only the header parameters Core.Data.Constants lists for it.
        ''' </summary>
        Protected Overridable Sub OnInsertUpdate(IsPosted As Boolean)
            ' The enum name builds both the procedure and parameter names. For example,
            ' `SalesInvoice` calls `[dr].[mergeSalesInvoice]` with `@SalesInvoiceId` and
            ' `@SalesInvoiceNumber`.
            Dim type As TransactionType = TransactionType
            Dim name As String = [Enum].GetName(GetType(TransactionType), type)
            ' A single company connection spans the order updates, the header merge, the child
            ' updates and the order quantity updates.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' An automatic number is drawn only on the first save. Later edits keep the number
                ' already held.
                If IsAutomatic AndAlso IsNew Then LoadProperty(_TransactionNumberProperty, TransactionAutoNumber.GetNext(Me.GetType))

                ' What a posted document leaves on order goes onto a generated order first, as a
                ' purchase delivery does with purchase orders.
                If IsPosted AndAlso Not AutoGeneratedTransaction Then
                    ' Only deliveries, invoices and credits update an order before the merge.
                    ' `CObj` lets the generic `Me` be cast to its concrete type, and the cast
                    ' throws if the runtime type does not match the `TransactionType`.
                    Select Case type
                        Case TransactionType.SalesDelivery : SalesOrder.UpdateOrder(DirectCast(CObj(Me), SalesDelivery))
                        Case TransactionType.SalesInvoice : SalesOrder.UpdateOrder(DirectCast(CObj(Me), SalesInvoice))
                        Case TransactionType.SalesCredit : SalesOrder.UpdateOrder(DirectCast(CObj(Me), SalesCredit))
                    End Select
                End If

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = String.Format("[dr].[merge{0}]", name)
                    ' The id goes in as 0 for a new document and comes back filled by the
                    ' procedure. It is read after execution for the log entry and for the new
                    ' `Id`.
                    Dim idParameter = cmd.Parameters.AddWithValue(String.Format("@{0}Id", name), Id)
                    idParameter.Direction = ParameterDirection.InputOutput
                    ' The local time is sent only as a starting value; the audit fields take
                    ' whatever the procedure writes back.
                    Dim lastModified = cmd.Parameters.AddWithValue("@LastModifiedOn", DateTime.Now)
                    lastModified.Direction = ParameterDirection.InputOutput
                    With cmd.Parameters
                        .AddWithValue(String.Format("@{0}Number", name), TransactionNumber)
                        ' Quotes carry a single `@CustomerId`. Every other type sends the order,
                        ' delivery and invoice customers separately.
                        If type = TransactionType.SalesQuote Then
                            .AddWithValue("@CustomerId", Customer)
                        Else
                            .AddWithValue("@OrderCustomerId", OrderCustomer)
                            .AddWithValue("@DeliveryCustomerId", DeliveryCustomer)
                            .AddWithValue("@InvoiceCustomerId", InvoiceCustomer)
                        End If
                        .AddWithValue("@Reference", Reference)
                        .AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                        .AddWithValue("@TaxInclusive", PriceEntryMode = TransactionPriceMode.Inclusive)
                        .AddWithValue("@DiscountPercentage", DiscountPercentage)
                        ' `@Total` receives the base currency total, while `@ForeignTotal`, sent
                        ' for non-bill types, receives the document-currency total.
                        .AddWithValue("@Total", BaseTotal)
                        .AddWithValue("@AnalysisCodeId", AnalysisCode)
                        .AddWithValue("@SalesRepresentativeId", SalesRepresentative)
                        .AddWithValue("@ProjectId", Project)
                        .AddWithValue("@LocationId", Location)
                        .AddWithValue("@DeliveryAddressId", DeliveryAddressId)
                        .AddWithValue("@DeliveryInstructions", Instructions)
                        .AddWithValue("@Notes", Notes)
                        .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                        ' A periodic bill is a template: it has no date, posting or currency of its own.
                        If type <> TransactionType.PeriodicBill Then
                            .AddWithValue("@TransactionDate", TransactionDate)
                            .AddWithValue("@IsPosted", IsPosted)
                            .AddWithValue("@ForeignTotal", Total)
                            .AddWithValue("@CurrencyId", CurrencyDetails.Id)
                            .AddWithValue("@ExchangeRateIsFixed", ExchangeRateIsFixed)
                            .AddWithValue("@ExchangeRate", ExchangeRate)
                        End If
                        ' The delivery date is sent for quotes, orders, deliveries and invoices,
                        ' but not for credits, returns or periodic bills.
                        If type = TransactionType.SalesQuote OrElse type = TransactionType.SalesOrder OrElse
                           type = TransactionType.SalesDelivery OrElse type = TransactionType.SalesInvoice Then
                            .AddWithValue("@DeliveryDate", DeliveryDate)
                        End If
                        If type = TransactionType.SalesOrder OrElse type = TransactionType.SalesDelivery OrElse type = TransactionType.SalesInvoice Then
                            .AddWithValue("@DeliveryMethodId", DeliveryMethod)
                            ' The `If` operator sends DBNull when no signature bytes are held, and
                            ' the column is typed explicitly as Image.
                            .Add("@Signature", SqlDbType.Image).Value = If(Signature, CObj(DBNull.Value))
                        End If
                        ' Only orders, deliveries and returns record whether they were generated
                        ' automatically.
                        If type = TransactionType.SalesOrder OrElse type = TransactionType.SalesDelivery OrElse type = TransactionType.SalesReturn Then
                            .AddWithValue("@AutoGenerated", AutoGeneratedTransaction)
                        End If
                        ' Invoices and credits post to the customer's account, so they carry the aging
                        ' date and the customer details printed on the tax document.
                        If type = TransactionType.SalesInvoice OrElse type = TransactionType.SalesCredit Then
                            .AddWithValue("@AgingDate", AgingDate)
                            .AddWithValue("@CustomerName", CustomerName)
                            .AddWithValue("@Street", Street)
                            .AddWithValue("@Suburb", Suburb)
                            .AddWithValue("@State", State)
                            .AddWithValue("@PostCode", PostCode)
                            .AddWithValue("@Country", Country)
                            .AddWithValue("@TaxNumber", TaxNumber)
                        End If
                        ' Batch and sequence numbers are sent only when a delivery, invoice,
                        ' credit or return is being posted.
                        If IsPosted AndAlso (type = TransactionType.SalesDelivery OrElse type = TransactionType.SalesInvoice OrElse
                                             type = TransactionType.SalesCredit OrElse type = TransactionType.SalesReturn) Then
                            .AddWithValue("@BatchNo", BatchNo)
                            .AddWithValue("@SequenceNo", SequenceNo)
                        End If
                    End With
                    ' Type-specific parameters are added after the shared ones. Each type's
                    ' procedure must accept exactly the names sent, or the call fails.
                    AddMergeParameters(cmd.Parameters)
                    cmd.ExecuteNonQuery()

                    ' The audit fields are set only after the procedure succeeds. If it throws,
                    ' they and `Id` keep their previous values.
                    _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                    _LastModifiedDateTime = Convert.ToDateTime(lastModified.Value)
                    If IsPosted Then
                        ' Posting is logged as Process; otherwise the entry is Add or Edit,
                        ' depending on whether the document was new before this save.
                        Admin.ApplicationLog.WriteEntry(Convert.ToInt32(idParameter.Value), Me.GetType, ApplicationLogAction.Process)
                    Else
                        Admin.ApplicationLog.WriteEntry(Convert.ToInt32(idParameter.Value), Me.GetType, If(IsNew, ApplicationLogAction.Add, ApplicationLogAction.Edit))
                    End If
                    ' `IsNew` is still true here, so the new id is loaded and the creation audit
                    ' fields copy the modification values just recorded.
                    If IsNew Then
                        LoadProperty(_IdProperty, Convert.ToInt32(idParameter.Value))
                        _CreatedBy = _LastModifiedBy
                        _CreationDateTime = _LastModifiedDateTime
                    End If
                End Using

                ' Lines are saved once the header row and its id exist.
                FieldManager.UpdateChildren(Me, IsPosted)

                ' The order lines the document was drawn from record what it transacted.
                If IsPosted AndAlso Not AutoGeneratedTransaction Then SalesOrder.UpdateQuantities(Me)
            End Using
        End Sub

#End Region

#Region " Document Members "

        ''' <summary>
        ''' The document types each kind of sales transaction can be raised from.
        ''' </summary>
        Public MustOverride ReadOnly Property AllowedSourceTransactionTypes As List(Of TransactionType) Implements ISalesTransaction.AllowedSourceTransactionTypes

        ''' <summary>
        ''' The short name of the quantity this document transacts, e.g. "Invoice".
        ''' </summary>
        Protected MustOverride Function GetShortTransactionName() As String

        ''' <summary>
        ''' The transaction whose document is produced for this one: itself, unless a type says
        ''' otherwise.
        ''' </summary>
        Protected Overridable ReadOnly Property ProduceDocumentTransactionId As Integer
            Get
                ' By default the document is produced from this transaction's own id and type;
                ' derived types may point elsewhere.
                Return Id
            End Get
        End Property

        Protected Overridable ReadOnly Property ProduceDocumentTransactionType As TransactionType
            Get
                Return TransactionType
            End Get
        End Property

        ''' <summary>
        ''' Exposes the protected `GetShortTransactionName` through the interface without making it
        ''' public on the class.
        ''' </summary>
        Private Function ISalesTransaction_GetShortTransactionName() As String Implements ISalesTransaction.GetShortTransactionName
            Return GetShortTransactionName()
        End Function

        Public Function GetClonedForeignExchangeObject() As ForeignExchange Implements ISalesTransaction.GetClonedForeignExchangeObject
            ' Passes this document, which implements `IForeignExchange`, to
            ' `ForeignExchange.GetObject` and returns its result.
            Return ForeignExchange.GetObject(Me)
        End Function

        Public Sub ChangeDeliveryAddress(ByVal Address As DeliveryAddressDetailInfo) Implements ISalesTransaction.ChangeDeliveryAddress
            ' Passing Nothing clears both the id and the text. Otherwise the address's `ToString`
            ' is stored, and `DeliveryAddress` shows that stored text, not a later lookup.
            If Address Is Nothing Then
                SetProperty(_DeliveryAddressIdProperty, 0)
                SetProperty(_DeliveryAddressProperty, String.Empty)
            Else
                SetProperty(_DeliveryAddressIdProperty, Address.Id)
                SetProperty(_DeliveryAddressProperty, Address.ToString)
            End If
        End Sub

        ''' <summary>
        ''' Adds a stock line for the product that carries the barcode.
        ''' </summary>
        Public Function AddICLine(ByVal barcode As String) As ISalesTransactionLine Implements ISalesTransaction.AddICLine
            ' Takes the product of the first barcode row the query returns. When no product id
            ' comes back, the method throws before any line is added.
            Dim productId = ScalarCommand.Execute(Of Integer?)("SELECT TOP 1 ProductId FROM [ic].[ProductBarcode] WHERE Barcode = @Barcode", "@Barcode", barcode)
            If Not productId.HasValue Then Throw New Core.Exception.DoesNotExistException(GetType(Inventory.Product))
            ' The new stock line is added to `Lines` through the list's `AddNew` and only then
            ' given its product account.
            Dim line = DirectCast(Lines, ISalesTransactionLineList).AddNew(SalesLineType.IC)
            line.Account = productId.Value
            Return line
        End Function

        ''' <summary>
        ''' Sets the header discount so that the document totals NewTotal, e.g. a total of 200 at
        ''' no discount brought to 150 gives a discount of 25%.
        ''' </summary>
        Public Sub CalclulateTotalAdjustment(ByVal NewTotal As Decimal) Implements ISalesTransaction.CalclulateTotalAdjustment
            ' A discount of 100% or more returns early, because 1 − 100/100 is zero and would
            ' divide by zero on the next line.
            If DiscountPercentage >= 100D Then Return
            ' Recovers the total before discount. For example, a total of 180 at 10% gives 180 /
            ' 0.9 = 200; a `NewTotal` of 150 then gives (1 − 0.75) × 100 = 25.00%.
            Dim undiscounted As Decimal = Total / (1D - DiscountPercentage / 100D)
            ' An undiscounted total of zero, such as a document with no value, leaves the discount
            ' unchanged.
            If undiscounted = 0D Then Return
            DiscountPercentage = Decimal.Round((1D - NewTotal / undiscounted) * 100D, 2, MidpointRounding.AwayFromZero)
        End Sub

        Public ReadOnly Property TotalWeight As Mass Implements ISalesTransaction.TotalWeight
            Get
                ' Weights are summed in the default mass unit, so an empty document returns 0 in
                ' that unit. Each line's weight is copied before `Convert`, so the line's own
                ' value is not converted.
                Dim result As New Mass With {.Value = 0, .Measure = Defaults.IC.MassUnit}
                For Each line As ISalesTransactionLine In Lines
                    Dim weight = DirectCast(line.TotalWeight.Copy(), Mass)
                    weight.Convert(result.Measure)
                    result.Value += weight.Value
                Next
                Return result
            End Get
        End Property

        Public ReadOnly Property TotalVolume As Volume Implements ISalesTransaction.TotalVolume
            Get
                ' Volumes follow the same rule as weights: each line's copy is converted to the
                ' default volume unit and added, starting from 0.
                Dim result As New Volume With {.Value = 0, .Measure = Defaults.IC.VolumeUnit}
                For Each line As ISalesTransactionLine In Lines
                    Dim volume = DirectCast(line.TotalVolume.Copy(), Volume)
                    volume.Convert(result.Measure)
                    result.Value += volume.Value
                Next
                Return result
            End Get
        End Property

#End Region

    End Class

End Namespace
