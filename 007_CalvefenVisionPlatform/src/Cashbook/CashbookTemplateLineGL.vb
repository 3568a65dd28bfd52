' Represents a cashbook template line posted to a general ledger account, with its currency and
' exchange rate worked out from the account and the cashbook bank. Account details and currency
' are cached in the field manager: they load on first read and are reloaded whenever the Account
' rules run. Three rules on Account run in priority order: ValidateAccount refreshes the cache and
' checks the account, UpdateGLRelatedProperties fills payee and tax code, and UpdateBuySellRate
' sets the exchange rate. Creating, fetching, saving and deleting go through the base class
' helpers with the GL line type.
Imports Csla
Imports Calvefen.Vision.Platform.Cashbook.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.GeneralLedger

Namespace Cashbook

  <Serializable()>
  Public NotInheritable Class CashbookTemplateLineGL

    Inherits CashbookTemplateLine
    Implements IForeignExchange

#Region " Properties "

    ''' <summary>
    ''' The value is cached after the first read, and ValidateAccount replaces the cache whenever
    ''' Account changes, so later reads see the new account and not the one first loaded.
    ''' </summary>
    Private Shared ReadOnly _AccountDetailsProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(GetType(CashbookTemplateLineGL), New PropertyInfo(Of AccountDetailInfo)("AccountDetails"))
    Public ReadOnly Property AccountDetails As AccountDetailInfo
      Get
        If Not FieldManager.FieldExists(_AccountDetailsProperty) Then
          LoadProperty(_AccountDetailsProperty, AccountDetailInfo.GetObject(Me.Account))
        End If
        Return GetProperty(_AccountDetailsProperty)
      End Get
    End Property

    Private Shared ReadOnly _CurrencyDetailsProperty As PropertyInfo(Of Common.CurrencyDetailInfo) = RegisterProperty(Of Common.CurrencyDetailInfo)(GetType(CashbookTemplateLineGL), New PropertyInfo(Of Common.CurrencyDetailInfo)("CurrencyDetails"))
    ''' <summary>
    ''' Uses the same choice as ValidateAccount, so a lazy first read and a rule-driven reload
    ''' always agree on the line currency.
    ''' </summary>
    Public Overrides ReadOnly Property CurrencyDetails As Common.CurrencyDetailInfo
      Get
        If Not FieldManager.FieldExists(_CurrencyDetailsProperty) Then
          ' A bank account held in a non-base currency gives the line that bank's currency. Every
          ' other account, including a bank in the base currency, gives the base currency.
          If AccountDetails.AccountType.IsBank AndAlso Not AccountDetails.AccountType.IsBase() Then
            'Not the base currency
            LoadProperty(_CurrencyDetailsProperty, BankAccountDetailInfo.GetObject(Me.Account).Currency)
          Else
            LoadProperty(_CurrencyDetailsProperty, Me.BaseCurrencyDetails)
          End If
        End If
        Return GetProperty(_CurrencyDetailsProperty)
      End Get
    End Property

#End Region

#Region " Ui Access "

    ''' <summary>
    ''' Blocks the two discount properties on this line type whatever the base class allows. It
    ''' always allows AnalysisCode, even where the base class would refuse it.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName.Equals(_DiscountAmountProperty.Name) Then
        ' Discount only applicable to File Line
        Return False
      ElseIf propertyName.Equals(_SettlementDiscountProperty.Name) Then
        ' Discount only applicable to File Line
        Return False
      ElseIf propertyName.Equals(_AnalysisCodeProperty.Name) Then
        ' AnalysisCode only available for GL Line
        Return True
      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If
    End Function

#End Region

    ''' <summary>
    ''' The priorities 0, 1 and 2 on Account make ValidateAccount reload the cached account and
    ''' currency before payee, tax code and rate are derived. With any other order those rules would
    ''' read the previous account's cached details.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(Of CashbookTemplateLineGL)(AddressOf ProjectRequired, _ProjectProperty)
      ValidationRules.AddRule(Of CashbookTemplateLineGL)(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)
      ValidationRules.AddRule(Of CashbookTemplateLineGL)(AddressOf ValidateAccount, _AccountProperty, 0)
      ValidationRules.AddRule(Of CashbookTemplateLineGL)(AddressOf UpdateGLRelatedProperties, _AccountProperty, 1)
      ValidationRules.AddRule(Of CashbookTemplateLineGL)(AddressOf Csla.Validation.CommonRules.StringRequired, _PayeeProperty)
      ValidationRules.AddRule(Of CashbookTemplateLineGL)(AddressOf UpdateBuySellRate, _AccountProperty, 2)
      ValidationRules.AddRule(Of CashbookTemplateLineGL)(AddressOf UpdateBuySellRate, _PaymentProperty, 2)
      ValidationRules.AddRule(Of CashbookTemplateLineGL)(AddressOf UpdateBuySellRate, _DepositProperty, 2)
    End Sub

    ''' <summary>
    ''' The rule only applies when the template's cashbook defaults force a project per line; then a
    ''' Project of 0 breaks it. A line with no parent list or no root template always passes.
    ''' </summary>
    Private Shared Function ProjectRequired(target As CashbookTemplateLineGL, e As Csla.Validation.RuleArgs) As Boolean
      If Not target.Parent Is Nothing Then
        Dim rootParent = DirectCast(target.Parent, CashbookTemplateLineList).RootParent
        If Not rootParent Is Nothing Then
          With rootParent.Defaults.CB
            If .ForceProject AndAlso .ProjectLevel = Core.Enumerations.TransactionLevelMethod.ByLine Then
              e.Description = "A project is required"
              Return target.Project <> 0
            End If
          End With
        End If
      End If

      Return True
    End Function

    ''' <summary>
    ''' Follows the same rule as ProjectRequired, for the analysis code: it only breaks when
    ''' analysis codes are forced per line and the code is 0.
    ''' </summary>
    Private Shared Function AnalysisCodeRequired(target As CashbookTemplateLineGL, e As Csla.Validation.RuleArgs) As Boolean
      If Not target.Parent Is Nothing Then
        Dim rootParent = DirectCast(target.Parent, CashbookTemplateLineList).RootParent
        If Not rootParent Is Nothing Then
          With rootParent.Defaults.CB
            If .ForceAnalysisCode AndAlso .AnalysisCodeLevel = Core.Enumerations.TransactionLevelMethod.ByLine Then
              e.Description = "An analysis code is required"
              Return target.AnalysisCode <> 0
            End If
          End With
        End If
      End If

      Return True
    End Function

#Region " Child Rules "

    ''' <summary>
    ''' The rule only sets values and never breaks. It does nothing while RuleState is non-zero,
    ''' which lets code elsewhere load properties without triggering it.
    ''' </summary>
    Public Shared Function UpdateGLRelatedProperties(target As CashbookTemplateLineGL, e As Csla.Validation.RuleArgs) As Boolean
      If target.RuleState <> 0 Then Return True

      ' The payee is copied from the account description for a new line with no payee, or whenever
      ' Account is dirty. Picking another account therefore overwrites a payee the user typed.
      If (target.IsNew AndAlso String.IsNullOrEmpty(target.Payee)) OrElse target.FieldManager.IsFieldDirty(_AccountProperty) Then
        target.Payee = target.AccountDetails.Description
        ' A TaxCodeId of 0 falls back to the template's GL taxable tax code. This needs the line
        ' to sit in a list under a template; otherwise the tax code is left as it is.
        If target.AccountDetails.TaxCodeId = 0 Then
          If Not target.Parent Is Nothing Then
            Dim rootParent = DirectCast(target.Parent, CashbookTemplateLineList).RootParent
            If Not rootParent Is Nothing Then
              target.TaxCode = rootParent.Defaults.GL.TaxableTaxCode
            End If
          End If
        Else
          ' A non-zero tax code on the account always takes precedence over the template default.
          target.TaxCode = target.AccountDetails.TaxCodeId
        End If
      End If

      Return True
    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Receipts take sell rates and other transaction types take buy rates. When the bank is in
    ''' base currency, the rate is the reciprocal of the line currency's rate, rounded to 8 places:
    ''' a sell rate of 0.65 gives 1/0.65 = 1.53846154. When the bank is foreign, its own rate is
    ''' used as is.
    ''' </summary>
    Private Shared Function UpdateBuySellRate(target As CashbookTemplateLineGL, e As Csla.Validation.RuleArgs) As Boolean
      If target.RuleState <> 0 Then Return True

      'There is a change in both required currency and rates
      If target.CurrencyDetails.IsValid AndAlso Not target.BankAccountDetails Is Nothing AndAlso target.BankAccountDetails.Currency.IsValid Then
        If target.TransactionType = Core.Enumerations.TransactionType.Receipt Then
          target.LoadProperty(_ExchangeRateProperty, If(target.BankAccountDetails.Currency.IsBaseCurrency,
                                               Decimal.Round(Decimal.One / target.CurrencyDetails.SellRate, 8, MidpointRounding.AwayFromZero),
                                               target.BankAccountDetails.Currency.SellRate))
        Else
          target.LoadProperty(_ExchangeRateProperty, If(target.BankAccountDetails.Currency.IsBaseCurrency,
                                               Decimal.Round(Decimal.One / target.CurrencyDetails.BuyRate, 8, MidpointRounding.AwayFromZero),
                                               target.BankAccountDetails.Currency.BuyRate))
        End If
      Else
        ' Without a valid line currency and a valid bank currency there is nothing to convert, so
        ' the rate falls back to 1.
        target.LoadProperty(_ExchangeRateProperty, Decimal.One)
      End If
      ' LoadProperty does not run rules, so the exchange rate's own rules are run explicitly after
      ' it is set.
      target.CheckRules(_ExchangeRateProperty)
      Return True
    End Function

    ''' <summary>
    ''' Reloads the cached account and currency before any check, so the cache follows Account even
    ''' when the account is then rejected. The checks run in order and report the first failure:
    ''' account exists, then active, then allows sales or purchases, then the currency clash.
    ''' </summary>
    Private Shared Function ValidateAccount(target As CashbookTemplateLineGL, e As Csla.Validation.RuleArgs) As Boolean
      target.LoadProperty(_AccountDetailsProperty, AccountDetailInfo.GetObject(target.Account))

      If target.AccountDetails.AccountType.IsBank AndAlso Not target.AccountDetails.AccountType.IsBase() Then
        'Bank details with foreign currency
        target.LoadProperty(_CurrencyDetailsProperty, BankAccountDetailInfo.GetObject(target.Account).Currency)
      Else
        'Normal GL account or bank account with foreign currency but is base
        target.LoadProperty(_CurrencyDetailsProperty, target.BaseCurrencyDetails)
      End If

      ' The currency clash is traced here for a foreign US$ bank. A GL account in base currency
      ' passes, and so does a bank account in US$ (same Id). A bank account in another foreign
      ' currency fails. When the cashbook bank is in base currency this check never fails.
      If Not target.AccountDetails.IsValid Then
        e.Description = "This account does not exist"
        Return False
      ElseIf Not target.AccountDetails.IsActive Then
        e.Description = "This account is inactive"
        Return False
      ElseIf Not target.AccountDetails.AllowSales AndAlso Not target.AccountDetails.AllowPurchases Then
        e.Description = "This account is not flagged for transactions"
        Return False
      ElseIf Not target.BankAccountDetails Is Nothing AndAlso _
              Not target.BankAccountDetails.Currency.IsBaseCurrency AndAlso _
              target.BankAccountDetails.Currency.Id <> target.CurrencyDetails.Id AndAlso _
              Not target.CurrencyDetails.IsBaseCurrency Then
        'Only a foreign bank can be the 1st account
        'If base of cashbook is A$
        'File bank is US$
        'CAn use a GL account that's A$
        'Or a bank account that's sterline
        'Not a GL account with US$  
        '(2nd account line would use bank account for US and E$ only give rates to US$ 
        e.Description = "This account is a foreign bank of a different currency to the cashbook bank and is not allowed"
        Return False
      Else
        Return True
      End If

    End Function


#End Region


    ''' <summary>
    ''' Turning off IEditableObject stops data binding's BeginEdit/CancelEdit from snapshotting and
    ''' restoring this child line.
    ''' </summary>
    Private Sub New()
      ' Require use of factory methods
      DisableIEditableObject = True
    End Sub

    Friend Shared Function NewObject() As CashbookTemplateLineGL
      Return DataPortal.CreateChild(Of CashbookTemplateLineGL)()
    End Function

    ''' <summary>
    ''' The data portal matches the argument to a Child_Create overload, so the new line starts as a
    ''' copy of the given line.
    ''' </summary>
    Friend Shared Function NewObject(source As ICashbookLine) As CashbookTemplateLineGL
      Return DataPortal.CreateChild(Of CashbookTemplateLineGL)(source)
    End Function

    Friend Shared Function GetObject(edr As Core.Data.ExtendedSafeDataReader) As CashbookTemplateLineGL
      Return DataPortal.FetchChild(Of CashbookTemplateLineGL)(edr)
    End Function

#Region " Data Access "

    ''' <summary>
    ''' The GL line type is set before the base create runs, so base defaults run against a GL line.
    ''' </summary>
    Private Sub Child_Create()
      LoadProperty(_AccountTypeProperty, Core.Enumerations.CashbookTransactionLineType.GL)
      MyBase.Child_Create()
    End Sub

    Private Sub Child_Create(source As CashbookTemplateLine)
      LoadProperty(_AccountTypeProperty, Core.Enumerations.CashbookTransactionLineType.GL)
      MyBase.Child_Create(source)
    End Sub

    ''' <summary>
    ''' The base fetch reads the row and marks the line as GL.
    ''' </summary>
    Private Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader)
      OnFetch(edr, Core.Enumerations.CashbookTransactionLineType.GL)
    End Sub

    ''' <summary>
    ''' Insert and update share one helper. The overloads without a line pass Nothing in its place.
    ''' </summary>
    Private Sub Child_Insert(parent As CashbookTemplate)
      OnInsertUpdate(parent, Nothing)
    End Sub

    Private Sub Child_Insert(parent As CashbookTemplate, line As CashbookTemplateLine)
      OnInsertUpdate(parent, line)
    End Sub

    Private Sub Child_Update(parent As CashbookTemplate)
      OnInsertUpdate(parent, Nothing)
    End Sub

    Private Sub Child_Update(parent As CashbookTemplate, line As CashbookTemplateLine)
      OnInsertUpdate(parent, line)
    End Sub

    Private Sub Child_DeleteSelf(parent As CashbookTemplate)
      OnDeleteSelf(parent)
    End Sub

    ''' <summary>
    ''' The line argument is accepted but not passed on; deletion needs only the template.
    ''' </summary>
    Private Sub Child_DeleteSelf(parent As CashbookTemplate, line As CashbookTemplateLine)
      OnDeleteSelf(parent)
    End Sub

#End Region

#Region " IForeignExchange "

    ''' <summary>
    ''' Builds the foreign exchange object from this line's current rate and currency.
    ''' </summary>
    Protected Overrides Function GetClonedForeignExchangeObject() As ForeignExchange
      'Give it a clone of the foreign exchange object associated with this object
      Return ForeignExchange.GetObject(Me)
    End Function

    Private Property IForeignExchange_ExchangeRateIsFixed As Boolean Implements IForeignExchange.ExchangeRateIsFixed
      Get
        Return ExchangeRateIsFixed
      End Get
      Set
        ExchangeRateIsFixed = Value
      End Set
    End Property

    Private Property IForeignExchange_ExchangeRate As Decimal Implements IForeignExchange.ExchangeRate
      Get
        Return ExchangeRate
      End Get
      Set
        ExchangeRate = Value
      End Set
    End Property

    ''' <summary>
    ''' With a base currency bank, the rate is expressed against the line's currency. With a foreign
    ''' bank, it is expressed against the bank's currency.
    ''' </summary>
    Private ReadOnly Property IForeignExchange_CurrencyDetails As Common.CurrencyDetailInfo Implements IForeignExchange.CurrencyDetails
      Get
        If BankAccountDetails.Currency.IsBaseCurrency Then
          Return CurrencyDetails
        Else
          Return BankAccountDetails.Currency
        End If
      End Get
    End Property

    Private ReadOnly Property IForeignExchange_UseForeignExchange As Boolean Implements IForeignExchange.UseForeignExchange
      Get
        Return UseForeignExchange
      End Get
    End Property

    Private ReadOnly Property IForeignExchange_CurrencyDetailsInverted As Boolean Implements IForeignExchange.CurrencyDetailsInverted
      Get
        ' True only when the bank is foreign and the line is in base currency, that is, when the
        ' rate is quoted against the bank's currency rather than the line's.
        Return Not BankAccountDetails.Currency.IsBaseCurrency AndAlso CurrencyDetails.IsBaseCurrency
      End Get
    End Property


#End Region

  End Class

End Namespace
