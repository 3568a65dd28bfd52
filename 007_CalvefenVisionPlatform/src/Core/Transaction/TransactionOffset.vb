' Represents one outstanding customer or supplier transaction that is being offset, for example
' paid off in full or in part, as a CSLA business object for a concrete subclass to finish. Most
' registered properties are read-only snapshots of the source transaction. Amount, Discount,
' DiscountAmount and Process are the editable values, and they are tied together by validation
' rules that recompute each other inside BypassPropertyChecks blocks so that one rule does not set
' off another. Derived read-only properties convert the offset into the base currency and prorate
' the unrealised gain or loss to post. Subclasses must supply CurrencyDetails and PartyType, which
' drive rounding, sign and which exchange rate is used.
Imports Csla
Imports Csla.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation
Imports System.Transactions
Imports Calvefen.Vision.Platform.Core.Transaction.Persistence


Namespace Core.Transaction

    ''' <summary>
    ''' Presents the basic framework for a customer/supplier transaction offset implementation.
    ''' 
    ''' Inheriting from this, will by default implement all the same properties and logic 
    ''' although I don't see at the moment if this is the best approach or not.
    ''' 
    ''' Alternative approach is to implement the properties here but in the inheriting classes
    ''' make calls here to do the work. Current approach though has a high level of implementation
    ''' carried over.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class TransactionOffset(Of T As {TransactionOffset(Of T)})
        Inherits CalvefenGeneralBusinessBase(Of T)
        Implements ITransactionOffset

#Region " Business Properties & Methods "


        ''' <summary>
        ''' These properties have no public setter here, so their values are set through
        ''' LoadProperty rather than rules. Within this class, only Outstanding, UnRealisedGain,
        ''' UnRealisedLoss and AmountDue are loaded.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Protected Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)
        Protected Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)
        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Protected Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)
        Protected Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Protected Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Total)
        Protected Shared ReadOnly _OutstandingProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Outstanding)
        Protected Shared ReadOnly _SettlementDiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.SettlementDiscount)
        Protected Shared ReadOnly _AmountDueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.AmountDue)
        Protected Shared ReadOnly _AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Amount)
        Protected Shared ReadOnly _DiscountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Discount)
        Protected Shared ReadOnly _DiscountAmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DiscountAmount)
        Protected Shared ReadOnly _ProcessProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Process)
        Protected Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)
        Protected Shared ReadOnly _TaxProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Tax)
        Protected Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ExchangeRateIsFixed)
        Protected Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExchangeRate)
        Protected Shared ReadOnly _UnRealisedGainProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnRealisedGain)
        Protected Shared ReadOnly _UnRealisedLossProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnRealisedLoss)
        Protected Shared ReadOnly _AgingDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.AgingDate)

        ''' <summary>
        ''' The constructor is protected, so instances exist only through a concrete subclass, and
        ''' the base-class flag is set before any property is touched.
        ''' </summary>
        Protected Sub New()
            DisableIEditableObject = True
        End Sub

        Public Overrides ReadOnly Property Id As Integer Implements ITransactionOffset.Id
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Retrieves the id of the transaction which was used to acquire the details
        ''' </summary>
        Public ReadOnly Property TransactionId As Integer Implements ITransactionOffset.TransactionId
            Get
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' retrieves (not persisted) the originating transaction type which was used to acquire the details
        ''' </summary>
        Public ReadOnly Property TransactionType As TransactionType Implements ITransactionOffset.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionNumber As String Implements ITransactionOffset.TransactionNumber
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionDate As Date Implements ITransactionOffset.TransactionDate
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Public ReadOnly Property Reference As String Implements ITransactionOffset.Reference
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Public ReadOnly Property Total As Decimal Implements ITransactionOffset.Total
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        Public ReadOnly Property Outstanding As Decimal Implements ITransactionOffset.Outstanding
            Get
                Return GetProperty(_OutstandingProperty)
            End Get
        End Property

        Public ReadOnly Property SettlementDiscount As Decimal Implements ITransactionOffset.SettlementDiscount
            Get
                Return GetProperty(_SettlementDiscountProperty)
            End Get
        End Property

        Public ReadOnly Property AmountDue As Decimal Implements ITransactionOffset.AmountDue
            Get
                Return GetProperty(_AmountDueProperty)
            End Get
        End Property

        Public Property Amount As Decimal Implements ITransactionOffset.Amount
            Get
                Return GetProperty(_AmountProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounds away from zero to the transaction currency's decimal places before
                ' storing. With 2 decimals, 10.005 becomes 10.01 and -10.005 becomes -10.01.
                ' Storing the value triggers the AmountUpdated and AmountIsValid rules.
                SetProperty(_AmountProperty, Decimal.Round(value, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Discount is a percentage. The setter rounds it to 2 places, so 2.345 becomes 2.35. The
        ''' DiscountUpdated rule also clamps it into the range 0 to 100.
        ''' </summary>
        <PositiveRange(100)> _
        Public Property Discount As Decimal Implements ITransactionOffset.Discount
            Get
                Return GetProperty(_DiscountProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_DiscountProperty, Decimal.Round(value, 2, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public Property DiscountAmount As Decimal Implements ITransactionOffset.DiscountAmount
            Get
                Return GetProperty(_DiscountAmountProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounded the same way as Amount, so Amount and DiscountAmount always share the
                ' currency's precision and UnPaid needs no further rounding.
                SetProperty(_DiscountAmountProperty, Decimal.Round(value, CurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Public ReadOnly Property BaseAmount() As Decimal Implements ITransactionOffset.BaseAmount
            Get
                ' Converts to the base currency by dividing by the stored rate, then rounds to the
                ' base currency's decimals. An Amount of 110 at a rate of 1.1 gives 100.00. A rate
                ' of 0 makes the decimal division throw.
                Return Math.Round(Amount / ExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property BaseDiscountAmount() As Decimal Implements ITransactionOffset.BaseDiscountAmount
            Get
                ' Uses the same conversion as BaseAmount but applies it to the discount. A
                ' DiscountAmount of 5.5 at a rate of 1.1 gives 5.00.
                Return Math.Round(DiscountAmount / ExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property UnPaid As Decimal Implements ITransactionOffset.UnPaid
            Get
                ' Shows what is left after this offset. With Outstanding 100, Amount 90 and
                ' DiscountAmount 5, it returns 5. AmountIsValid keeps this at or above zero for a
                ' positive Outstanding, and at or below zero for a negative one.
                Return Outstanding - Amount - DiscountAmount
            End Get
        End Property

        Public Property Process As Boolean Implements ITransactionOffset.Process
            Get
                Return GetProperty(_ProcessProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ProcessProperty, value)
            End Set
        End Property

        Public ReadOnly Property SourceId As Integer Implements ITransactionOffset.SourceId
            Get
                Return GetProperty(_SourceIdProperty)
            End Get
        End Property

        Public ReadOnly Property Tax As Decimal Implements ITransactionOffset.Tax
            Get
                Return GetProperty(_TaxProperty)
            End Get
        End Property

        Public ReadOnly Property ExchangeRateIsFixed As Boolean Implements ITransactionOffset.ExchangeRateIsFixed
            Get
                Return GetProperty(_ExchangeRateIsFixedProperty)
            End Get
        End Property

        Public ReadOnly Property ExchangeRate As Decimal Implements ITransactionOffset.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
        End Property

        Public ReadOnly Property UnRealisedGain As Decimal Implements ITransactionOffset.UnRealisedGain
            Get
                Return GetProperty(_UnRealisedGainProperty)
            End Get
        End Property

        Public ReadOnly Property UnRealisedLoss As Decimal Implements ITransactionOffset.UnRealisedLoss
            Get
                Return GetProperty(_UnRealisedLossProperty)
            End Get
        End Property

        Public ReadOnly Property BaseCurrencyDetails() As CurrencyDetailInfo Implements ITransactionOffset.BaseCurrencyDetails
            Get
                ' Read fresh from UserDefaultManager on every access rather than stored, so it
                ' supplies the base currency's decimal places for all base-currency rounding here.
                Return UserDefaultManager.GetManager().CM.Currency
            End Get
        End Property

        Friend ReadOnly Property UnRealisedGainToPost() As Decimal Implements ITransactionOffset.UnRealisedGainToPost
            Get
                ' Prorates the transaction's unrealised gain by the share of Outstanding being
                ' settled. With a gain of 20, Amount 45, DiscountAmount 5 and Outstanding 100, the
                ' result is 20 * 50 / 100 = 10. The non-zero checks keep Outstanding out of a
                ' division by zero, and a base-currency transaction always yields 0.
                If Not CurrencyDetails.IsBaseCurrency AndAlso UnRealisedGain <> 0 _
                    AndAlso Amount <> 0 AndAlso Outstanding <> 0 Then
                    Dim _outvalue As Decimal = Math.Round((UnRealisedGain * (Amount + DiscountAmount)) / Outstanding, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                    ' Caps the result at the full unrealised gain, so settling more than
                    ' Outstanding cannot post more gain than exists.
                    If _outvalue > UnRealisedGain Then
                        _outvalue = UnRealisedGain
                    End If
                    Return _outvalue
                End If
                Return 0.0
            End Get
        End Property

        Friend ReadOnly Property UnRealisedLossToPost() As Decimal Implements ITransactionOffset.UnRealisedLossToPost
            Get
                If Not CurrencyDetails.IsBaseCurrency AndAlso UnRealisedLoss <> 0 _
                   AndAlso Amount <> 0 AndAlso Outstanding <> 0 Then
                    ' Mirrors UnRealisedGainToPost for losses. With a loss of 8, Amount 30,
                    ' DiscountAmount 0 and Outstanding 60, it returns 4, capped at UnRealisedLoss.
                    Dim _outvalue As Decimal = Math.Round((UnRealisedLoss * (Amount + DiscountAmount)) / Outstanding, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                    If _outvalue > UnRealisedLoss Then
                        _outvalue = UnRealisedLoss
                    End If
                    Return _outvalue
                End If
                Return 0.0
            End Get
        End Property

        ''' <summary>
        ''' exchange rate P&L is offset by a realised p&l of the opposite value; for this reason supplier presents its value as negative which allows for the gain for customer and negative for supplier 
        ''' realised = amount (current * amount (foreign currency) / settlementexchangerate) - (amount (current * amount (foreign currency) / fixedexchangerate)
        ''' </summary>
        Friend ReadOnly Property RealisedGain() As Decimal Implements ITransactionOffset.RealisedGain
            Get
                ' Applies only to a foreign-currency transaction whose rate is fixed and where
                ' something is being settled against a non-zero Outstanding. In every other case
                ' it returns 0.
                If Not CurrencyDetails.IsBaseCurrency AndAlso Amount <> 0 AndAlso Outstanding <> 0 AndAlso ExchangeRateIsFixed Then
                    If Not ExchangeRate.Equals(CurrencyRate) Then
                        ' Takes the base value of the settled amount at the current party rate,
                        ' minus its base value at the stored rate. For 110 settled at a current
                        ' rate of 1.0 against a stored rate of 1.1, that is 110 - 100 = 10.
                        Dim _realisedGain = (Math.Round((Amount + DiscountAmount) / CurrencyRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)) _
                        - (Math.Round((Amount + DiscountAmount) / ExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

                        ' Reverses the sign for suppliers, so the example above gives -10 for a
                        ' supplier and 10 for a customer.
                        If PartyType = Enumerations.PartyType.Supplier Then
                            _realisedGain = -_realisedGain
                        End If
                        Return _realisedGain
                    End If
                End If
                Return 0.0
            End Get
        End Property

        Private ReadOnly Property CurrencyRate As Decimal
            Get
                ' Picks the currency's buy rate for suppliers and its sell rate for every other
                ' party type. RealisedGain compares the stored ExchangeRate against this rate.
                If PartyType = Enumerations.PartyType.Supplier Then
                    Return CurrencyDetails.BuyRate
                Else
                    Return CurrencyDetails.SellRate
                End If
            End Get
        End Property

        Public ReadOnly Property AgingDate As DateTime Implements ITransactionOffset.AgingDate
            Get
                Return GetProperty(_AgingDateProperty)
            End Get
        End Property
#End Region

#Region " Overrideable/MustOverride Business Logic "

        ''' <summary>
        ''' Supplies the transaction currency. Its Decimals value sets how Amount and DiscountAmount
        ''' are rounded, and its IsBaseCurrency value switches off all gain and loss figures.
        ''' </summary>
        Public MustOverride ReadOnly Property CurrencyDetails As CurrencyDetailInfo Implements ITransactionOffset.CurrencyDetails

        ''' <summary>
        ''' Decides the sign of RealisedGain and which rate CurrencyRate returns.
        ''' </summary>
        Protected MustOverride ReadOnly Property PartyType As PartyType Implements ITransactionOffset.PartyType

#End Region

#Region " methods "

        ''' <summary>
        ''' Ignores a null detail or one for a different TransactionId. It reloads the three
        ''' balances only when at least one of them has changed. LoadProperty stores them without
        ''' running property rules, so CheckRules then re-evaluates the object, letting
        ''' AmountIsValid judge the existing Amount against the new Outstanding.
        ''' </summary>
        Friend Sub RefreshTransactionOutstandingDetails(ByVal details As TransactionOffsetRefreshDetailInfo)
            If details IsNot Nothing AndAlso details.TransactionId = Me.TransactionId Then
                If details.Outstanding <> Me.Outstanding _
                OrElse details.UnRealisedGain <> Me.UnRealisedGain _
                OrElse details.UnRealisedLoss <> Me.UnRealisedLoss Then

                    LoadProperty(_OutstandingProperty, details.Outstanding)
                    LoadProperty(_UnRealisedGainProperty, details.UnRealisedGain)
                    LoadProperty(_UnRealisedLossProperty, details.UnRealisedLoss)
                    CheckRules()
                End If
            End If
        End Sub

#End Region

#Region " validation "

        ''' <summary>
        ''' Every property name currently falls through to the base authorization check. A
        ''' per-property case added here would take precedence over it.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Select Case propertyName
                Case Else
                    Return MyBase.CanWriteProperty(propertyName)
            End Select
        End Function

        ''' <summary>
        ''' CSLA runs rules in ascending priority order. The Updated rules have the default
        ''' priority, so they recompute the linked values before AmountIsValid, registered at
        ''' priority 1, checks them.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The same check is registered for both Amount and DiscountAmount, so changing either
            ' one revalidates their combined total against Outstanding.
            ValidationRules.AddRule(Of T)(AddressOf TransactionOffset(Of T).AmountIsValid, _AmountProperty, 1)
            ValidationRules.AddRule(Of T)(AddressOf TransactionOffset(Of T).AmountUpdated, _AmountProperty)
            ValidationRules.AddRule(Of T)(AddressOf TransactionOffset(Of T).ProcessUpdated, _ProcessProperty)
            ValidationRules.AddRule(Of T)(AddressOf TransactionOffset(Of T).DiscountUpdated, _DiscountProperty)
            ValidationRules.AddRule(Of T)(AddressOf TransactionOffset(Of T).AmountIsValid, _DiscountAmountProperty, 1)
            ValidationRules.AddRule(Of T)(AddressOf TransactionOffset(Of T).DiscountAmountUpdated, _DiscountAmountProperty)
        End Sub

        ''' <summary>
        ''' Amount is valid when not greater/less than the outstanding balance
        ''' </summary>
        Private Shared Function AmountIsValid(ByVal target As T,
                                       ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' The comparison depends on the sign of Outstanding. With Outstanding 100, Amount 96
            ' and DiscountAmount 5, the result is -1, which fails. With Outstanding -50 and Amount
            ' -60, the result is 10, which also fails, because a credit cannot be overpaid either.
            If target.Outstanding >= 0 Then
                If target.Outstanding - target.Amount - target.DiscountAmount < 0 Then
                    With e
                        .Description = "The amount to be paid off less the discount amount cannot be greater than the outstanding amount."
                    End With
                    Return False
                End If
            Else
                If target.Outstanding - target.Amount - target.DiscountAmount > 0 Then
                    With e
                        .Description = "The amount to be paid off less the discount amount cannot be less than the outstanding amount."
                    End With
                    Return False

                End If
            End If

            ' Amount must carry the sign of Outstanding. When Outstanding is 0, both checks apply,
            ' so only an Amount of 0 passes.
            If target.Outstanding >= 0 Then
                If target.Amount < 0 Then
                    With e
                        .Description = "The amount cannot be negative for a positive un paid amount."
                    End With
                    Return False
                End If
            End If
            If target.Outstanding <= 0 Then
                If target.Amount > 0 Then
                    With e
                        .Description = "The amount cannot be positive for a negative un paid amount."
                    End With
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Process process value when Amount is updated
        ''' </summary>
        Private Shared Function AmountUpdated(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

            ' Returns at once during a fetch so that loading stored values does not recompute the
            ' linked properties. DiscountAmountUpdated also relies on this when it rechecks
            ' Amount.
            Select Case target.RuleState
                Case ValidationRuleState.OnFetch
                    Return True
            End Select

            If e.PropertyName = _AmountProperty.Name Then
                ' Setters run inside the bypass block do not fire rules, which stops the linked
                ' rules from calling each other endlessly. The setters still round their values.
                Using bypass = target.BypassPropertyChecks
                    ' A 100 percent discount takes its own branch because the gross-up formula
                    ' below would divide by zero. In that case the whole Outstanding is written
                    ' off as discount.
                    If target.Discount = 100 Then
                        target.Amount = 0.0
                        target.DiscountAmount = target.Outstanding
                    Else
                        ' Grosses Amount up so that the discount is Discount percent of the total.
                        ' With Amount 95 and Discount 5, the result is 95 / 0.95 - 95 = 5.
                        target.DiscountAmount = (target.Amount / ((100 - target.Discount) / 100)) - target.Amount
                    End If
                    ' Process is true only when the offset consists entirely of discount, with no
                    ' payment.
                    target.Process = (target.Amount = 0) AndAlso (target.DiscountAmount <> 0)
                End Using


            End If
            Return True
        End Function

        ''' <summary>
        ''' Process discount amount when discount is updated
        ''' </summary>
        Private Shared Function DiscountUpdated(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

            Select Case target.RuleState
                Case ValidationRuleState.OnFetch
                    Return True
            End Select

            If e.PropertyName = _DiscountProperty.Name Then
                Using bypass = target.BypassPropertyChecks
                    ' Clamping is done under the bypass, so it does not set off this rule again.
                    If target.Discount > 100 Then
                        target.Discount = 100
                    End If
                    If target.Discount < 0 Then
                        target.Discount = 0
                    End If
                    If target.Discount = 100 Then
                        target.Amount = 0.0
                        target.DiscountAmount = target.Outstanding
                    Else
                        target.DiscountAmount = (target.Amount / ((100 - target.Discount) / 100)) - target.Amount
                    End If
                    ' Recomputes AmountDue as Outstanding less the settlement discount percentage,
                    ' rounded to 2 places. With Outstanding 200 and SettlementDiscount 2.5, it
                    ' returns 195.
                    target.LoadProperty(_AmountDueProperty, target.Outstanding - Decimal.Round(target.Outstanding * (target.SettlementDiscount / 100), 2, MidpointRounding.AwayFromZero))

                    target.Process = (target.Amount = 0) AndAlso (target.DiscountAmount <> 0)
                End Using

                ' When the recomputed discount leaves less room than Amount, the rules on Process
                ' are rerun. For example, with Outstanding 100, Amount 98 and Discount 5,
                ' DiscountAmount becomes 5.16, and 94.84 is less than 98. Because Process is
                ' false, ProcessUpdated then clears Amount and DiscountAmount and resets Discount
                ' to SettlementDiscount.
                If (target.Outstanding >= 0) AndAlso ((target.Outstanding - target.DiscountAmount) < target.Amount) Then
                    target.ValidationRules.CheckRules(_ProcessProperty)
                ElseIf (target.Outstanding < 0) AndAlso ((target.Outstanding - target.DiscountAmount) > target.Amount) Then
                    target.ValidationRules.CheckRules(_ProcessProperty)
                End If

            End If

            Return True
        End Function

        ''' <summary>
        ''' Process and discount value when discount amount is updated
        ''' </summary>
        Private Shared Function DiscountAmountUpdated(ByVal target As T,
                                               ByVal e As Csla.Validation.RuleArgs) As Boolean

            Select Case target.RuleState
                Case ValidationRuleState.OnFetch
                    Return True
            End Select
            If e.PropertyName = _DiscountAmountProperty.Name Then
                Using bypass = target.BypassPropertyChecks
                    ' Caps the discount by magnitude at Outstanding. An entry of 120 against an
                    ' Outstanding of 100 becomes 100, and -120 against -100 becomes -100.
                    If Math.Abs(target.DiscountAmount) > Math.Abs(target.Outstanding) Then
                        target.DiscountAmount = target.Outstanding
                    End If
                    ' The discount must carry the same sign as Amount, or as Outstanding when
                    ' Amount is 0; a mismatched sign resets it to 0.
                    If (target.Amount > 0 OrElse (target.Amount = 0 AndAlso target.Outstanding >= 0)) AndAlso target.DiscountAmount < 0 Then
                        target.DiscountAmount = 0
                    ElseIf (target.Amount < 0 OrElse (target.Amount = 0 AndAlso target.Outstanding <= 0)) AndAlso target.DiscountAmount > 0 Then
                        target.DiscountAmount = 0
                    End If
                    target.Process = ((target.Amount = 0) AndAlso (target.DiscountAmount <> 0))
                    If target.Process Then
                        ' Because Process requires Amount to be 0, this always sets Discount to
                        ' 100.
                        target.Discount = (target.DiscountAmount / (target.Amount + target.DiscountAmount)) * 100
                    End If
                    target.LoadProperty(_AmountDueProperty, target.Outstanding - Decimal.Round(target.Outstanding * (target.SettlementDiscount / 100), 2, MidpointRounding.AwayFromZero))
                End Using

                ' Reruns the Amount rules with the state set to OnFetch, so AmountUpdated returns
                ' without recomputing while AmountIsValid rechecks Amount against the new
                ' DiscountAmount.
                target.CheckRules(ValidationRuleState.OnFetch, _AmountProperty)
            End If

            Return True
        End Function


        ''' <summary>
        ''' Ticking Process settles the whole Outstanding at the current Discount, and unticking it
        ''' clears the offset.
        ''' </summary>
        Private Shared Function ProcessUpdated(ByVal target As T, ByVal e As Csla.Validation.RuleArgs) As Boolean

            Select Case target.RuleState
                Case ValidationRuleState.OnFetch
                    Return True
            End Select
            If e.PropertyName = _ProcessProperty.Name Then
                Using bypass = target.BypassPropertyChecks
                    If target.Process Then
                        ' With Outstanding 200 and Discount 2.5, DiscountAmount becomes 5 and
                        ' Amount becomes 195, so UnPaid reaches 0.
                        target.DiscountAmount = (target.Outstanding * target.Discount) / 100
                        target.Amount = target.Outstanding - target.DiscountAmount
                    Else
                        ' Clearing the offset also restores Discount to the transaction's own
                        ' settlement discount, ready for the next entry.
                        target.Amount = 0
                        target.DiscountAmount = 0
                        target.Discount = target.SettlementDiscount
                    End If
                End Using
            End If

            Return True
        End Function

#End Region

    End Class

End Namespace
