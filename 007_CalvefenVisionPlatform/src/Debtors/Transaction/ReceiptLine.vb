' Represents one payment line of a debtor receipt, a CSLA child object whose list parent leads to
' the owning Receipt through RootParent. That receipt supplies the transaction amount, totals,
' change and customer details used throughout. Validation rules registered in AddBusinessRules
' refill the amount and bank details when the payment type changes and check type, amount,
' surcharge, cheque and plugin conditions, while CanWriteProperty limits which fields each payment
' type may edit. The Amount setter and the GetObject factory both derive the surcharge from the
' configured percentage. The line also emits cash tax, surcharge tax and bank postings, and saves
' itself through a stored procedure.
Imports System.Linq.Expressions
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Validation

Imports Ledger = Calvefen.Vision.Platform.GeneralLedger

Namespace Debtors.Transaction

<Serializable()> _
Partial Public Class ReceiptLine
  Inherits CalvefenBusinessBase(Of ReceiptLine)
  Implements ITransactionLine, ICashTaxTransactionLine, IDiscountTaxTransactionLine

#Region " Business Rules "

  ''' <summary>
  ''' When the record has been processed for this line:
  ''' Stop all validation
  ''' </summary>
  Private Shared Function PreventValidationRulesWhenProcessed(ByVal target As ReceiptLine, _
                                                              ByVal e As RuleArgs) As Boolean
    ' This rule is registered on every property at priority -5, so it runs ahead of the other
    ' rules. Setting StopProcessing once the receipt is processed stops the remaining rules for
    ' that property.
    If target.IsProcessed Then
      e.StopProcessing = True
    End If
    ' The rule never reports a broken rule itself; it only halts the rules that follow it.
    Return True
  End Function

  ''' <summary>
  ''' Re-set the receipt amount
  ''' Set surcharge if applicable
  ''' </summary>
  Private Shared Function PaymentTypeChanged(ByVal target As ReceiptLine, _
                                             ByVal e As RuleArgs) As Boolean

    ' The receipt is reached through the list parent, so a line that is not yet in a
    ' ReceiptLineList gets Nothing here and the rule changes nothing.
    Dim ReceiptLineList As ReceiptLineList = TryCast(target.Parent, ReceiptLineList)
    Dim Receipt As Receipt = ReceiptLineList?.RootParent
    Dim NewValue As Decimal = target.Amount

    ' Nothing is recalculated while RuleState is anything other than None, or when there is no
    ' owning receipt.
    If target.RuleState <> ValidationRuleState.None OrElse Receipt Is Nothing Then Return True

    ' A lone line takes the whole transaction amount, and a cash line gets it rounded through the
    ' currency's GetRoundedValue.
    If target.RootParent.Lines.Count = 1 Then
      ' Take the whole amount
      Dim TransactionAmount As Decimal = target.RootParent.TransactionAmount
      NewValue = If(target.ReceiptType = PayProcessDefaultAccountType.Cash,
                    Receipt.CurrencyDetails.GetRoundedValue(TransactionAmount),
                    TransactionAmount)
    ElseIf target.Amount = 0 Then
      ' Take the difference
      Dim RemainingAmount As Decimal = target.RootParent.TransactionAmount -
                                       target.RootParent.Total +
                                       Receipt.Surcharge
      ' An empty line takes what is still outstanding. For example, a transaction amount of 100, a
      ' receipt total of 60 and a surcharge of 0 give 100 - 60 + 0 = 40.
      NewValue = If(target.ReceiptType = PayProcessDefaultAccountType.Cash,
                    Receipt.CurrencyDetails.GetRoundedValue(RemainingAmount),
                    RemainingAmount)
    ElseIf target.SurchargePercentage <> 0 OrElse target.SurchargeAmount <> 0 Then
      ' If there is a surcharge on this receipt line (either by percentage or amount)
      ' then re-apply the receipt amount
      NewValue = target.Amount - target.SurchargeAmount
    ElseIf target.ReceiptType = PayProcessDefaultAccountType.GiftCard Then
      ' A gift card line with a nonzero amount and no surcharge is reset. Loading 0.01 directly
      ' first means that the assignment of 0 below goes through the setter as a change from a
      ' nonzero value.
      target.LoadProperty(Of Decimal)(_AmountProperty, 0.01D)
      NewValue = 0
    End If
    ' The new value is assigned only when it is zero or has the same sign as the receipt's
    ' transaction amount. With a transaction amount of -50, a value of 20 gives 20 * -1 = -20, so
    ' the amount is kept. A transaction amount of exactly 0 uses the -1 multiplier.
    If NewValue * If(Receipt.TransactionAmount > 0, 1, -1) >= 0 Then
      ' The setter rounds the value again and re-adds the surcharge percentage. This is why the
      ' surcharge branch subtracts the surcharge first: with an amount of 102, a surcharge of 2
      ' and a 2% rate, 100 is passed in and 102 with a surcharge of 2 comes back.
      target.Amount = NewValue
    End If

    ' Cheque lines take the customer's bank branch and account numbers, and every other type
    ' clears them. LoadProperty writes the values without running rules on those properties.
    If target.ReceiptType = PayProcessDefaultAccountType.Cheque Then
      ' Load Customer Account
      target.LoadProperty(Of String)(_BankAccountBankBranchNumberProperty, Receipt.CustomerDetails.BankAccountBankBranchNumber)
      target.LoadProperty(Of String)(_BankAccountAccountNumberProperty, Receipt.CustomerDetails.BankAccountAccountNumber)
    Else
      ' Set empty values
      target.LoadProperty(Of String)(_BankAccountBankBranchNumberProperty, String.Empty)
      target.LoadProperty(Of String)(_BankAccountAccountNumberProperty, String.Empty)
    End If
    ' The rule always passes; it exists for its side effects on Amount and the bank fields.
    Return True

  End Function

  ''' <summary>
  ''' Payment Type Enforcement
  ''' </summary>
  Private Shared Function PaymentTypeIsValid(ByVal target As ReceiptLine, _
                                             ByVal e As RuleArgs) As Boolean
    ' The result is nullable: it is Nothing when the line has no ReceiptLineList parent.
    Dim SourceTransactionType As TransactionType? = _
                                              (TryCast(target.Parent, ReceiptLineList))?.RootParent.SourceTransactionType
    Dim IsAccount As Boolean = target.ReceiptType.Equals(PayProcessDefaultAccountType.Account)
    Dim IsDeposit As Boolean = target.ReceiptType.Equals(PayProcessDefaultAccountType.Deposit)
    Dim IsGiftCard As Boolean = target.ReceiptType.Equals(PayProcessDefaultAccountType.GiftCard)

    ' When there is no parent, SourceTransactionType is Nothing, the comparisons yield Nothing and
    ' GetValueOrDefault treats the type as valid. Job credits reject account, deposit and gift card
    ' lines. Sales credits reject deposit and gift card lines. Invoices reject account and gift
    ' card lines.
    Dim TypeInvalid As Boolean? = (SourceTransactionType = TransactionType.JobCredit AndAlso
                                   (IsAccount OrElse IsDeposit OrElse IsGiftCard)) OrElse
                                  (SourceTransactionType = TransactionType.SalesCredit AndAlso
                                   (IsDeposit OrElse IsGiftCard)) OrElse
                                  ((SourceTransactionType = TransactionType.SalesInvoice OrElse
                                    SourceTransactionType = TransactionType.JobCostedInvoice) AndAlso
                                   (IsAccount OrElse IsGiftCard))

    ' A Nothing result, which happens when there is no receipt, counts as valid.
    If TypeInvalid.GetValueOrDefault Then
      ' The message is built from the friendly names of the payment type and the source
      ' transaction type.
      e.Description = String.Format("{0} payments are not valid for {1}s",
                                    target.ReceiptType.ToString.ToFriendlyName,
                                    SourceTransactionType.ToString.ToFriendlyName)
      Return False
    End If
    Return True

  End Function

  ''' <summary>
  ''' Validate Amount
  ''' </summary>
  Private Shared Function ValidAmount(ByVal target As ReceiptLine,
                                      ByVal e As RuleArgs) As Boolean

    ' A line without a receipt is not checked.
    If target.RootParent Is Nothing Then Return True

    ' Credits is True when any Account line on the receipt carries a negative amount. The two
    ' checks below report broken only in that case.
    Dim Credits As Boolean = target.RootParent.Lines.Any(Function(ln) CInt(ln.ReceiptType) = PayProcessDefaultAccountType.Account AndAlso
                                                            ln.Amount < 0)
    ' A gift card line with a positive amount is broken only when the receipt also has an Account
    ' credit line.
    If target.ReceiptType = PayProcessDefaultAccountType.GiftCard AndAlso target.Amount > 0 Then
      e.Description = "Gift cards cannot be used to pay for new deposits"
      Return Not Credits
    ElseIf target.ReceiptType = PayProcessDefaultAccountType.Account AndAlso target.Amount <> 0 Then
      ' An Account line with any nonzero amount is likewise broken only when such an Account
      ' credit exists.
      e.Description = "Deposits cannot be put on account"
      Return Not Credits
    End If

    Return True

  End Function

  ''' <summary>
  ''' Change Required Rule
  ''' </summary>
  Private Shared Function ChequeNumberRequired(ByVal target As ReceiptLine, _
                                               ByVal e As RuleArgs) As Boolean
    ' Processed receipts skip the requirement.
    If target.IsProcessed Then Return True

    ' A cheque number is required only on a cheque line with a nonzero amount. The rule is also
    ' registered on Payee; there the message names Payee, but the value tested is still
    ' ChequeNumber.
    If target.ReceiptType = PayProcessDefaultAccountType.Cheque AndAlso target.Amount <> 0 Then
      Dim Required As New RequiredAttribute
      e.Description = String.Format("{0} is required", e.PropertyName.ToFriendlyName)
      ' RequiredAttribute treats both a null and an empty cheque number as missing.
      Return Required.IsValid(target.ChequeNumber)
    Else
      Return True
    End If

  End Function

  ''' <summary>
  ''' The surcharge must carry the same sign as the receipt's transaction amount. For example, a
  ''' transaction amount of 100 with a surcharge of -2 is reported as an error, and a zero surcharge
  ''' always passes.
  ''' </summary>
  Private Shared Function ValidSurchargeAmount(ByVal target As ReceiptLine, _
                                               ByVal e As RuleArgs) As Boolean
    If target.SurchargeAmount = 0 Then Return True

    ' The severity and message are set before the sign tests so that either failing test reports
    ' them.
    e.Severity = RuleSeverity.Error
    e.Description = "Invalid surcharge amount"
    Dim RootParent As Receipt = target.RootParent
    If RootParent IsNot Nothing Then
      If RootParent.TransactionAmount > 0 AndAlso target.SurchargeAmount < 0 Then Return False
      If RootParent.TransactionAmount < 0 AndAlso target.SurchargeAmount > 0 Then Return False
    End If
    Return True

  End Function

  ''' <summary>
  ''' If the payment type is configured to require a plugin, validate that a plugin is supplied
  ''' </summary>
  Private Shared Function CheckPluginRequired(ByVal target As ReceiptLine,
                                              ByVal e As RuleArgs) As Boolean

    ' The device plugin entry is matched by the payment type's description. The rule fails only
    ' when a matching entry exists and its plugin is "None"; when no entry matches, the rule
    ' passes.
    If target.PayProcessTypeDetails.PluginRequired Then
      Dim PluginEntry = DefaultManager.GetManager.CM.DeviceSettings.PayProcessDevicePlugins.FirstOrDefault(
                                                                       Function(obj) obj.Description = target.Description)
      If PluginEntry IsNot Nothing AndAlso PluginEntry.Plugin = "None" Then
        e.Description = "Payment type requires a plugin which hasn't been defined in device settings"
        Return False
      End If
    End If
    Return True

  End Function

  ''' <summary>
  ''' Rules on the same property run in priority order: the processed guard runs at -5, most rules
  ''' at the default priority, and PaymentTypeIsValid at 5.
  ''' </summary>
  Protected Overrides Sub AddBusinessRules()
    MyBase.AddBusinessRules()

    ' When the record has been processed for this line:
    ' Stop all validation
    For Each Field In FieldManager.GetRegisteredProperties
      ' The processed guard is attached to each registered property, so a processed receipt's
      ' lines run none of the later rules.
      ValidationRules.AddRule(Of ReceiptLine)(AddressOf PreventValidationRulesWhenProcessed, Field, -5)
    Next

    ' Changing the payment type first recalculates the amount and bank fields, and only then
    ' checks whether the type is allowed.
    ValidationRules.AddRule(Of ReceiptLine)(AddressOf PaymentTypeChanged, _PayProcessTypeProperty)
    ValidationRules.AddRule(Of ReceiptLine)(AddressOf PaymentTypeIsValid, _PayProcessTypeProperty, 5)
    ValidationRules.AddRule(Of ReceiptLine)(AddressOf CheckPluginRequired, _PayProcessTypeProperty)
    ValidationRules.AddRule(Of ReceiptLine)(AddressOf ValidSurchargeAmount, _SurchargeAmountProperty)
    ValidationRules.AddRule(Of ReceiptLine)(AddressOf ChequeNumberRequired, _ChequeNumberProperty)
    ' The Payee property is checked with the same cheque-number rule.
    ValidationRules.AddRule(Of ReceiptLine)(AddressOf ChequeNumberRequired, _PayeeProperty)
    ValidationRules.AddRule(Of ReceiptLine)(AddressOf ValidAmount, _AmountProperty)

    ' A change of Amount re-runs the ChequeNumber rules, and a change of PayProcessType re-runs
    ' the Amount rules, including ValidAmount.
    ValidationRules.AddDependentProperty(_AmountProperty, _ChequeNumberProperty)
    ValidationRules.AddDependentProperty(_PayProcessTypeProperty, _AmountProperty)

  End Sub

  ''' <summary>
  ''' Write access depends on the plugin state and the payment type rather than on per-property
  ''' authorization alone.
  ''' </summary>
  Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

    ' Once a plugin has processed the line nothing is writable. Until a payment type is chosen
    ' (PayProcessType 0), only PayProcessType itself may be written.
    If PluginProcessed OrElse (PayProcessType = 0 AndAlso
                                Not propertyName.Equals(_PayProcessTypeProperty.Name)) Then Return False
    If PayProcessType = 0 AndAlso
                        propertyName.Equals(_PayProcessTypeProperty.Name) Then Return True

    ' Each payment type opens its own extra fields before the common list below is checked.
    Select Case ReceiptType
      Case PayProcessDefaultAccountType.Cheque
        ' Cheque lines may also edit the cheque number, payee and bank details.
        If propertyName.Equals(_ChequeNumberProperty.Name) OrElse
           propertyName.Equals(_PayeeProperty.Name) OrElse
           propertyName.Equals(_BankAccountBankBranchNumberProperty.Name) OrElse
           propertyName.Equals(_BankAccountAccountNumberProperty.Name) Then Return True
      Case PayProcessDefaultAccountType.EFTPOS, PayProcessDefaultAccountType.Credit
        ' EFTPOS and credit lines may also edit the authorization number.
        If propertyName.Equals(_AuthorizationNumberProperty.Name) Then Return True
      Case PayProcessDefaultAccountType.GiftCard
        If propertyName.Equals(_AmountProperty.Name) OrElse
           propertyName.Equals(_PayProcessTypeProperty.Name) Then
          ' A gift card line with a negative amount locks both its amount and its payment type.
          If Amount < 0 Then Return False
        End If
        If propertyName.Equals(_AuthorizationNumberProperty.Name) Then Return True
      Case PayProcessDefaultAccountType.Deposit
        If propertyName.Equals(_AmountProperty.Name) OrElse
           propertyName.Equals(_PayProcessTypeProperty.Name) Then
          ' A deposit line with any nonzero amount locks its amount and payment type; otherwise
          ' the check falls through to the common list.
          If Amount <> 0 Then Return False
        End If ' Else Fall right through
    End Select

    ' These fields are writable for every payment type that has not been locked above.
    If propertyName.Equals(_PluginProcessedProperty.Name) OrElse
                        propertyName.Equals(_CashOutProperty.Name) OrElse
                        propertyName.Equals(_AmountProperty.Name) OrElse
                        propertyName.Equals(_SurchargeAmountProperty.Name) OrElse
                        propertyName.Equals(_PayProcessTypeProperty.Name) Then
      Return True
    End If

    ' Anything else, for example the cheque number on a cash line, is read-only.
    Return False

  End Function

#End Region

#Region " Properties + Methods "

  ''' <summary>
  ''' Notes is a plain field, not a registered property, so no rule attaches to it and it is not
  ''' sent to the stored procedure.
  ''' </summary>
  Private _Notes As String
  Public Property Notes As String Implements ITransactionLine.Notes
    Get
      Return _Notes
    End Get
    Set(value As String)
      _Notes = value
    End Set
  End Property

  Public Overrides ReadOnly Property Id As Integer
    Get
      Return ReadProperty(_IdProperty)
    End Get
  End Property
  Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
    RegisterProperty(Of Integer)(Function(c) c.Id)

  ''' <summary>
  ''' <see cref="T:Calvefen.Vision.Platform.Core.Enumerations.PayProcessDefaultAccount"/> Reference - defines the PayType and provides fixed property enforcement
  ''' </summary>
  <Required()>
  Public Property PayProcessType As Integer
    Get
      Return ReadProperty(_PayProcessTypeProperty)
    End Get
    Set(value As Integer)
      SetProperty(_PayProcessTypeProperty, value)
    End Set
  End Property
  Private Shared ReadOnly _PayProcessTypeProperty As PropertyInfo(Of Integer) =
    RegisterProperty(Of Integer)(Function(c) c.PayProcessType)

  Public ReadOnly Property PayProcessTypeDetails As PayProcessDefaultAccountDetailInfo
    Get
      ' All the payment-type facts below come from this cached detail record, looked up by
      ' PayProcessType.
      Return DetailInfoCache.GetCache.GetObject(Of PayProcessDefaultAccountDetailInfo)(PayProcessType)
    End Get
  End Property

  Public ReadOnly Property ReceiptType As PayProcessDefaultAccountType
    Get
      ' ReceiptType drives every per-type branch in the rules, the setter and the postings.
      Return PayProcessTypeDetails.PaymentType
    End Get
  End Property

  Public ReadOnly Property Description As String
    Get
      Return PayProcessTypeDetails.Description
    End Get
  End Property

  Public ReadOnly Property CurrencyDetails As CurrencyDetailInfo
    Get
      Return PayProcessTypeDetails.CurrencyDetails
    End Get
  End Property

  Public ReadOnly Property SurchargeAccountDetails As AccountDetailInfo
    Get
      Return PayProcessTypeDetails.SurchargeClearingAccountDetails
    End Get
  End Property

  Public ReadOnly Property ClearingAccountDetails As AccountDetailInfo
    Get
      Return PayProcessTypeDetails.AccountDetails
    End Get
  End Property

  Public ReadOnly Property SurchargePercentage As Decimal
    Get
      ' No surcharge applies to gift card, account or deposit lines, nor to any line whose receipt
      ' comes from a quick receipt; all other lines use the configured percentage.
      Return If(ReceiptType = PayProcessDefaultAccountType.GiftCard OrElse
                ReceiptType = PayProcessDefaultAccountType.Account OrElse
                ReceiptType = PayProcessDefaultAccountType.Deposit,
              0,
             If(RootParent?.SourceTransactionType = TransactionType.QuickReceipt,
              0,
              PayProcessTypeDetails.SurchargePercentage))
    End Get
  End Property

  ''' <summary>
  ''' The property is read-only; its value is written only by the Amount setter, the GetObject
  ''' factory or the rules.
  ''' </summary>
  Public ReadOnly Property SurchargeAmount As Decimal
    Get
      Return ReadProperty(_SurchargeAmountProperty)
    End Get
  End Property
  Private Shared ReadOnly _SurchargeAmountProperty As PropertyInfo(Of Decimal) =
    RegisterProperty(Of Decimal)(Function(c) c.SurchargeAmount)

  Public ReadOnly Property SurchargeTax As Decimal
    Get
      ' Without a parent there is no receipt to share the tax from, so the result is 0.
      If Parent Is Nothing Then Return 0
      Dim Receipt As Receipt = RootParent
      ' The line's share of the transaction is its amount without surcharge divided by the
      ' transaction amount. For example, an amount of 102, a surcharge of 2, a transaction amount
      ' of 100, tax of 15 and a 2% rate give a share of 1, so 2 / 100 * 1 * 15 = 0.30, rounded to
      ' the currency's decimals.
      Dim PaymentTypePercentage As Decimal = (Amount - SurchargeAmount).SafeDivide(Receipt.TransactionAmount)
      Return CDec(Math.Round((SurchargePercentage / 100 * PaymentTypePercentage * Receipt.TransactionTax),
                              CurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
    End Get
  End Property
  ''' <summary>
  ''' The property is registered even though its value is computed on each read.
  ''' </summary>
  Private Shared ReadOnly _SurchargeTaxProperty As PropertyInfo(Of Decimal) =
    RegisterProperty(Of Decimal)(Function(c) c.SurchargeTax)

  Public ReadOnly Property Currency As Integer
    Get
      Return CurrencyDetails.Id
    End Get
  End Property

  Public Property Amount As Decimal
    Get
      Return ReadProperty(_AmountProperty)
    End Get
    Set(value As Decimal)

      ' Cash values are rounded through the currency; other values have the surcharge percentage
      ' added. Either way the result is rounded to the currency's decimals away from zero, so 100
      ' at 2.5% becomes 102.50.
      SetProperty(_AmountProperty,
                CDec(
                  Math.Round(If(ReceiptType = PayProcessDefaultAccountType.Cash,
                              CurrencyDetails.GetRoundedValue(value),
                              value + (value * SurchargePercentage) / 100),
                              CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)))

      ' The surcharge is the stored amount minus the base value, so the amount must be stored
      ' first. For example, 102.50 - 100 = 2.50; for cash the base is the rounded value.
      SetProperty(_SurchargeAmountProperty,
                ReadProperty(_AmountProperty) - If(ReceiptType = PayProcessDefaultAccountType.Cash,
                                                  CurrencyDetails.GetRoundedValue(value), value))

    End Set
  End Property
  Private Shared ReadOnly _AmountProperty As PropertyInfo(Of Decimal) =
    RegisterProperty(Of Decimal)(Function(c) c.Amount)

  <StringLength(25)>
  Public Property ChequeNumber As String
    Get
      Return ReadProperty(_ChequeNumberProperty)
    End Get
    Set(value As String)
      SetProperty(_ChequeNumberProperty, value)
    End Set
  End Property
  Private Shared ReadOnly _ChequeNumberProperty As PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.ChequeNumber)

  ''' <summary>
  ''' Will be used for DefaultValue when it comes to Cheques
  ''' </summary>
  <StringLength(50)>
  Public Property Payee As String
    Get
      ' The payee is shown for cheque lines and for any nonzero amount; otherwise an empty string
      ' is returned. On its first read the customer's name is loaded as the default.
      If ReceiptType = PayProcessDefaultAccountType.Cheque OrElse
        Amount <> 0 Then
        If Not FieldManager.FieldExists(_PayeeProperty) Then
          LoadProperty(_PayeeProperty, RootParent?.CustomerDetails.Name)
        End If
        Return ReadProperty(_PayeeProperty)
      End If
      Return String.Empty
    End Get
    Set(value As String)
      SetProperty(_PayeeProperty, value)
    End Set
  End Property
  Private Shared ReadOnly _PayeeProperty As PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.Payee)

  Public Property ExchangeRateIsFixed As Boolean
    Get
      Return GetProperty(_ExchangeRateIsFixedProperty)
    End Get
    Set(value As Boolean)
      SetProperty(_ExchangeRateIsFixedProperty, value)
    End Set
  End Property
  Protected Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) =
    RegisterProperty(Of Boolean)(Function(c) c.ExchangeRateIsFixed)

  ''' <summary>
  ''' The exchange rate must be positive and below 100000; its registration gives it a default of 1.
  ''' </summary>
  <Range(0.00000001, 99999.99)>
  Public Property ExchangeRate As Decimal
    Get
      Return GetProperty(_ExchangeRateProperty)
    End Get
    Set(value As Decimal)
      SetProperty(_ExchangeRateProperty, value)
    End Set
  End Property
  Protected Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) =
    RegisterProperty(Of Decimal)(Function(c) c.ExchangeRate, "Exchange Rate", 1)

  <StringLength(25)>
  Public Property BankAccountBankBranchNumber As String
    Get
      ' On a cheque line the customer's branch number is loaded on the first read only if no
      ' value was ever stored.
      If Not FieldManager.FieldExists(_BankAccountBankBranchNumberProperty) AndAlso
        ReceiptType = PayProcessDefaultAccountType.Cheque Then
        ' Because the value is loaded only when the field has never been stored, a value set or
        ' cleared later is not overwritten by the customer's details.
        LoadProperty(_BankAccountBankBranchNumberProperty, RootParent?.CustomerDetails.BankAccountBankBranchNumber)
      End If
      Return GetProperty(_BankAccountBankBranchNumberProperty)
    End Get
    Set(value As String)
      SetProperty(_BankAccountBankBranchNumberProperty, value)
    End Set
  End Property
  Protected Shared ReadOnly _BankAccountBankBranchNumberProperty As PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.BankAccountBankBranchNumber)

  <StringLength(25)>
  Public Property BankAccountAccountNumber As String
    Get
      ' Same as the branch number: on a cheque line the customer's account number is loaded on
      ' the first read only if no value was ever stored.
      If Not FieldManager.FieldExists(_BankAccountAccountNumberProperty) AndAlso
        ReceiptType = PayProcessDefaultAccountType.Cheque Then
        ' The same first-read defaulting applies here, using the customer's account number.
        LoadProperty(_BankAccountAccountNumberProperty, RootParent?.CustomerDetails.BankAccountAccountNumber)
      End If
      Return GetProperty(_BankAccountAccountNumberProperty)
    End Get
    Set(value As String)
      SetProperty(_BankAccountAccountNumberProperty, value)
    End Set
  End Property
  Protected Shared ReadOnly _BankAccountAccountNumberProperty As PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.BankAccountAccountNumber)

  <StringLength(50)>
  Public Property AuthorizationNumber As String
    Get
      Return GetProperty(_AuthorizationNumberProperty)
    End Get
    Set(value As String)
      SetProperty(_AuthorizationNumberProperty, value)
    End Set
  End Property
  Protected Shared ReadOnly _AuthorizationNumberProperty As PropertyInfo(Of String) =
    RegisterProperty(Of String)(Function(c) c.AuthorizationNumber)

  Public ReadOnly Property TransactionType As TransactionType
    Get
      ' A zero amount counts as a receipt; only negative amounts are payments.
      Return If(Amount >= 0,
                Enumerations.TransactionType.Receipt,
                Enumerations.TransactionType.Payment)
    End Get
  End Property

  Public ReadOnly Property IsProcessed As Boolean
    Get
      ' A line with no receipt is never considered processed.
      Return If(RootParent?.IsProcessed, False)
    End Get
  End Property

  Public Property PluginProcessed As Boolean
    Get
      Return GetProperty(_PluginProcessedProperty)
    End Get
    Set(value As Boolean)
      SetProperty(_PluginProcessedProperty, value)
    End Set
  End Property
  Protected Shared ReadOnly _PluginProcessedProperty As PropertyInfo(Of Boolean) =
    RegisterProperty(Of Boolean)(Function(c) c.PluginProcessed)

  ''' <summary>
  ''' Gets a reference to the <see cref="T:Receipt"/> parent object.
  ''' </summary>
  Public ReadOnly Property RootParent As Receipt
    Get
      ' The result is Nothing when the parent is not a ReceiptLineList.
      Return TryCast(Parent, ReceiptLineList)?.RootParent
    End Get
  End Property

  ''' <summary>
  ''' The amount to be drawn in cash from the ultimate payment
  ''' applies to cash lines only
  ''' </summary>
  Public Property CashOut As Decimal
    Get
      Return GetProperty(_CashOutProperty)
    End Get
    Set(value As Decimal)
      SetProperty(_CashOutProperty, value)
    End Set
  End Property
  Protected Shared ReadOnly _CashOutProperty As PropertyInfo(Of Decimal) =
    RegisterProperty(Of Decimal)(Function(c) c.CashOut)

#End Region

#Region " ITax Implementation "

  ''' <summary>
  ''' Only one line per receipt produces the cash tax posting: the first line whose amount plus
  ''' surcharge has the same sign as the receipt total. Every other line returns an empty list.
  ''' </summary>
  Private ReadOnly Property TaxPostings As IEnumerable(Of IPostTaxTransactionLine) Implements ICashTaxTransactionLine.TaxPostings
    Get
      Dim Postings As New List(Of IPostTaxTransactionLine)
      ' The line must sit in a ReceiptLineList that has a receipt, since the cast and the member
      ' reads below depend on both.
      Dim Parent As Receipt = CType(Me.Parent, ReceiptLineList).RootParent
      Dim TransactionType As TransactionType = Me.TransactionType
      ' Credit Received
      If Parent.Total > 0 AndAlso
                            Equals(Parent.Lines.First(Function(rcpt) rcpt.Amount + rcpt.SurchargeAmount > 0)) Then
        ' The posted amount is the negated net cash. For example, a total of 120, change of 20 and
        ' an account total of 0 give -100.
        Postings.Add(TaxPosting.NewCashObject(Parent.SourceId,
                                              Parent.Id,
                                              Parent.SourceTransactionType,
                                              Me.Id,
                                              CType(Me.Parent, ReceiptLineList).IndexOf(Me) + 1,
                                              -(Parent.Total - Parent.Change - Parent.AccountTotal),
                                              String.Empty,
                                              Parent.TransactionNumber,
                                              Parent.Reference,
                                              Parent.TransactionDate,
                                              Me.TransactionType))
      ElseIf Parent.Total < 0 AndAlso
                            Equals(Parent.Lines.First(Function(rcpt) rcpt.Amount + rcpt.SurchargeAmount < 0)) Then
        ' The negative-total case mirrors the positive one, using the first line whose amount plus
        ' surcharge is negative.
        Postings.Add(TaxPosting.NewCashObject(Parent.SourceId,
                                              Parent.Id,
                                              Parent.SourceTransactionType,
                                              Me.Id,
                                              CType(Me.Parent, ReceiptLineList).IndexOf(Me) + 1, -(Parent.Total - Parent.Change - Parent.AccountTotal),
                                              String.Empty,
                                              Parent.TransactionNumber,
                                              Parent.Reference,
                                              Parent.TransactionDate,
                                              Me.TransactionType))
      End If
      ' Enumerable.First throws when no line matches the sign, so a nonzero total is expected to
      ' have at least one matching line.
      Return Postings
    End Get
  End Property

  Private ReadOnly Property TaxPostingsSurcharge As IEnumerable(Of IPostTaxTransactionLine) Implements IDiscountTaxTransactionLine.TaxPostings
    Get
      Dim Postings As New List(Of IPostTaxTransactionLine)
      ' The surcharge tax postings come from the same method the receipt can call directly.
      AddSurchargeTaxPostings(Postings)
      Return Postings
    End Get
  End Property

  ''' <summary>
  ''' Create the <see cref="BKPosting">GL Posting</see>
  ''' </summary>
  Friend Sub AddBankPostings(ByVal Postings As List(Of IPostBKTransactionLine))

    ' Bank postings are made only when the payment type clears to a bank or credit card account.
    If (ClearingAccountDetails.AccountType.IsBank OrElse ClearingAccountDetails.AccountType.IsCreditCard) Then
      Dim Receipt As Receipt = CType(Me.Parent, ReceiptLineList).RootParent
      Dim Amount As Decimal = Me.Amount
      If ReceiptType = PayProcessDefaultAccountType.Cash Then
        ' A cash line is banked net of the receipt's change. For example, 50 tendered with 5
        ' change posts 45.
        Amount -= CType(Parent, ReceiptLineList).RootParent.Change
      End If
      ' A payment puts its absolute amount in the first amount argument and a receipt puts its
      ' amount in the second, with 0 in the other. The payee is read raw, which bypasses the
      ' getter's default to the customer name.
      Postings.Add(BKPosting.NewObject(Me.ClearingAccountDetails.Id,
                                     Me.Id,
                                     Receipt.Id,
                                     Me.TransactionType,
                                     If(Me.TransactionType = Enumerations.TransactionType.Payment,
                                     Math.Abs(Amount), 0),
                                     If(Me.TransactionType = Enumerations.TransactionType.Receipt,
                                     Amount, 0),
                                     ReadProperty(_PayeeProperty),
                                     Receipt.TransactionNumber,
                                     Environment.MachineName,
                                     Receipt.TransactionDate,
                                     Me.TransactionType,
                                     False))
    End If

  End Sub

  Friend Sub AddSurchargeTaxPostings(ByVal Postings As List(Of IPostTaxTransactionLine))

    Dim Receipt As Receipt = CType(Me.Parent, ReceiptLineList).RootParent
    ' The sign follows the line direction: a payment posts the surcharge as positive and a receipt
    ' posts it as negative. For example, a receipt line with a 2.50 surcharge posts -2.50.
    Dim SurchargeSign As Decimal = If(Me.TransactionType = Enumerations.TransactionType.Payment, 1, -1)
    Dim SurchargeAmount As Decimal = SurchargeSign * Math.Abs(Me.SurchargeAmount)
    ' A zero surcharge produces no posting.
    If SurchargeAmount <> 0 Then
      Postings.Add(TaxPosting.NewDiscountObject(Receipt.SourceId,
                                           SurchargeAmount,
                                           Receipt.TransactionDate,
                                           Receipt.SourceTransactionType))
    End If

  End Sub

#End Region

#Region " CSLA.Net "

  'Constructor must be used
  Private Sub New()
    ' require use of factory methods
    DisableIEditableObject = True
  End Sub

  Friend Shared Function GetObject() As ReceiptLine
    ' The child object is created through the data portal, which gives it a fresh id.
    Return DataPortal.CreateChild(Of ReceiptLine)()
  End Function

  ''' <summary>
  ''' The factory mirrors the Amount setter but uses LoadProperty and the given currency. It also
  ''' needs the quick-receipt flag, because a new line has no receipt yet and so SurchargePercentage
  ''' cannot see the source type.
  ''' </summary>
  Friend Shared Function GetObject(payProcessType As Integer, value As Decimal, currencyDetails As CurrencyDetailInfo, fromQuickReceipt As Boolean) As ReceiptLine
    Dim nObj As ReceiptLine = GetObject()
    Dim amount As Decimal = value
    ' The payment type is set first so that ReceiptType and SurchargePercentage resolve for the
    ' calculation.
    nObj.PayProcessType = payProcessType
    If nObj.ReceiptType = PayProcessDefaultAccountType.Cash Then
      amount = currencyDetails.GetRoundedValue(value)
    ElseIf Not fromQuickReceipt Then
      ' For example, a value of 100 at 2% gives 102. A quick receipt keeps 100 with a surcharge of
      ' 0.
      amount = value + (value * nObj.SurchargePercentage) / 100
    End If
    nObj.LoadProperty(_AmountProperty, Decimal.Round(amount, currencyDetails.Decimals, MidpointRounding.AwayFromZero))
    If fromQuickReceipt Then
      nObj.LoadProperty(Of Decimal)(_SurchargeAmountProperty, 0)
    Else
      ' The surcharge is the rounded amount minus the base value, as in the setter: 102.00 - 100 =
      ' 2.00.
      nObj.LoadProperty(Of Decimal)(_SurchargeAmountProperty, nObj.ReadProperty(_AmountProperty) - If(nObj.ReceiptType = PayProcessDefaultAccountType.Cash, currencyDetails.GetRoundedValue(value), value))
    End If
    Return nObj
  End Function

  Private Sub Child_Create(customerDetails As CustomerDetailInfo)
    ' A temporary id is assigned before the base creation logic runs.
    LoadProperty(_IdProperty, GetNextId())
    MyBase.Child_Create()

  End Sub

  Protected Overloads Sub Child_Update(parent As Receipt)
    ' Updates and inserts share one routine, because the stored procedure receives the id in both
    ' directions.
    OnInsertUpdate(parent)
  End Sub

  Protected Overloads Sub Child_Insert(parent As Receipt)
    OnInsertUpdate(parent)
  End Sub

  Protected Sub OnInsertUpdate(parent As Receipt)

    ' A line with neither an amount nor a surcharge is not written.
    If Amount = 0 AndAlso SurchargeAmount = 0 Then Exit Sub

    Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
      Using cmd = cm.Connection.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "[dr].[addReceiptLine]"
        ' The current id goes in, and the id the procedure stores comes back through the same
        ' parameter.
        Dim ReceiptLineIdParam As SqlClient.SqlParameter = cmd.Parameters.AddWithValue("@ReceiptLineId", Me.Id)
        ReceiptLineIdParam.Direction = ParameterDirection.InputOutput
        cmd.Parameters.AddWithValue("@ReceiptId", parent.Id)
        cmd.Parameters.AddWithValue("@PayProcessDefaultId", Convert.ToInt32(Me.PayProcessType))
        cmd.Parameters.AddWithValue("@PaymentTypeId", Convert.ToInt32(Me.ReceiptType))
        cmd.Parameters.AddWithValue("@Amount", Me.Amount)
        ' The foreign amount and foreign surcharge values are sent as the same figures as the
        ' local ones.
        cmd.Parameters.AddWithValue("@ForeignAmount", Me.Amount)
        cmd.Parameters.AddWithValue("@AccountId", Me.ClearingAccountDetails.Id)
        cmd.Parameters.AddWithValue("@CurrencyId", Me.CurrencyDetails.Id)
        cmd.Parameters.AddWithValue("@ExchangeRate", Me.ExchangeRate)
        cmd.Parameters.AddWithValue("@ExchangeRateIsFixed", Me.ExchangeRateIsFixed)
        cmd.Parameters.AddWithValue("@Surcharge", Me.SurchargeAmount)
        cmd.Parameters.AddWithValue("@SurchargeTax", Me.SurchargeTax)
        cmd.Parameters.AddWithValue("@ForeignSurcharge", Me.SurchargeAmount)
        cmd.Parameters.AddWithValue("@ForeignSurchargeTax", Me.SurchargeTax)
        cmd.Parameters.AddWithValue("@PluginProcessed", Me.PluginProcessed)
        cmd.Parameters.AddWithValue("@ChequeNumber", Me.ChequeNumber)
        cmd.Parameters.AddWithValue("@Payee", Me.Payee)
        cmd.Parameters.AddWithValue("@BankAccountNumber", Me.BankAccountAccountNumber)
        cmd.Parameters.AddWithValue("@BankBranchNumber", Me.BankAccountBankBranchNumber)
        cmd.Parameters.AddWithValue("@AuthorizationNumber", Me.AuthorizationNumber)
        cmd.Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
        cmd.ExecuteNonQuery()
        ' The id returned by the database replaces the temporary one.
        LoadProperty(_IdProperty, Convert.ToInt32(ReceiptLineIdParam.Value))
      End Using
    End Using

  End Sub

  Sub DoProcess() Implements ITransactionLine.DoProcess

  End Sub

  ''' <summary>
  ''' A new line with its own id and the same payment details.
  ''' </summary>
  Public Function Copy() As ITransactionLine Implements ITransactionLine.Copy
    ' The copy keeps the payment details but gets a new id and is marked new, so saving it inserts
    ' a separate line.
    Dim lineCopy = Clone()
    lineCopy.LoadProperty(_IdProperty, GetNextId())
    lineCopy.MarkNew()
    Return lineCopy
  End Function

  ''' <summary>
  ''' Marks as dirty.
  ''' </summary>
  Public Sub MarkAsDirty() Implements ITransactionLine.MarkAsDirty
    ' This exposes CSLA's protected MarkDirty through the transaction line interface.
    MarkDirty()
  End Sub

#End Region

End Class

End Namespace
