Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.TaxEngine
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common

Namespace Cashbook.Transaction

  ''' <summary>
  ''' Job-costing cashbook line. For a payment of BasePayment 115 with BaseTax 15, the tax control
  ''' gets 15, and the work in progress closing, work in progress and purchases controls each get
  ''' 100, with the closing control on the opposite side. For a receipt of BaseDeposit 115 with
  ''' BaseTax 15, the tax amount is -15 and each control amount is -100.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class CashbookLineJC : Inherits CashbookLine : Implements IJobDetail

#Region " Private vars "

    ''' <summary>
    ''' Only these base categories may be charged on this line. The list is used both by
    ''' ValidCostCategory and by Child_Create when it picks a default cost category.
    ''' </summary>
    Private Shared _AllowedBaseCostCategories As New List(Of BaseCostCategory)({BaseCostCategory.Equipment, BaseCostCategory.Purchases, BaseCostCategory.Subcontractor})

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Retrieve the <see cref="JobDetailInfo"/>
    ''' </summary>
    Public ReadOnly Property JobDetails() As JobDetailInfo Implements IJobDetail.JobDetails
      Get
        ' Account holds the job id, so the job details always follow the account on the line.
        Return DetailInfoCache.GetCache.GetObject(Of JobDetailInfo)(Account)
      End Get
    End Property

    ''' <summary>
    ''' The project of the job
    ''' </summary>
    Public Overrides Property Project() As Integer
      Get
        ' Project always comes from the job, whatever is stored in the field.
        Return JobDetails.ProjectId
      End Get
      Set(value As Integer)
        ' The value passed in is ignored and the job's project is stored. LoadProperty skips
        ' CanWriteProperty, which otherwise vetoes Project.
        LoadProperty(_ProjectProperty, JobDetails.ProjectId)
      End Set
    End Property


    Public Overrides ReadOnly Property CurrencyDetails() As CurrencyDetailInfo
      Get
        ' Always base currency, because ValidateJob rejects a foreign bank.
        Return BaseCurrencyDetails
      End Get
    End Property

#End Region

#Region " Public Shared Properties "

    ''' <summary>
    ''' The allowed base cost categories
    ''' </summary>
    Public Shared ReadOnly Property AllowedBaseCostCategories As List(Of BaseCostCategory)
      Get
        Return _AllowedBaseCostCategories
      End Get
    End Property

#End Region

#Region " Extended Properties "

    ''' <summary>
    ''' The Work in progress closing control control based on the posting method
    ''' </summary>
    Public ReadOnly Property ClosingWorkInProgressControl As AccountDetailInfo
      Get
        ' Any posting method other than JobGroup or CostCentre reads from the stage details. A job
        ' posted by stage therefore needs a stage on the line, which ValidStage enforces.
        Select Case JobDetails.PostingMethod
          Case JobPostByMethod.JobGroup
            Return JobDetails.GroupDetails.ClosingWorkInProgressControl
          Case JobPostByMethod.CostCentre
            Return CostCentreDetails.ClosingWorkInProgressControl
          Case Else
            Return StageDetails.ClosingWorkInProgressControl
        End Select
      End Get
    End Property

    ''' <summary>
    ''' The Work in progress control based on the posting method
    ''' </summary>
    Public ReadOnly Property WorkInProgressControl As AccountDetailInfo
      Get
        Select Case JobDetails.PostingMethod
          Case JobPostByMethod.JobGroup
            Return JobDetails.GroupDetails.WorkInProgressControl
          Case JobPostByMethod.CostCentre
            Return CostCentreDetails.WorkInProgressControl
          Case Else
            Return StageDetails.WorkInProgressControl
        End Select
      End Get
    End Property

    ''' <summary>
    ''' The Purchases control based on the posting method
    ''' </summary>
    Public ReadOnly Property PurchasesControl As AccountDetailInfo
      Get
        Select Case JobDetails.PostingMethod
          Case JobPostByMethod.JobGroup
            Return JobDetails.GroupDetails.PurchasesControl
          Case JobPostByMethod.CostCentre
            Return CostCentreDetails.PurchasesControl
          Case Else
            Return StageDetails.PurchasesControl
        End Select
      End Get
    End Property

#End Region

#Region " Public Methods "

#Region " Posting & Processing "

    ''' <summary>
    ''' Add relevant general ledger postings
    ''' </summary>
    Protected Friend Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As List(Of IPostGLTransactionLine))

      'get the cashbook abstract instance
      Dim Parent As ICashbookTransaction = CType(Me.Parent, ICashbookTransactionLineList).RootParent

      'always post the bank postings, these will be extended items
      Dim BankAccount As BankAccountDetailInfo = Me.BankAccountDetails

      'add the bank posting
      AutoPostings.Add( _
       GLPosting.NewObject(BankAccount.Account.Id, _
       If(TransactionType = TransactionType.Payment, 0, BaseTotal), _
       If(TransactionType = TransactionType.Receipt, 0, BaseTotal), _
       "AUTOPOSTING", Parent.TransactionNumber, String.Empty, TransactionDate, Parent.TransactionType, Me.Project))

      'add the control gain loss postings
      AutoPostings.AddControlGainLossAutomaticPostings( _
       BankAccount.Account.Id, BankAccount.Currency.RealisedGainAccount.Id, BankAccount.Currency.RealisedLossAccount.Id, Parent.TransactionType, Me.BankVariation, Me.TransactionDate, "AUTOPOSTING", Parent.TransactionNumber, String.Empty, Me.Project)

      'clean up
      BankAccount = Nothing

      'get the controlled amount, the tax
      Dim ControlledAmount As Decimal = If(TransactionType = TransactionType.Payment, BaseTax, -BaseTax)

      'add the tax on payments account
      AutoPostings.Add( _
       GLPosting.NewObject(Parent.Defaults.CB.TaxOnPaymentControl.Id, _
       ControlledAmount, 0, _
       "AUTOPOSTING", Parent.TransactionNumber, String.Empty, TransactionDate, TransactionType.Cashbook, Me.Project))

      'add the work in progress closing control
      AutoPostings.Add( _
      GLPosting.NewObject(Me.ClosingWorkInProgressControl.Id, _
      0, BasePayment - BaseDeposit - ControlledAmount, "AUTOPOSTING", Parent.TransactionNumber, String.Empty, TransactionDate, Me.TransactionType, Me.Project))

      'add the work in progress control
      AutoPostings.Add( _
      GLPosting.NewObject(Me.WorkInProgressControl.Id, _
      BasePayment - BaseDeposit - ControlledAmount, 0, "AUTOPOSTING", Parent.TransactionNumber, String.Empty, TransactionDate, Me.TransactionType, Me.Project))

      'add the purchases control
      AutoPostings.Add( _
      GLPosting.NewObject(Me.PurchasesControl.Id, _
      BasePayment - BaseDeposit - ControlledAmount, 0, "AUTOPOSTING", Parent.TransactionNumber, String.Empty, TransactionDate, Me.TransactionType, Me.Project))

    End Sub

    ''' <summary>
    ''' Add the job ledger posting
    ''' </summary>
    ''' <param name="Postings">The list of ledger postings</param>
    Protected Friend Overrides Sub AddJobLedgerPostings(ByVal Postings As List(Of IPostJCTransactionLine))

      'add default posting
      MyBase.AddJobLedgerPostings(Postings)

      'get the cashbook abstract instance
      Dim Parent As ICashbookTransaction = CType(Me.Parent, ICashbookTransactionLineList).RootParent

      'get the value for transaction type, payments positive, receipts negative
      Dim Factor As Integer = If(TransactionType = TransactionType.Payment, 1, -1)

      'add the job cost posting
      Postings.Add( _
        JCPosting.NewBankCost(Me.Account, JobLineType.CB, CType(Parent, ICashbook).BankAccount, Me.Id, _
         Factor, _
         If(TransactionType = TransactionType.Payment, Me.BasePayment - BaseTax, 0), _
       If(TransactionType = TransactionType.Receipt, Me.BaseDeposit - BaseTax, 0), _
       Me.Charge * Factor, _
       Me.Description, Me.Reference, Parent.TransactionNumber, Me.TransactionDate, _
       Me.TransactionType, Me.CostCentre, Me.Stage, Me.CostCategory, Parent.TransactionId, Parent.TransactionType))

    End Sub

    ''' <summary>
    ''' Add the bank ledger posting posting
    ''' </summary>
    ''' <param name="Postings">The list of ledger postings</param>
    Protected Friend Overrides Sub AddBankPostings(ByVal Postings As List(Of IPostBKTransactionLine))
      'get the cashbook abstract instance
      Dim Parent As ICashbookTransaction = CType(Me.Parent, ICashbookTransactionLineList).RootParent

      'add the bank ledger posting 
      Postings.Add( _
              BKPosting.NewObject( _
              Me.BankAccountDetails.Id, Me.Id, Parent.TransactionId, Parent.TransactionType, Me.BasePayment - Me.BaseDeposit, 0, Me.JobDetails.Code, Me.Reference, _
              Me.GroupReference, Me.TransactionDate, Me.TransactionType, Me.Presented))

    End Sub

    ''' <summary>
    ''' Add relevant tax postings
    ''' </summary>
    Protected Friend Overrides Sub AddTaxPostings(ByVal Postings As List(Of IPostTaxTransactionLine))

      ' The base tax postings go first. Then one posting is added per tax detail, and nothing more
      ' is added when TaxList is empty.
      MyBase.AddTaxPostings(Postings)

      'get the cashbook abstract instance
      Dim Parent As ICashbookTransaction = CType(Me.Parent, ICashbookTransactionLineList).RootParent

      'Get posting factor
      Dim Factor As Integer = If(TransactionType = TransactionType.Receipt, -1, 1)

      ' With a positive tax amount, a payment of 115 with tax 15 posts net 100, taxable amount and
      ' tax as given. A receipt of 115 posts -100, with taxable amount and tax negated.
      For Each TaxInfo As TaxDetail In Me.vTaxResult.TaxList

        'Add the tax posting
        Postings.Add( _
            TaxPosting.NewAccountObject(TaxInfo.TaxCodeId, _
              CType(Parent, ICashbook).BankAccount, TransactionType.Cashbook, Parent.TransactionId, Me.Id, Me.LineNo, _
              Me.BasePayment - Me.BaseDeposit - (Factor * TaxInfo.TaxAmount), _
              Factor * TaxInfo.TaxableAmount, _
              Factor * TaxInfo.TaxAmount, Me.Description, Parent.TransactionNumber, Me.Reference, _
              Me.TransactionDate, TransactionType.Payment))

      Next

    End Sub

    ''' <summary>
    ''' Add relevant tax postings to the cash account. Logic model is that the original GL transaction is posted
    ''' to the cash account AND the actual transaction account instead of being repaid to the paying account when
    ''' the cash is received
    ''' </summary>
    Protected Friend Overrides Sub AddCashTaxPostings(ByVal Postings As List(Of IPostTaxTransactionLine))

      ' The gross signed amount is used, with payments positive and receipts negative and tax not
      ' removed. The cashbook ID fills both account arguments.
      MyBase.AddCashTaxPostings(Postings)

      'get the cashbook abstract instance
      Dim Parent As ICashbookTransaction = CType(Me.Parent, ICashbookTransactionLineList).RootParent

      'Add the tax posting
      Postings.Add( _
          TaxPosting.NewCashObject( _
          CType(Parent, ICashbook).ID, _
          CType(Parent, ICashbook).ID, _
          TransactionType.Cashbook, _
          Me.Id, Me.LineNo, _
          Me.BasePayment - Me.BaseDeposit, _
          Me.Description, Parent.TransactionNumber, Me.Reference, _
          Me.TransactionDate, TransactionType.Payment))

    End Sub

#End Region

#End Region

#Region " Csla Methods "

    ''' <summary>
    ''' Order matters. A processed cashbook vetoes every property first. A line with no parent list
    ''' skips that check, because the Nothing from ?. reads as False.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      'if the cashbook is processed then veto
      If TryCast(Parent, ICashbookTransactionLineList)?.RootParent?.IsProcessed Then Return False

      'valid job, prevent account code change
      If propertyName.Equals(_AccountTypeProperty.Name) AndAlso (JobDetails.IsValid AndAlso JobDetails.Active) Then Return False

      'no additional discounts on purchases
      If propertyName.Equals(_DiscountAmountProperty.Name) Then Return False
      ' Discount, settlement, withholding and voluntary amounts are never editable on this line.
      If propertyName.Equals(_SettlementDiscountProperty.Name) Then Return False

      'no withholding or voluntary amounts on purchases
      If propertyName.Equals(_WithHoldingAmountProperty.Name) Then Return False
      If propertyName.Equals(_VoluntaryAmountProperty.Name) Then Return False

      'servicing categories vs costing categories - assume all jobs are servicing based at this stage
      If propertyName.Equals(_CostCategoryProperty.Name) Then Return JobDetails.IsValid

      'cost centre locking
      If propertyName.Equals(_CostCentreProperty.Name) Then Return JobDetails.PostingMethod = JobPostByMethod.CostCentre OrElse JobDetails.CostCentres.Any()
      ' Like cost centre above, stage is editable only when the job posts by stage or has stages
      ' of its own.
      If propertyName.Equals(_StageProperty.Name) Then Return JobDetails.PostingMethod = JobPostByMethod.Stage OrElse JobDetails.Stages.Any()

      'Set charge field based on the standard charge
      If propertyName.Equals(_ChargeProperty.Name) Then Return True

      'always read project work out which project to set it to based on the job 
      If propertyName.Equals(_ProjectProperty.Name) Then Return False

      'do the normal magic
      Return MyBase.CanWriteProperty(propertyName)

    End Function

    ''' <summary>
    ''' CSLA runs lower priorities first. With its default short-circuiting, a broken ValidateJob
    ''' (0) stops UpdateGLRelatedProperties (1) from defaulting the payee and tax code.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(Of CashbookLineJC)(AddressOf ProjectRequired, _ProjectProperty)
      ValidationRules.AddRule(Of CashbookLineJC)(AddressOf ValidateJob, _AccountProperty, 0)
      ValidationRules.AddRule(Of CashbookLineJC)(AddressOf UpdateGLRelatedProperties, _AccountProperty, 1)
      ValidationRules.AddRule(Of CashbookLineJC)(AddressOf Csla.Validation.CommonRules.StringRequired, _ReferenceProperty)
      ValidationRules.AddRule(Of CashbookLineJC)(AddressOf Csla.Validation.CommonRules.StringRequired, _PayeeProperty)
      ' Priority -1 makes the required check run before the other tax code rules.
      ValidationRules.AddRule(Of CashbookLineJC)(AddressOf TaxCodeRequired, _TaxCodeProperty, -1)
      ValidationRules.AddRule(Of CashbookLineJC)(AddressOf PaymentOrDepositChanged, _DepositProperty, 5)
      ValidationRules.AddRule(Of CashbookLineJC)(AddressOf PaymentOrDepositChanged, _PaymentProperty, 5)
      ValidationRules.AddRule(Of CashbookLineJC)(AddressOf ValidCostCategory, _CostCategoryProperty, 5)
      ' The charge is recalculated whenever cost category rules run, so a charge typed by the user
      ' is overwritten by the next change listed below.
      ValidationRules.AddRule(Of CashbookLineJC)(AddressOf CostCategoryChanged, _CostCategoryProperty, 5)
      ValidationRules.AddRule(Of CashbookLineJC)(AddressOf ValidCostCentre, _CostCentreProperty)
      ValidationRules.AddRule(Of CashbookLineJC)(AddressOf ValidStage, _StageProperty)

      ' Changing account, deposit, payment or tax code reruns the cost category rules and so
      ' recalculates the charge.
      ValidationRules.AddDependentProperty(_AccountProperty, _CostCategoryProperty)
      ValidationRules.AddDependentProperty(_DepositProperty, _CostCategoryProperty)
      ValidationRules.AddDependentProperty(_PaymentProperty, _CostCategoryProperty)
      ValidationRules.AddDependentProperty(_TaxCodeProperty, _CostCategoryProperty)
      ' A new job can change whether a cost centre or stage is required, so both are rechecked.
      ValidationRules.AddDependentProperty(_AccountProperty, _CostCentreProperty)
      ValidationRules.AddDependentProperty(_AccountProperty, _StageProperty)

    End Sub

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Check that a tax code is supplied for the line
    ''' </summary>
    Private Shared Function TaxCodeRequired(target As CashbookLineJC, e As Csla.Validation.RuleArgs) As Boolean

      'skip if this is from a processed cashbook
      If target.Parent IsNot Nothing AndAlso CType(target.Parent, ICashbookTransactionLineList).RootParent.IsProcessed Then _
            Return True

      'if no tax code speicifed then raise a b/r
      If target.TaxCode = 0 Then
        ' Zero means no tax code has been chosen.
        e.Description = "A tax code is required"
        Return False
      End If

      'Make sure that the tax code is allowed on this line 
      Return Calvefen.Vision.Platform.Validation.CommonRules.ValidTaxCode(target, e)

    End Function

    ''' <summary>
    ''' Project is required for jobs
    ''' </summary>
    Private Shared Function ProjectRequired(target As CashbookLineJC, e As Csla.Validation.RuleArgs) As Boolean
      'always valid for processed 
      If target.IsProcessed Then Return True

      ' A line with no parent or root is always valid here.
      If (target.Parent IsNot Nothing) AndAlso CType(target.Parent, ICashbookTransactionLineList).RootParent IsNot Nothing Then
        Dim CashbookDefaults As DefaultInfo = CType(target.Parent, ICashbookTransactionLineList).RootParent.Defaults.CB

        ' The rule is enforced only when the defaults force a project and projects are set by
        ' line.
        If Not CashbookDefaults.ForceProject OrElse Not CashbookDefaults.ProjectLevel = TransactionLevelMethod.ByLine Then Return True

        ' CSLA shows the description only when the rule returns False.
        e.Description = "A project is required on the selected job"

        ' The project comes from the job, so zero means the job itself has no project.
        Return Not target.Project = 0
      End If

      Return True

    End Function

    ''' <summary>
    ''' This rule only runs in the Initialised rule state, so loading and rule checking do not
    ''' overwrite the payee or the tax code.
    ''' </summary>
    Public Shared Function UpdateGLRelatedProperties(target As CashbookLineJC, e As Csla.Validation.RuleArgs) As Boolean
      'Setting code to 0 on creation throws failure
      'also avoid running on checking rule...
      If target.RuleState <> Validation.ValidationRuleState.Initialise Then Return True

      'if the cashbook is processed then veto
      If target.IsProcessed Then Return True

      'this should really be in a calculated properties event handler
      If target.IsNew AndAlso String.IsNullOrEmpty(target.Payee) OrElse _
              target.FieldManager.IsFieldDirty(CashbookLine._AccountProperty) Then
        ' This is reached for a new line with no payee, or whenever the account is dirty. AndAlso
        ' binds tighter than OrElse, so changing the job overwrites a typed payee. A 63-character
        ' description keeps its first 50 characters.
        If target.JobDetails.Description.Length > 50 Then
          target.Payee = target.JobDetails.Description.Substring(0, 50)
        Else
          target.Payee = target.JobDetails.Description
        End If
      End If

      'default in the cashbook tax code if not tax code as policy on codes from 
      'the invoice.  Disutility on name but we wanted to present a proper error
      'rather than nulls in the ui
      If target.TaxCode = 0 AndAlso target.Parent IsNot Nothing Then _
            target.TaxCode = CType(target.Parent, ICashbookTransactionLineList).RootParent.Defaults.JC.CashbookTaxCode

      ' The payee and tax code defaults never break the rule.
      Return True
    End Function

    ''' <summary>
    ''' The job must exist before its Active flag is read. After passing, the project rule is rerun
    ''' so a new job's project is checked.
    ''' </summary>
    Private Shared Function ValidateJob(target As CashbookLineJC, e As Csla.Validation.RuleArgs) As Boolean
      If target.IsProcessed Then Return True

      'does the job exist
      If Not target.JobDetails.IsValid Then
        e.Description = "This job does not exist"
        Return False
      End If

      'is the job valid
      If Not target.JobDetails.Active Then
        e.Description = "This job is inactive"
        Return False
      End If

      'disallow transaction on foreign bank
      If target.BankAccountDetails?.Currency.IsBaseCurrency = False Then
        ' With no bank account details, ?. yields Nothing and the check passes.
        e.Description = "This job is not allowed to transact against a foreign bank"
        Return False
      End If

      'make sure ui gets updated
      target.ValidationRules.CheckRules(CashbookLine._ProjectProperty)

      Return True
    End Function

    ''' <summary>
    ''' Any non-zero RuleState skips this rule, so loading does not reset the tax method.
    ''' </summary>
    Private Shared Function PaymentOrDepositChanged(ByVal target As CashbookLineJC, ByVal e As Csla.Validation.RuleArgs) As Boolean

      'if the cashbook is processed then veto
      If target.IsProcessed Then Return True

      'dont want to recalcuate tax when the file is loading
      If target.RuleState Then Return True

      'Determine the tax method
      If target.Deposit <> 0 Then
        ' Any non-zero deposit, positive or negative, selects Reversal. LoadProperty sets it
        ' without raising further rules.
        target.LoadProperty(_TaxMethodProperty, CashbookTaxMethod.Reversal)
      Else
        target.LoadProperty(_TaxMethodProperty, CashbookTaxMethod.Default)
      End If

      Return True
    End Function

    ''' <summary>
    ''' Lines with no parent and processed lines are not checked.
    ''' </summary>
    Private Shared Function ValidCostCentre(target As CashbookLineJC, e As Csla.Validation.RuleArgs) As Boolean

      'skip if this is from a processed cashbook
      If target.Parent Is Nothing OrElse target.IsProcessed Then Return True

      'validate current cost centre
      If target.CostCentre = 0 AndAlso
          target.JobDetails.PostingMethod <> JobPostByMethod.CostCentre AndAlso
          Not target.JobDetails.CostCentres.Any Then Return True

      'is there a cost centre
      If target.CostCentre = 0 Then

        'cost centres available, or top level job
        If target.JobDetails.CostCentres.Any OrElse target.JobDetails.PostingMethod = JobPostByMethod.CostCentre Then
          ' The note about blocked cost centres is added only when the job has cost centres and
          ' every one is blocked.
          e.Description = String.Format("A cost centre is required" &
                                        "{0}",
                                        If(target.JobDetails.CostCentres.Count > 0 AndAlso
                                           Not target.JobDetails.CostCentres.Where(Function(o As JobCostCentreDetailInfo) Not o.Blocked).Any(),
                                           ". All cost centres are blocked",
                                           ""))
          Return False
        End If

      End If

      ' Any non-zero id counts as a cost centre.
      If target.CostCentre Then

        ' The cost centre must belong to this job, not just exist.
        Dim costCentre As JobCostCentreDetailInfo = target.JobDetails.CostCentres.FirstOrDefault(Function(o As JobCostCentreDetailInfo) o.Id = target.CostCentre)

        'is cost centre valid
        If costCentre Is Nothing Then
          e.Description = "This cost centre cannot be used with this job"
          Return False
        End If

        'is cost centre blocked
        If costCentre.Blocked Then
          e.Description = "This cost centre is blocked"
          Return False
        End If

      End If

      Return True
    End Function

    Private Shared Function ValidStage(target As CashbookLineJC, e As Csla.Validation.RuleArgs) As Boolean

      'skip if this is from a processed cashbook
      If target.Parent Is Nothing OrElse target.IsProcessed Then Return True

      'validate current stage
      If target.Stage = 0 AndAlso
          target.JobDetails.PostingMethod <> JobPostByMethod.Stage AndAlso
          Not target.JobDetails.Stages.Any Then Return True

      'is there a stage
      If target.Stage = 0 Then

        'stages available, or top level job
        If target.JobDetails.Stages.Any OrElse target.JobDetails.PostingMethod = JobPostByMethod.Stage Then
          ' The note about blocked stages is added only when the job has stages and every one is
          ' blocked.
          e.Description = String.Format("A stage is required" &
                                        "{0}",
                                        If(target.JobDetails.Stages.Count > 0 AndAlso
                                           Not target.JobDetails.Stages.Where(Function(o As JobStageDetailInfo) Not o.Blocked).Any(),
                                           ". All stages are blocked",
                                           ""))
          Return False
        End If

      End If

      If target.Stage <> 0 Then

        ' The stage must belong to this job, not just exist.
        Dim Stage As JobStageDetailInfo = target.JobDetails.Stages.FirstOrDefault(Function(o As JobStageDetailInfo) o.Id = target.Stage)

        'is stage valid
        If Stage Is Nothing Then
          e.Description = String.Format("This stage cannot be used with this job")
          Return False
        End If

        'is stage blocked
        If Stage.Blocked Then
          e.Description = String.Format("This stage is blocked")
          Return False
        End If

      End If

      Return True

    End Function

    ''' <summary>
    ''' Only runs in the Initialised state on a line with a parent.
    ''' </summary>
    Protected Shared Function CostCategoryChanged(target As CashbookLineJC, e As Csla.Validation.RuleArgs) As Boolean
      'Setting code to 0 on creation throws failure
      'also avoid running on checking rule...
      If target.RuleState <> Validation.ValidationRuleState.Initialise OrElse target.Parent Is Nothing Then Return True

      'Set the charge
      target.LoadProperty(_ChargeProperty,
                          JobDetailInfo.CalculateChargeAmount(target.CostCategoryDetails,
                                                              target.JobDetails,
                                                              Nothing,
                                                              target.BaseCurrencyDetails, target.TransactionDate,
                                                              If(target.TransactionType = TransactionType.Payment, 1, -1),
                                                              If(target.TransactionType = TransactionType.Payment,
                                                                 target.BasePayment - target.BaseTax,
                                                                 target.BaseDeposit - target.BaseTax),
                                                              If(target.TransactionType = TransactionType.Payment,
                                                                 target.BasePayment - target.BaseTax,
                                                                 target.BaseDeposit - target.BaseTax),
                                                              Nothing,
                                                              If(target.TransactionType = TransactionType.Payment, 1, -1)))

      Return True
    End Function

    Private Shared Function ValidCostCategory(target As CashbookLineJC, e As Csla.Validation.RuleArgs) As Boolean
      ' The common rule runs first, so the cache lookup below gets a category it has already
      ' accepted.
      If Not Calvefen.Vision.Platform.Validation.CommonRules.ValidCostCategory(target, e) Then Return False

      Dim costCategory As CostCategoryDetailInfo = DetailInfoCache.GetCache().GetObject(Of CostCategoryDetailInfo)(target.CostCategory)

      ' The description is set before the result and is shown only when the category is not
      ' allowed.
      e.Description = String.Format("The {0} base category is not allowed on this line", [Enum].GetName(GetType(BaseCostCategory), costCategory.BaseCategory))

      Return AllowedBaseCostCategories.Contains(costCategory.BaseCategory)
    End Function

#End Region

#Region " Factory & Data Access "

    ''' <summary>
    ''' The private constructor forces creation through the DataPortal factories below.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As CashbookLineJC
      Return DataPortal.FetchChild(Of CashbookLineJC)(edr, CashbookTransactionLineType.JC)
    End Function

    Friend Shared Function GetObject(template As ICashbookLine, transactionDate As Date) As CashbookLineJC
      Return DataPortal.CreateChild(Of CashbookLineJC)(template, transactionDate)
    End Function

    Friend Shared Function NewObject() As CashbookLineJC
      Return DataPortal.CreateChild(Of CashbookLineJC)()
    End Function

    Friend Shared Function NewObject(source As ICashbookTransactionLine) As CashbookLineJC
      ' A missing source gives a plain new line with the default cost category.
      If source Is Nothing Then Return DataPortal.CreateChild(Of CashbookLineJC)()
      Return DataPortal.CreateChild(Of CashbookLineJC)(CType(source, Object))
    End Function

    Private Sub Child_Create()
      'job costing line
      LoadProperty(_AccountTypeProperty, CashbookTransactionLineType.JC)
      ' The default is the lowest-coded active category with an allowed base category. When none
      ' qualifies, ?. yields Nothing.
      LoadProperty(_CostCategoryProperty, CalvefenReadOnlyListBase(Of CostCategoryLookupInfoList, CostCategoryLookupInfo).GetList().
                                          OrderBy(Function(o As CostCategoryLookupInfo) o.Code).
                                          FirstOrDefault(Function(o As CostCategoryLookupInfo) AllowedBaseCostCategories.Contains(o.BaseCategoryType) AndAlso o.Active)?.Id)

      MyBase.Child_Create()
    End Sub

    Private Sub Child_Create(source As ICashbookTransactionLine)
      'job costing line
      LoadProperty(_AccountTypeProperty, CashbookTransactionLineType.JC)
      LoadProperty(_CostCentreProperty, source.CostCentre)
      LoadProperty(_StageProperty, source.Stage)
      ' Any non-zero source category is copied. Otherwise the same default as a plain new line is
      ' used.
      If source.CostCategory Then
        LoadProperty(_CostCategoryProperty, source.CostCategory)
      Else
        LoadProperty(_CostCategoryProperty, CalvefenReadOnlyListBase(Of CostCategoryLookupInfoList, CostCategoryLookupInfo).GetList().
                                            OrderBy(Function(o As CostCategoryLookupInfo) o.Code).
                                            FirstOrDefault(Function(o As CostCategoryLookupInfo) AllowedBaseCostCategories.Contains(o.BaseCategoryType) AndAlso o.Active)?.Id)
      End If

      MyBase.Child_Create(source)
    End Sub

    Private Sub Child_Create(template As ICashbookLine, transactionDate As Date)
      'job costing line
      LoadProperty(_AccountTypeProperty, CashbookTransactionLineType.JC)

      ' A template line keeps whatever cost category the base create gives it. No default is
      ' chosen here.
      MyBase.Child_Create(template, transactionDate)
    End Sub

    Private Sub Child_Fetch(edr As ExtendedSafeDataReader, AccountType As CashbookTransactionLineType)
      OnFetch(edr, AccountType)
    End Sub

    Private Sub Child_Insert(parent As Cashbook, IsPosted As Boolean)
      OnInsertUpdate(parent, Nothing, IsPosted)
    End Sub

    Private Sub Child_Insert(parent As Cashbook, line As CashbookLine, IsPosted As Boolean)
      OnInsertUpdate(parent, line, IsPosted)
    End Sub

    Private Sub Child_Update(parent As Cashbook, IsPosted As Boolean)
      OnInsertUpdate(parent, Nothing, IsPosted)
    End Sub

    Private Sub Child_Update(parent As Cashbook, line As CashbookLine, IsPosted As Boolean)
      OnInsertUpdate(parent, line, IsPosted)
    End Sub

    Private Sub Child_DeleteSelf(parent As Cashbook, IsPosted As Boolean)
      OnDeleteSelf(parent)
    End Sub

    Private Sub Child_DeleteSelf(parent As Cashbook, line As CashbookLine, IsPosted As Boolean)
      OnDeleteSelf(parent)
    End Sub

#End Region

  End Class

End Namespace
