' Models a purchase invoice line for an inventory product as a CSLA child object, created, fetched
' and saved through the data portal methods near the end. DoProcess computes a base stock value
' from the product's stock cost. It then computes an on-hand adjustment for average-cost stock
' already delivered against the order, writes both through a stored procedure, and updates
' quantities on the source delivery or order line. The inventory posting appends an IC posting
' that carries the adjustment as one of two amounts, chosen by its sign. Tracking details live in
' a child TransactionLineTracking that is pointed back at this line whenever it is set or changes.
' An explicit ITrackingTransactionLine implementation gives the tracking layer the stock-in
' direction, the base-unit quantity and the supplier id.
Imports Csla
Imports Csla.Core
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace Creditors.Transaction

    ''' <summary>
    ''' Represents a purchase transaction line pertaining to an invetory item
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()>
    Public NotInheritable Class ICPurchaseInvoiceLine
        Inherits PurchaseInvoiceLine
        Implements ITrackingTransactionLine

#Region "Model"

        ''' <summary>
        ''' Backing field for the TrackingIsChanging interface property; it is read and written only
        ''' through that property and starts as False.
        ''' </summary>
        Private _TrackingIsChanging As Boolean

        ''' <summary>
        ''' Both values are set in this class only through LoadProperty in the two Calculate
        ''' methods, so setting them runs no rules and raises no change notification.
        ''' </summary>
        Private Shared ReadOnly _BaseStockValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(ICPurchaseInvoiceLine), New PropertyInfo(Of Decimal)("BaseStockValue"))
        Private Shared ReadOnly _BaseInventoryOnHandAdjustmentProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(ICPurchaseInvoiceLine), New PropertyInfo(Of Decimal)("BaseInventoryOnHandAdjustment"))
        ''' <summary>
        ''' Holds the child tracking object; CanWriteProperty allows writes only when the product
        ''' requires tracking for stock coming in.
        ''' </summary>
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(ICPurchaseInvoiceLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))

#End Region

#Region "Properties"

        ''' <summary>
        ''' Gets the details of the product associated with this invoice line
        ''' </summary>
        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements ITrackingTransactionLine.ProductDetails
            Get
                ' Account holds the product id for this line type (Child_Fetch loads ProductId
                ' into it), so each call to ProductDetails is a cache lookup by that id.
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Account)
            End Get
        End Property

        ''' <summary>
        ''' Gets the details of the location
        ''' </summary>
        Public ReadOnly Property LocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property

        ''' <summary>
        ''' Gets the details of the unit of measure
        ''' </summary>
        Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        'The base value of the stock
        Public Overrides ReadOnly Property BaseStockValue As Decimal
            Get
                Return GetProperty(_BaseStockValueProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the base stock on hand adjustment value for this purchase invoice line.
        ''' </summary>
        Public ReadOnly Property BaseInventoryOnHandAdjustment As Decimal
            Get
                Return GetProperty(_BaseInventoryOnHandAdjustmentProperty)
            End Get
        End Property

        ''' <summary>
        ''' Gets the stock on hand adjustment value for this purchase invoice line.
        ''' </summary>
        Public ReadOnly Property InventoryOnHandAdjustment As Decimal
            Get
                ' Converts the base-currency adjustment by multiplying by ExchangeRate, e.g. 50 at
                ' a rate of 2 gives 100; this feeds @ForeignStockValue in
                ' UpdateDatabaseAfterProcess.
                Return BaseInventoryOnHandAdjustment * ExchangeRate
            End Get
        End Property

        ''' <summary>
        ''' Extends the base postings with one extra IC posting that moves only the on-hand
        ''' adjustment for this line's product and location.
        ''' </summary>
        Protected Overrides ReadOnly Property InventoryPosting As System.Collections.Generic.IEnumerable(Of IPostICTransactionLine)
            Get
                ' Copies the base postings into a list so that the adjustment posting can be
                ' appended.
                Dim postings As List(Of IPostICTransactionLine) = MyBase.InventoryPosting.ToList()

                ' The cast expects the line to sit in a PurchaseInvoiceLineList; its root supplies
                ' the number, reference, date and type for the posting.
                Dim parent As IPurchaseTransaction = CType(Me.Parent, PurchaseInvoiceLineList).RootParent

                ' The adjustment is split by sign: a positive value fills the first amount slot, a
                ' negative one fills the second as its absolute value, and zero leaves both at
                ' zero. For example, -12.50 gives 0 and 12.50. The other amount arguments are
                ' passed as zero.
                postings.Add(ICPosting.NewObject(Account, Location, 0, 0, If(BaseInventoryOnHandAdjustment > 0,
                                                                      BaseInventoryOnHandAdjustment, 0D), If(BaseInventoryOnHandAdjustment < 0,
                                                                      Math.Abs(BaseInventoryOnHandAdjustment), 0D), 0, 0, Description, parent.TransactionNumber, parent.Reference, parent.TransactionDate, parent.TransactionType, Id, 0))

                Return postings
            End Get
        End Property

#Region "Tracking"

        ''' <summary>
        ''' Gets the tracking information for this line.
        ''' </summary>
        Public Property Tracking As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(value As TransactionLineTracking)
                ' SetProperty runs CSLA authorization and rules; the PropertyHasChanged override
                ' then links the new tracking object back to this line.
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Fixed to PurchaseInvoice; OnBeforeInsertUpdate passes it when deleting earlier tracking
        ''' details.
        ''' </summary>
        Private ReadOnly Property ITransactionTracking_TransactionType As Enumerations.TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                Return Enumerations.TransactionType.PurchaseInvoice
            End Get
        End Property

#End Region

#Region "Volume and Weight"

        ''' <summary>
        ''' Gets the unit of measure factor.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                ' Converts the line's unit of measure into base units. It is used to scale the
                ' tracking quantity and to turn unit costs into per-base-unit costs in the stock
                ' value calculations.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Gets the extended description which incorporates the product's extended description
        ''' </summary>
        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                ' Negative lines are allowed only for plain products; assemblies, serial-tracked
                ' items and lot-tracked items all return False.
                Return Not ProductDetails.IsAssembly AndAlso Not ProductDetails.IsSerialTracked AndAlso Not ProductDetails.IsLotTracked
            End Get
        End Property

        Public Overrides ReadOnly Property TotalVolume As UnitManagement.Volume
            Get
                ' Falls back to the base volume when the product has none; otherwise it scales the
                ' per-unit volume by BaseQuantity, e.g. 4 base units at 0.5 give 2 in the
                ' product's measure.
                If ProductDetails.Volume Is Nothing Then
                    Return MyBase.TotalVolume
                Else
                    Return New UnitManagement.Volume With {.Value = BaseQuantity * ProductDetails.Volume.Value, .Measure = ProductDetails.Volume.Measure}
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property TotalWeight As UnitManagement.Mass
            Get
                ' Same rule as TotalVolume: the base weight is used when the product has no mass,
                ' otherwise the product mass is multiplied by BaseQuantity.
                If ProductDetails.Mass Is Nothing Then
                    Return MyBase.TotalWeight
                Else
                    Return New UnitManagement.Mass With {.Value = BaseQuantity * ProductDetails.Mass.Value, .Measure = ProductDetails.Mass.Measure}
                End If
            End Get
        End Property

#End Region

#End Region

#Region "Methods"

        ''' <summary>
        ''' Runs base processing first, then computes the values this line stores and writes them
        ''' before touching the source document quantities.
        ''' </summary>
        Public Overrides Sub DoProcess()
            MyBase.DoProcess()

            ' A zero invoice quantity skips every step, which also keeps CalculateBaseStockValue
            ' from dividing by QuantityInvoice.
            If QuantityInvoice <> 0 Then
                ' The order matters: the stock value is computed before the adjustment, and both,
                ' together with the historical delivered quantity they load, must be set before
                ' UpdateDatabaseAfterProcess writes them.
                CalculateBaseStockValue()
                CalculateBaseInventoryOnHandAdjustmentValue()

                UpdateDatabaseAfterProcess()

                ' Only diminishing-stock products update source quantities. A line sourced from a
                ' purchase delivery updates that delivery line through SourceLineId; any other
                ' line updates the order line through SourceOrderLineId, with Journal as the
                ' source type.
                If ProductDetails.IsDiminishingStock Then
                    If SourceDocumentType = GetType(PurchaseDeliveryLine).Name AndAlso ProductDetails.IsDiminishingStock Then
                        TransactionHelper.UpdateTransactionQuantities(Enumerations.TransactionType.PurchaseInvoice, SourceLineId, QuantityInvoice, 0, 0, Enumerations.TransactionType.PurchaseDelivery)
                    Else
                        TransactionHelper.UpdateTransactionQuantities(Enumerations.TransactionType.PurchaseInvoice, SourceOrderLineId, QuantityInvoice, 0, 0, Enumerations.TransactionType.Journal)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Handles any additional logic before the line is saved.
        ''' </summary>
        Protected Overrides Sub OnBeforeInsertUpdate(IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)

            'Mark the tracking as dirty if it exists to ensure its saving in the database
            If IsPosted Then
                ' The tracking object is marked dirty only when posting, so that it is saved even
                ' if nothing in it changed.
                Using BypassPropertyChecks
                    If Tracking IsNot Nothing Then
                        Tracking.MarkAsDirty()
                    End If
                End Using
            End If

            ' Earlier tracking details for this line's transaction type and id are deleted on
            ' every insert or update, posted or not.
            DeleteOldTrackingDetails(CType(Me, ITrackingTransactionLine).TransactionType, CType(Me, ITrackingTransactionLine).TransactionLineId)
        End Sub

        Protected Overrides Sub PropertyHasChanged(propertyName As String)
            MyBase.PropertyHasChanged(propertyName)

            ' Keeps the tracking child's back-reference current whenever Tracking is replaced or,
            ' through OnChildChanged, when something inside it changes. A Nothing value is
            ' skipped.
            If propertyName.Equals(_TrackingProperty.Name) AndAlso Tracking IsNot Nothing Then
                Tracking.TrackingTransactionLine = Me
            End If
        End Sub

        Private Sub CalculateBaseStockValue()
            ' The first estimate asks the product for the stock cost at this location for
            ' BaseQuantity. The unit cost is converted to per base unit by dividing by
            ' UnitOfMeasureFactor and is passed with the line's serial number ids. The result is
            ' rounded to the base currency's decimals, away from zero.
            LoadProperty(_BaseStockValueProperty, Decimal.Round(ProductDetails.GetStockCost(Location, BaseQuantity, 0, BaseUnitCostExclusiveWithDiscount / UnitOfMeasureFactor, Core.Tracking.TrackingCommon.GetSerialNumberIds(Me)), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

            'If the purchase invoice is associated to an item which should adjust the on hand stock
            'when invoicing take into account the quantity delivered if it was previously invoiced
            If QuantityOrder > 0 AndAlso SourceOrderLineId <> 0 AndAlso ProductDetails.IsDiminishingStock Then
                ' These locals are passed to GetOrderTransactionCost, and its results are read
                ' back from them on the next lines.
                Dim orderCost As Decimal = 0
                Dim historicalDelivered As Decimal = 0


                ProductDetails.GetOrderTransactionCost(Enumerations.TransactionType.PurchaseInvoice, SourceOrderLineId, QuantityInvoice, orderCost, historicalDelivered, Enumerations.TransactionType.Journal)
                ' Stored so that UpdateDatabaseAfterProcess writes it as @QuantityDelivered.
                LoadProperty(PurchaseInvoiceLine._HistoricalQuantityDeliveredProperty, historicalDelivered)

                ' When part of the order was already delivered, the value is rebuilt as the order
                ' cost of that part plus this invoice's unit cost for the rest. For example, a
                ' BaseStockValue of 100 for 10 units gives a unit cost of 10; with an order cost
                ' of 36 for 4 delivered units, the result is 36 + 10 × 6 = 96.
                If historicalDelivered <> 0 Then
                    ' The unit cost comes from BaseStockValue, so it is in the base currency, and is
                    ' rounded to 4 places before it is multiplied back.
                    Dim unitCost As Decimal = Decimal.Round(BaseStockValue / QuantityInvoice, 4, MidpointRounding.AwayFromZero)

                    LoadProperty(_BaseStockValueProperty, Decimal.Round(orderCost + (unitCost * (QuantityInvoice - historicalDelivered)), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                End If
            End If
        End Sub

        Private Sub CalculateBaseInventoryOnHandAdjustmentValue()
            ' The adjustment is reset to zero first, so a line that fails the conditions below
            ' writes no adjustment, even if it is processed again.
            LoadProperty(_BaseInventoryOnHandAdjustmentProperty, 0D)

            ' Applies only to diminishing, average-cost products invoiced against an order line.
            If QuantityOrder > 0 AndAlso SourceOrderLineId <> 0 AndAlso ProductDetails.IsDiminishingStock AndAlso ProductDetails.CostingMethod = Enumerations.InventoryCostingMethod.Average Then
                Dim orderCost As Decimal = 0
                Dim historicalDelivered As Decimal = 0

                ' The stock on hand at the line's location; a value of zero or below leaves the
                ' adjustment at zero.
                Dim stockOnHand As Decimal = ProductDetails.GetStockOnHand(Location)

                If stockOnHand > 0 Then
                    Dim invoiceUnitCost As Decimal? = Nothing

                    ' Runs the table-valued function for the source order line; the order cost and
                    ' historical delivered quantity are read back from the variables passed in.
                    TransactionHelper.GetCost("SELECT * FROM [cr].[getPurchaseDeliveryInvoiceUnitCost](@SourceOrderLineId)", _
                                              SourceOrderLineId, QuantityInvoice, orderCost, historicalDelivered, invoiceUnitCost)
                    LoadProperty(PurchaseInvoiceLine._HistoricalQuantityDeliveredProperty, historicalDelivered)

                    orderCost = Decimal.Round(orderCost, 4, MidpointRounding.AwayFromZero)

                    ' The invoice unit cost excludes tax, e.g. a BaseTotal of 115 with BaseTax of
                    ' 15 over a Quantity of 10 gives 10.0000.
                    Dim unitCost As Decimal = Decimal.Round((BaseTotal - BaseTax) / Quantity, 4, MidpointRounding.AwayFromZero)

                    If historicalDelivered > 0 Then
                        ' If stock on hand covers all delivered base units, the whole delivered
                        ' quantity is revalued: a unit cost of 10 against an order cost of 36 for
                        ' 4 units gives (10 − 9) × 4 = 4. Otherwise only the stock still on hand
                        ' is revalued per base unit: with a factor of 2 and 6 on hand, 6 < 8, so
                        ' (10/2 − 36/8) × 6 = 3.
                        If Math.Abs(stockOnHand) >= Math.Abs(historicalDelivered * UnitOfMeasureFactor) Then
                            LoadProperty(_BaseInventoryOnHandAdjustmentProperty, Decimal.Round((unitCost - (orderCost / historicalDelivered)) * historicalDelivered, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                        Else
                            LoadProperty(_BaseInventoryOnHandAdjustmentProperty, Decimal.Round(((unitCost / UnitOfMeasureFactor) - (orderCost / (historicalDelivered * UnitOfMeasureFactor))) * stockOnHand, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                        End If

                        ' The computed amount and the discounted base unit cost are passed to
                        ' GetStockAdjustmentValueForPurchaseInvoice, and its result becomes the
                        ' stored adjustment.
                        LoadProperty(_BaseInventoryOnHandAdjustmentProperty, ProductDetailInfo.GetStockAdjustmentValueForPurchaseInvoice(Account, Location, BaseInventoryOnHandAdjustment, BaseUnitCostExclusiveWithDiscount))
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Assigns a value to the landed cost field.
        ''' </summary>
        ''' <param name="value">The value to assign.</param>
        Friend Sub SetImportCost(ByVal value As Decimal)
            ' Throws for non-diminishing products. Otherwise the landed cost is rounded to 4
            ' places away from zero (1.23455 becomes 1.2346) and set through SetProperty, so rules
            ' and notifications run.
            If Not ProductDetails.IsDiminishingStock Then Throw New InvalidOperationException(String.Format("Product code '{0}' is non diminishing and import cost cannot be set", ProductDetails.Code))

            SetProperty(PurchaseLine(Of PurchaseInvoiceLine)._LandedCostProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
        End Sub

        Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            ' Reports a change inside the tracking child as a change of Tracking itself, so the
            ' back-reference is refreshed and Tracking's dependent rules run again.
            If TypeOf (e.ChildObject) Is TransactionLineTracking Then
                PropertyHasChanged(_TrackingProperty.Name)
            End If
        End Sub

#Region "Validation"

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_TrackingProperty.Name) Then
                ' Tracking is writable only when the product requires tracking for stock in;
                ' StockIn is always True for this line.
                Return ProductDetails.IsTrackingRequired(CType(Me, ITrackingTransactionLine).StockIn)
            ElseIf propertyName.Equals(PurchaseLine(Of PurchaseInvoiceLine)._UnitOfMeasureProperty.Name) AndAlso SourceOrderLineId = 0 Then
                ' The unit of measure is freely writable on lines not linked to an order line;
                ' linked lines defer to the base rules.
                Return True
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' Lower priority numbers run first in CSLA: product-related updates run at 1 before the
        ''' cost updates at 2, and the order check runs last at 5.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of ICPurchaseInvoiceLine)(AddressOf Platform.Validation.CommonRules.ValidPurchaseProduct, PurchaseLine(Of PurchaseInvoiceLine)._AccountProperty)

            ValidationRules.AddRule(Of ICPurchaseInvoiceLine)(AddressOf UpdateProductRelatedProperties, PurchaseLine(Of PurchaseInvoiceLine)._AccountProperty, 1)

            'Must have a quantity on order if a purchase order line is associated
            ValidationRules.AddRule(Of ICPurchaseInvoiceLine)(AddressOf CheckStopPurchaseOrder, PurchaseLine(Of PurchaseInvoiceLine)._QuantityOrderProperty, 5)

            'Update product cost
            ValidationRules.AddRule(Of ICPurchaseInvoiceLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseInvoiceLine)._AccountProperty, 2)
            ' Cost properties are recalculated whenever the account, order quantity, unit of
            ' measure or location changes.
            ValidationRules.AddRule(Of ICPurchaseInvoiceLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseInvoiceLine)._QuantityOrderProperty, 2)
            ValidationRules.AddRule(Of ICPurchaseInvoiceLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseInvoiceLine)._UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(Of ICPurchaseInvoiceLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseInvoiceLine)._LocationProperty, 2)

            'Validate location
            ValidationRules.AddRule(Of ICPurchaseInvoiceLine)(AddressOf ValidateLocation, PurchaseLine(Of PurchaseInvoiceLine)._LocationProperty)

            'Validate UOM
            ValidationRules.AddRule(Of ICPurchaseInvoiceLine)(AddressOf ValidateUOM, PurchaseLine(Of PurchaseInvoiceLine)._UnitOfMeasureProperty)

            'Validate the quantity on order
            ValidationRules.AddRule(Of ICPurchaseInvoiceLine)(AddressOf ValidateSupplierOrderQuantity, PurchaseLine(Of PurchaseInvoiceLine)._QuantityOrderProperty, 1)

            'Thanks to account reset
            ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseInvoiceLine)._AccountProperty, PurchaseLine(Of PurchaseInvoiceLine)._LocationProperty)

            'Check for available stock when updated
            ValidationRules.AddRule(Of ICPurchaseInvoiceLine)(AddressOf ValidateStockOnHand, PurchaseLine(Of PurchaseInvoiceLine)._QuantityDeliverProperty, 1)

            'Update validation due to account change
            ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseInvoiceLine)._AccountProperty, PurchaseLine(Of PurchaseInvoiceLine)._LocationProperty)
            ' A change of account revalidates location, deliver quantity, unit of measure and
            ' order quantity; a change of location revalidates the deliver quantity, whose stock
            ' check depends on it.
            ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseInvoiceLine)._AccountProperty, PurchaseLine(Of PurchaseInvoiceLine)._QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseInvoiceLine)._AccountProperty, PurchaseLine(Of PurchaseInvoiceLine)._UnitOfMeasureProperty)
            ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseInvoiceLine)._AccountProperty, PurchaseLine(Of PurchaseInvoiceLine)._QuantityOrderProperty)
            ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseInvoiceLine)._LocationProperty, PurchaseLine(Of PurchaseInvoiceLine)._QuantityDeliverProperty)

            'Tracking
            ValidationRules.AddTrackingRules(Of ICPurchaseInvoiceLine)(PurchaseLine(Of PurchaseInvoiceLine)._AccountProperty, PurchaseLine(Of PurchaseInvoiceLine)._LocationProperty, PurchaseLine(Of PurchaseInvoiceLine)._QuantityDeliverProperty, _TrackingProperty)
            ' Replacing or editing tracking revalidates the deliver quantity against it.
            ValidationRules.AddDependentProperty(_TrackingProperty, PurchaseLine(Of PurchaseInvoiceLine)._QuantityDeliverProperty)
        End Sub

#End Region

        ''' <summary>
        ''' Gets the tracking informatio from the specified line and associates it with this line.
        ''' </summary>
        ''' <param name="target">The source item from which to copy the tracking from.</param>
        Public Sub UpdateTrackingDetails(target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
            ' Tracking is copied only while fetching or during a property-change rule pass; calls
            ' in any other rule state do nothing. BypassPropertyChecks stops CanWriteProperty from
            ' blocking the assignment.
            If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.PropertyHasChanged Then
                Using BypassPropertyChecks
                    Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Protected so that instances come only from the factory methods through the data portal.
        ''' </summary>
        Protected Sub New()

        End Sub

        Protected Friend Shared Function GetObject(edr As Core.Data.ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As ICPurchaseInvoiceLine
            ' The IC line type is passed through to Child_Fetch as accountType.
            Return DataPortal.FetchChild(Of ICPurchaseInvoiceLine)(edr, Enumerations.PurchaseLineType.IC, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As ICPurchaseInvoiceLine
            Return DataPortal.CreateChild(Of ICPurchaseInvoiceLine)()
        End Function

        Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As ICPurchaseInvoiceLine
            Return DataPortal.CreateChild(Of ICPurchaseInvoiceLine)(source)
        End Function

#Region "Data Access"

#Region "Create"

        Private Overloads Sub Child_Create()
            ' The account type is set to IC before base creation runs.
            LoadProperty(PurchaseLine(Of PurchaseInvoiceLine)._AccountTypeProperty, Enumerations.PurchaseLineType.IC)

            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(source As IPurchaseTransactionLine)
            LoadProperty(PurchaseLine(Of PurchaseInvoiceLine)._AccountTypeProperty, Enumerations.PurchaseLineType.IC)

            ' Quantities, location and unit of measure are copied from the source with
            ' LoadProperty, so no rules fire for them before the base copy runs.
            LoadProperty(PurchaseLine(Of PurchaseInvoiceLine)._QuantityInvoiceProperty, source.QuantityInvoice)
            LoadProperty(PurchaseLine(Of PurchaseInvoiceLine)._QuantityDeliverProperty, source.QuantityDeliver)
            LoadProperty(PurchaseLine(Of PurchaseInvoiceLine)._QuantityOrderProperty, source.QuantityOrder)

            LoadProperty(PurchaseLine(Of PurchaseInvoiceLine)._LocationProperty, source.Location)
            LoadProperty(PurchaseLine(Of PurchaseInvoiceLine)._UnitOfMeasureProperty, source.UnitOfMeasure)

            MyBase.Child_Create(source)
        End Sub

#End Region

        Private Overloads Sub Child_Fetch(edr As Core.Data.ExtendedSafeDataReader, accountType As Enumerations.PurchaseLineType, currencyDetails As CurrencyDetailInfo)
            With edr
                ' Reads the IC-specific columns: the product id goes into Account, followed by
                ' location, unit of measure and pricing method.
                LoadProperty(PurchaseLine(Of PurchaseInvoiceLine)._AccountProperty, .GetInteger("ProductId"))
                LoadProperty(PurchaseLine(Of PurchaseInvoiceLine)._LocationProperty, .GetInteger("LocationId"))
                LoadProperty(PurchaseLine(Of PurchaseInvoiceLine)._UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
                LoadProperty(PurchaseLine(Of PurchaseInvoiceLine)._PricingMethodProperty, .GetEnum(Of Enumerations.PricingMethod)("PricingMethodId"))
            End With

            ' Tracking is loaded after OnFetch, so the line's other fields are already filled when
            ' TransactionLineTracking.GetObject receives this line.
            OnFetch(edr, accountType, currencyDetails)

            'Load the tracking information
            LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))
        End Sub

#Region "Insert/Update"

        Private Overloads Sub Child_Insert(parent As PurchaseInvoice, IsPosted As Boolean)
            ' Insert and update share OnInsertUpdate, which carries the posted flag through.
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Overloads Sub Child_Update(parent As PurchaseInvoice, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

#End Region

#Region "Delete"

        Private Overloads Sub Child_DeleteSelf(parent As PurchaseInvoice, IsPosted As Boolean)
            ' The posted flag is not passed on; deletion uses only the parent.
            OnDeleteSelf(parent)
        End Sub

#End Region

#End Region

        ''' <summary>
        ''' Updates the necessary fields with values following a successful process.
        ''' </summary>
        Protected Sub UpdateDatabaseAfterProcess()
            ' Writes the results of processing through the [cr].[updatePurchaseInvoiceLine] stored
            ' procedure; it relies on DoProcess having set the stock value and adjustment first.
            Using cm = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[updatePurchaseInvoiceLine]"

                    With cmd
                        .Parameters.AddWithValue("@PurchaseInvoiceLineId", Id)
                        .Parameters.AddWithValue("@QuantityDelivered", HistoricalQuantityDelivered)
                        ' Each stored value is the stock value plus its adjustment, e.g. 96 + 4 =
                        ' 100 in base currency, with the foreign value built the same way.
                        .Parameters.AddWithValue("@StockValue", BaseStockValue + BaseInventoryOnHandAdjustment)
                        .Parameters.AddWithValue("@ForeignStockValue", StockValue + InventoryOnHandAdjustment)
                        .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")

                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#Region "ITransactionTrackingLine"

        Private ReadOnly Property ITransactionTracking_Quantity As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                ' Tracking works in absolute base units, e.g. a deliver quantity of -3 with a
                ' factor of 12 gives 36.
                Return Math.Abs(Decimal.Round(QuantityDeliver * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_DestinationLocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                ' A purchase invoice line has no destination location.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_TransactionParent As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return RootParent
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_StockIn As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                ' Always stock in; CanWriteProperty also uses this to decide whether Tracking is
                ' writable.
                Return True
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_SourceDocumentType As Enumerations.TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                ' An empty source type maps to Journal. Otherwise the ToFieldName form of the type
                ' name is parsed as a TransactionType, and Enum.Parse throws if there is no match.
                If String.IsNullOrEmpty(Me.SourceDocumentType) Then
                    Return Enumerations.TransactionType.Journal
                Else
                    Return CType([Enum].Parse(GetType(Enumerations.TransactionType), Me.SourceDocumentType.ToFieldName), Enumerations.TransactionType)
                End If
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_RuleState As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return RuleState
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                ' Returns 0 when no supplier details are available.
                Return If(SupplierDetails Is Nothing, 0, SupplierDetails.Id)
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_JobId As Integer Implements ITrackingTransactionLine.JobId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_ServiceItemId As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_ServiceRequestId As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_TransactionDate As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                Return TransactionDate
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                ' Uses the exclusive base unit cost without the discount, unlike the stock value
                ' calculation.
                Return BaseUnitCostExclusive
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_TransactionLineId As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_WriteTrackingOnProcess As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                ' This line does not ask for tracking to be written during processing.
                Return False
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_TransactionNumber As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                ' A line not yet attached to a list has no transaction number, so an empty string
                ' is returned.
                If Me.Parent Is Nothing Then
                    Return String.Empty
                End If
                Return CType(Me.Parent, IPurchaseTransactionLineList).RootParent.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                ' Whether tracking must be updated is left to the product details.
                Return ProductDetails.DoesTrackingNeedUpdating()
            End Get
        End Property

        <ComponentModel.DefaultValue(False)>
        Private Property ITransactionTracking_TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging
            Get
                Return _TrackingIsChanging
            End Get
            Set(value As Boolean)
                _TrackingIsChanging = value
            End Set
        End Property

        Private ReadOnly Property ITransactionTracking_IncludedInStocktake As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_IncludedInStockTransfer As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property ITransactionTracking_ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#End Region

    End Class

End Namespace
