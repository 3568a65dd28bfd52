' Turns a cashbook (bank) line on a job cost transaction into bank, general ledger, job ledger,
' tax and cash tax postings, using the bank account in Account for currency and exchange-rate
' data. DetailInfoCache lookups on Account feed the currency and variation properties, and the
' posting overrides read them. The validation rules keep Account, exchange rate, description and
' tax code in step: UpdateBankRelatedProperties fills in derived values before ValidateBank checks
' the bank. Line creation goes through the shared factories into the Child_ handlers, which set
' the line type to CB before the base logic runs. The IPostBKTransactionLine members present the
' line to the bank ledger as a Payment from a JobCost source.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Calvefen.Vision.Platform.GeneralLedger

Namespace JobCosting.Transaction

    <Serializable()> _
    Public NotInheritable Class CBJobCostLine
        Inherits JobCostLine
        Implements IPostBKTransactionLine
        Implements GeneralLedger.Transaction.IAccountDetail

#Region " Calculated Properties "

        ''' <summary>
        ''' Looks up the bank account by the Account id, so changing Account changes every currency
        ''' and posting value built from it.
        ''' </summary>
        Public ReadOnly Property BankAccountDetails As BankAccountDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of BankAccountDetailInfo)(Account)
            End Get
        End Property

        ''' <summary>
        ''' Shadows the base member so the IAccountDetail interface gets general ledger details for
        ''' the same Account id, read from the same cache as BankAccountDetails.
        ''' </summary>
        Public Shadows ReadOnly Property AccountDetails As GeneralLedger.AccountDetailInfo Implements GeneralLedger.Transaction.IAccountDetail.AccountDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of AccountDetailInfo)(Account)
            End Get
        End Property

        ''' <summary>
        ''' The line's currency follows the selected bank account rather than a value stored on the
        ''' line.
        ''' </summary>
        Public Overrides ReadOnly Property CurrencyDetails As Platform.Common.CurrencyDetailInfo
            Get
                Return BankAccountDetails.Currency
            End Get
        End Property

        ''' <summary>
        ''' Difference between Cost converted at the bank account's rate and the stored BaseCost,
        ''' with its sign flipped for negative quantities; it is 0 for a base-currency bank.
        ''' Example: Cost 110, rate 1.1, two base decimals gives 100.00; with BaseCost 99.50 the
        ''' variation is 0.50, or -0.50 when Quantity is -1.
        ''' </summary>
        Friend ReadOnly Property BankVariation As Decimal
            Get
                If Not BankAccountDetails.Currency.IsBaseCurrency Then
                    ' Rounds away from zero to the base currency's decimals before subtracting, so
                    ' the variation is measured at posting precision.
                    Return (Math.Round(Cost / BankAccountDetails.ExchangeRate, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero) - BaseCost) * If(Quantity >= 0, 1, -1)
                Else
                    Return 0D
                End If
            End Get
        End Property

#End Region

#Region " GL Posting "

        ''' <summary>
        ''' Builds the balanced GL set for the line: BaseCost to the purchases control and BaseTax
        ''' to the tax-on-payment control in one amount column, and BaseCost + BaseTax to the bank
        ''' account in the other, plus any gain or loss entries from BankVariation.
        ''' </summary>
        Friend Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As List(Of IPostGLTransactionLine))

            MyBase.AddGeneralLedgerPostings(AutoPostings, Postings)
            ' Falls back to the root transaction's number and reference when the line's own values
            ' are blank or whitespace.
            AutoPostings.Add(GLPosting.NewObject(PurchasesControl.Id,
                                                 BaseCost,
                                                 0,
                                                 "AUTOPOSTING",
                                                 If(String.IsNullOrWhiteSpace(TransactionNumber), RootParent.TransactionNumber, TransactionNumber), _
                                                 If(String.IsNullOrWhiteSpace(Reference), RootParent.Reference, Reference), _
                                                 RootParent.TransactionDate, _
                                                 RootParent.TransactionType, Project))

            ' The bank side carries cost and tax together, so it equals the sum of the purchases
            ' and tax control postings.
            AutoPostings.Add(GLPosting.NewObject(Account,
                                                 0.0,
                                                 BaseCost + BaseTax,
                                                 "AUTOPOSTING",
                                                 RootParent.TransactionNumber, _
                                                 "", _
                                                 TransactionDate, _
                                                 TransactionType, Project))


            ' Passes BankVariation together with the bank currency's realised gain and loss
            ' accounts so that any rounding or rate difference is posted against the bank account.
            AutoPostings.AddControlGainLossAutomaticPostings(Account, BankAccountDetails.Currency.RealisedGainAccount.Id, BankAccountDetails.Currency.RealisedLossAccount.Id, TransactionType, BankVariation, TransactionDate, "AUTOPOSTING", RootParent.TransactionNumber, "", Project)

            AutoPostings.Add(GLPosting.NewObject(RootParent.Defaults.CB.TaxOnPaymentControl.Id,
                                                         BaseTax,
                                                          0.0,
                                                         "AUTOPOSTING",
                                                         RootParent.TransactionNumber, _
                                                         "", _
                                                         TransactionDate, _
                                                         RootParent.TransactionType, Project))

        End Sub

        ''' <summary>
        ''' Adds one job ledger bank-cost entry for the root's job, with cost in base currency, a
        ''' zero second amount, and the line's charge and costing analysis fields.
        ''' </summary>
        Protected Friend Overrides Sub AddJobLedgerPostings(ByVal Postings As List(Of IPostJCTransactionLine))
            MyBase.AddJobLedgerPostings(Postings)
            Postings.Add(JCPosting.NewBankCost(RootParent.Job, AccountType, _
                                                Account, _
                                                Id, _
                                                Quantity, _
                                                BaseCost, _
                                                 0, _
                                                 Charge, _
                                                Description, _
                                                RootParent.TransactionNumber, _
                                                RootParent.Reference, _
                                                RootParent.TransactionDate, _
                                                TransactionType.JobCost, CostCentre, Stage, CostCategory, RootParent.TransactionId, TransactionType.JobCost))

        End Sub

#End Region

#Region " Bank Posting "

        ''' <summary>
        ''' A base-currency bank is posted with base amounts; any other bank gets Cost + Tax in the
        ''' bank's own currency. The line's amount goes in the first amount position and the second
        ''' is 0.
        ''' </summary>
        Protected Friend Overrides Sub AddBankPostings(ByVal Postings As List(Of IPostBKTransactionLine))
            MyBase.AddBankPostings(Postings)
            If BankAccountDetails.Currency.IsBaseCurrency Then
                Postings.Add(BKPosting.NewObject(BankAccountDetails.Id, Id, RootParent.TransactionId, RootParent.TransactionType, _
                                                 BaseCost + BaseTax, 0, RootParent.JobDetails.Code, Reference, GroupReference, _
                                                 TransactionDate, TransactionType, False))
            Else
                Postings.Add(BKPosting.NewObject(BankAccountDetails.Id, Id, RootParent.TransactionId, RootParent.TransactionType, _
                                           Cost + Tax, 0, RootParent.JobDetails.Code, Reference, GroupReference, _
                                           TransactionDate, TransactionType, False))
            End If
        End Sub

        ''' <summary>
        ''' Adds one tax posting for each detail in vTaxResult.TaxList. The net figure is BaseCost +
        ''' Tax minus that detail's tax, e.g. BaseCost 100, Tax 20 and one detail of 20 give 100.
        ''' </summary>
        Protected Overrides Sub AddTaxPostings(ByVal Postings As List(Of IPostTaxTransactionLine))
            MyBase.AddTaxPostings(Postings)
            For Each vDetail As TaxEngine.TaxDetail In vTaxResult.TaxList
                Postings.Add(TaxPosting.NewAccountObject(vDetail.TaxCodeId, Account, RootParent.TransactionType, RootParent.TransactionId, Id, LineNo, BaseCost + Tax - vDetail.TaxAmount, vDetail.TaxableAmount, vDetail.TaxAmount, Description, RootParent.TransactionNumber, Reference, TransactionDate, TransactionType))
            Next
        End Sub

        'Needed to add Cash Tax Postings for this line.
        Protected Overrides Sub AddCashTaxPostings(ByVal Postings As System.Collections.Generic.List(Of Calvefen.Vision.Platform.Core.Transaction.IPostTaxTransactionLine))
            ' The root transaction id is passed in both leading id positions, and the amount is
            ' BaseCost + Tax for the whole line.
            MyBase.AddCashTaxPostings(Postings)
            Postings.Add(TaxPosting.NewCashObject(RootParent.TransactionId, RootParent.TransactionId, RootParent.TransactionType, Id, LineNo, BaseCost + Tax, Description, RootParent.TransactionNumber, Reference, TransactionDate, TransactionType))
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Protected so that lines are built through the shared factories and the data portal.
        ''' </summary>
        Protected Sub New()

        End Sub

        ''' <summary>
        ''' Goes through CSLA's child data portal, which calls Child_Create and so sets the line
        ''' type to CB.
        ''' </summary>
        Protected Friend Shared Function NewObject() As CBJobCostLine
            Return DataPortal.CreateChild(Of CBJobCostLine)()
        End Function

        ''' <summary>
        ''' A Nothing source gives a blank line rather than an error; otherwise the source is copied
        ''' through Child_Create(source).
        ''' </summary>
        Protected Friend Shared Function GetObject(ByVal source As IJobTransactionLine) As CBJobCostLine
            If source Is Nothing Then
                Return NewObject()
            Else
                Return DataPortal.CreateChild(Of CBJobCostLine)(source)
            End If
        End Function

        ''' <summary>
        ''' Passes JobLineType.CB to Child_Fetch so the base fetch loads the row as a cashbook line.
        ''' </summary>
        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As CBJobCostLine
            Return DataPortal.FetchChild(Of CBJobCostLine)(edr, JobLineType.CB)
        End Function

        ''' <summary>
        ''' Reference, GroupReference, CostCategory and TaxCode are writable whatever the base class
        ''' decides. ExchangeRateIsFixed can never be written because UpdateBankRelatedProperties
        ''' sets it. Every other property follows the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName.Equals(_ReferenceProperty.Name) OrElse _
                propertyName.Equals(_GroupReferenceProperty.Name) OrElse _
                propertyName.Equals(_CostCategoryProperty.Name) OrElse _
                propertyName.Equals(_TaxCodeProperty.Name) Then Return True

            If propertyName.Equals(_ExchangeRateIsFixedProperty.Name) Then Return False

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' Rules at priority 0 run before ValidateBank at priority 1, so the bank-derived values
        ''' are refreshed before the bank is checked.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of CBJobCostLine)(AddressOf ValueRequired, DirectCast(_AccountProperty, Csla.Core.IPropertyInfo), 0)
            ValidationRules.AddRule(Of CBJobCostLine)(AddressOf ValueRequired, DirectCast(_ReferenceProperty, Csla.Core.IPropertyInfo), 0)
            ValidationRules.AddRule(Of CBJobCostLine)(AddressOf GroupReferenceValueRequired, DirectCast(_GroupReferenceProperty, Csla.Core.IPropertyInfo), 0)
            ValidationRules.AddRule(Of CBJobCostLine)(AddressOf UpdateBankRelatedProperties, DirectCast(_AccountProperty, Csla.Core.IPropertyInfo), 0)
            ValidationRules.AddRule(Of CBJobCostLine)(AddressOf ValidateBank, DirectCast(_AccountProperty, Csla.Core.IPropertyInfo), 1)

            ' The group reference rule depends on the sign of Quantity, so a change to Quantity
            ' re-runs it.
            ValidationRules.AddDependentProperty(_QuantityProperty, _GroupReferenceProperty)

        End Sub

        ''' <summary>
        ''' Only negative quantities need a group reference. Zero and positive lines pass whatever
        ''' GroupReference holds.
        ''' </summary>
        Private Shared Function GroupReferenceValueRequired(ByVal target As CBJobCostLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If (target.Quantity < 0) AndAlso (String.IsNullOrWhiteSpace(target.GroupReference)) Then
                e.Description = "Group reference is required on negative CB lines"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Used for its side effects and never fails, since every path returns True.
        ''' </summary>
        Private Shared Function UpdateBankRelatedProperties(ByVal target As CBJobCostLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            ' When a fetch is not yet processed by the parent, a foreign rate that is not fixed is
            ' refreshed from the currency's current buy rate, and its rules are checked again.
            If target.RuleState = ValidationRuleState.OnFetch AndAlso Not target.ParentProcessed Then
                If Not target.CurrencyDetails.IsBaseCurrency AndAlso Not target.ExchangeRateIsFixed Then
                    If target.CurrencyDetails.BuyRate <> target.ExchangeRate Then
                        target.LoadProperty(JobLine(Of JobCostLine)._ExchangeRateProperty, target.CurrencyDetails.BuyRate)
                        target.CheckRules(DirectCast(JobLine(Of JobCostLine)._ExchangeRateProperty, Csla.Core.IPropertyInfo))
                    End If
                End If
            End If
            ' The rest runs only in the normal state, so fetch-time rule checks do not overwrite
            ' stored descriptions, rates or tax codes.
            If target.RuleState <> ValidationRuleState.Normal Then Return True
            ' The description is replaced only when the account itself changed, which keeps any
            ' description the user typed afterwards.
            If target.FieldManager.IsFieldDirty(JobLine(Of JobCostLine)._AccountProperty) Then
                ' Cuts the bank description to its first 50 characters before assigning it.
                If target.BankAccountDetails.Account.Description.Length > 50 Then
                    CType(target, JobLine(Of JobCostLine)).Description = target.BankAccountDetails.Account.Description.Substring(0, 50)
                Else
                    CType(target, JobLine(Of JobCostLine)).Description = target.BankAccountDetails.Account.Description
                End If
            End If
            ' After an account change the rate comes from the bank's currency, so it is marked
            ' fixed and CanWriteProperty blocks edits to the flag.
            target.LoadProperty(JobLine(Of JobCostLine)._ExchangeRateIsFixedProperty, True)
            ' Uses the buy rate only for a valid currency when the line uses foreign exchange;
            ' otherwise the rate is 1.
            If target.CurrencyDetails.IsValid AndAlso DirectCast(target, JobCostLine).UseForeignExchange Then
                target.LoadProperty(JobLine(Of JobCostLine)._ExchangeRateProperty, target.CurrencyDetails.BuyRate)
            Else
                target.LoadProperty(JobLine(Of JobCostLine)._ExchangeRateProperty, 1D)
            End If
            target.CheckRules(DirectCast(JobLine(Of JobCostLine)._ExchangeRateProperty, Csla.Core.IPropertyInfo))
            ' A zero tax code is taken to be unset and is filled from the root's cashbook tax
            ' default, but only when the line sits in a list.
            If target.TaxCode = 0 AndAlso Not target.Parent Is Nothing Then
                target.TaxCode = DirectCast(target.Parent, IJobTransactionLineList).RootParent.Defaults.JC.CashbookTaxCode
            End If
            Return True
        End Function

        ''' <summary>
        ''' Checks run in order (bank exists, is active, is base currency), and the first failure
        ''' gives the message.
        ''' </summary>
        Private Shared Function ValidateBank(ByVal target As CBJobCostLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
            If target.BankAccountDetails.IsValid Then
                If target.BankAccountDetails.Active Then
                    If target.BankAccountDetails.Currency.IsBaseCurrency Then
                        Return True
                    Else
                        e.Description = "Cannot use foreign currency bank accounts"
                        Return False
                    End If
                Else
                    e.Description = "The bank must be active"
                    Return False
                End If
            Else
                e.Description = "The bank must actually exist."
                Return False
            End If
        End Function

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Sets the line type to CB before the base create runs, so base defaults can see it.
        ''' </summary>
        Private Sub Child_Create()

            LoadProperty(_AccountTypeProperty, JobLineType.CB)
            MyBase.Child_Create()

        End Sub

        ''' <summary>
        ''' Runs the parameterless create first so the CB type is in place before the source values
        ''' are copied.
        ''' </summary>
        Private Sub Child_Create(ByVal source As IJobTransactionLine)

            Child_Create()
            MyBase.Child_Create(source)

        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As JobLineType)
            OnFetch(edr, AccountType)
        End Sub

        ''' <summary>
        ''' Insert and update share OnInsertUpdate, so new and changed lines are saved by the same
        ''' path.
        ''' </summary>
        Private Sub Child_Insert(ByVal parent As JobCost, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_Update(ByVal parent As JobCost, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        ''' <summary>
        ''' The IsPosted flag is not passed on to the delete.
        ''' </summary>
        Private Sub Child_DeleteSelf(ByVal parent As JobCost, ByVal IsPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

#End Region

#Region " IPostBKTransactionLine "

#Region " Properties "

        ''' <summary>
        ''' The bank ledger's account is the line's Account, the same id used for the bank detail
        ''' lookups.
        ''' </summary>
        Public ReadOnly Property BankAccount As Integer Implements IPostBKTransactionLine.BankAccount
            Get
                Return Account
            End Get
        End Property

        ''' <summary>
        ''' Lines with zero or positive quantity report Cost as a credit and 0 as a debit; Debit
        ''' mirrors this for negative quantities, so exactly one side is non-zero.
        ''' </summary>
        Public ReadOnly Property Credit As Decimal Implements IPostBKTransactionLine.Credit
            Get
                If Quantity >= 0 Then Return Cost
                Return 0
            End Get
        End Property

        Public ReadOnly Property Debit As Decimal Implements IPostBKTransactionLine.Debit
            Get
                If Quantity < 0 Then Return Cost
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' This and the other shadowed members give the interface read-only access to the base
        ''' values.
        ''' </summary>
        Public Shadows ReadOnly Property Description As String Implements IPostBKTransactionLine.Description
            Get
                Return MyBase.Description
            End Get
        End Property

        Public Shadows ReadOnly Property GroupReference As String Implements IPostBKTransactionLine.GroupReference
            Get
                Return MyBase.GroupReference
            End Get
        End Property

        ''' <summary>
        ''' Bank entries point back to the root job cost transaction, not to this line.
        ''' </summary>
        Public ReadOnly Property ParentSourceId As Integer Implements IPostBKTransactionLine.ParentSourceId
            Get
                Return RootParent.TransactionId
            End Get
        End Property

        Public ReadOnly Property ParentSourceTransactionType As TransactionType Implements IPostBKTransactionLine.ParentSourceTransactionType
            Get
                Return Core.Enumerations.TransactionType.JobCost
            End Get
        End Property

        Public ReadOnly Property Presented As Boolean Implements IPostBKTransactionLine.Presented
            Get
                Return False ' Job costing bank lines don't allow the presented flag
            End Get
        End Property

        Public Shadows ReadOnly Property Reference As String Implements IPostBKTransactionLine.Reference
            Get
                Return MyBase.Reference
            End Get
        End Property

        Public ReadOnly Property SourceId As Integer Implements IPostBKTransactionLine.SourceId
            Get
                Return Id
            End Get
        End Property

        Public ReadOnly Property TransactionDate As Date Implements IPostBKTransactionLine.TransactionDate
            Get
                Return RootParent.TransactionDate
            End Get
        End Property

        ''' <summary>
        ''' The bank ledger sees every line as a Payment, while ParentSourceTransactionType names
        ''' the JobCost source.
        ''' </summary>
        Public ReadOnly Property TransactionType As TransactionType Implements IPostBKTransactionLine.TransactionType
            Get
                Return Core.Enumerations.TransactionType.Payment
            End Get
        End Property

#End Region

#End Region

    End Class

End Namespace
