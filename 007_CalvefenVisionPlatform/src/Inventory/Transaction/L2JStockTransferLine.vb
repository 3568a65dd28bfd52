' Models one line of a stock transfer that moves product out of an inventory location and into a
' job, and keeps its cost, charge and landed figures in step as fields change. Edits to source,
' product, unit of measure or quantity reprice the line from the source location's unit cost.
' Validation rules then rescale cost, remember a per-unit cost and recalculate the charge from the
' cost category. When the transfer is processed and saved, the line recomputes its original cost
' where needed, writes itself through stored procedures, and supplies the inventory, job ledger
' and general ledger postings that take the stock out of the location and charge it to the job.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory.Transaction

  ''' <summary>
  ''' Represents the stock tansfer line for location to job.
  ''' </summary>
  <Serializable>
  Public NotInheritable Class L2JStockTransferLine
    Inherits StockTransferLine
    Implements IJobTransferLine


#Region " Constructor "

    Public Sub New()
    End Sub

#End Region

#Region " Properties / Methods "


    ''' <summary>
    ''' Property for the <see cref="SourceLocationDetails"/> property.
    ''' </summary>
    Public Overrides ReadOnly Property SourceLocationDetails() As LocationDetailInfo
      Get
        ' Source holds a location id on this line, so the source is resolved as a location.
        Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Source)
      End Get
    End Property

    ''' <summary>
    ''' Property for the <see cref="DestinationLocationDetails"/> property.
    ''' </summary>
    Public Overrides ReadOnly Property DestinationLocationDetails() As LocationDetailInfo
      Get
        ' Destination holds a job id on this line, so the location lookup uses the fixed key 0
        ' instead of Destination.
        Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(0)

      End Get
    End Property

    ''' <summary>
    ''' Property for the <see cref="DestinationJobDetails"/> property.
    ''' </summary>
    Public ReadOnly Property DestinationJobDetails() As JobDetailInfo
      Get
        ' The same Destination value that is not used for the location lookup is resolved here as
        ' a job.
        Return DetailInfoCache.GetCache.GetObject(Of JobDetailInfo)(Destination)

      End Get
    End Property

    ''' <summary>
    ''' Property for the <see cref="CostCategoryDetails"/> property.
    ''' </summary>
    Public ReadOnly Property CostCategoryDetails() As CostCategoryDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of CostCategoryDetailInfo)(CostCategory)

      End Get
    End Property

    ''' <summary>
    ''' Gets the job that receives the stock.
    ''' </summary>
    Public ReadOnly Property JobDetails() As JobDetailInfo Implements IJobTransferLine.JobDetails
      Get
        Return DestinationJobDetails
      End Get
    End Property

    ''' <summary>
    ''' Gets the location that the stock is taken from.
    ''' </summary>
    Public Overrides ReadOnly Property LocationDetails() As LocationDetailInfo Implements IJobTransferLine.LocationDetails
      Get
        Return SourceLocationDetails
      End Get
    End Property

    ''' <summary>
    ''' Gets the base cost categories that may be used on this line.
    ''' </summary>
    Public ReadOnly Property AllowedBaseCostCategories() As IEnumerable(Of BaseCostCategory) Implements IJobTransferLine.AllowedBaseCostCategories
      Get
        ' A new single-item list is built on each read, so Materials is the only base category
        ' this line offers.
        Return New List(Of BaseCostCategory) From {BaseCostCategory.Materials}
      End Get
    End Property

    ''' <summary>
    ''' Gets the logic to perform the inventory side postings for this transaction, eg. for decreasing or incresing the current stock in vision
    ''' </summary>
    ''' <returns>A list of postings to the InventoryPostingList</returns>
    Public Overrides ReadOnly Property InventoryPosting() As IEnumerable(Of IPostICTransactionLine)
      Get
        Dim postingList As New List(Of IPostICTransactionLine)
        ' Perform the posting
        Dim Parent As StockTransfer = CType(CType(Me.Parent, IStockTransferLineList).RootParent, StockTransfer)
        ' Posts a single movement against the source location only, for BaseQuantity at
        ' OriginalCost. The description falls back to "Inventory Transfer" when the parent
        ' transfer's description is null or empty.
        postingList.Add(ICPosting.NewObject(Me.Product, Me.Source, Nothing, Me.OriginalCost, Nothing, Me.OriginalCost, Nothing, BaseQuantity, If(String.IsNullOrEmpty(Parent.Description), "Inventory Transfer", Parent.Description), Parent.TransactionNumber, "", Parent.TransactionDate, Parent.TransactionType, Me.Id, 0))
        Return postingList

      End Get
    End Property

    ''' <summary>
    ''' Indicates this tansfer is stock in or stock out.
    ''' </summary>
    ''' <remarks>A location to job transfer is always stock out, so this property returns false.</remarks>
    Protected Overrides ReadOnly Property StockIn() As Boolean
      Get
        ' The base class uses this flag to tell the direction of the stock movement.
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Holds the per-unit cost that ChangeQuantity multiplies by BaseQuantity to rebuild Cost. It
    ''' is set by UpdateCost, by ChangeCost and on fetch.
    ''' </summary>
    Protected Shared ReadOnly _DestinationUnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(L2JStockTransferLine), New PropertyInfo(Of Decimal)("DestinationUnitCost"))
    Public ReadOnly Property DestinationUnitCost() As Decimal
      Get
        Return GetProperty(_DestinationUnitCostProperty)
      End Get
    End Property

    ''' <summary>
    ''' Gets the Closing Works In Progress Control Account for this transaction
    ''' </summary>
    ''' <returns>the Closing Works In Progress Control Account</returns>
    Public ReadOnly Property ClosingWorkInProgressControl() As AccountDetailInfo
      Get
        ' Which object supplies the account depends on the job's posting method: the job group,
        ' the cost centre, or the stage for any other method. The two properties below make the
        ' same choice.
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
    ''' Gets the Works In Progress Control Account for this transaction
    ''' </summary>
    ''' <returns>the Works In Progress Control Account</returns>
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
    ''' Gets the Purchases Control Account for this transaction
    ''' </summary>
    ''' <returns>the Purchases Control Account</returns>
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
    ''' Opts this line into landed-cost allocation, which reaches it through SetLandedCost.
    ''' </summary>
    Friend Overrides ReadOnly Property ApplyLandingCost() As Boolean
      Get
        Return True
      End Get

    End Property

#End Region

    ''' <summary>
    ''' Holds the extra charge caused by landed cost. SetLandedCost recalculates it, and it is added
    ''' to Charge in the job ledger posting.
    ''' </summary>
    Protected Shared ReadOnly _LandedChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(L2JStockTransferLine), New PropertyInfo(Of Decimal)("LandedCharge"))
    Public ReadOnly Property LandedCharge() As Decimal
      Get
        Return GetProperty(_LandedChargeProperty)
      End Get
    End Property

#Region " Methods "

    Public Overrides Sub DoProcess()

      ' Non-serial products are repriced from the source balance at processing time. Serial
      ' products are repriced instead in OnBeforeInsertUpdate when the save is posted.
      If Me.ProductDetails.CostingMethod <> InventoryCostingMethod.Serial Then
        'Update the original cost of the line from source inventory balance.
        LoadProperty(_OriginalUnitCostProperty, If(Me.SourceLocationDetails.IsValid, Me.ProductDetails.GetUnitCost(Me.Source, 0, Me.BaseQuantity, Nothing, TrackingCommon.GetSerialNumberIds(Me)), 0))
      End If

      'Update the diminishing stock balance
      If Me.ProductDetails.IsDiminishingStock Then
        ' Only diminishing-stock products keep a job accrual balance, keyed by this line's id and
        ' transaction type.
        Me.ProductDetails.SetJobAccrualBalance(Me.Id, Me.TransactionType, Me.DestinationStockValue)
      End If

    End Sub

    Protected Overrides Sub OnBeforeInsertUpdate(isPosted As Boolean)

      ' While Cost cannot be edited by the user, it is rebuilt from the source unit cost before
      ' each save, so a stale figure is never written.
      If Not Me.CanWriteProperty(_CostProperty.Name) Then
        Me.UpdateCost()
      End If

      If isPosted Then

        If Me.ProductDetails.CostingMethod = InventoryCostingMethod.Serial Then
          'Update the original cost of the line from source inventory balance.
          LoadProperty(_OriginalUnitCostProperty, If(Me.SourceLocationDetails.IsValid, Me.ProductDetails.GetUnitCost(Me.Source, 0, Me.BaseQuantity, Nothing, TrackingCommon.GetSerialNumberIds(Me)), 0))


        End If


        ' Marking tracking dirty while property checks are bypassed makes
        ' FieldManager.UpdateChildren in DoInsertUpdate save the tracking child on a posted save.
        Using BypassPropertyChecks
          If Tracking IsNot Nothing Then
            Tracking.MarkAsDirty()
          End If
        End Using

      End If

      ' Runs on every save, whether posted or not, before the merge command is built.
      Me.DeleteOldTrackingDetails(Me.Id)

    End Sub


    ''' <summary>
    ''' Widens the base MarkDirty to Friend access so other types in the assembly can flag the line.
    ''' </summary>
    Friend Shadows Sub MarkDirty()
      MyBase.MarkDirty()
    End Sub

    ''' <summary>
    ''' The landed charge is reset first, so a line whose charge has been changed by hand ends with
    ''' a landed charge of zero.
    ''' </summary>
    Friend Overrides Sub SetLandedCost(value As Decimal)
      'Clear
      SetProperty(_LandedChargeProperty, 0)
      ' The landed cost is kept to four decimals, rounded away from zero, so 1.23456 becomes
      ' 1.2346.
      SetProperty(_LandedCost, Math.Round(value, 4, MidpointRounding.AwayFromZero))


      ' Recalculates the charge from the cost category using the current cost. The landed charge
      ' is only applied when that result still equals Charge, meaning the charge was not
      ' overridden.
      If JobDetailInfo.CalculateChargeAmount(Me.CostCategoryDetails, Me.JobDetails, Nothing, Me.RootParent.BaseCurrencyDetails,
                                             Me.RootParent.TransactionDate,
                                             Me.BaseQuantity, Math.Round(Me.Charge.SafeDivide(Me.Quantity), 4, MidpointRounding.AwayFromZero),
                                             Me.Cost, Me.ProductDetails, Me.BaseQuantity) = Me.Charge Then
        ' The landed charge is the category charge on Cost plus LandedCost, less the existing
        ' Charge. For example, if the charge is 120 at a cost of 100 and becomes 126 at 105, the
        ' landed charge is 6.
        SetProperty(_LandedChargeProperty, JobDetailInfo.CalculateChargeAmount(Me.CostCategoryDetails, Me.JobDetails, Nothing, Me.RootParent.BaseCurrencyDetails,
                                                                               Me.RootParent.TransactionDate,
                                                                               Me.BaseQuantity, Math.Round((Me.Cost + Me.LandedCost).SafeDivide(Me.Quantity), 4, MidpointRounding.AwayFromZero),
                                                                               (Me.Cost + Me.LandedCost), Me.ProductDetails, Me.BaseQuantity) - Me.Charge)
      End If
    End Sub

    Friend Overrides Sub AddJobLedgerPostings(output As List(Of IPostJCTransactionLine))
      Dim parent As StockTransfer = CType(CType(Me.Parent, IStockTransferLineList).RootParent, StockTransfer)

      ' Sends one product-cost line to the destination job at the cost and charge including their
      ' landed parts, tagged with the line's cost centre, stage and cost category.
      output.Add(JCPosting.NewProductCost(Me.Destination, JobLineType.IC, Me.Product, Me.Id, Me.Quantity, Me.Cost + Me.LandedCost, Nothing, Me.Charge + Me.LandedCharge, Me.ProductDetails.Description, parent.TransactionNumber, "", parent.TransactionDate, TransactionType.StockTransfer, Me.CostCentre, Me.Stage, Me.CostCategory, Me.JobDetails.ProjectId, 0, TransactionType.JobCost))

    End Sub

    Friend Overrides Sub AddGeneralLedgerPostings(AutoPostings As AutoPostingList, Postings As List(Of IPostGLTransactionLine))

      Dim CostOfJobControl As Integer = 0
      Dim Inventory As Integer = 0

      ' Cost-of-job and inventory accounts come from the product group when the product posts by
      ' group, and otherwise from the source location.
      If Me.ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
        CostOfJobControl = Me.ProductDetails.Group.CostOfJobControl.Id
        Inventory = Me.ProductDetails.Group.InventoryControl.Id
      Else
        CostOfJobControl = Me.LocationDetails.CostOfJobControl.Id
        Inventory = Me.LocationDetails.InventoryControl.Id
      End If

      'Cost of job 
      AutoPostings.Add(GLPosting.NewObject(CostOfJobControl, Me.OriginalCost, 0, "AUTOPOSTING", CType(Me.RootParent, StockTransfer).TransactionNumber, "", Me.RootParent.TransactionDate, Me.TransactionType, Me.JobDetails.ProjectId))

      'Inventory
      AutoPostings.Add(GLPosting.NewObject(Inventory, 0, Me.OriginalCost, "AUTOPOSTING", CType(Me.RootParent, StockTransfer).TransactionNumber, "", Me.RootParent.TransactionDate, Me.TransactionType, Me.JobDetails.ProjectId))

      'WIPClosingControl
      AutoPostings.Add(GLPosting.NewObject(Me.ClosingWorkInProgressControl.Id, 0, Me.Cost + Me.LandedCost, "AUTOPOSTING", CType(Me.RootParent, StockTransfer).TransactionNumber, "", Me.RootParent.TransactionDate, Me.TransactionType, Me.JobDetails.ProjectId))

      'WIP
      AutoPostings.Add(GLPosting.NewObject(Me.WorkInProgressControl.Id, Me.Cost + Me.LandedCost, 0, "AUTOPOSTING", CType(Me.RootParent, StockTransfer).TransactionNumber, "", Me.RootParent.TransactionDate, Me.TransactionType, Me.JobDetails.ProjectId))

    End Sub
#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Updates the cost when the source, product, unit of measure or quantity is about to change.
    ''' </summary>
    ''' <param name="propertyName">the property that will have changed</param>
    Protected Overrides Sub OnPropertyChanging(ByVal propertyName As String)
      ' The same four properties also trigger UpdateCost in PropertyHasChanged, so the line is
      ' repriced both before and after the value changes.
      MyBase.OnPropertyChanging(propertyName)

      If propertyName.Equals(_SourceProperty.Name) OrElse propertyName.Equals(_ProductProperty.Name) OrElse
         propertyName.Equals(_UnitOfMeasureProperty.Name) OrElse propertyName.Equals(_QuantityProperty.Name) Then
        UpdateCost()
      End If
    End Sub

    Protected Overrides Sub UpdateCost(Optional propertyName As String = "")

      ' Cost is rounded to the user's currency decimal places.
      Dim DecimalPlace = UserDefaultManager.GetManager.CM.Currency.Decimals
      ' An invalid source location gives a unit cost of 0. Serial numbers on the line's tracking
      ' are passed in, so serial products are priced from their own units.
      LoadProperty(_OriginalUnitCostProperty, If(Me.SourceLocationDetails.IsValid, Me.ProductDetails.GetUnitCost(Me.Source, 0, Me.BaseQuantity, Nothing, TrackingCommon.GetSerialNumberIds(Me)), 0))
      ' Resetting the remembered per-unit cost here means a later quantity change rescales from
      ' the source cost, not from an earlier hand-edited cost.
      LoadProperty(_DestinationUnitCostProperty, Me.OriginalUnitCost)
      ' For example, a BaseQuantity of 3 at a unit cost of 12.345 with two decimal places gives
      ' 37.035, which rounds away from zero to 37.04.
      LoadProperty(_CostProperty, Math.Round(Me.BaseQuantity * Me.OriginalUnitCost, DecimalPlace, MidpointRounding.AwayFromZero))

    End Sub

    ''' <summary>
    ''' Determines if a property can be written.
    ''' </summary>
    ''' <param name="propertyName"></param>
    ''' <returns>True when it can write property, otherwise false.</returns>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

      If propertyName.Equals(_CostProperty.Name) Then
        ' Cost is editable only once a job is chosen and the product is valid and not
        ' standard-costed. Otherwise, saves and fetches reprice it through UpdateCost.
        Return (Me.Destination <> 0 AndAlso Me.ProductDetails.IsValid AndAlso Me.ProductDetails.CostingMethod <> InventoryCostingMethod.Standard)
      ElseIf propertyName.Equals(_CostCentreProperty.Name) OrElse (propertyName.Equals(_StageProperty.Name)) OrElse (propertyName.Equals(_CostCategoryProperty.Name)) OrElse (propertyName.Equals(_ChargeProperty.Name)) Then
        ' Cost centre, stage, cost category and charge can always be written, whatever the base
        ' class decides.
        Return True
      ElseIf propertyName.Equals(_TrackingProperty.Name) Then
        ' Tracking can be edited only while the line is included in the stock transfer.
        Return Me.IncludedInStockTransfer
      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If

    End Function


    Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
      MyBase.OnChildChanged(e)

      ' Edits inside the tracking child are surfaced as a change to the Tracking property, which
      ' runs its rules and the Quantity rules that depend on it.
      If TypeOf (e.ChildObject) Is TransactionLineTracking Then
        Me.PropertyHasChanged(_TrackingProperty.Name)
      End If
    End Sub

    ''' <summary>
    ''' Updates the Values when a property changes.
    ''' </summary>
    ''' <param name="propertyName">The property that changes</param>
    Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)

      ' Repricing runs before the base notification, so rules triggered by the change see the new
      ' cost.
      If propertyName.Equals(_SourceProperty.Name) OrElse propertyName.Equals(_ProductProperty.Name) OrElse
         propertyName.Equals(_UnitOfMeasureProperty.Name) OrElse propertyName.Equals(_QuantityProperty.Name) Then
        Me.UpdateCost()
      End If

      MyBase.PropertyHasChanged(propertyName)

    End Sub

    Protected Overrides Sub AddBusinessRules()

      ' Priority numbers order the rules on the same property, lowest first, so IsRequired on cost
      ' category runs before the rules that recalculate charges.
      MyBase.AddBusinessRules()

      'Source
      ValidationRules.AddRule(Of L2JStockTransferLine)(AddressOf IsValidLocation, _SourceProperty)

      'Destination
      ValidationRules.AddRule(Of L2JStockTransferLine)(AddressOf IsValidJob, _DestinationProperty)

      'Quantity
      ValidationRules.AddRule(Of L2JStockTransferLine)(AddressOf ValidateStockOnHand, _QuantityProperty, 2)
      ' Runs at priority 1 on Destination, before the priority-2 rules.
      ValidationRules.AddRule(Of L2JStockTransferLine)(AddressOf StopCostsValidated, _DestinationProperty, 1)

      ' Next add a dependant property...
      ValidationRules.AddDependentProperty(_SourceProperty, _QuantityProperty)
      ' ChangeQuantity and ChangeCost form a pair. A cost edit records its per-unit cost, and a
      ' quantity edit then rescales Cost at that remembered unit cost.
      ValidationRules.AddRule(Of L2JStockTransferLine)(AddressOf ChangeQuantity, _QuantityProperty, 2)
      ValidationRules.AddRule(Of L2JStockTransferLine)(AddressOf ChangeCost, _CostProperty, 2)

      'Cost Centre
      ValidationRules.AddRule(Of L2JStockTransferLine)(AddressOf ValidCostCentre, _CostCentreProperty, 2)

      'Stage
      ValidationRules.AddRule(Of L2JStockTransferLine)(AddressOf ValidStage, _StageProperty, 2)

      'Cost Category - done
      ValidationRules.AddRule(Of L2JStockTransferLine)(AddressOf CostCategoryChanged, _CostCategoryProperty, 2)
      ' The charge is recalculated when Cost changes, and also at priority 4 when Quantity
      ' changes, which is after ChangeQuantity has rebuilt Cost.
      ValidationRules.AddRule(Of L2JStockTransferLine)(AddressOf CostCategoryChanged, _CostProperty, 2)
      ValidationRules.AddRule(Of L2JStockTransferLine)(AddressOf IsRequired, _CostCategoryProperty, 0)
      ValidationRules.AddRule(Of L2JStockTransferLine)(AddressOf CostCategoryChanged, _QuantityProperty, 4)
      ValidationRules.AddRule(Of L2JStockTransferLine)(AddressOf ValidCostCategory, _CostCategoryProperty, 2)

      ' Tracking rules are attached to the product, source, quantity and tracking properties
      ' together.
      ValidationRules.AddTrackingRules(Of L2JStockTransferLine)(_ProductProperty, _SourceProperty, _QuantityProperty, _TrackingProperty)

      ' Changing the job re-runs the quantity, source, cost centre and stage rules, because each
      ' of them checks something against the job.
      ValidationRules.AddDependentProperty(_DestinationProperty, _QuantityProperty)
      ValidationRules.AddDependentProperty(_DestinationProperty, _SourceProperty)
      ValidationRules.AddDependentProperty(_DestinationProperty, _CostCentreProperty)
      ValidationRules.AddDependentProperty(_DestinationProperty, _StageProperty)
      ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityProperty)
    End Sub

    Protected Shared Function IsValidLocation(target As L2JStockTransferLine, e As RuleArgs) As Boolean

      ' Once the parent transfer is processed, the location is no longer checked.
      If target.Parent IsNot Nothing AndAlso CType(CType(target.Parent, IStockTransferLineList).RootParent, IProcessable).IsProcessed Then
        Return True
      End If

      If Not target.LocationDetails.IsValid Then
        e.Description = "A valid Location must be selected"
        Return False
      ElseIf Not target.LocationDetails.Active Then
        e.Description = "Location must be active"
        Return False
      ElseIf target.LocationDetails.Id = ELSEWHERE_LOCATION Then
        e.Description = "Elsewhere is not valid for this transaction type"
        Return False
      ElseIf Not target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id.Equals(target.LocationDetails.Id) AndAlso obj.AllowJobs) Then
        e.Description = "A valid location that allows job transactions from the product must be selected"
        Return False

      End If

      Return True

    End Function

    Private Shared Function ValidateStockOnHand(target As L2JStockTransferLine, e As RuleArgs) As Boolean

      ' Lines not yet attached to a transaction skip the stock check.
      If target.RootParent Is Nothing Then
        Return True
      End If

      ' This reads the stock on hand at the source location in base units.
      Dim stock As Decimal = target.ProductDetails.GetStockOnHand(target.Source)

      If target.ProductDetails.IsValid AndAlso target.ProductDetails.Active AndAlso
      target.LocationDetails.IsValid AndAlso target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Source) Then
        If target.ProductDetails.IsDiminishingStock Then
          ' Only diminishing-stock products are checked, and only when negative stock is forbidden
          ' or the company warns on negative movements.
          If Not target.ProductDetails.AllowNegativeStock OrElse target.RootParent.Defaults.IC.WarnOnNegativeStockMovement Then
            ' The line's own quantity is included in the sum of all lines for this product and
            ' source. For example, with stock of 10 and two lines of 6 and 5, the result is -1 and
            ' the rule fails.
            If target.BaseQuantity > 0 AndAlso stock - target.GetStockUsedForLocation(target.Product, target.Source) < 0 Then

              'Update Severity

              If target.ProductDetails.AllowNegativeStock AndAlso target.RootParent.Defaults.IC.WarnOnNegativeStockMovement Then
                ' When negative stock is allowed but warnings are on, the result is a warning
                ' instead of an error. The available figure is shown in the line's unit, so stock
                ' of 10 with a factor of 4 shows as 2.50.
                e.Severity = RuleSeverity.Warning
                e.Description = String.Format("Stock will go into negative ({0:0.00##} available)", stock.SafeDivide(target.UnitOfMeasureFactor))
              Else
                e.Severity = RuleSeverity.Error
                e.Description = String.Format("Stock will go into negative and is not allowed ({0:0.00##} available).", stock.SafeDivide(target.UnitOfMeasureFactor))
              End If

              Return False

            End If
          End If
        End If
      End If

      Return True

    End Function

    Private Function GetStockUsedForLocation(ProductId As Integer, LocationId As Integer) As Decimal

      ' Outside a StockTransferLineList there are no sibling lines, so nothing extra is counted as
      ' used.
      If Not TypeOf Me.Parent Is StockTransferLineList Then
        Return 0
      End If

      Return CType(Me.Parent, IQueryable(Of IStockTransferLine)).Where(Function(obj) obj.Product = ProductId AndAlso obj.Source = LocationId).Sum(Function(obj) obj.BaseQuantity)

    End Function

    Private Shared Function ChangeQuantity(target As L2JStockTransferLine, e As RuleArgs) As Boolean

      ' The value-setting rules act only when rules are checked on demand, so the OnFetch check
      ' during create and fetch leaves loaded values alone.
      If target.RuleState <> ValidationRuleState.OnDemand Then
        Return True
      ElseIf target.Parent IsNot Nothing AndAlso CType(CType(target.Parent, IStockTransferLineList).RootParent, IProcessable).IsProcessed Then
        Return True
      ElseIf target.TrackingIsChanging Then
        Return True
      End If

      ' For example, a DestinationUnitCost of 4.5 and a BaseQuantity of 3 give a Cost of 13.50.
      target.LoadProperty(_CostProperty, Math.Round(target.DestinationUnitCost * target.BaseQuantity, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
      Return True

    End Function

    Private Shared Function ChangeCost(target As L2JStockTransferLine, e As RuleArgs) As Boolean

      If target.RuleState <> ValidationRuleState.OnDemand Then
        Return True
      ElseIf target.Parent IsNot Nothing AndAlso CType(CType(target.Parent, IStockTransferLineList).RootParent, IProcessable).IsProcessed Then
        Return True
      End If

      ' The per-unit cost of the cost just entered is stored for the next quantity change.
      target.LoadProperty(_DestinationUnitCostProperty, target.UnitCost)

      Return True

    End Function

    Public Shared Function ValidCostCentre(target As L2JStockTransferLine, e As RuleArgs) As Boolean

      ' With no root transaction, or once the parent is processed, the cost centre is not checked.
      If target.RootParent Is Nothing OrElse target.ParentProcessed Then
        Return True
      End If

      If target.CostCentre = 0 Then
        ' A cost centre is required when the job has any cost centres or posts by cost centre. The
        ' message adds "All cost centres are blocked" only when the job has cost centres and none
        ' of them is unblocked.
        If target.DestinationJobDetails.CostCentres.Count <> 0 OrElse target.DestinationJobDetails.PostingMethod = JobPostByMethod.CostCentre Then
          e.Description = String.Format("A cost centre is required{0}", If(target.JobDetails.CostCentres.Count <= 0 OrElse target.JobDetails.CostCentres.Where(Function(o) Not o.Blocked).Any, "", ". All cost centres are blocked"))
          Return False
        End If
      ElseIf target.CostCentre <> 0 Then
        Dim objCostCentre As JobCostCentreDetailInfo = (target.DestinationJobDetails.CostCentres.FirstOrDefault(Function(o) o.Id = target.CostCentre))

        If objCostCentre Is Nothing Then
          e.Description = "This cost centre cannot be used with this job"
          Return False
        ElseIf Not target.RootParent.AllowWriteAfterProcess AndAlso objCostCentre.Blocked Then
          e.Description = "This cost centre is blocked"
          Return False
        End If

      End If
      Return True

    End Function

    Public Shared Function ValidStage(target As L2JStockTransferLine, e As RuleArgs) As Boolean

      If target.RootParent Is Nothing OrElse target.ParentProcessed Then
        Return True
      End If

      If target.Stage = 0 Then
        ' A stage is required when the job has any stages or posts by stage. The suffix about all
        ' stages being blocked follows the same test as for cost centres.
        If target.DestinationJobDetails.Stages.Count <> 0 OrElse target.DestinationJobDetails.PostingMethod = JobPostByMethod.Stage Then
          e.Description = String.Format("A stage is required{0}", If(target.JobDetails.Stages.Count <= 0 OrElse target.JobDetails.Stages.Where(Function(o) Not o.Blocked).Any, "", ". All stages are blocked"))
          Return False
        End If
      ElseIf target.Stage <> 0 Then
        Dim objStage As JobStageDetailInfo = (target.DestinationJobDetails.Stages.FirstOrDefault(Function(o) o.Id = target.Stage))
        If objStage Is Nothing Then
          e.Description = "This stage cannot be used with this job"
          Return False
        ElseIf Not target.RootParent.AllowWriteAfterProcess AndAlso objStage.Blocked Then
          e.Description = "This stage is blocked"
          Return False
        End If
      End If
      Return True

    End Function

    Protected Shared Function CostCategoryChanged(target As L2JStockTransferLine, e As RuleArgs) As Boolean
      If (target.RuleState <> ValidationRuleState.OnDemand) OrElse (target.RootParent Is Nothing) Then
        Return True
      End If

      ' The charge is rebuilt from the cost category, job and currency at the transaction date.
      ' The current Charge divided by Quantity is passed in as a unit charge rounded to four
      ' decimals.
      target.LoadProperty(_ChargeProperty,
                          JobDetailInfo.CalculateChargeAmount(target.CostCategoryDetails, target.JobDetails, Nothing, target.RootParent.BaseCurrencyDetails,
                                                              target.RootParent.TransactionDate,
                                                              target.BaseQuantity, Math.Round(target.Charge.SafeDivide(target.Quantity), 4, MidpointRounding.AwayFromZero),
                                                              target.Cost, target.ProductDetails, target.BaseQuantity))
      Return True
    End Function

#End Region

#Region " Factory "

    ''' <summary>
    ''' Factory method. Creates a new L2JStockTransferLine object.
    ''' </summary>
    Friend Overloads Shared Function NewObject() As L2JStockTransferLine

      ' Runs the parameterless Child_Create through the data portal.
      Return DataPortal.CreateChild(Of L2JStockTransferLine)()

    End Function

    ''' <summary>
    ''' Factory method. Loads an existing L2JStockTransferLine object.
    ''' </summary>
    Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As L2JStockTransferLine

      ' Runs Child_Fetch on the supplied reader through the data portal.
      Return DataPortal.FetchChild(Of L2JStockTransferLine)(edr)

    End Function

    ''' <summary>
    ''' Factory method. Creates a new L2JStockTransferLine object.
    ''' </summary>
    ''' <returns>A reference to the newly created object.</returns>
    Protected Friend Overloads Shared Function NewObject(ByVal source As IStockTransferLine) As L2JStockTransferLine

      ' Runs Child_Create(source) to create a line based on another line.
      Return DataPortal.CreateChild(Of L2JStockTransferLine)(source)

    End Function
#End Region

#Region "Creation and Retreival"

    Protected Overrides Sub Child_Create()

      ' The new line takes a fresh id from GetNextId before it is saved. DoInsertUpdate later
      ' replaces it with the id returned by the database.
      MyBase.LoadProperty(_IdProperty, GetNextId)
      MyBase.LoadProperty(_TransferTypeProperty, TransferType.LocationToJob)
      Me.SetDefaultCostCategory()
      ' Because the rules are checked in OnFetch state, the cost and charge rules that set values
      ' return early during creation.
      Me.CheckRules(ValidationRuleState.OnFetch)

    End Sub

    Private Overloads Sub Child_Create(ByVal source As IStockTransferLine)
      MyBase.Child_Create(source)

      MyBase.LoadProperty(_TransferTypeProperty, TransferType.LocationToJob)

      'Load the previous transaction's location/product
      MyBase.LoadProperty(_DestinationProperty, 0)
      MyBase.LoadProperty(_SourceProperty, 0)
      Me.SetDefaultCostCategory()
    End Sub


#End Region

#Region "Child"

#Region "Child"

    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

      With edr
        MyBase.LoadProperty(_TransferTypeProperty, TransferType.LocationToJob)
        MyBase.LoadProperty(_IdProperty, .GetInteger("TransferLineId"))
        MyBase.LoadProperty(_ProductProperty, .GetInteger("ProductId"))
        MyBase.LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
        MyBase.LoadProperty(_SourceProperty, .GetInteger("FromLocation"))
        MyBase.LoadProperty(_DestinationProperty, .GetInteger("JobId"))
        MyBase.LoadProperty(_CostCategoryProperty, .GetInteger("CostCategoryId"))
        MyBase.LoadProperty(_CostCentreProperty, .GetInteger("CostCentreId"))
        MyBase.LoadProperty(_StageProperty, .GetInteger("StageId"))
        MyBase.LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
        MyBase.LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
        MyBase.LoadProperty(_CostProperty, .GetDecimal("Cost"))
        ' DestinationUnitCost is taken from UnitCost after Quantity and Cost have been loaded.
        MyBase.LoadProperty(_DestinationUnitCostProperty, UnitCost)
        MyBase.LoadProperty(_NotesProperty, .GetString("Notes"))
        MyBase.LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))
        Me.CheckRules(ValidationRuleState.OnFetch)

        ' After the rules are checked, a line whose cost cannot be edited is repriced from the
        ' current source unit cost instead of keeping the stored Cost.
        If Me.CanWriteProperty(_CostProperty.Name) = False Then
          Me.UpdateCost()
        End If

      End With

    End Sub

    Protected Overrides Sub Child_DeleteSelf()

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ic].[deleteTransferLine]"
          ' The row is removed through a stored procedure, keyed only by the line id.
          cmd.Parameters.AddWithValue("@TransferLineId", Me.Id)
          cmd.ExecuteNonQuery()
        End Using
      End Using

    End Sub

    ''' <summary>
    ''' Inserts a new <see cref="L2JStockTransferLine"/> object in the database.
    ''' </summary>
    ''' <param name="parent">The parent <see cref="StockTransfer"/>.</param>

    Private Sub Child_Insert(ByVal parent As StockTransfer, ByVal isPosted As Boolean)
      ' Inserts and updates share one merge path.
      DoInsertUpdate(parent, isPosted)
    End Sub

    ''' <summary>
    ''' Updates in the database all changes made to the <see cref="L2JStockTransferLine"/> object.
    ''' </summary>
    ''' <param name="parent">The parent <see cref="StockTransfer"/>.</param>

    Private Sub Child_Update(ByVal parent As StockTransfer, ByVal isPosted As Boolean)
      DoInsertUpdate(parent, isPosted)
    End Sub


    Private Sub DoInsertUpdate(parent As StockTransfer, ByVal isPosted As Boolean)

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        ' Costs and tracking are prepared before the parameters are read, so the merge writes the
        ' recomputed values.
        Me.OnBeforeInsertUpdate(isPosted)

        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[ic].[mergeTransferLine]"
          ' The id goes in and comes back out, so a newly inserted line picks up the id assigned
          ' by the database.
          cmd.Parameters.AddWithValue("@TransferLineId", Me.Id).Direction = ParameterDirection.InputOutput
          cmd.Parameters.AddWithValue("@TransferId", parent.Id)
          cmd.Parameters.AddWithValue("@TransferTypeId", Me.TransferType)
          cmd.Parameters.AddWithValue("@ProductId", Me.Product)
          cmd.Parameters.AddWithValue("@UnitOfMeasureId", Me.UnitOfMeasure)
          cmd.Parameters.AddWithValue("@UnitOfMeasureFactor", Me.UnitOfMeasureFactor)
          cmd.Parameters.AddWithValue("@FromLocation", Me.Source)
          cmd.Parameters.AddWithValue("@JobId", Me.Destination)
          cmd.Parameters.AddWithValue("@Charge", Me.Charge)
          cmd.Parameters.AddWithValue("@CostCategoryId", Me.CostCategory)
          ' Cost centre and stage are sent only when positive. When they are zero, the parameter
          ' is left off the command.
          If CostCentre > 0 Then
            cmd.Parameters.AddWithValue("@CostCentreId", Me.CostCentre)
          End If
          If Stage > 0 Then
            cmd.Parameters.AddWithValue("@StageId", Me.Stage)
          End If
          cmd.Parameters.AddWithValue("@Quantity", Me.Quantity)
          cmd.Parameters.AddWithValue("@Cost", Me.Cost)
          cmd.Parameters.AddWithValue("@LandedCost", Me.LandedCost)
          cmd.Parameters.AddWithValue("@LandedCharge", Me.LandedCharge)
          cmd.Parameters.AddWithValue("@Notes", Me.Notes)
          cmd.Parameters.AddWithValue("@LineNo", Me.LineNo)

          cmd.Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
          cmd.ExecuteNonQuery()
          ' The returned id is loaded before the children are updated, so tracking is saved
          ' against the stored line id.
          LoadProperty(_IdProperty, Convert.ToInt32(cmd.Parameters("@TransferLineId").Value))

          FieldManager.UpdateChildren(Me, isPosted)


        End Using

        ' Runs after the command and the child updates, while the connection manager is still
        ' open.
        Me.OnAfterInsertUpdate(isPosted)

      End Using

    End Sub

#End Region

#End Region
  End Class

End Namespace
