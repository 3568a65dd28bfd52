' Models one supplier line in a cashbook transaction: a payment to or a receipt from a creditor,
' settled against that supplier's open items held in the offset list. The root transaction's
' OffsetMethod decides which figures come first. Under ByOffset the amounts come from the offsets,
' and UpdateParentProperties writes Payment, Deposit and the withheld amounts. Under ByTransaction
' the user keys Payment or Deposit, and WithheldAmountCalculated grosses it up into withholding
' and voluntary amounts. TransactionMethod and TransactionType follow from the sign of those
' figures, and they in turn steer validation, the write locks in CanWriteProperty and the bank,
' ledger, creditor and tax postings.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Creditors

Namespace Cashbook.Transaction

  <Serializable()> _
  Partial Public NotInheritable Class CashbookLineCR
    Inherits CashbookLine
    Implements ITransactionLineOffsets
    Implements IForeignExchange

    ''' <summary>
    ''' Looked up from the shared detail cache by Account on every read, so it always reflects the
    ''' current Account; nearly every rule and property below reads it several times.
    ''' </summary>
    Public ReadOnly Property SupplierDetails() As SupplierDetailInfo
      Get
        Return Core.DetailInfoCache.GetCache.GetObject(Of SupplierDetailInfo)(Account)
      End Get
    End Property

    Public Overrides ReadOnly Property OffsetLines() As CashbookLineOffsetList
      Get
        ' Until the offsets are loaded, each read returns a new empty list. Sums over it are zero,
        ' so under ByOffset TransactionAmount is 0 and TransactionMethod is Payment.
        If Not OffsetsLoaded Then
          Return CashbookLineOffsetList.NewList
        End If

        Return MyBase.OffsetLines
      End Get
    End Property

    ''' <summary>
    ''' Payments report the outstanding total negated. For example, a payment with OutstandingTotal
    ''' 20 gives -20, while a receipt with OutstandingTotal 20 gives 20.
    ''' </summary>
    Protected Friend Overrides ReadOnly Property Outstanding As Decimal
      Get
        If TransactionType = TransactionType.Payment Then
          Return -Me.OutstandingTotal
        Else
          Return Me.OutstandingTotal
        End If
      End Get
    End Property

    ''' <summary>
    ''' Converts the line's supplier-currency amounts (payment/deposit, outstanding, withheld,
    ''' voluntary and the signed discount) into base currency at the current SellRate, rounds them
    ''' to base decimals, and subtracts the base amounts already held. For example, 110 at SellRate
    ''' 1.1 gives 100.00; if the base fields sum to 98, the gain is 2.
    ''' </summary>
    Public ReadOnly Property RealisedGain As Decimal
      Get
        If Not Me.CurrencyDetails.IsBaseCurrency Then
          Return _
          Decimal.Subtract(Decimal.Round((Payment - Deposit + Outstanding + WithHoldingAmount + VoluntaryAmount + If(TransactionType = TransactionType.Payment, DiscountAmount, -DiscountAmount)) / CurrencyDetails.SellRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero), BasePayment - BaseDeposit + BaseOutstanding + BaseWithHoldingAmount + BaseVoluntaryAmount + If(TransactionType = TransactionType.Payment, BaseDiscountAmount, -BaseDiscountAmount))

        End If
        ' Nothing for a Decimal is 0, so a base-currency supplier always reports no gain.
        Return Nothing

      End Get
    End Property

    Protected Overrides Function GetClonedForeignExchangeObject() As ForeignExchange
      Return ForeignExchange.GetObject(Me)
    End Function

#Region " Validation "

    Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
      ' Reacts only to a named property change on an offset, and only while the owning list is
      ' raising list-changed events, so bulk list loads do not trigger a recalculation per offset.
      If TypeOf e.ChildObject Is CashbookLineOffset AndAlso e.PropertyChangedArgs IsNot Nothing AndAlso Not String.IsNullOrEmpty(e.PropertyChangedArgs.PropertyName) AndAlso
          Parent IsNot Nothing AndAlso DirectCast(Parent, CashbookLineList).RaiseListChangedEvents Then
        ' Must run before the base call so that the line's totals are already refreshed when the
        ' change propagates upward.
        UpdateParentProperties(e.PropertyChangedArgs.PropertyName)
      End If
      MyBase.OnChildChanged(e)
    End Sub

    Private Sub UpdateParentProperties(ByVal propertyName As String)

      ' A detached line still recalculates. When the line is attached, a processed root
      ' transaction freezes the amounts.
      If Parent Is Nothing OrElse Not (CType(CType(Me.Parent, ICashbookTransactionLineList).RootParent, IProcessable).IsProcessed) Then
        ' Needed because CanWriteProperty blocks Payment, Deposit and DiscountAmount under
        ' ByOffset; these writes also skip the property rules.
        Using BypassPropertyChecks
          ' Only ByOffset derives the line amounts from the offsets; under ByTransaction the keyed
          ' amounts stand.
          Select Case OffsetMethod
            Case Enumerations.OffsetMethod.ByOffset
              ' A receipt takes the whole offset amount as the deposit with nothing withheld. A
              ' payment withholds from the gross and pays the net. For example, offsets of 1000
              ' with 10% withholding and 5% voluntary give 100, 50 and a payment of 850.
              If TransactionMethod = TransactionMethod.Deposit Then
                Deposit = TransactionAmount
                Payment = 0
                WithHoldingAmount = 0
                VoluntaryAmount = 0
              Else
                Deposit = 0
                WithHoldingAmount = CalculateWithholdingAmount(TransactionAmount)
                VoluntaryAmount = CalculateVoluntaryAmount(TransactionAmount)
                ' TransactionAmount here is |OffsetAmount| and does not read Payment, so setting
                ' Payment last does not feed back into the gross.
                Payment = TransactionAmount - WithHoldingAmount - VoluntaryAmount
              End If
              DiscountAmount = TransactionDiscount
              ' The discount write skipped the rules inside the bypass, so the offset discount
              ' sign rule is run explicitly.
              ValidationRules.CheckRules(_DiscountAmountProperty)
          End Select
        End Using
      End If

    End Sub
    ''' <summary>
    ''' Applies only to payments of a positive amount at or above the supplier's minimum threshold,
    ''' and only when the supplier uses the voluntary amount. A maximum of 0 means no cap. Above a
    ''' non-zero maximum, the rate is applied to the maximum instead. For example, with 5% and a
    ''' maximum of 2000, 1000 gives 50 and 3000 gives 100. Results are rounded away from zero to the
    ''' supplier currency's decimals.
    ''' </summary>
    Private Function CalculateVoluntaryAmount(TransactionAmount As Decimal) As Decimal
      If (Me.TransactionMethod = TransactionMethod.Payment AndAlso Me.SupplierDetails.VoluntaryAmountWithheldUsed AndAlso
                TransactionAmount > 0 AndAlso TransactionAmount >= Me.SupplierDetails.VoluntaryAmountWithheldMinimumThreshold) AndAlso
        (Me.SupplierDetails.VoluntaryAmountWithheldMaximumThreshold = 0 OrElse TransactionAmount <=
          Me.SupplierDetails.VoluntaryAmountWithheldMaximumThreshold) Then

        Return Decimal.Round(TransactionAmount * (Me.SupplierDetails.VoluntaryAmountWithheldRate / 100), Me.CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)

      ElseIf (Me.TransactionMethod = TransactionMethod.Payment AndAlso Me.SupplierDetails.VoluntaryAmountWithheldUsed AndAlso
                TransactionAmount > 0 AndAlso TransactionAmount >= Me.SupplierDetails.VoluntaryAmountWithheldMinimumThreshold) AndAlso
        (Me.SupplierDetails.VoluntaryAmountWithheldMaximumThreshold > 0 AndAlso TransactionAmount >
          Me.SupplierDetails.VoluntaryAmountWithheldMaximumThreshold) Then

        Return Decimal.Round(Me.SupplierDetails.VoluntaryAmountWithheldMaximumThreshold * (Me.SupplierDetails.VoluntaryAmountWithheldRate / 100), Me.CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)

      End If

      ' No Voluntary Amount required
      Return 0
    End Function

    ''' <summary>
    ''' Uses the same threshold and cap scheme as the voluntary amount, but applies only when the
    ''' supplier's method is Always, or NoTaxFileNumber with a blank TaxNumber. For example, at 20%
    ''' with a minimum of 100, an amount of 500 gives 100, while 50 gives 0 because it is below the
    ''' minimum.
    ''' </summary>
    Private Function CalculateWithholdingAmount(TransactionAmount As Decimal) As Decimal
      If (Me.TransactionMethod = TransactionMethod.Payment AndAlso Me.SupplierDetails.WithholdingAmountWithheldMethod <> WithholdingAmountWithheldMethod.None AndAlso
        TransactionAmount > 0 AndAlso TransactionAmount >= Me.SupplierDetails.WithholdingAmountWithheldMinimumThreshold) AndAlso
          (Me.SupplierDetails.WithholdingAmountWithheldMethod = Core.Enumerations.WithholdingAmountWithheldMethod.Always OrElse
            (Me.SupplierDetails.WithholdingAmountWithheldMethod = Core.Enumerations.WithholdingAmountWithheldMethod.NoTaxFileNumber AndAlso
             String.IsNullOrEmpty(Me.SupplierDetails.TaxNumber))) AndAlso
         (Me.SupplierDetails.WithholdingAmountWithheldMaximumThreshold = 0 OrElse
          TransactionAmount <= Me.SupplierDetails.WithholdingAmountWithheldMaximumThreshold) Then

        Return Decimal.Round(TransactionAmount * (Me.SupplierDetails.WithholdingAmountWithheldRate / 100), Me.CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)

      ElseIf (Me.TransactionMethod = TransactionMethod.Payment AndAlso Me.SupplierDetails.WithholdingAmountWithheldMethod <> WithholdingAmountWithheldMethod.None AndAlso
              TransactionAmount > 0 AndAlso TransactionAmount >= Me.SupplierDetails.WithholdingAmountWithheldMinimumThreshold) AndAlso
           (Me.SupplierDetails.WithholdingAmountWithheldMethod = Core.Enumerations.WithholdingAmountWithheldMethod.Always OrElse
           (Me.SupplierDetails.WithholdingAmountWithheldMethod = Core.Enumerations.WithholdingAmountWithheldMethod.NoTaxFileNumber AndAlso
           String.IsNullOrEmpty(Me.SupplierDetails.TaxNumber))) AndAlso
          (Me.SupplierDetails.WithholdingAmountWithheldMaximumThreshold > 0 AndAlso
           TransactionAmount > Me.SupplierDetails.WithholdingAmountWithheldMaximumThreshold) Then

        Return Decimal.Round(Me.SupplierDetails.WithholdingAmountWithheldMaximumThreshold * (Me.SupplierDetails.WithholdingAmountWithheldRate / 100), Me.CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)

      End If

      ' No Withholding Amount required
      Return 0
    End Function
#Region " Posting "

    ''' <summary>
    ''' The bank side of the line, with the realised gain or loss on the bank. The supplier side
    ''' reaches the ledger through the creditor postings.
    ''' </summary>
    Protected Friend Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As System.Collections.Generic.List(Of IPostGLTransactionLine))
      ' Requires the line to be in a cashbook line list whose root transaction is set; the number
      ' and type of that transaction label every auto-posting.
      Dim AutoParent As ICashbookTransaction = CType(Parent, ICashbookTransactionLineList).RootParent
      Dim BankDetails As GeneralLedger.BankAccountDetailInfo = Me.BankAccountDetails

      ' Posts BaseTotal against the bank's ledger account. The first amount is filled only for
      ' receipts and the second only for payments.
      AutoPostings.Add(GLPosting.NewObject(BankDetails.Account.Id,
                                           If(TransactionType = TransactionType.Payment, Decimal.Zero, BaseTotal),
                                           If(TransactionType = TransactionType.Receipt, Decimal.Zero, BaseTotal),
                                           "AUTOPOSTING", AutoParent.TransactionNumber, "", TransactionDate, AutoParent.TransactionType, Project))

      ' Posts BankVariation to the bank currency's realised gain or loss account against the bank
      ' account.
      AutoPostings.AddControlGainLossAutomaticPostings(BankDetails.Account.Id, BankDetails.Currency.RealisedGainAccount.Id,
                                                       BankDetails.Currency.RealisedLossAccount.Id, AutoParent.TransactionType,
                                                       BankVariation, TransactionDate, "AUTOPOSTING", AutoParent.TransactionNumber, "", Project)
    End Sub

    ''' <summary>
    ''' Posts one bank register entry per line. Only one of the payment or deposit columns is
    ''' non-zero, chosen by TransactionType.
    ''' </summary>
    Protected Friend Overrides Sub AddBankPostings(ByVal Postings As System.Collections.Generic.List(Of Core.Transaction.IPostBKTransactionLine))
      Dim parentTransaction As ICashbookTransaction = CType(Me.Parent, ICashbookTransactionLineList).RootParent

      ' A base-currency bank records base amounts, while any other bank records RealPayment or
      ' RealDeposit.
      If Me.BankAccountDetails.Currency.IsBaseCurrency Then
        Postings.Add(BKPosting.NewObject(Me.BankAccountDetails.Id, Me.Id, parentTransaction.Id, parentTransaction.TransactionType,
                                          If(Me.TransactionType = TransactionType.Payment, Me.BasePayment, 0),
                                          If(Me.TransactionType = TransactionType.Receipt, Me.BaseDeposit, 0),
                                          Payee, Reference, Me.GroupReference, Me.TransactionDate, Me.TransactionType, Presented))
      Else
        Postings.Add(BKPosting.NewObject(Me.BankAccountDetails.Id, Me.Id, parentTransaction.Id, parentTransaction.TransactionType,
                                         If(Me.TransactionType = TransactionType.Payment, Me.RealPayment, 0),
                                         If(Me.TransactionType = TransactionType.Receipt, Me.RealDeposit, 0),
                                         Payee, Reference, Me.GroupReference, Me.TransactionDate, Me.TransactionType, Presented))
      End If

    End Sub


    ''' <summary>
    ''' The base postings are added first; this line's creditor entry follows them in the list.
    ''' </summary>
    Protected Friend Overrides Sub AddCreditorPostings(Postings As System.Collections.Generic.List(Of Core.Transaction.IPostCRTransactionLine))
      MyBase.AddCreditorPostings(Postings)

      Dim parentTransaction As ICashbookTransaction = CType(Me.Parent, ICashbookTransactionLineList).RootParent

      ' Carries both base and supplier-currency totals, each with the side not in use set to zero,
      ' together with the signed outstanding amounts, the rate and the offsets, so the creditor
      ' ledger can settle the selected items.
      Postings.Add(CRPosting.NewObject(Me.Account, Me.Id, parentTransaction.Id, parentTransaction.TransactionType,
                                                If(Me.TransactionType = TransactionType.Payment, Me.BaseTotal, 0),
                                                If(Me.TransactionType = TransactionType.Receipt, Me.BaseTotal, 0),
                                                Me.BaseOutstanding,
                                                If(Me.TransactionType = TransactionType.Payment, Me.Total, 0),
                                                If(Me.TransactionType = TransactionType.Receipt, Me.Total, 0),
                                                Me.Outstanding, Me.CurrencyDetails.Id, Me.ExchangeRateIsFixed, Me.ExchangeRate,
                                                Me.Description, Me.Reference, parentTransaction.TransactionNumber, Me.TransactionDate, Me.TransactionType, Me.OffsetLines, 0D, 0D))


    End Sub

    ''' <summary>
    ''' Adds one cash tax posting for each offset with a non-zero base amount, tagged with that
    ''' offset's source and its own transaction type rather than the line's.
    ''' </summary>
    Protected Friend Overrides Sub AddCashTaxPostings(Postings As System.Collections.Generic.List(Of Core.Transaction.IPostTaxTransactionLine))
      MyBase.AddCashTaxPostings(Postings)

      Dim parentTransaction As ICashbookTransaction = CType(Me.Parent, ICashbookTransactionLineList).RootParent

      For Each Offset In Me.OffsetLines
        If Not Offset.BaseAmount = 0 Then
          Postings.Add(TaxPosting.NewCashObject(Offset.SourceId, parentTransaction.Id, Offset.TransactionType,
                                                Me.Id, Me.LineNo, Offset.BaseAmount,
                                                Me.Description, parentTransaction.TransactionNumber, Me.Reference, Me.TransactionDate, Me.TransactionType))
        End If
      Next
    End Sub

    ''' <summary>
    ''' Posts each non-zero offset base discount as a negative amount against that offset's source.
    ''' </summary>
    Protected Friend Overrides Sub AddDiscountTaxPostings(Postings As System.Collections.Generic.List(Of Core.Transaction.IPostTaxTransactionLine))
      MyBase.AddDiscountTaxPostings(Postings)

      For Each Offset In Me.OffsetLines
        If Not Offset.BaseDiscountAmount = 0 Then
          Postings.Add(TaxPosting.NewDiscountObject(Offset.SourceId, -Offset.BaseDiscountAmount, Me.TransactionDate, Offset.TransactionType))
        End If
      Next

    End Sub

#End Region

    ''' <summary>
    ''' The checks run in order and the first match locks the field. Anything not matched falls
    ''' through to the base rules.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      ' A detached line, or one whose list has no root, gives Nothing here, which
      ' GetValueOrDefault turns into False.
      If (TryCast(MyBase.Parent, ICashbookTransactionLineList)?.RootParent?.IsProcessed).GetValueOrDefault Then
        Return False
      ElseIf propertyName.Equals(_TaxCodeProperty.Name) Then
        Return False
      ElseIf propertyName.Equals(_TaxProperty.Name) Then
        Return False
      ElseIf propertyName.Equals(_AccountTypeProperty.Name) AndAlso Me.SupplierDetails.IsValid AndAlso Me.SupplierDetails.Active Then
        Return False
      ElseIf propertyName.Equals(_AccountProperty.Name) AndAlso Me.OffsetLines.OffsetsMarkedForProcess() Then
        Return False
      ElseIf propertyName.Equals(_TransactionDateProperty.Name) AndAlso Me.OffsetLines.OffsetsMarkedForProcess Then
        Return False
      ElseIf propertyName.Equals(_PaymentProperty.Name) AndAlso OffsetMethod = OffsetMethod.ByOffset Then
        Return False
      ElseIf propertyName.Equals(_DepositProperty.Name) AndAlso OffsetMethod = OffsetMethod.ByOffset Then
        Return False
      ElseIf propertyName.Equals(_SettlementDiscountProperty.Name) AndAlso OffsetMethod = OffsetMethod.ByOffset Then
        Return False
      ElseIf propertyName.Equals(_DiscountAmountProperty.Name) AndAlso OffsetMethod = OffsetMethod.ByOffset Then
        Return False
      ElseIf propertyName.Equals(_BankAccountBankBranchNumberProperty.Name) AndAlso Me.EFT AndAlso (Me.SupplierDetails.BankAccountBankBranchNumber IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.SupplierDetails.BankAccountBankBranchNumber)) Then
        Return False
      ElseIf propertyName.Equals(_BankAccountAccountNumberProperty.Name) AndAlso Me.EFT AndAlso (Me.SupplierDetails.BankAccountAccountNumber IsNot Nothing AndAlso Not String.IsNullOrEmpty(Me.SupplierDetails.BankAccountAccountNumber)) Then
        Return False
      ElseIf propertyName.Equals(_WithHoldingAmountProperty.Name) AndAlso (TransactionMethod = TransactionMethod.Deposit OrElse Me.SupplierDetails.WithholdingAmountWithheldMethod = WithholdingAmountWithheldMethod.None) Then
        Return False
      ElseIf propertyName.Equals(_VoluntaryAmountProperty.Name) AndAlso (TransactionMethod = TransactionMethod.Deposit OrElse Not Me.SupplierDetails.VoluntaryAmountWithheldUsed) Then
        Return False
      End If
      Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' In CSLA, lower priorities run first. The supplier check (0) therefore precedes the payee
      ' and offset refresh (1), and the amount rules at priority 2 run last.
      ValidationRules.AddRule(Of CashbookLineCR)(AddressOf ValidateSupplier, _AccountProperty, 0)
      ValidationRules.AddRule(Of CashbookLineCR)(AddressOf UpdateSupplierRelatedProperties, _AccountProperty, 1)
      ValidationRules.AddRule(Of CashbookLineCR)(AddressOf CommonRules.StringRequired, _ReferenceProperty)
      ValidationRules.AddRule(Of CashbookLineCR)(AddressOf CommonRules.StringRequired, _PayeeProperty)


      ' The same outstanding rule is bound to both Payment and Deposit; it uses e.PropertyName to
      ' decide which side it checks.
      ValidationRules.AddRule(Of CashbookLineCR)(AddressOf ValidateOutstanding, _PaymentProperty, 2)
      ValidationRules.AddRule(Of CashbookLineCR)(AddressOf ValidateOutstanding, _DepositProperty, 2)
      ValidationRules.AddRule(Of CashbookLineCR)(AddressOf ValidateDiscountOffsets, _DiscountAmountProperty, 2)

      ValidationRules.AddRule(Of CashbookLineCR)(AddressOf WithheldAmountValidated, _WithHoldingAmountProperty, 2)
      ValidationRules.AddRule(Of CashbookLineCR)(AddressOf WithheldAmountValidated, _VoluntaryAmountProperty, 2)

      ValidationRules.AddRule(Of CashbookLineCR)(AddressOf WithheldAmountCalculated, _DepositProperty, 2)
      ValidationRules.AddRule(Of CashbookLineCR)(AddressOf WithheldAmountCalculated, _PaymentProperty, 2)

      ValidationRules.AddRule(Of CashbookLineCR)(AddressOf UpdateOffsets, _TransactionDateProperty, 1)
      ValidationRules.AddRule(Of CashbookLineCR)(AddressOf UpdateOffsets, _AccountProperty, 1)

      ' A change to Payment, Deposit or DiscountAmount rechecks the offset list's rules. Payment
      ' and Deposit also recheck each other.
      ValidationRules.AddDependentProperty(_OffsetLinesProperty, _PaymentProperty)
      ValidationRules.AddDependentProperty(_OffsetLinesProperty, _DepositProperty)
      ValidationRules.AddDependentProperty(_OffsetLinesProperty, _DiscountAmountProperty)
      ValidationRules.AddDependentProperty(_PaymentProperty, _DepositProperty)
      ValidationRules.AddDependentProperty(_DepositProperty, _PaymentProperty)

    End Sub

    ''' <summary>
    ''' Runs only during an interactive edit of an unprocessed line. It replaces a loaded offset
    ''' list with a fresh fetch for the new supplier and date, which drops any earlier selection. An
    ''' offset list that has not been loaded is left unloaded.
    ''' </summary>
    Private Shared Function UpdateOffsets(target As CashbookLineCR, e As RuleArgs) As Boolean

      If target.RuleState <> ValidationRuleState.OnUpdate Then
        Return True
      End If

      If target.IsProcessed Then
        Return True
      End If

      If target.OffsetsLoaded Then
        target.LoadProperty(Of CashbookLineOffsetList)(_OffsetLinesProperty, CashbookLineOffsetList.GetList(target.Id, target.Account, Enumerations.PartyType.Supplier, target.TransactionDate))
      End If
      Return True

    End Function

    ''' <summary>
    ''' Fills Payee on edit or fetch of an unprocessed line when a new line has no payee or the
    ''' account has changed. The supplier's bank account name is preferred, and the supplier name is
    ''' used if that is blank. Assigning through the property setter runs the Payee required rule.
    ''' </summary>
    Public Shared Function UpdateSupplierRelatedProperties(target As CashbookLineCR, e As RuleArgs) As Boolean

      If target.RuleState <> ValidationRuleState.OnUpdate AndAlso target.RuleState <> ValidationRuleState.OnFetch Then
        Return True
      End If

      If target.IsProcessed Then
        Return True
      End If

      If (target.IsNew AndAlso String.IsNullOrEmpty(target.Payee)) OrElse
         target.FieldManager.IsFieldDirty(CashbookLine._AccountProperty) Then
        target.Payee = If(String.IsNullOrWhiteSpace(target.SupplierDetails.BankAccountAccountName),
                          target.SupplierDetails.Name,
                          target.SupplierDetails.BankAccountAccountName)
      End If

      Return True

    End Function

    Private Shared Function ValidateSupplier(target As CashbookLineCR, e As RuleArgs) As Boolean

      ' Outside an edit, the supplier bank fields are reloaded unless the line is processed or is
      ' a cheque. On fetch, each stored field is kept unless the supplier has a value for it.
      If target.RuleState <> ValidationRuleState.OnUpdate Then

        ' Update Supplier specific fields
        Call target.LoadProperty(Of String)(CashbookLine._PayeeReferenceProperty, target.SupplierDetails.BankAccountPayeeReference)
        ' A processed line or a cheque keeps its stored bank details untouched.
        If Not target.IsProcessed AndAlso Not target.Cheque Then
          If target.RuleState = ValidationRuleState.OnFetch Then
            ' On fetch, a stored value is replaced only by a non-blank supplier value.
            If Not String.IsNullOrEmpty(target.SupplierDetails.BankAccountAccountNumber) Then
              Call target.LoadProperty(Of String)(CashbookLine._BankAccountAccountNumberProperty, target.SupplierDetails.BankAccountAccountNumber)
            End If
            If Not String.IsNullOrEmpty(target.SupplierDetails.BankAccountBankBranchNumber) Then
              Call target.LoadProperty(Of String)(CashbookLine._BankAccountBankBranchNumberProperty, target.SupplierDetails.BankAccountBankBranchNumber)
            End If
          Else
            ' Outside fetch and edit, the supplier's values are copied as they are, including
            ' blanks.
            Call target.LoadProperty(Of String)(CashbookLine._BankAccountAccountNumberProperty, target.SupplierDetails.BankAccountAccountNumber)
            Call target.LoadProperty(Of String)(CashbookLine._BankAccountBankBranchNumberProperty, target.SupplierDetails.BankAccountBankBranchNumber)
          End If
        End If

        ' EFT Flag is redundant if Supplier has no Bank Account Details
        If String.IsNullOrEmpty(target.BankAccountBankBranchNumber) OrElse String.IsNullOrEmpty(target.BankAccountAccountNumber) Then
          ' EFT is switched off when either the branch or the account number is blank after the
          ' copy.
          Call target.LoadProperty(Of Boolean)(CashbookLine._EFTProperty, False)
        End If

      End If

      If target.IsProcessed Then
        Return True
      End If

      If target.RuleState = ValidationRuleState.OnUpdate Then

        ' Only an edit resets the rate. A base-currency supplier gets 1/SellRate rounded to 8
        ' places (a SellRate of 0.8 would give 1.25), a foreign supplier gets SellRate, and an
        ' unknown currency gets 1.
        If target.CurrencyDetails.IsValid Then
          target.LoadProperty(Of Decimal)(CashbookLine._ExchangeRateProperty, If(target.CurrencyDetails.IsBaseCurrency, Decimal.Round(Decimal.One / target.CurrencyDetails.SellRate, 8, MidpointRounding.AwayFromZero), target.CurrencyDetails.SellRate))
        Else
          target.LoadProperty(Of Decimal)(CashbookLine._ExchangeRateProperty, Decimal.One)
        End If
        ' LoadProperty does not run rules, so the exchange rate's rules are run explicitly.
        target.CheckRules(CashbookLine._ExchangeRateProperty)

      End If

      ' The checks return at the first failure, so only one supplier message shows at a time.
      If Not target.SupplierDetails.IsValid Then
        e.Description = "This supplier does not exist"
        Return False

      ElseIf Not target.SupplierDetails.Active Then
        e.Description = "This supplier is inactive"
        Return False

      ElseIf target.BankAccountDetails IsNot Nothing AndAlso Not target.BankAccountDetails.Currency.IsBaseCurrency AndAlso target.BankAccountDetails.Currency.Id <> target.CurrencyDetails.Id Then

        If target.CurrencyDetails.IsBaseCurrency Then
          e.Description = "This supplier is a local supplier and is not allowed to transact against a foreign bank"
          Return False
        Else
          e.Description = "This supplier is a foreign supplier and is not allowed to transact against foreign bank of another currency"
          Return False
        End If

      ElseIf target.SupplierDetails.WithholdingAmountWithheldMethod = Core.Enumerations.WithholdingAmountWithheldMethod.NoTaxFileNumber AndAlso String.IsNullOrEmpty(target.SupplierDetails.TaxNumber) Then
        e.Description = $"Supplier does not have a Tax Number and may be charged withholding of {target.SupplierDetails.WithholdingAmountWithheldRate}%"
        ' Returns False with warning severity, so the message is shown as a warning rather than an
        ' error.
        e.Severity = RuleSeverity.Warning
        Return False

      End If

      Return True

    End Function

    ''' <summary>
    ''' Payments need the offset discounts to sum to zero or more, and they pass when no offsets are
    ''' loaded. Receipts with loaded offsets need a sum of zero or less. Lines with neither a
    ''' positive payment nor a positive deposit always pass.
    ''' </summary>
    Private Shared Function ValidateDiscountOffsets(target As CashbookLineCR, e As RuleArgs) As Boolean

      If target.Payment > 0 Then

        If (Not target.OffsetsLoaded OrElse target.OffsetLines.Sum(Function(offset) offset.DiscountAmount) >= 0) Then
          Return True
        Else
          e.Description = "Total value of discounts applied to offsets is negative."
          Return False
        End If

      ElseIf target.Deposit > 0 AndAlso target.OffsetsLoaded Then

        If target.OffsetLines.Sum(Function(offset) offset.DiscountAmount) <= 0 Then
          Return True
        Else
          e.Description = "Total value of discounts applied to offsets is positive."
          Return False
        End If

      Else
        Return True
      End If

    End Function

    ''' <summary>
    ''' AndAlso binds tighter than OrElse, so each condition reads (side checked, amount non-zero,
    ''' and (outstanding beyond the amount, or outstanding on the wrong side)) or (both amounts zero
    ''' with outstanding on the wrong side). For a payment, Outstanding is already negated, so any
    ''' positive value fails; for example, Outstanding of 20 on a payment fails.
    ''' </summary>
    Private Shared Function ValidateOutstanding(target As CashbookLineCR, e As RuleArgs) As Boolean

      If e.PropertyName = _PaymentProperty.Name AndAlso target.Payment <> 0 AndAlso
        (-(target.Outstanding + target.WithHoldingAmount + target.VoluntaryAmount + target.DiscountAmount) > target.Payment OrElse -target.Outstanding < 0) OrElse
        (e.PropertyName = _PaymentProperty.Name AndAlso target.Payment = 0 AndAlso target.Deposit = 0 AndAlso target.Outstanding > 0) Then
        e.Description = "This outstanding amount cannot be greater than the amount of the payment"
        Return False
      ElseIf e.PropertyName = _DepositProperty.Name AndAlso target.Deposit <> 0 AndAlso
        (target.Outstanding > target.Deposit + target.WithHoldingAmount + target.VoluntaryAmount + target.DiscountAmount OrElse target.Outstanding < 0) OrElse
        (e.PropertyName = _DepositProperty.Name AndAlso target.Payment = 0 AndAlso target.Deposit = 0 AndAlso target.Outstanding < 0) Then
        e.Description = "This outstanding amount cannot be greater than the amount of the deposit"
        Return False
      End If
      Return True

    End Function

    Private Shared Function WithheldAmountValidated(target As CashbookLineCR, e As RuleArgs) As Boolean

      ' No need to run validation against Posted Transactions
      If target.IsProcessed Then
        Return True
      End If

      ' Reacts to direct edits of the withheld amounts, and only for ByOffset payments, where the
      ' gross is fixed by the offsets.
      If e.PropertyName.Equals(_WithHoldingAmountProperty.Name) OrElse e.PropertyName.Equals(_VoluntaryAmountProperty.Name) Then
        If target.TransactionMethod = Enumerations.TransactionMethod.Payment AndAlso
           target.OffsetMethod = Enumerations.OffsetMethod.ByOffset Then

          ' During an edit, the payment is re-derived as the net of the gross. On other passes
          ' only the check below runs.
          If target.RuleState = ValidationRuleState.OnUpdate Then
            Using target.BypassPropertyChecks
              target.Deposit = 0
              target.Payment = target.TransactionAmount - target.WithHoldingAmount - target.VoluntaryAmount
            End Using
          End If

          ' For example, a gross of 1000 with 700 withheld and 400 voluntary gives a payment of
          ' -100, which fails.
          If target.Payment < 0 Then
            e.Description = "The withholding and voluntary amounts cannot exceed the transaction amount and need to be reduced"
            Return False
          End If

        End If
      End If

      Return True

    End Function

    ''' <summary>
    ''' Runs only during an interactive edit of an unprocessed ByTransaction line whose Payment or
    ''' Deposit changed. A keyed payment is treated as the net amount and grossed up, and a receipt
    ''' or a zero payment clears both withheld amounts.
    ''' </summary>
    Private Shared Function WithheldAmountCalculated(target As CashbookLineCR, e As RuleArgs) As Boolean

      If target.RuleState <> ValidationRuleState.OnUpdate Then
        Return True
      End If
      If target.IsProcessed Then
        Return True
      End If
      If e.PropertyName.Equals(_PaymentProperty.Name) OrElse e.PropertyName.Equals(_DepositProperty.Name) Then
        If target.OffsetMethod = Enumerations.OffsetMethod.ByTransaction Then

          Using target.BypassPropertyChecks
            ' Recalculate Voluntary and Withholding Amounts if Posted Base Amount is less than the Posted Withheld Amounts
            If target.TransactionMethod = Enumerations.TransactionMethod.Payment AndAlso target.Payment > 0 Then

              ' Adds the withholding rate if the supplier's method applies and the voluntary rate
              ' if it is used, both as fractions. The threshold rules are applied afterwards by
              ' the Calculate functions.
              Dim totalTaxRate As Decimal = 0
              If (target.SupplierDetails.WithholdingAmountWithheldMethod = Core.Enumerations.WithholdingAmountWithheldMethod.Always OrElse
            (target.SupplierDetails.WithholdingAmountWithheldMethod = Core.Enumerations.WithholdingAmountWithheldMethod.NoTaxFileNumber AndAlso
             String.IsNullOrEmpty(target.SupplierDetails.TaxNumber))) Then
                totalTaxRate = target.SupplierDetails.WithholdingAmountWithheldRate / 100D
              End If

              If target.SupplierDetails.VoluntaryAmountWithheldUsed Then
                totalTaxRate += target.SupplierDetails.VoluntaryAmountWithheldRate / 100D
              End If

              ' For example, a payment of 850 at 10% plus 5% gives 850/0.85 = 1000.00, so
              ' withholding is 100 and voluntary is 50.
              Dim baseAmountPayment As Decimal = Decimal.Round(target.Payment / (1D - totalTaxRate), target.CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)

              ' These writes are inside the bypass, so they do not set off
              ' WithheldAmountValidated.
              target.WithHoldingAmount = target.CalculateWithholdingAmount(baseAmountPayment)
              target.VoluntaryAmount = target.CalculateVoluntaryAmount(baseAmountPayment)
            Else

              target.WithHoldingAmount = 0
              target.VoluntaryAmount = 0

            End If
          End Using
        End If
      End If
      Return True

    End Function

#End Region

#Region " Constructor(s) "

    ''' <summary>
    ''' Private so that instances come only from the data portal through the factory methods below.
    ''' </summary>
    Private Sub New()
      ' Not Allowed
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Passes the CR line type through to Child_Fetch together with the reader.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CashbookLineCR
      Return DataPortal.FetchChild(Of CashbookLineCR)(edr,
            CashbookTransactionLineType.CR)
    End Function

    Friend Shared Function GetObject(template As ICashbookLine, transactionDate As Date) As CashbookLineCR
      Return DataPortal.CreateChild(Of CashbookLineCR)(template, transactionDate)
    End Function

    Friend Shared Function NewObject() As CashbookLineCR
      Return DataPortal.CreateChild(Of CashbookLineCR)()
    End Function

    Friend Shared Function NewObject(source As ICashbookTransactionLine) As CashbookLineCR
      Return DataPortal.CreateChild(Of CashbookLineCR)(source)
    End Function


#End Region

#Region " Data Access Portal (Shared) "

    ''' <summary>
    ''' Each create path marks the line as a CR line. The plain and source-based creates also make
    ''' it printable before handing over to the base.
    ''' </summary>
    Private Overloads Sub Child_Create()
      LoadProperty(Of CashbookTransactionLineType)(_AccountTypeProperty, CashbookTransactionLineType.CR)
      LoadProperty(Of Boolean)(_PrintableProperty, True)
      MyBase.Child_Create(CType(Nothing, Date?))
    End Sub

    Private Overloads Sub Child_Create(source As ICashbookTransactionLine)
      LoadProperty(Of CashbookTransactionLineType)(_AccountTypeProperty, CashbookTransactionLineType.CR)
      LoadProperty(Of Boolean)(_PrintableProperty, True)
      MyBase.Child_Create(source)
    End Sub

    Private Overloads Sub Child_Create(template As ICashbookLine, transactionDate As Date)
      LoadProperty(Of CashbookTransactionLineType)(_AccountTypeProperty, CashbookTransactionLineType.CR)
      ' The template path sets only the line type before the base copies the template for the
      ' given date.
      MyBase.Child_Create(template, transactionDate)
    End Sub

    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As CashbookTransactionLineType)
      OnFetch(edr, AccountType)
    End Sub

    ''' <summary>
    ''' Inserts and updates share one routine; the overloads without a line pass Nothing for it.
    ''' </summary>
    Private Overloads Sub Child_Insert(ByVal parent As Cashbook, ByVal IsPosted As Boolean)
      OnInsertUpdate(parent, Nothing, IsPosted)
    End Sub

    Private Overloads Sub Child_Insert(ByVal parent As Cashbook, ByVal line As CashbookLine, ByVal IsPosted As Boolean)
      OnInsertUpdate(parent, line, IsPosted)
    End Sub

    Private Overloads Sub Child_Update(ByVal parent As Cashbook, ByVal IsPosted As Boolean)
      OnInsertUpdate(parent, Nothing, IsPosted)
    End Sub

    Private Overloads Sub Child_Update(ByVal parent As Cashbook, ByVal line As CashbookLine, ByVal IsPosted As Boolean)
      OnInsertUpdate(parent, line, IsPosted)
    End Sub

    ''' <summary>
    ''' Both delete overloads ignore the posted flag and the line.
    ''' </summary>
    Private Overloads Sub Child_DeleteSelf(ByVal parent As Cashbook, ByVal IsPosted As Boolean)
      OnDeleteSelf(parent)
    End Sub

    Private Overloads Sub Child_DeleteSelf(ByVal parent As Cashbook, ByVal line As CashbookLine, ByVal IsPosted As Boolean)
      OnDeleteSelf(parent)
    End Sub

#End Region

    Public ReadOnly Property Offsets() As IEnumerable(Of ITransactionOffset) Implements ITransactionLineOffsets.Offsets
      Get
        ' Reads through OffsetLines, so it is empty until the offsets are loaded.
        Return OffsetLines.Cast(Of ITransactionOffset)()
      End Get
    End Property

    Public ReadOnly Property PartyType() As String Implements ITransactionLineOffsets.PartyType
      Get
        Return "Supplier"
      End Get
    End Property

    Public ReadOnly Property AccountCode() As String Implements ITransactionLineOffsets.AccountCode
      Get
        Return Me.SupplierDetails.Code
      End Get
    End Property

    Public ReadOnly Property AccountName() As String Implements ITransactionLineOffsets.AccountName
      Get
        Return Me.SupplierDetails.Name
      End Get
    End Property

    ''' <summary>
    ''' Only ByTransaction lines are auto-allocated. Offsets are taken oldest aging date first, and
    ''' each receives the smaller of its unpaid amount and what is still unallocated, stopping once
    ''' nothing remains. For example, 300 against unpaid amounts of 200 and 250 allocates 200 and
    ''' then 100.
    ''' </summary>
    Private Sub AutomaticallyOffset() Implements ITransactionLineOffsets.AutomaticallyOffset
      If OffsetMethod = OffsetMethod.ByTransaction Then
        For Each offset In Me.Offsets.OrderBy(Function(obj) obj.AgingDate)
          ' OutstandingAmount is re-read each pass and drops as offset amounts grow, which is what
          ' ends the loop.
          If Not OutstandingAmount = 0 Then
            If offset.UnPaid > 0 Then
              offset.Amount += If(OutstandingAmount >= offset.UnPaid, offset.UnPaid, OutstandingAmount)
              If Not offset.Discount = 0 AndAlso Not offset.UnPaid = 0 AndAlso
                 OutstandingAmount >= offset.UnPaid Then
                offset.DiscountAmount += offset.UnPaid
              End If
            End If
          Else
            Exit For
          End If
        Next
      End If
    End Sub

    ''' <summary>
    ''' Unmarks every loaded offset; an unloaded list is left alone.
    ''' </summary>
    Private Sub ClearAllOffsets() Implements ITransactionLineOffsets.ClearAllOffsets
      If OffsetsLoaded Then
        For Each offset In Me.Offsets
          If offset.Process Then
            offset.Process = False
          End If
        Next
      End If
    End Sub

    Private ReadOnly Property IsDiscountingAllowed As Boolean Implements ITransactionLineOffsets.IsDiscountingAllowed
      Get
        Return True
      End Get
    End Property

    Public ReadOnly Property OffsetAmount() As Decimal Implements ITransactionLineOffsets.OffsetAmount
      Get
        Return OffsetLines.Sum(Function(obj) obj.Amount)
      End Get
    End Property

    Public ReadOnly Property OffsetDiscount() As Decimal Implements ITransactionLineOffsets.OffsetDiscount
      Get
        Return OffsetLines.Sum(Function(obj) obj.DiscountAmount)
      End Get
    End Property

    Public ReadOnly Property OffsetMethod() As OffsetMethod Implements ITransactionLineOffsets.OffsetMethod
      Get
        ' The root transaction sets the method for all its lines. A detached line behaves as
        ' ByOffset.
        If Parent IsNot Nothing AndAlso CType(MyBase.Parent, ICashbookTransactionLineList).RootParent IsNot Nothing Then
          Return CType(MyBase.Parent, ICashbookTransactionLineList).RootParent.OffsetMethod
        Else
          Return OffsetMethod.ByOffset
        End If
      End Get
    End Property

    Public ReadOnly Property OffsetTotal() As Decimal Implements ITransactionLineOffsets.OffsetTotal
      Get
        Return OffsetAmount + OffsetDiscount
      End Get
    End Property

    Public ReadOnly Property OutstandingAmount() As Decimal Implements ITransactionLineOffsets.OutstandingAmount
      Get
        ' Receipt offsets sum negative, so adding them reduces the remainder. For example, a
        ' deposit of 100 with offsets summing to -60 leaves 40.
        If TransactionMethod = Enumerations.TransactionMethod.Payment Then
          Return CType(Me, ITransactionLineOffsets).TransactionAmount - CType(Me, ITransactionLineOffsets).OffsetAmount
        Else
          Return CType(Me, ITransactionLineOffsets).TransactionAmount + CType(Me, ITransactionLineOffsets).OffsetAmount
        End If
      End Get
    End Property

    Public ReadOnly Property OutstandingDiscount() As Decimal Implements ITransactionLineOffsets.OutstandingDiscount
      Get
        ' Under ByOffset the discount is the offsets' own discount, so nothing is left over.
        If OffsetMethod = Enumerations.OffsetMethod.ByOffset Then
          Return 0
        Else
          Return CType(Me, ITransactionLineOffsets).TransactionDiscount - Math.Abs(CType(Me, ITransactionLineOffsets).OffsetDiscount)
        End If
      End Get
    End Property

    Public ReadOnly Property OutstandingTotal() As Decimal Implements ITransactionLineOffsets.OutstandingTotal
      Get
        Return CType(Me, ITransactionLineOffsets).OutstandingAmount + CType(Me, ITransactionLineOffsets).OutstandingDiscount
      End Get
    End Property


    ''' <summary>
    ''' Clears the marks first and then marks every offset, so afterwards all loaded offsets are
    ''' marked for processing.
    ''' </summary>
    Private Sub ProcessAllOffsets() Implements ITransactionLineOffsets.ProcessAllOffsets
      If OffsetsLoaded Then
        CType(Me, ITransactionLineOffsets).ClearAllOffsets()
        For Each offset In Me.Offsets
          If Not offset.Process Then
            offset.Process = True
          End If
        Next
      End If
    End Sub

    Public ReadOnly Property TransactionReference As String Implements ITransactionLineOffsets.TransactionReference
      Get
        Return Reference
      End Get
    End Property

    Private Sub ReloadOffsets() Implements ITransactionLineOffsets.ReloadOffsets
      If OffsetsLoaded Then
        ' Fetches a new list for the current supplier and date, dropping any unsaved selection;
        ' nothing happens if the offsets are not loaded.
        LoadProperty(Of CashbookLineOffsetList)(_OffsetLinesProperty, CashbookLineOffsetList.GetList(Id, Account, Enumerations.PartyType.Supplier, Me.TransactionDate))
      End If
    End Sub

    Public ReadOnly Property TransactionAmount() As Decimal Implements ITransactionLineOffsets.TransactionAmount
      Get
        ' ByOffset uses the size of the offset total. ByTransaction uses the gross: the keyed
        ' amount plus what is withheld, for example 850 + 100 + 50 = 1000.
        If OffsetMethod = Enumerations.OffsetMethod.ByOffset Then
          Return Math.Abs(OffsetAmount)
        Else
          If TransactionMethod = Enumerations.TransactionMethod.Deposit Then
            Return Deposit + WithHoldingAmount + VoluntaryAmount
          Else
            Return Payment + WithHoldingAmount + VoluntaryAmount
          End If
        End If
      End Get
    End Property

    Private ReadOnly Property ITransactionLineOffsets_TransactionDate As Date Implements ITransactionLineOffsets.TransactionDate
      Get
        Return Me.TransactionDate
      End Get
    End Property

    Public ReadOnly Property TransactionDiscount() As Decimal Implements ITransactionLineOffsets.TransactionDiscount
      Get
        ' Under ByOffset this is the size of the offset discount total; otherwise it is the keyed
        ' discount.
        If OffsetMethod = Enumerations.OffsetMethod.ByOffset Then
          Return Math.Abs(OffsetDiscount)
        Else
          Return DiscountAmount
        End If
      End Get
    End Property

    Public ReadOnly Property TransactionMethod() As TransactionMethod Implements ITransactionLineOffsets.TransactionMethod
      Get
        ' ByTransaction is a deposit only while Deposit is positive, so both amounts at zero count
        ' as a payment. ByOffset follows the sign of the offset total, and zero also counts as a
        ' payment.
        If Me.OffsetMethod = Enumerations.OffsetMethod.ByTransaction Then
          If Deposit > 0 Then
            Return Enumerations.TransactionMethod.Deposit
          Else
            Return Enumerations.TransactionMethod.Payment
          End If
        Else
          If OffsetAmount >= 0 Then
            Return Enumerations.TransactionMethod.Payment
          Else
            Return Enumerations.TransactionMethod.Deposit
          End If
        End If
      End Get
    End Property

    Public ReadOnly Property TransactionMethodDescription As String Implements ITransactionLineOffsets.TransactionMethodDescription
      Get
        Return Me.TransactionMethod.ToString("g")
      End Get
    End Property

    Public ReadOnly Property TransactionTotal() As Decimal Implements ITransactionLineOffsets.TransactionTotal
      Get
        Return TransactionAmount + TransactionDiscount
      End Get
    End Property

    Public Overrides ReadOnly Property TransactionType As TransactionType Implements ITransactionLineOffsets.TransactionType
      Get
        ' A deposit maps to Receipt; everything else maps to Payment, which then selects the
        ' posting columns and the outstanding sign.
        If Me.TransactionMethod = Enumerations.TransactionMethod.Deposit Then
          Return Core.Enumerations.TransactionType.Receipt
        Else
          Return Core.Enumerations.TransactionType.Payment
        End If
      End Get
    End Property

    Public ReadOnly Property TransactionTypeDescription As String Implements ITransactionLineOffsets.TransactionTypeDescription
      Get
        Return Me.TransactionType.ToString.ToFriendlyName
      End Get
    End Property

    Public Overrides ReadOnly Property CurrencyDetails() As CurrencyDetailInfo Implements ITransactionLineOffsets.CurrencyDetails
      Get
        ' The line's currency is that of the supplier's group, so changing the supplier can change
        ' the currency.
        Return Me.SupplierDetails.Group.Currency
      End Get
    End Property

    Private ReadOnly Property ITransactionLineOffsets_BaseCurrencyDetails As CurrencyDetailInfo Implements ITransactionLineOffsets.BaseCurrencyDetails
      Get
        Return Me.BaseCurrencyDetails
      End Get
    End Property

    Public ReadOnly Property OffsetsValid() As Boolean Implements ITransactionLineOffsets.OffsetsValid
      Get
        Return Me.OffsetLines.IsValid
      End Get
    End Property

    Private Property IForeignExchange_ExchangeRateIsFixed As Boolean Implements IForeignExchange.ExchangeRateIsFixed
      Get
        Return Me.ExchangeRateIsFixed
      End Get
      Set(value As Boolean)
        Me.ExchangeRateIsFixed = value
      End Set
    End Property

    Private Property IForeignExchange_ExchangeRate As Decimal Implements IForeignExchange.ExchangeRate
      Get
        Return Me.ExchangeRate
      End Get
      Set(value As Decimal)
        Me.ExchangeRate = value
      End Set
    End Property

    Private ReadOnly Property ForeignExchangeCurrencyDetails As CurrencyDetailInfo Implements IForeignExchange.CurrencyDetails
      Get
        ' A base-currency bank converts in the supplier's currency; a foreign bank converts in its
        ' own.
        If Me.BankAccountDetails.Currency.IsBaseCurrency Then
          Return Me.CurrencyDetails
        Else
          Return Me.BankAccountDetails.Currency
        End If
      End Get
    End Property

    Private ReadOnly Property IForeignExchange_UseForeignExchange As Boolean Implements IForeignExchange.UseForeignExchange
      Get
        Return UseForeignExchange
      End Get
    End Property

    Private ReadOnly Property CurrencyDetailsInverted As Boolean Implements IForeignExchange.CurrencyDetailsInverted
      Get
        ' True only when a foreign-currency bank is used with a base-currency supplier.
        Return Not Me.BankAccountDetails.Currency.IsBaseCurrency AndAlso Me.CurrencyDetails.IsBaseCurrency
      End Get
    End Property


  End Class

End Namespace
