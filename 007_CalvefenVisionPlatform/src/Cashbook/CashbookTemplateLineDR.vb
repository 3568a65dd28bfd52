' A debit-side cashbook template line whose account is a customer: it fixes the line type to DR,
' caches the customer's details, and uses validation rules on Account to refresh the bank numbers,
' EFT flag, exchange rate and payee from that customer. The customer rule runs at priority 0
' before the priority-1 payee rule. Under OnUpdate the customer rule exits early, so the payee
' rule then reads whatever details are cached. Persistence is handed to the base class through
' CSLA child data-portal methods, and the IForeignExchange members choose the conversion currency
' from the bank account's currency.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Validation

Namespace Cashbook

    <Serializable()> Public NotInheritable Class CashbookTemplateLineDR
        Inherits CashbookTemplateLine
        Implements IForeignExchange

#Region " Business Properties "

        ''' <summary>
        ''' Cached customer details for the current Account, filled lazily by the getter and
        ''' replaced by ValidateCustomer outside OnUpdate.
        ''' </summary>
        Private Shared ReadOnly _CustomerDetailsProperty As PropertyInfo(Of CustomerDetailInfo) = _
            RegisterProperty(Of CustomerDetailInfo)(GetType(CashbookTemplateLineDR), New PropertyInfo(Of CustomerDetailInfo)("CustomerDetails"))
        Public ReadOnly Property CustomerDetails() As CustomerDetailInfo
            Get
                ' The first read fetches the customer for Account and stores it with LoadProperty,
                ' so later reads reuse that copy until ValidateCustomer reloads it.
                If Not FieldManager.FieldExists(_CustomerDetailsProperty) Then
                    LoadProperty(_CustomerDetailsProperty, CustomerDetailInfo.GetObject(Account))
                End If
                Return GetProperty(_CustomerDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' The line currency is the currency of the customer's group and follows the customer
        ''' loaded for Account.
        ''' </summary>
        Public Overrides ReadOnly Property CurrencyDetails As Common.CurrencyDetailInfo
            Get
                Return CustomerDetails.Group.Currency
            End Get
        End Property

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Tax code and tax are never writable here. The account type is locked only while the
        ''' customer is valid and active, and each bank field is locked only while EFT is on and the
        ''' customer has a non-empty value for that field.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(CashbookTemplateLine._TaxCodeProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(CashbookTemplateLine._TaxProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(CashbookTemplateLine._AccountTypeProperty.Name) AndAlso CustomerDetails.IsValid AndAlso CustomerDetails.Active Then
                Return False
            ElseIf propertyName.Equals(CashbookTemplateLine._BankAccountBankBranchNumberProperty.Name) AndAlso Me.EFT AndAlso Not String.IsNullOrEmpty(CustomerDetails.BankAccountBankBranchNumber) Then
                Return False
            ElseIf propertyName.Equals(CashbookTemplateLine._BankAccountAccountNumberProperty.Name) AndAlso Me.EFT AndAlso Not String.IsNullOrEmpty(CustomerDetails.BankAccountAccountNumber) Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Priority 0 places customer validation before the priority-1 payee rule, so outside
            ' OnUpdate the payee is set from freshly loaded details.
            ValidationRules.AddRule(Of CashbookTemplateLineDR)(AddressOf ValidateCustomer, CashbookTemplateLine._AccountProperty, 0)
            ValidationRules.AddRule(Of CashbookTemplateLineDR)(AddressOf UpdateCustomerRelatedProperties, CashbookTemplateLine._AccountProperty, 1)
            ValidationRules.AddRule(Of CashbookTemplateLineDR)(AddressOf Csla.Validation.CommonRules.StringRequired, CashbookTemplateLine._PayeeProperty)

        End Sub

        Public Shared Function UpdateCustomerRelatedProperties(target As CashbookTemplateLineDR, e As Csla.Validation.RuleArgs) As Boolean

            ' The payee rule acts only with no rule state or during OnUpdate; in every other
            ' state, including OnFetch, it passes without change.
            If target.RuleState <> ValidationRuleState.None AndAlso target.RuleState <> ValidationRuleState.OnUpdate Then
                Return True
            End If

            ' A new line always takes the customer name, even if a payee is already set, and so
            ' does any line whose Account is dirty.
            If target.IsNew OrElse target.FieldManager.IsFieldDirty(CashbookTemplateLine._AccountProperty) Then
                target.Payee = target.CustomerDetails.Name
            End If

            Return True

        End Function

        Private Shared Function ValidateCustomer(target As CashbookTemplateLineDR, e As Csla.Validation.RuleArgs) As Boolean

            ' During OnUpdate the rule passes without reloading or checking anything, so the
            ' cached CustomerDetails stay as they were.
            If target.RuleState = ValidationRuleState.OnUpdate Then
                Return True
            End If

            ' The details are reloaded because the getter fetches only when the field is absent,
            ' and Account may have changed since then.
            target.LoadProperty(_CustomerDetailsProperty, CustomerDetailInfo.GetObject(target.Account))

            ' On fetch a stored bank number is replaced only by a non-empty customer value; in
            ' other states both fields take the customer's numbers, even empty ones.
            If target.RuleState = ValidationRuleState.OnFetch Then
                If Not String.IsNullOrEmpty(target.CustomerDetails.BankAccountAccountNumber) Then
                    target.LoadProperty(Of String)(CashbookTemplateLine._BankAccountAccountNumberProperty, target.CustomerDetails.BankAccountAccountNumber)
                End If
                If Not String.IsNullOrEmpty(target.CustomerDetails.BankAccountBankBranchNumber) Then
                    target.LoadProperty(Of String)(CashbookTemplateLine._BankAccountBankBranchNumberProperty, target.CustomerDetails.BankAccountBankBranchNumber)
                End If
            Else
                target.LoadProperty(Of String)(CashbookTemplateLine._BankAccountAccountNumberProperty, target.CustomerDetails.BankAccountAccountNumber)
                target.LoadProperty(Of String)(CashbookTemplateLine._BankAccountBankBranchNumberProperty, target.CustomerDetails.BankAccountBankBranchNumber)
            End If

            ' An empty branch or account number switches EFT off, so EFT cannot stay on without
            ' both numbers once this rule has run.
            If String.IsNullOrEmpty(target.BankAccountBankBranchNumber) OrElse String.IsNullOrEmpty(target.BankAccountAccountNumber) Then
                target.LoadProperty(Of Boolean)(CashbookTemplateLine._EFTProperty, False)
            End If

            ' The rate is recalculated in every state but OnFetch, where the stored rate is kept.
            If target.RuleState <> ValidationRuleState.OnFetch Then

                'exchange rate
                If target.CurrencyDetails.IsValid AndAlso target.BankAccountDetails IsNot Nothing AndAlso target.BankAccountDetails.Currency.IsValid Then
                    ' The rate comes from the customer currency's BuyRate, inverted and rounded to
                    ' 8 places away from zero for a base-currency customer; for example, BuyRate 7
                    ' gives 1/7 = 0.14285714. If either currency is invalid or there is no bank
                    ' account, the rate is 1.
                    target.LoadProperty(Of Decimal)(CashbookTemplateLine._ExchangeRateProperty, If(target.CurrencyDetails.IsBaseCurrency, Decimal.Round(Decimal.One / target.CurrencyDetails.BuyRate, 8, MidpointRounding.AwayFromZero), target.CurrencyDetails.BuyRate))
                Else
                    target.LoadProperty(Of Decimal)(CashbookTemplateLine._ExchangeRateProperty, Decimal.One)
                End If

                ' LoadProperty skips rule checking, so the exchange-rate rules are run here
                ' explicitly.
                target.CheckRules(CashbookTemplateLine._ExchangeRateProperty)

            End If

            ' Errors are checked in order: unknown customer, prospective customer, inactive
            ' customer, then currency mismatch. A foreign bank is accepted only when its currency
            ' Id matches the customer's, while a base-currency bank accepts any customer.
            If Not target.CustomerDetails.IsValid Then
                e.Description = "This customer does not exist"
                Return False
            ElseIf target.CustomerDetails.IsProspective Then
                e.Description = "Prospective customer is not allowed for this transaction"
                Return False
            ElseIf Not target.CustomerDetails.Active Then
                e.Description = "This customer is inactive"
                Return False
            ElseIf target.BankAccountDetails IsNot Nothing AndAlso Not target.BankAccountDetails.Currency.IsBaseCurrency AndAlso target.BankAccountDetails.Currency.Id <> target.CurrencyDetails.Id Then
                If target.CurrencyDetails.IsBaseCurrency Then
                    e.Description = "This customer is a local customer and is not allowed to transact against a foreign bank"
                Else : e.Description = "This customer is a foreign customer and is not allowed to transact against foreign bank of another currency"
                End If
                Return False
            End If

            Return True

        End Function

#End Region

#Region " Criteria "

#End Region

        ''' <summary>
        ''' The constructor is private, so lines are built only through the data portal factories;
        ''' IEditableObject support is disabled for this child.
        ''' </summary>
        Private Sub New()
            Me.DisableIEditableObject = True
        End Sub

#Region " Factory Methods "

        ''' <summary>
        ''' Creates a new child through the CSLA data portal, which calls the matching Child_Create
        ''' overload.
        ''' </summary>
        Friend Shared Function NewObject() As CashbookTemplateLineDR
            Return DataPortal.CreateChild(Of CashbookTemplateLineDR)()
        End Function

        Friend Shared Function NewObject(ByVal source As Transaction.ICashbookLine) As CashbookTemplateLineDR
            Return DataPortal.CreateChild(Of CashbookTemplateLineDR)(source)
        End Function

        ''' <summary>
        ''' Reads a line from the reader's current row through Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As CashbookTemplateLineDR
            Return DataPortal.FetchChild(Of CashbookTemplateLineDR)(edr)
        End Function

#End Region

#Region " Data Access "

        Private Overloads Sub Child_Create()
            ' The DR line type is loaded first, so it is already set when the base create runs.
            LoadProperty(CashbookTemplateLine._AccountTypeProperty, CashbookTransactionLineType.DR)
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(ByVal source As CashbookTemplateLine)
            LoadProperty(CashbookTemplateLine._AccountTypeProperty, CashbookTransactionLineType.DR)
            MyBase.Child_Create(source)
        End Sub

        ''' <summary>
        ''' Hands the DR line type to the fetch logic shared in the base class.
        ''' </summary>
        Private Overloads Sub Child_Fetch(edr As ExtendedSafeDataReader)
            OnFetch(edr, CashbookTransactionLineType.DR)
        End Sub

        ''' <summary>
        ''' Insert and update share OnInsertUpdate, with Nothing standing in for the line in the
        ''' single-argument overloads.
        ''' </summary>
        Private Overloads Sub Child_Insert(parent As CashbookTemplate)
            OnInsertUpdate(parent, Nothing)
        End Sub

        Private Overloads Sub Child_Insert(parent As CashbookTemplate, line As CashbookTemplateLine)
            OnInsertUpdate(parent, line)
        End Sub

        Private Overloads Sub Child_Update(parent As CashbookTemplate)
            OnInsertUpdate(parent, Nothing)
        End Sub

        Private Overloads Sub Child_Update(parent As CashbookTemplate, line As CashbookTemplateLine)
            OnInsertUpdate(parent, line)
        End Sub

        ''' <summary>
        ''' Both delete overloads ignore the line argument and delete through the parent alone.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(parent As CashbookTemplate)
            OnDeleteSelf(parent)
        End Sub

        Private Overloads Sub Child_DeleteSelf(parent As CashbookTemplate, line As CashbookTemplateLine)
            OnDeleteSelf(parent)
        End Sub

#End Region

#Region "Overrides"

        ''' <summary>
        ''' Supplies a ForeignExchange object built from this line.
        ''' </summary>
        Protected Overrides Function GetClonedForeignExchangeObject() As ForeignExchange
            Return ForeignExchange.GetObject(Me)
        End Function

#End Region

#Region " IForeignExchange "

        ''' <summary>
        ''' These explicit IForeignExchange members forward the fixed flag, the rate and
        ''' UseForeignExchange to the base class.
        ''' </summary>
        Private Property IForeignExchange_ExchangeRateIsFixed As Boolean Implements IForeignExchange.ExchangeRateIsFixed
            Get
                Return MyBase.ExchangeRateIsFixed
            End Get
            Set(value As Boolean)
                MyBase.ExchangeRateIsFixed = value
            End Set
        End Property

        Private Property IForeignExchange_ExchangeRate As Decimal Implements IForeignExchange.ExchangeRate
            Get
                Return MyBase.ExchangeRate
            End Get
            Set(value As Decimal)
                MyBase.ExchangeRate = value
            End Set
        End Property

        Private ReadOnly Property IForeignExchange_CurrencyDetails As Common.CurrencyDetailInfo Implements IForeignExchange.CurrencyDetails
            Get
                ' A foreign bank makes its own currency the conversion currency; otherwise the
                ' customer's currency is used. BankAccountDetails is read here without a Nothing
                ' check, so it must be set.
                If Me.BankAccountDetails.Currency.IsBaseCurrency Then
                    Return Me.CurrencyDetails
                Else
                    Return Me.BankAccountDetails.Currency
                End If
            End Get
        End Property

        Private ReadOnly Property IForeignExchange_UseForeignExchange As Boolean Implements IForeignExchange.UseForeignExchange
            Get
                Return MyBase.UseForeignExchange
            End Get
        End Property

        Private ReadOnly Property IForeignExchange_CurrencyDetailsInverted As Boolean Implements IForeignExchange.CurrencyDetailsInverted
            Get
                ' This is true only for a foreign bank with a base-currency customer, a pairing
                ' ValidateCustomer rejects when the two currency Ids differ.
                Return Not Me.BankAccountDetails.Currency.IsBaseCurrency AndAlso Me.CurrencyDetails.IsBaseCurrency
            End Get
        End Property

#End Region

    End Class

End Namespace
