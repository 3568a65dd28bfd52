Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors.Transaction

    ''' <summary>
    ''' Quick receipt uses receipt to take funds from the bank - it also has the 
    ''' receipt attached so it can post itself
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public NotInheritable Class QuickReceipt
        Inherits CalvefenTransactionBase(Of QuickReceipt, QuickReceiptOffsetAllocationLineList, QuickReceiptOffsetAllocationLine)
        Implements ITransactionDocument

#Region " Businees Properties and Methods "


#Region " Persistent Properties "


        Public Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c) c.Id)
        ''' <summary>
        ''' overides the original Id, since for a quick receipt that references a 
        ''' receipt the original transaction header can be deleted. 
        ''' it is safer to retain the child rather than retain this.
        ''' </summary>
        ''' <value>Returns the ID of the associated receipt</value>
        ''' <returns>associated receipt ID</returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' The value is only loaded in OnInsertUpdate, from the attached receipt.
                Return MyBase.ReadProperty(_IdProperty)
            End Get
        End Property

        Public Shared ReadOnly _receiptProperty As PropertyInfo(Of Receipt) = RegisterProperty(Function(c) c.Receipt)
        ''' <summary>
        ''' overrides the original Receipt Header with this single receipt.
        ''' </summary>
        ''' <value>Returns the receipt associated with this quick receipt</value>
        ''' <returns>Quick receipts's receipt.</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Receipt() As Receipt
            Get
                Return MyBase.ReadProperty(_receiptProperty)
            End Get
        End Property


        Public Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Function(c) c.TransactionDate)
        ''' <summary>
        ''' Gets and sets the Transaction Date for the Quick Receipt
        ''' </summary>
        ''' <value>Us the value to assign to <see cref="TransactionDate">TransactionDate</see></value>
        ''' <returns>The current value of <see cref="TransactionDate">TransactionDate</see></returns>
        ''' <remarks></remarks>
        Public Property TransactionDate() As DateTime
            Get
                Return ReadProperty(_TransactionDateProperty)
            End Get
            Set(ByVal Value As DateTime)
                SetProperty(_TransactionDateProperty, Value)
            End Set
        End Property


        Public Shared ReadOnly _CustomerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Function(c) c.CustomerId)
        ''' <summary>
        ''' Gets and sets the Customer Id value.
        ''' </summary>
        ''' <value>The reference of the Customer the Quick Receipt is applied to.</value>
        ''' <returns>The reference of the Customer the Quick Receipt is applied to.</returns>
        ''' <remarks></remarks>
        <Required()> _
        Public Property CustomerId() As Integer
            Get
                Return ReadProperty(_CustomerIdProperty)
            End Get
            Set(ByVal Value As Integer)
                SetProperty(_CustomerIdProperty, Value)
            End Set
        End Property

        Public Shared ReadOnly _AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Function(c) c.Amount)
        ''' <summary>
        ''' Gets and sets the Amount value
        ''' </summary>
        ''' <value>The amount of this Quick Receipt.</value>
        ''' <returns>The current value of Amount</returns>
        ''' <remarks></remarks>
        Public Property Amount() As Decimal
            Get
                Return MyBase.GetProperty(_AmountProperty)
            End Get
            Set(ByVal Value As Decimal)
                ' Stored at four decimals, with midpoints rounded away from zero. For example,
                ' 12.34565 becomes 12.3457 and -12.34565 becomes -12.3457. A value such as 0.00004
                ' becomes 0.0000, so it then fails AmountCannotBeZero.
                MyBase.SetProperty(_AmountProperty, Decimal.Round(Value, 4, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Gets the transaction type from the shared <see cref="TransactionType">TransactionType</see> enumeration
        ''' </summary>
        ''' <returns>A <see cref="TransactionType.QuickReceipt">TransactionType.QuickReceipt</see> value</returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property TransactionType() As TransactionType
            Get
                Return Enumerations.TransactionType.QuickReceipt
            End Get
        End Property

        Protected Overrides ReadOnly Property TransactionDatesToCheck() As System.Collections.Generic.IEnumerable(Of Date)
            Get
                ' Only one date, the transaction date, is passed to the base date checks.
                Return New List(Of Date)(New Date() {Me.TransactionDate})
            End Get
        End Property

#End Region

#Region " Do Not Persist "

        ''' <summary>
        ''' Pubic accessor for Customer Name
        ''' </summary>
        ''' <value></value>
        ''' <returns>This Quick Receipt's Customer name</returns>
        ''' <remarks></remarks>
        Public ReadOnly Property CustomerDetails() As CustomerDetailInfo
            Get
                ' The details are looked up from the cache on every read, keyed by the current
                ' CustomerId.
                Return DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(Me.CustomerId)
            End Get
        End Property


#End Region

        ''' <summary>
        ''' Quick Receipts follow the automatic numbering setting of receipts.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property UseAutomaticNumbering() As Boolean
            Get
                'use Receipt auto numbering
                Return TransactionAutoNumber.UseAutoGenerator(GetType(Receipt))
            End Get
        End Property


        ''' <summary>
        ''' While this should be an automatic transaction that might skip posting
        ''' if the associated Receipt is Batched, QR should default to behaving 
        ''' like a Manual transaction and use the <see cref="Transaction.QuickReceipt.SetReceipt">SetReceipt</see> method.
        ''' Like Receipt, the QR's Id is just that of the Receipt and is not persisted as such
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub DoProcess()
            ' Processing reuses the insert and update path, but saves the children with IsPosted
            ' set to True.
            OnInsertUpdate(True)
        End Sub

        ''' <summary>
        ''' At the end of the process step, processes the attached receipt
        ''' and takes over its transaction number
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub DoAfterProcess()
            ' Base after-process work runs before any of these checks. A check that throws here
            ' therefore does so after the base step has already run.
            MyBase.DoAfterProcess()
            ' The null check has to come before the customer and currency checks, because both of
            ' those dereference Receipt.
            If Receipt Is Nothing Then
                Throw New ArgumentOutOfRangeException("Unable to process a null receipt")
            End If
            If Me.Receipt.CustomerId <> Me.CustomerId Then
                Throw New ArgumentOutOfRangeException("Unable to process a receipt for a different customer than source transaction")
            End If
            ' Only base-currency receipts get through. The same rule is checked on the customer's
            ' group currency by CustomerIsValid, but this check reads the receipt's own currency.
            If Not Me.Receipt.CurrencyDetails.IsBaseCurrency Then
                Throw New ArgumentOutOfRangeException(String.Format("Unable to process a pay and process transaction against the {0} currency", Me.Receipt.CurrencyDetails.Code))
            End If
            'process our receipt
            If Not (Me.Receipt Is Nothing) Then
                ' Process returns a receipt, and that returned instance replaces the stored one.
                ' The transaction number on the next line is then read from the processed receipt,
                ' so this order must hold.
                LoadProperty(_receiptProperty, Me.Receipt.Process())
                'qr uses the same transaction number as the receipt it processes.
                LoadProperty(_TransactionNumberProperty, Me.Receipt.TransactionNumber)
            End If
        End Sub


        ''' <summary>
        ''' Called presumably by the UIC, allows a receipt to be assigned to a
        ''' new quick receipt..
        ''' </summary>
        ''' <param name="value"></param>
        ''' <remarks></remarks>
        Public Sub SetReceipt(ByVal value As Receipt)
            ' LoadProperty sets the receipt without marking the object dirty and without running
            ' property rules.
            LoadProperty(_receiptProperty, value)
        End Sub

        ''' <summary>
        ''' Quick Receipts are processable as long as their child receipt is valid
        ''' QRs currently have no validation of their own
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property IsProcessable As Boolean
            Get
                ' A quick receipt can be processed exactly when IsValid is True, so it depends on
                ' the attached receipt.
                Return IsValid
            End Get
        End Property

        ''' <summary>
        ''' Overrides Core's extensibility method for the object's validation
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property IsValid As Boolean
            Get
                ' With no receipt attached this is False. Otherwise it is exactly the receipt's
                ' own validity.
                Return Me.Receipt IsNot Nothing AndAlso Me.Receipt.IsValid
            End Get
        End Property

        ''' <summary>
        ''' Quick Receipts are saved as part of the receipt save
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property IsSavable As Boolean
            Get
                ' Always False, so this object is never saved on its own. Saving happens through
                ' the receipt.
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Exposes the transaction object's CustomerID
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property ITransactionDocumentAccountId() As Integer Implements Core.Transaction.ITransactionDocument.AccountId
            Get
                Return CustomerId
            End Get
        End Property

        ''' <summary>
        ''' Exposes the transaction object's transactionType
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property ITransactionDocumentSourceTransactionType() As Enumerations.TransactionType Implements Core.Transaction.ITransactionDocument.SourceTransactionType
            Get
                Return TransactionType
            End Get
        End Property

        ''' <summary>
        ''' Exposes the transaction object's Id
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property ITransactionDocumentTransactionId() As Integer Implements Core.Transaction.ITransactionDocument.TransactionId
            Get
                ' This returns the receipt's Id, because Id is loaded from the receipt.
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' Exposes the transaction object's Reference
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property ITransactionDocumentTransactionReference() As String Implements Core.Transaction.ITransactionDocument.TransactionReference
            Get
                ' The reference is the receipt's number. After processing, this is the same value
                ' that DoAfterProcess copies into this object's transaction number.
                Return Me.Receipt.TransactionNumber
            End Get
        End Property

        ''' <summary>
        ''' Exposes the transaction object's transactionType
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private ReadOnly Property ITransactionDocumentTransactionType() As TransactionType Implements Core.Transaction.ITransactionDocument.TransactionType
            Get
                Return TransactionType
            End Get
        End Property


#Region " Validation Rules "

        ''' <summary>
        ''' Adds our rules to the csla validation rules
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            'this defines the behaviour (required vs optional) of the properites
            'as well as adding specific rules
            ValidationRules.AddRule(Of QuickReceipt)(AddressOf Platform.Validation.CommonRules.ValidCustomer, _CustomerIdProperty, 0)
            ' This runs as a second rule on CustomerId, after ValidCustomer, and adds the
            ' base-currency requirement.
            ValidationRules.AddRule(Of QuickReceipt)(AddressOf CustomerIsValid, _CustomerIdProperty)
            ValidationRules.AddRule(Of QuickReceipt)(AddressOf Platform.Validation.CommonRules.ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(Of QuickReceipt)(AddressOf AmountCannotBeZero, _AmountProperty)


            'make sure number is not duplicated
            ValidationRules.AddRule(Of QuickReceipt, CommonRules.NoAutoNumberDuplicatesAllowedArgs)(AddressOf Platform.Validation.CommonRules.NoDuplicateAutoTransactionNumberAllowed, _
             New CommonRules.NoAutoNumberDuplicatesAllowedArgs( _
               _TransactionNumberProperty, _
               _IdProperty.Name, _
               _IsAutomaticProperty.Name, _
             "[dr].[Receipt]", "ReceiptNumber", "ReceiptId", Nothing))

        End Sub

        ''' <summary>
        ''' Validates that a Debtor can be processed
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function CustomerIsValid(ByVal target As QuickReceipt, _
                                         ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' CustomerDetails is fetched from the cache by CustomerId. It is looked up again for
            ' the return value below.
            If Not (target.CustomerDetails.Group.Currency.IsBaseCurrency) Then
                e.Description = "Quick Receipt only allows base currency customers"
            End If
            Return target.CustomerDetails.Group.Currency.IsBaseCurrency
        End Function


        ''' <summary>
        ''' Quick receipt does not allow a zero transaction value.
        ''' </summary>
        ''' <param name="target"></param>
        ''' <param name="e"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function AmountCannotBeZero(ByVal target As QuickReceipt, _
                                         ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' The description is set every time, but it is only reported when the rule returns
            ' False.
            e.Description = "Transaction must have an amount"

            ' Only exactly zero fails. Negative amounts pass this rule.
            Return target.Amount <> Decimal.Zero
        End Function

#End Region

#End Region

#Region " Standard Data Portal "


        ''' <summary>
        ''' hides new from toolbars and such because we intend to be created,
        ''' not new'd.  We probably should always be created with a ref to
        ''' the source object that we are processing.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Update some defaults for this new quick receipt
        ''' </summary>
        ''' <remarks></remarks>
        Private Overloads Sub DataPortal_Create()
            'just set the transaction date and lines list to empty.
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            ' The lines start as an empty list. These defaults are loaded before the base create
            ' runs.
            LoadProperty(_LinesProperty, QuickReceiptOffsetAllocationLineList.NewList())
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' The child update and the Id load share one transaction scope, so a failure in either
        ''' rolls back both.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            OnInsertUpdate(False)
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            ' Insert and update behave the same. Both save the children unposted and then take the
            ' receipt's Id.
            OnInsertUpdate(False)
        End Sub

        Protected Overloads Sub OnInsertUpdate(ByVal IsPosted As Boolean)
            ' IsPosted is True when called from DoProcess and False from DataPortal_Insert and
            ' DataPortal_Update. It is passed through to every child update.
            FieldManager.UpdateChildren(Me, IsPosted)
            ' Id is the attached receipt's Id, read only after UpdateChildren has saved the
            ' receipt. Before the first insert or process it stays at its default.
            LoadProperty(_IdProperty, Me.Receipt.Id)
        End Sub

#End Region


    End Class


End Namespace
