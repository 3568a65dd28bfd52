' Models one stock-transfer line that takes product out of a job (Source holds a job id) and puts
' it into an inventory location (Destination holds a location id). Cost follows a per-unit cost
' kept in DestinationUnitCost: UpdateCost, ChangeQuantity and ChangeCost keep Cost and that unit
' cost in step, and CostCategoryChanged then re-derives Charge from the result. The recalculation
' rules act only while RuleState is Unknown and the transfer is not processed, so fetched and
' processed lines keep their stored figures. Saving goes through DoInsertUpdate:
' OnBeforeInsertUpdate, the merge procedure, the child tracking update, then OnAfterInsertUpdate.
' DoProcess loads DestinationStockValue, and the inventory and general ledger postings read that
' value.
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Validation
Imports Csla
Imports Csla.Validation
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core

Namespace Inventory.Transaction

  ''' <summary>
  ''' Concrete job-to-location line. It meets IJobTransferLine by mapping JobDetails to the source
  ''' job and LocationDetails to the destination location.
  ''' </summary>
  <Serializable()> _
  Public NotInheritable Class J2LStockTransferLine
    Inherits StockTransferLine
    Implements IJobTransferLine

#Region "Business Properties & Methods"

    'Destination is a location.
    Public Overrides ReadOnly Property DestinationLocationDetails() As LocationDetailInfo
      Get
        ' Destination is resolved as a location id through the shared DetailInfoCache.
        Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Me.Destination)
      End Get
    End Property

    Public ReadOnly Property SourceJobDetails() As JobDetailInfo
      Get
        ' For this transfer type Source is resolved as a job id. JobDetails, the account-control
        ' properties and the job validation rules all read through here.
        Return DetailInfoCache.GetCache.GetObject(Of JobDetailInfo)(Me.Source)
      End Get
    End Property

    Public ReadOnly Property CostCategoryDetails() As CostCategoryDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of CostCategoryDetailInfo)(Me.CostCategory)
      End Get
    End Property

    'Source is a job
    Public Overrides ReadOnly Property SourceLocationDetails() As LocationDetailInfo
      Get
        ' The source is not a location, so this always asks the cache for id 0 instead of reading
        ' Source.
        Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(0)
      End Get
    End Property

    Public Overrides ReadOnly Property InventoryPosting As IEnumerable(Of IPostICTransactionLine)
      Get
        Dim output As New List(Of IPostICTransactionLine)
        ' Parent must be an IStockTransferLineList whose root is a StockTransfer. Any other parent
        ' type makes the cast throw InvalidCastException, and a missing parent fails on
        ' RootParent.
        Dim transfer As StockTransfer = CType(CType(Parent, IStockTransferLineList).RootParent, StockTransfer)

        ' Builds one inventory movement into Destination, carrying BaseQuantity, Cost and the
        ' DestinationStockValue that DoProcess loaded. The job side is posted separately in
        ' AddJobLedgerPostings. The description falls back to "Inventory Transfer" when the
        ' transfer has none.
        output.Add(ICPosting.NewObject(Me.Product, _
                                       Me.Destination, _
                                       Me.Cost, _
                                       0, _
                                       Me.DestinationStockValue, _
                                       0, _
                                       Me.BaseQuantity, _
                                       0, _
                                       If(String.IsNullOrEmpty(transfer.Description), "Inventory Transfer", transfer.Description), _
                                       transfer.TransactionNumber, _
                                       "", _
                                       transfer.TransactionDate, _
                                       transfer.TransactionType, _
                                       Me.Id, _
                                       0))
        Return output
      End Get
    End Property

    Public ReadOnly Property DestinationUnitCost() As Decimal
      Get
        Return GetProperty(_DestinationUnitCostProperty)
      End Get
    End Property
    ''' <summary>
    ''' Unit cost per base unit that Cost is rebuilt from. UpdateCost fills it from
    ''' OriginalUnitCost, ChangeCost and Child_Fetch fill it from UnitCost, and ChangeQuantity
    ''' multiplies it by BaseQuantity.
    ''' </summary>
    Protected Shared ReadOnly _DestinationUnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(J2LStockTransferLine), New PropertyInfo(Of Decimal)("DesintationUnitCost"))

    Public ReadOnly Property ClosingWorkInProgressControl() As GeneralLedger.AccountDetailInfo
      Get
        ' The account source follows the job's posting method: the job group, the line's cost
        ' centre, or otherwise the line's stage. WorkInProgressControl and PurchasesControl use
        ' the same three-way choice, so AddGeneralLedgerPostings takes both of its
        ' work-in-progress accounts from the same place.
        Select Case JobDetails.PostingMethod
          Case JobPostByMethod.JobGroup
            Return JobDetails.GroupDetails.ClosingWorkInProgressControl
          Case JobPostByMethod.CostCentre
            Return CostCentreDetails.ClosingWorkInProgressControl
          Case Else 'For Project posting or Stage Posting
            Return StageDetails.ClosingWorkInProgressControl
        End Select
      End Get
    End Property

    Public ReadOnly Property WorkInProgressControl() As GeneralLedger.AccountDetailInfo
      Get
        Select Case JobDetails.PostingMethod
          Case JobPostByMethod.JobGroup
            Return JobDetails.GroupDetails.WorkInProgressControl

          Case JobPostByMethod.CostCentre
            Return CostCentreDetails.WorkInProgressControl

          Case Else 'For Project posting or Stage Posting
            Return StageDetails.WorkInProgressControl
        End Select
      End Get
    End Property

    Public ReadOnly Property PurchasesControl() As GeneralLedger.AccountDetailInfo
      Get
        Select Case JobDetails.PostingMethod
          Case JobPostByMethod.JobGroup
            Return JobDetails.GroupDetails.PurchasesControl

          Case JobPostByMethod.CostCentre
            Return CostCentreDetails.PurchasesControl

          Case Else 'For Project posting or Stage Posting
            Return StageDetails.PurchasesControl
        End Select
      End Get
    End Property
    ''' <summary>
    ''' DoProcess derives the value of the stock arriving at Destination. The average unit cost
    ''' (Cost + LandedCost) / BaseQuantity is rounded to 4 places and passed to GetStockCost, and
    ''' the result is rounded to the currency decimals. Example: Cost 100, LandedCost 5 and
    ''' BaseQuantity 3 give 35.0000. A zero BaseQuantity makes the Decimal division throw
    ''' DivideByZeroException.
    ''' </summary>
    Public Overrides Sub DoProcess()
      MyBase.LoadProperty(_DestinationStockValueProperty, Decimal.Round( _
                                                      ProductDetails.GetStockCost(Me.Destination, _
                                                                                  Me.BaseQuantity, _
                                                                                  0, _
                                                                                  Decimal.Round((Me.Cost + Me.LandedCost) / Me.BaseQuantity, 4, MidpointRounding.AwayFromZero), _
                                                                                  TrackingCommon.GetSerialNumberIds(Me)), _
                                                      UserDefaultManager.GetManager.CM.Currency.Decimals, _
                                                      MidpointRounding.AwayFromZero))

      ' For diminishing-stock products, the same value is also recorded as the job accrual
      ' balance, keyed by this line's id and transaction type.
      If ProductDetails.IsDiminishingStock Then
        ProductDetails.SetJobAccrualBalance(Me.Id, Me.TransactionType, Me.DestinationStockValue)
      End If
    End Sub

    ''' <summary>
    ''' DoInsertUpdate calls this inside the connection scope, before the merge procedure runs.
    ''' </summary>
    Protected Overrides Sub OnBeforeInsertUpdate(ByVal isPosted As Boolean)
      'Update cost
      If Not CanWriteProperty(StockTransferLine._CostProperty.Name) Then
        ' When Cost is not user-editable (no destination, invalid product or standard costing), it
        ' is recomputed just before saving, so the stored cost follows the current unit cost.
        UpdateCost()
      End If
      If isPosted Then
        'MarkDirty should equals to markclean so that no unwanted update/insert is called.
        'This is done at object level because, at collection level, tracking should still be inserted/updated
        'as it might have been newly added before processing
        Using BypassPropertyChecks
          If Tracking IsNot Nothing Then Tracking.MarkAsDirty()
        End Using
      End If
      ' Runs on every save, posted or not, before the merge procedure and before UpdateChildren
      ' writes tracking in DoInsertUpdate.
      DeleteOldTrackingDetails(Me.Id)
    End Sub

    ''' <summary>
    ''' Exposes the protected base MarkDirty to other types in this assembly.
    ''' </summary>
    Friend Sub MarkDirty()
      MyBase.MarkDirty()
    End Sub

    Friend Overrides Sub AddJobLedgerPostings(ByVal output As System.Collections.Generic.List(Of Calvefen.Vision.Platform.Core.Transaction.IPostJCTransactionLine))
      ' Same parent requirement as InventoryPosting: the cast fails unless the root is a
      ' StockTransfer.
      Dim transfer As StockTransfer = CType(CType(Me.Parent, IStockTransferLineList).RootParent, StockTransfer)

      ' Records the product leaving the job, so Quantity and Charge are negated while Cost is
      ' passed as is. Example: Quantity 4 and Charge 200 post as -4 and -200. Quantity is used
      ' here, not BaseQuantity. The types are fixed to StockTransfer and JobCost and do not come
      ' from the line's own TransactionType.
      output.Add(JCPosting.NewProductCost(Me.Source, _
                                          JobLineType.IC, _
                                          Me.Product, _
                                          Me.Id, _
                                          Decimal.Negate(Me.Quantity), _
                                          0, _
                                          Me.Cost, _
                                          Decimal.Negate(Me.Charge), _
                                          Me.ProductDetails.Description, _
                                          transfer.TransactionNumber, _
                                          "", _
                                          transfer.TransactionDate, _
                                          TransactionType.StockTransfer, _
                                          Me.CostCentre, _
                                          Me.Stage, _
                                          Me.CostCategory, _
                                          Me.JobDetails.ProjectId, _
                                          0, _
                                          TransactionType.JobCost))
    End Sub

    ''' <summary>
    ''' Adds four automatic postings in two pairs. DestinationStockValue moves between the
    ''' cost-of-job and inventory controls, and Cost moves between the closing work-in-progress and
    ''' work-in-progress controls. In each pair the amount sits in opposite slots, so each pair
    ''' balances.
    ''' </summary>
    Friend Overrides Sub AddGeneralLedgerPostings(ByVal AutoPostings As AutoPostingList, ByVal Postings As System.Collections.Generic.List(Of Calvefen.Vision.Platform.Core.Transaction.IPostGLTransactionLine))
      Dim CostOfJobControlId As Integer = 0
      Dim InventoryControlId As Integer = 0
      ' Product-group posting takes both control accounts from the product's group. Otherwise both
      ' come from the destination location, not from the source job.
      If ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
        CostOfJobControlId = Me.ProductDetails.Group.CostOfJobControl.Id
        InventoryControlId = Me.ProductDetails.Group.InventoryControl.Id
      Else
        CostOfJobControlId = Me.DestinationLocationDetails.CostOfJobControl.Id
        InventoryControlId = Me.DestinationLocationDetails.InventoryControl.Id
      End If

      AutoPostings.Add(GLPosting.NewObject(CostOfJobControlId, _
                                           0, _
                                           Me.DestinationStockValue, _
                                           "AUTOPOSTING", _
                                           CType(Me.RootParent, StockTransfer).TransactionNumber, _
                                           "", _
                                           Me.RootParent.TransactionDate, _
                                           Me.TransactionType, _
                                           Me.JobDetails.ProjectId))

      AutoPostings.Add(GLPosting.NewObject(InventoryControlId, _
                                     Me.DestinationStockValue, _
                                     0, _
                                     "AUTOPOSTING", _
                                     CType(Me.RootParent, StockTransfer).TransactionNumber, _
                                     "", _
                                     Me.RootParent.TransactionDate, _
                                     Me.TransactionType, _
                                     Me.JobDetails.ProjectId))

      AutoPostings.Add(GLPosting.NewObject(Me.ClosingWorkInProgressControl.Id, _
                                           Me.Cost, _
                                           0, _
                                           "AUTOPOSTING", _
                                           CType(Me.RootParent, StockTransfer).TransactionNumber, _
                                           "", _
                                           Me.RootParent.TransactionDate, _
                                           Me.TransactionType, _
                                           Me.JobDetails.ProjectId))

      AutoPostings.Add(GLPosting.NewObject(Me.WorkInProgressControl.Id, _
                                           0, _
                                           Me.Cost, _
                                           "AUTOPOSTING", _
                                           CType(Me.RootParent, StockTransfer).TransactionNumber, _
                                           "", _
                                           Me.RootParent.TransactionDate, _
                                           Me.TransactionType, _
                                           Me.JobDetails.ProjectId))
    End Sub
    ''' <summary>
    ''' Refreshes OriginalUnitCost from the product's unit cost at the destination for BaseQuantity
    ''' and the tracked serial numbers, or uses 0 when the destination is invalid.
    ''' </summary>
    Protected Overrides Sub UpdateCost(Optional ByVal propertyName As String = "")

      Dim CostDecimals = UserDefaultManager.GetManager.CM.Currency.Decimals

      MyBase.LoadProperty(_OriginalUnitCostProperty, If(DestinationLocationDetails.IsValid = False, _
                                                        0, _
                                                        ProductDetails.GetUnitCost(Me.Destination, _
                                                                                   0, _
                                                                                   Me.BaseQuantity, _
                                                                                   Nothing, _
                                                                                   TrackingCommon.GetSerialNumberIds(Me))))

      'Only update cost automatically if being loaded from database or if it doesn't have a value or automatically populated
      If ((Me.RuleState And ValidationRuleState.OnFetch) = ValidationRuleState.OnFetch Or (Me.RuleState And ValidationRuleState.OnUpdate) = ValidationRuleState.OnUpdate) AndAlso Not CanWriteProperty(StockTransferLine._CostProperty.Name) OrElse Me.RuleState = ValidationRuleState.Unknown Then
        ' The condition reads as ((OnFetch or OnUpdate) AndAlso cost not writable) OrElse Unknown.
        ' A fetched average-costed line keeps its stored cost, a fetched standard-costed line is
        ' rebuilt, and any edit made under Unknown state is always rebuilt.
        MyBase.LoadProperty(_DestinationUnitCostProperty, Me.OriginalUnitCost)
        ' Example with two currency decimals: BaseQuantity 3 × unit cost 12.345 = 37.035, which
        ' rounds away from zero to 37.04.
        MyBase.LoadProperty(StockTransferLine._CostProperty, Decimal.Round(Me.BaseQuantity * Me.DestinationUnitCost, CostDecimals, MidpointRounding.AwayFromZero))
      End If
    End Sub

    ''' <summary>
    ''' A change to destination, product or unit of measure changes the cost basis. The cost is
    ''' recomputed first, and then the charge is re-derived by calling the rule directly with cost
    ''' rule arguments.
    ''' </summary>
    Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
      MyBase.PropertyHasChanged(propertyName)
      If propertyName.Equals(StockTransferLine._DestinationProperty.Name) OrElse propertyName.Equals(StockTransferLine._ProductProperty.Name) OrElse propertyName.Equals(StockTransferLine._UnitOfMeasureProperty.Name) Then
        UpdateCost()
        CostCategoryChanged(Me, New Csla.Validation.RuleArgs(StockTransferLine._CostProperty))
      End If
    End Sub

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName.Equals(StockTransferLine._CostProperty.Name) Then
        ' Cost becomes editable only once a destination is chosen, the product is valid and it is
        ' not standard-costed. UpdateCost, OnBeforeInsertUpdate and Child_Fetch overwrite cost
        ' only when this returns False.
        Return (Destination <> 0 AndAlso ProductDetails.IsValid AndAlso ProductDetails.CostingMethod <> InventoryCostingMethod.Standard)

      ElseIf propertyName.Equals(StockTransferLine._TrackingProperty.Name) Then
        ' Tracking can be edited only while the line is included in the stock transfer.
        Return IncludedInStockTransfer

      ElseIf propertyName.Equals(StockTransferLine._CostCentreProperty.Name) OrElse _
             propertyName.Equals(StockTransferLine._StageProperty.Name) OrElse _
             propertyName.Equals(StockTransferLine._CostCategoryProperty.Name) OrElse _
             propertyName.Equals(StockTransferLine._ChargeProperty.Name) Then

        ' The job analysis fields and charge are always writable, whatever the base class allows.
        Return True
      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If
    End Function

    Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
      MyBase.OnChildChanged(e)

      ' A change inside the tracking child is raised as a Tracking property change. Tracking rules
      ' then rerun, along with Quantity through the dependency added in AddBusinessRules.
      If TypeOf (e.ChildObject) Is TransactionLineTracking Then
        PropertyHasChanged(StockTransferLine._TrackingProperty.Name)
      End If
    End Sub
    ''' <summary>
    ''' Rule priorities order the work on a change. For example, on Quantity, ChangeQuantity
    ''' (priority 2) rebuilds Cost before CostCategoryChanged (priority 4) re-derives Charge from
    ''' that new cost.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      Me.ValidationRules.AddRule(Of J2LStockTransferLine)(AddressOf StockTransferLine.IsValidJob, StockTransferLine._SourceProperty)
      Me.ValidationRules.AddRule(Of J2LStockTransferLine)(AddressOf IsValidLocation, StockTransferLine._DestinationProperty)
      Me.ValidationRules.AddRule(Of J2LStockTransferLine)(AddressOf StopCostsValidated, StockTransferLine._SourceProperty, 1)
      Me.ValidationRules.AddRule(Of J2LStockTransferLine)(AddressOf ChangeQuantity, StockTransferLine._QuantityProperty, 2)
      Me.ValidationRules.AddRule(Of J2LStockTransferLine)(AddressOf ChangeCost, StockTransferLine._CostProperty, 2)
      Me.ValidationRules.AddRule(Of J2LStockTransferLine)(AddressOf ValidCostCentre, StockTransferLine._CostCentreProperty, 2)
      Me.ValidationRules.AddRule(Of J2LStockTransferLine)(AddressOf ValidStage, StockTransferLine._StageProperty, 2)
      Me.ValidationRules.AddRule(Of J2LStockTransferLine)(AddressOf CostCategoryChanged, StockTransferLine._CostCategoryProperty, 2)
      Me.ValidationRules.AddRule(Of J2LStockTransferLine)(AddressOf CostCategoryChanged, StockTransferLine._CostProperty, 2)
      Me.ValidationRules.AddRule(Of J2LStockTransferLine)(AddressOf StockTransferLine.IsRequired, StockTransferLine._CostCategoryProperty, 0)
      Me.ValidationRules.AddRule(Of J2LStockTransferLine)(AddressOf CostCategoryChanged, StockTransferLine._QuantityProperty, 4)
      Me.ValidationRules.AddRule(Of J2LStockTransferLine)(AddressOf CostCategoryChanged, StockTransferLine._SourceProperty, 2)
      Me.ValidationRules.AddRule(Of J2LStockTransferLine)(AddressOf StockTransferLine.ValidCostCategory, StockTransferLine._CostCategoryProperty, 2)

      'Add tracking rules
      Me.ValidationRules.AddTrackingRules(Of J2LStockTransferLine)(StockTransferLine._ProductProperty, StockTransferLine._SourceProperty, StockTransferLine._QuantityProperty, StockTransferLine._TrackingProperty)

      ' Dependencies rerun rules on related fields. A destination change rechecks quantity and
      ' source, a source (job) change rechecks cost centre and stage, and a tracking change
      ' rechecks quantity.
      Me.ValidationRules.AddDependentProperty(StockTransferLine._DestinationProperty, StockTransferLine._QuantityProperty)
      Me.ValidationRules.AddDependentProperty(StockTransferLine._DestinationProperty, StockTransferLine._SourceProperty)

      Me.ValidationRules.AddDependentProperty(StockTransferLine._SourceProperty, StockTransferLine._CostCentreProperty)
      Me.ValidationRules.AddDependentProperty(StockTransferLine._SourceProperty, StockTransferLine._StageProperty)

      Me.ValidationRules.AddDependentProperty(StockTransferLine._TrackingProperty, StockTransferLine._QuantityProperty)
    End Sub


    ''' <summary>
    ''' Checks the destination through LocationDetails and accepts everything once the transfer is
    ''' processed. Checks run in order and stop at the first failure: valid, active, not the
    ''' Elsewhere location, then listed for the product with job transactions allowed.
    ''' </summary>
    Protected Overloads Shared Function IsValidLocation(ByVal target As J2LStockTransferLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.Parent IsNot Nothing AndAlso CType(target.Parent, IStockTransferLineList).RootParent.IsProcessed Then Return True

      If target.LocationDetails.IsValid = False Then
        e.Description = "A valid Location must be selected"
        Return False

      ElseIf Not target.LocationDetails.Active Then
        e.Description = "Location must be active"
        Return False

      ElseIf target.LocationDetails.Id = ELSEWHERE_LOCATION Then
        'Location = Elsewhere.
        e.Description = "Elsewhere is not valid for this transaction type"
        Return False

      ElseIf Not (target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id.Equals(target.LocationDetails.Id) AndAlso obj.AllowJobs) = True) Then
        e.Description = "A valid location that allows job transactions from the product must be selected"
        Return False
      End If

      Return True
    End Function

    ''' <summary>
    ''' Adds up BaseQuantity over sibling lines with the same product whose Source equals the given
    ''' id. Returns 0 unless the parent is a StockTransferLineList.
    ''' </summary>
    Private Function GetStockUsedForLocation(ByVal ProductId As Integer, ByVal LocationId As Integer) As Decimal
      If Not TypeOf (Me.Parent) Is StockTransferLineList Then Return 0

      Return CType(Me.Parent, IQueryable(Of IStockTransferLine)) _
                            .Where(Function(obj) obj.Product = ProductId AndAlso obj.Source = LocationId) _
                            .Sum(Function(obj) obj.BaseQuantity)
    End Function

    ''' <summary>
    ''' Runs only for edits (Unknown rule state) on an unprocessed transfer. It rebuilds Cost from
    ''' the stored unit cost, for example 12.5 × BaseQuantity 4 = 50.00.
    ''' </summary>
    Private Shared Function ChangeQuantity(ByVal target As J2LStockTransferLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RuleState <> Validation.ValidationRuleState.Unknown Then Return True
      If target.Parent IsNot Nothing AndAlso CType(target.Parent, IStockTransferLineList).RootParent.IsProcessed Then Return True

      'if tracking changing, don't adjust cost as it'll be done on tracking change event.
      If target.TrackingIsChanging Then Return True

      target.LoadProperty(StockTransferLine._CostProperty, Decimal.Round(target.DestinationUnitCost * target.BaseQuantity, _
                                                                               UserDefaultManager.GetManager.CM.Currency.Decimals, _
                                                                               MidpointRounding.AwayFromZero))

      Return True
    End Function
    ''' <summary>
    ''' Works the other way from ChangeQuantity. A cost entered by the user is kept as the unit
    ''' cost, so later quantity changes scale from it instead of from the product's costing.
    ''' </summary>
    Private Shared Function ChangeCost(ByVal target As J2LStockTransferLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RuleState <> Validation.ValidationRuleState.Unknown Then Return True
      If target.Parent IsNot Nothing AndAlso CType(target.Parent, IStockTransferLineList).RootParent.IsProcessed Then Return True
      target.LoadProperty(_DestinationUnitCostProperty, target.UnitCost)
      Return True
    End Function

    ''' <summary>
    ''' Skipped without a root parent or once processed. A missing cost centre is an error when the
    ''' job has any cost centres or posts by cost centre. The suffix appears only when every one of
    ''' the job's cost centres is blocked, for example two blocked centres give "A cost centre is
    ''' required. All cost centres are blocked".
    ''' </summary>
    Public Shared Function ValidCostCentre(ByVal target As J2LStockTransferLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RootParent Is Nothing OrElse target.ParentProcessed Then Return True

      If target.CostCentre = 0 Then
        If target.JobDetails.CostCentres.Count <> 0 OrElse target.JobDetails.PostingMethod = JobPostByMethod.CostCentre Then
          e.Description = String.Format("A cost centre is required{0}", If(target.JobDetails.CostCentres.Count <= 0 OrElse target.JobDetails.CostCentres.Where(Function(o) o.Blocked = False).Any, "", ". All cost centres are blocked"))
          Return False
        End If
      End If

      If target.CostCentre <> 0 Then
        Dim costCentre As JobCostCentreDetailInfo = target.JobDetails.CostCentres.FirstOrDefault(Function(o) o.Id = target.CostCentre)

        If costCentre Is Nothing Then
          e.Description = "This cost centre cannot be used with this job"
          Return False
        ElseIf Not target.RootParent.AllowWriteAfterProcess AndAlso costCentre.Blocked Then
          e.Description = "This cost centre is blocked"
          Return False
        End If
      End If

      Return True
    End Function

    ''' <summary>
    ''' Mirrors ValidCostCentre for stages. A stage is required when the job has stages or posts by
    ''' stage, it must belong to the job, and a blocked stage is rejected unless the root allows
    ''' writing after processing.
    ''' </summary>
    Public Shared Function ValidStage(ByVal target As J2LStockTransferLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RootParent Is Nothing OrElse target.ParentProcessed Then Return True

      If target.Stage = 0 Then
        If target.JobDetails.Stages.Count <> 0 OrElse target.JobDetails.PostingMethod = JobPostByMethod.Stage Then
          e.Description = String.Format("A stage is required{0}", If(target.JobDetails.Stages.Count <= 0 OrElse target.JobDetails.Stages.Where(Function(o) o.Blocked = False).Any, "", ". All stages are blocked"))
          Return False
        End If
      End If

      If target.Stage <> 0 Then
        Dim stage As JobStageDetailInfo = target.JobDetails.Stages.FirstOrDefault(Function(o) o.Id = target.Stage)

        If stage Is Nothing Then
          e.Description = "This stage cannot be used with this job"
          Return False
        ElseIf Not target.RootParent.AllowWriteAfterProcess AndAlso stage.Blocked Then
          e.Description = "This stage is blocked"
          Return False
        End If
      End If

      Return True
    End Function

    ''' <summary>
    ''' Re-derives Charge from the cost category, job, base currency, transaction date, quantity,
    ''' Cost and the current unit charge (Charge / Quantity, rounded to 4 places). It is attached to
    ''' several properties, so charge follows each of those edits, but only under Unknown rule state
    ''' with a root parent.
    ''' </summary>
    Protected Shared Function CostCategoryChanged(ByVal target As J2LStockTransferLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
      If target.RuleState <> Validation.ValidationRuleState.Unknown OrElse target.RootParent Is Nothing Then Return True

      'Charge
      target.LoadProperty(StockTransferLine._ChargeProperty, JobDetailInfo.CalculateChargeAmount(target.CostCategoryDetails, target.JobDetails, Nothing, target.RootParent.BaseCurrencyDetails, target.RootParent.TransactionDate, target.BaseQuantity, Decimal.Round(DecimalExtensions.SafeDivide(target.Charge, target.Quantity), 4, MidpointRounding.AwayFromZero), target.Cost, target.ProductDetails, target.BaseQuantity))
      Return True
    End Function
#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' The factory methods go through the CSLA child data portal, which dispatches to the matching
    ''' Child_Create or Child_Fetch overload below.
    ''' </summary>
    Friend Shared Function NewObject() As J2LStockTransferLine
      Return DataPortal.CreateChild(Of J2LStockTransferLine)()
    End Function

    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As J2LStockTransferLine
      Return DataPortal.FetchChild(Of J2LStockTransferLine)(edr)
    End Function

    Protected Friend Shared Function NewObject(ByVal source As IStockTransferLine) As J2LStockTransferLine
      Return DataPortal.CreateChild(Of J2LStockTransferLine)(source)
    End Function


    ''' <summary>
    ''' A new blank line gets its next id, an empty destination, the job-to-location type and a
    ''' default cost category. Rules are then checked in OnFetch state.
    ''' </summary>
    Protected Overrides Sub Child_Create()
      MyBase.LoadProperty(_IdProperty, GetNextId())

      MyBase.LoadProperty(_DestinationProperty, 0)
      MyBase.LoadProperty(_TransferTypeProperty, TransferType.JobToLocation)
      SetDefaultCostCategory()
      CheckRules(ValidationRuleState.OnFetch)
    End Sub

    ''' <summary>
    ''' The transfer type, cleared source and destination, and default cost category are set before
    ''' the base creation runs with the given source line.
    ''' </summary>
    Private Overloads Sub Child_Create(ByVal source As IStockTransferLine)
      MyBase.LoadProperty(_TransferTypeProperty, TransferType.JobToLocation)
      MyBase.LoadProperty(_SourceProperty, 0)
      MyBase.LoadProperty(_DestinationProperty, 0)
      SetDefaultCostCategory()

      MyBase.Child_Create(source)
    End Sub

    ''' <summary>
    ''' Maps the stored columns onto the line: JobId becomes Source and ToLocation becomes
    ''' Destination.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
      With edr
        MyBase.LoadProperty(_TransferTypeProperty, TransferType.JobToLocation)

        MyBase.LoadProperty(_IdProperty, .GetInteger("TransferLineId"))
        MyBase.LoadProperty(_ProductProperty, .GetInteger("ProductId"))
        MyBase.LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))

        MyBase.LoadProperty(_SourceProperty, .GetInteger("JobId"))
        MyBase.LoadProperty(_DestinationProperty, .GetInteger("ToLocation"))

        MyBase.LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
        MyBase.LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
        MyBase.LoadProperty(_StageProperty, .GetInteger("StageId"))
        MyBase.LoadProperty(_ChargeProperty, .GetDecimal("Charge"))

        MyBase.LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))

        MyBase.LoadProperty(_CostProperty, .GetDecimal("Cost"))
        ' UnitCost is read only after the stored cost and quantity are loaded. The unit cost later
        ' used by ChangeQuantity therefore starts from the saved figures.
        MyBase.LoadProperty(_DestinationUnitCostProperty, UnitCost)
        MyBase.LoadProperty(_NotesProperty, .GetString("Notes"))
        MyBase.LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))

        CheckRules(ValidationRuleState.OnFetch)
      End With

      ' After rules run in OnFetch state, lines whose cost is not user-editable get their cost
      ' refreshed from the current unit cost.
      If CanWriteProperty(StockTransferLine._CostProperty.Name) = False Then
        UpdateCost()
      End If
    End Sub

    ''' <summary>
    ''' Deletes this line's row through a stored procedure keyed by the line id.
    ''' </summary>
    Protected Overrides Sub Child_DeleteSelf()
      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ic].[deleteTransferLine]"

          cmd.Parameters.AddWithValue("@TransferLineId", Me.Id)

          cmd.ExecuteNonQuery()
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Insert and update share one path, because the merge procedure handles both cases.
    ''' </summary>
    Private Overloads Sub Child_Insert(ByVal parent As StockTransfer, ByVal isPosted As Boolean)
      DoInsertUpdate(parent, isPosted)
    End Sub

    Private Overloads Sub Child_Update(ByVal parent As StockTransfer, ByVal isPosted As Boolean)
      DoInsertUpdate(parent, isPosted)
    End Sub

    ''' <summary>
    ''' Order of steps: pre-save adjustments, the merge, reading back the id, the child tracking
    ''' update, then the after-save hook, all within one company connection scope.
    ''' </summary>
    Private Sub DoInsertUpdate(ByVal parent As StockTransfer, ByVal isPosted As Boolean)

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        OnBeforeInsertUpdate(isPosted)
        Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ic].[mergeTransferLine]"

          ' InputOutput so that the procedure can return the stored id. It replaces the one from
          ' GetNextId at the read-back below.
          cmd.Parameters.AddWithValue("@TransferLineId", Me.Id).Direction = ParameterDirection.InputOutput
          cmd.Parameters.AddWithValue("@TransferId", parent.Id)
          cmd.Parameters.AddWithValue("@TransferTypeId", Me.TransferType)
          cmd.Parameters.AddWithValue("@ProductId", Me.Product)

          cmd.Parameters.AddWithValue("@UnitOfMeasureId", Me.UnitOfMeasure)
          cmd.Parameters.AddWithValue("@UnitOfMeasureFactor", UnitOfMeasureFactor)
          cmd.Parameters.AddWithValue("@ToLocation", Me.Destination)

          cmd.Parameters.AddWithValue("@JobId", Me.Source)
          cmd.Parameters.AddWithValue("@Charge", Me.Charge)
          cmd.Parameters.AddWithValue("@CostCategoryId", Me.CostCategory)
          ' Cost centre and stage are sent only when positive. Otherwise the parameter is left out
          ' entirely.
          If Me.CostCentre > 0 Then cmd.Parameters.AddWithValue("@CostCentreId", Me.CostCentre)
          If Me.Stage > 0 Then cmd.Parameters.AddWithValue("@StageId", Me.Stage)
          cmd.Parameters.AddWithValue("@Quantity", Me.Quantity)

          cmd.Parameters.AddWithValue("@Cost", Me.Cost)
          cmd.Parameters.AddWithValue("@LandedCost", Me.LandedCost)
          cmd.Parameters.AddWithValue("@Notes", Me.Notes)
          cmd.Parameters.AddWithValue("@LineNo", Me.LineNo)
          cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

          cmd.ExecuteNonQuery()

          ' Reloads the id before UpdateChildren, so the tracking children are saved against the
          ' stored line id.
          MyBase.LoadProperty(_IdProperty, Convert.ToInt32(cmd.Parameters("@TransferLineId").Value))
          'and tracking
          Me.FieldManager.UpdateChildren(Me, isPosted)
        End Using
        OnAfterInsertUpdate(isPosted)
      End Using
    End Sub
#End Region

#Region "IJobTransferLine Implementation"
    ''' <summary>
    ''' The source job, used by the account-control properties, the charge calculation and the
    ''' cost-centre and stage rules.
    ''' </summary>
    Public ReadOnly Property JobDetails() As JobDetailInfo Implements IJobTransferLine.JobDetails
      Get
        Return SourceJobDetails
      End Get
    End Property

    ''' <summary>
    ''' Shadows the base LocationDetails so that the interface, and IsValidLocation, see the
    ''' destination location.
    ''' </summary>
    Public Shadows ReadOnly Property LocationDetails() As LocationDetailInfo Implements IJobTransferLine.LocationDetails
      Get
        Return DestinationLocationDetails
      End Get
    End Property

    Public ReadOnly Property AllowedBaseCostCategories() As IEnumerable(Of BaseCostCategory) Implements IJobTransferLine.AllowedBaseCostCategories
      Get
        ' Only the Materials base cost category is allowed, and a new list is built on each read.
        Return New List(Of BaseCostCategory) From {BaseCostCategory.Materials}
      End Get
    End Property

#End Region

  End Class
End Namespace
