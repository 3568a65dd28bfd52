' Represents one customer journal line: an amount debited or credited to one customer in that
' customer's currency, balanced against a general ledger account, and optionally settled against
' the customer's open items through offset lines. When the journal offsets ByOffset, Debit and
' Credit are worked out from the offset total each time an offset line changes, and users cannot
' edit them directly; otherwise the user enters the amount and the offsets absorb it.
' Base-currency amounts, gains and bank variation are computed on demand by dividing by the line's
' exchange rate. Customer and account details are cached on the object, and the validation rules
' reload them whenever those ids change; the customer rule also copies customer defaults and
' resets the rate. A CustomerJournal parent creates, fetches and saves the line through the CSLA
' child data portal, using stored procedures for merge and delete.
Option Strict On
Option Explicit On
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors.Transaction

#Region "Customer Journal Line"

    <Serializable()> _
    Partial Public NotInheritable Class CustomerJournalLine
        Inherits CalvefenGeneralBusinessBase(Of CustomerJournalLine)
        Implements ICustomerJournalTransactionLine, IProcessable, ITransactionLineOffsets, ICashTaxTransactionLine, IForeignExchange, ICloneAsNew

#Region " Business Methods "

#Region " Properties "


        ''' <summary>
        ''' Child_Create fills Id from GetNextId. OnInsertUpdate replaces it with the database id
        ''' returned through an InputOutput parameter when the line is new.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the Id value
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' One-based position of the line in its parent list. The position is recomputed on every
        ''' read, so removing an earlier line renumbers later ones, and OnInsertUpdate saves
        ''' whatever position the line has at that moment.
        ''' </summary>
        Public ReadOnly Property LineNo() As Int32
            Get
                If TypeOf Parent Is CustomerJournalLineList Then
                    Return CType(Me.Parent, Global.System.Collections.ObjectModel.Collection(Of CustomerJournalLine)).IndexOf(Me) + 1
                Else
                    ' Nothing converted to Int32 is 0, so a line outside a CustomerJournalLineList
                    ' reports line number 0.
                    Return Nothing
                End If
            End Get
        End Property
        Private Shared ReadOnly _ProjectProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Project)
        ''' <summary>
        ''' Gets and sets the Project value
        ''' </summary>
        Public Property Project() As Int32
            Get
                Return GetProperty(_ProjectProperty)
            End Get
            Set(ByVal value As Int32)
                SetProperty(_ProjectProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Child_Create and CloneAsNew default this to the system date from the user defaults.
        ''' CanWriteProperty locks it once any offset is marked for processing.
        ''' </summary>
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.TransactionDate)
        ''' <summary>
        ''' Gets and sets the Transaction Date value
        ''' </summary>
        Public Property TransactionDate() As DateTime
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(_TransactionDateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Gets and sets the Description value
        ''' </summary>
        <Required()> _
        <StringLength(100)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _AccountProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Account)
        ''' <summary>
        ''' Gets and sets the Account value
        ''' </summary>
        <Required()> _
        Public Property Account() As Int32
            Get
                Return GetProperty(_AccountProperty)
            End Get
            Set(ByVal value As Int32)
                SetProperty(_AccountProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Amount in the customer's currency, not base currency; BaseDebit converts it.
        ''' CanWriteProperty blocks direct writes under ByOffset, where UpdateParentProperties sets
        ''' it from the offsets instead.
        ''' </summary>
        Private Shared ReadOnly _DebitProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Debit)
        ''' <summary>
        ''' Gets and sets the Debit value
        ''' </summary>
        <PositiveRange()> _
        Public Property Debit() As Decimal
            Get
                Return GetProperty(_DebitProperty)
            End Get
            Set(ByVal value As Decimal)
                ' The value is rounded to the decimal places of the customer's group currency. For
                ' example, 12.345 with 2 decimals stores 12.35, and 12.5 with 0 decimals stores
                ' 13. The precision comes from the customer whose details are cached when the
                ' value is assigned, so an amount set before the customer is set or changed uses
                ' the earlier customer's currency.
                SetProperty(_DebitProperty, Decimal.Round(value, Me.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        Private Shared ReadOnly _CreditProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Credit)
        ''' <summary>
        ''' Gets and sets the Credit value
        ''' </summary>

        <PositiveRange()> _
        Public Property Credit() As Decimal
            Get
                Return GetProperty(_CreditProperty)
            End Get
            Set(ByVal value As Decimal)
                ' Rounded the same way as Debit: half away from zero, to the customer currency's
                ' decimal places.
                SetProperty(_CreditProperty, Decimal.Round(value, Me.CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
            End Set
        End Property

        ''' <summary>
        ''' Changing the customer triggers ValidateCustomer, which reloads the cached details and
        ''' therefore the currency. At priority 1 it also triggers UpdateOffsets. CanWriteProperty
        ''' locks the customer once offsets are marked for processing.
        ''' </summary>
        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Customer)
        ''' <summary>
        ''' Gets and sets the Customer value
        ''' </summary>
        <Required()> _
        Public Property Customer() As Int32
            Get
                Return GetProperty(_CustomerProperty)
            End Get
            Set(ByVal value As Int32)
                SetProperty(_CustomerProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        ''' <summary>
        ''' Gets and sets the Reference value
        ''' </summary>
        <StringLength(25), Required()> _
        Public Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ReferenceProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.AnalysisCode)
        ''' <summary>
        ''' Gets and sets the Analysis Code value
        ''' </summary>
        Public Property AnalysisCode() As Int32
            Get
                Return GetProperty(_AnalysisCodeProperty)
            End Get
            Set(ByVal value As Int32)
                SetProperty(_AnalysisCodeProperty, value)
            End Set
        End Property


        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.SalesRepresentative)
        ''' <summary>
        ''' Gets and sets the Sales Representative value
        ''' </summary>
        Public Property SalesRepresentative() As Int32
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
            Set(ByVal value As Int32)
                SetProperty(_SalesRepresentativeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Open items of the customer that this line settles. Only OnFetch, UpdateOffsets and
        ''' ReloadOffsets load the list, and CloneAsNew clears it.
        ''' </summary>
        Private Shared ReadOnly _OffsetLinesProperty As PropertyInfo(Of CustomerOffsetLineList) = RegisterProperty(Of CustomerOffsetLineList)(Function(c) c.OffsetLines)
        ''' <summary>
        ''' Gets the offset lines for this journal line.
        ''' </summary>
        Public ReadOnly Property OffsetLines() As CustomerOffsetLineList
            Get
                ' Until offsets are loaded, each read hands back a fresh empty list that is not
                ' stored on the line. OffsetAmount therefore sums to 0, and edits made to that
                ' list are not kept.
                If OffsetsLoaded = False Then
                    Return CustomerOffsetLineList.NewList
                Else
                    Return ReadProperty(_OffsetLinesProperty)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The same offset lines, exposed as ITransactionOffset for AutomaticallyOffset,
        ''' ClearAllOffsets and ProcessAllOffsets.
        ''' </summary>
        Private ReadOnly Property Offsets() As IEnumerable(Of ITransactionOffset) Implements ITransactionLineOffsets.Offsets
            Get
                Return OffsetLines.Cast(Of ITransactionOffset)()
            End Get
        End Property

        ''' <summary>
        ''' Outstanding amount signed by direction: positive for a payment, negated for a deposit.
        ''' For a deposit with Credit 100 and offsets totalling 30, OutstandingAmount is 70 and this
        ''' returns -70. ValidateOutstanding and the gain calculations rely on this sign.
        ''' </summary>
        Friend ReadOnly Property Outstanding() As Decimal
            Get
                If Me.TransactionMethod = TransactionMethod.Payment Then
                    Return Me.OutstandingAmount
                Else
                    Return -Me.OutstandingAmount
                End If
            End Get
        End Property


        ''' <summary>
        ''' Cached customer lookup. The getter loads it only the first time. ValidateCustomer
        ''' overwrites it whenever Customer is validated, which keeps it in step with the Customer
        ''' id.
        ''' </summary>
        Private Shared ReadOnly _CustomerDetailsProperty As PropertyInfo(Of CustomerDetailInfo) = RegisterProperty(Of CustomerDetailInfo)(Function(c) c.CustomerDetails, RelationshipTypes.Child)
        ''' <summary>
        ''' Gets the customer details
        ''' </summary>
        Public ReadOnly Property CustomerDetails() As CustomerDetailInfo
            Get
                ' FieldExists is used instead of a null check, so the lookup runs once per object
                ' rather than on every read.
                If FieldManager.FieldExists(_CustomerDetailsProperty) = False Then
                    LoadProperty(Of CustomerDetailInfo)(_CustomerDetailsProperty, CustomerDetailInfo.GetObject(Me.Customer))
                End If
                Return GetProperty(_CustomerDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Cached account lookup. The getter loads it lazily, and ValidateAccount reloads it each
        ''' time Account is validated.
        ''' </summary>
        Private Shared ReadOnly _AccountDetailsProperty As PropertyInfo(Of AccountDetailInfo) = RegisterProperty(Of AccountDetailInfo)(Function(c) c.AccountDetails, RelationshipTypes.Child)
        ''' <summary>
        ''' Gets the account details
        ''' </summary>
        Public ReadOnly Property AccountDetails() As AccountDetailInfo
            Get
                If FieldManager.FieldExists(_AccountDetailsProperty) = False Then
                    LoadProperty(Of AccountDetailInfo)(_AccountDetailsProperty, AccountDetailInfo.GetObject(Account))
                End If
                Return GetProperty(_AccountDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Produces one cash tax posting for each offset line with a non-zero base amount, linked
        ''' to the journal header, this line's id and line number. The parent must be an
        ''' ICustomerJournalTransactionLineList whose root is the journal transaction, or the casts
        ''' throw.
        ''' </summary>
        Private ReadOnly Property ICashTaxTransactionLine_TaxPostings As IEnumerable(Of IPostTaxTransactionLine) Implements ICashTaxTransactionLine.TaxPostings
            Get
                Dim postings As New Global.System.Collections.Generic.List(Of IPostTaxTransactionLine)
                Dim transHeader As ICustomerJournalTransaction = DirectCast(DirectCast(Me.Parent, ICustomerJournalTransactionLineList).RootParent, ICustomerJournalTransaction)
                For Each line In OffsetLines
                    ' Offsets with a zero base amount are skipped, so a line with no effective
                    ' offsets yields an empty sequence.
                    If line.BaseAmount <> 0 Then
                        ' The offset's base amount is negated, so the tax posting carries the
                        ' opposite sign to the open item it settles.
                        postings.Add(TaxPosting.NewCashObject(line.SourceId, _
                                                 transHeader.TransactionId, _
                                                 line.TransactionType, _
                                                 Me.Id, _
                                                 Me.LineNo, _
                                                 -line.BaseAmount, _
                                                 Me.Description, _
                                                 transHeader.TransactionNumber, _
                                                 Me.Reference, _
                                                 Me.TransactionDate, _
                                                 Me.TransactionType))
                    End If
                Next
                Return postings
            End Get
        End Property

#Region "Exchange Rate"



        ''' <summary>
        ''' When true, the rate is not refreshed to the currency's buy rate on fetch, and
        ''' UnRealisedGain returns 0. In the Default rule state, ValidateCustomer sets it to true
        ''' for base-currency customers.
        ''' </summary>
        Private Shared ReadOnly _ExchangeRateIsFixedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ExchangeRateIsFixed)
        Public Property ExchangeRateIsFixed() As Boolean Implements IForeignExchange.ExchangeRateIsFixed
            Get
                Return GetProperty(_ExchangeRateIsFixedProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ExchangeRateIsFixedProperty, value)

            End Set
        End Property

        ''' <summary>
        ''' Units of customer currency per unit of base currency. Every base amount here is the
        ''' foreign amount divided by this value. For example, Credit 110 at rate 1.1 gives
        ''' BaseCredit 100.
        ''' </summary>
        Private Shared ReadOnly _ExchangeRateProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ExchangeRate)
        Public Property ExchangeRate() As Decimal Implements IForeignExchange.ExchangeRate
            Get
                Return GetProperty(_ExchangeRateProperty)
            End Get
            Set(ByVal value As Decimal)
                SetProperty(_ExchangeRateProperty, value)

            End Set
        End Property

        ''' <summary>
        ''' True only when the customer's currency is foreign and both the customer and currency
        ''' lookups are valid.
        ''' </summary>
        Public ReadOnly Property UseForeignExchange() As Boolean Implements IForeignExchange.UseForeignExchange
            Get
                'Not base currency and valid customer
                Return Me.CurrencyDetails.IsBaseCurrency = False AndAlso _
                       Me.CustomerDetails.IsValid AndAlso Me.CurrencyDetails.IsValid
            End Get
        End Property

        ''' <summary>
        ''' Always false: the rate is never stored inverted for this line.
        ''' </summary>
        Private ReadOnly Property IForeignExchange_CurrencyDetailsInverted As Boolean Implements IForeignExchange.CurrencyDetailsInverted
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Credit converted to base currency at the line's rate and rounded half away from zero to
        ''' the base currency's decimals.
        ''' </summary>
        Public ReadOnly Property BaseCredit() As Decimal
            Get
                Return Decimal.Round(Credit / ExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        Public ReadOnly Property BaseDebit() As Decimal
            Get
                Return Decimal.Round(Debit / ExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Signed Outstanding in base currency. A payment with 55 outstanding at rate 1.1 gives
        ''' 50.00.
        ''' </summary>
        Friend ReadOnly Property BaseOutstanding() As Decimal
            Get
                Return Decimal.Round(Outstanding / ExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Unrealised gain on the part still outstanding: the outstanding amount valued at today's
        ''' buy rate minus the same amount at the line's rate. For example, Outstanding 110, line
        ''' rate 1.1 (base 100) and buy rate 1.0 (base 110) give 10. The result is 0 for base
        ''' currency, for a fixed rate, or when the two rates are equal.
        ''' </summary>
        Public ReadOnly Property UnRealisedGain() As Decimal
            Get
                If Me.ExchangeRateIsFixed = False AndAlso Me.CurrencyDetails.IsBaseCurrency = False Then
                    If ExchangeRate.Equals(Me.CurrencyDetails.BuyRate) = False Then
                        '   Only Outstanding balance is used in unrealised gain/loss calculations
                        Return Decimal.Round(Outstanding / Me.CurrencyDetails.BuyRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero) - BaseOutstanding
                    End If
                End If
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Gain on the settled part: debit minus credit minus outstanding valued at the buy rate,
        ''' less the same figure at the line's rate. For example, Debit 110 with 55 outstanding,
        ''' line rate 1.1 and buy rate 1.0 give (110 - 0 - 55) - ((100 - 0) - 50) = 5. Unlike
        ''' UnRealisedGain, a fixed rate does not make this 0.
        ''' </summary>
        Public ReadOnly Property RealisedGain() As Decimal
            Get
                If Me.CurrencyDetails.IsBaseCurrency = False Then
                    If Me.ExchangeRate.Equals(Me.CurrencyDetails.BuyRate) = False Then
                        ' Each term is rounded to base decimals separately before subtracting, so
                        ' the result can differ by a rounding unit from rounding the net amount
                        ' once.
                        Return (Decimal.Round(Debit / Me.CurrencyDetails.BuyRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)) - _
                                (Decimal.Round(Credit / Me.CurrencyDetails.BuyRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)) - _
                                (Decimal.Round(Outstanding / Me.CurrencyDetails.BuyRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)) - _
                                ((Me.BaseDebit - Me.BaseCredit) - BaseOutstanding)
                    End If
                End If
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Difference in base value for a foreign bank account between the line's rate and the rate
        ''' held on the bank account. For example, Debit 110 at line rate 1.1 is 100, at bank rate
        ''' 1.0 it is 110, so the variation is -10. It is 0 for base-currency customers and for
        ''' non-bank or base bank accounts.
        ''' </summary>
        Friend ReadOnly Property LineBankVariation() As Decimal
            Get
                If Not Me.CurrencyDetails.IsBaseCurrency AndAlso Me.AccountDetails.AccountType.IsBank AndAlso Not Me.AccountDetails.AccountType.IsBase Then
                    'Find Rate in Bank Account
                    'This will return us the base rate
                    Dim bank As BankAccountDetailInfo = BankAccountDetailInfo.GetObject(Me.Account)
                    'Less Based Rate
                    Return (Me.BaseDebit - Me.BaseCredit) - Decimal.Round(((Me.Debit - Me.Credit) / bank.ExchangeRate), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)
                Else
                    Return 0
                End If
            End Get
        End Property


#End Region


        Public ReadOnly Property CurrencyCode() As String
            Get
                Return CurrencyDetails.Code
            End Get
        End Property

        Public ReadOnly Property CurrencyDescription() As String
            Get
                Return CurrencyDetails.Description
            End Get
        End Property

        ''' <summary>
        ''' Passes the refresh on to the offset list so each offset's outstanding figures match the
        ''' current transactions.
        ''' </summary>
        Friend Sub RefreshTransactionOutstandingDetails()
            Me.OffsetLines.RefreshTransactionOutstandingDetails()
        End Sub

        ''' <summary>
        ''' Supplies a ForeignExchange object built from this line's IForeignExchange members
        ''' (currency, rate, fixed flag).
        ''' </summary>
        Private Function GetClonedForeignExchangeObject() As ForeignExchange Implements ICustomerJournalTransactionLine.GetClonedForeignExchangeObject
            Return ForeignExchange.GetObject(Me)
        End Function

        ''' <summary>
        ''' Re-runs the rules in the OnFetch state. In that state ValidateCustomer refreshes a
        ''' floating foreign rate to the buy rate but does not copy customer defaults.
        ''' </summary>
        Friend Sub RunLineValidationRefreshRules()
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' Keeps Debit and Credit in step with the offset lines whenever one of them changes.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            ' Only a named property change on an offset line triggers the recalculation;
            ' list-level changes without PropertyChangedArgs are ignored here.
            If TypeOf e.ChildObject Is CustomerOffsetLine AndAlso Not e.PropertyChangedArgs Is Nothing AndAlso Not String.IsNullOrEmpty(e.PropertyChangedArgs.PropertyName) Then
                UpdateParentProperties(e.PropertyChangedArgs.PropertyName)
            End If
            ' The recalculation happens before the base call, so listeners of the bubbled
            ' ChildChanged see the new amounts.
            MyBase.OnChildChanged(e)
            ' Marking Debit and Credit changed re-runs their rules, including ValidateOutstanding,
            ' and notifies bindings, because the bypassed setters in UpdateParentProperties did
            ' neither.
            If TypeOf e.ChildObject Is CustomerOffsetLine AndAlso Not e.PropertyChangedArgs Is Nothing Then
                Me.PropertyHasChanged(_DebitProperty.Name)
                Me.PropertyHasChanged(_CreditProperty.Name)
            End If
        End Sub

        ''' <summary>
        ''' Under ByOffset, writes the absolute offset total to the side matching TransactionMethod
        ''' and zeroes the other. For example, offsets summing to 40 make a deposit with Credit 40,
        ''' and offsets summing to -40 make a payment with Debit 40. Either way OutstandingAmount
        ''' then works out to 0.
        ''' </summary>
        Private Sub UpdateParentProperties(ByVal propertyName As String)
            ' The bypass is needed because CanWriteProperty refuses Debit and Credit under
            ' ByOffset, so an ordinary assignment here would be rejected.
            Using BypassPropertyChecks()
                If OffsetMethod = Enumerations.OffsetMethod.ByOffset Then
                    If Me.TransactionMethod = TransactionMethod.Deposit Then
                        Me.Credit = Math.Abs(Me.OffsetAmount)
                        Me.Debit = 0
                    Else
                        Me.Credit = 0
                        Me.Debit = Math.Abs(Me.OffsetAmount)
                    End If
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Drops offset lines the user never changed, so they are not saved with the line.
        ''' </summary>
        Friend Sub RemoveUnmodifiedOffsets()
            OffsetLines.RemoveUnmodifiedOffsets()
        End Sub

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' Determines whether writing a specific property is allowed.
        ''' </summary>
        ''' <param name="propertyName">Name of property</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' A processed journal makes every property of the line read-only.
            If Me.IsProcessed Then
                Return False
            ElseIf propertyName.Equals(_CustomerProperty.Name) AndAlso Me.OffsetLines.OffsetsMarkedForProcess Then
                Return False
            ElseIf propertyName.Equals(_TransactionDateProperty.Name) AndAlso Me.OffsetLines.OffsetsMarkedForProcess Then
                Return False
            ElseIf propertyName.Equals(_CreditProperty.Name) AndAlso Me.OffsetMethod = Enumerations.OffsetMethod.ByOffset Then
                Return False
            ElseIf propertyName.Equals(_DebitProperty.Name) AndAlso Me.OffsetMethod = Enumerations.OffsetMethod.ByOffset Then
                Return False
            ElseIf propertyName.Equals(_ExchangeRateIsFixedProperty.Name) OrElse propertyName.Equals(_ExchangeRateProperty.Name) Then
                Return Me.CurrencyDetails.IsValid = True AndAlso Me.CurrencyDetails.IsBaseCurrency = False
            ElseIf propertyName.Equals(_ProjectProperty.Name) Then
                ' TryCast yields Nothing when the parent is not a line list, so the ?. chain
                ' yields Nothing and If returns False: a detached line cannot edit project,
                ' analysis code or sales rep. These are editable only when the journal defaults
                ' place them at line level.
                Return If(TryCast(Me.Parent, ICustomerJournalTransactionLineList)?.RootParent.Defaults.DR.JournalProjectLevel = TransactionLevelMethod.ByLine, False)
            ElseIf propertyName.Equals(_AnalysisCodeProperty.Name) Then
                Return If(TryCast(Me.Parent, ICustomerJournalTransactionLineList)?.RootParent.Defaults.DR.JournalAnalysisCodeLevel = TransactionLevelMethod.ByLine, False)
            ElseIf propertyName.Equals(_SalesRepresentativeProperty.Name) Then
                Return If(TryCast(Me.Parent, ICustomerJournalTransactionLineList)?.RootParent.Defaults.DR.JournalSalesRepLevel = TransactionLevelMethod.ByLine, False)
            End If
            Return MyBase.CanWriteProperty(propertyName)

        End Function

        ''' <summary>
        ''' Priority-1 rules run after the priority-0 rules on the same property. For example,
        ''' ValidateOutstanding sees the amounts after SingleValueOnly has zeroed the opposite side,
        ''' and UpdateOffsets runs after ValidateCustomer has loaded the new customer.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Entering a non-zero debit clears the credit, and the reverse, so a line never
            ' carries both.
            ValidationRules.AddRule(AddressOf SingleValueOnly, _DebitProperty)
            ValidationRules.AddRule(AddressOf SingleValueOnly, _CreditProperty)
            ValidationRules.AddRule(AddressOf ValidateOutstanding, _DebitProperty, 1)
            ValidationRules.AddRule(AddressOf ValidateOutstanding, _CreditProperty, 1)
            ' Both date rules come from CommonRules and run on every date change.
            ValidationRules.AddRule(AddressOf ValidTransactionDate, _TransactionDateProperty)
            ValidationRules.AddRule(AddressOf ValidTurnoverYear, _TransactionDateProperty)
            ValidationRules.AddRule(AddressOf ValidateCustomer, _CustomerProperty)
            ' Reloads the offsets for the new customer after ValidateCustomer has run at priority
            ' 0.
            ValidationRules.AddRule(AddressOf UpdateOffsets, _CustomerProperty, 1)
            ValidationRules.AddRule(AddressOf ValidateAccount, _AccountProperty)
            ValidationRules.AddRule(AddressOf ProjectRequired, _ProjectProperty)
            ValidationRules.AddRule(AddressOf AnalysisCodeRequired, _AnalysisCodeProperty)
            ValidationRules.AddRule(AddressOf SalesRepresentativeRequired, _SalesRepresentativeProperty)

            ValidationRules.AddRule(AddressOf ValidProject, _ProjectProperty, 1)
            ValidationRules.AddRule(AddressOf ValidCustomerAnalysisCode, _AnalysisCodeProperty, 1)
            ValidationRules.AddRule(AddressOf ValidSalesRepresentative, _SalesRepresentativeProperty, 1)

            ' A change to OffsetLines re-runs the Debit and Credit rules, which recheck the
            ' outstanding amount against the new offsets.
            ValidationRules.AddDependentProperty(_OffsetLinesProperty, _DebitProperty)
            ValidationRules.AddDependentProperty(_OffsetLinesProperty, _CreditProperty)
            ' Each amount re-runs the other's rules one way only, so a debit change revalidates
            ' credit, and credit has its own matching registration.
            ValidationRules.AddDependentProperty(_DebitProperty, _CreditProperty, False)
            ValidationRules.AddDependentProperty(_CreditProperty, _DebitProperty, False)

        End Sub

        ''' <summary>
        ''' Always returns true; it exists only for the side effect of zeroing the opposite amount.
        ''' The bypass stops that write from re-running rules or being refused under ByOffset.
        ''' </summary>
        Private Shared Function SingleValueOnly(ByVal target As CustomerJournalLine, ByVal e As RuleArgs) As Boolean
            Using target.BypassPropertyChecks
                If e.PropertyName = _CreditProperty.Name AndAlso target.Credit <> 0 Then
                    target.Debit = 0
                ElseIf e.PropertyName = _DebitProperty.Name AndAlso target.Debit <> 0 Then
                    target.Credit = 0
                End If
            End Using
            Return True
        End Function

        ''' <summary>
        ''' Rejects an amount that leaves the outstanding balance negative or larger than the amount
        ''' itself. For example, a payment of Debit 100 with offsets summing to -130 gives
        ''' Outstanding -30 and fails. A deposit of Credit 100 with offsets of 130 gives
        ''' OutstandingAmount -30, so -Outstanding is -30 and fails.
        ''' </summary>
        Private Shared Function ValidateOutstanding(ByVal target As CustomerJournalLine, ByVal e As RuleArgs) As Boolean
            ' When both amounts are 0, the debit check fails only on a negative Outstanding and
            ' the credit check only on a positive one, so offsets on a zero-value line are still
            ' caught.
            If (e.PropertyName = _DebitProperty.Name AndAlso target.Debit <> 0 AndAlso _
               (target.Outstanding > target.Debit OrElse target.Outstanding < 0)) _
                OrElse (e.PropertyName = _DebitProperty.Name AndAlso target.Debit = 0 AndAlso target.Credit = 0 AndAlso _
               target.Outstanding < 0) Then
                e.Description = "This outstanding amount cannot be greater than the amount of the customer journal line"
                Return False
            ElseIf (e.PropertyName = _CreditProperty.Name AndAlso target.Credit <> 0 AndAlso _
               (-target.Outstanding > target.Credit OrElse -target.Outstanding < 0)) _
               OrElse (e.PropertyName = _CreditProperty.Name AndAlso target.Debit = 0 AndAlso target.Credit = 0 AndAlso _
               target.Outstanding > 0) Then
                e.Description = "This outstanding amount cannot be greater than the amount of the customer journal line"
                Return False
            Else
                Return True
            End If
        End Function


        ''' <summary>
        ''' Validates the customer and, depending on the rule state, refreshes the exchange rate and
        ''' copies customer defaults to the line.
        ''' </summary>
        Private Shared Function ValidateCustomer(ByVal target As CustomerJournalLine, ByVal e As RuleArgs) As Boolean
            ' Reloads the cached details on every run, because the CustomerDetails getter would
            ' otherwise keep the previous customer's data after Customer changes.
            target.LoadProperty(Of CustomerDetailInfo)(_CustomerDetailsProperty, CustomerDetailInfo.GetObject(target.Customer))

            ' On fetch or copy, an unprocessed foreign line with a floating rate is moved to the
            ' current buy rate. Processed lines keep the rate they were posted with.
            If target.RuleState = ValidationRuleState.OnFetch AndAlso target.IsProcessed = False AndAlso Not target.CurrencyDetails.IsBaseCurrency AndAlso target.ExchangeRateIsFixed = False Then
                If Not target.CurrencyDetails.BuyRate = target.ExchangeRate Then
                    ' LoadProperty sets the rate without marking it as a user change, and the
                    ' explicit CheckRules then validates it.
                    target.LoadProperty(_ExchangeRateProperty, target.CurrencyDetails.BuyRate)
                    target.CheckRules(_ExchangeRateProperty)
                End If
            End If

            ' Only in the default rule state are the customer's sales rep and analysis code copied
            ' to line level. This state also resets the rate to the buy rate, fixed only for base currency. When
            ' the currency is invalid, the rate falls back to 1 so the base amounts can still be
            ' divided.
            If target.RuleState = ValidationRuleState.Default Then
                If Not target.Parent Is Nothing Then
                    If DirectCast(target.Parent, CustomerJournalLineList).RootParent.Defaults.DR.JournalSalesRepLevel = TransactionLevelMethod.ByLine Then
                        target.SalesRepresentative = target.CustomerDetails.SalesRepresentative
                    End If
                    If DirectCast(target.Parent, CustomerJournalLineList).RootParent.Defaults.DR.JournalAnalysisCodeLevel = TransactionLevelMethod.ByLine Then
                        target.AnalysisCode = target.CustomerDetails.AnalysisCode
                    End If
                End If

                'per line default
                If target.CurrencyDetails.IsValid Then
                    target.LoadProperty(Of Decimal)(_ExchangeRateProperty, target.CurrencyDetails.BuyRate)
                    target.LoadProperty(Of Boolean)(_ExchangeRateIsFixedProperty, target.CurrencyDetails.IsBaseCurrency)
                Else
                    target.LoadProperty(Of Decimal)(_ExchangeRateProperty, 1)
                    target.LoadProperty(Of Boolean)(_ExchangeRateIsFixedProperty, False)
                End If
                target.CheckRules(_ExchangeRateProperty)
                target.CheckRules(_ExchangeRateIsFixedProperty)
            End If

            ' Failure checks run after the defaults are applied, so an invalid customer still
            ' leaves the rate at 1 from the fallback above.
            If target.CustomerDetails.IsValid = False Then
                e.Description = "This customer does not exist"
                Return False
            ElseIf target.CustomerDetails.IsProspective = True Then
                e.Description = "Prospective customer is not allowed for this transaction"
                Return False
            ElseIf target.CustomerDetails.Active = False Then
                e.Description = "This customer is inactive"
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Replaces the loaded offset list with the open items of the newly chosen customer. It
        ''' never reports a failure.
        ''' </summary>
        Private Shared Function UpdateOffsets(ByVal target As CustomerJournalLine, ByVal e As RuleArgs) As Boolean

            ' In fetch or copy states the offsets already belong to the stored customer, so they
            ' are not reloaded.
            If target.RuleState <> ValidationRuleState.Default Then
                Return True
            End If

            ' A processed line keeps its offsets, and a line whose offsets were never loaded is
            ' left for ReloadOffsets or a later fetch.
            If target.IsProcessed OrElse target.OffsetsLoaded = False Then
                Return True
            End If

            target.LoadProperty(Of CustomerOffsetLineList)(_OffsetLinesProperty, CustomerOffsetLineList.GetList(target.Id, target.Customer))

            Return True
        End Function

        ''' <summary>
        ''' Checks that the contra account exists, is active and allows journals, and that a foreign
        ''' bank account matches the customer's currency.
        ''' </summary>
        Private Shared Function ValidateAccount(ByVal target As CustomerJournalLine, ByVal e As RuleArgs) As Boolean
            ' Reloaded for the same reason as the customer details: the AccountDetails getter only
            ' loads once.
            target.LoadProperty(Of AccountDetailInfo)(_AccountDetailsProperty, AccountDetailInfo.GetObject(target.Account))


            If target.AccountDetails.IsValid = False Then
                e.Description = "This account does not exist"
                Return False
            ElseIf target.AccountDetails.IsActive = False Then
                e.Description = "This account is inactive"
                Return False
            Else
                ' Only non-base bank accounts are tied to a currency; base banks and ordinary
                ' accounts accept any customer.
                If Not target.AccountDetails.AccountType.IsBase AndAlso target.AccountDetails.AccountType.IsBank Then
                    'Check The currency is valid for that bank 
                    If target.CurrencyDetails.IsBaseCurrency Then
                        e.Description = "This account is a foreign bank and cannot be used against a local customer"
                        Return False
                    Else
                        ' The bank's own currency must be the same currency as the customer's
                        ' group currency.
                        If BankAccountDetailInfo.GetObject(target.Account).Currency.Id <> target.CurrencyDetails.Id Then
                            e.Description = "This account is a foreign bank and cannot be used against a foreign customer of a different currency"
                            Return False
                        End If
                    End If

                End If
                ' Journal permission is checked only after the bank test passes, so a foreign bank
                ' mismatch is reported first.
                If target.AccountDetails.AllowJournal = False Then
                    e.Description = "This account is not flagged for journals"
                    Return False
                End If
            End If

            'passed tests
            Return True
        End Function

        ''' <summary>
        ''' Requires a non-zero project only when the journal defaults both force a project and
        ''' place it at line level. A processed or detached line always passes.
        ''' </summary>
        Private Shared Function ProjectRequired(ByVal target As CustomerJournalLine, ByVal e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            ' The description is set before the value test, but it only appears when the rule
            ' returns False.
            If Not target.Parent Is Nothing Then
                If DirectCast(target.Parent, ICustomerJournalTransactionLineList).RootParent.Defaults.DR.ForceJournalProject AndAlso DirectCast(target.Parent, ICustomerJournalTransactionLineList).RootParent.Defaults.DR.JournalProjectLevel = TransactionLevelMethod.ByLine Then
                    e.Description = "A project is required"
                    If target.Project = 0 Then
                        Return False
                    End If
                End If
                Return True
            End If

            Return True
        End Function

        Private Shared Function AnalysisCodeRequired(ByVal target As CustomerJournalLine, ByVal e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            If Not target.Parent Is Nothing Then
                If DirectCast(target.Parent, ICustomerJournalTransactionLineList).RootParent.Defaults.DR.ForceJournalAnalysisCode AndAlso DirectCast(target.Parent, ICustomerJournalTransactionLineList).RootParent.Defaults.DR.JournalAnalysisCodeLevel = TransactionLevelMethod.ByLine Then
                    e.Description = "An analysis code is required"
                    If target.AnalysisCode = 0 Then
                        Return False
                    End If
                End If
                Return True
            End If

            Return True
        End Function

        Private Shared Function SalesRepresentativeRequired(ByVal target As CustomerJournalLine, ByVal e As RuleArgs) As Boolean

            If target.IsProcessed Then Return True

            If Not target.Parent Is Nothing Then
                If DirectCast(target.Parent, ICustomerJournalTransactionLineList).RootParent.Defaults.DR.ForceJournalSalesRep AndAlso DirectCast(target.Parent, ICustomerJournalTransactionLineList).RootParent.Defaults.DR.JournalSalesRepLevel = TransactionLevelMethod.ByLine Then
                    e.Description = "A sales representative is required"
                    If target.SalesRepresentative = 0 Then
                        Return False
                    End If
                End If
                Return True
            End If
            Return True
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private so that lines are built only through the data portal factories below.
        ''' </summary>
        Private Sub New()
            DisableIEditableObject = True
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Builds a line from the current reader row through Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CustomerJournalLine
            Return DataPortal.FetchChild(Of CustomerJournalLine)(edr)
        End Function

        ''' <summary>
        ''' Creates a fresh line through Child_Create with a new id and today's system date.
        ''' </summary>
        Friend Shared Function NewObject() As CustomerJournalLine
            Return DataPortal.CreateChild(Of CustomerJournalLine)()
        End Function

        ''' <summary>
        ''' The source argument is only used to select this overload; the copy is created exactly
        ''' like a blank line.
        ''' </summary>
        Friend Shared Function NewObject(ByVal source As CustomerJournalLine) As CustomerJournalLine
            Return DataPortal.CreateChild(Of CustomerJournalLine)(source)
        End Function

        Private Sub Child_Create()
            ' GetNextId gives the unsaved line an id that ties its offset lines to it until the
            ' database id comes back on insert.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)

            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(ByVal source As CustomerJournalLine)
            Child_Create()
        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            OnFetch(edr)
        End Sub

        Private Sub Child_Insert(ByVal parent As CustomerJournal)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(ByVal parent As CustomerJournal)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_DeleteSelf(ByVal parent As CustomerJournal)
            OnDeleteSelf(parent)
        End Sub

        ''' <summary>
        ''' Reads one CustomerJournalLineId row with LoadProperty, so setters, rounding and rules
        ''' are skipped and the object is not marked dirty.
        ''' </summary>
        Private Sub OnFetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("CustomerJournalLineId"))
                LoadProperty(_CustomerProperty, .GetInteger("CustomerId"))
                LoadProperty(_AccountProperty, .GetInteger("AccountId"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' The foreign columns are the entered amounts. The base debit and credit written
                ' on save are recomputed from these and the stored rate rather than read back.
                LoadProperty(_DebitProperty, .GetDecimal("ForeignDebit"))
                LoadProperty(_CreditProperty, .GetDecimal("ForeignCredit"))

                ' The stored rate is loaded as saved. Any refresh to the buy rate happens later,
                ' in the OnFetch rule run.
                LoadProperty(_ExchangeRateProperty, .GetDecimal("ExchangeRate"))
                LoadProperty(_ExchangeRateIsFixedProperty, .GetBoolean("ExchangeRateIsFixed"))

                LoadProperty(_ProjectProperty, .GetInteger("ProjectId"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                LoadProperty(_AnalysisCodeProperty, .GetInteger("AnalysisCodeId"))

                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                ' Offsets are loaded only when the row reports some exist. Otherwise OffsetsLoaded
                ' stays false and OffsetLines returns empty lists.
                If .GetBoolean("OffsetsExist") Then
                    LoadProperty(_OffsetLinesProperty, CustomerOffsetLineList.GetList(Me.Id, Me.Customer))
                End If
            End With
        End Sub


        ''' <summary>
        ''' Deletes this line by id through the company's Platform connection.
        ''' </summary>
        Private Sub OnDeleteSelf(ByVal parent As CustomerJournal)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[deleteCustomerJournalLine]"
                    With cmd.Parameters
                        .AddWithValue("@CustomerJournalLineId", Me.Id)
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Inserts or updates the line through a single merge procedure, then saves its child
        ''' fields.
        ''' </summary>
        Private Sub OnInsertUpdate(ByVal parent As CustomerJournal)


            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[mergeCustomerJournalLine]"
                    With cmd.Parameters
                        ' InputOutput sends the current id and receives the id the procedure
                        ' assigns, which replaces the temporary id of a new line.
                        Dim Id = .AddWithValue("@CustomerJournalLineId", Me.Id)
                        Id.Direction = ParameterDirection.InputOutput
                        .AddWithValue("@CustomerJournalId", parent.Id)
                        ' The position is taken at save time, so reordering lines changes the
                        ' stored line numbers.
                        .AddWithValue("@LineNo", Me.LineNo)

                        .AddWithValue("@TransactionDate", Me.TransactionDate)

                        .AddWithValue("@Reference", Me.Reference)
                        .AddWithValue("@Description", Me.Description)

                        ' Both base and foreign amounts are stored. The base figures use the
                        ' line's exchange rate and the base currency's decimals.
                        .AddWithValue("@Debit", Me.BaseDebit)
                        .AddWithValue("@Credit", Me.BaseCredit)

                        .AddWithValue("@ForeignDebit", Me.Debit)
                        .AddWithValue("@ForeignCredit", Me.Credit)
                        .AddWithValue("@CurrencyId", Me.CurrencyDetails.Id)

                        .AddWithValue("@ExchangeRateIsFixed", Me.ExchangeRateIsFixed)
                        .AddWithValue("@ExchangeRate", Me.ExchangeRate)

                        .AddWithValue("@CustomerId", Me.Customer)
                        .AddWithValue("@AccountId", Me.Account)
                        .AddWithValue("@SalesRepresentativeId", Me.SalesRepresentative)
                        .AddWithValue("@AnalysisCodeId", Me.AnalysisCode)
                        .AddWithValue("@ProjectId", Me.Project)
                        .AddWithValue("@Notes", Me.Notes)

                        .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                        cmd.ExecuteNonQuery()

                        ' Only new lines take the returned id; existing lines already hold their
                        ' database id.
                        If Me.IsNew Then
                            LoadProperty(_IdProperty, Convert.ToInt32(Id.Value))
                        End If
                    End With
                    ' Children are saved after the id is final, so they are stored against this
                    ' line's database id.
                    FieldManager.UpdateChildren(parent, Me)

                End Using
            End Using

        End Sub

#End Region

#End Region

#Region " ITransactionLine "

        ''' <summary>
        ''' Copies the line as a new unsaved line with its own id. Running the OnFetch-state rules
        ''' then moves a floating foreign rate on the copy to today's buy rate.
        ''' </summary>
        Private Function ITransactionLine_Copy() As ITransactionLine Implements ITransactionLine.Copy
            Dim child = Me.Clone()
            child.LoadProperty(_IdProperty, GetNextId())
            ' MarkNew makes the next save insert the copy instead of updating the source row.
            child.MarkNew()
            child.RunLineValidationRefreshRules()
            Return child
        End Function

        Private Sub ITransactionLine_DoProcess() Implements ITransactionLine.DoProcess

        End Sub



        ''' <summary>
        ''' Free-text notes, saved through the merge procedure and read from the Notes column on
        ''' fetch.
        ''' </summary>
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        ''' <summary>
        ''' Gets and sets the Notes value
        ''' </summary>
        Public Property Notes() As String Implements ITransactionLine.Notes
            Get
                Return GetProperty(_NotesProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_NotesProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Marks the line dirty so the next save includes it even when no property changed.
        ''' </summary>
        Public Sub MarkAsDirty() Implements ITransactionLine.MarkAsDirty
            MyBase.MarkDirty(True)
        End Sub

        ''' <summary>
        ''' The general ledger side of the line: its account takes the opposite of what the
        ''' customer is debited or credited.
        ''' </summary>
        Friend Sub AddGeneralLedgerPostings(AutoPostings As AutoPostingList, Postings As List(Of IPostGLTransactionLine))
            ' The parent list's root is the journal, whose transaction number labels the posting.
            ' Amounts are passed in base currency.
            Dim journal = DirectCast(Parent, ICustomerJournalTransactionLineList).RootParent
            Postings.Add(GLPosting.NewObject(Account, BaseCredit, BaseDebit, Description, Reference, journal.TransactionNumber, TransactionDate, TransactionType, 0))
        End Sub

#End Region

#Region " Interface Implementation "

        ''' <summary>
        ''' Delegates to the journal root. The line must sit in an
        ''' ICustomerJournalTransactionLineList, or the casts throw.
        ''' </summary>
        Public ReadOnly Property IsProcessable() As Boolean Implements IProcessable.IsProcessable
            Get
                Return DirectCast(DirectCast(Me.Parent, ICustomerJournalTransactionLineList).RootParent, IProcessable).IsProcessable
            End Get
        End Property

        ''' <summary>
        ''' A detached line counts as unprocessed, so its rules and writes stay open.
        ''' </summary>
        Public ReadOnly Property IsProcessed() As Boolean Implements IProcessable.IsProcessed
            Get
                Return If(Me.Parent Is Nothing, False, DirectCast(DirectCast(Me.Parent, ICustomerJournalTransactionLineList).RootParent, IProcessable).IsProcessed)
            End Get
        End Property

        Public ReadOnly Property PartyType() As String Implements ITransactionLineOffsets.PartyType
            Get
                Return "Customer"
            End Get
        End Property

        ''' <summary>
        ''' AccountCode and AccountName describe the customer rather than the contra ledger account,
        ''' for the offset screens.
        ''' </summary>
        Public ReadOnly Property AccountCode() As String Implements ITransactionLineOffsets.AccountCode
            Get
                Return CustomerDetails.Code
            End Get
        End Property

        Public ReadOnly Property AccountName() As String Implements ITransactionLineOffsets.AccountName
            Get
                Return CustomerDetails.Name
            End Get
        End Property

        ''' <summary>
        ''' Under ByTransaction, spreads the outstanding amount over the customer's open items,
        ''' oldest aging date first.
        ''' </summary>
        Private Sub ITransactionLineOffsets_AutomaticallyOffset() Implements ITransactionLineOffsets.AutomaticallyOffset
            If OffsetMethod = Enumerations.OffsetMethod.ByTransaction Then
                For Each offset In From obj In Me.Offsets Order By obj.AgingDate

                    ' OutstandingAmount is recomputed on each pass from the updated offset
                    ' amounts, so the loop stops once the amount is used up.
                    If Me.OutstandingAmount <> 0 Then
                        If offset.UnPaid > 0 Then
                            ' Each offset takes the smaller of its unpaid amount and what remains.
                            ' For a deposit with Credit 150 and items unpaid 100 then 80, the
                            ' first gets 100 and the second 50.
                            offset.Amount = If(Me.OutstandingAmount >= offset.UnPaid, offset.Amount + offset.UnPaid, offset.Amount + Me.OutstandingAmount)
                        End If
                    Else
                        Exit For
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Un-ticks every loaded offset. It does nothing when the offsets were never loaded.
        ''' </summary>
        Private Sub ITransactionLineOffsets_ClearAllOffsets() Implements ITransactionLineOffsets.ClearAllOffsets
            If OffsetsLoaded Then
                For Each Offset In Me.Offsets
                    If Offset.Process = True Then
                        Offset.Process = False
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' This line type never allows discount, so OffsetDiscount and TransactionDiscount are
        ''' always 0.
        ''' </summary>
        Private ReadOnly Property IsDiscountingAllowed() As Boolean Implements ITransactionLineOffsets.IsDiscountingAllowed
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Sum of all offset amounts; 0 when none are loaded.
        ''' </summary>
        Public ReadOnly Property OffsetAmount() As Decimal Implements ITransactionLineOffsets.OffsetAmount
            Get
                Return Aggregate obj In Me.OffsetLines Into Sum(obj.Amount)
            End Get
        End Property

        Public ReadOnly Property OffsetDiscount() As Decimal Implements ITransactionLineOffsets.OffsetDiscount
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The journal root decides the offset mode. A line with no parent behaves as ByOffset.
        ''' </summary>
        Public ReadOnly Property OffsetMethod() As Enumerations.OffsetMethod Implements ITransactionLineOffsets.OffsetMethod
            Get
                Return If(Not Me.Parent Is Nothing, DirectCast(Me.Parent, ICustomerJournalTransactionLineList).RootParent.OffsetMethod, Enumerations.OffsetMethod.ByOffset)
            End Get
        End Property

        ''' <summary>
        ''' True only after one of the loaders has stored a non-null list. CloneAsNew resets it by
        ''' storing Nothing.
        ''' </summary>
        Private ReadOnly Property OffsetsLoaded() As Boolean
            Get
                Return FieldManager.FieldExists(_OffsetLinesProperty) AndAlso ReadProperty(_OffsetLinesProperty) IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property OffsetTotal() As Decimal Implements ITransactionLineOffsets.OffsetTotal
            Get
                Return Me.OffsetAmount + Me.OffsetDiscount
            End Get
        End Property

        ''' <summary>
        ''' Amount still not matched by offsets. A deposit subtracts the offset total and a payment
        ''' adds it, because payment offsets carry negative amounts. For example, a payment of Debit
        ''' 100 with offsets -30 leaves 70.
        ''' </summary>
        Public ReadOnly Property OutstandingAmount() As Decimal Implements ITransactionLineOffsets.OutstandingAmount
            Get
                If TransactionMethod = Enumerations.TransactionMethod.Deposit Then
                    Return TransactionAmount - OffsetAmount
                Else
                    Return TransactionAmount + OffsetAmount
                End If
            End Get
        End Property

        ''' <summary>
        ''' Under ByOffset there is never a discount or outstanding balance to report.
        ''' </summary>
        Public ReadOnly Property OutstandingDiscount() As Decimal Implements ITransactionLineOffsets.OutstandingDiscount
            Get
                If OffsetMethod = Enumerations.OffsetMethod.ByOffset Then
                    Return 0
                Else
                    Return TransactionDiscount - OffsetDiscount
                End If
            End Get
        End Property

        Public ReadOnly Property OutstandingTotal() As Decimal Implements ITransactionLineOffsets.OutstandingTotal
            Get
                If OffsetMethod = Enumerations.OffsetMethod.ByOffset Then
                    Return 0
                Else
                    Return OutstandingAmount + OutstandingDiscount
                End If
            End Get
        End Property

        ''' <summary>
        ''' Ends with every loaded offset marked for processing.
        ''' </summary>
        Private Sub ITransactionLineOffsets_ProcessAllOffsets() Implements ITransactionLineOffsets.ProcessAllOffsets
            If OffsetsLoaded Then
                ' Clearing first puts every offset in a known state before all of them are ticked.
                DirectCast(Me, ITransactionLineOffsets).ClearAllOffsets()
                For Each Offset In Me.Offsets
                    If Offset.Process = False Then
                        Offset.Process = True
                    End If
                Next
            End If
        End Sub

        Public ReadOnly Property TransactionReference() As String Implements ITransactionLineOffsets.TransactionReference
            Get
                Return Reference
            End Get
        End Property

        ''' <summary>
        ''' Refetches the offsets only when a list was loaded before, so a line without offsets
        ''' stays without them.
        ''' </summary>
        Private Sub ITransactionLineOffsets_ReloadOffsets() Implements ITransactionLineOffsets.ReloadOffsets
            If OffsetsLoaded Then
                LoadProperty(_OffsetLinesProperty, CustomerOffsetLineList.GetList(Me.Id, Me.Customer))
            End If
        End Sub

        ''' <summary>
        ''' The side that carries the amount: Credit for a deposit, Debit for a payment.
        ''' </summary>
        Public ReadOnly Property TransactionAmount() As Decimal Implements ITransactionLineOffsets.TransactionAmount
            Get
                If TransactionMethod = Enumerations.TransactionMethod.Deposit Then
                    Return Credit
                Else
                    Return Debit
                End If
            End Get
        End Property

        ''' <summary>
        ''' Exposes TransactionDate through the interface member of the same name.
        ''' </summary>
        Private ReadOnly Property TransactionDateAsDate() As Date Implements ITransactionLineOffsets.TransactionDate
            Get
                Return Me.TransactionDate
            End Get
        End Property

        Public ReadOnly Property TransactionDiscount() As Decimal Implements ITransactionLineOffsets.TransactionDiscount
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Under ByTransaction the direction follows the entered debit: Debit &gt; 0 means Payment,
        ''' anything else Deposit. Under ByOffset it follows the offset total's sign, so a total of
        ''' 0 or more is a Deposit. Outstanding, TransactionAmount, OutstandingAmount and
        ''' UpdateParentProperties all branch on this.
        ''' </summary>
        Public ReadOnly Property TransactionMethod() As Enumerations.TransactionMethod Implements ITransactionLineOffsets.TransactionMethod
            Get
                If Me.OffsetMethod = Enumerations.OffsetMethod.ByTransaction Then 'Only really try and guess for the multi line transaction - be wary GL, CM postings based on this
                    If Me.Debit > 0 Then
                        Return Enumerations.TransactionMethod.Payment
                    Else
                        Return Enumerations.TransactionMethod.Deposit
                    End If
                Else
                    If Me.OffsetAmount >= 0 Then
                        Return Enumerations.TransactionMethod.Deposit
                    Else
                        Return Enumerations.TransactionMethod.Payment
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reads "Credit" for a deposit and "Debit" for a payment, matching the side that
        ''' TransactionAmount reads.
        ''' </summary>
        Public ReadOnly Property TransactionMethodDescription() As String Implements ITransactionLineOffsets.TransactionMethodDescription
            Get
                If TransactionMethod = Enumerations.TransactionMethod.Deposit Then
                    Return "Credit"
                Else
                    Return "Debit"
                End If
            End Get
        End Property

        Public ReadOnly Property TransactionTotal() As Decimal Implements ITransactionLineOffsets.TransactionTotal
            Get
                Return TransactionAmount + TransactionDiscount
            End Get
        End Property

        Public ReadOnly Property TransactionType() As Enumerations.TransactionType Implements ITransactionLineOffsets.TransactionType
            Get
                Return Enumerations.TransactionType.CustomerJournal
            End Get
        End Property

        ''' <summary>
        ''' Friendly text from the enum name, via the ToFriendlyName extension.
        ''' </summary>
        Public ReadOnly Property TransactionTypeDescription() As String Implements ITransactionLineOffsets.TransactionTypeDescription
            Get
                Return TransactionType.ToString.ToFriendlyName
            End Get
        End Property


#Region "Exchange Rate - Interfaces"


        ''' <summary>
        ''' The currency belongs to the customer's group, so changing the customer changes the
        ''' currency, the rounding precision and whether foreign exchange applies.
        ''' </summary>
        Public ReadOnly Property CurrencyDetails() As CurrencyDetailInfo Implements ITransactionLineOffsets.CurrencyDetails, IForeignExchange.CurrencyDetails
            Get
                Return CustomerDetails.Group.Currency
            End Get
        End Property

        ''' <summary>
        ''' Base currency from the user's defaults. It supplies the decimals for every base-currency
        ''' rounding here.
        ''' </summary>
        Public ReadOnly Property BaseCurrencyDetails() As CurrencyDetailInfo Implements ITransactionLineOffsets.BaseCurrencyDetails
            Get
                Return UserDefaultManager.GetManager.CM.Currency
            End Get
        End Property

#End Region

#End Region

        ''' <summary>
        ''' Reports the offset list's validity. With nothing loaded, it checks a fresh empty list.
        ''' </summary>
        Public ReadOnly Property OffsetsValid() As Boolean Implements ITransactionLineOffsets.OffsetsValid
            Get
                Return Me.OffsetLines.IsValid
            End Get
        End Property

        ''' <summary>
        ''' Turns this instance into an unsaved copy with a new id, today's system date and no
        ''' offsets, then re-runs every rule.
        ''' </summary>
        Private Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            Me.MarkNew()
            Me.SetProperty(_IdProperty, GetNextId)
            Me.LoadProperty(Of DateTime)(_TransactionDateProperty, UserDefaultManager.GetManager.CM.SystemDate)
            ' Under ByOffset the amounts came from offsets that are dropped below, so they are
            ' zeroed instead of being kept without support.
            If OffsetMethod = OffsetMethod.ByOffset Then
                Me.LoadProperty(Of Decimal)(_DebitProperty, 0)
                Me.LoadProperty(Of Decimal)(_CreditProperty, 0)
            End If
            ' Storing Nothing makes OffsetsLoaded false, so the copy starts with no offsets.
            Me.LoadProperty(_OffsetLinesProperty, Nothing)

            ' A full rule run revalidates the reset line.
            CheckRules()

        End Sub

    End Class

#End Region

End Namespace
