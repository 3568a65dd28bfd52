' Models a purchase invoice line whose Account holds a service request id and whose Account2 holds
' a product id, extending the general purchase invoice line. Product, service request and
' unit-of-measure details are looked up in the shared detail cache by those ids, and they drive
' weight, volume, the negative-line rule, write permissions and tracking. DoProcess reads
' historical delivered quantity, cost and charge through a SQL function, stores per-unit averages,
' writes the delivered quantity back through a stored procedure and then updates the source
' purchase order quantities. Serial/lot tracking lives in a child TransactionLineTracking object:
' it is loaded after the base fetch, pointed back at this line whenever it changes, and forced
' dirty on posting so that it is saved. Each data portal create method sets the line type to SV
' before handing over to the base class.
Imports System.ComponentModel
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.DataSource
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Forms
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Core.Warnings
Imports Calvefen.Vision.Platform.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Service.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

    ''' <summary>
    ''' Sealed line type; the constructor is protected, so instances come only from the factory
    ''' methods through the data portal.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SVPurchaseInvoiceLine
        Inherits PurchaseInvoiceLine
        Implements IServiceRequestDetail, IProductDetail, ITrackingTransactionLine

#Region "Properties"

        ''' <summary>
        ''' Backing field for ITrackingTransactionLine.TrackingIsChanging. It is a plain field
        ''' rather than a registered property, so setting it raises no PropertyChanged and runs no
        ''' rules.
        ''' </summary>
        Private _TrackingIsChanging As Boolean

        ''' <summary>
        ''' Filled only by DoProcess through LoadProperty and publicly read-only, so it stays at the
        ''' Decimal default of zero until the line has been processed.
        ''' </summary>
        Protected Shared ReadOnly _AverageUnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SVPurchaseInvoiceLine), New PropertyInfo(Of Decimal)("AverageUnitCost"))
        Protected Shared ReadOnly _AverageUnitChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SVPurchaseInvoiceLine), New PropertyInfo(Of Decimal)("AverageUnitCharge"))
        ''' <summary>
        ''' Private registration; its Name is matched in OnChildChanged, PropertyHasChanged and
        ''' CanWriteProperty and is used in the tracking rules.
        ''' </summary>
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(SVPurchaseInvoiceLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))

#End Region

#Region "Inherited Properties"

        Public ReadOnly Property ServiceRequestDetails() As ServiceRequestDetailInfo Implements IServiceRequestDetail.ServiceRequestDetails
            Get
                ' Account holds the service request id, so the cached service request details are
                ' keyed by it.
                Return DetailInfoCache.GetCache().GetObject(Of ServiceRequestDetailInfo)(Me.Account)
            End Get
        End Property

        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                ' Account2 holds the product id; most product-dependent members below read through
                ' this lookup.
                Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Me.Account2)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                ' The factor converts the selected unit into the product's base unit; the tracked
                ' quantity and tracked unit cost below both depend on it.
                Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property TotalVolume As Volume
            Get
                ' Without a product volume the base calculation is used; otherwise base quantity
                ' times per-unit volume, in the product's measure, e.g. BaseQuantity 4 and volume
                ' 0.5 gives 2.
                If ProductDetails.Volume Is Nothing Then Return MyBase.TotalVolume

                Return New Volume With {.Value = BaseQuantity * ProductDetails.Volume.Value,
                                        .Measure = ProductDetails.Volume.Measure}

            End Get
        End Property

        Public Overrides ReadOnly Property TotalWeight() As Mass
            Get
                ' Same pattern as TotalVolume: BaseQuantity 10 with a per-unit mass of 1.2 gives
                ' 12 in the product's mass measure.
                If Me.ProductDetails.Mass Is Nothing Then Return MyBase.TotalWeight

                Return New Mass With {.Value = BaseQuantity * ProductDetails.Mass.Value,
                                      .Measure = ProductDetails.Mass.Measure}

            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription() As String
            Get
                Return Me.ProductDetails.ExtendedDescription
            End Get
        End Property

        Public ReadOnly Property AverageUnitCost() As Decimal
            Get
                Return ReadProperty(_AverageUnitCostProperty)
            End Get
        End Property

        Public ReadOnly Property AverageUnitCharge() As Decimal
            Get
                Return ReadProperty(_AverageUnitChargeProperty)
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                ' Negative quantities are allowed only when the product is neither an assembly nor
                ' serial tracked nor lot tracked; any one of these flags disables them.
                Return Me.ProductDetails.IsAssembly = False AndAlso
                    Me.ProductDetails.IsSerialTracked = False AndAlso
                    Me.ProductDetails.IsLotTracked = False

            End Get
        End Property

#End Region

#Region "Methods"

        Public Overrides Sub DoProcess()
            ' The base processing runs first; the steps below add the service-line cost and
            ' quantity updates.
            MyBase.DoProcess()

            ' A zero invoiced quantity skips the cost lookup, the database write and the order
            ' quantity update entirely.
            If Me.QuantityInvoice = 0 Then Exit Sub

            ' These locals are passed to GetCost and read back afterwards, so the values loaded
            ' below come from that call.
            Dim averageCost As Decimal = Nothing
            Dim historicalQuantityDelivered As Decimal = Nothing
            Dim historicalCharge As Decimal? = 0

            ' The table-valued function is called with the source order line id; String.Format
            ' only inserts the function name into the SELECT.
            Core.Transaction.TransactionHelper.GetCost(
                String.Format("SELECT * FROM {0}(@SourceOrderLineId)", "[cr].[getPurchaseDeliveryInvoiceUnitCost]"),
                Me.SourceOrderLineId, Me.QuantityInvoice, averageCost, historicalQuantityDelivered, historicalCharge)

            Me.LoadProperty(_HistoricalQuantityDeliveredProperty, historicalQuantityDelivered)
            ' Totals are converted to per-unit averages over the historical delivered quantity,
            ' e.g. a cost of 150 over 30 delivered gives 5.
            Me.LoadProperty(_AverageUnitCostProperty, averageCost.SafeDivide(historicalQuantityDelivered))
            Me.LoadProperty(_AverageUnitChargeProperty, historicalCharge.Value.SafeDivide(historicalQuantityDelivered))

            ' Must run after HistoricalQuantityDelivered is loaded above, because the stored
            ' procedure receives that value.
            UpdateDatabaseAfterProcess()

            'Update Purchase Order Quantity
            Core.Transaction.TransactionHelper.UpdateTransactionQuantities(TransactionType.PurchaseInvoice, SourceOrderLineId, QuantityInvoice, 0D, 0, TransactionType.Journal)

        End Sub

        ''' <summary>
        ''' Writes the processed delivered quantity for this line id back through a stored
        ''' procedure; both the connection manager and the command are disposed by the Using blocks.
        ''' </summary>
        Protected Sub UpdateDatabaseAfterProcess()

            Using ecm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = ecm.Connection.CreateCommand

                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[cr].[updatePurchaseInvoiceLine]"

                    With cm
                        .Parameters.AddWithValue("@PurchaseInvoiceLineId", Me.Id)
                        .Parameters.AddWithValue("@QuantityDelivered", Me.HistoricalQuantityDelivered)
                        ' Stock values are sent as zero for this line type, in both home and
                        ' foreign currency.
                        .Parameters.AddWithValue("@StockValue", 0D)
                        .Parameters.AddWithValue("@ForeignStockValue", 0D)
                        .Parameters.AddWithValue("@ApplicationKey", "Vision453609U")

                        .ExecuteNonQuery()
                    End With

                End Using
            End Using

        End Sub

        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            ' A change inside the tracking child is reported as a change of the Tracking property,
            ' so the PropertyHasChanged override below runs for it.
            MyBase.OnChildChanged(e)

            If TypeOf e.ChildObject Is TransactionLineTracking Then
                Me.PropertyHasChanged(_TrackingProperty.Name)
            End If

        End Sub

        Protected Overrides Sub PropertyHasChanged(propertyName As String)
            MyBase.PropertyHasChanged(propertyName)

            ' Points the tracking object back at this line after it is replaced or edited, e.g.
            ' after UpdateTrackingDetails assigns a freshly fetched tracking object.
            If propertyName.Equals(_TrackingProperty.Name) AndAlso Me.Tracking IsNot Nothing Then
                Me.Tracking.TrackingTransactionLine = Me
            End If

        End Sub

        Protected Overrides Sub OnBeforeInsertUpdate(IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)

            ' Only on posting is tracking forced dirty; BypassPropertyChecks suppresses property
            ' rule and authorization checks while doing so.
            If IsPosted Then
                'Mark Tracking as dirty so that it gets saved whether it has changed or not.
                Using BypassPropertyChecks
                    If Me.Tracking IsNot Nothing Then Me.Tracking.MarkAsDirty()
                End Using
            End If

            ' Previous tracking details for this transaction type and line id are deleted on every
            ' insert or update, posted or not.
            DeleteOldTrackingDetails(Me.TransactionType, DirectCast(Me, Core.Transaction.ITrackingTransactionLine).TransactionLineId)

        End Sub

        ''' <summary>
        ''' Write access per property: Location is never writable, Charge always is, the product
        ''' always is, and the unit of measure only while LineUsed is False; every other property
        ''' falls through to the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName.Equals(PurchaseInvoiceLine._LocationProperty.Name) Then
                Return False

            ElseIf propertyName.Equals(PurchaseInvoiceLine._ChargeProperty.Name) Then
                Return True

            ElseIf propertyName.Equals(PurchaseInvoiceLine._Account2Property.Name) OrElse
                (propertyName.Equals(PurchaseInvoiceLine._UnitOfMeasureProperty.Name) AndAlso Me.LineUsed = False) Then
                Return True

            ElseIf propertyName.Equals(_TrackingProperty.Name) Then
                ' StockIn is always False for this line, so this asks whether the product requires
                ' tracking for outgoing stock.
                Return Me.ProductDetails.IsTrackingRequired(DirectCast(Me, Core.Transaction.ITrackingTransactionLine).StockIn)

            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

        ''' <summary>
        ''' The trailing number on each rule is its CSLA priority; lower numbers run first, so
        ''' validation rules at 0 run before the update rules at 1 and 2 on the same property.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            'Account - Service Request
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf ValidateServiceRequest, _AccountProperty, 0)
            ' Service request related values are updated at priority 2, after
            ' ValidateServiceRequest at priority 0 on the same property.
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf UpdateServiceRequestRelatedProperties, _AccountProperty, 2)

            'Account2 -Product
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf Validation.CommonRules.ValidPurchaseProduct, _Account2Property, 0)
            ' Product validation runs in two steps: the purchase product check at 0, then the
            ' service product check at 1.
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf Validation.CommonRules.ValidServiceProduct, _Account2Property, 1)

            'Quantity Order - Service Request Stop Purchase Order
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf CheckStopPurchaseOrder, _QuantityOrderProperty, 5)

            'Quantity Invoice - Update Charge
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf UpdateCharge, _QuantityInvoiceProperty, 2)

            'Account2  - Update Charge
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf UpdateCharge, _Account2Property, 2)
            ' UpdateCharge is attached to every pricing input (quantity invoiced, product, service
            ' request, unit of measure and charge itself), so the charge is recalculated whenever
            ' any of them changes.
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf UpdateCharge, _AccountProperty, 2)
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf UpdateCharge, _UnitOfMeasureProperty, 2)
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf UpdateCharge, _ChargeProperty, 2)

            'Account2 Required
            Me.ValidationRules.AddRule(Of IPurchaseTransactionLine)(AddressOf Account2Required, _Account2Property, -1)

            'Account2- Product
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf UpdateProductRelatedProperties, _Account2Property, 1)
            ' On Account2 the related properties update at priority 1 before the cost properties
            ' at priority 2; Account2Required sits at -1, ahead of both.
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf UpdateProductCostProperties, _Account2Property, 2)
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf UpdateProductCostProperties, _QuantityOrderProperty, 1)

            'Unit of Measure - Validation
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf UpdateProductCostProperties, _UnitOfMeasureProperty, 2)
            ' No priority is given, so this rule uses the default priority.
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)

            'Quantity Order - Validate over order
            Me.ValidationRules.AddRule(Of SVPurchaseInvoiceLine)(AddressOf ValidateSupplierOrderQuantity, _QuantityOrderProperty, 1)

            'Dependent Properties
            Me.ValidationRules.AddDependentProperty(_Account2Property, _QuantityDeliverProperty)
            ' Changing the product re-checks delivered quantity, unit of measure and ordered
            ' quantity, because their rules depend on product details.
            Me.ValidationRules.AddDependentProperty(_Account2Property, _UnitOfMeasureProperty)
            Me.ValidationRules.AddDependentProperty(_Account2Property, _QuantityOrderProperty)

            'Tracking Rules
            Me.ValidationRules.AddTrackingRules(Of SVPurchaseInvoiceLine)(_Account2Property, _LocationProperty, _QuantityDeliverProperty, _TrackingProperty)

            'Tracking - Quantity Dependent Property
            Me.ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityDeliverProperty)
        End Sub

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Protected so that callers go through GetObject and NewObject.
        ''' </summary>
        Protected Sub New()
            ' Prevent direct creation
        End Sub

        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As SVPurchaseInvoiceLine
            ' The data portal routes this to Child_Fetch with the reader, the SV line type and the
            ' currency details.
            Return DataPortal.FetchChild(Of SVPurchaseInvoiceLine)(edr, PurchaseLineType.SV, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As SVPurchaseInvoiceLine
            ' The data portal routes this to the parameterless Child_Create.
            Return DataPortal.CreateChild(Of SVPurchaseInvoiceLine)()
        End Function

        Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As SVPurchaseInvoiceLine
            ' Routed to Child_Create(source), which copies the quantities from an existing
            ' purchase line.
            Return DataPortal.CreateChild(Of SVPurchaseInvoiceLine)(source)
        End Function

#End Region

#Region "Data Access"

        Private Sub Child_Create()
            ' The SV line type is loaded before the base initialisation runs.
            Me.LoadProperty(_AccountTypeProperty, PurchaseLineType.SV)
            MyBase.Child_Create()

        End Sub

        Private Sub Child_Create(source As IPurchaseTransactionLine)
            Me.LoadProperty(_AccountTypeProperty, PurchaseLineType.SV)
            ' The quantities are loaded directly with LoadProperty, so no rules fire, before the
            ' base copies the rest of the source line.
            Me.LoadProperty(_QuantityInvoiceProperty, source.QuantityInvoice)
            Me.LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            Me.LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

            MyBase.Child_Create(source)

        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, accountType As PurchaseLineType, currencyDetails As CurrencyDetailInfo)

            ' The service request and product ids are read from their own columns into the generic
            ' Account and Account2 properties.
            With edr
                Me.LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))   'AccountId
                Me.LoadProperty(_Account2Property, .GetInteger("ProductId"))  'AccountDescriptionId
                Me.LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                Me.LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                Me.LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
            End With

            ' The shared columns are loaded by the base fetch before tracking is read, so the line
            ' handed to TransactionLineTracking.GetObject already carries those fields.
            Me.OnFetch(edr, accountType, currencyDetails)

            'Load Tracking Information
            Me.LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(DirectCast(Me, ITrackingTransactionLine)))

        End Sub

        Private Sub Child_Insert(parent As PurchaseInvoice, isPosted As Boolean)
            ' Insert and update share the same path, differing only in the data portal method that
            ' is called.
            Me.OnInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_Update(parent As PurchaseInvoice, isPosted As Boolean)
            Me.OnInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_DeleteSelf(parent As PurchaseInvoice, isPosted As Boolean)
            ' isPosted is accepted to match the data portal call but is not passed on.
            Me.OnDeleteSelf(parent)
        End Sub

#End Region


#Region "ITransactionTrackingLine"

        Private ReadOnly Property ITrackingTransactionLine_DestinationLocationDetails() As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                ' This line reports no destination location.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionParent() As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                ' The root transaction of the object graph acts as the tracking parent.
                Return Me.RootParent
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_StockIn() As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_SourceDocumentType As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                ' An empty source document type maps to Journal; otherwise the text is converted
                ' by ToFieldName and parsed, and Enum.Parse throws when no TransactionType member
                ' matches.
                If String.IsNullOrEmpty(Me.SourceDocumentType) Then Return TransactionType.Journal
                Return [Enum].Parse(GetType(TransactionType), Me.SourceDocumentType.ToFieldName)
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_RuleState As Validation.ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return Me.RuleState
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_CustomerId() As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_SupplierId() As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                ' Returns 0 when no supplier details are available.
                If Me.SupplierDetails IsNot Nothing Then Return Me.SupplierDetails.Id
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_JobId() As Integer Implements ITrackingTransactionLine.JobId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_ServiceItemId() As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                ' The service item is taken from the cached service request details of Account.
                Return Me.ServiceRequestDetails.ServiceItem.Id
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_ServiceRequestId() As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return Me.Account
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionDate() As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                Return Me.TransactionDate
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TrackedUnitCost() As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                ' Cost per base unit, always positive, e.g. BaseUnitCostExclusive -24 with factor
                ' 12 gives 2.
                Return Math.Abs(Me.BaseUnitCostExclusive.SafeDivide(Me.UnitOfMeasureFactor))
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionLineId() As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_WriteTrackingOnProcess As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionNumber As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                ' A detached line has no transaction number; otherwise it comes from the root
                ' transaction of the owning line list.
                If Me.Parent Is Nothing Then Return String.Empty
                Return DirectCast(Me.Parent, IPurchaseTransactionLineList).RootParent.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                ' Whether tracking needs updating is decided entirely by the product details.
                Return Me.ProductDetails.DoesTrackingNeedUpdating
            End Get
        End Property

        ''' <summary>
        ''' DefaultValue is descriptive metadata only; the field itself starts as False.
        ''' </summary>
        <DefaultValue(False)>
        Private Property ITrackingTransactionLine_TrackingIsChanging() As Boolean Implements ITrackingTransactionLine.TrackingIsChanging
            Get
                Return _TrackingIsChanging
            End Get
            Set(value As Boolean)
                _TrackingIsChanging = value
            End Set
        End Property

        Private ReadOnly Property ITrackingTransactionLine_IncludedInStocktake() As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_IncludedInStockTransfer() As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_Quantity() As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                ' Delivered quantity in base units, rounded to 4 places away from zero and made
                ' positive, e.g. -2.5 with factor 12 gives 30.
                Return Math.Abs(Decimal.Round(Me.QuantityDeliver * Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_ChildLineId() As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_LocationDetails() As Inventory.LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                ' Always the same cached location, regardless of the line's Location, which
                ' CanWriteProperty keeps read-only.
                Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(-2)
            End Get
        End Property

        ''' <summary>
        ''' Setting this goes through SetProperty, so the change passes through the
        ''' PropertyHasChanged override above.
        ''' </summary>
        Public Property Tracking() As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

        Public ReadOnly Property TransactionType() As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                ' Fixed as PurchaseInvoice; OnBeforeInsertUpdate uses it to select which tracking
                ' details to delete.
                Return Core.Enumerations.TransactionType.PurchaseInvoice
            End Get
        End Property

        Public Sub UpdateTrackingDetails(target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
            ' Tracking is rebuilt from the target only while the line is fetching or reacting to a
            ' property change; in any other rule state the call does nothing.
            If Me.RuleState = ValidationRuleState.OnFetch OrElse Me.RuleState = ValidationRuleState.PropertyHasChanged Then
                Using BypassPropertyChecks
                    Me.Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub

#End Region

    End Class

End Namespace
