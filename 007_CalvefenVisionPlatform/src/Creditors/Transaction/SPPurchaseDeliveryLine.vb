Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Data.DTO
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Core.Data.DataProvider
Imports Calvefen.Vision.Platform.Core.Collections
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions
Imports System.ComponentModel

Namespace Creditors.Transaction

    ''' <summary>
    ''' A purchase delivery line whose Account holds a structured product id and Account2 a product
    ''' id, as loaded in Child_Fetch. On processing it works out the stock value, last cost and
    ''' invoice adjustment quantity, then writes them back with a stored procedure. Through
    ''' ITrackingTransactionLine it supplies the serial and lot tracking data for the delivered
    ''' stock.
    ''' </summary>
    <Serializable()> Public NotInheritable Class SPPurchaseDeliveryLine
        Inherits PurchaseDeliveryLine
        Implements IStructuredProductDetail, ITrackingTransactionLine

#Region " Class Variables "

        ''' <summary>
        ''' Backing field for TrackingIsChanging, which is reachable only through the tracking
        ''' interface; it starts as False and is set and read by the tracking side.
        ''' </summary>
        Private _TrackingIsChanging As Boolean

#End Region

#Region " Business Properties "

        ''' <summary>
        ''' Each read looks the detail up afresh in the shared DetailInfoCache by the current
        ''' Account id, so once Account changes the next read reflects the new structured product.
        ''' </summary>
        Public ReadOnly Property StructuredProductDetails As StructuredProductDetailInfo Implements IStructuredProductDetail.StructuredProductDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of StructuredProductDetailInfo)(Account)
            End Get
        End Property

        ''' <summary>
        ''' Keyed by Account2, the product id; nearly all costing, volume, weight and tracking logic
        ''' below reads through this, so Account2 must be set before any of it is used.
        ''' </summary>
        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Account2)
            End Get
        End Property

        ''' <summary>
        ''' Looked up by the line's Location id on every call; the tracking code uses it as the
        ''' location that receives the stock.
        ''' </summary>
        Public ReadOnly Property LocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property

        ''' <summary>
        ''' Looked up by the selected UnitOfMeasure id each time it is read.
        ''' </summary>
        Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Managed CSLA property; setting it goes through PropertyHasChanged, which points the
        ''' tracking object back at this line.
        ''' </summary>
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(SPPurchaseDeliveryLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))
        Public Property Tracking() As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(ByVal value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Has no setter; only CalculateBaseStockValue fills it, with LoadProperty, so the change
        ''' raises no property-changed event and runs no rules.
        ''' </summary>
        Private Shared ReadOnly _BaseStockValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SPPurchaseDeliveryLine), New PropertyInfo(Of Decimal)("BaseStockValue"))
        Public Overrides ReadOnly Property BaseStockValue As Decimal
            Get
                Return GetProperty(_BaseStockValueProperty)
            End Get
        End Property

        ''' <summary>
        ''' Reset to zero at the start of every CalculateBaseStockValue run, so it keeps a value
        ''' only when that run finds a per-unit difference.
        ''' </summary>
        Private Shared ReadOnly _BaseStockValueDifferenceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SPPurchaseDeliveryLine), New PropertyInfo(Of Decimal)("BaseStockValueDifference"))
        Friend ReadOnly Property BaseStockValueDifference As Decimal
            Get
                Return GetProperty(_BaseStockValueDifferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Fixed as PurchaseDelivery; together with TransactionLineId it selects the old tracking
        ''' rows that OnBeforeInsertUpdate deletes.
        ''' </summary>
        Private ReadOnly Property TransactionType() As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                Return Calvefen.Vision.Platform.Core.Enumerations.TransactionType.PurchaseDelivery
            End Get
        End Property

        ''' <summary>
        ''' Landed cost spread over Quantity and rounded to 4 places, e.g. BaseLandedCost 10 and
        ''' Quantity 3 give 3.3333; a Quantity of zero raises a DivideByZeroException, because this
        ''' is Decimal division.
        ''' </summary>
        Private ReadOnly Property BaseLandedUnitCost As Decimal
            Get
                Return Math.Round(BaseLandedCost / Quantity, 4, MidpointRounding.AwayFromZero)
            End Get
        End Property

        ''' <summary>
        ''' Factor for the selected unit of measure, taken from the product's unit list; the cost
        ''' formulas divide by it to get a cost per base unit.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Negative lines are allowed only when the product is none of assembly, serial tracked or
        ''' lot tracked.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                Return Not ProductDetails.IsAssembly AndAlso Not ProductDetails.IsSerialTracked AndAlso Not ProductDetails.IsLotTracked
            End Get
        End Property

        ''' <summary>
        ''' Per-unit product volume times BaseQuantity, e.g. 4 base units at 0.5 give 2 in the
        ''' product's measure; falls back to the base result when the product has no volume.
        ''' </summary>
        Public Overrides ReadOnly Property TotalVolume() As Volume
            Get
                If ProductDetails.Volume Is Nothing Then
                    Return MyBase.TotalVolume
                Else
                    Return New Volume With {.Value = BaseQuantity * ProductDetails.Volume.Value, .Measure = ProductDetails.Volume.Measure}
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same pattern as TotalVolume, using the product's mass per base unit and its measure.
        ''' </summary>
        Public Overrides ReadOnly Property TotalWeight() As Mass
            Get
                If Me.ProductDetails.Mass Is Nothing Then
                    Return MyBase.TotalWeight
                Else
                    Return New Mass With {.Value = Me.BaseQuantity * Me.ProductDetails.Mass.Value, .Measure = Me.ProductDetails.Mass.Measure}
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return Me.ProductDetails.ExtendedDescription
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Base processing runs first. The steps below then run only for a nonzero delivered
        ''' quantity, and in this order, because UpdateDatabaseAfterProcess persists the values that
        ''' the calculations before it load.
        ''' </summary>
        Public Overrides Sub DoProcess()
            MyBase.DoProcess()
            If Me.QuantityDeliver <> 0 Then
                Me.UpdateLastCost()
                Me.CalculateBaseStockValue()
                Me.CalculateAdjustmentQuantity()
                Me.UpdateDatabaseAfterProcess()
                ' For diminishing stock, passes the delivered quantity and discounted unit cost on
                ' to the source order line, rounded to the decimals of the supplier group's
                ' currency.
                If Me.ProductDetails.IsDiminishingStock Then
                    TransactionHelper.UpdateTransactionQuantities(Calvefen.Vision.Platform.Core.Enumerations.TransactionType.PurchaseDelivery, Me.SourceOrderLineId, Me.QuantityDeliver, Me.BaseUnitCostExclusiveWithDiscount, Me.SupplierDetails.Group.Currency.Decimals, Calvefen.Vision.Platform.Core.Enumerations.TransactionType.Journal)
                End If
            End If
        End Sub

#Region "Local"

        ''' <summary>
        ''' Whenever Tracking is replaced, or its child changes via OnChildChanged, the tracking
        ''' object is pointed back at this line so that it reads the current line values.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            MyBase.PropertyHasChanged(propertyName)
            If propertyName.Equals(_TrackingProperty.Name) AndAlso Not Me.Tracking Is Nothing Then Me.Tracking.TrackingTransactionLine = Me
        End Sub

        ''' <summary>
        ''' A posted positive delivery marks its tracking dirty so that it is saved with the line;
        ''' BypassPropertyChecks skips the authorisation check on Tracking. Old tracking details for
        ''' this line's type and id are deleted whether or not the line is posted.
        ''' </summary>
        Protected Overrides Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)
            If Me.QuantityDeliver > 0 AndAlso IsPosted Then
                Using BypassPropertyChecks
                    If Not Me.Tracking Is Nothing Then Me.Tracking.MarkAsDirty()
                End Using
            End If
            Me.DeleteOldTrackingDetails(CType(Me, ITrackingTransactionLine).TransactionType, CType(Me, ITrackingTransactionLine).TransactionLineId)
        End Sub

        ''' <summary>
        ''' Runs only for positive deliveries. The starting cost is the discounted unit cost plus
        ''' the landed unit cost, divided by the unit of measure factor and rounded to 4 places.
        ''' </summary>
        Private Sub UpdateLastCost()
            If Me.QuantityDeliver > 0 Then
                Dim lastCost As Decimal = Math.Round((Me.BaseUnitCostExclusiveWithDiscount + Me.BaseLandedUnitCost) / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)
                'If the purchase invoice is being created from this purchase order than we need to make 
                'sure the the last cost takes into consideration the previous cost that it was linked to
                If Me.SourceOrderLineId Then
                    ' An Integer in an If test is True when it is nonzero, so this branch runs
                    ' only for lines that are linked to a source order line.
                    Dim oldCost As Decimal = 0, oldQuantity As Decimal = 0

                    ' GetCost fills oldCost and oldQuantity ByRef from the invoice unit cost
                    ' function for the source order line.
                    TransactionHelper.GetCost(String.Format("SELECT * FROM {0}({1})", "[cr].[getPurchaseInvoiceUnitCost]", "@SourceOrderLineId"), Me.SourceOrderLineId, Me.QuantityDeliver, oldCost, oldQuantity, Nothing)

                    ' When earlier quantities exist, the last cost is either their average or a
                    ' blend. For example, oldCost 100, oldQuantity 10, a cost of 12 and a delivery
                    ' of 15 give (100 + 12 × 5) / 15 = 10.6667.
                    If oldQuantity Then
                        If Me.QuantityDeliver <= oldQuantity Then
                            ' The delivery fits within the earlier quantity, so the cost is the
                            ' earlier average plus the landed unit cost.
                            lastCost = Math.Round(oldCost / oldQuantity, 4, MidpointRounding.AwayFromZero) + BaseLandedUnitCost
                        Else
                            lastCost = Math.Round(((oldCost + (lastCost * (Me.QuantityDeliver - oldQuantity))) / Me.QuantityDeliver), 4, MidpointRounding.AwayFromZero)
                        End If
                    End If
                End If


                ' Records the last cost for the product at this location, dated by the root
                ' transaction; Parent must be a PurchaseDeliveryLineList, or CType throws an
                ' InvalidCastException.
                ScalarCommand.ExecuteNonQuery(String.Format("{0}", "[ic].[updateLastCost]"), New Dictionary(Of String, Object) From {{"@ProductId", Me.Account2}, {"@TransactionDate", CType(Me.Parent, PurchaseDeliveryLineList).RootParent.TransactionDate}, {"@LastCost", lastCost}, {"@LocationId", Me.Location}}, True)

            End If
        End Sub

        ''' <summary>
        ''' The stock value comes from the product's GetStockCost for the base quantity at a cost
        ''' per base unit, passing any serial number ids, and is rounded to the base currency
        ''' decimals.
        ''' </summary>
        Private Sub CalculateBaseStockValue()
            Me.LoadProperty(_BaseStockValueDifferenceProperty, 0D)
            Me.LoadProperty(_BaseStockValueProperty, Math.Round(Me.ProductDetails.GetStockCost(Me.Location, Me.BaseQuantity, 0D, (Me.BaseUnitCostExclusiveWithDiscount + BaseLandedUnitCost) / Me.UnitOfMeasureFactor, TrackingCommon.GetSerialNumberIds(Me)), Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

            ' Order-linked diminishing stock gets a recalculated value that takes account of what
            ' was already invoiced against the order line.
            If Me.SourceOrderLineId AndAlso Me.ProductDetails.IsDiminishingStock Then
                Dim lineCost As Decimal = 0, lineQty As Decimal = 0
                Dim costUnitCost As Decimal = 0

                ' Fills lineCost and lineQty ByRef with the cost and quantity already recorded
                ' against the source order line.
                Me.ProductDetails.GetOrderTransactionCost(Calvefen.Vision.Platform.Core.Enumerations.TransactionType.PurchaseDelivery, Me.SourceOrderLineId, Me.QuantityDeliver, lineCost, lineQty, Calvefen.Vision.Platform.Core.Enumerations.TransactionType.Journal)

                ' HistoricalQuantityInvoiced is set here even when lineQty is zero, and
                ' UpdateDatabaseAfterProcess later writes it out.
                Me.LoadProperty(_HistoricalQuantityInvoicedProperty, lineQty)


                'if there are previous quantities invoiced than we will need to 
                'set the correct based on the percentage of the order quantity
                'that has already been invoiced
                If lineQty Then
                    ' Holds the credit stock value returned by the second GetCost call.
                    Dim creditStockValue As Decimal = 0

                    lineCost = Math.Round(lineCost, 4, MidpointRounding.AwayFromZero)

                    ' Blends the earlier cost with the current unit cost for the remainder. For
                    ' example, lineCost 50, lineQty 5, a unit cost of 12 and a delivery of 8 give
                    ' (50 + 12 × 3) / 8 = 10.75.
                    costUnitCost = Math.Round(((lineCost + (Math.Round(Me.BaseUnitCostExclusiveWithDiscount, 4, MidpointRounding.AwayFromZero) * (Me.QuantityDeliver - lineQty))) / Me.QuantityDeliver), 4, MidpointRounding.AwayFromZero)

                    ' Replaces the first stock value with one priced at the blended unit cost plus
                    ' the landed unit cost per base unit.
                    Me.LoadProperty(_BaseStockValueProperty, Math.Round(Me.ProductDetails.GetStockCost(Me.Location, Me.BaseQuantity, 0D, (costUnitCost + BaseLandedUnitCost) / Me.UnitOfMeasureFactor, TrackingCommon.GetSerialNumberIds(Me)), Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

                    'Calculating the stock value difference.


                    'if we are credtiting the product then we need to say that we should completely credit out all costing information
                    'up to the quantity deliver.

                    TransactionHelper.GetCost(String.Format("SELECT * FROM {0}({1})", "[cr].[getPurchaseInvoiceCreditStockValue]", "@SourceOrderLineId"), Me.SourceOrderLineId, Me.Quantity, creditStockValue, lineQty, Nothing)

                    ' By this point the GetCost call above has overwritten lineQty along with
                    ' creditStockValue. For example, a stock value of 86 over a delivery of 8 is
                    ' 10.75 per unit, and a credit of 50 over 5 is 10, so the difference is 0.75
                    ' per unit.
                    Dim stockValueDifferencePerUnitCost As Decimal = Math.Round((Me.BaseStockValue / Me.QuantityDeliver) - (creditStockValue / lineQty), 4, MidpointRounding.AwayFromZero)
                    ' A difference of zero leaves the difference at the zero loaded earlier;
                    ' otherwise the difference is scaled by lineQty, e.g. 0.75 × 5 = 3.75.
                    If stockValueDifferencePerUnitCost Then
                        Me.LoadProperty(_BaseStockValueDifferenceProperty, Math.Round(stockValueDifferencePerUnitCost * lineQty, Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Always reset first; it is set only for order-linked, diminishing, average-cost products.
        ''' </summary>
        Private Sub CalculateAdjustmentQuantity()
            Me.LoadProperty(_QuantityInvoiceAdjustmentProperty, 0D)
            If Me.SourceOrderLineId AndAlso Me.ProductDetails.IsDiminishingStock AndAlso Me.ProductDetails.CostingMethod = InventoryCostingMethod.Average Then
                Dim stockOnHand As Decimal = Me.ProductDetails.GetStockOnHand(Me.Location)
                ' With non-negative stock on hand, or for a return, the whole delivered quantity
                ' counts. Otherwise only the part that lifts stock above zero counts: stock of -3
                ' and a delivery of 5 give 2, and stock that stays at zero or below leaves the
                ' value at 0.
                If stockOnHand >= 0 OrElse Me.QuantityDeliver < 0 Then
                    Me.LoadProperty(_QuantityInvoiceAdjustmentProperty, Me.QuantityDeliver)
                ElseIf stockOnHand + Me.QuantityDeliver > 0 Then
                    Me.LoadProperty(_QuantityInvoiceAdjustmentProperty, Me.QuantityDeliver - Math.Abs(stockOnHand))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Manually populates the LandedCost of the current purchase delivery line
        ''' </summary>
        Friend Sub SetLandedCost(ByVal value As Decimal)
            ' Rounds to 4 places and goes through SetProperty, so authorisation, rules and change
            ' notification all apply.
            SetProperty(PurchaseLine(Of PurchaseDeliveryLine)._LandedCostProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
        End Sub

        ''' <summary>
        ''' Refuses non-diminishing products and negative order quantities with an
        ''' InvalidOperationException before setting the landed cost the same way as SetLandedCost.
        ''' </summary>
        Friend Sub SetImportCost(ByVal value As Decimal)
            If Not Me.ProductDetails.IsDiminishingStock Then
                Throw New InvalidOperationException(String.Format("Product code '{0}' is non diminishing and import cost cannot be set", Me.ProductDetails.Code))
            End If
            If Me.QuantityOrder < 0 Then
                Throw New InvalidOperationException(String.Format("Line {0} has a negative quantity and import cost cannot be set", Me.LineNo))
            End If
            SetProperty(PurchaseLine(Of PurchaseDeliveryLine)._LandedCostProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
        End Sub

#End Region

#Region " Child Events "

        ''' <summary>
        ''' Any change inside the tracking child is raised again as a Tracking property change, so
        ''' the back-reference is refreshed and the rules that depend on Tracking, such as the one
        ''' on QuantityDeliver, run again.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If TypeOf e.ChildObject Is TransactionLineTracking Then
                Me.PropertyHasChanged(_TrackingProperty.Name)
            End If
        End Sub

#End Region

#End Region

#Region " Authorisation Rules "

        ''' <summary>
        ''' Tracking is writable only when the product needs tracking for incoming stock, since
        ''' StockIn is always True here. Account2 and UnitOfMeasure are always writable, and every
        ''' other property follows the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName.Equals(_TrackingProperty.Name) Then Return ProductDetails.IsTrackingRequired(CType(Me, ITrackingTransactionLine).StockIn)

            If propertyName.Equals(_UnitOfMeasureProperty.Name) AndAlso Me.SourceOrderLineId = 0 Then Return True

            Return If(propertyName.Equals(_Account2Property.Name) OrElse propertyName.Equals(_UnitOfMeasureProperty.Name), True, MyBase.CanWriteProperty(propertyName))

        End Function

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' CSLA runs rules of lower priority first. Account2Required at -1 runs before the product
        ''' checks and related-property updates at 1, and those run before the cost updates at 2. On
        ''' QuantityOrder, the supplier quantity check at 1 runs before the stop-order check at 5.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of IPurchaseTransactionLine)(AddressOf Account2Required, _Account2Property, -1)
            ValidationRules.AddRule(Of SPPurchaseDeliveryLine)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.ValidPurchaseProduct, _Account2Property, 1)
            ValidationRules.AddRule(Of SPPurchaseDeliveryLine)(AddressOf CheckStopPurchaseOrder, _QuantityOrderProperty, 5)
            ValidationRules.AddRule(Of SPPurchaseDeliveryLine)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.ValidStructuredProduct, _AccountProperty)
            ValidationRules.AddRule(Of SPPurchaseDeliveryLine)(AddressOf UpdateProductRelatedProperties, _Account2Property, 1)
            ValidationRules.AddRule(Of SPPurchaseDeliveryLine)(AddressOf UpdateProductCostProperties, _Account2Property, 2)
            ValidationRules.AddRule(Of SPPurchaseDeliveryLine)(AddressOf UpdateProductCostProperties, _QuantityOrderProperty, 2)
            ValidationRules.AddRule(Of SPPurchaseDeliveryLine)(AddressOf UpdateProductCostProperties, _UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(Of SPPurchaseDeliveryLine)(AddressOf ValidateLocation, _LocationProperty)
            ValidationRules.AddRule(Of SPPurchaseDeliveryLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)
            ValidationRules.AddRule(Of SPPurchaseDeliveryLine)(AddressOf ValidateSupplierOrderQuantity, _QuantityOrderProperty, 1)

            ' The dependent properties mean that changing Account2 rechecks Location,
            ' QuantityDeliver and QuantityOrder, and changing Tracking rechecks QuantityDeliver.
            ValidationRules.AddDependentProperty(_Account2Property, _LocationProperty)
            ValidationRules.AddTrackingRules(Of SPPurchaseDeliveryLine)(_Account2Property, _LocationProperty, _QuantityDeliverProperty, _TrackingProperty)
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityOrderProperty)

        End Sub

#End Region

#Region " Tracking Details "

        ''' <summary>
        ''' Rebuilds tracking only while fetching or reacting to a property change.
        ''' BypassPropertyChecks lets the assignment through even when CanWriteProperty would deny
        ''' Tracking.
        ''' </summary>
        Public Sub UpdateTrackingDetails(ByVal target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails

            If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.PropertyHasChanged Then

                Using BypassPropertyChecks

                    Tracking = TransactionLineTracking.GetObject(target)

                End Using

            End If

        End Sub

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected so that instances come only from the factory methods below, through the CSLA
        ''' data portal.
        ''' </summary>
        Protected Sub New()
            ' Must use factory method
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Fetches a child from the reader, passing the SP line type and the currency details on to
        ''' Child_Fetch.
        ''' </summary>
        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SPPurchaseDeliveryLine
            Return DataPortal.FetchChild(Of SPPurchaseDeliveryLine)(edr, PurchaseLineType.SP, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As SPPurchaseDeliveryLine
            Return DataPortal.CreateChild(Of SPPurchaseDeliveryLine)()
        End Function

        Protected Friend Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As SPPurchaseDeliveryLine
            Return DataPortal.CreateChild(Of SPPurchaseDeliveryLine)(source)
        End Function

        ''' <summary>
        ''' Sets the line type before base creation, with LoadProperty, so no rules run.
        ''' </summary>
        Private Sub Child_Create()

            Me.LoadProperty(_AccountTypeProperty, PurchaseLineType.SP)
            MyBase.Child_Create()

        End Sub

        ''' <summary>
        ''' Copies the quantities, location and unit of measure from the source without running
        ''' rules, then lets the base class copy the rest.
        ''' </summary>
        Private Sub Child_Create(ByVal source As IPurchaseTransactionLine)

            Me.LoadProperty(_AccountTypeProperty, PurchaseLineType.SP)
            Me.LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            Me.LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            Me.LoadProperty(_LocationProperty, source.Location)
            Me.LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)

            MyBase.Child_Create(source)

        End Sub

        ''' <summary>
        ''' Reads the structured product, product, location, pricing method and unit ids from their
        ''' columns, then runs the shared OnFetch. Tracking is built last, from the fully loaded
        ''' line.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal accountType As PurchaseLineType, ByVal currencyDetails As CurrencyDetailInfo)
            With edr
                Me.LoadProperty(_AccountProperty, .GetInteger("StructuredProductId"))
                Me.LoadProperty(_Account2Property, .GetInteger("ProductId"))
                Me.LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                Me.LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                Me.LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
            End With

            Me.OnFetch(edr, accountType, currencyDetails)

            Me.LoadProperty(SPPurchaseDeliveryLine._TrackingProperty, TransactionLineTracking.GetObject(Me))

        End Sub

        ''' <summary>
        ''' Insert and update share one path through OnInsertUpdate with the parent delivery and the
        ''' posted flag.
        ''' </summary>
        Private Sub Child_Insert(ByVal parent As PurchaseDelivery, ByVal IsPosted As Boolean)
            Me.OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_Update(ByVal parent As PurchaseDelivery, ByVal IsPosted As Boolean)
            Me.OnInsertUpdate(parent, IsPosted)
        End Sub

        ''' <summary>
        ''' Deletion ignores IsPosted and passes only the parent on.
        ''' </summary>
        Private Sub Child_DeleteSelf(ByVal parent As PurchaseDelivery, ByVal IsPosted As Boolean)
            Me.OnDeleteSelf(parent)
        End Sub

        ''' <summary>
        ''' Persists the values set by CalculateBaseStockValue and CalculateAdjustmentQuantity
        ''' through a stored procedure on the platform connection, so it must run after them.
        ''' </summary>
        Private Sub UpdateDatabaseAfterProcess()
            Using context = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = context.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cr].[updatePurchaseDeliveryLine]"
                    With command
                        .Parameters.AddWithValue("@PurchaseDeliveryLineId", Me.Id)
                        .Parameters.AddWithValue("@QuantityInvoiced", Me.HistoricalQuantityInvoiced)
                        .Parameters.AddWithValue("@QuantityInvoiceAdjustment", Me.QuantityInvoiceAdjustment)
                        .Parameters.AddWithValue("@StockValue", Me.BaseStockValue)
                        .Parameters.AddWithValue("@ForeignStockValue", Me.StockValue)
                        .Parameters.AddWithValue("@ApplicationKey", "APPLICATION-KEY-PLACEHOLDER")
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

#Region " Interfaces "

#Region " Tracking Transaction Line "

        ''' <summary>
        ''' A delivery only receives stock, so there is no destination location.
        ''' </summary>
        Private ReadOnly Property DestinationLocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property TransactionParent() As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return Me.RootParent
            End Get
        End Property

        ''' <summary>
        ''' Always True, so tracking treats this line as incoming stock; CanWriteProperty uses this
        ''' flag too.
        ''' </summary>
        Private ReadOnly Property StockIn() As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                Return True
            End Get
        End Property

        Private ReadOnly Property SourceDocumentLineId() As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                ' No source document line is reported for tracking.
                Return 0
            End Get
        End Property

        Private ReadOnly Property TrackingSourceDocumentType() As Calvefen.Vision.Platform.Core.Enumerations.TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                ' An empty SourceDocumentType maps to Journal. Otherwise its ToFieldName form is
                ' parsed as a TransactionType name, and Enum.Parse throws an ArgumentException
                ' when no member matches.
                Return If(String.IsNullOrEmpty(Me.SourceDocumentType), Calvefen.Vision.Platform.Core.Enumerations.TransactionType.Journal, CType([Enum].Parse(GetType(Calvefen.Vision.Platform.Core.Enumerations.TransactionType), Me.SourceDocumentType.ToFieldName), Calvefen.Vision.Platform.Core.Enumerations.TransactionType))
            End Get
        End Property

        Private ReadOnly Property RuleState() As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                ' Exposes the base class's rule state, which UpdateTrackingDetails checks.
                Return MyBase.RuleState
            End Get
        End Property

        Private ReadOnly Property CustomerId() As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property SupplierId() As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                ' Returns 0 when there are no supplier details.
                Return If(Me.SupplierDetails Is Nothing, 0, Me.SupplierDetails.Id)
            End Get
        End Property

        Private ReadOnly Property JobId() As Integer Implements ITrackingTransactionLine.JobId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ServiceItemId() As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ServiceRequestId() As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property TrackingTransactionDate() As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                Return Me.TransactionDate
            End Get
        End Property

        Private ReadOnly Property TrackedUnitCost() As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                ' The cost per delivered base unit excluding tax, with landed cost added. For
                ' example, a total of 115, tax of 15, landed cost of 10 and 4 units give 27.5;
                ' SafeDivide handles the division.
                Return ((Me.BaseTotal - Me.BaseTax) + Me.BaseLandedCost).SafeDivide(Me.BaseQuantityDeliver)
            End Get
        End Property

        Private ReadOnly Property TransactionLineId() As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                ' The line's own Id; with TransactionType it keys the tracking rows for this line.
                Return MyBase.Id
            End Get
        End Property

        Private ReadOnly Property WriteTrackingOnProcess() As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                Return True
            End Get
        End Property

        Private ReadOnly Property TransactionNumber() As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                ' Returns an empty string for a line that has no parent list.
                Return If(Parent Is Nothing, String.Empty, CType(Me.Parent, IPurchaseTransactionLineList).RootParent.TransactionNumber)
            End Get
        End Property

        Private ReadOnly Property UpdateTracking() As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                ' Delegates to the product to decide whether its tracking needs updating.
                Return Me.ProductDetails.DoesTrackingNeedUpdating()
            End Get
        End Property

        <DefaultValue(False)>
        Private Property TrackingIsChanging() As Boolean Implements ITrackingTransactionLine.TrackingIsChanging
            Get
                Return _TrackingIsChanging
            End Get
            Set(ByVal value As Boolean)
                _TrackingIsChanging = value
            End Set
        End Property

        Private ReadOnly Property IncludedInstockTake() As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property IncludedInstockTransfer() As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The absolute base quantity, so a negative line still reports a positive tracked
        ''' quantity.
        ''' </summary>
        Private ReadOnly Property TrackingQuantity() As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                Return Math.Abs(Me.BaseQuantity)
            End Get
        End Property

        Private ReadOnly Property ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                ' This line has no child lines, so 0 is reported.
                Return 0
            End Get
        End Property

#End Region

#End Region

    End Class

End Namespace
