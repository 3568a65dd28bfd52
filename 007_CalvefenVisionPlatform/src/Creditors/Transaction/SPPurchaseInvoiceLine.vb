' Represents one structured-product line on a purchase invoice: it receives stock into a location,
' values that stock, and records serial or lot tracking for it. Product, structured-product,
' location and unit-of-measure details come from a shared detail cache, keyed by the line's ids.
' When DoProcess runs on a line with a nonzero invoiced quantity, it first works out the base
' stock value, then the average-cost on-hand adjustment, then writes both to the database, and
' finally updates the quantities on the source delivery or order line. The inventory posting and
' the tracking interface members read the values this processing leaves behind.
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports Csla
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Validation


Namespace Creditors.Transaction
    ''' <summary>
    ''' Line type for structured products. It extends the general purchase invoice line with stock
    ''' valuation and serial or lot tracking, and it is created or fetched only through the factory
    ''' methods below.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SPPurchaseInvoiceLine : Inherits PurchaseInvoiceLine : Implements IStructuredProductDetail, ITrackingTransactionLine

#Region "Property Accessor"

        Public ReadOnly Property StructuredProductDetails() As StructuredProductDetailInfo Implements IStructuredProductDetail.StructuredProductDetails
            Get
                ' Account holds the structured product id (loaded from StructuredProductId), so
                ' this cache lookup is keyed by that id.
                Return DetailInfoCache.GetCache().GetObject(Of StructuredProductDetailInfo)(Account)
            End Get
        End Property
        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                ' Account2 holds the actual product id (loaded from ProductId). Most costing,
                ' tracking and unit-of-measure logic in this class goes through this object.
                Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Account2)
            End Get
        End Property
        Public ReadOnly Property LocationDetails() As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property
        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Filled only by CalculateBaseStockValue through LoadProperty, so it has no public setter
        ''' and no rules run when it changes.
        ''' </summary>
        Private Shared ReadOnly _BaseStockValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SPPurchaseInvoiceLine), New PropertyInfo(Of Decimal)("BaseStockValue"))
        Public Overrides ReadOnly Property BaseStockValue() As Decimal
            Get
                Return GetProperty(_BaseStockValueProperty)
            End Get
        End Property

        ''' <summary>
        ''' Base-currency correction for average-cost stock. It is reset to zero each time it is
        ''' calculated and stays zero unless every condition in
        ''' CalculateBaseInventoryOnHandAdjustmentValue holds.
        ''' </summary>
        Private Shared ReadOnly _BaseInventoryOnHandAdjustmentProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SPPurchaseInvoiceLine), New PropertyInfo(Of Decimal)("BaseInventoryOnHandAdjustment"))
        Public ReadOnly Property BaseInventoryOnHandAdjustment() As Decimal
            Get
                Return GetProperty(_BaseInventoryOnHandAdjustmentProperty)
            End Get
        End Property
        Public ReadOnly Property InventoryOnHandAdjustment() As Decimal
            Get
                ' Converts the base adjustment with the line's exchange rate. For example, a base
                ' adjustment of 10 at an exchange rate of 1.5 gives 15. UpdateDatabaseAfterProcess
                ' uses this value for the foreign stock value.
                Return BaseInventoryOnHandAdjustment * ExchangeRate
            End Get
        End Property

        Protected Overrides ReadOnly Property InventoryPosting() As IEnumerable(Of IPostICTransactionLine)
            Get
                ' Keeps every posting from the base class and adds one more inventory posting for
                ' the on-hand adjustment.
                Dim postings As List(Of IPostICTransactionLine) = MyBase.InventoryPosting.ToList()
                ' Assumes the parent is a PurchaseInvoiceLineList. The posting takes its number,
                ' reference, date and type from that list's root transaction.
                Dim root As IPurchaseTransaction = CType(Parent, PurchaseInvoiceLineList).RootParent
                ' The signed adjustment is split into two non-negative columns: a positive amount
                ' goes in the first one and the absolute value of a negative amount goes in the
                ' second. For example, -7.5 gives 0 and 7.5, and zero gives 0 in both.
                postings.Add(ICPosting.NewObject(Me.Account2, Me.Location, 0, 0, If(BaseInventoryOnHandAdjustment > 0, BaseInventoryOnHandAdjustment, 0), If(BaseInventoryOnHandAdjustment < 0, Math.Abs(BaseInventoryOnHandAdjustment), 0), 0, 0, Me.Description, root.TransactionNumber, root.Reference, root.TransactionDate, root.TransactionType, Me.Id, 0))
                Return postings
            End Get
        End Property

        ''' <summary>
        ''' Backing field for the tracking interface's TrackingIsChanging flag. Nothing else in this
        ''' class reads it.
        ''' </summary>
        Private _TrackingIsChanging As Boolean

        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(SPPurchaseInvoiceLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))
        Public Property Tracking() As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(value As TransactionLineTracking)
                ' Setting the tracking object triggers PropertyHasChanged, which points the new
                ' object back at this line.
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

        Private ReadOnly Property TransactionType() As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                ' Tracking records written for this line are always tagged as purchase-invoice
                ' records.
                Return Enumerations.TransactionType.PurchaseInvoice
            End Get
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                ' Looks up the ratio between the line's unit of measure and the product's base
                ' unit, using the product's own unit list. Quantities and unit costs are scaled by
                ' this value throughout the class.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                'if it is an Assembly disable negative lines
                Return Not ProductDetails.IsAssembly AndAlso Not Me.ProductDetails.IsSerialTracked AndAlso Not Me.ProductDetails.IsLotTracked
            End Get
        End Property

        Public Overrides ReadOnly Property TotalVolume() As Volume
            Get
                ' If the product has no volume defined, the base class calculation is used
                ' instead.
                If Me.ProductDetails.Volume Is Nothing Then Return MyBase.TotalVolume
                ' Volume is the base quantity times the product's unit volume, in the product's
                ' measure. For example, 3 units at 0.5 each give 1.5.
                Return New Volume() With {.Value = Me.BaseQuantity * Me.ProductDetails.Volume.Value, .Measure = Me.ProductDetails.Volume.Measure}
            End Get
        End Property

        Public Overrides ReadOnly Property TotalWeight() As Mass
            Get
                ' Works the same way as TotalVolume: base quantity times the product's unit mass,
                ' or the base class value when the product has no mass.
                If Me.ProductDetails.Mass Is Nothing Then Return MyBase.TotalWeight
                Return New Mass() With {.Value = Me.BaseQuantity * Me.ProductDetails.Mass.Value, .Measure = Me.ProductDetails.Mass.Measure}
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription() As String
            Get
                Return Me.ProductDetails.ExtendedDescription
            End Get
        End Property

        Public Overrides Sub DoProcess()
            ' The base class processing runs first. Everything below depends only on
            ' QuantityInvoice, so a line with nothing invoiced does no further work.
            MyBase.DoProcess()
            If QuantityInvoice <> 0 Then
                ' The order of these three calls matters. The stock value must exist before the
                ' adjustment is calculated, and the database update writes both values together
                ' with the historical delivered quantity they set.
                CalculateBaseStockValue()
                CalculateBaseInventoryOnHandAdjustmentValue()
                UpdateDatabaseAfterProcess()

                ' A diminishing-stock line that came from a delivery updates the quantities on
                ' that delivery line. Every other line updates the source order line instead,
                ' using Journal as the source type.
                If Me.SourceDocumentType = GetType(PurchaseDeliveryLine).Name AndAlso ProductDetails.IsDiminishingStock Then
                    'update the quantities of the source delivery line
                    TransactionHelper.UpdateTransactionQuantities(TransactionType.PurchaseInvoice, SourceLineId, QuantityInvoice, 0, 0, TransactionType.PurchaseDelivery)
                Else
                    'update the quantities of the source order line
                    TransactionHelper.UpdateTransactionQuantities(TransactionType.PurchaseInvoice, SourceOrderLineId, QuantityInvoice, 0, 0, TransactionType.Journal)
                End If
            End If
        End Sub

        Protected Overrides Sub OnBeforeInsertUpdate(IsPosted As Boolean)
            ' If the invoice is being posted, the tracking object is marked dirty so it is saved
            ' as well, even when it was not edited.
            MyBase.OnBeforeInsertUpdate(IsPosted)
            If IsPosted Then
                ' BypassPropertyChecks lets this work on the tracking object happen without
                ' authorization or rule checks running during the save.
                Using BypassPropertyChecks
                    If Me.Tracking IsNot Nothing Then
                        Me.Tracking.MarkAsDirty()
                    End If
                End Using
            End If
            ' Old tracking details for this line are cleared on every insert or update, whether or
            ' not the invoice is posted. Both values come from the explicit interface members, so
            ' the purchase-invoice type and this line's Id are used.
            DeleteOldTrackingDetails(DirectCast(Me, ITrackingTransactionLine).TransactionType, DirectCast(Me, ITrackingTransactionLine).TransactionLineId)
        End Sub

        Protected Overrides Sub PropertyHasChanged(propertyName As String)
            MyBase.PropertyHasChanged(propertyName)
            ' Whenever a new tracking object is set, it is given a reference back to this line so
            ' it can read the line's quantity, location and product.
            If propertyName.Equals(_TrackingProperty.Name) AndAlso Me.Tracking IsNot Nothing Then
                Me.Tracking.TrackingTransactionLine = Me
            End If
        End Sub

        ''' <summary>
        ''' Determine the Stock Value on Process or Post
        ''' </summary>
        ''' <remarks>price at order to be used to cost the first be delivery all remaining will be at the current cost price at the time of invoice. This is regardless of the costing method.
        ''' Note: Double check rounding on the stock value as needs to roundup to 2 after allowing for extended currency support</remarks>
        Private Sub CalculateBaseStockValue()
            ' Starts from the product's stock cost for the base quantity at this location. The
            ' unit cost passed in is the discounted exclusive cost divided by the unit-of-measure
            ' factor, together with the ids of any tracked serial numbers. The result is rounded
            ' to the base currency's decimal places.
            LoadProperty(_BaseStockValueProperty, Math.Round(ProductDetails.GetStockCost(Location, BaseQuantity, 0, BaseUnitCostExclusiveWithDiscount / UnitOfMeasureFactor, TrackingCommon.GetSerialNumberIds(Me)), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
            ' For diminishing stock that is linked to an order line with a positive order
            ' quantity, the value is rebuilt from the cost already received against that order.
            If QuantityOrder > 0 AndAlso SourceOrderLineId <> 0 AndAlso ProductDetails.IsDiminishingStock Then
                Dim orderStockValue As Decimal = 0
                Dim orderQuantityDelivered As Decimal = 0
                ' Fills orderStockValue and orderQuantityDelivered through ByRef arguments for the
                ' source order line.
                ProductDetails.GetOrderTransactionCost(TransactionType.PurchaseInvoice, SourceOrderLineId, QuantityInvoice, orderStockValue, orderQuantityDelivered, TransactionType.Journal)
                LoadProperty(_HistoricalQuantityDeliveredProperty, orderQuantityDelivered)
                If orderQuantityDelivered <> 0 Then
                    ' Dividing by QuantityInvoice is possible because DoProcess only calls this
                    ' method when QuantityInvoice is nonzero. The result is the average unit cost
                    ' from the first calculation, rounded to 4 places.
                    Dim orderUnitCostExclusive As Decimal = Math.Round(BaseStockValue / QuantityInvoice, 4, MidpointRounding.AwayFromZero)
                    ' The delivered part keeps its order-time value and the remainder is priced at
                    ' the current unit cost. For example, a first value of 100 for 10 invoiced
                    ' gives 10.0000 per unit; with 5 delivered worth 45, the result is 45 + 10 ×
                    ' (10 - 5) = 95.
                    LoadProperty(_BaseStockValueProperty, Math.Round(orderStockValue + (orderUnitCostExclusive * (QuantityInvoice - orderQuantityDelivered)), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Determine the Base Inventory On Hand Adjustment Value on Process or Post
        ''' </summary>
        ''' <remarks>
        ''' Adjustment made for average cost products to recost the stock value transacted into inventory to the current cost.
        ''' </remarks>
        Private Sub CalculateBaseInventoryOnHandAdjustmentValue()
            ' Resetting to zero first means a line that fails any condition below never keeps an
            ' adjustment from an earlier run.
            LoadProperty(_BaseInventoryOnHandAdjustmentProperty, 0D)
            ' Applies only to diminishing, average-cost products linked to an order line with a
            ' positive order quantity.
            If QuantityOrder > 0 AndAlso SourceOrderLineId <> 0 AndAlso ProductDetails.IsDiminishingStock AndAlso ProductDetails.CostingMethod = InventoryCostingMethod.Average Then
                Dim orderStockValue As Decimal = 0
                Dim orderQuantityDelivered As Decimal = 0
                Dim stockOnHand As Decimal = ProductDetails.GetStockOnHand(Location)
                ' No adjustment is made when there is no positive stock on hand at this location.
                If stockOnHand > 0 Then
                    ' Looks up the delivery cost and quantity delivered for the source order line
                    ' with a table-valued SQL function. The results come back in orderStockValue
                    ' and orderQuantityDelivered.
                    TransactionHelper.GetCost("SELECT * FROM [cr].[getPurchaseDeliveryInvoiceUnitCost](@SourceOrderLineId)", SourceOrderLineId, QuantityInvoice, orderStockValue, orderQuantityDelivered, Nothing)
                    LoadProperty(_HistoricalQuantityDeliveredProperty, orderQuantityDelivered)
                    orderStockValue = Math.Round(orderStockValue, 4, MidpointRounding.AwayFromZero)
                    ' The invoiced unit cost excluding tax is the base total minus the base tax,
                    ' divided by the line quantity, rounded to 4 places.
                    Dim orderUnitCostExclusive As Decimal = Math.Round((BaseTotal - BaseTax) / Me.Quantity, 4, MidpointRounding.AwayFromZero)
                    If orderQuantityDelivered > 0 Then
                        ' When stock on hand covers all the delivered quantity (converted to base
                        ' units), the whole delivered quantity is revalued. For example, with an
                        ' invoice unit cost of 12, a delivered value of 50 for 5 units (10 each)
                        ' and 20 on hand, the adjustment is (12 - 10) × 5 = 10.
                        If Math.Abs(stockOnHand) >= Math.Abs(orderQuantityDelivered * UnitOfMeasureFactor) Then
                            LoadProperty(_BaseInventoryOnHandAdjustmentProperty, Math.Round(((orderUnitCostExclusive - (orderStockValue / orderQuantityDelivered)) * orderQuantityDelivered), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                        Else
                            ' Otherwise only the stock still on hand is revalued, using
                            ' per-base-unit costs. With a factor of 1, the same numbers and 3 on
                            ' hand, the adjustment is (12 - 10) × 3 = 6.
                            LoadProperty(_BaseInventoryOnHandAdjustmentProperty, Math.Round(((orderUnitCostExclusive / UnitOfMeasureFactor - (orderStockValue / (orderQuantityDelivered * UnitOfMeasureFactor))) * stockOnHand), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                        End If
                    End If
                End If
            End If
        End Sub

        Friend Sub SetImportCost(value As Decimal)
            ' Import cost may only be set for diminishing-stock products. For any other product an
            ' InvalidOperationException naming the product code is thrown.
            If Not ProductDetails.IsDiminishingStock Then
                Throw New System.InvalidOperationException(String.Format("Product code '{0}' is non diminishing and import cost cannot be set", ProductDetails.Code))
            End If
            ' Rounds away from zero to 4 places, so 12.34565 becomes 12.3457. SetProperty is used
            ' here, so the usual rules and change notification run.
            SetProperty(_LandedCostProperty, Math.Round(value, 4, MidpointRounding.AwayFromZero))
        End Sub

        Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            ' Force the 'Tracking' property to be "changed", so CanXXX methods get evaluated 
            If TypeOf e.ChildObject Is TransactionLineTracking Then
                ' A change inside the tracking child is reported as a change to the Tracking
                ' property itself. This makes its rules, dependent properties and write checks run
                ' again.
                Me.PropertyHasChanged(_TrackingProperty.Name)
            End If
        End Sub

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_TrackingProperty.Name) Then
                ' Tracking can be edited only when the product requires tracking for incoming
                ' stock. StockIn is always True for this line.
                Return ProductDetails.IsTrackingRequired(DirectCast(Me, ITrackingTransactionLine).StockIn)
            ElseIf (propertyName.Equals(_UnitOfMeasureProperty.Name) OrElse propertyName.Equals(_Account2Property.Name)) AndAlso SourceOrderLineId = 0 Then
                'order product & order unit of measure can be changed while the line is not linked to an order line
                Return True
            Else
                ' Every other property, and the product or unit of measure once the line is linked
                ' to an order line, follows the base class rules.
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()
            ' The numbers after each property are rule priorities, so on the same property the
            ' required check (-1) runs before product validation (1) and the cost updates (2).
            MyBase.AddBusinessRules()
            ' The product-required rule is typed against the purchase line interface, so it is not
            ' specific to this class.
            ValidationRules.AddRule(Of IPurchaseTransactionLine)(AddressOf Account2Required, _Account2Property, -1)
            ValidationRules.AddRule(Of SPPurchaseInvoiceLine)(AddressOf CommonRules.ValidPurchaseProduct, _Account2Property, 1)
            ValidationRules.AddRule(Of SPPurchaseInvoiceLine)(AddressOf CheckStopPurchaseOrder, _QuantityOrderProperty, 5)
            ValidationRules.AddRule(Of SPPurchaseInvoiceLine)(AddressOf CommonRules.ValidStructuredProduct, _AccountProperty)
            ' When the product changes, product-related fields are refreshed first. The costs are
            ' then recalculated by the priority 2 rule below.
            ValidationRules.AddRule(Of SPPurchaseInvoiceLine)(AddressOf UpdateProductRelatedProperties, _Account2Property, 1)
            ValidationRules.AddRule(Of SPPurchaseInvoiceLine)(AddressOf UpdateProductCostProperties, _Account2Property, 2)
            ' Costs are recalculated whenever the product, order quantity or unit of measure
            ' changes.
            ValidationRules.AddRule(Of SPPurchaseInvoiceLine)(AddressOf UpdateProductCostProperties, _QuantityOrderProperty, 2)
            ValidationRules.AddRule(Of SPPurchaseInvoiceLine)(AddressOf UpdateProductCostProperties, _UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(Of SPPurchaseInvoiceLine)(AddressOf ValidateLocation, _LocationProperty)
            ValidationRules.AddRule(Of SPPurchaseInvoiceLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)
            ValidationRules.AddRule(Of SPPurchaseInvoiceLine)(AddressOf ValidateSupplierOrderQuantity, _QuantityOrderProperty, 1)

            ' Adds the shared tracking rules, which look at product, location, delivered quantity
            ' and the tracking object.
            ValidationRules.AddTrackingRules(Of SPPurchaseInvoiceLine)(_Account2Property, _LocationProperty, _QuantityDeliverProperty, _TrackingProperty)
            ' A product change also rechecks location, delivered quantity and order quantity, and
            ' a tracking change rechecks delivered quantity.
            ValidationRules.AddDependentProperty(_Account2Property, _LocationProperty)
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityOrderProperty)
        End Sub


#End Region

#Region " Methods "

        ''' <summary>
        ''' Update TrackingTransactionLine
        ''' </summary>
        Public Sub UpdateTrackingDetails(target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
            ' Only set the Tracking if rule state is "phase 1"
            If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.PropertyHasChanged Then
                ' Tracking is rebuilt from the target only while rules are in the fetch or
                ' property-changed state. BypassPropertyChecks lets the assignment succeed even
                ' when CanWriteProperty would refuse it.
                Using BypassPropertyChecks
                    Me.Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected so that instances are created through DataPortal by the factory methods below.
        ''' </summary>
        Protected Sub New()
            ' require use of factory method     
        End Sub
#End Region

#Region " Factory Methods "

        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As SPPurchaseInvoiceLine
            ' The line type SP and the currency are passed on to Child_Fetch, which hands them to
            ' the base OnFetch.
            Return DataPortal.FetchChild(Of SPPurchaseInvoiceLine)(edr, PurchaseLineType.SP, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As SPPurchaseInvoiceLine
            Return DataPortal.CreateChild(Of SPPurchaseInvoiceLine)()
        End Function

        Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As SPPurchaseInvoiceLine
            ' Builds a new line from another purchase line. Child_Create(source) copies its
            ' quantities, location and unit of measure.
            Return DataPortal.CreateChild(Of SPPurchaseInvoiceLine)(source)
        End Function


        ''' <summary>
        ''' Sets the line type before the base create runs, so the base logic already sees an SP
        ''' line.
        ''' </summary>
        Private Sub Child_Create()
            ' Flag that this line is of Product
            LoadProperty(_AccountTypeProperty, PurchaseLineType.SP)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(source As IPurchaseTransactionLine)
            ' Flag that this line is of Product
            LoadProperty(_AccountTypeProperty, PurchaseLineType.SP)
            ' Quantities, location and unit of measure are copied from the source before the base
            ' Child_Create(source) handles the remaining fields.
            LoadProperty(_QuantityInvoiceProperty, source.QuantityInvoice)
            LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            LoadProperty(_LocationProperty, source.Location)
            LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, Account2Type As PurchaseLineType, currencyDetails As CurrencyDetailInfo)
            With edr
                ' The structured product, product, location, unit of measure and pricing method
                ' are read from named columns before the shared base fields.
                LoadProperty(_AccountProperty, .GetInteger("StructuredProductId"))
                LoadProperty(_Account2Property, .GetInteger("ProductId"))
                LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))

            End With

            ' Base fields are loaded next. The tracking object is created last, after the line's
            ' fields are populated, because it is built from this line.
            OnFetch(edr, Account2Type, currencyDetails)

            ' Initialise tracking   
            LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))
        End Sub

        Private Sub Child_Insert(parent As PurchaseInvoice, IsPosted As Boolean)
            ' Insert and update go through the same base routine, and that routine calls
            ' OnBeforeInsertUpdate above.
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_Update(parent As PurchaseInvoice, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_DeleteSelf(parent As PurchaseInvoice, IsPosted As Boolean)
            ' IsPosted is accepted to match the DataPortal call but is not passed to the base
            ' delete.
            OnDeleteSelf(parent)
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Updates part of the database after the Process data is written
        ''' </summary>
        Protected Sub UpdateDatabaseAfterProcess()

            ' The update opens its own platform company connection through ConnectionManager.
            Using connMgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = connMgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[updatePurchaseInvoiceLine]"
                    Dim parameters As SqlParameterCollection = cmd.Parameters

                    ' Set the Parameters
                    parameters.AddWithValue("@PurchaseInvoiceLineId", Id)
                    ' Records the historical delivered quantity that the cost calculations put in
                    ' HistoricalQuantityDelivered.
                    parameters.AddWithValue("@QuantityDelivered", HistoricalQuantityDelivered)
                    ' The stored stock value is the calculated stock value plus the on-hand
                    ' adjustment, in base currency. The foreign value on the next line is the same
                    ' sum in foreign currency.
                    parameters.AddWithValue("@StockValue", BaseStockValue + BaseInventoryOnHandAdjustment)
                    parameters.AddWithValue("@ForeignStockValue", StockValue + InventoryOnHandAdjustment)
                    parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    cmd.ExecuteNonQuery()
                End Using

            End Using
        End Sub

#End Region

#Region " ITransactionLine Interface "

        Private ReadOnly Property ITransactionLine_Quantity() As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                ' Tracking always sees a positive quantity in base units, rounded to 4 places. For
                ' example, a delivered quantity of -2 with a factor of 12 gives 24.
                Return Math.Abs(Math.Round(Me.QuantityDeliver * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_DestinationLocationDetails() As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                ' Stock only comes into this line's own location, so there is no separate
                ' destination location.
                Return Nothing
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_TransactionParent() As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return Me.RootParent
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_StockIn() As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                Return True
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_SourceDocumentLineId() As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                ' Nothing converts to 0 for an Integer, so tracking sees no source line id.
                Return Nothing
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_SourceDocumentType() As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                ' An empty source type means Journal. Otherwise the name is converted with
                ' ToFieldName and parsed into a TransactionType, and Enum.Parse throws if no
                ' member has that name.
                Return If(String.IsNullOrEmpty(SourceDocumentType),
                          Enumerations.TransactionType.Journal, CType([Enum].Parse(GetType(TransactionType), SourceDocumentType.ToFieldName), TransactionType))
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_RuleState() As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return Me.RuleState
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_CustomerId() As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                Return 0
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_SupplierId() As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                ' When there are no supplier details this returns 0, because Nothing becomes 0 for
                ' an Integer.
                Return If(Me.SupplierDetails Is Nothing, Nothing, Me.SupplierDetails.Id)
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_JobId() As Integer Implements ITrackingTransactionLine.JobId
            Get
                Return 0
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_ServiceItemId() As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                Return Nothing
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_ServiceRequestId() As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return Nothing
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_TransactionDate() As DateTime Implements ITrackingTransactionLine.TransactionDate
            Get
                Return Me.TransactionDate
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_TrackedUnitCost() As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                ' Tracking records the base unit cost excluding tax, before discount is taken into
                ' account.
                Return Me.BaseUnitCostExclusive
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_TransactionLineId() As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return Me.Id
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_WriteTrackingOnProcess() As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                ' Tracking is not written during processing. OnBeforeInsertUpdate deals with it
                ' during the save instead.
                Return False
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_TransactionNumber() As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                ' Returns an empty string for a line that is not yet in a list. Otherwise it uses
                ' the root transaction's number.
                Return If(Me.Parent Is Nothing, String.Empty, CType(Me.Parent, IPurchaseTransactionLineList).RootParent.TransactionNumber)
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_UpdateTracking() As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                ' The product details decide whether this line's tracking needs updating.
                Return Me.ProductDetails.DoesTrackingNeedUpdating()
            End Get
        End Property
        <DefaultValue(False)>
        Private Property ITransactionLine_TrackingIsChanging() As Boolean Implements ITrackingTransactionLine.TrackingIsChanging
            Get
                Return _TrackingIsChanging
            End Get
            Set(value As Boolean)
                _TrackingIsChanging = value
            End Set
        End Property
        Private ReadOnly Property ITransactionLine_IncludedInStocktake() As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
            Get
                ' These lines never count as part of a stocktake or a stock transfer.
                Return False
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_IncludedInStockTransfer() As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return False
            End Get
        End Property
        Private ReadOnly Property ITransactionLine_ChildLineId() As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                ' Nothing converts to 0 here, so tracking sees no child line.
                Return Nothing  ' not required
            End Get
        End Property

#End Region

    End Class

End Namespace
