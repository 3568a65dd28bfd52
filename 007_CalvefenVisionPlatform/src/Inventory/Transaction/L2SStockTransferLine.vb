' Represents one line of a stock transfer that takes stock out of an inventory location (Source)
' and charges it to a service request (Destination). The line's cost is derived from the product's
' unit cost at the source. UpdateCost reruns when the source, product, unit of measure or quantity
' changes, on fetch, and before saving, unless the cost is user-editable. Validation rules check
' the source location, the service request and stock on hand, and they also recompute Cost,
' DestinationUnitCost and Charge as values change. On posting, the line yields an inventory
' movement, a service cost posting and two balanced general ledger pairs. It is persisted through
' merge and delete stored procedures.
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.GeneralLedger
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports System.Data.SqlClient
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Service

Namespace Inventory.Transaction

    ''' <summary>
    ''' Marked serializable because CSLA business objects are serialized when they travel through
    ''' the data portal.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class L2SStockTransferLine : Inherits StockTransferLine : Implements IServiceTransferLine

#Region "Fields"

        ''' <summary>
        ''' Per-unit cost that ChangeQuantity multiplies by BaseQuantity to rebuild Cost;
        ''' UpdateCost, ChangeCost and Child_Fetch set it.
        ''' </summary>
        Protected Shared ReadOnly _DestinationUnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(L2SStockTransferLine), New PropertyInfo(Of Decimal)("DestinationUnitCost"))
        ''' <summary>
        ''' Saved with the line and added to Charge in the service posting; SetLandedCost always
        ''' resets it to zero.
        ''' </summary>
        Protected Shared ReadOnly _LandedChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(L2SStockTransferLine), New PropertyInfo(Of Decimal)("LandedCharge"))

#End Region

#Region "Properties"

        ''' <summary>
        ''' Source holds a location id, resolved through the shared detail cache.
        ''' </summary>
        Public Overrides ReadOnly Property SourceLocationDetails As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Source)
            End Get
        End Property

        Public Overrides ReadOnly Property DestinationLocationDetails As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(0)
            End Get
        End Property

        ''' <summary>
        ''' Destination holds a service request id, not a location id, so it is resolved as a
        ''' service request.
        ''' </summary>
        Public ReadOnly Property DestinationServiceRequestDetails As ServiceRequestDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ServiceRequestDetailInfo)(Destination)
            End Get
        End Property

        Public ReadOnly Property ServiceRequestDetails As ServiceRequestDetailInfo Implements IServiceTransferLine.ServiceRequestDetails
            Get
                Return DestinationServiceRequestDetails
            End Get
        End Property

        ''' <summary>
        ''' Shadows the base LocationDetails so that the interface and IsValidLocation both see the
        ''' source location.
        ''' </summary>
        Public Shadows ReadOnly Property LocationDetails As LocationDetailInfo Implements IServiceTransferLine.LocationDetails
            Get
                Return SourceLocationDetails
            End Get
        End Property

        ''' <summary>
        ''' Builds a single inventory movement out of the source location at OriginalCost for
        ''' BaseQuantity. Parent must be an IStockTransferLineList whose root is a StockTransfer, or
        ''' the casts fail.
        ''' </summary>
        Public Overrides ReadOnly Property InventoryPosting As System.Collections.Generic.IEnumerable(Of IPostICTransactionLine)
            Get
                Dim autoPostings As New List(Of IPostICTransactionLine)
                Dim transfer As StockTransfer = CType(DirectCast(Parent, IStockTransferLineList).RootParent, StockTransfer)

                ' An empty transfer description falls back to "Inventory Transfer" for the posting
                ' text.
                Dim movement As IPostICTransactionLine = ICPosting.NewObject(Me.Product, Me.Source, 0D, Me.OriginalCost, Decimal.Zero, Me.OriginalCost, _
                                             Decimal.Zero, Me.BaseQuantity, If(String.IsNullOrEmpty(transfer.Description), "Inventory Transfer", transfer.Description), _
                                             transfer.TransactionNumber, String.Empty, transfer.TransactionDate, transfer.TransactionType, Me.Id, 0)

                autoPostings.Add(movement)

                Return autoPostings

            End Get
        End Property

        ''' <summary>
        ''' False because this line type only removes stock from inventory and never receives it.
        ''' </summary>
        Protected Overrides ReadOnly Property StockIn() As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property DestinationUnitCost As Decimal
            Get
                Return GetProperty(_DestinationUnitCostProperty)
            End Get
        End Property

        ''' <summary>
        ''' These account lookups follow the service request's service item to its service group, so
        ''' they need a resolvable service request.
        ''' </summary>
        Public ReadOnly Property ClosingWorkInProgressControl As AccountDetailInfo
            Get
                Return ServiceRequestDetails.ServiceItem.ServiceGroup.ClosingWorkInProgressControl
            End Get
        End Property

        Public ReadOnly Property WorkInProgressControl As AccountDetailInfo
            Get
                Return ServiceRequestDetails.ServiceItem.ServiceGroup.WorkInProgressControl
            End Get
        End Property

        Public ReadOnly Property PurchasesControl As AccountDetailInfo
            Get
                Return ServiceRequestDetails.ServiceItem.ServiceGroup.PurchasesControl
            End Get
        End Property

        ''' <summary>
        ''' True so the line takes part in landed cost allocation, which reaches it through
        ''' SetLandedCost.
        ''' </summary>
        Friend Overrides ReadOnly Property ApplyLandingCost() As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property LandedCharge As Decimal
            Get
                Return GetProperty(_LandedChargeProperty)
            End Get
        End Property
#End Region

#Region " Overrides "

        ''' <summary>
        ''' Refreshes OriginalUnitCost for every costing method except Serial; serial costs are
        ''' refreshed in OnBeforeInsertUpdate when posting. The cost is 0 when the source location
        ''' is invalid.
        ''' </summary>
        Public Overrides Sub DoProcess()
            If ProductDetails.CostingMethod <> InventoryCostingMethod.Serial Then
                LoadProperty(_OriginalUnitCostProperty, If(SourceLocationDetails.IsValid, ProductDetails.GetUnitCost(Source, Nothing, BaseQuantity, Nothing, TrackingCommon.GetSerialNumberIds(Me)), 0D))
            End If
        End Sub

        Protected Overrides Sub OnBeforeInsertUpdate(isPosted As Boolean)
            ' A derived cost (not user-editable) is recalculated so the saved value matches
            ' current unit costs.
            If Not CanWriteProperty(_CostProperty.Name) Then
                UpdateCost()
            End If

            If (isPosted) Then
                If ProductDetails.CostingMethod = InventoryCostingMethod.Serial Then
                    LoadProperty(_OriginalUnitCostProperty, If(SourceLocationDetails.IsValid, ProductDetails.GetUnitCost(Source, Nothing, BaseQuantity, Nothing, TrackingCommon.GetSerialNumberIds(Me)), 0D))
                End If

                ' Tracking is flagged dirty inside BypassPropertyChecks so that a posted line
                ' writes its tracking child without firing property rules.
                Using BypassPropertyChecks
                    If Tracking IsNot Nothing Then
                        Tracking.MarkAsDirty()
                    End If
                End Using
            End If
            ' Runs on every save, whether posted or not.
            DeleteOldTrackingDetails(Me.Id)
        End Sub

        ''' <summary>
        ''' Exposes the base MarkDirty at Friend scope so other types in the assembly can flag the
        ''' line for saving.
        ''' </summary>
        Friend Overloads Sub MarkDirty()
            MyBase.MarkDirty()
        End Sub

        ''' <summary>
        ''' Landed charge is cleared while landed cost is rounded to 4 places away from zero, e.g.
        ''' 1.23455 becomes 1.2346.
        ''' </summary>
        Friend Overrides Sub SetLandedCost(ByVal value As Decimal)
            SetProperty(_LandedChargeProperty, 0D)
            SetProperty(_LandedCost, Math.Round(value, 4, MidpointRounding.AwayFromZero))
        End Sub

        Friend Overrides Sub AddServiceLedgerPostings(ByVal output As System.Collections.Generic.List(Of Core.Transaction.IPostSVTransactionLine))
            Dim transfer As StockTransfer = CType(DirectCast(Parent, IStockTransferLineList).RootParent, StockTransfer)

            ' Cost and charge carry their landed parts, e.g. Cost 100 plus LandedCost 5 posts 105,
            ' and Charge 120 plus LandedCharge 0 posts 120.
            output.Add(SVPosting.NewProductCost(Destination, Me.Product, Id, Me.Quantity, Me.Cost + Me.LandedCost, Decimal.Zero, _
                                                Me.Charge + Me.LandedCharge, Me.ProductDetails.Description, transfer.TransactionNumber, String.Empty, _
                                                transfer.TransactionDate, TransactionType.StockTransfer, 0, 0, TransactionType.StockTransfer))

        End Sub

        ''' <summary>
        ''' Adds two balanced general ledger pairs: OriginalCost moves between the inventory and
        ''' cost-of-service controls, and Cost + LandedCost moves between the closing and open
        ''' work-in-progress controls of the service group.
        ''' </summary>
        Friend Overrides Sub AddGeneralLedgerPostings(AutoPostings As AutoPostingList, Postings As List(Of IPostGLTransactionLine))
            Dim stockCostOfServiceControlId As Integer = 0
            Dim stockInventoryControlId As Integer = 0
            Dim transfer As StockTransfer = CType(Me.RootParent, StockTransfer)

            ' With product-group posting the group's control accounts are used; otherwise the
            ' source location's accounts are used.
            If Me.ProductDetails.PostingMethod = InventoryPostByMethod.ProductGroup Then
                stockCostOfServiceControlId = Me.ProductDetails.Group.CostOfServiceControl.Id
                stockInventoryControlId = Me.ProductDetails.Group.InventoryControl.Id
            Else
                stockCostOfServiceControlId = Me.LocationDetails.CostOfServiceControl.Id
                stockInventoryControlId = Me.LocationDetails.InventoryControl.Id
            End If

            ' Each pair puts the same amount in opposite amount arguments, so each pair balances
            ' on its own.
            AutoPostings.Add(GLPosting.NewObject(stockCostOfServiceControlId, OriginalCost, 0, "AUTOPOSTING", transfer.TransactionNumber, String.Empty, Me.RootParent.TransactionDate, TransactionType, 0))
            AutoPostings.Add(GLPosting.NewObject(stockInventoryControlId, 0, OriginalCost, "AUTOPOSTING", transfer.TransactionNumber, String.Empty, Me.RootParent.TransactionDate, TransactionType, 0))

            ' Uses Cost + LandedCost, not OriginalCost, so a user-edited cost or landed cost
            ' changes work in progress but not the inventory credit.
            AutoPostings.Add(GLPosting.NewObject(ClosingWorkInProgressControl.Id, Decimal.Zero, Cost + LandedCost, "AUTOPOSTING", transfer.TransactionNumber, "", Me.RootParent.TransactionDate, TransactionType, 0))
            AutoPostings.Add(GLPosting.NewObject(WorkInProgressControl.Id, Cost + LandedCost, Decimal.Zero, "AUTOPOSTING", transfer.TransactionNumber, "", Me.RootParent.TransactionDate, TransactionType, 0))
        End Sub

        ''' <summary>
        ''' Recomputes the cost before any of the four cost-driving properties change;
        ''' PropertyHasChanged recomputes again afterwards with the new value.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanging(ByVal propertyName As String)
            MyBase.OnPropertyChanging(propertyName)

            If propertyName.Equals(_SourceProperty.Name) OrElse _
                propertyName.Equals(_ProductProperty.Name) OrElse _
                propertyName.Equals(_UnitOfMeasureProperty.Name) OrElse _
                propertyName.Equals(_QuantityProperty.Name) Then
                UpdateCost()
            End If
        End Sub

        ''' <summary>
        ''' UpdateCost is passed a parameter purely to 
        ''' match the overloaded signature
        ''' </summary>
        Protected Overrides Sub UpdateCost(Optional ByVal propertyName As String = "")
            ' Rounds to the company currency's decimals, e.g. BaseQuantity 3 × unit cost 1.3333 =
            ' 3.9999, which becomes 4.00 at 2 decimals. DestinationUnitCost is reset to the source
            ' unit cost, which discards any per-unit cost from a manual edit.
            Dim currencyDecimals As Integer = UserDefaultManager.GetManager.CM.Currency.Decimals
            LoadProperty(_OriginalUnitCostProperty, If(SourceLocationDetails.IsValid, ProductDetails.GetUnitCost(Source, Nothing, BaseQuantity, Nothing, TrackingCommon.GetSerialNumberIds(Me)), 0D))
            LoadProperty(_DestinationUnitCostProperty, OriginalUnitCost)
            LoadProperty(_CostProperty, Math.Round(BaseQuantity * OriginalUnitCost, currencyDecimals, MidpointRounding.AwayFromZero))
        End Sub

        ''' <summary>
        ''' Prices the line from the service request's item, customer and priority at the
        ''' transaction date, for the absolute quantity in base units. It does nothing while rules
        ''' run in a non-None state, when there is no root, or when the price is zero.
        ''' </summary>
        Protected Shared Function CalculateCharge(target As L2SStockTransferLine, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.None Then Return True

            If target.RootParent Is Nothing Then Return True

            If (target.ProductDetails.IsValid) Then
                Dim priceInfo As PricingEngine.PriceInfo = target.ProductDetails.GetSalesPrice(target.ServiceRequestDetails.ServiceItem, target.ServiceRequestDetails.Customer, target.ServiceRequestDetails.Priority, target.RootParent.TransactionDate, Math.Abs(target.Quantity) * target.UnitOfMeasureFactor, 0D, _
                                                                                               target.RootParent.Defaults.IC.SalesPricePrecision, target.RootParent.Defaults.DR.AlwaysUseSpecialPrices, 1D, 0)


                If priceInfo.ExclusiveUnitPrice = 0 Then Return True
                ' Worked example: unit price 10 with factor 2 gives 20, a 10% discount gives 18,
                ' and quantity 3 gives a Charge of 54.
                target.Charge = priceInfo.ExclusiveUnitPrice * target.UnitOfMeasureFactor
                target.Charge -= target.Charge * (priceInfo.DiscountPercentage / 100)
                target.Charge *= target.Quantity
            End If

            Return True
        End Function

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName.Equals(_CostProperty.Name) Then
                ' Cost is user-editable only once a service request is set and the product is
                ' valid and not standard-costed; otherwise it stays derived.
                Return (Destination <> 0) AndAlso (ProductDetails.IsValid) AndAlso (Not ProductDetails.CostingMethod = InventoryCostingMethod.Standard)
            ElseIf propertyName.Equals(_ChargeProperty.Name) Then
                Return True
            ElseIf propertyName.Equals(_TrackingProperty.Name) Then
                ' Tracking can be edited only while the line is included in the stock transfer.
                Return IncludedInStockTransfer
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            ' A change inside the tracking child is raised as a Tracking property change, so its
            ' rules and the dependent Quantity rules rerun.
            If TypeOf (e.ChildObject) Is TransactionLineTracking Then
                Me.PropertyHasChanged(_TrackingProperty.Name)
            End If
        End Sub

        ''' <summary>
        ''' Catches the same four properties as OnPropertyChanging, so the cost is current before
        ''' the base raises change notification and runs rules.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(propertyName As String)
            If propertyName.Equals(_SourceProperty.Name) OrElse _
                propertyName.Equals(_ProductProperty.Name) OrElse _
                propertyName.Equals(_UnitOfMeasureProperty.Name) OrElse _
                propertyName.Equals(_QuantityProperty.Name) Then
                UpdateCost()
            End If
            MyBase.PropertyHasChanged(propertyName)
        End Sub

        ''' <summary>
        ''' StopCostsValidated has priority 1 and the value-setting rules have priority 2; CSLA runs
        ''' lower priority values first.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of L2SStockTransferLine)(AddressOf IsValidLocation, _SourceProperty)
            ValidationRules.AddRule(Of L2SStockTransferLine)(AddressOf IsValidServiceRequest, _DestinationProperty)
            ValidationRules.AddRule(Of L2SStockTransferLine)(AddressOf ValidateStockOnHand, _QuantityProperty, 2)
            ValidationRules.AddRule(Of L2SStockTransferLine)(AddressOf StopCostsValidated, _DestinationProperty, 1)
            ' A change of Source rechecks the Quantity rules, so stock on hand is validated
            ' against the new location.
            ValidationRules.AddDependentProperty(_SourceProperty, _QuantityProperty)

            ValidationRules.AddRule(Of L2SStockTransferLine)(AddressOf ChangeQuantity, _QuantityProperty, 2)
            ValidationRules.AddRule(Of L2SStockTransferLine)(AddressOf ChangeCost, _CostProperty, 2)
            ' Charge is repriced whenever cost, quantity or unit of measure changes.
            ValidationRules.AddRule(Of L2SStockTransferLine)(AddressOf CalculateCharge, _CostProperty, 2)
            ValidationRules.AddRule(Of L2SStockTransferLine)(AddressOf CalculateCharge, _QuantityProperty, 2)
            ValidationRules.AddRule(Of L2SStockTransferLine)(AddressOf CalculateCharge, _UnitOfMeasureProperty, 2)
            ValidationRules.AddTrackingRules(Of L2SStockTransferLine)(_ProductProperty, _SourceProperty, _QuantityProperty, _TrackingProperty)

            ' A change of Destination rechecks Quantity and Source, and a change of Tracking
            ' rechecks Quantity.
            ValidationRules.AddDependentProperty(_DestinationProperty, _QuantityProperty)
            ValidationRules.AddDependentProperty(_DestinationProperty, _SourceProperty)
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityProperty)

        End Sub

        ''' <summary>
        ''' Checks the source location in a fixed order: it must exist, be active, not be the
        ''' Elsewhere location, and be one of the product's locations that allows service. The first
        ''' failure sets the message.
        ''' </summary>
        Protected Shared Function IsValidLocation(ByVal target As L2SStockTransferLine, ByVal e As RuleArgs) As Boolean

            'no validation rules if transfer has already been posted
            If (target.Parent IsNot Nothing AndAlso DirectCast(DirectCast(target.Parent, IStockTransferLineList).RootParent, IProcessable).IsProcessed) Then
                Return True
            End If

            If (Not target.LocationDetails.IsValid) Then
                e.Description = "A valid Location must be selected"
                Return False
            End If

            If (Not target.LocationDetails.Active) Then
                e.Description = "Location must be active"
                Return False
            End If

            If target.LocationDetails.Id = ELSEWHERE_LOCATION Then
                e.Description = "Elsewhere is not valid for this transaction type"
                Return False
            End If

            If (Not target.ProductDetails.ProductLocations.Any(Function(obj) (obj.Id.Equals(target.LocationDetails.Id) AndAlso obj.AllowService))) Then
                e.Description = "A valid location that allows service transactions from the product must be selected"
                Return False
            End If

            Return True
        End Function

        Private Shared Function ValidateStockOnHand(ByVal target As L2SStockTransferLine, ByVal e As RuleArgs) As Boolean
            If (target.RootParent Is Nothing) Then Return True

            ' Stock on hand is read before the guards, which means it is fetched even when the
            ' check is skipped.
            Dim stockOnHand As Decimal = target.ProductDetails.GetStockOnHand(target.Source)

            ' The check applies only to a valid, active, diminishing-stock product at a valid
            ' source location linked to that product.
            If (target.ProductDetails.IsValid AndAlso target.ProductDetails.Active AndAlso target.LocationDetails.IsValid AndAlso _
                (target.ProductDetails.ProductLocations.Any(Function(obj) obj.Id = target.Source))) AndAlso target.ProductDetails.IsDiminishingStock Then
                ' Checked when negative stock is not allowed, or when warnings on negative
                ' movement are turned on.
                If Not target.ProductDetails.AllowNegativeStock OrElse target.RootParent.Defaults.IC.WarnOnNegativeStockMovement Then
                    ' Subtracts the base quantity of every line in the list for the same product
                    ' and source, this one included. For example, 10 on hand and lines totalling
                    ' 12 gives -2 and the rule fails.
                    If target.BaseQuantity > 0 AndAlso (stockOnHand - target.GetStockUsedForLocation(target.Product, target.Source)) < 0 Then
                        ' Negative stock that is allowed only warns; otherwise it is an error. The
                        ' available figure is converted to the line's unit, e.g. 10 on hand at
                        ' factor 5 shows 2.00.
                        If target.ProductDetails.AllowNegativeStock AndAlso target.RootParent.Defaults.IC.WarnOnNegativeStockMovement Then
                            e.Severity = RuleSeverity.Warning
                            e.Description = String.Format("Stock will go into negative ({0:0.00##} available)", stockOnHand.SafeDivide(target.UnitOfMeasureFactor))
                        Else
                            e.Severity = RuleSeverity.Error
                            e.Description = String.Format("Stock will go into negative and is not allowed ({0:0.00##} available).", stockOnHand.SafeDivide(target.UnitOfMeasureFactor))
                        End If

                        Return False
                    End If
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Sums BaseQuantity over lines in the parent list that match product and location. Without
        ''' such a parent it returns Nothing, which is 0 for a Decimal.
        ''' </summary>
        Private Function GetStockUsedForLocation(ByVal ProductId As Integer, ByVal LocationId As Integer) As Decimal
            If (Not Me.Parent Is Nothing AndAlso TypeOf Me.Parent Is StockTransferLineList) Then
                Return (From obj As IStockTransferLine In CType(Me.Parent, IQueryable(Of IStockTransferLine)) _
                        Where obj.Product = ProductId AndAlso obj.Source = LocationId _
                        Select obj.BaseQuantity).Sum

            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Rebuilds Cost from DestinationUnitCost when the quantity changes, e.g. 2.5 × 4 = 10.00.
        ''' It is skipped while rules run in a non-None state, once the transfer is processed, or
        ''' while tracking is changing.
        ''' </summary>
        Private Shared Function ChangeQuantity(target As L2SStockTransferLine, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.None Then Return True
            If target.Parent IsNot Nothing AndAlso DirectCast(DirectCast(target.Parent, IStockTransferLineList).RootParent, IProcessable).IsProcessed Then Return True
            If target.TrackingIsChanging Then Return True

            target.LoadProperty(_CostProperty, Math.Round(target.DestinationUnitCost * target.BaseQuantity, UserDefaultManager.GetManager.CM.Currency.Decimals, MidpointRounding.AwayFromZero))
            Return True
        End Function

        ''' <summary>
        ''' After a cost change, DestinationUnitCost takes the base UnitCost so later quantity
        ''' changes keep the edited per-unit cost.
        ''' </summary>
        Private Shared Function ChangeCost(target As L2SStockTransferLine, e As RuleArgs) As Boolean
            If target.RuleState <> ValidationRuleState.None Then Return True
            If target.Parent IsNot Nothing AndAlso DirectCast(DirectCast(target.Parent, IStockTransferLineList).RootParent, IProcessable).IsProcessed Then Return True

            target.LoadProperty(_DestinationUnitCostProperty, target.UnitCost)
            Return True
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' These factories go through the CSLA child data portal, which invokes the matching
        ''' Child_Create or Child_Fetch overload.
        ''' </summary>
        Friend Overloads Shared Function NewObject() As L2SStockTransferLine
            Return DataPortal.CreateChild(Of L2SStockTransferLine)()
        End Function

        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As L2SStockTransferLine
            Return DataPortal.FetchChild(Of L2SStockTransferLine)(edr)
        End Function

        Protected Friend Overloads Shared Function NewObject(ByVal source As IStockTransferLine) As L2SStockTransferLine
            Return DataPortal.CreateChild(Of L2SStockTransferLine)(source)
        End Function

#Region "Data Access"

        ''' <summary>
        ''' Rules run in the OnFetch state, so ChangeQuantity, ChangeCost and CalculateCharge return
        ''' early and do not overwrite the defaults.
        ''' </summary>
        Protected Overrides Sub Child_Create()
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_TransferTypeProperty, TransferType.LocationToService)
            CheckRules(ValidationRuleState.OnFetch)
        End Sub

        ''' <summary>
        ''' After the base copies the other line, Source and Destination are reset to 0, so a
        ''' location and a service request must be chosen again.
        ''' </summary>
        Private Overloads Sub Child_Create(ByVal source As IStockTransferLine)
            MyBase.Child_Create(source)
            LoadProperty(_TransferTypeProperty, TransferType.LocationToService)
            LoadProperty(_DestinationProperty, 0)
            LoadProperty(_SourceProperty, 0)
        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_TransferTypeProperty, TransferType.LocationToService)
                LoadProperty(_IdProperty, .GetInteger("TransferLineId"))
                LoadProperty(_ProductProperty, .GetInteger("ProductId"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_SourceProperty, .GetInteger("FromLocation"))
                LoadProperty(_DestinationProperty, .GetInteger("ServiceRequestId"))
                LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_CostProperty, .GetDecimal("Cost"))
                ' Seeded from UnitCost after Cost is loaded, so a later quantity edit scales the
                ' stored cost and not a fresh source cost.
                LoadProperty(_DestinationUnitCostProperty, UnitCost)
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))
                ' Rules run in the OnFetch state so the value-setting rules leave the stored Cost
                ' and Charge alone. Cost is then recomputed only when it is derived.
                CheckRules(ValidationRuleState.OnFetch)
                If Not CanWriteProperty(_CostProperty.Name) Then
                    UpdateCost()
                End If
            End With

        End Sub

        ''' <summary>
        ''' Deletes the stored row by the line's Id through a stored procedure.
        ''' </summary>
        Protected Overrides Sub Child_DeleteSelf()
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[deleteTransferLine]"
                    cmd.Parameters.AddWithValue("@TransferLineId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate, because one merge procedure handles both.
        ''' </summary>
        Private Sub Child_Insert(ByVal parent As StockTransfer, ByVal isPosted As Boolean)
            DoInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_Update(ByVal parent As StockTransfer, ByVal isPosted As Boolean)
            DoInsertUpdate(parent, isPosted)
        End Sub

        ''' <summary>
        ''' Order matters: costs and tracking are prepared first, the merge writes the row, the Id
        ''' is read back, children are saved with that Id, and then OnAfterInsertUpdate runs.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal parent As StockTransfer, ByVal isPosted As Boolean)

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                OnBeforeInsertUpdate(isPosted)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[ic].[mergeTransferLine]"

                    ' InputOutput, so the procedure can return the stored id, which replaces the
                    ' client-side Id.
                    cmd.Parameters.AddWithValue("@TransferLineId", Id).Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@TransferId", parent.Id)
                    cmd.Parameters.AddWithValue("@TransferTypeId", Me.TransferType)
                    cmd.Parameters.AddWithValue("@ProductId", Me.Product)
                    cmd.Parameters.AddWithValue("@UnitOfMeasureId", Me.UnitOfMeasure)
                    cmd.Parameters.AddWithValue("@UnitOfMeasureFactor", Me.UnitOfMeasureFactor)
                    cmd.Parameters.AddWithValue("@FromLocation", Me.Source)
                    cmd.Parameters.AddWithValue("@ServiceRequestId", Me.Destination)
                    cmd.Parameters.AddWithValue("@Charge", Me.Charge)
                    cmd.Parameters.AddWithValue("@Quantity", Me.Quantity)
                    cmd.Parameters.AddWithValue("@Cost", Me.Cost)
                    cmd.Parameters.AddWithValue("@LandedCost", Me.LandedCost)
                    cmd.Parameters.AddWithValue("@LandedCharge", Me.LandedCharge)
                    cmd.Parameters.AddWithValue("@Notes", Me.Notes)
                    cmd.Parameters.AddWithValue("@LineNo", Me.LineNo)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")

                    cmd.ExecuteNonQuery()

                    ' The Id is loaded before the children are updated so they are saved against
                    ' the stored line id.
                    LoadProperty(_IdProperty, CInt(cmd.Parameters("@TransferLineId").Value))

                    'update child objects
                    FieldManager.UpdateChildren(Me, isPosted)
                End Using
                OnAfterInsertUpdate(isPosted)
            End Using

        End Sub

#End Region

#End Region

    End Class

End Namespace
