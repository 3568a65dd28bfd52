Imports Csla
Imports Csla.Core
Imports Csla.Data
Imports Csla.Validation
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.DataAccess.Debtor.Deliveries
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.DataAccess.Debtor
Imports Calvefen.Vision.Platform.Core.Security
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Common
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Debtors.Terms
Imports Calvefen.VISION.Platform.Debtors.Transaction.Deliveries
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Debtors
Imports Calvefen.Vision.Platform.Core.DataAccess
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation


Namespace Debtors.Transaction
    ''' <summary>
    ''' An inventory-product line on a sales delivery. It extends the base sales delivery line with
    ''' product, location, unit and assembly details read from a shared detail cache, and it takes
    ''' volume, weight and unit conversion from the product. It feeds the stock-tracking framework
    ''' through privately implemented interface members, most of which return fixed values suited to
    ''' outgoing stock with a single location and no supplier, job or service link. Business rules
    ''' registered by priority recalculate price, cost, sourcing, materials and tracking when the
    ''' account, quantities, location, unit or assembly change. Data-portal child methods create the
    ''' line empty or from another sales line, fetch it from a reader together with its sourcing and
    ''' tracking, and hand saving and deleting to the base class.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class ICSalesDeliveryLine
        Inherits SalesDeliveryLine

        Implements ITrackingTransactionLine, IMFTransactionLine

        ''' <summary>
        ''' Private, so the material inventory lines can only be reached through the
        ''' manufacturing-line interface, which sees them as generic inventory transaction lines.
        ''' </summary>
        Private ReadOnly Property InventoryLines As IEnumerable(Of IICTransactionLine) Implements IMFTransactionLine.InventoryLines
            Get
                Return MaterialInventoryLines
            End Get
        End Property

#Region " Business Properties & Methods "

#Region " Properties "

        ''' <summary>
        ''' Looked up from the cache by Account on every read and never stored, so a rule that runs
        ''' after an account change sees the new product. Most members below depend on this lookup,
        ''' so Account must be set before they are read.
        ''' </summary>
        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Account)
            End Get
        End Property

        ''' <summary>
        ''' Same cache lookup as ProductDetails, keyed by the line's Location; it also backs the
        ''' tracking interface's LocationDetails.
        ''' </summary>
        Public ReadOnly Property LocationDetails() As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property

        ''' <summary>
        ''' Cache lookup keyed by the line's UnitOfMeasure.
        ''' </summary>
        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Managed property with no setter, so its value can only change through LoadProperty.
        ''' </summary>
        Private Shared ReadOnly _BaseCostDifferenceProperty As PropertyInfo(Of Decimal) = _
            RegisterProperty(Of Decimal)(GetType(ICSalesDeliveryLine), New PropertyInfo(Of Decimal)("BaseCostDifference"))
        Public ReadOnly Property BaseCostDifference() As Decimal
            Get
                Return GetProperty(_BaseCostDifferenceProperty)
            End Get
        End Property

        ''' <summary>
        ''' Taken from the product's own unit list rather than from the unit record, so the same
        ''' unit can carry a different factor for each product. The cost figures sent to storage
        ''' multiply per-base-unit cost by this factor.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Negative quantities are allowed only for plain products. Assemblies, serial-tracked,
        ''' lot-tracked and gift-card products all return False, because each of those needs
        ''' positive, identifiable stock movements.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                Return Not ProductDetails.IsAssembly AndAlso Not ProductDetails.IsSerialTracked AndAlso Not ProductDetails.IsLotTracked AndAlso Not ProductDetails.IsGiftCard
            End Get
        End Property

        ''' <summary>
        ''' Uses the base quantity, not the entered quantity, because the product volume is per base
        ''' unit.
        ''' </summary>
        Public Overrides ReadOnly Property TotalVolume() As Volume
            Get
                Dim result As Volume
                If ProductDetails.Volume Is Nothing Then
                    result = MyBase.TotalVolume
                Else
                    ' Example: 4 base units of a product whose volume is 0.5 give a value of 2 in
                    ' the product's own measure.
                    result = New Volume With {.Value = BaseQuantity * ProductDetails.Volume.Value, .Measure = ProductDetails.Volume.Measure}
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Same pattern as TotalVolume. The base class's value is used only when the product has no
        ''' mass recorded.
        ''' </summary>
        Public Overrides ReadOnly Property TotalWeight() As Mass
            Get
                Dim result As Mass
                If ProductDetails.Mass Is Nothing Then
                    result = MyBase.TotalWeight
                Else
                    ' Example: 10 base units at a mass of 0.25 give 2.5 in the product's measure.
                    result = New Mass With {.Value = BaseQuantity * ProductDetails.Mass.Value, .Measure = ProductDetails.Mass.Measure}
                End If
                Return result
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription() As String
            Get
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

        ''' <summary>
        ''' Keyed by Assembly. CanWriteProperty relies on it to decide whether the Materials list
        ''' may be edited.
        ''' </summary>
        Public ReadOnly Property AssemblyDetails() As AssemblyDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of AssemblyDetailInfo)(Assembly)
            End Get
        End Property

        ''' <summary>
        ''' Read-only to callers. It is loaded by the UpdateSourceFromProduct rule or by
        ''' Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _SourcedFromProperty As PropertyInfo(Of SalesLineSourceProductFrom) = _
            RegisterProperty(Of SalesLineSourceProductFrom)(GetType(ICSalesDeliveryLine), New PropertyInfo(Of SalesLineSourceProductFrom)("SourcedFrom"))
        Public Overrides ReadOnly Property SourcedFrom() As SalesLineSourceProductFrom
            Get
                Return GetProperty(_SourcedFromProperty)
            End Get
        End Property

#Region " Tracking "

#Region " Properties "

        ''' <summary>
        ''' The setter goes through SetProperty, so CanWriteProperty can refuse it. Code in this
        ''' class that must assign it regardless wraps the assignment in BypassPropertyChecks.
        ''' </summary>
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = _
            RegisterProperty(Of TransactionLineTracking)(GetType(ICSalesDeliveryLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))
        Public Property Tracking() As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(ByVal value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

#End Region

#Region " Methods "

        Private Sub UpdateDatabaseAfterProcess()
            Using ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[updateSalesDeliveryLine]"
                    With cmd
                        .Parameters.AddWithValue("@SalesDeliveryLineId", Me.Id)
                        .Parameters.AddWithValue("@QuantityInvoiced", HistoricalQuantityInvoiced)
                        .Parameters.AddWithValue("@UnitCost", BaseUnitCost * UnitOfMeasureFactor)
                        .Parameters.AddWithValue("@ForeignUnitCost", UnitCost * UnitOfMeasureFactor)
                        .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")

                        .ExecuteNonQuery()

                    End With
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Rebuilds tracking from the given line only while the line is being fetched or its source
        ''' is being changed; in every other rule state the call does nothing. BypassPropertyChecks
        ''' lets the assignment through even when CanWriteProperty would refuse Tracking, for
        ''' example at an invalid location.
        ''' </summary>
        Private Sub _UpdateTrackingDetails(ByVal target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
            If RuleState = ValidationRuleState.OnFetch _
                OrElse RuleState = ValidationRuleState.ChangeSource Then

                Using BypassPropertyChecks
                    Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Fixed as a sales delivery, whatever the source document was.
        ''' </summary>
        Private ReadOnly Property _TransactionType() As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                Return Enumerations.TransactionType.SalesDelivery
            End Get
        End Property

        Private ReadOnly Property _LocationDetails() As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return LocationDetails
            End Get
        End Property

        ''' <summary>
        ''' A delivery moves stock out of one location only, so it has no destination location.
        ''' </summary>
        Private ReadOnly Property _DestinationLocationDetails() As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Tracking is tied to the root transaction, not to the intermediate line list.
        ''' </summary>
        Private ReadOnly Property _ParentTransaction() As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return RootParent
            End Get
        End Property

        ''' <summary>
        ''' Always outgoing stock. CanWriteProperty also passes this value to IsTrackingRequired.
        ''' </summary>
        Private ReadOnly Property _StockIn() As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Nothing converts to 0 for an Integer, so no source line is reported.
        ''' </summary>
        Private ReadOnly Property _SourceDocumentLineId() As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Converts the textual source document type into the enum.
        ''' </summary>
        Private ReadOnly Property _SourceDocumentType() As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get

                Dim DocumentType As TransactionType
                ' A missing or empty source type is reported as Journal.
                If String.IsNullOrEmpty(SourceDocumentType) Then
                    DocumentType = Enumerations.TransactionType.Journal
                Else
                    ' The text is first passed through ToFieldName and then parsed as an enum
                    ' member name. Enum.Parse throws when the result names no TransactionType
                    ' member.
                    DocumentType = CType([Enum].Parse(GetType(TransactionType), SourceDocumentType.ToFieldName), TransactionType)
                End If

                Return DocumentType

            End Get
        End Property

        Private ReadOnly Property _RuleState() As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return RuleState
            End Get
        End Property

        Private ReadOnly Property _CustomerId() As Integer Implements ITrackingTransactionLine.CustomerId
            Get

                ' Without customer details, Nothing is returned, which reads as 0 for an Integer.
                If Not CustomerDetails Is Nothing Then Return CustomerDetails.Id

                Return Nothing
            End Get
        End Property

        Private ReadOnly Property _SupplierId() As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                ' Supplier, job, service item and service request IDs below are all reported as 0,
                ' since a customer delivery has none of them.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property _JobId() As Integer Implements ITrackingTransactionLine.JobId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property _ServiceItemId() As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property _ServiceRequestId() As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property _TransactionDate() As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                Return TransactionDate
            End Get
        End Property

        Private ReadOnly Property _TrackedUnitCost() As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                ' Tracking records cost in base currency per base unit, not in the transaction's
                ' currency or unit.
                Return BaseUnitCost
            End Get
        End Property

        Private ReadOnly Property _TransactionLineId() As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property _WriteTrackingOnProcess() As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                Return True
            End Get
        End Property

        Private ReadOnly Property _TransactionNumber() As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                ' A line that is not yet in a list reports an empty number instead of failing.
                If Me.Parent Is Nothing Then Return String.Empty
                ' Assumes the parent is a sales line list. DirectCast throws for any other parent
                ' type.
                Return DirectCast(Parent, ISalesTransactionLineList).RootParent.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property _UpdateTracking() As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                ' Whether tracking must be rebuilt is decided by the product.
                Return ProductDetails.DoesTrackingNeedUpdating()
            End Get
        End Property

        ''' <summary>
        ''' Backing field for TrackingIsChanging, which this class only stores. It starts as False.
        ''' </summary>
        Private _TrackingIsChanging As Boolean
        <DefaultValue(False)> Private Property _IsTrackingChanging() As Boolean Implements ITrackingTransactionLine.TrackingIsChanging
            Get
                Return _TrackingIsChanging
            End Get
            Set(ByVal value As Boolean)
                _TrackingIsChanging = value
            End Set
        End Property

        Private ReadOnly Property _IncludedInStocktake() As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
            Get
                ' Nothing reads as False, so the line never reports itself as part of a stocktake.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property _Quantity() As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                ' Reported without a sign: a line of -3 base units gives 3. Direction is carried
                ' by StockIn instead.
                Return Math.Abs(BaseQuantity)
            End Get
        End Property

        ''' <summary>
        ''' The base runs first, so its notification and rule checks happen before the back-link is
        ''' set.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            MyBase.PropertyHasChanged(propertyName)
            If propertyName.Equals(_TrackingProperty.Name) Then
                ' Whenever Tracking is replaced or one of its children changes, it is pointed back
                ' at this line so it can read the tracking interface members. A Nothing value is
                ' skipped.
                If Not Tracking Is Nothing Then Tracking.TrackingTransactionLine = Me
            End If
        End Sub

        Private ReadOnly Property _IncludedInStockTransfer() As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                ' Nothing reads as False, so the line is never marked as part of a stock transfer.
                Return Nothing
            End Get
        End Property

#End Region

#End Region

        Private ReadOnly Property _ChildLineId() As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                ' This line has no child lines to report, so 0 is returned.
                Return 0
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Runs before the base class saves the line.
        ''' </summary>
        Protected Overrides Sub OnBeforeInsertUpdate(IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)

            ' On a posted save, tracking is marked dirty so that it is written even when nothing
            ' in it was edited. BypassPropertyChecks is used so that MarkAsDirty runs with
            ' property checks switched off.
            If IsPosted Then
                Using BypassPropertyChecks
                    If Tracking IsNot Nothing Then Tracking.MarkAsDirty()
                End Using
            End If

            ' Runs on every save, posted or not, and clears earlier tracking rows for this line's
            ' type and ID. The casts are needed because those interface members are implemented
            ' privately.
            DeleteOldTrackingDetails(DirectCast(Me, ITrackingTransactionLine).TransactionType, DirectCast(Me, ITrackingTransactionLine).TransactionLineId)
        End Sub

        Private Sub CalculateHistoricalCostDifference()
            If SourceOrderLineId <> 0 AndAlso ProductDetails.IsDiminishingStock Then
                Dim historicalCost As Decimal = 0
                Dim historicalQuantity As Decimal = 0
                ProductDetails.GetOrderTransactionCost(Enumerations.TransactionType.SalesDelivery, SourceOrderLineId, QuantityDeliver, historicalCost, historicalQuantity, Enumerations.TransactionType.Journal)
                LoadProperty(_HistoricalQuantityInvoicedProperty, historicalQuantity)
                If historicalQuantity <> 0 Then
                    Dim historicalUnitCost As Decimal = Math.Round(historicalCost / (historicalQuantity * UnitOfMeasureFactor), 4, MidpointRounding.AwayFromZero)
                    If historicalUnitCost <> BaseUnitCost Then
                        LoadProperty(_BaseCostDifferenceProperty, Math.Round((BaseUnitCost - historicalUnitCost) * (historicalQuantity * UnitOfMeasureFactor), CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Turns an edit inside the tracking child into a Tracking property change. That re-runs
        ''' the Tracking rules and, through the dependency registered at the end of
        ''' AddBusinessRules, the QuantityDeliver rules, and it also sets the back-link in
        ''' PropertyHasChanged.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If TypeOf e.ChildObject Is TransactionLineTracking Then
                PropertyHasChanged(_TrackingProperty.Name)
            End If
        End Sub

        ''' <summary>
        ''' Decides per property whether the line may be edited. Properties not named here fall
        ''' through to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Dim result As Boolean
            If propertyName.Equals(_TrackingProperty.Name) Then
                ' Tracking is editable only when the product requires tracking for outgoing stock
                ' and the location is valid.
                result = ProductDetails.IsTrackingRequired(DirectCast(Me, ITrackingTransactionLine).StockIn) AndAlso LocationIsValid
            ElseIf propertyName.Equals(_LocationProperty.Name) AndAlso QuantityNetDelivered = 0 AndAlso QuantityNetInvoiced = 0 Then
                ' Location is always editable while nothing has been net delivered or net
                ' invoiced. Once either is non-zero, the base class decides.
                result = True
            ElseIf propertyName.Equals("Materials") Then
                ' Materials can only be edited when the assembly can be manufactured, including on
                ' delivery, at a valid location.
                result = LocationIsValid AndAlso AssemblyDetails.CanManufacture AndAlso AssemblyDetails.CanManufactureOnDelivery
            Else
                result = MyBase.CanWriteProperty(propertyName)
            End If
            Return result
        End Function

#Region " Shared "

        ''' <summary>
        ''' When the line has no sourcing yet, it creates one. In the ChangeSource state, when the
        ''' product differs from the one the sourcing was built for, it rebuilds the sourcing and
        ''' keeps only the method choice, with quantity and location passed as Nothing. Returns True
        ''' in every case, so this rule never marks the line invalid.
        ''' </summary>
        Private Shared Function UpdateSourceFromProduct(ByVal target As ICSalesDeliveryLine, e As RuleArgs) As Boolean
            If target.SourcedFrom Is Nothing Then
                target.LoadProperty(_SourcedFromProperty, SalesLineSourceProductFrom.GetObject(target))
            ElseIf target.RuleState = ValidationRuleState.ChangeSource AndAlso target.SourcedFrom.Product <> target.Account Then
                target.LoadProperty(_SourcedFromProperty, SalesLineSourceProductFrom.GetObject(target, target.SourcedFrom.MethodChoice, Nothing, Nothing))
            End If
            Return True
        End Function

#End Region

#Region " Validation "

        ''' <summary>
        ''' Lower priority numbers run first within a property. Dependencies added at the end make a
        ''' change to one property re-run another property's rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' When the account changes, rules run in this order: product validity (0), related
            ' properties (1), price (2), sourcing (3). Price and sourcing therefore read the
            ' details of the product just chosen.
            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf Validation.CommonRules.ValidSaleProduct, _AccountProperty, 0)

            ' Runs at priority 5 on the order quantity, after pricing at 1 and the
            ' ordered-against-delivered check at 3.
            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf CheckStopSalesOrder, _
                                 DirectCast(_QuantityOrderProperty, IPropertyInfo), 5)

            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf UpdateProductRelatedProperties, _
                                 DirectCast(_AccountProperty, IPropertyInfo), 1)

            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf UpdateProductPrice, _
                                          DirectCast(_AccountProperty, IPropertyInfo), 2)

            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf UpdateSourceFromProduct, _
                                          DirectCast(_AccountProperty, IPropertyInfo), 3)

            ' Price is also recalculated when the order quantity or unit changes, because either
            ' can change the applicable price.
            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf UpdateProductPrice, _
                                         DirectCast(_QuantityOrderProperty, IPropertyInfo), 1)

            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf UpdateProductPrice, _
                                         DirectCast(_UnitOfMeasureProperty, IPropertyInfo), 1)

            ' Location rules run in this order: validity (0), unit cost (1), manufacture quantity
            ' reset (3), material generation (5).
            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf ValidateLocation, _
                                 DirectCast(_LocationProperty, IPropertyInfo), 0)

            ' QuantityDeliver rules run in this order: sourcing (0), unit cost (1), stock on hand
            ' (2), material generation (5), material validation (10).
            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf UpdateSourceFromProduct, _
                                         DirectCast(_QuantityDeliverProperty, IPropertyInfo), 0)

            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf UpdateUnitCost, _
                                          DirectCast(_QuantityDeliverProperty, IPropertyInfo), 1)

            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf UpdateUnitCost, _
                                          DirectCast(_LocationProperty, IPropertyInfo), 1)

            ' A change of assembly recalculates cost at 3, alongside the manufacture reset and
            ' before material generation at 5.
            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf UpdateUnitCost, _
                           DirectCast(_AssemblyProperty, IPropertyInfo), 3)

            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf ValidateQtyOrderedVsDeliveredPlusAllocated, _
                                 DirectCast(_QuantityOrderProperty, IPropertyInfo), 3)

            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf ValidateStockOnHand, _
                                 DirectCast(_QuantityDeliverProperty, IPropertyInfo), 2)

            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf ValidateUOM, _
                                 DirectCast(_UnitOfMeasureProperty, IPropertyInfo), 0)

            ' Materials are regenerated on quantity, assembly or location changes at priority 5.
            ' On location and assembly, this comes after ResetQuantityManufacture at 3.
            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf GenerateMaterials, _
                                 DirectCast(_QuantityDeliverProperty, IPropertyInfo), 5)

            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf GenerateMaterials, _
                                 DirectCast(_AssemblyProperty, IPropertyInfo), 5)

            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf GenerateMaterials, _
                     DirectCast(_LocationProperty, IPropertyInfo), 5)

            ' Validates materials only after they have been regenerated at priority 5.
            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf ValidateMaterials, _
                                 DirectCast(_QuantityDeliverProperty, IPropertyInfo), 10)

            ' Resets the manufacture quantity before materials are regenerated from it.
            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf ResetQuantityManufacture, _
                                 DirectCast(_LocationProperty, IPropertyInfo), 3)

            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf ResetQuantityManufacture, _
                                 DirectCast(_AssemblyProperty, IPropertyInfo), 3)

            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf ValidDepositTaxCode, _
                                  DirectCast(_TaxCodeProperty, IPropertyInfo), 1)

            ' Materials is named by string because it has no registered property here. Editing
            ' materials re-checks the delivered quantity.
            ValidationRules.AddDependentProperty("Materials", "QuantityDeliver")
            ' A new account re-runs the location, delivered-quantity and unit rules. A new
            ' location or unit in turn re-runs the delivered-quantity rules, so stock, cost and
            ' materials are checked again.
            ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)
            ValidationRules.AddDependentProperty(_LocationProperty, _QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityDeliverProperty)

            'Common Validation Rules for WarnOnNegativeStock
            ValidationRules.AddRule(Of ICSalesDeliveryLine)(AddressOf WarnOnNegativeStock, DirectCast(_QuantityOrderProperty, IPropertyInfo), 10)
            ' Unit and location changes re-check the order quantity, so the negative-stock warning
            ' reflects the new unit and location.
            ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityOrderProperty)
            ValidationRules.AddDependentProperty(_LocationProperty, _QuantityOrderProperty)

            'Tracking Validation Rules
            ValidationRules.AddTrackingRules(Of ICSalesDeliveryLine)(_AccountProperty, _LocationProperty, _QuantityDeliverProperty, _TrackingProperty)
            ' Tracking edits re-run the delivered-quantity rules, so quantity and tracking stay
            ' checked against each other.
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityDeliverProperty)

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Protected so that instances come only from the factory methods below, through the data
        ''' portal.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Fetches as an inventory-type line, so Child_Fetch receives SalesLineType.IC.
        ''' </summary>
        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As ICSalesDeliveryLine
            Return DataPortal.FetchChild(Of ICSalesDeliveryLine)(edr, SalesLineType.IC, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As ICSalesDeliveryLine
            ' Creates an empty inventory line; Child_Create sets its line type.
            Return DataPortal.CreateChild(Of ICSalesDeliveryLine)()
        End Function

        Protected Friend Shared Function NewObject(ByVal source As ISalesTransactionLine) As ICSalesDeliveryLine
            ' Creates a line copied from another sales line; the matching Child_Create overload
            ' does the copying.
            Return DataPortal.CreateChild(Of ICSalesDeliveryLine)(source)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The line type is set before the base creation runs, so the base sees an inventory line.
        ''' </summary>
        Private Sub Child_Create()
            LoadProperty(_AccountTypeProperty, SalesLineType.IC)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Quantities are always copied. Product, description, location, unit and tax code are
        ''' copied only when the source is itself a product line, so a non-product source yields a
        ''' line with quantities only.
        ''' </summary>
        Private Sub Child_Create(source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, SalesLineType.IC)
            LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            If TypeOf source Is IProductDetail Then
                ' LoadProperty does not trigger rules, so price, cost and sourcing are not
                ' recalculated while values are copied.
                LoadProperty(_AccountProperty, source.Account)
                LoadProperty(_DescriptionProperty, source.Description)
                LoadProperty(_LocationProperty, source.Location)
                LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
                LoadProperty(_TaxCodeProperty, source.TaxCode)
            End If

            ' The base creation runs after the copies, so it sees the copied values.
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)

            ' Base fields, including Account, must load first, because the ProductDetails lookup
            ' below depends on them.
            OnFetch(edr, AccountType, currencyDetails)

            ' Sourcing is loaded only when the product is set up for sourcing and the delivered
            ' quantity is positive. Its columns are read as nullable values and passed through
            ' unchanged.
            If ProductDetails.SourceFromProduct > 0 AndAlso QuantityDeliver > 0 Then
                LoadProperty(_SourcedFromProperty, SalesLineSourceProductFrom.GetObject(Me, _
                                edr.GetNullableEnum(Of SourceFromProductChoice)("SourceFromProductChoiceId"), _
                                edr.GetNullableDecimal("SourceFromQuantity"), _
                                edr.GetNullableInteger("SourceFromLocationId")))
            End If

            ' Tracking is loaded for every fetched line, regardless of product type.
            LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))

        End Sub



        ''' <summary>
        ''' Insert and update share one path. OnInsertUpdate receives the posted flag, and
        ''' OnBeforeInsertUpdate above reacts to it.
        ''' </summary>
        Private Sub Child_Insert(ByVal parent As SalesDelivery, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_Update(ByVal parent As SalesDelivery, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        ''' <summary>
        ''' Deletion passes only the parent to the base handler.
        ''' </summary>
        Private Sub Child_DeleteSelf(ByVal parent As SalesDelivery, ByVal IsPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

#End Region

#End Region

    End Class

End Namespace
