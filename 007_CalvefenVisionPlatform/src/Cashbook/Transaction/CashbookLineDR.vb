' Represents a cashbook line posted against a customer (debtor) account, acting as either a
' receipt or a payment depending on its amounts or its offsets. The owning transaction's
' OffsetMethod decides the mode. Under ByOffset, Payment, Deposit, withholding, voluntary and
' discount amounts are derived from the allocations in OffsetLines. Under ByTransaction, the
' entered amounts are used and AutomaticallyOffset spreads them over outstanding items. CSLA
' validation rules on Account, Payment, Deposit and the withheld amounts keep payee, bank details,
' exchange rate and withheld values in step, and CanWriteProperty locks the fields that are
' derived. The posting methods feed bank, debtor, general ledger and tax posting lists in base and
' customer currency.
Option Strict On
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Cashbook.Transaction

    <Serializable()>
    Partial Public NotInheritable Class CashbookLineDR
        Inherits CashbookLine
        Implements ITransactionLineOffsets, IForeignExchange

#Region " Properties "

        ''' <summary>
        ''' Looked up from the shared detail cache by Account on every read, so it follows Account
        ''' changes immediately. The payee, bank detail, currency, withholding and editability logic
        ''' all read the customer's settings through it.
        ''' </summary>
        Public ReadOnly Property CustomerDetails As CustomerDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of CustomerDetailInfo)(Account)
            End Get
        End Property

        Public Overrides ReadOnly Property OffsetLines As CashbookLineOffsetList
            Get
                ' Until offsets are loaded, a fresh empty list is returned and not stored. Sums
                ' over it are therefore zero, and edits made to it are not kept on the line.
                If Not Me.OffsetsLoaded Then Return CashbookLineOffsetList.NewList()
                Return ReadProperty(_OffsetLinesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Signed view of OutstandingTotal: positive for payments and negated for receipts. This
        ''' lets ValidateOutstanding and RealisedGain compare it directly with Payment and Deposit.
        ''' </summary>
        Protected Friend Overrides ReadOnly Property Outstanding As Decimal
            Get
                If TransactionType = TransactionType.Payment Then
                    Return OutstandingTotal
                Else
                    Return -OutstandingTotal
                End If
            End Get
        End Property

        ''' <summary>
        ''' This property represents the realised gain or loss if it exists
        ''' </summary>
        Public ReadOnly Property RealisedGain() As Decimal

            Get
                ' Base-currency customers have no exchange difference. Otherwise the line's net
                ' amount in the customer's currency is converted at the buy rate and compared with
                ' the stored base figures. For example, a net of 100 at buy rate 0.5 converts to
                ' 200; with base figures netting 190, the result is 10.
                If Not CurrencyDetails.IsBaseCurrency Then
                    ' Net movement in the customer's currency: payment less deposit, less the
                    ' signed outstanding and the withheld amounts, plus the discount signed by
                    ' direction (added for payments, subtracted for receipts).
                    Dim transactionAmount = (Payment - Deposit - (Outstanding + WithHoldingAmount + VoluntaryAmount) + If(TransactionType = TransactionType.Payment, DiscountAmount, -DiscountAmount))
                    ' Rounded to the base currency's decimals with midpoint away from zero,
                    ' matching the precision of the base fields it is compared against.
                    Dim convertedAmount = Decimal.Round(transactionAmount / CurrencyDetails.BuyRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                    ' The same formula over the base-currency fields, so the difference returned
                    ' reflects only the rate applied.
                    Dim baseTransactionAmount = (BasePayment - BaseDeposit - (BaseOutstanding + BaseWithHoldingAmount + BaseVoluntaryAmount) + If(TransactionType = TransactionType.Payment, BaseDiscountAmount, -BaseDiscountAmount))

                    Return convertedAmount - baseTransactionAmount
                Else
                    Return 0
                End If
            End Get
        End Property

#End Region

#Region " Inherited Functions "

        ''' <summary>
        ''' Supplies a ForeignExchange object built from this line, which can read rate and currency
        ''' through the IForeignExchange members at the end of this class.
        ''' </summary>
        Protected Overrides Function GetClonedForeignExchangeObject() As ForeignExchange
            Return ForeignExchange.GetObject(Me)
        End Function

        ''' <summary>
        ''' Reacts only to named property changes raised by a CashbookLineOffset, and only while the
        ''' line sits in a list that is raising list-changed events. Loads that suspend events
        ''' therefore do not trigger recalculation. The base handler runs in every case.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
            If TypeOf e.ChildObject Is CashbookLineOffset AndAlso Not e.PropertyChangedArgs Is Nothing AndAlso Not String.IsNullOrEmpty(e.PropertyChangedArgs.PropertyName) _
                AndAlso Not Me.Parent Is Nothing Then
                Dim localLineList = CType(Me.Parent, CashbookLineList)
                If localLineList.RaiseListChangedEvents Then
                    UpdateParentProperties(e.PropertyChangedArgs.PropertyName)
                End If
            End If

            MyBase.OnChildChanged(e)
        End Sub

        ''' <summary>
        ''' Recomputes the line's amounts from its offsets after an offset changes. This happens
        ''' only for ByOffset transactions that are detached or whose root transaction is not yet
        ''' processed.
        ''' </summary>
        Private Sub UpdateParentProperties(propertyName As String)
            ' Prevent double handling of events while importing
            If Me.Parent Is Nothing OrElse Not CType(CType(Me.Parent, ICashbookTransactionLineList).RootParent, IProcessable).IsProcessed Then

                ' Property checks must be bypassed here because CanWriteProperty makes Payment,
                ' Deposit and DiscountAmount read only under ByOffset, which is exactly when this
                ' code writes them.
                Using Me.BypassPropertyChecks
                    If Me.OffsetMethod = OffsetMethod.ByOffset Then
                        ' Deal with withholding amount
                        If Me.TransactionMethod = TransactionMethod.Deposit Then
                            ' For a receipt, the withheld amounts are carved out of the offset
                            ' total. With offsets totalling 1000, a 10% withholding rate, a zero
                            ' minimum threshold and no voluntary amount, WithHoldingAmount becomes
                            ' 100 and Deposit becomes 900.
                            Me.WithHoldingAmount = CalculateWithholdingAmount(Me.TransactionAmount)
                            Me.VoluntaryAmount = CalculateVoluntaryAmount(Me.TransactionAmount)
                            Me.Deposit = Me.TransactionAmount - Me.WithHoldingAmount - Me.VoluntaryAmount
                            Me.Payment = 0
                        Else
                            ' Payments carry no withheld amounts, and the whole offset total
                            ' becomes the payment.
                            Me.WithHoldingAmount = 0
                            Me.VoluntaryAmount = 0
                            Me.Deposit = 0
                            Me.Payment = Me.TransactionAmount
                        End If
                        ' The discount follows the offset discounts. Its rules are run explicitly
                        ' because setting the property inside the bypass block skips rule
                        ' checking.
                        Me.DiscountAmount = Me.TransactionDiscount
                        Me.ValidationRules.CheckRules(_DiscountAmountProperty)
                    End If
                End Using
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Returns the voluntary amount withheld from a receipt of TransactionAmount. It returns
        ''' zero for payments, for customers not using it, for non-positive amounts and for amounts
        ''' below the minimum threshold. A maximum threshold of zero means no cap; otherwise the
        ''' rate applies to at most the threshold, so a 5% rate with a 1000 cap on 2000 yields 50.
        ''' </summary>
        Private Function CalculateVoluntaryAmount(TransactionAmount As Decimal) As Decimal
            ' Check scenario for withholding
            If Me.TransactionMethod = TransactionMethod.Deposit AndAlso Me.CustomerDetails.VoluntaryAmountWithheldUsed AndAlso
                TransactionAmount > 0 AndAlso Me.CustomerDetails.VoluntaryAmountWithheldMinimumThreshold <= TransactionAmount Then

                ' Deal with maximum threshold
                If Me.CustomerDetails.VoluntaryAmountWithheldMaximumThreshold = 0 OrElse TransactionAmount <= Me.CustomerDetails.VoluntaryAmountWithheldMaximumThreshold Then
                    ' Rounded to the customer currency's decimals, midpoint away from zero.
                    Return Decimal.Round(CustomerDetails.VoluntaryAmountWithheldRate / 100 * TransactionAmount, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                Else
                    Return Decimal.Round(CustomerDetails.VoluntaryAmountWithheldRate / 100 * CustomerDetails.VoluntaryAmountWithheldMaximumThreshold, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                End If
            Else
                Return 0
            End If
        End Function

        ''' <summary>
        ''' Same shape as CalculateVoluntaryAmount, but withholding also requires the customer's
        ''' method to be Always, or NoTaxFileNumber with no tax number recorded; any other method
        ''' yields zero. A zero maximum threshold means uncapped, so a 10% rate on 1000 with no cap
        ''' gives 100.
        ''' </summary>
        Private Function CalculateWithholdingAmount(TransactionAmount As Decimal) As Decimal

            ' Deal with withholding amount
            If Me.TransactionMethod = TransactionMethod.Deposit AndAlso Not Me.CustomerDetails.WithholdingAmountWithheldMethod = WithholdingAmountWithheldMethod.None AndAlso
                TransactionAmount > 0 AndAlso Me.CustomerDetails.WithholdingAmountWithheldMinimumThreshold <= TransactionAmount Then

                ' Check scenario for withholding
                If (Me.CustomerDetails.WithholdingAmountWithheldMethod = WithholdingAmountWithheldMethod.Always) OrElse
                    (Me.CustomerDetails.WithholdingAmountWithheldMethod = WithholdingAmountWithheldMethod.NoTaxFileNumber AndAlso String.IsNullOrEmpty(Me.CustomerDetails.TaxNumber)) Then
                    ' Deal with maximum threshold
                    If Me.CustomerDetails.WithholdingAmountWithheldMaximumThreshold = 0 OrElse TransactionAmount <= Me.CustomerDetails.WithholdingAmountWithheldMaximumThreshold Then
                        Return Decimal.Round(CustomerDetails.WithholdingAmountWithheldRate / 100 * TransactionAmount, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                    Else
                        ' Above the cap, the rate is applied to the cap itself, so the withheld
                        ' amount stops growing once the transaction passes the threshold.
                        Return Decimal.Round(CustomerDetails.WithholdingAmountWithheldRate / 100 * CustomerDetails.WithholdingAmountWithheldMaximumThreshold, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                    End If
                Else
                    Return 0
                End If

            Else
                Return 0
            End If

        End Function

#Region " Data Access "

        ''' <summary>
        ''' The bank side of the line, with the realised gain or loss on the bank. The customer side
        ''' reaches the ledger through the debtor postings.
        ''' </summary>
        Protected Friend Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As List(Of IPostGLTransactionLine))
            ' The root transaction supplies the number and type stamped on each automatic posting.
            ' This cast requires the line to sit in a cashbook line list.
            Dim AutoParent As ICashbookTransaction = CType(Parent, ICashbookTransactionLineList).RootParent
            Dim BankDetails As GeneralLedger.BankAccountDetailInfo = Me.BankAccountDetails

            ' One posting of BaseTotal to the bank's ledger account. Receipts put BaseTotal in the
            ' first amount argument and payments in the second, leaving the other zero.
            AutoPostings.Add(GLPosting.NewObject(BankDetails.Account.Id,
                                                 If(TransactionType = TransactionType.Payment, Decimal.Zero, BaseTotal),
                                                 If(TransactionType = TransactionType.Receipt, Decimal.Zero, BaseTotal),
                                                 "AUTOPOSTING", AutoParent.TransactionNumber, "", TransactionDate, AutoParent.TransactionType, Project))

            ' Adds the realised gain or loss postings for BankVariation, routed between the bank
            ' account and the bank currency's realised gain or loss account.
            AutoPostings.AddControlGainLossAutomaticPostings(BankDetails.Account.Id, BankDetails.Currency.RealisedGainAccount.Id,
                                                             BankDetails.Currency.RealisedLossAccount.Id, AutoParent.TransactionType,
                                                             BankVariation, TransactionDate, "AUTOPOSTING", AutoParent.TransactionNumber, "", Project)
        End Sub

        Protected Friend Overrides Sub AddBankPostings(Postings As List(Of IPostBKTransactionLine))
            Dim cbtran As ICashbookTransaction = CType(Me.Parent, ICashbookTransactionLineList).RootParent
            ' A base-currency bank records the base amounts, while a foreign bank records
            ' RealPayment or RealDeposit instead. Only the amount matching the transaction type is
            ' non-zero.
            If BankAccountDetails.Currency.IsBaseCurrency Then
                Postings.Add(CType(BKPosting.NewObject(BankAccountDetails.Id, Me.Id, cbtran.Id, cbtran.TransactionType, If(Me.TransactionType = TransactionType.Payment, Me.BasePayment, 0), If(Me.TransactionType = TransactionType.Receipt, Me.BaseDeposit, 0), Me.Payee, Me.Reference, Me.GroupReference, Me.TransactionDate, Me.TransactionType, Me.Presented), IPostBKTransactionLine))
            Else
                Postings.Add(CType(BKPosting.NewObject(BankAccountDetails.Id, Me.Id, cbtran.Id, cbtran.TransactionType, If(Me.TransactionType = TransactionType.Payment, Me.RealPayment, 0), If(Me.TransactionType = TransactionType.Receipt, Me.RealDeposit, 0), Me.Payee, Me.Reference, Me.GroupReference, Me.TransactionDate, Me.TransactionType, Me.Presented), IPostBKTransactionLine))
            End If
        End Sub

        Protected Friend Overrides Sub AddDebtorPostings(Postings As List(Of IPostDRTransactionLine))
            ' The base postings are added first. Then one debtor posting follows, carrying base
            ' and customer-currency totals, the signed outstanding amounts, the exchange rate
            ' settings and the offset lines allocated by this line.
            MyBase.AddDebtorPostings(Postings)
            Dim cbtran As ICashbookTransaction = CType(Me.Parent, ICashbookTransactionLineList).RootParent
            Postings.Add(CType(DRPosting.NewObject(Me.Account, Me.Id, cbtran.Id, cbtran.TransactionType, If(Me.TransactionType = TransactionType.Payment, Me.BaseTotal, 0), If(Me.TransactionType = TransactionType.Receipt, Me.BaseTotal, 0), Me.BaseOutstanding, If(Me.TransactionType = TransactionType.Payment, Me.Total, 0), If(Me.TransactionType = TransactionType.Receipt, Me.Total, 0), Me.Outstanding, Me.CurrencyDetails.Id, Me.ExchangeRateIsFixed, Me.ExchangeRate, Me.Description, Me.Reference, cbtran.TransactionNumber, Me.TransactionDate, Me.TransactionType, Me.OffsetLines, 0, 0), IPostDRTransactionLine))
        End Sub

        Protected Friend Overrides Sub AddCashTaxPostings(Postings As List(Of IPostTaxTransactionLine))
            MyBase.AddCashTaxPostings(Postings)
            ' Add tax offset postings
            Dim cbtran As ICashbookTransaction = CType(Me.Parent, ICashbookTransactionLineList).RootParent
            ' Each offset with a non-zero base amount yields a cash tax posting against that
            ' offset's source, with the amount negated.
            For Each taxOffsetLine As CashbookLineOffset In Me.OffsetLines
                If taxOffsetLine.BaseAmount <> 0 Then
                    Postings.Add(CType(TaxPosting.NewCashObject(taxOffsetLine.SourceId, cbtran.Id, taxOffsetLine.TransactionType, Me.Id, Me.LineNo, -taxOffsetLine.BaseAmount, Me.Description, cbtran.TransactionNumber, Me.Reference, Me.TransactionDate, Me.TransactionType), IPostTaxTransactionLine))
                End If
            Next
        End Sub

        Protected Friend Overrides Sub AddDiscountTaxPostings(Postings As List(Of IPostTaxTransactionLine))
            MyBase.AddDiscountTaxPostings(Postings)
            'Add all appropriate offset lines.
            For Each taxOffsetLine As CashbookLineOffset In Me.OffsetLines
                If taxOffsetLine.BaseDiscountAmount <> 0 Then
                    Postings.Add(CType(TaxPosting.NewDiscountObject(taxOffsetLine.SourceId, taxOffsetLine.BaseDiscountAmount, Me.TransactionDate, taxOffsetLine.TransactionType), IPostTaxTransactionLine))
                End If
            Next

        End Sub

#End Region

        ''' <summary>
        ''' Checks run in a fixed order. Everything is locked once the root transaction is
        ''' processed. Tax fields are never editable here. Other fields are locked according to the
        ''' customer, the offsets and the offset method, and anything not caught falls through to
        ''' the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' If the parent is not a cashbook line list or has no root, the chain yields Nothing,
            ' the If treats it as False, and the remaining checks run.
            If TryCast(Me.Parent, ICashbookTransactionLineList)?.RootParent?.IsProcessed Then Return False
            If propertyName.Equals(_TaxCodeProperty.Name) Then Return False
            If propertyName.Equals(_TaxProperty.Name) Then Return False
            ' The account type is frozen once a valid, active customer is chosen.
            If propertyName.Equals(_AccountTypeProperty.Name) AndAlso Me.CustomerDetails.IsValid AndAlso Me.CustomerDetails.Active Then Return False
            ' Account and date are locked while any offset is marked for processing. Changing
            ' either would make UpdateOffsets replace the offset list for the new customer or
            ' date.
            If propertyName.Equals(_AccountProperty.Name) AndAlso OffsetLines.OffsetsMarkedForProcess() Then Return False
            If propertyName.Equals(_TransactionDateProperty.Name) AndAlso OffsetLines.OffsetsMarkedForProcess() Then Return False
            ' Under ByOffset these amounts are derived from the offsets by UpdateParentProperties,
            ' so direct entry is blocked.
            If propertyName.Equals(_PaymentProperty.Name) AndAlso Me.OffsetMethod = Enumerations.OffsetMethod.ByOffset Then Return False
            If propertyName.Equals(_DepositProperty.Name) AndAlso Me.OffsetMethod = Enumerations.OffsetMethod.ByOffset Then Return False
            If propertyName.Equals(_SettlementDiscountProperty.Name) AndAlso Me.OffsetMethod = Enumerations.OffsetMethod.ByOffset Then Return False
            If propertyName.Equals(_DiscountAmountProperty.Name) AndAlso Me.OffsetMethod = Enumerations.OffsetMethod.ByOffset Then Return False
            ' With EFT on, bank details that the customer record already provides cannot be
            ' overridden on the line.
            If propertyName.Equals(_BankAccountBankBranchNumberProperty.Name) AndAlso Me.EFT AndAlso Not String.IsNullOrEmpty(Me.CustomerDetails.BankAccountBankBranchNumber) Then Return False
            If propertyName.Equals(_BankAccountAccountNumberProperty.Name) AndAlso Me.EFT AndAlso Not String.IsNullOrEmpty(Me.CustomerDetails.BankAccountAccountNumber) Then Return False

            ' Withheld and voluntary amounts can be entered only on receipts, and only for
            ' customers that use them.
            If propertyName.Equals(_WithHoldingAmountProperty.Name) Then
                ' Check that whether the withholding amount should not be entered in the system
                ' Is either the transaction a payment or no withholding is used (not_used), lets make this non editable
                If Me.TransactionMethod = TransactionMethod.Payment OrElse Me.CustomerDetails.WithholdingAmountWithheldMethod = WithholdingAmountWithheldMethod.None Then
                    Return False
                End If
            End If

            If propertyName.Equals(_VoluntaryAmountProperty.Name) Then
                ' Check that whether the voluntary amount should not be entered in the system
                ' Is either the transaction a payment or voluntary not used, lets make this non editable
                If Me.TransactionMethod = TransactionMethod.Payment OrElse Not Me.CustomerDetails.VoluntaryAmountWithheldUsed Then
                    Return False
                End If
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Priorities order the rules for each property. On Account, ValidateCustomer (0) runs
        ''' before UpdateCustomerRelatedProperties and UpdateOffsets (1). On Payment and Deposit,
        ''' ValidateOutstanding (2) runs before WithheldAmountCalculated (3).
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of CashbookLineDR)(AddressOf ValidateCustomer, _AccountProperty, 0)
            ValidationRules.AddRule(Of CashbookLineDR)(AddressOf UpdateCustomerRelatedProperties, _AccountProperty, 1)

            ValidationRules.AddRule(Of CashbookLineDR)(AddressOf CommonRules.StringRequired, _ReferenceProperty)
            ValidationRules.AddRule(Of CashbookLineDR)(AddressOf CommonRules.StringRequired, _PayeeProperty)

            ValidationRules.AddRule(Of CashbookLineDR)(AddressOf ValidateOutstanding, _PaymentProperty, 2)
            ValidationRules.AddRule(Of CashbookLineDR)(AddressOf ValidateOutstanding, _DepositProperty, 2)

            ValidationRules.AddRule(Of CashbookLineDR)(AddressOf ValidateDiscountOffsets, _DiscountAmountProperty, 2)

            ValidationRules.AddRule(Of CashbookLineDR)(AddressOf WithheldAmountValidated, _WithHoldingAmountProperty, 2)
            ValidationRules.AddRule(Of CashbookLineDR)(AddressOf WithheldAmountValidated, _VoluntaryAmountProperty, 2)
            ValidationRules.AddRule(Of CashbookLineDR)(AddressOf WithheldAmountCalculated, _DepositProperty, 3)
            ValidationRules.AddRule(Of CashbookLineDR)(AddressOf WithheldAmountCalculated, _PaymentProperty, 3)

            ValidationRules.AddRule(Of CashbookLineDR)(AddressOf UpdateOffsets, _TransactionDateProperty, 1)
            ValidationRules.AddRule(Of CashbookLineDR)(AddressOf UpdateOffsets, _AccountProperty, 1)

            ' Changing Payment, Deposit or DiscountAmount re-runs the OffsetLines rules. Payment
            ' and Deposit also re-check each other, so both outstanding checks see the latest pair
            ' of amounts.
            ValidationRules.AddDependentProperty(_OffsetLinesProperty, _PaymentProperty)
            ValidationRules.AddDependentProperty(_OffsetLinesProperty, _DepositProperty)
            ValidationRules.AddDependentProperty(_OffsetLinesProperty, _DiscountAmountProperty)
            ValidationRules.AddDependentProperty(_PaymentProperty, _DepositProperty)
            ValidationRules.AddDependentProperty(_DepositProperty, _PaymentProperty)
        End Sub

        ''' <summary>
        ''' Runs only while the line is being inserted or fetched and is not yet processed. The
        ''' payee is refreshed for a new line with no payee, or whenever the account field is dirty.
        ''' It prefers the customer's bank account name and falls back to the customer name.
        ''' </summary>
        Shared Function UpdateCustomerRelatedProperties(target As CashbookLineDR, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnInsert AndAlso target.RuleState <> ValidationRuleState.OnFetch Then Return True
            If target.IsProcessed Then Return True

            ' Set the payee to the customer name whenever a new customer number is entered
            If (target.IsNew AndAlso String.IsNullOrEmpty(target.Payee)) OrElse target.FieldManager.IsFieldDirty(_AccountProperty) Then
                target.Payee = If(String.IsNullOrWhiteSpace(target.CustomerDetails.BankAccountAccountName), target.CustomerDetails.Name, target.CustomerDetails.BankAccountAccountName)
            End If


            Return True
        End Function

        ''' <summary>
        ''' On insert, reloads the offset list for the current customer and date so the offered
        ''' items match the Account and TransactionDate just set. It is skipped when the line is
        ''' processed or when offsets were never loaded, so it never forces a load.
        ''' </summary>
        Private Shared Function UpdateOffsets(target As CashbookLineDR, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.OnInsert Then Return True
            If target.IsProcessed OrElse Not target.OffsetsLoaded Then Return True

            target.LoadProperty(_OffsetLinesProperty, CashbookLineOffsetList.GetList(target.Id,
                                                                                     target.Account,
                                                                                     Enumerations.PartyType.Customer,
                                                                                     target.TransactionDate))

            Return True
        End Function

        ''' <summary>
        ''' Receipts must not carry a net negative offset discount, and payments must not carry a
        ''' net positive one. For example, a deposit of 500 with offset discounts of 10 and -15
        ''' fails because they sum to -5. Unloaded offsets are not checked.
        ''' </summary>
        Private Shared Function ValidateDiscountOffsets(target As CashbookLineDR, e As RuleArgs) As Boolean
            If target.Deposit > 0 Then
                If target.OffsetsLoaded AndAlso
                    target.OffsetLines.Sum(Function(offset) offset.DiscountAmount) < 0 Then

                    e.Description = "Total value of discounts applied to offsets is negative."
                    Return False
                End If
            ElseIf target.Payment > 0 AndAlso
                target.OffsetsLoaded AndAlso
                        target.OffsetLines.Sum(Function(offset) offset.DiscountAmount) > 0 Then
                e.Description = "Total value of discounts applied to offsets is positive."
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Each branch runs only for the property that fired it. For a payment, the signed
        ''' outstanding must lie between zero and the payment plus withheld, voluntary and discount
        ''' amounts, so Payment 500 with Outstanding 600 fails. The deposit branch mirrors this with
        ''' the outstanding negated, because Outstanding is negative for receipts. With both amounts
        ''' zero, only an outstanding of the wrong sign fails.
        ''' </summary>
        Private Shared Function ValidateOutstanding(target As CashbookLineDR, e As RuleArgs) As Boolean
            ' If inserting account and tran amount is amended offset lines are checked to see if the account has the enough outstanding
            If (e.PropertyName = _PaymentProperty.Name AndAlso target.Payment <> 0 AndAlso (target.Outstanding > (target.Payment + target.WithHoldingAmount + target.VoluntaryAmount + target.DiscountAmount) Or target.Outstanding < 0)) OrElse
               (e.PropertyName = _PaymentProperty.Name AndAlso target.Payment = 0 AndAlso target.Deposit = 0 AndAlso target.Outstanding < 0) Then
                e.Description = "This outstanding amount cannot be greater than the amount of the payment"
                e.Severity = RuleSeverity.Error
                Return False
            ElseIf (e.PropertyName = _DepositProperty.Name AndAlso target.Deposit <> 0 AndAlso ((-(target.Outstanding + target.WithHoldingAmount + target.VoluntaryAmount + target.DiscountAmount) > target.Deposit) Or -target.Outstanding < 0)) OrElse
                   (e.PropertyName = _DepositProperty.Name AndAlso target.Payment = 0 AndAlso target.Deposit = 0 AndAlso target.Outstanding > 0) Then
                e.Description = "This outstanding amount cannot be greater than the amount of the deposit"
                e.Severity = RuleSeverity.Error
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Copies customer-derived fields onto the line and then validates the customer. The
        ''' copying is skipped while the rule state is OnUpdate.
        ''' </summary>
        Private Shared Function ValidateCustomer(target As CashbookLineDR, e As RuleArgs) As Boolean

            If target.RuleState <> ValidationRuleState.OnUpdate Then
                ' The payee reference is always taken from the customer, even when empty.
                target.LoadProperty(_PayeeReferenceProperty, target.CustomerDetails.BankAccountPayeeReference)

                If Not target.IsProcessed AndAlso Not target.Cheque Then
                    ' On fetch, only non-empty customer values replace the line's bank details.
                    ' Otherwise both are copied unconditionally, blanks included. Cheque lines and
                    ' processed lines keep their own details.
                    If target.RuleState = ValidationRuleState.OnFetch Then
                        ' The cashbook line is being imported or loaded. Therefore the AccountNumber is read only from the customer table
                        ' And replaced only if there is data in the customer field
                        If Not String.IsNullOrEmpty(target.CustomerDetails.BankAccountAccountNumber) Then
                            target.LoadProperty(_BankAccountAccountNumberProperty, target.CustomerDetails.BankAccountAccountNumber)
                        End If
                        If Not String.IsNullOrEmpty(target.CustomerDetails.BankAccountBankBranchNumber) Then
                            target.LoadProperty(_BankAccountBankBranchNumberProperty, target.CustomerDetails.BankAccountBankBranchNumber)
                        End If
                    Else
                        ' The customer number has been changed
                        target.LoadProperty(_BankAccountAccountNumberProperty, target.CustomerDetails.BankAccountAccountNumber)
                        target.LoadProperty(_BankAccountBankBranchNumberProperty, target.CustomerDetails.BankAccountBankBranchNumber)
                    End If

                End If

                ' EFT cannot stay on unless both the branch and the account numbers are present.
                If String.IsNullOrEmpty(target.BankAccountBankBranchNumber) OrElse String.IsNullOrEmpty(target.BankAccountAccountNumber) Then
                    target.LoadProperty(_EFTProperty, False)
                End If
            End If

            ' Processed lines keep their stored exchange rate and skip the customer checks.
            If target.IsProcessed Then Return True

            ' On insert, the rate is reset from the currency. A base-currency customer gets the
            ' reciprocal of the buy rate, rounded to 8 places; a foreign customer gets the buy
            ' rate itself; an invalid currency gets 1. The rate's own rules are then run, since
            ' LoadProperty does not trigger them.
            If target.RuleState = ValidationRuleState.OnInsert Then
                If target.CurrencyDetails.IsValid Then
                    target.LoadProperty(_ExchangeRateProperty, If(target.CurrencyDetails.IsBaseCurrency, Decimal.Round(1 / target.CurrencyDetails.BuyRate, 8, MidpointRounding.AwayFromZero), target.CurrencyDetails.BuyRate))
                Else
                    target.LoadProperty(_ExchangeRateProperty, 1D)
                End If
                target.CheckRules(_ExchangeRateProperty)
            End If


            ' Failures are reported in this order: unknown customer, prospective customer,
            ' inactive customer, then currency mismatch.
            If Not target.CustomerDetails.IsValid Then
                e.Description = "This customer does not exist"
                Return False
            ElseIf target.CustomerDetails.IsProspective Then
                e.Description = "Prospective customer is not allowed for this transaction"
                Return False
            ElseIf Not target.CustomerDetails.Active Then
                e.Description = "This customer is inactive"
                Return False
            ElseIf Not target.BankAccountDetails Is Nothing _
                    AndAlso Not target.BankAccountDetails.Currency.IsBaseCurrency _
                    AndAlso target.BankAccountDetails.Currency.Id <> target.CurrencyDetails.Id Then

                If target.CurrencyDetails.IsBaseCurrency Then
                    e.Description = "This customer is a local customer and is not allowed to transact against a foreign bank"
                Else
                    e.Description = "This customer is a foreign customer and is not allowed to transact against foreign bank of another currency"
                End If
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Acts only on withheld or voluntary edits on unprocessed ByOffset receipts. During
        ''' insert, it first resets Deposit from TransactionAmount less the withheld amounts. It
        ''' then rejects the line if subtracting the withheld amounts drives the net amount below
        ''' zero.
        ''' </summary>
        Private Shared Function WithheldAmountValidated(target As CashbookLineDR, e As RuleArgs) As Boolean
            If target.IsProcessed Then Return True

            ' Check whether fields changed are valid
            If e.PropertyName.Equals(_WithHoldingAmountProperty.Name) OrElse e.PropertyName.Equals(_VoluntaryAmountProperty.Name) Then
                ' Check that all fields are valid
                If target.TransactionMethod = TransactionMethod.Deposit AndAlso target.OffsetMethod = OffsetMethod.ByOffset Then
                    If target.RuleState = Validation.ValidationRuleState.OnInsert Then
                        ' Set the deposit or payment thus declaring the method of the transaction
                        Using target.BypassPropertyChecks
                            target.Deposit = target.TransactionAmount - target.WithHoldingAmount - target.VoluntaryAmount
                            target.Payment = 0
                        End Using
                    End If

                    If (target.Deposit + target.Payment - target.WithHoldingAmount - target.VoluntaryAmount) < 0 Then
                        ' Do not allow a negative transaction amount
                        e.Description = "The withholding and voluntary amounts cannot exceed the transaction amount and need to be reduced"
                        Return False
                    End If
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Grosses up an entered deposit to find the transaction amount the withheld rates apply
        ''' to, then recomputes both withheld amounts from that gross. It runs only on insert, for
        ''' unprocessed ByTransaction lines. Payments and non-positive deposits clear both amounts.
        ''' </summary>
        Private Shared Function WithheldAmountCalculated(target As CashbookLineDR, e As RuleArgs) As Boolean

            ' Calculate the value of the with holding amount if the transaction is determined by payment or deposit
            If target.RuleState <> Validation.ValidationRuleState.OnInsert Then
                ' Only calculate while the line is being entered
                Return True
            End If

            If target.IsProcessed Then Return True
            If e.PropertyName.Equals(_PaymentProperty.Name) OrElse e.PropertyName.Equals(_DepositProperty.Name) Then
                ' Do not do any calculations when the method used is transaction by offset
                If target.OffsetMethod = OffsetMethod.ByOffset Then Return True
                ' This code is only run when the calculations require an update
                Using target.BypassPropertyChecks
                    ' Calculate withholding amount automatically
                    If target.TransactionMethod = TransactionMethod.Deposit AndAlso target.Deposit > 0 Then
                        ' totalPercentages combines the applicable withholding rate and the
                        ' voluntary rate as fractions. The withholding part uses the same method
                        ' conditions as CalculateWithholdingAmount.
                        Dim totalPercentages As Decimal = 0
                        ' Check scenario for withholding
                        If (target.CustomerDetails.WithholdingAmountWithheldMethod = WithholdingAmountWithheldMethod.Always) OrElse
                            (target.CustomerDetails.WithholdingAmountWithheldMethod = WithholdingAmountWithheldMethod.NoTaxFileNumber AndAlso
                             String.IsNullOrEmpty(target.CustomerDetails.TaxNumber)) Then

                            totalPercentages = target.CustomerDetails.WithholdingAmountWithheldRate / 100
                        End If

                        If target.CustomerDetails.VoluntaryAmountWithheldUsed Then
                            totalPercentages = totalPercentages + (target.CustomerDetails.VoluntaryAmountWithheldRate / 100)
                        End If

                        ' The deposit is the net after withholding, so the gross is Deposit / (1 -
                        ' rates). For example, a deposit of 900 with 10% withholding gives 1000,
                        ' from which CalculateWithholdingAmount returns 100. Thresholds are then
                        ' applied to the gross, not the deposit.
                        Dim transactionAmount = Decimal.Round(target.Deposit / (1 - totalPercentages), target.CurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                        target.WithHoldingAmount = target.CalculateWithholdingAmount(transactionAmount)
                        target.VoluntaryAmount = target.CalculateVoluntaryAmount(transactionAmount)

                    Else
                        target.WithHoldingAmount = 0
                        target.VoluntaryAmount = 0
                    End If
                End Using
            End If

            Return True
        End Function

        ''' <summary>
        ''' Private so that instances come only from the DataPortal factory methods below.
        ''' </summary>
        Private Sub New()
            ' prevent direct creation
        End Sub

        ''' <summary>
        ''' Fetches from a data reader, tagging the line as a DR line.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As CashbookLineDR
            Return DataPortal.FetchChild(Of CashbookLineDR)(edr, CashbookTransactionLineType.DR)
        End Function

        ''' <summary>
        ''' Creates a line from a template for the given transaction date.
        ''' </summary>
        Friend Shared Function GetObject(template As ICashbookLine, transactionDate As Date) As CashbookLineDR
            Return DataPortal.CreateChild(Of CashbookLineDR)(template, transactionDate)
        End Function

        Friend Shared Function NewObject() As CashbookLineDR
            Return DataPortal.CreateChild(Of CashbookLineDR)()
        End Function

        Friend Shared Function NewObject(source As ICashbookTransactionLine) As CashbookLineDR
            Return DataPortal.CreateChild(Of CashbookLineDR)(source)
        End Function

        ''' <summary>
        ''' Each create path marks the line as DR before base initialisation. The empty and copy
        ''' paths also default Printable to True, while the template path leaves it to the base.
        ''' </summary>
        Private Overloads Sub Child_Create()
            LoadProperty(_AccountTypeProperty, CashbookTransactionLineType.DR)
            LoadProperty(_PrintableProperty, True) ' Default for cheque selections of Cheque, Transfer, EFT, Sundry Debtor Refund for the rest automatically set to false
            ' Passes a typed Nothing so the nullable-date overload of the base Child_Create is
            ' chosen.
            MyBase.Child_Create(CType(Nothing, Date?))
        End Sub

        Private Overloads Sub Child_Create(source As ICashbookTransactionLine)
            LoadProperty(_AccountTypeProperty, CashbookTransactionLineType.DR)
            LoadProperty(_PrintableProperty, True) ' Default for cheque selections of Cheque, Transfer, EFT, Sundry Debtor Refund for the rest automatically set to false
            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Create(template As ICashbookLine, transactionDate As Date)
            LoadProperty(_AccountTypeProperty, CashbookTransactionLineType.DR)
            MyBase.Child_Create(template, transactionDate)

        End Sub

        ''' <summary>
        ''' Persistence is delegated to the base OnFetch, OnInsertUpdate and OnDeleteSelf. The
        ''' paired overloads let the DataPortal match calls with or without a companion line.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, AccountType As CashbookTransactionLineType)
            OnFetch(edr, AccountType)
        End Sub

        Private Overloads Sub Child_Insert(parent As Cashbook, IsPosted As Boolean)
            OnInsertUpdate(parent, Nothing, IsPosted)
        End Sub

        Private Overloads Sub Child_Insert(parent As Cashbook, line As CashbookLine, IsPosted As Boolean)
            OnInsertUpdate(parent, line, IsPosted)
        End Sub

        Private Overloads Sub Child_Update(parent As Cashbook, IsPosted As Boolean)
            OnInsertUpdate(parent, Nothing, IsPosted)
        End Sub

        Private Overloads Sub Child_Update(parent As Cashbook, line As CashbookLine, IsPosted As Boolean)
            OnInsertUpdate(parent, line, IsPosted)
        End Sub

        ''' <summary>
        ''' Deletion ignores IsPosted and any companion line.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(parent As Cashbook, IsPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

        Private Overloads Sub Child_DeleteSelf(parent As Cashbook, line As CashbookLine, IsPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

#Region " IForeignExchange "

        ''' <summary>
        ''' The explicit interface members below forward to the line's own properties.
        ''' </summary>
        Private ReadOnly Property IForeignExchange_UseForeignExchange As Boolean Implements IForeignExchange.UseForeignExchange
            Get
                Return Me.UseForeignExchange
            End Get
        End Property

#End Region

#Region " IPartyTransaction "

        ''' <summary>
        ''' Exposes the offset lines through the interface type. When offsets are not loaded, this
        ''' is the empty list from OffsetLines.
        ''' </summary>
        Public ReadOnly Property Offsets() As IEnumerable(Of ITransactionOffset) Implements ITransactionLineOffsets.Offsets
            Get
                Return OffsetLines.Cast(Of ITransactionOffset)()
            End Get
        End Property

        Public ReadOnly Property PartyType As String Implements ITransactionLineOffsets.PartyType
            Get
                ' Fixed party type for debtor lines.
                Return "Customer"
            End Get
        End Property

        Public ReadOnly Property AccountCode As String Implements ITransactionLineOffsets.AccountCode
            Get
                Return Me.CustomerDetails.Code
            End Get
        End Property

        Public ReadOnly Property AccountName As String Implements ITransactionLineOffsets.AccountName
            Get
                Return Me.CustomerDetails.Name
            End Get
        End Property

#End Region

#Region " ITransactionLineOffsets "

        ''' <summary>
        ''' Applies only under ByTransaction. It walks the offsets from the oldest aging date and
        ''' stops when nothing is left outstanding. Each offset with an amount due receives either
        ''' its full unpaid balance or whatever remains of the line. OutstandingAmount is recomputed
        ''' from the offset sums on each pass: with 300 outstanding on a deposit and unpaid items of
        ''' 200 then 250, the first gets 200 and the second gets 100.
        ''' </summary>
        Private Sub AutomaticallyOffset() Implements ITransactionLineOffsets.AutomaticallyOffset
            If OffsetMethod <> Enumerations.OffsetMethod.ByTransaction Then Exit Sub

            For Each offset As ITransactionOffset In Me.Offsets.OrderBy(Function(obj) obj.AgingDate)
                If Me.OutstandingAmount = 0 Then Exit For
                If offset.AmountDue <= 0 Then Continue For
                If Me.OutstandingAmount >= offset.UnPaid Then
                    offset.Amount += offset.UnPaid
                Else
                    offset.Amount += Me.OutstandingAmount
                End If

                ' Process discount as required
                If offset.Discount <> 0 AndAlso offset.UnPaid <> 0 AndAlso Me.OutstandingAmount >= offset.UnPaid Then
                    offset.DiscountAmount += offset.UnPaid
                End If
            Next
        End Sub

        ''' <summary>
        ''' Unmarks every loaded offset for processing. Nothing happens when offsets were never
        ''' loaded.
        ''' </summary>
        Private Sub ClearAllOffsets() Implements ITransactionLineOffsets.ClearAllOffsets
            If Not Me.OffsetsLoaded Then Exit Sub

            For Each offset As ITransactionOffset In Me.Offsets
                If offset.Process Then
                    offset.Process = False
                End If
            Next

        End Sub

        Private ReadOnly Property IsDiscountingAllowed As Boolean Implements ITransactionLineOffsets.IsDiscountingAllowed
            Get
                ' Discounts are always permitted on customer lines.
                Return True
            End Get
        End Property

        Public ReadOnly Property OffsetAmount As Decimal Implements ITransactionLineOffsets.OffsetAmount
            Get
                Return OffsetLines.Sum(Function(obj) obj.Amount)
            End Get
        End Property

        Public ReadOnly Property OffsetDiscount As Decimal Implements ITransactionLineOffsets.OffsetDiscount
            Get
                Return OffsetLines.Sum(Function(obj) obj.DiscountAmount)
            End Get
        End Property

        Public ReadOnly Property OffsetMethod As Enumerations.OffsetMethod Implements ITransactionLineOffsets.OffsetMethod
            Get

                ' Taken from the root transaction. A line with no parent or no root defaults to
                ' ByOffset.
                If Not Me.Parent Is Nothing AndAlso Not CType(Me.Parent, ICashbookTransactionLineList).RootParent Is Nothing Then Return CType(Me.Parent, ICashbookTransactionLineList).RootParent.OffsetMethod
                Return Enumerations.OffsetMethod.ByOffset

            End Get
        End Property

        Public ReadOnly Property OffsetTotal As Decimal Implements ITransactionLineOffsets.OffsetTotal
            Get
                Return OffsetAmount + OffsetDiscount
            End Get
        End Property

        Public ReadOnly Property OutstandingAmount As Decimal Implements ITransactionLineOffsets.OutstandingAmount
            Get
                ' Under ByOffset this is always zero. For receipts, TransactionAmount equals
                ' OffsetAmount; for payments, OffsetAmount is negative and TransactionAmount is
                ' its absolute value. Under ByTransaction, a deposit of 900 with 100 withheld and
                ' offsets of 600 leaves 400.
                If Me.TransactionMethod = TransactionMethod.Deposit Then
                    Return Me.TransactionAmount - Me.OffsetAmount
                Else
                    Return Me.TransactionAmount + Me.OffsetAmount
                End If
            End Get
        End Property

        Public ReadOnly Property OutstandingDiscount As Decimal Implements ITransactionLineOffsets.OutstandingDiscount
            Get
                ' Under ByTransaction, this is the entered discount less the magnitude of the
                ' discounts allocated to offsets; under ByOffset it is zero.
                If OffsetMethod = Enumerations.OffsetMethod.ByOffset Then
                    Return 0
                Else
                    Return Me.TransactionDiscount - Math.Abs(Me.OffsetDiscount)
                End If
            End Get
        End Property

        Public ReadOnly Property OutstandingTotal As Decimal Implements ITransactionLineOffsets.OutstandingTotal
            Get
                Return Me.OutstandingAmount + Me.OutstandingDiscount
            End Get
        End Property

        ''' <summary>
        ''' Clears every mark first, then marks every loaded offset for processing.
        ''' </summary>
        Private Sub ProcessAllOffsets() Implements ITransactionLineOffsets.ProcessAllOffsets
            If Not Me.OffsetsLoaded Then Exit Sub

            Me.ClearAllOffsets()

            For Each offset As ITransactionOffset In Me.Offsets
                If Not offset.Process Then
                    offset.Process = True
                End If
            Next

        End Sub

        Public ReadOnly Property TransactionReference As String Implements ITransactionLineOffsets.TransactionReference
            Get
                Return Me.Reference
            End Get
        End Property

        Private Sub ReloadOffsets() Implements ITransactionLineOffsets.ReloadOffsets
            If Not Me.OffsetsLoaded Then Exit Sub
            ' Replaces the loaded offsets with a fresh list for the current customer and date, as
            ' UpdateOffsets does on insert.
            LoadProperty(_OffsetLinesProperty, CashbookLineOffsetList.GetList(Me.Id, Me.Account, Vision.Platform.Core.Enumerations.PartyType.Customer, TransactionDate))
        End Sub

        Public ReadOnly Property TransactionAmount As Decimal Implements ITransactionLineOffsets.TransactionAmount
            Get
                ' Gross amount before withholding. Under ByOffset it is the magnitude of the
                ' offset total; otherwise it is the entered deposit or payment plus both withheld
                ' amounts.
                If Me.OffsetMethod = Enumerations.OffsetMethod.ByOffset Then
                    Return Math.Abs(OffsetAmount)
                Else
                    If (Me.TransactionMethod = TransactionMethod.Deposit) Then
                        Return Me.Deposit + Me.WithHoldingAmount + Me.VoluntaryAmount
                    Else
                        Return Me.Payment + Me.WithHoldingAmount + Me.VoluntaryAmount
                    End If
                End If
            End Get
        End Property

        Private ReadOnly Property ITransactionLineOffsets_TransactionDate As Date Implements ITransactionLineOffsets.TransactionDate
            Get
                Return Me.TransactionDate
            End Get
        End Property

        Public ReadOnly Property TransactionDiscount As Decimal Implements ITransactionLineOffsets.TransactionDiscount
            Get
                If OffsetMethod = Enumerations.OffsetMethod.ByOffset Then
                    Return Math.Abs(OffsetDiscount)
                Else
                    Return Me.DiscountAmount
                End If
            End Get
        End Property

        Overloads ReadOnly Property TransactionMethod As Enumerations.TransactionMethod Implements ITransactionLineOffsets.TransactionMethod
            Get
                ' Under ByTransaction, any positive Payment makes the line a payment; otherwise,
                ' including all-zero amounts, it is a deposit. Under ByOffset, a non-negative
                ' offset total means deposit, so a line with no offsets counts as a deposit.
                If OffsetMethod = Enumerations.OffsetMethod.ByTransaction Then
                    If Payment > 0 Then
                        Return Enumerations.TransactionMethod.Payment
                    Else
                        Return Enumerations.TransactionMethod.Deposit
                    End If
                Else
                    If (OffsetAmount >= 0) Then
                        Return Enumerations.TransactionMethod.Deposit
                    Else
                        Return Enumerations.TransactionMethod.Payment
                    End If
                End If
            End Get
        End Property

        Public ReadOnly Property TransactionMethodDescription As String Implements ITransactionLineOffsets.TransactionMethodDescription
            Get
                ' Format "g" yields the enum member name.
                Return TransactionMethod.ToString("g")
            End Get
        End Property

        Public ReadOnly Property TransactionTotal As Decimal Implements ITransactionLineOffsets.TransactionTotal
            Get
                Return TransactionAmount + TransactionDiscount
            End Get
        End Property

        Overrides ReadOnly Property TransactionType As Enumerations.TransactionType Implements ITransactionLineOffsets.TransactionType
            Get
                ' Deposits map to receipts and everything else maps to payments. The posting
                ' methods and the sign of Outstanding both depend on this.
                If TransactionMethod = Enumerations.TransactionMethod.Deposit Then
                    Return Enumerations.TransactionType.Receipt
                Else
                    Return Enumerations.TransactionType.Payment
                End If
            End Get
        End Property

        Public ReadOnly Property TransactionTypeDescription As String Implements ITransactionLineOffsets.TransactionTypeDescription
            Get
                ' Friendly display text built from the enum name.
                Return TransactionType.ToString().ToFriendlyName
            End Get
        End Property

#End Region

#Region " ICurrencyDetail "

        Public Overrides ReadOnly Property CurrencyDetails As CurrencyDetailInfo Implements ITransactionLineOffsets.CurrencyDetails
            Get
                ' The customer's currency comes from the customer's group, not from the bank
                ' account.
                Return Me.CustomerDetails.Group.Currency
            End Get
        End Property

        Private ReadOnly Property ITransactionLineOffsets_BaseCurrencyDetails As CurrencyDetailInfo Implements ITransactionLineOffsets.BaseCurrencyDetails
            Get
                Return Me.BaseCurrencyDetails
            End Get
        End Property

#End Region

#Region " Object State from controlling object "

        Public ReadOnly Property OffsetsValid() As Boolean Implements ITransactionLineOffsets.OffsetsValid
            Get
                ' Delegates to the offset list's validity, which for unloaded offsets is the fresh
                ' empty list.
                Return Me.OffsetLines.IsValid
            End Get
        End Property

#End Region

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

        Private ReadOnly Property CurrencyDetails1 As CurrencyDetailInfo Implements IForeignExchange.CurrencyDetails
            Get
                ' For foreign exchange, the bank's currency takes precedence unless the bank is in
                ' base currency, in which case the customer's currency is used.
                Return If(BankAccountDetails.Currency.IsBaseCurrency, CurrencyDetails, BankAccountDetails.Currency)
            End Get
        End Property

        Private ReadOnly Property CurrencyDetailsInverted As Boolean Implements IForeignExchange.CurrencyDetailsInverted
            Get
                ' True only when a foreign-currency bank handles a base-currency customer.
                Return Not BankAccountDetails.Currency.IsBaseCurrency AndAlso
                        CurrencyDetails.IsBaseCurrency
            End Get
        End Property

    End Class

End Namespace
