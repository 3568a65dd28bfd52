' Represents a cashbook line posted against a general ledger account, built on CashbookLine and
' implementing IForeignExchange. Account and currency details come from the shared
' DetailInfoCache, and a line currency differs from base only when the account is itself a bank.
' The Add*Postings methods fill caller-supplied lists with general ledger, bank and tax postings,
' using base or real amounts and the parent cashbook's defaults and numbering. Validation rules
' check the account and then default the payee, tax code and exchange rate, while a processed
' parent cashbook locks every property and makes the rules pass. Creation and fetch go through the
' CSLA DataPortal child methods, which stamp the GL line type before running the base logic.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction

Namespace Cashbook.Transaction

  ''' <summary>
  ''' This class represents a cashbook general ledger transaction line
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class CashbookLineGL
    Inherits CashbookLine
    Implements IForeignExchange

    ''' <summary>
    ''' A structure defining the account to which the line is posted
    ''' </summary>
    Public ReadOnly Property AccountDetails() As GeneralLedger.AccountDetailInfo
      Get
        ' Looks up the account by its id in the shared cache on every access, so callers that read
        ' it several times repeat the lookup.
        Return Core.DetailInfoCache.GetCache().GetObject(Of GeneralLedger.AccountDetailInfo)(Account)
      End Get
    End Property

    ''' <summary>
    ''' A structure defining the transaction currency
    ''' </summary>
    Public Overrides ReadOnly Property CurrencyDetails() As Common.CurrencyDetailInfo
      Get
        ' The line currency follows the posted account: a bank account brings its own currency,
        ' and any other account uses the base currency. So a line posted to a plain expense
        ' account is always in base currency, whatever the cashbook bank's currency is.
        Dim bankCurrency As Common.CurrencyDetailInfo

        If AccountDetails.AccountType.IsBank Then
          bankCurrency = Core.DetailInfoCache.GetCache().GetObject(Of GeneralLedger.BankAccountDetailInfo)(Account).Currency
        Else
          bankCurrency = BaseCurrencyDetails
        End If

        Return bankCurrency
      End Get
    End Property

#Region " Foreign Exchange Calculations "

    ' Get the current difference between the generated bank in one currency
    ' and the base currrency bank posting
    Friend ReadOnly Property LineBankVariation() As Decimal
      Get
        ' Non-zero only when the posted account is a foreign-currency bank. It compares the stored
        ' base amount net of tax with the real amount net of tax converted at the account's rate
        ' and rounded to base decimals. For a receipt with BaseDeposit 112, BaseTax 10,
        ' RealDeposit 220, RealTax 20 and rate 2, the result is 102 - Round(200 / 2) = 2.
        If Not CurrencyDetails.IsBaseCurrency AndAlso AccountDetails.AccountType.IsBank Then
          Dim Details As GeneralLedger.BankAccountDetailInfo = GeneralLedger.BankAccountDetailInfo.GetObject(Account)

          If TransactionType = TransactionType.Receipt Then
            Return _
              BaseDeposit - _
              BaseTax - _
              Decimal.Round( _
                (RealDeposit - RealTax) / _
                Details.ExchangeRate, _
                BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
          Else
            ' Payments use the same comparison with both sides negated. For BasePayment 98,
            ' BaseTax 0, RealPayment 200 and rate 2, the result is -98 - Round(-100) = 2.
            Return _
              -(BasePayment - _
              BaseTax) - _
              Decimal.Round( _
                -(RealPayment - RealTax) / _
                Details.ExchangeRate, _
                BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
          End If
        Else
          Return 0
        End If
      End Get
    End Property

#End Region

#Region " Add Postings "

    Protected Overrides Function GetClonedForeignExchangeObject() As ForeignExchange
      ' Builds the foreign exchange object from this line, which supplies its rate and currency
      ' through the IForeignExchange members below.
      Return ForeignExchange.GetObject(Me)
    End Function

    ''' <summary>
    ''' Adds the bank-side automatic posting and its gain or loss, then the tax control posting,
    ''' then the line's own posting to the account and its own gain or loss. Bank and tax postings
    ''' go to AutoPostings, and the account posting goes to Postings.
    ''' </summary>
    Protected Friend Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As System.Collections.Generic.List(Of IPostGLTransactionLine))
      ' The root cashbook supplies the transaction number, transaction type and defaults. The cast
      ' assumes Parent is a cashbook line list.
      Dim AutoParent As ICashbookTransaction = CType(Parent, ICashbookTransactionLineList).RootParent
      Dim BankDetails As GeneralLedger.BankAccountDetailInfo
      Dim TaxAcc As Integer

      ' Add the automatic postings for each line
      BankDetails = Me.BankAccountDetails
      ' Receipts put BaseTotal in the first amount argument and payments put it in the second.
      ' This is the reverse of the account posting further down, so each pair of postings lands on
      ' opposite sides.
      AutoPostings.Add( _
            GLPosting.NewObject( _
            BankDetails.Account.Id, _
            If(TransactionType = TransactionType.Payment, Decimal.Zero, BaseTotal), _
            If(TransactionType = TransactionType.Receipt, Decimal.Zero, BaseTotal), _
            "AUTOPOSTING", _
            AutoParent.TransactionNumber, _
            "", _
            TransactionDate, _
            AutoParent.TransactionType, _
            Project))

      ' Posts the bank's variation to the bank currency's realised gain or loss accounts, against
      ' the bank account.
      AutoPostings.AddControlGainLossAutomaticPostings(BankDetails.Account.Id, BankDetails.Currency.RealisedGainAccount.Id, _
        BankDetails.Currency.RealisedLossAccount.Id, _
        AutoParent.TransactionType, _
        BankVariation, _
        TransactionDate, _
        "AUTOPOSTING", _
        AutoParent.TransactionNumber, _
        "", _
        Project)

      BankDetails = Nothing


      ' Find the required tax account
      TaxAcc = If(TransactionType = TransactionType.Payment, AutoParent.Defaults.CB.TaxOnPaymentControl.Id, AutoParent.Defaults.CB.TaxOnReceiptControl.Id)

      ' Reversal swaps the tax control: a reversed receipt uses the payment control and a reversed
      ' payment uses the receipt control. Without Reversal, payments use TaxOnPaymentControl and
      ' receipts use TaxOnReceiptControl.
      If TransactionType = TransactionType.Receipt AndAlso TaxMethod = CashbookTaxMethod.Reversal Then
        TaxAcc = AutoParent.Defaults.CB.TaxOnPaymentControl.Id
      Else
        If TransactionType = TransactionType.Payment AndAlso TaxMethod = CashbookTaxMethod.Reversal Then
          TaxAcc = AutoParent.Defaults.CB.TaxOnReceiptControl.Id
        End If
      End If

      ' Add the automatic postings for each line
      AutoPostings.Add(GLPosting.NewObject(TaxAcc, _
          If(TransactionType = TransactionType.Payment, BaseTax, Decimal.Zero), _
          If(TransactionType = TransactionType.Receipt, BaseTax, Decimal.Zero), _
          "AUTOPOSTING", AutoParent.TransactionNumber, "", TransactionDate, _
          TransactionType.Cashbook, Project))

      ' Add the transaction postings for each line
      Dim CurrDetails As Common.CurrencyDetailInfo = Me.CurrencyDetails
      ' The account receives the amount net of tax (BasePayment - BaseTax or BaseDeposit -
      ' BaseTax), because the tax part was posted to the control account above.
      Postings.Add( _
          GLPosting.NewObject( _
            Account, _
            If(TransactionType = TransactionType.Payment, BasePayment - BaseTax, Decimal.Zero), _
            If(TransactionType = TransactionType.Receipt, BaseDeposit - BaseTax, Decimal.Zero), _
            Description, _
            Reference, _
            AutoParent.TransactionNumber, _
            TransactionDate, _
            TransactionType, _
            Project))

      ' Uses LineBankVariation and the line currency's realised accounts. This is non-zero only
      ' when the account is a foreign bank, and it is kept apart from the cashbook bank's own
      ' variation.
      AutoPostings.AddControlGainLossAutomaticPostings(Account, _
        CurrDetails.RealisedGainAccount.Id, _
        CurrDetails.RealisedLossAccount.Id, _
        AutoParent.TransactionType, _
        LineBankVariation, _
        TransactionDate, _
        "AUTOPOSTING", _
        AutoParent.TransactionNumber, _
        "", _
        Project)

      CurrDetails = Nothing
    End Sub

    ''' <summary>
    ''' Adds one bank posting for the cashbook bank and, when the posted account is a bank or credit
    ''' card, a mirror posting for that account.
    ''' </summary>
    Protected Friend Overrides Sub AddBankPostings(ByVal Postings As System.Collections.Generic.List(Of IPostBKTransactionLine))
      Dim AutoParent As ICashbookTransaction = CType(Parent, ICashbookTransactionLineList).RootParent

      ' Add the source transaction line
      If BankAccountDetails.Currency.IsBaseCurrency Then
        ' A base-currency cashbook bank is posted in base amounts. A foreign bank is posted in
        ' real amounts in the else branch, so the bank ledger stays in the bank's currency.
        Postings.Add( _
          BKPosting.NewObject( _
            BankAccountDetails.Id, _
            Id, _
            AutoParent.Id, _
            AutoParent.TransactionType, _
            If(TransactionType = TransactionType.Payment, BasePayment, Decimal.Zero), _
            If(TransactionType = TransactionType.Receipt, BaseDeposit, Decimal.Zero), _
            Payee, _
            Reference, _
            GroupReference, _
            TransactionDate, _
            TransactionType, _
            [Presented]))
      Else
        Postings.Add( _
          BKPosting.NewObject( _
            BankAccountDetails.Id, _
            Id, _
            AutoParent.Id, _
            AutoParent.TransactionType, _
            If(TransactionType = TransactionType.Payment, RealPayment, Decimal.Zero), _
            If(TransactionType = TransactionType.Receipt, RealDeposit, Decimal.Zero), _
            Payee, _
            Reference, _
            GroupReference, _
            TransactionDate, _
            TransactionType, _
            [Presented]))
      End If


      ' Add the destination transaction line
      ' [Only if the account is a bank or a CC]
      If AccountDetails.AccountType.IsBank OrElse _
          AccountDetails.AccountType.IsCreditCard Then

        ' For a credit card the currency test is not consulted, and it always takes the
        ' base-amount branch.
        Dim TxDetails As GeneralLedger.BankAccountDetailInfo = GeneralLedger.BankAccountDetailInfo.GetObject(Account)
        If AccountDetails.AccountType.IsCreditCard OrElse _
            (AccountDetails.AccountType.IsBank AndAlso TxDetails.Currency.IsBaseCurrency) Then

          ' The amount slots are swapped compared with the source posting (receipt amount first),
          ' so the destination mirrors the cashbook bank. Amounts are net of tax, and any type
          ' other than Payment is recorded as Receipt.
          Postings.Add( _
          BKPosting.NewObject( _
            Account, _
            Id, _
            AutoParent.Id, _
            AutoParent.TransactionType, _
            If(TransactionType = TransactionType.Receipt, BaseDeposit - BaseTax, Decimal.Zero), _
            If(TransactionType = TransactionType.Payment, BasePayment - BaseTax, Decimal.Zero), _
            Payee, _
            Reference, _
            GroupReference, _
            TransactionDate, _
            If(TransactionType = TransactionType.Payment, TransactionType.Payment, TransactionType.Receipt), _
            [Presented]))

        ElseIf AccountDetails.AccountType.IsBank AndAlso Not TxDetails.Currency.IsBaseCurrency Then

          ' A foreign-currency destination bank gets real amounts net of real tax, so its ledger
          ' stays in its own currency.
          Postings.Add( _
            BKPosting.NewObject( _
              Account, _
              Id, _
              AutoParent.Id, _
              AutoParent.TransactionType, _
              If(TransactionType = TransactionType.Receipt, RealDeposit - RealTax, Decimal.Zero), _
              If(TransactionType = TransactionType.Payment, RealPayment - RealTax, Decimal.Zero), _
              Payee, _
              Reference, _
              GroupReference, _
              TransactionDate, _
              If(TransactionType = TransactionType.Payment, TransactionType.Payment, TransactionType.Receipt), _
              [Presented]))

        End If

      End If

    End Sub

    ''' <summary>
    ''' Adds the base class tax postings first, then one account-level posting per tax detail in the
    ''' tax result.
    ''' </summary>
    Protected Friend Overrides Sub AddTaxPostings(ByVal Postings As System.Collections.Generic.List(Of IPostTaxTransactionLine))
      MyBase.AddTaxPostings(Postings)
      Dim AutoParent As ICashbookTransaction = CType(Parent, ICashbookTransactionLineList).RootParent
      Dim NegateMe As Integer
      Dim MyTransactionType As TransactionType

      ' Get a factor to change the sign of the tax details i.e. CN
      NegateMe = If(TransactionType = TransactionType.Receipt, -1, 1)

      MyTransactionType = TransactionType

      ' Reversal reports the opposite transaction type, matching the control account swap in
      ' AddGeneralLedgerPostings.
      If TransactionType = TransactionType.Receipt AndAlso TaxMethod = CashbookTaxMethod.Reversal Then
        ' Use the opposite tax method
        MyTransactionType = Enumerations.TransactionType.Payment
      Else
        If TransactionType = TransactionType.Payment AndAlso TaxMethod = CashbookTaxMethod.Reversal Then
          MyTransactionType = Enumerations.TransactionType.Receipt
        End If
      End If

      ' Add each line of tax detail
      For Each TxDetail As TaxEngine.TaxDetail In vTaxResult.TaxList
        Postings.Add( _
           TaxPosting.NewAccountObject( _
               TxDetail.TaxCodeId, _
               Account, _
               TransactionType.Cashbook, _
               AutoParent.TransactionId, _
               Id, _
               LineNo, _
               (BasePayment - BaseDeposit) - (NegateMe * TxDetail.TaxAmount), _
               NegateMe * TxDetail.TaxableAmount, _
               NegateMe * TxDetail.TaxAmount, _
               Description, _
               AutoParent.TransactionNumber, _
               Reference, _
               TransactionDate, _
               MyTransactionType))
      Next
    End Sub

    ''' <summary>
    ''' Adds one cash tax posting for the whole line after the base class postings, with the same
    ''' Reversal type swap as AddTaxPostings.
    ''' </summary>
    Protected Friend Overrides Sub AddCashTaxPostings(ByVal Postings As System.Collections.Generic.List(Of IPostTaxTransactionLine))
      MyBase.AddCashTaxPostings(Postings)
      Dim AutoParent As ICashbookTransaction = CType(Parent, ICashbookTransactionLineList).RootParent
      Dim MyTransactionType As TransactionType

      MyTransactionType = TransactionType

      If TransactionType = TransactionType.Receipt AndAlso TaxMethod = CashbookTaxMethod.Reversal Then
        ' Use the opposite tax method
        MyTransactionType = Enumerations.TransactionType.Payment
      Else
        If TransactionType = TransactionType.Payment AndAlso TaxMethod = CashbookTaxMethod.Reversal Then
          MyTransactionType = Enumerations.TransactionType.Receipt
        End If
      End If

      ' Add the cash tax posting
      Postings.Add( _
        TaxPosting.NewCashObject( _
          AutoParent.Id, _
          AutoParent.Id, _
          TransactionType.Cashbook, _
          Id, _
          LineNo, _
          BasePayment - BaseDeposit, _
          Description, _
          AutoParent.TransactionNumber, _
          Reference, _
          TransactionDate, _
          MyTransactionType))

    End Sub

#End Region

    ''' <summary>
    ''' A processed cashbook makes every property read-only. Some properties are fixed regardless of
    ''' the base class answer, and all others are left to the base class.
    ''' </summary>
    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      Dim pCurrentCashbook As ICashbookTransaction

      ' With no parent list the root is Nothing, and the null-conditional test on the next step
      ' yields Nothing, which If treats as False, so the line stays editable.
      pCurrentCashbook = TryCast(Parent, ICashbookTransactionLineList)?.RootParent

      ' If the current Cashbook Is exported(Processed), then not possible To edit anything.
      If pCurrentCashbook?.IsProcessed Then
        Return False
      End If

      ' The line type is locked once a valid, active account is chosen.
      If propertyName.Equals(_AccountTypeProperty.Name) Then
        If AccountDetails.IsValid AndAlso _
          AccountDetails.IsActive Then

          Return False
        End If
      ElseIf propertyName.Equals(_DiscountAmountProperty.Name) Then
        Return False
      ElseIf propertyName.Equals(_SettlementDiscountProperty.Name) Then
        Return False
      ElseIf propertyName.Equals(_WithHoldingAmountProperty.Name) Then
        Return False
      ElseIf propertyName.Equals(_VoluntaryAmountProperty.Name) Then
        Return False
      ElseIf propertyName.Equals(_TaxMethodProperty.Name) Then
        Return True
      ElseIf propertyName.Equals(_AnalysisCodeProperty.Name) Then
        Return True
      End If

      Return MyBase.CanWriteProperty(propertyName)
    End Function

#Region " Business Rules "

    ''' <summary>
    ''' CSLA runs lower priorities first. TaxCodeRequired (-1) runs first, and on Account the order
    ''' is ValidateAccount (0), then the payee and tax code defaults (1), then the exchange rate
    ''' (2). The exchange rate is also refreshed when Payment or Deposit changes.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(Of CashbookLineGL)(AddressOf ProjectRequired, _ProjectProperty)
      ValidationRules.AddRule(Of CashbookLineGL)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)
      ValidationRules.AddRule(Of CashbookLineGL)(AddressOf ValidateAccount, _AccountProperty, 0)
      ValidationRules.AddRule(Of CashbookLineGL)(AddressOf UpdateGLRelatedProperties, _AccountProperty, 1)
      ValidationRules.AddRule(Of CashbookLineGL)(AddressOf Csla.Validation.CommonRules.StringRequired, _ReferenceProperty)
      ValidationRules.AddRule(Of CashbookLineGL)(AddressOf Csla.Validation.CommonRules.StringRequired, _PayeeProperty)
      ValidationRules.AddRule(Of CashbookLineGL)(AddressOf UpdateBuySellRate, _AccountProperty, 2)
      ValidationRules.AddRule(Of CashbookLineGL)(AddressOf UpdateBuySellRate, _PaymentProperty, 2)
      ValidationRules.AddRule(Of CashbookLineGL)(AddressOf UpdateBuySellRate, _DepositProperty, 2)
      ValidationRules.AddRule(Of CashbookLineGL)(AddressOf TaxCodeRequired, _TaxCodeProperty, -1)
    End Sub

    ' Ensures that forced tax codes are enforced
    Private Shared Function TaxCodeRequired(ByVal target As CashbookLineGL, ByVal e As Csla.Validation.RuleArgs) As Boolean
      ' DirectCast assumes the parent is a cashbook line list. Once the root is processed, the tax
      ' code is no longer checked.
      If target.Parent IsNot Nothing AndAlso DirectCast(target.Parent, ICashbookTransactionLineList).RootParent.IsProcessed Then
        Return True
      Else
        Return Validation.CommonRules.ValidTaxCode(target, e)
      End If
    End Function

    ' Ensures that forced projects are enforced
    Private Shared Function ProjectRequired(ByVal target As CashbookLineGL, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then
        Return True
      Else
        ' Enforced only when the cashbook defaults force a project at line level. A project id of
        ' 0 counts as missing.
        If target.Parent IsNot Nothing AndAlso _
         CType(target.Parent, ICashbookTransactionLineList).RootParent IsNot Nothing Then

          Dim Defaults As DefaultInfo = DirectCast(target.Parent, ICashbookTransactionLineList).RootParent.Defaults.CB
          If Defaults.ForceProject AndAlso _
             Defaults.ProjectLevel = TransactionLevelMethod.ByLine Then

            ' Format the error message
            e.Description = "A project is required"

            ' Force the project
            Return target.Project <> 0
          End If
        End If
        Return True
      End If
    End Function

    ' Ensures that forced analysis code are enforced
    Private Shared Function AnalysisCodeRequired(ByVal target As CashbookLineGL, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then
        Return True
      Else
        ' Mirrors ProjectRequired: an analysis code of 0 fails only when the defaults force
        ' analysis codes by line.
        If target.Parent IsNot Nothing AndAlso _
         CType(target.Parent, ICashbookTransactionLineList).RootParent IsNot Nothing Then

          Dim Defaults As DefaultInfo = DirectCast(target.Parent, ICashbookTransactionLineList).RootParent.Defaults.CB
          If Defaults.ForceAnalysisCode AndAlso Defaults.AnalysisCodeLevel = TransactionLevelMethod.ByLine Then

            ' Format the error message
            e.Description = "An analysis code is required"

            ' Force the analysis code
            Return target.AnalysisCode <> 0
          End If
        End If
        Return True
      End If
    End Function

    ' Updates the payee and tax code based on the 'account' change
    Public Shared Function UpdateGLRelatedProperties(ByVal target As CashbookLineGL, ByVal e As Csla.Validation.RuleArgs) As Boolean

      ' Does nothing unless RuleState is None, the same gate that UpdateBuySellRate uses before it
      ' changes properties.
      If target.RuleState <> Validation.ValidationRuleState.None Then
        Return True
      End If

      If target.IsProcessed Then
        Return True
      Else
        ' New Object delegate
        If (target.IsNew AndAlso String.IsNullOrEmpty(target.Payee)) OrElse target.FieldManager.IsFieldDirty(_AccountProperty) Then
          ' (and if the payee isn't entered)
          If target.AccountDetails.Description.Length > 50 Then
            target.Payee = target.AccountDetails.Description.Substring(0, 50)
          Else
            target.Payee = target.AccountDetails.Description
          End If

          ' Set the default taxcode otherwise use the account default tax code
          If target.AccountDetails.TaxCodeId = 0 AndAlso target.Parent IsNot Nothing Then
            target.TaxCode = DirectCast(target.Parent, ICashbookTransactionLineList).RootParent.Defaults.GL.TaxableTaxCode
          Else
            target.TaxCode = target.AccountDetails.TaxCodeId
          End If

        End If
        Return True
      End If
    End Function

    ' Updates the bank exchange rate 
    Private Shared Function UpdateBuySellRate(ByVal target As CashbookLineGL, ByVal e As Csla.Validation.RuleArgs) As Boolean

      ' Receipts use sell rates and payments use buy rates. With a base-currency bank, the rate is
      ' the inverse of the line currency's rate, rounded to 8 places (SellRate 0.8 gives 1.25).
      ' With a foreign bank, the bank currency's rate is used directly.
      If target.IsProcessed Then
        Return True
      Else
        ' Check if the run state is equal to none
        If target.RuleState = Validation.ValidationRuleState.None Then

          ' Ensure that the currency details and bank account details are present
          If target.CurrencyDetails.IsValid AndAlso _
             target.BankAccountDetails IsNot Nothing AndAlso _
             target.BankAccountDetails.Currency.IsValid Then

            ' Check the transaction type
            If target.TransactionType = TransactionType.Receipt Then

              ' LoadProperty sets the value without triggering CSLA rules, which is why CheckRules
              ' is called explicitly on the exchange rate afterwards.
              target.LoadProperty(Of Decimal)( _
                _ExchangeRateProperty, _
                If(target.BankAccountDetails.Currency.IsBaseCurrency, _
                  Decimal.Round(1 / target.CurrencyDetails.SellRate, 8, MidpointRounding.AwayFromZero), _
                  target.BankAccountDetails.Currency.SellRate))

            Else

              target.LoadProperty(Of Decimal)( _
                _ExchangeRateProperty, _
                If(target.BankAccountDetails.Currency.IsBaseCurrency, _
                   Decimal.Round(1 / target.CurrencyDetails.BuyRate, 8, MidpointRounding.AwayFromZero), _
                   target.BankAccountDetails.Currency.BuyRate))

            End If
          Else

            ' When the line currency or the bank currency is invalid, or there is no bank, the
            ' rate falls back to 1.
            target.LoadProperty(Of Decimal)(_ExchangeRateProperty, 1D)

          End If

          ' Update the business rules
          target.CheckRules(_ExchangeRateProperty)
        End If
        Return True
      End If
    End Function

    ''' <summary>
    ''' The checks run in order and the first failure sets the message: the account must exist, be
    ''' active and allow sales or purchases.
    ''' </summary>
    Private Shared Function ValidateAccount(ByVal target As CashbookLineGL, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then
        Return True
      Else
        If Not target.AccountDetails.IsValid Then
          e.Description = "This account does not exist"
          Return False
        ElseIf Not target.AccountDetails.IsActive Then
          e.Description = "This account is inactive"
          Return False
        ElseIf Not target.AccountDetails.AllowSales AndAlso Not target.AccountDetails.AllowPurchases Then
          e.Description = "This account is not flagged for transactions"
          Return False
        ElseIf target.BankAccountDetails IsNot Nothing AndAlso _
           Not target.BankAccountDetails.Currency.IsBaseCurrency AndAlso _
           target.BankAccountDetails.Currency.Id <> target.CurrencyDetails.Id AndAlso _
           Not target.CurrencyDetails.IsBaseCurrency Then

          e.Description = "This account is a foreign bank of a different currency to the cashbook bank and is not allowed"
          Return False
        Else
          Return True
        End If
      End If
    End Function

#End Region

#Region "Constructors"
    ''' <summary>
    ''' The constructor is private, so new lines come only from the factory methods through the
    ''' DataPortal.
    ''' </summary>
    Private Sub New()
      MyBase.New()
    End Sub
#End Region

#Region  "Factory Methods"

    ' Used to fetch an existing cashbook line (through the parent header)
    Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader) As CashbookLineGL
      ' Fetches a line from a reader positioned by the parent header, passing the GL line type on
      ' to Child_Fetch.
      Return DataPortal.FetchChild(Of CashbookLineGL)( _
        edr, _
        Enumerations.CashbookTransactionLineType.GL)
    End Function

    Friend Shared Function GetObject(ByVal template As ICashbookLine, ByVal transactionDate As Date) As CashbookLineGL
      ' Creates a line from a template line and a date, routed to the matching Child_Create
      ' overload.
      Return DataPortal.CreateChild(Of CashbookLineGL)( _
        template, _
        transactionDate)
    End Function

    ' Used to insert a new cashbook line
    Friend Shared Function NewObject() As CashbookLineGL
      Return DataPortal.CreateChild(Of CashbookLineGL)

      ' [A child object should never be used to insert or update itself]
    End Function

    Friend Shared Function NewObject(ByVal source As ICashbookTransactionLine) As CashbookLineGL
      Return DataPortal.CreateChild(Of CashbookLineGL)(source)

      ' [A child object should never be used to insert or update itself]
    End Function

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Each Child_Create overload sets the line type to GL first and then runs the base
    ''' initialisation with the same arguments.
    ''' </summary>
    Private Overloads Sub Child_Create()
      LoadProperty( _AccountTypeProperty, Enumerations.CashbookTransactionLineType.GL)
      MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Create(ByVal source As ICashbookTransactionLine)
      LoadProperty( _AccountTypeProperty, Enumerations.CashbookTransactionLineType.GL)
      MyBase.Child_Create(source)
    End Sub

    Private Overloads Sub Child_Create(ByVal template As ICashbookLine, ByVal transactionDate As Date)
      LoadProperty( _AccountTypeProperty, Enumerations.CashbookTransactionLineType.GL)
      MyBase.Child_Create(template, transactionDate)
    End Sub

#Region "Fetch"

    Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader, ByVal AccountType As Enumerations.CashbookTransactionLineType)
      OnFetch(edr, AccountType)
    End Sub

#End Region

#Region "Insert"

    ' Called when inserting as a child, the bank id is passed from the parent
    Private Overloads Sub Child_Insert(ByVal parent As Cashbook, ByVal IsPosted As Boolean)
      ' Insert and update share OnInsertUpdate. The overloads without a line pass Nothing for it.
      OnInsertUpdate(parent, Nothing, [IsPosted])
    End Sub

    Private Overloads Sub Child_Insert(ByVal parent As Cashbook, ByVal line As CashbookLine, ByVal IsPosted As Boolean)
      OnInsertUpdate(parent, line, [IsPosted])
    End Sub

#End Region

#Region "Update"

    ' Called when updating as a child, the bank id is passed from the parent
    Private Overloads Sub Child_Update(ByVal parent As Cashbook, ByVal IsPosted As Boolean)
      OnInsertUpdate(parent, Nothing, [IsPosted])
    End Sub

    Private Overloads Sub Child_Update(ByVal parent As Cashbook, ByVal line As CashbookLine, ByVal IsPosted As Boolean)
      OnInsertUpdate(parent, line, [IsPosted])
    End Sub

#End Region

#Region "Delete"

    ''' <summary>
    ''' Deletion ignores IsPosted and the line argument; only the parent is passed on.
    ''' </summary>
    Private Overloads Sub Child_DeleteSelf(ByVal parent As Cashbook, ByVal IsPosted As Boolean)
      OnDeleteSelf(parent)
    End Sub

    Private Overloads Sub Child_DeleteSelf(ByVal parent As Cashbook, ByVal line As CashbookLine, ByVal IsPosted As Boolean)
      OnDeleteSelf(parent)
    End Sub

#End Region

#End Region

#Region " ICashbookLine Interface "
#Region "IForeignExchange"
    Private Property IForeignExchange_ExchangeRateIsFixed() As Boolean Implements IForeignExchange.ExchangeRateIsFixed
      Get
        Return ExchangeRateIsFixed
      End Get
      Set(ByVal Value As Boolean)
        ExchangeRateIsFixed = Value
      End Set
    End Property

    Private Property IForeignExchange_ExchangeRate() As Decimal Implements IForeignExchange.ExchangeRate
      Get
        Return ExchangeRate
      End Get
      Set(ByVal Value As Decimal)
        ExchangeRate = Value
      End Set
    End Property

    ''' <summary>
    ''' For the foreign exchange view, a base-currency bank reports the line's currency and a
    ''' foreign bank reports its own currency.
    ''' </summary>
    Private ReadOnly Property IForeignExchange_CurrencyDetails() As Common.CurrencyDetailInfo Implements IForeignExchange.CurrencyDetails
      Get
        If BankAccountDetails.Currency.IsBaseCurrency Then
          Return CurrencyDetails
        Else
          Return BankAccountDetails.Currency
        End If
      End Get
    End Property

    Private ReadOnly Property IForeignExchange_UseForeignExchange() As Boolean Implements IForeignExchange.UseForeignExchange
      Get
        Return UseForeignExchange
      End Get
    End Property

    Private ReadOnly Property IForeignExchange_CurrencyDetailsInverted() As Boolean Implements IForeignExchange.CurrencyDetailsInverted
      Get
        ' True exactly when a base bank pays or receives a foreign line, the case where
        ' UpdateBuySellRate stores the inverse of the line currency's rate.
        Return BankAccountDetails.Currency.IsBaseCurrency AndAlso Not CurrencyDetails.IsBaseCurrency
      End Get
    End Property
#End Region

#End Region

  End Class

End Namespace
