' Represents a cashbook template line posted against a job: the line's Account is a job id, and
' the project, control accounts, charge and editable fields all follow from that job's details.
' JobDetails is cached and reloaded whenever Account changes, so nearly every member reads through
' it. CSLA validation rules check the job, cost centre, stage, cost category and tax code, and the
' Account rules run in priority order so that defaults are filled only after the job is checked.
' Factory methods go through the DataPortal to the Child_ methods, which set job-specific defaults
' and then hand off to base-class helpers.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.JobCosting.Transaction
Imports System.Linq
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common

Namespace Cashbook
    <Serializable()>
    Public NotInheritable Class CashbookTemplateLineJC
        Inherits CashbookTemplateLine
        Implements IJobDetail

#Region " Business Methods "

        ''' <summary>
        ''' Cached job detail for the current Account, read only through the JobDetails property
        ''' below.
        ''' </summary>
        Private Shared ReadOnly _JobDetailsProperty As PropertyInfo(Of JobDetailInfo) = RegisterProperty(Of JobDetailInfo)(GetType(CashbookTemplateLineJC), New PropertyInfo(Of JobDetailInfo)("JobDetails"))
        Public ReadOnly Property JobDetails() As JobDetailInfo Implements IJobDetail.JobDetails
            Get
                ' Reloads when nothing is cached or the cached job's Id no longer matches Account.
                ' For example, if Account changes from 120 to 135, the cached Id 120 differs from
                ' 135 and job 135 is fetched, so every member reading JobDetails sees the new job.
                If Not FieldManager.FieldExists(_JobDetailsProperty) OrElse ReadProperty(_JobDetailsProperty).Id <> Me.Account Then
                    LoadProperty(_JobDetailsProperty, JobDetailInfo.GetObject(Me.Account))
                End If
                Return GetProperty(_JobDetailsProperty)
            End Get
        End Property

        ''' <summary>
        ''' Project always mirrors the job's ProjectId; the setter ignores the value passed and
        ''' reloads the job's project instead.
        ''' </summary>
        Public Overrides Property Project() As Integer
            Get
                Return JobDetails.ProjectId
            End Get
            Set(ByVal value As Integer)
                'dont allow to break the strong business rule linking this to the job
                LoadProperty(_ProjectProperty, JobDetails.ProjectId)
            End Set
        End Property

        ''' <summary>
        ''' Job lines always use base currency, which matches ValidateJob rejecting foreign-currency
        ''' bank accounts.
        ''' </summary>
        Public Overrides ReadOnly Property CurrencyDetails() As Common.CurrencyDetailInfo
            Get
                Return BaseCurrencyDetails
            End Get
        End Property

        ''' <summary>
        ''' Gets the cost categories which can be used on a cashbook line for a Job
        ''' </summary>
        ''' <value>Equipment, Purchases and Subcontractor cost categories</value>
        Public Shared ReadOnly Property AllowedBaseCostCategories() As List(Of BaseCostCategory)
            Get
                ' Returns the shared list instance itself, so a change made through it affects
                ' every job line and the ValidCostCategory and Child_Create checks.
                Return _AllowedBaseCostCategories
            End Get
        End Property

        Public ReadOnly Property ClosingWorkInProgressControl() As AccountDetailInfo
            Get
                ' Picks the source by the job's posting method: the job group, the line's cost
                ' centre, or otherwise the line's stage (this covers Stage and any other value).
                ' WorkInProgressControl and PurchasesControl use the same three-way choice.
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
        ''' This is the account to use when Job Purchases need to be accrued
        ''' </summary>
        Public ReadOnly Property WorkInProgressControl() As AccountDetailInfo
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
        ''' This is the account to use for direct expenses posted to a job OR Capital items capitalised to the job
        ''' </summary>
        Public ReadOnly Property PurchasesControl() As AccountDetailInfo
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

        ''' <summary>
        ''' Job-specific write rules are checked first, and any property not named here falls
        ''' through to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' Once a valid, active job is chosen, the line type is locked; an invalid or inactive
            ' job leaves it editable so the user can change the line type.
            If propertyName.Equals(_AccountTypeProperty.Name) AndAlso JobDetails.IsValid AndAlso JobDetails.Active Then
                Return False
            ElseIf propertyName.Equals(_DiscountAmountProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_SettlementDiscountProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_CostCategoryProperty.Name) Then
                ' A cost category can only be picked after a valid job is entered.
                Return JobDetails.IsValid
            ElseIf propertyName.Equals(_CostCentreProperty.Name) Then
                ' Editable when the job posts by cost centre or has any cost centres at all,
                ' including blocked ones.
                Return JobDetails.PostingMethod = JobPostByMethod.CostCentre OrElse JobDetails.CostCentres.Any()
            ElseIf propertyName.Equals(_StageProperty.Name) Then
                Return JobDetails.PostingMethod = JobPostByMethod.Stage OrElse JobDetails.Stages.Any()
            ElseIf propertyName.Equals(_ChargeProperty.Name) Then
                ' Charge stays editable by hand, although CostCategoryChanged overwrites it
                ' whenever the cost category rules run again.
                Return True
            ElseIf propertyName.Equals(_ProjectProperty.Name) Then
                Return False ' dont allow to break the strong business rule linking this to the job
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Project is required only in the cases checked by ProjectRequired.
            ValidationRules.AddRule(Of CashbookTemplateLineJC)(AddressOf ProjectRequired, _ProjectProperty)
            'Rules implemented to achieve the workflow.  Order is important.
            ValidationRules.AddRule(Of CashbookTemplateLineJC)(AddressOf ValidateJob, _AccountProperty, 0)
            ' Priority 1 places this after ValidateJob at priority 0, so payee and tax code are
            ' defaulted only after the job check.
            ValidationRules.AddRule(Of CashbookTemplateLineJC)(AddressOf UpdateGLRelatedProperties, _AccountProperty, 1)
            ValidationRules.AddRule(Of CashbookTemplateLineJC)(AddressOf Csla.Validation.CommonRules.StringRequired, _ReferenceProperty)
            ValidationRules.AddRule(Of CashbookTemplateLineJC)(AddressOf Csla.Validation.CommonRules.StringRequired, _PayeeProperty)
            ' Priority -1 makes the tax code check run before the other rules on the tax code
            ' property.
            ValidationRules.AddRule(Of CashbookTemplateLineJC)(AddressOf TaxCodeRequired, _TaxCodeProperty, -1)
            ' Both cost category rules share priority 5, so the Charge recalculation runs
            ' alongside the category check.
            ValidationRules.AddRule(Of CashbookTemplateLineJC)(AddressOf ValidCostCategory, _CostCategoryProperty, 5)
            ValidationRules.AddRule(Of CashbookTemplateLineJC)(AddressOf CostCategoryChanged, _CostCategoryProperty, 5)
            ValidationRules.AddRule(Of CashbookTemplateLineJC)(AddressOf ValidCostCentre, _CostCentreProperty)
            ValidationRules.AddRule(Of CashbookTemplateLineJC)(AddressOf ValidStage, _StageProperty)

            ' Changing Account, Deposit or Payment re-runs the cost category rules, which
            ' recalculates Charge; changing Account also re-checks the cost centre and stage
            ' against the new job.
            ValidationRules.AddDependentProperty(_AccountProperty, _CostCategoryProperty)
            ValidationRules.AddDependentProperty(_DepositProperty, _CostCategoryProperty)
            ValidationRules.AddDependentProperty(_PaymentProperty, _CostCategoryProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _CostCentreProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _StageProperty)

        End Sub

        Private Shared Function TaxCodeRequired(ByVal target As CashbookTemplateLineJC, _
                                                ByVal e As RuleArgs) As Boolean

            ' A tax code of 0 means none was chosen; any other value is passed to the common tax
            ' code check.
            If target.TaxCode = 0 Then
                e.Description = "A tax code is required"
                Return False
            Else
                Return Validation.CommonRules.ValidTaxCode(target, e)
            End If
        End Function

        Private Shared Function ProjectRequired(ByVal target As CashbookTemplateLineJC, _
                                                 ByVal e As RuleArgs) As Boolean

            ' Only applies when the line is in a CashbookTemplateLineList that has a root parent;
            ' a line on its own always passes.
            If Not target.Parent Is Nothing AndAlso Not DirectCast(target.Parent, CashbookTemplateLineList).RootParent Is Nothing Then
                'If we have a BT...ensure thatthe project is entered at the line level, where it is required to be entered
                Dim CBDefault As DefaultInfo = DirectCast(target.Parent, CashbookTemplateLineList).RootParent.Defaults.CB
                ' Because Project comes from the job, this fails when the job itself has project
                ' 0. The description is set before the test but is only shown if the rule fails.
                If CBDefault.ForceProject AndAlso CBDefault.ProjectLevel = TransactionLevelMethod.ByLine Then
                    e.Description = "A project is required"
                    Return target.Project <> 0
                End If
            End If
            Return True
        End Function

        Public Overloads Shared Function UpdateGLRelatedProperties(ByVal target As CashbookTemplateLineJC, _
                                                 ByVal e As RuleArgs) As Boolean
            ' Returns at once when RuleState is set, so no defaults are written.
            If target.RuleState Then Return True
            'if this rule is going to fire, then one of the rules that it depends upon has failed. In those situations, we just want to bail (dont do anything)
            'other rules will explain to the user...tell him what to do to fix it.
            If (target.IsNew AndAlso String.IsNullOrEmpty(target.Payee)) OrElse target.FieldManager.IsFieldDirty(_AccountProperty) Then
                'If it's a new line, & the payee has not been entered, default to the description
                If target.JobDetails.Description.Length > 50 Then
                    target.Payee = target.JobDetails.Description.Substring(0, 50)
                Else
                    target.Payee = target.JobDetails.Description
                End If
            End If

            ' Fills a missing tax code from the job-costing cashbook default, but only when the
            ' line is inside a root. The rule always passes.
            If target.TaxCode = 0 AndAlso Not target.Parent Is Nothing AndAlso Not DirectCast(target.Parent, CashbookTemplateLineList).RootParent Is Nothing Then
                target.TaxCode = DirectCast(target.Parent, CashbookTemplateLineList).RootParent.Defaults.JC.CashbookTaxCode
            End If

            Return True
        End Function

        Private Shared Function ValidateJob(ByVal target As CashbookTemplateLineJC, _
                                                    ByVal e As RuleArgs) As Boolean
            ' Checks run in a fixed order: the job exists, the job is active, then the bank
            ' account is in base currency. Only the first failure is reported.
            If Not target.JobDetails.IsValid Then
                e.Description = "This job does not exist"
                Return False
            ElseIf Not target.JobDetails.Active Then
                e.Description = "This job is inactive"
                Return False
            ElseIf Not target.BankAccountDetails?.Currency.IsBaseCurrency Then
                'The bank account is denominated in a foreign currency, which jobs cannot transact against.
                e.Description = "This job is not allowed to transact against a foreign bank"
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' A cost centre of 0 passes when the job doesn't post by cost centre and has no unblocked
        ''' centres. It fails when the job has any centres or posts by cost centre. For example, a
        ''' job posting by cost centre whose three centres are all blocked gives "A cost centre is
        ''' required. All cost centres are blocked".
        ''' </summary>
        Private Shared Function ValidCostCentre(ByVal target As CashbookTemplateLineJC, _
                                              ByVal e As RuleArgs) As Boolean

            If target.CostCentre = 0 AndAlso target.JobDetails.PostingMethod <> JobPostByMethod.CostCentre AndAlso Not target.JobDetails.CostCentres.Where(Function(o) Not o.Blocked).Any Then
                'A job can have no cost centres, but still allow the selection of a cost centre (cost centres can be empty for both STANDARD and PROGRESS (ie advanced job types).
                Return True
            ElseIf target.CostCentre = 0 AndAlso (target.JobDetails.CostCentres.Any OrElse target.JobDetails.PostingMethod = JobPostByMethod.CostCentre) Then
                e.Description = String.Format("A cost centre is required{0}", If(target.JobDetails.CostCentres.Count <= 0 OrElse target.JobDetails.CostCentres.Where(Function(o) Not o.Blocked).Any, "", ". All cost centres are blocked"))
                Return False
            ElseIf target.CostCentre = 0 Then
                'a job may have no cost centres, & the Job dictates that its not a required value, leave the response as true (no action required)
            Else
                ' A chosen cost centre must belong to this job and must not be blocked.
                Dim centreDetail = target.JobDetails.CostCentres.FirstOrDefault(Function(ii) ii.Id = target.CostCentre)
                If centreDetail Is Nothing Then
                    e.Description = "This cost centre cannot be used with this job"
                    Return False
                ElseIf centreDetail.Blocked Then
                    e.Description = "This cost centre is blocked"
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Stages follow the same rules as ValidCostCentre. For example, a job posting by stage
        ''' with no stages gives "A stage is required" with no suffix, because the count is 0.
        ''' </summary>
        Private Shared Function ValidStage(ByVal target As CashbookTemplateLineJC, _
                                             ByVal e As RuleArgs) As Boolean
            If target.Stage = 0 AndAlso target.JobDetails.PostingMethod <> JobPostByMethod.Stage AndAlso Not target.JobDetails.Stages.Where(Function(o) Not o.Blocked).Any Then
                'A job can have no stage, but still allow the selection of a stage (stages can be empty for both STANDARD and PROGRESS (ie advanced job types). 
                Return True
            ElseIf target.Stage = 0 AndAlso (target.JobDetails.Stages.Any OrElse target.JobDetails.PostingMethod = JobPostByMethod.Stage) Then
                e.Description = String.Format("A stage is required{0}", If(target.JobDetails.Stages.Count <= 0 OrElse target.JobDetails.Stages.Where(Function(o) Not o.Blocked).Any, "", ". All stages are blocked"))
                Return False
            ElseIf target.Stage = 0 Then
                'a job may have no stages, & the Job dictates that its not a required value, leave the response as true (no action required)
            Else
                ' A chosen stage must belong to this job and must not be blocked.
                Dim stageDetail = target.JobDetails.Stages.FirstOrDefault(Function(ii) ii.Id = target.Stage)
                If stageDetail Is Nothing Then
                    e.Description = "This stage cannot be used with this job"
                    Return False
                ElseIf stageDetail.Blocked Then
                    e.Description = "This stage is blocked"
                    Return False
                End If
            End If
            Return True
        End Function

        Protected Shared Function CostCategoryChanged(ByVal target As CashbookTemplateLineJC, _
                                                  ByVal e As RuleArgs) As Boolean
            ' Returns without changing anything while RuleState is set or the line has no parent,
            ' so a detached line keeps its Charge.
            If target.RuleState OrElse target.Parent Is Nothing Then Return True

            ' The charge is recalculated for today's date from the cost category, the job and base
            ' currency. A payment passes +1 with BasePayment and anything else passes -1 with
            ' BaseDeposit. LoadProperty stores the result without triggering further rules, and
            ' the rule always passes.
            target.LoadProperty(_ChargeProperty, JobDetailInfo.CalculateChargeAmount( _
                    target.CostCategoryDetails, _
                    target.JobDetails, _
                    Nothing, _
                    target.BaseCurrencyDetails, _
                    Date.Today, _
                    If(target.TransactionType = TransactionType.Payment, Decimal.One, Decimal.MinusOne), _
                    If(target.TransactionType = TransactionType.Payment, target.BasePayment, target.BaseDeposit), _
                    If(target.TransactionType = TransactionType.Payment, target.BasePayment, target.BaseDeposit), _
                    Nothing, _
                    If(target.TransactionType = TransactionType.Payment, Decimal.One, Decimal.MinusOne)))

            Return True
        End Function

        Private Shared Function ValidCostCategory(ByVal target As CashbookTemplateLineJC, _
                                              ByVal e As RuleArgs) As Boolean

            ' The common cost category check must pass before the base category is looked at.
            If Not Validation.CommonRules.ValidCostCategory(target, e) Then Return False

            Dim cc = CostCategoryDetailInfo.GetObject(target.CostCategory)

            ' The description is set before the test and names the category's base type. It is
            ' only shown when that base type is not Equipment, Purchases or Subcontractor.
            e.Description = String.Format("The {0} base category is not allowed on this line", System.Enum.GetName(GetType(BaseCostCategory), cc.BaseCategory))
            Return AllowedBaseCostCategories.Contains(cc.BaseCategory)

        End Function

#End Region

#Region " Constructors "
        ''' <summary>
        ''' The base cost categories a job line may use. Child_Create defaults and ValidCostCategory
        ''' both check against this list.
        ''' </summary>
        Private Shared _AllowedBaseCostCategories As New List(Of BaseCostCategory) _
                                    From {BaseCostCategory.Equipment, _
                                          BaseCostCategory.Purchases, _
                                          BaseCostCategory.Subcontractor}


        ''' <summary>
        ''' Private so that lines are only created through the factory methods below.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
            Me.DisableIEditableObject = True
        End Sub

#End Region

#Region " Child Factory Methods "

        ''' <summary>
        ''' Creates a new child line through the DataPortal, which runs Child_Create.
        ''' </summary>
        Friend Overloads Shared Function NewObject() As CashbookTemplateLineJC
            Return DataPortal.CreateChild(Of CashbookTemplateLineJC)()
        End Function

        ''' <summary>
        ''' Creates a new child line through the DataPortal from an existing line, running the
        ''' Child_Create overload that takes a source.
        ''' </summary>
        Friend Overloads Shared Function NewObject(ByVal source As Transaction.ICashbookLine) As CashbookTemplateLineJC
            Return DataPortal.CreateChild(Of CashbookTemplateLineJC)(source)
        End Function

        ''' <summary>
        ''' Loads a child line from a data reader through the DataPortal, which runs Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As Core.Data.ExtendedSafeDataReader) As CashbookTemplateLineJC
            Return DataPortal.FetchChild(Of CashbookTemplateLineJC)(edr)
        End Function

        ''' <summary>
        ''' Marks the line as a JC line and sets a default cost category before the base creation
        ''' runs.
        ''' </summary>
        Private Overloads Sub Child_Create()
            LoadProperty(_AccountTypeProperty, Enumerations.CashbookTransactionLineType.JC)

            ' Takes the active allowed category with the lowest Code. If none matches, ?.Id gives
            ' Nothing and the category is stored as 0.
            Dim costCategoryId As Integer? = CostCategoryLookupInfoList _
                         .GetList _
                         .OrderBy(Function(o) o.Code) _
                         .FirstOrDefault(Function(o) AllowedBaseCostCategories.Contains(o.BaseCategoryType) AndAlso o.Active) _
                         ?.Id
            LoadProperty(_CostCategoryProperty, costCategoryId.GetValueOrDefault())

            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Copies the cost centre, stage and cost category from the source line. A source category
        ''' of 0 uses the same lowest-code default as the parameterless create.
        ''' </summary>
        Private Overloads Sub Child_Create(ByVal source As CashbookTemplateLine)
            LoadProperty(_AccountTypeProperty, Enumerations.CashbookTransactionLineType.JC)
            LoadProperty(_CostCentreProperty, source.CostCentre)
            LoadProperty(_StageProperty, source.Stage)
            If source.CostCategory <> 0 Then
                LoadProperty(_CostCategoryProperty, source.CostCategory)
            Else
                Dim costCategoryId As Integer? = CostCategoryLookupInfoList _
                                 .GetList _
                                 .OrderBy(Function(o) o.Code) _
                                 .FirstOrDefault(Function(o) AllowedBaseCostCategories.Contains(o.BaseCategoryType) AndAlso o.Active) _
                                 ?.Id
                LoadProperty(_CostCategoryProperty, costCategoryId.GetValueOrDefault())
            End If

            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            ' Loading is shared with the base class and only tells it the line type is JC.
            OnFetch(edr, Enumerations.CashbookTransactionLineType.JC)
        End Sub

        ''' <summary>
        ''' Insert and update share OnInsertUpdate; when no line is given, Nothing is passed for it.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As CashbookTemplate)
            OnInsertUpdate(parent, Nothing)
        End Sub
        Private Overloads Sub Child_Insert(ByVal parent As CashbookTemplate, ByVal line As CashbookTemplateLine)
            OnInsertUpdate(parent, line)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As CashbookTemplate)
            OnInsertUpdate(parent, Nothing)
        End Sub
        Private Overloads Sub Child_Update(ByVal parent As CashbookTemplate, ByVal line As CashbookTemplateLine)
            OnInsertUpdate(parent, line)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As CashbookTemplate)
            OnDeleteSelf(parent)
        End Sub
        ''' <summary>
        ''' The line argument is not used here; deleting depends only on the parent template.
        ''' </summary>
        Private Overloads Sub Child_DeleteSelf(ByVal parent As CashbookTemplate, ByVal line As CashbookTemplateLine)
            OnDeleteSelf(parent)
        End Sub
#End Region


    End Class
End Namespace
