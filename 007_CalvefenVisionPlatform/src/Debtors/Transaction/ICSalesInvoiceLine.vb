Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Debtors.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Finance
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Transaction
    ''' <summary>
    ''' Represents one inventory product line on a sales invoice: product, location and unit details
    ''' come from the shared detail cache, and the line adds stock tracking, sourcing choices and
    ''' costing on top of the base sales invoice line. The line is created through the data portal,
    ''' either blank or copied from another sales line, or fetched from a reader; on fetch the
    ''' sourcing choice, the tracking object and, if none was stored, a unit cost are loaded.
    ''' Validation rules tied to Account, Location, UnitOfMeasure and the quantities refresh price,
    ''' unit cost, sourcing and assembly materials in priority order as those properties change. On
    ''' processing, the unit cost is worked out from product, assembly and order or delivery costs,
    ''' written back through a stored procedure, and the quantities on the source delivery or order
    ''' line are then updated. The explicit tracking interface members give the tracking subsystem
    ''' the delivered quantity in base units, the dates, the identifiers and the parent invoice.
    ''' </summary>
    <Serializable()> Public NotInheritable Class ICSalesInvoiceLine : Inherits SalesInvoiceLine : Implements ITrackingTransactionLine

#Region "Attributes & Properties"
        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                ' Looked up from the shared cache on every access, keyed by the current Account,
                ' so a change of product is picked up at once with no stored copy to refresh.
                Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Account)
            End Get
        End Property
        Public ReadOnly Property LocationDetails As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property
        Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property
        ''' <summary>
        ''' Converts one unit of the line's selected unit of measure into product base units.
        ''' Quantities are multiplied by it here and in the costing and tracking code below.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Holds the serial/lot tracking child for the line. PropertyHasChanged and OnChildChanged
        ''' below keep its back reference pointing at this line.
        ''' </summary>
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(ICSalesInvoiceLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))
        Public Property Tracking As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(ByVal Value As TransactionLineTracking)
                SetProperty(_TrackingProperty, Value)
            End Set
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionType As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                Return TransactionType.SalesInvoice
            End Get
        End Property

        ''' <summary>
        ''' Negative quantities are allowed only for plain stock products. Assemblies, serial or lot
        ''' tracked products and gift cards all return False.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                Return Not ProductDetails.IsAssembly AndAlso Not ProductDetails.IsSerialTracked AndAlso Not ProductDetails.IsLotTracked AndAlso
                       Not ProductDetails.IsGiftCard
            End Get
        End Property

        Public Overrides ReadOnly Property TotalVolume() As Volume
            Get
                If ProductDetails.Volume Is Nothing Then Return MyBase.TotalVolume
                ' Scales the product's per-unit volume by the base quantity and keeps its measure,
                ' e.g. 10 base units at 0.5 per unit give 5 in the same measure. With no product
                ' volume the base total is used.
                Return New Volume With {.Value = BaseQuantity * ProductDetails.Volume.Value, .Measure = ProductDetails.Volume.Measure}
            End Get
        End Property
        Public Overrides ReadOnly Property TotalWeight() As Mass
            Get
                If ProductDetails.Mass Is Nothing Then Return MyBase.TotalWeight
                ' Same scaling as TotalVolume, using the product's per-unit mass.
                Return New Mass With {.Value = BaseQuantity * ProductDetails.Mass.Value, .Measure = ProductDetails.Mass.Measure}
            End Get
        End Property
        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return ProductDetails.ExtendedDescription
            End Get
        End Property
        Public ReadOnly Property AssemblyDetails As AssemblyDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of AssemblyDetailInfo)(Assembly)
            End Get
        End Property

        ''' <summary>
        ''' Read-only outside this class. It is loaded only during fetch or by
        ''' UpdateSourceFromProduct, never through a setter.
        ''' </summary>
        Private Shared ReadOnly _SourcedFromProperty As PropertyInfo(Of SalesLineSourceProductFrom) = RegisterProperty(Of SalesLineSourceProductFrom)(GetType(ICSalesInvoiceLine), New PropertyInfo(Of SalesLineSourceProductFrom)("SourcedFrom"))
        Public Overrides ReadOnly Property SourcedFrom As SalesLineSourceProductFrom
            Get
                Return GetProperty(_SourcedFromProperty)
            End Get
        End Property

#End Region 'Attributes & Properties

#Region "Constructors & Data Retrieval"
        Protected Sub New()
            MyBase.New()
        End Sub
        ''' <summary>
        ''' Fetches a line from the current reader row and passes the IC line type so Child_Fetch
        ''' can hand it on to OnFetch.
        ''' </summary>
        Protected Friend Shared Shadows Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As ICSalesInvoiceLine
            Return DataPortal.FetchChild(Of ICSalesInvoiceLine)(edr, SalesLineType.IC, currencyDetails)
        End Function
        Protected Friend Shared Shadows Function NewObject() As ICSalesInvoiceLine
            Return DataPortal.CreateChild(Of ICSalesInvoiceLine)()
        End Function

        Protected Friend Shared Shadows Function NewObject(ByVal source As ISalesTransactionLine) As ICSalesInvoiceLine
            Return DataPortal.CreateChild(Of ICSalesInvoiceLine)(source)
        End Function

        ''' <summary>
        ''' Sets the line type before the base create runs so that base initialisation already sees
        ''' an IC line.
        ''' </summary>
        Private Overloads Sub Child_Create()
            LoadProperty(_AccountTypeProperty, SalesLineType.IC)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Copies the invoice, delivery and order quantities from any source line. Product,
        ''' description, location, unit and tax code are copied only when the source itself carries
        ''' product details.
        ''' </summary>
        Protected Overloads Sub Child_Create(ByVal source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, SalesLineType.IC)
            LoadProperty(_QuantityInvoiceProperty, source.QuantityInvoice)
            LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

            If TypeOf (source) Is IProductDetail Then
                LoadProperty(_AccountProperty, source.Account)
                LoadProperty(_DescriptionProperty, source.Description)
                LoadProperty(_LocationProperty, source.Location)
                LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
                LoadProperty(_TaxCodeProperty, source.TaxCode)
            End If

            ' Base create runs last, after the IC-specific values are loaded.
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)

            ' A sourcing choice is read from the row only when the product has sourcing configured
            ' (value above zero) and something was delivered. Otherwise SourcedFrom keeps its
            ' default, which UpdateSourceFromProduct later replaces with an empty choice.
            If ProductDetails.SourceFromProduct > 0 AndAlso QuantityDeliver > 0 Then LoadProperty(_SourcedFromProperty, SalesLineSourceProductFrom.GetObject(Me,
                                                         edr.GetNullableEnum(Of SourceFromProductChoice)("SourceFromProductChoiceId"),
                                                         edr.GetNullableDecimal("SourceFromQuantity"),
                                                         edr.GetNullableInteger("SourceFromLocationId")))
            ' Tracking is loaded after OnFetch so the tracking object can read the fetched Id,
            ' product and quantities through this line.
            LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))

            ' With no stored unit cost, one is computed from the product at this location for the
            ' invoiced quantity and the tracked serial number ids. Tracking must already be loaded
            ' for those ids to be available.
            If edr.IsDBNull("UnitCost") Then LoadProperty(_BaseUnitCostProperty, ProductDetails.GetUnitCost(Location, 0, QuantityInvoice, Nothing, TrackingCommon.GetSerialNumberIds(Me)))
        End Sub

        ''' <summary>
        ''' Insert and update share one path through OnInsertUpdate, and both pass the posting flag
        ''' along.
        ''' </summary>
        Private Sub Child_Insert(ByVal parent As SalesInvoice, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub
        Private Sub Child_Update(ByVal parent As SalesInvoice, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub
        Private Sub Child_DeleteSelf(ByVal parent As SalesInvoice, ByVal IsPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub
#End Region '"Constructors & Data Retrieval" 

#Region " Process "
        ''' <summary>
        ''' Base processing always runs. A zero invoiced quantity skips costing, the database cost
        ''' write and the quantity updates on the source document.
        ''' </summary>
        Public Overrides Sub DoProcess()
            MyBase.DoProcess()
            If QuantityInvoice = 0 Then Return

            ' Cost is calculated before the stored procedure call because
            ' UpdateDatabaseAfterProcess writes the costs and the delivered quantity that
            ' CalculateUnitCost loads.
            Call CalculateUnitCost()
            UpdateDatabaseAfterProcess()

            If ProductDetails.IsDiminishingStock Then
                'If we are processing from Delivery we need to update the the salesDelivery.
                If SourceDocumentType = GetType(SalesDelivery).Name AndAlso ProductDetails.IsDiminishingStock Then
                    ' Invoicing from a delivery updates the delivery line identified by
                    ' SourceLineId.
                    TransactionHelper.UpdateTransactionQuantities(TransactionType.SalesInvoice, SourceLineId, QuantityInvoice, 0, 0, TransactionType.SalesDelivery)
                Else
                    ' Otherwise the sales order line identified by SourceOrderLineId is updated,
                    ' with Journal passed as the other transaction type.
                    TransactionHelper.UpdateTransactionQuantities(TransactionType.SalesInvoice, SourceOrderLineId, QuantityInvoice, 0, 0, TransactionType.Journal)
                End If
            End If

        End Sub

#End Region 'Process

#Region " PropertyChanged "

        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            MyBase.PropertyHasChanged(propertyName)
            ' Points the tracking object back at this line whenever Tracking is replaced or a
            ' tracking child change is forwarded from OnChildChanged, so the tracking object
            ' always reads the current line.
            If propertyName.Equals(_TrackingProperty.Name) AndAlso Tracking IsNot Nothing Then Tracking.TrackingTransactionLine = Me
        End Sub

#End Region 'PropertyChanged

#Region " InsertUpdate/Delete "

        Protected Overrides Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)
            ' When the invoice is posted, the tracking child is marked dirty so it is saved with
            ' the line. Property checks are bypassed because CanWriteProperty may deny Tracking.
            If IsPosted Then
                Using BypassPropertyChecks
                    If Tracking IsNot Nothing Then Tracking.MarkAsDirty()
                End Using
            End If

            ' Every insert or update first removes the tracking details stored for this line's
            ' transaction type and Id, so the details saved afterwards replace rather than add to
            ' them.
            DeleteOldTrackingDetails(DirectCast(Me, ITrackingTransactionLine).TransactionType, DirectCast(Me, ITrackingTransactionLine).TransactionLineId)
        End Sub

#End Region 'InsertUpdate

#Region " Costing + Unit Cost "

        Private Sub CalculateUnitCost()
            ' A product that allows editing of the unit cost keeps whatever cost was entered.
            ' Otherwise the cost is recalculated here.
            If Not ProductDetails.AllowUnitCostEdit Then
                ' Assembly lines are costed from the assembly's estimated cost, except under
                ' standard or serial costing, which use the product's own unit cost.
                If Assembly <> 0 AndAlso ProductDetails.CostingMethod <> InventoryCostingMethod.Standard AndAlso ProductDetails.CostingMethod <> InventoryCostingMethod.Serial Then
                    Dim estcost As Decimal = Decimal.Round(AssemblyDetails.GetEstimatedCost(Location, MyBase.Quantity * UnitOfMeasureFactor, True),
                                                           4, MidpointRounding.AwayFromZero)
                    ' The estimate is rounded to 4 places, away from zero, and any zero or
                    ' negative estimate is stored as 0.
                    LoadProperty(_BaseUnitCostProperty, If(estcost <= 0, 0, estcost))
                Else
                    LoadProperty(_BaseUnitCostProperty, Decimal.Round(ProductDetails.GetUnitCost(Location, 0, BaseQuantity, Nothing, TrackingCommon.GetSerialNumberIds(Me)),
                                                                      4, MidpointRounding.AwayFromZero))
                End If
            End If

            ' The blend with earlier costs applies only to stock-diminishing products that came
            ' from a sales order line.
            If SourceOrderLineId <> 0 AndAlso ProductDetails.IsDiminishingStock Then
                Dim OrderCost, OrderQuantity As Decimal
                If SourceDocumentType = "SalesDelivery" Then
                    ' When invoicing from a delivery, the cost is requested for the invoiced
                    ' quantity less HistoricalQuantityDelivered, using the value that quantity had
                    ' before it is reloaded just below.
                    ProductDetails.GetTransactionCost(TransactionType.SalesInvoice, SourceOrderLineId, TransactionType.SalesDelivery, SourceLineId, QuantityInvoice - HistoricalQuantityDelivered, OrderCost, OrderQuantity)
                Else
                    ProductDetails.GetOrderTransactionCost(TransactionType.SalesInvoice, SourceOrderLineId, QuantityInvoice, OrderCost, OrderQuantity, TransactionType.Journal)
                End If

                ' The returned quantity and cost replace the delivered quantity and delivered
                ' cost. The delivered cost is multiplied by ExchangeRate before it is stored.
                LoadProperty(_HistoricalQuantityDeliveredProperty, OrderQuantity)
                LoadProperty(_DeliveredCostProperty, OrderCost * ExchangeRate)
                If OrderQuantity <> 0 Then
                    ' Blends the not-yet-delivered part at the current unit cost with the earlier
                    ' delivered cost. Example: BaseUnitCost 10, QuantityInvoice 5,
                    ' HistoricalQuantityDelivered 2, factor 1, OrderCost 25 and BaseQuantity 5
                    ' give (10×3+25)/5 = 11.0000.
                    Dim newcost As Decimal = BaseUnitCost * (QuantityInvoice - HistoricalQuantityDelivered) * UnitOfMeasureFactor + OrderCost
                    LoadProperty(_BaseUnitCostProperty, Decimal.Round(newcost / BaseQuantity, 4, MidpointRounding.AwayFromZero))
                End If
            End If
        End Sub

#End Region 'Costing + UnitCost

#Region "Child Events"
        Protected Overrides Sub OnChildChanged(ByVal e As ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            ' Changes inside the tracking child, such as serial numbers, rerun the Tracking rules
            ' and reset the back reference.
            If TypeOf (e.ChildObject) Is TransactionLineTracking Then PropertyHasChanged(_TrackingProperty.Name)
        End Sub
#End Region 'Child Events

#Region " AddBusinessRules "

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' Tracking can be edited only when the product needs tracking for stock going out
            ' (StockIn is always False here) and the location is valid.
            If propertyName.Equals(_TrackingProperty.Name) Then Return ProductDetails.IsTrackingRequired(DirectCast(Me, ITrackingTransactionLine).StockIn) AndAlso LocationIsValid
            ' Assembly materials can be edited only at a valid location whose assembly can be
            ' manufactured, including on delivery.
            If propertyName.Equals("Materials") Then Return LocationIsValid AndAlso AssemblyDetails.CanManufacture AndAlso AssemblyDetails.CanManufactureOnDelivery
            ' Location is always writable while nothing has been delivered or invoiced net. Once
            ' either is non-zero, the base class decides.
            If propertyName.Equals(_LocationProperty.Name) AndAlso QuantityNetDelivered = 0 AndAlso QuantityNetInvoiced = 0 Then
                Return True
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' Adds all of the business rules for this object.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            ' Rules registered on the same property run in ascending priority, so for Account the
            ' product check (0) runs first, then related properties (1), price (2) and sourcing
            ' (3).
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf Validation.CommonRules.ValidSaleProduct, _AccountProperty, 0)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf CheckStopSalesOrder, _QuantityOrderProperty, 5)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf UpdateProductPrice, _AccountProperty, 2)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf UpdateSourceFromProduct, _AccountProperty, 3)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf UpdateProductPrice, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf UpdateProductPrice, _UnitOfMeasureProperty, 1)

            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf ValidateQtyOrderedVsDeliveredPlusAllocated, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf ValidateLocation, _LocationProperty, 0)

            ' On QuantityDeliver the order is sourcing (0), stock on hand (1), unit cost (2),
            ' materials generation (5) and materials validation (10), so materials are validated
            ' only after they have been generated.
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf UpdateSourceFromProduct, _QuantityDeliverProperty, 0)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf UpdateUnitCost, _QuantityInvoiceProperty, 1)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf UpdateUnitCost, _LocationProperty, 1)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf UpdateUnitCost, _AssemblyProperty, 3)

            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf ValidateStockOnHand, _QuantityDeliverProperty, 1)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf UpdateUnitCost, _QuantityDeliverProperty, 2)
            'The Deliver quantity is no longer being modified by unit of measure, 
            'so we need to make sure that the materials that are generated when the UOM 
            'changes get calculated with the correct quantity...
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf GenerateMaterials, _QuantityDeliverProperty, 5)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf GenerateMaterials, _AssemblyProperty, 5)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf GenerateMaterials, _LocationProperty, 5)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf ValidateMaterials, _QuantityDeliverProperty, 10)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf ResetQuantityManufacture, _LocationProperty, 3)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf ResetQuantityManufacture, _AssemblyProperty, 3)
            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf ValidDepositTaxCode, _TaxCodeProperty, 1) 'Sales Order might set the taxcode

            ' Dependent properties make a change to the first property also rerun the rules of the
            ' second. A change of Account therefore refreshes the Location, QuantityDeliver and
            ' UnitOfMeasure rules.
            ValidationRules.AddDependentProperty("Materials", "QuantityDeliver")
            ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)
            ValidationRules.AddDependentProperty(_LocationProperty, _QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityDeliverProperty)

            ValidationRules.AddRule(Of ICSalesInvoiceLine)(AddressOf WarnOnNegativeStock, _QuantityOrderProperty, 10)
            ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityOrderProperty)
            ValidationRules.AddDependentProperty(_LocationProperty, _QuantityOrderProperty)

            ' Tracking rules are tied to Account, Location, QuantityDeliver and Tracking, and any
            ' Tracking change also reruns the QuantityDeliver rules.
            ValidationRules.AddTrackingRules(Of ICSalesInvoiceLine)(_AccountProperty, _LocationProperty, _QuantityDeliverProperty, _TrackingProperty)
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityDeliverProperty)
        End Sub

        Private Shared Function UpdateSourceFromProduct(ByVal target As ICSalesInvoiceLine, ByVal e As RuleArgs) As Boolean
            ' With no sourcing choice yet, an empty one is created for the line.
            If target.SourcedFrom Is Nothing Then
                target.LoadProperty(_SourcedFromProperty, SalesLineSourceProductFrom.GetObject(target, Nothing, Nothing, Nothing))
            ElseIf target.RuleState = ValidationRuleState.None Then
                If target.SourcedFrom.Product <> target.Account Then target.LoadProperty(_SourcedFromProperty, SalesLineSourceProductFrom.GetObject(target, target.SourcedFrom.MethodChoice, Nothing, Nothing))
            End If
            ' Always returns True, so this rule never marks the line invalid and serves only to
            ' update the sourcing choice.
            Return True
        End Function

#End Region '" AddBusinessRules "

#Region " ITrackingTransactionLine implementation "

        ''' <summary>
        ''' Writes the invoiced, delivered and unit costs for this line in both base and foreign
        ''' currency through a stored procedure. Unit costs are converted from per base unit to per
        ''' selected unit, e.g. 2.5 per base unit with factor 12 becomes 30.
        ''' </summary>
        Protected Sub UpdateDatabaseAfterProcess()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[updateSalesInvoiceLine]"
                    With cmd
                        .Parameters.AddWithValue("@SalesInvoiceLineId", Id)
                        ' Sends the delivered quantity loaded by CalculateUnitCost, so this call
                        ' must follow it.
                        .Parameters.AddWithValue("@QuantityDelivered", HistoricalQuantityDelivered)
                        .Parameters.AddWithValue("@InvoicedCost", BaseCost)
                        .Parameters.AddWithValue("@DeliveredCost", BaseDeliveredCost)
                        .Parameters.AddWithValue("@UnitCost", BaseUnitCost * UnitOfMeasureFactor)
                        .Parameters.AddWithValue("@ForeignInvoicedCost", Cost)
                        .Parameters.AddWithValue("@ForeignDeliveredCost", DeliveredCost)
                        .Parameters.AddWithValue("@ForeignUnitCost", UnitCost * UnitOfMeasureFactor)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        Private Sub UpdateTrackingDetails(ByVal target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
            ' Tracking is rebuilt only while fetching or when no rule is running, so rule-driven
            ' changes do not replace it partway through. Property checks are bypassed because
            ' CanWriteProperty may deny Tracking.
            If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.None Then
                Using BypassPropertyChecks
                    Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub
        Private ReadOnly Property Quantity As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                ' Tracking works on the delivered quantity in base units, with no sign, rounded to
                ' 4 places. Example: -3 of a unit with factor 12 gives 36.
                Return Math.Abs(Decimal.Round(QuantityDeliver * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
            End Get
        End Property
        Private ReadOnly Property LocationDetails_ITrackingTransactionLine As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return LocationDetails
            End Get
        End Property
        Private ReadOnly Property DestinationLocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                ' Sales lines have no destination location, so tracking gets Nothing.
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property TransactionParent As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return RootParent
            End Get
        End Property
        Private ReadOnly Property _StockIn As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                ' Stock only leaves on a sales invoice. The same value limits when Tracking is
                ' writable in CanWriteProperty.
                Return False
            End Get
        End Property
        Private ReadOnly Property SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return 0
            End Get
        End Property
        Private ReadOnly Property ITrackingTransactionLine_SourceDocumentType As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                ' A line with no source document is treated as a Journal. Otherwise the type name
                ' is converted to a field name and parsed into the enum, and Enum.Parse throws if
                ' no member matches.
                If String.IsNullOrEmpty(SourceDocumentType) Then Return TransactionType.Journal
                Return CType([Enum].Parse(GetType(TransactionType), StringExtensions.ToFieldName(SourceDocumentType)), TransactionType)
            End Get
        End Property
        Private ReadOnly Property ITrackingTransactionLine_RuleState As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return RuleState
            End Get
        End Property
        Private ReadOnly Property CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                ' Returns 0 when no customer details are set.
                If CustomerDetails IsNot Nothing Then Return CustomerDetails.Id
                Return 0
            End Get
        End Property
        Private ReadOnly Property SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                ' Nothing on an Integer gives 0, so this member and the other Integer members
                ' below that return Nothing all report 0.
                Return Nothing
            End Get
        End Property
        Private ReadOnly Property JobId As Integer Implements ITrackingTransactionLine.JobId
            Get
                Return Nothing
            End Get
        End Property
        Private ReadOnly Property ServiceItemId As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                Return Nothing
            End Get
        End Property
        Private ReadOnly Property ServiceRequestId As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return Nothing
            End Get
        End Property
        Private ReadOnly Property ITrackingTransactionLine_TransactionDate As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                Return TransactionDate
            End Get
        End Property
        Private ReadOnly Property TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                ' Tracking receives the base-currency cost per base unit, without the unit of
                ' measure factor that the stored procedure applies.
                Return BaseUnitCost
            End Get
        End Property
        Private ReadOnly Property TransactionLineId As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return Id
            End Get
        End Property
        Private ReadOnly Property WriteTrackingOnProcess As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                Return False
            End Get
        End Property
        Private ReadOnly Property TransactionNumber As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                ' A line not yet attached to a list has no transaction number and returns an empty
                ' string. Otherwise the parent is treated as a sales line list and its root's
                ' number is used.
                If Parent Is Nothing Then Return String.Empty
                Return CType(Parent, ISalesTransactionLineList).RootParent.TransactionNumber
            End Get
        End Property
        Private ReadOnly Property UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                Return ProductDetails.DoesTrackingNeedUpdating
            End Get
        End Property

        ''' <summary>
        ''' The attribute is metadata only. A Boolean auto-property already starts as False.
        ''' </summary>
        <System.ComponentModel.DefaultValue(False)>
        Private Property TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging

        Private ReadOnly Property IncludedInStocktake As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
            Get
                Return False
            End Get
        End Property
        Private ReadOnly Property IncludedInStockTransfer As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return False
            End Get
        End Property
        Private ReadOnly Property ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                Return Nothing
            End Get
        End Property
#End Region

    End Class     ' ICSalesInvoiceLine

End Namespace
