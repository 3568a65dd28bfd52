Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Validation
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Common
Namespace Creditors.Transaction

    ''' <summary>
    ''' A purchase-return line for a stocked product, adding stock tracking and stock-value costing
    ''' to the base return line. Product, location and unit-of-measure details come from a shared
    ''' detail cache keyed by the line's ids, and most members here read the product details: unit
    ''' factor, negative-line rule, volume, weight and the tracking and validation rules. Through
    ''' ITrackingTransactionLine the line presents itself to tracking code as a PurchaseReturn with
    ''' a positive base-unit quantity, its supplier, date, tax-exclusive unit cost and document
    ''' number. DoProcess computes the base stock value, writes it back with a stored procedure,
    ''' adjusts the source order line for diminishing-stock products and then saves the tracking
    ''' child. Before each insert or update the tracking rows already stored for the line are
    ''' deleted. Instances are built only through the shared factory methods, which go through the
    ''' CSLA data portal; fetching loads the tracking child after the line's own fields.
    ''' </summary>
    <Serializable> _
    Public NotInheritable Class ICPurchaseReturnLine
        Inherits PurchaseReturnLine
        Implements ITrackingTransactionLine

#Region " Business Methods "

#Region "Public Properties"

        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
            Get
                ' Looked up on every read from the cache by the product id in Account; nothing is
                ' stored on the line. Many members below use the result without a null check, so
                ' Account should be set before they are read.
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Account)
            End Get
        End Property

        Public ReadOnly Property LocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                ' The same cache lookup, keyed by the Location id.
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                ' The same cache lookup, keyed by the UnitOfMeasure id; unlike the two properties
                ' above, it is not part of the tracking interface.
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

#End Region

#Region "Business Properties"

#Region "Property Definitions"

        ''' <summary>
        ''' Registered with CSLA so that replacing the tracking child raises PropertyHasChanged,
        ''' which rewires the child's back-reference to this line.
        ''' </summary>
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(ICPurchaseReturnLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))
        <Display([AutoGenerateField]:=False)> _
        Public Property Tracking As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

#End Region

        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                ' Comes from the product's own unit list for the line's UnitOfMeasure. With a
                ' factor of 12, a QuantityReturn of 2 becomes 24 base units in the tracking
                ' quantity.
                Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

#Region "Base Cost properties"
        ''' <summary>
        ''' In this class it is set only by CalculateBaseStockValue, so it keeps its loaded or
        ''' default value until the line is processed.
        ''' </summary>
        Private Shared ReadOnly _BaseStockValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(ICPurchaseReturnLine), New PropertyInfo(Of Decimal)("BaseStockValue"))
        Public Overrides ReadOnly Property BaseStockValue As Decimal
            Get
                Return GetProperty(_BaseStockValueProperty)
            End Get
        End Property


        ''' <summary>
        ''' Loaded only when some of the source order line has already been credited and the
        ''' recomputed unit value differs from the credited one; otherwise it keeps its previous
        ''' value.
        ''' </summary>
        Private Shared ReadOnly _BaseStockValueDifferenceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(ICPurchaseReturnLine), New PropertyInfo(Of Decimal)("BaseStockValueDifference"))
        Friend ReadOnly Property BaseStockValueDifference As Decimal
            Get
                Return GetProperty(_BaseStockValueDifferenceProperty)
            End Get
        End Property
#End Region

#End Region

#End Region

#Region "ITrackingTransactionLine Implementations"
        Private ReadOnly Property ITrackingTransactionLine_TransactionType As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                ' Constant PurchaseReturn. OnBeforeInsertUpdate uses this same value to find and
                ' delete the line's old tracking rows.
                Return Enumerations.TransactionType.PurchaseReturn
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_Quantity As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                ' Converted to base units, rounded to 4 decimals and made positive. For example,
                ' QuantityReturn -2.5 with factor 1.5 gives -3.75, which is reported as 3.75.
                Return Math.Abs(Decimal.Round(QuantityReturn * Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_DestinationLocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                ' No destination is reported; only LocationDetails gives a location for this line.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_Line As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return RootParent
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_SerialTracking As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                ' Reports False. CanWriteProperty passes this value to IsTrackingRequired when
                ' deciding whether Tracking may be set.
                Return False
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return Me.SourceLineId
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_SourceDocumentType As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                ' An empty source type falls back to Journal. Any other text is converted with
                ' ToFieldName and parsed by name, so text that matches no TransactionType member
                ' makes Enum.Parse throw.
                If String.IsNullOrEmpty(Me.SourceDocumentType) Then
                    Return Enumerations.TransactionType.Journal
                End If

                Return DirectCast([Enum].Parse(GetType(Enumerations.TransactionType), Me.SourceDocumentType.ToFieldName), TransactionType)
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_RuleState As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return Me.RuleState
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                ' Customer, job, service item and service request ids are all reported as 0; only
                ' the supplier id is filled for this line.
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                ' Gives 0 when supplier details are not available.
                Return If(Me.SupplierDetails IsNot Nothing, SupplierDetails.Id, 0)
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_JobId As Integer Implements ITrackingTransactionLine.JobId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_ServiceItemId As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_ServiceRequestId As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionDate As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                Return Me.TransactionDate
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                ' Tax-exclusive base cost per returned base quantity. For example, a total of 115
                ' with tax 15 over 4 units gives 25. SafeDivide handles the division so that a
                ' zero quantity is not divided directly.
                Return (Me.BaseTotal - Me.BaseTax).SafeDivide(Me.BaseQuantityReturn)
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionLineId As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return Me.Id
            End Get
        End Property
        Private ReadOnly Property WriteTrackingOnProcess As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                ' Tracking is written as part of processing; DoProcess ends by saving the tracking
                ' child.
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The transaction reference i.e. Invoice number
        ''' </summary>
        Private ReadOnly Property ITrackingTransactionLine_TransactionNumber As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                ' Reads the document number through the parent list's RootParent, and a line with
                ' no parent reports an empty string. The DirectCast throws if the parent is not an
                ' IPurchaseTransactionLineList.
                Return If(Me.Parent Is Nothing, String.Empty, DirectCast(Parent, IPurchaseTransactionLineList).RootParent.TransactionNumber)
            End Get
        End Property

        Private ReadOnly Property UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                ' Follows the product's own flag rather than any state on the line.
                Return ProductDetails.DoesTrackingNeedUpdating
            End Get
        End Property

        ''' <summary>
        ''' Backing auto-property for the interface; it starts as False.
        ''' </summary>
        <System.ComponentModel.DefaultValue(False)>
        Private Property TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging

        ''' <summary>
        ''' The line is never reported as part of a stocktake or a stock transfer.
        ''' </summary>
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
                ' Nothing converts to 0 for an Integer, so the reported child line id is 0.
                Return Nothing
            End Get
        End Property

#End Region

#Region "Overridable Properties"

        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                ' Only products that are not assemblies and are neither serial-tracked nor
                ' lot-tracked allow negative lines.
                Return Not ProductDetails.IsAssembly AndAlso Not ProductDetails.IsSerialTracked AndAlso Not ProductDetails.IsLotTracked
            End Get
        End Property

#End Region

#Region "Volume and Weight"

        Public Overrides ReadOnly Property TotalVolume As Volume
            Get
                ' With no product volume, the base class calculation is used. Otherwise the volume
                ' is BaseQuantity times the product's volume, in the product's measure; for
                ' example, 4 × 0.5 gives 2.
                If ProductDetails.Volume Is Nothing Then
                    Return MyBase.TotalVolume
                Else
                    Return New Volume With {.Value = BaseQuantity * ProductDetails.Volume.Value, .Measure = ProductDetails.Volume.Measure}
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property TotalWeight As Mass
            Get
                ' Same rule as TotalVolume, using the product's mass.
                If ProductDetails.Mass Is Nothing Then
                    Return MyBase.TotalWeight
                Else
                    Return New Mass With {.Value = BaseQuantity * ProductDetails.Mass.Value, .Measure = ProductDetails.Mass.Measure}
                End If
            End Get
        End Property

#End Region

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                ' Comes from the product, not from any text stored on the line.
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

        Public Overrides Sub DoProcess()
            ' Base processing runs first, before this line's costing and database write.
            MyBase.DoProcess()

            ''Process only if we have something to Process
            If QuantityReturn <> 0 Then
                ' This block is skipped when QuantityReturn is 0, but the tracking save below
                ' still runs. The value must be calculated before UpdateDatabaseAfterProcess,
                ' which writes BaseStockValue and HistoricalQuantityCredited.
                CalculateBaseStockValue()
                UpdateDatabaseAfterProcess()

                ' For diminishing-stock products, the returned quantity is applied to the source
                ' order line's quantities through TransactionHelper.
                If ProductDetails.IsDiminishingStock Then
                    TransactionHelper.UpdateTransactionQuantities(TransactionType.PurchaseReturn, SourceOrderLineId, QuantityReturn, 0, 0, TransactionType.Journal)
                End If
            End If

            ' Saves the tracking child with this line and True as arguments, after the line's own
            ' values have been written.
            DataPortal.UpdateChild(Me.Tracking, {Me, True})
        End Sub

        Protected Overrides Sub PropertyHasChanged(propertyName As String)
            MyBase.PropertyHasChanged(propertyName)

            ' Runs both when Tracking is replaced and, through OnChildChanged, when the child
            ' itself changes. It keeps the child's TrackingTransactionLine pointing at this line.
            If propertyName.Equals(_TrackingProperty.Name) AndAlso Me.Tracking IsNot Nothing Then
                Me.Tracking.TrackingTransactionLine = Me
            End If

        End Sub

        ''' <summary>
        ''' Runs before every insert or update. On posting, the tracking child is marked dirty so it
        ''' is treated as changed even when unedited; BypassPropertyChecks lets this happen without
        ''' property checks. Afterwards the stored tracking rows for this line's type and id are
        ''' always deleted.
        ''' </summary>
        Protected Overrides Sub OnBeforeInsertUpdate(IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)

            If IsPosted Then
                Using BypassPropertyChecks
                    If Tracking IsNot Nothing Then
                        Tracking.MarkAsDirty()
                    End If
                End Using
            End If

            ''Delete the old tracking for this transaction
            DeleteOldTrackingDetails(DirectCast(Me, ITrackingTransactionLine).TransactionType, DirectCast(Me, ITrackingTransactionLine).TransactionLineId)
        End Sub

        ''' <summary>
        ''' Without a source order line, or for a non-diminishing product, the stock cost at
        ''' Location for BaseQuantity is priced from the line's own base unit cost divided by the
        ''' unit factor and rounded to 4 decimals. The result is then rounded to base-currency
        ''' decimals; for example, a cost of 30 per unit with factor 12 gives 2.5 per base unit.
        ''' </summary>
        Private Sub CalculateBaseStockValue()
            If (Me.SourceOrderLineId = 0 OrElse Not Me.ProductDetails.IsDiminishingStock) Then
                LoadProperty(_BaseStockValueProperty, Decimal.Round(ProductDetails.GetStockCost(Location, 0, BaseQuantity, Decimal.Round(BaseUnitCostExclusiveWithDiscount / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero), TrackingCommon.GetSerialNumberIds(Me)), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

            ElseIf (Me.SourceOrderLineId <> 0 AndAlso Me.ProductDetails.IsDiminishingStock) Then
                ' With a diminishing source order line, the original Journal cost and quantity for
                ' that order line are fetched. If the original quantity is 0, the line's own cost
                ' is used; otherwise origCostExclusive ÷ origQuantity ÷ factor is used, so 100
                ' over 4 units with factor 1 gives 25.
                Dim origCostExclusive As Decimal = 0, origQuantity As Decimal = 0
                ProductDetails.GetOrderTransactionCost(TransactionType.PurchaseReturn, SourceOrderLineId, QuantityReturn, origCostExclusive, origQuantity, TransactionType.Journal)
                LoadProperty(_BaseStockValueProperty, Decimal.Round(ProductDetails.GetStockCost(Location, 0, BaseQuantity, If(origQuantity = 0, Decimal.Round(BaseUnitCostExclusiveWithDiscount / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero), origCostExclusive / origQuantity / UnitOfMeasureFactor), TrackingCommon.GetSerialNumberIds(Me)), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

                ' A second lookup on the same order line, of type PurchaseCredit, gives the cost
                ' and quantity already credited. The quantity is stored as
                ' HistoricalQuantityCredited and later written by UpdateDatabaseAfterProcess.
                Dim origCostExcTaxCredited As Decimal = 0, origQuantityCredited As Decimal = 0
                Me.ProductDetails.GetOrderTransactionCost(TransactionType.PurchaseReturn, Me.SourceOrderLineId, QuantityReturn, origCostExcTaxCredited, origQuantityCredited, TransactionType.PurchaseCredit)

                LoadProperty(Of Decimal)(PurchaseReturnLine._HistoricalQuantityCreditedProperty, origQuantityCredited)

                ' When some quantity was credited, the value is recomputed as a blend: credited
                ' cost plus ProductUnitCost for the uncredited remainder, averaged over
                ' QuantityReturn. For example, credited cost 50 for 2 units, a unit cost of 30 and
                ' a return of 5 give (50 + 30 × 3) / 5 = 28.
                If origQuantityCredited <> 0 Then
                    Dim StockValueCreditedExclusive As Decimal = 0
                    Dim ProductUnitCost As Decimal = Decimal.Round(ProductDetails.GetUnitCost(Location, 0, BaseQuantity, If(origQuantity = 0, Decimal.Round(UnitCostExclusiveWithDiscount / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero), origCostExclusive / origQuantity), TrackingCommon.GetSerialNumberIds(Me)), 4, MidpointRounding.AwayFromZero)
                    Dim originalCostExc As Decimal = 0
                    StockValueCreditedExclusive = Math.Round((origCostExcTaxCredited + (ProductUnitCost * (QuantityReturn - origQuantityCredited))) / QuantityReturn, 4, MidpointRounding.AwayFromZero)
                    LoadProperty(_BaseStockValueProperty, Decimal.Round(ProductDetails.GetStockCost(Location, 0, BaseQuantity, Decimal.Round(StockValueCreditedExclusive / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero), TrackingCommon.GetSerialNumberIds(Me)), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

                    ' Fetches the credited stock value for the source order line into
                    ' originalCostExc, using the [cr].[getPurchaseCreditStockValue] table
                    ' function.
                    Platform.Core.Transaction.TransactionHelper.GetCost("SELECT * FROM [cr].[getPurchaseCreditStockValue](@SourceOrderLineId)", SourceOrderLineId, Me.Quantity, originalCostExc, origQuantityCredited)

                    Dim UnitCostDifferenceInCreditCurrency As Decimal = Decimal.Round((BaseStockValue / QuantityReturn) - (originalCostExc / origQuantityCredited), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)

                    If UnitCostDifferenceInCreditCurrency <> 0 Then
                        LoadProperty(_BaseStockValueDifferenceProperty, Decimal.Round(UnitCostDifferenceInCreditCurrency * origQuantityCredited, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                    End If
                End If
            End If
        End Sub

        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            ' Edits inside the tracking child are handled the same way as replacing it, so rules
            ' and the back-reference both stay current.
            If TypeOf e.ChildObject Is TransactionLineTracking Then
                PropertyHasChanged(_TrackingProperty.Name)
            End If
        End Sub

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Tracking is writable only when the product requires tracking. UnitOfMeasure is
            ' always writable when there is no source order line; every other case defers to the
            ' base class.
            If propertyName.Equals(_TrackingProperty.Name) Then
                Return ProductDetails.IsTrackingRequired(DirectCast(Me, ITrackingTransactionLine).StockIn)
            ElseIf propertyName.Equals(PurchaseLine(Of PurchaseReturnLine)._UnitOfMeasureProperty.Name) AndAlso SourceOrderLineId = 0 Then
                Return True
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' The numbers are rule priorities. For Account, the validity check (0) runs before the
            ' product-related update (1), which runs before the cost update (2), so the costs see
            ' the new product's fields.
            ValidationRules.AddRule(Of ICPurchaseReturnLine)(AddressOf CommonRules.ValidPurchaseProduct, _AccountProperty, 0)
            ValidationRules.AddRule(Of ICPurchaseReturnLine)(AddressOf CheckStopPurchaseOrder, _QuantityBackOrderProperty, 5)
            ValidationRules.AddRule(Of ICPurchaseReturnLine)(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)
            ValidationRules.AddRule(Of ICPurchaseReturnLine)(AddressOf ValidateLocation, _LocationProperty, 0)
            ValidationRules.AddRule(Of ICPurchaseReturnLine)(AddressOf ValidateStockOnHand, _QuantityReturnProperty, 1)
            ValidationRules.AddRule(Of ICPurchaseReturnLine)(AddressOf UpdateProductCostProperties, _AccountProperty, 2)
            ValidationRules.AddRule(Of ICPurchaseReturnLine)(AddressOf UpdateProductCostProperties, _QuantityReturnProperty, 2)
            ValidationRules.AddRule(Of ICPurchaseReturnLine)(AddressOf UpdateProductCostProperties, _UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(Of ICPurchaseReturnLine)(AddressOf UpdateProductCostProperties, _LocationProperty, 2)
            ValidationRules.AddRule(Of ICPurchaseReturnLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)
            'Back Order related rules
            ValidationRules.AddRule(Of ICPurchaseReturnLine)(AddressOf ValidateSupplierOrderQuantity, _QuantityBackOrderProperty, 1)
            ValidationRules.AddRule(Of ICPurchaseReturnLine)(AddressOf ValidateStockOnHand, _QuantityReturnProperty, 1)

            ' Changing Account re-runs the rules for location, return quantity, unit and
            ' back-order quantity, because all of them depend on the product.
            ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _QuantityReturnProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _QuantityBackOrderProperty)

            ' A new location re-runs the QuantityReturn rules, including the stock-on-hand check.
            ValidationRules.AddDependentProperty(_LocationProperty, _QuantityReturnProperty)

            ' Tracking rules span product, location, quantity and tracking. A change to Tracking
            ' also re-validates QuantityReturn.
            ValidationRules.AddTrackingRules(Of ICPurchaseReturnLine)(_AccountProperty, _LocationProperty, _QuantityReturnProperty, _TrackingProperty)
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityReturnProperty)

        End Sub

#End Region

        Public Sub UpdateTrackingDetails(target As Core.Transaction.ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
            ' The tracking child is rebuilt from the target only while rules are in the OnFetch or
            ' OnUpdate state; in other states the call does nothing. BypassPropertyChecks lets the
            ' assignment skip the CanWriteProperty restriction.
            If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.OnUpdate Then
                Using BypassPropertyChecks
                    Me.Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub

#Region " Data Access & Factory Methods "

        ''' <summary>
        ''' Protected so that instances come only from the factory methods below.
        ''' </summary>
        Protected Sub New()
            ' require use of factory method 
        End Sub

        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As ICPurchaseReturnLine
            ' Passes PurchaseLineType.IC as the account type that Child_Fetch receives.
            Return DataPortal.FetchChild(Of ICPurchaseReturnLine)(edr, PurchaseLineType.IC, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As ICPurchaseReturnLine
            Return DataPortal.CreateChild(Of ICPurchaseReturnLine)()
        End Function

        Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As ICPurchaseReturnLine
            Return DataPortal.CreateChild(Of ICPurchaseReturnLine)(source)
        End Function

        Private Sub Child_Create()
            ' The IC account type is loaded before base creation, so the base defaults already see
            ' it.
            LoadProperty(Of Enumerations.PurchaseLineType)(PurchaseLine(Of PurchaseReturnLine)._AccountTypeProperty, PurchaseLineType.IC)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(source As IPurchaseTransactionLine)
            LoadProperty(Of Enumerations.PurchaseLineType)(PurchaseLine(Of PurchaseReturnLine)._AccountTypeProperty, PurchaseLineType.IC)
            ' The return and back-order quantities are copied from the source before base creation
            ' runs with the same source.
            LoadProperty(Of Decimal)(PurchaseLine(Of PurchaseReturnLine)._QuantityReturnProperty, source.QuantityReturn)
            LoadProperty(Of Decimal)(PurchaseLine(Of PurchaseReturnLine)._QuantityBackOrderProperty, source.QuantityBackOrder)

            MyBase.Child_Create(source)
        End Sub

        ''' <summary>
        ''' The product, location, pricing method and unit are read from their reader columns before
        ''' the base OnFetch. Tracking is built last, from the fully loaded line.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, accountType As PurchaseLineType, currencyDetails As CurrencyDetailInfo)
            With edr
                LoadProperty(Of Integer)(PurchaseLine(Of PurchaseReturnLine)._AccountProperty, .GetInteger("ProductId"))
                LoadProperty(Of Integer)(PurchaseLine(Of PurchaseReturnLine)._LocationProperty, .GetInteger("LocationId"))
                LoadProperty(Of Enumerations.PricingMethod)(PurchaseLine(Of PurchaseReturnLine)._PricingMethodProperty, .GetEnum(Of Enumerations.PricingMethod)("PricingMethodId"))
                LoadProperty(Of Integer)(PurchaseLine(Of PurchaseReturnLine)._UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
            End With

            OnFetch(edr, accountType, currencyDetails)
            LoadProperty(Of TransactionLineTracking)(_TrackingProperty, TransactionLineTracking.GetObject(Me))
        End Sub

        ''' <summary>
        ''' Insert and update share OnInsertUpdate with the posting flag; OnBeforeInsertUpdate above
        ''' hooks into that path.
        ''' </summary>
        Private Sub Child_Insert(parent As PurchaseReturn, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_Update(parent As PurchaseReturn, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_DeleteSelf(parent As PurchaseReturn, IsPosted As Boolean)
            ' The posting flag is not passed on; only the parent reaches OnDeleteSelf.
            OnDeleteSelf(parent)
        End Sub

        ''' <summary>
        ''' Writes the processed values to the line's row through [cr].[updatePurchaseReturnLine]:
        ''' the credited quantity and the base and foreign stock values. It opens its own company
        ''' connection and relies on CalculateBaseStockValue having run first.
        ''' </summary>
        Private Sub UpdateDatabaseAfterProcess()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[updatePurchaseReturnLine]"
                    With cmd
                        .Parameters.AddWithValue("@PurchaseReturnLineId", Me.Id)
                        .Parameters.AddWithValue("@QuantityCredited", Me.HistoricalQuantityCredited)
                        .Parameters.AddWithValue("@StockValue", Me.BaseStockValue)
                        .Parameters.AddWithValue("@ForeignStockValue", Me.StockValue)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
