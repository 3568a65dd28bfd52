' Defines the stock-item line of a purchase credit, meaning goods returned to a supplier. The line
' reads product, location and unit details from a shared cache, and it exposes a tracking child
' through a set of private interface members. When the credit is processed, DoProcess runs the
' base processing and then values the returned stock with CalculateBaseStockValue. It writes that
' value and the returned quantity back through a stored procedure and, for diminishing-stock
' products, updates the source order line's quantities. Rules, dependent properties and the
' tracking child's back-reference keep the line consistent while it is edited, fetched or saved.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Inventory
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Core.Common
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Extensions
Imports System.ComponentModel


Namespace Creditors.Transaction

    <Serializable()> _
    Public NotInheritable Class ICPurchaseCreditLine
        Inherits PurchaseCreditLine
        Implements Core.Transaction.ITrackingTransactionLine

#Region "Properties"

#Region "Properties - Detail Info"

        ''' <summary>
        ''' Each read looks the product up again in the shared DetailInfoCache by the line's Account
        ''' id, so nothing is held on the line and a changed Account is seen at once.
        ''' </summary>
        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Account)
            End Get
        End Property

        ''' <summary>
        ''' The location is resolved from the cache by the Location id on each read, like the
        ''' product details above.
        ''' </summary>
        Public ReadOnly Property LocationDetails() As LocationDetailInfo Implements Core.Transaction.ITrackingTransactionLine.LocationDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property

        ''' <summary>
        ''' The unit of measure is resolved from the cache by the UnitOfMeasure id on each read.
        ''' </summary>
        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

#End Region

#Region "Properties - Overridable"

#Region "Properties - Overrides - Charges and UOM"

        ''' <summary>
        ''' The value is loaded only by CalculateBaseStockValue through LoadProperty, so the
        ''' read-only property below has no setter and raises no rule checks.
        ''' </summary>
        Private Shared ReadOnly _BaseStockValueProperty As Csla.PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(ICPurchaseCreditLine), New Csla.PropertyInfo(Of Decimal)("BaseStockValue"))
        Public Overrides ReadOnly Property BaseStockValue() As Decimal
            Get
                Return GetProperty(_BaseStockValueProperty)
            End Get
        End Property


        ''' <summary>
        ''' The factor comes from the product's own unit-of-measure list for the selected unit. It
        ''' converts line units to base units, for example a carton factor of 12 turns 3 cartons
        ''' into 36.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

#End Region

#Region "Properties - Overrides - Business Logic"

        ''' <summary>
        ''' Negative lines are refused for assemblies and for serial- or lot-tracked products, and
        ''' allowed for all other products.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                Return Not (Me.ProductDetails.IsAssembly OrElse Me.ProductDetails.IsSerialTracked OrElse Me.ProductDetails.IsLotTracked)
            End Get
        End Property

#End Region

#Region "Properties - Overrides - Volume and Mass"

        ''' <summary>
        ''' The per-unit volume is scaled by BaseQuantity and keeps the product's measure, for
        ''' example 24 base units at 0.5 each give 12. When the product has no volume, the base
        ''' class result is used.
        ''' </summary>
        Public Overrides ReadOnly Property TotalVolume() As Volume
            Get
                If Me.ProductDetails.Volume Is Nothing Then
                    Return MyBase.TotalVolume
                Else
                    Return New Volume With {.Value = Me.BaseQuantity * Me.ProductDetails.Volume.Value, .Measure = Me.ProductDetails.Volume.Measure}
                End If
            End Get
        End Property

        ''' <summary>
        ''' The weight is worked out the same way as TotalVolume, from the product's per-unit mass,
        ''' and falls back to the base class when no mass is set.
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

#End Region

        Public Overrides ReadOnly Property ExtendedDescription() As String
            Get
                Return Me.ProductDetails.ExtendedDescription
            End Get
        End Property

#End Region

#Region "Properties - Tracking"

#Region "Properties - Tracking - Business Logic"

        ''' <summary>
        ''' The tracking child holds the line's tracking details. The line keeps it tied to itself
        ''' through PropertyHasChanged and OnChildChanged.
        ''' </summary>
        Private Shared ReadOnly _TrackingProperty As Csla.PropertyInfo(Of Core.Transaction.Tracking.TransactionLineTracking) = RegisterProperty(Of Core.Transaction.Tracking.TransactionLineTracking)(GetType(ICPurchaseCreditLine), New Csla.PropertyInfo(Of Core.Transaction.Tracking.TransactionLineTracking)("Tracking"))
        Public Overloads Property Tracking() As Core.Transaction.Tracking.TransactionLineTracking Implements Core.Transaction.ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(Of Core.Transaction.Tracking.TransactionLineTracking)(_TrackingProperty)
            End Get
            Set(ByVal value As Core.Transaction.Tracking.TransactionLineTracking)
                SetProperty(Of Core.Transaction.Tracking.TransactionLineTracking)(_TrackingProperty, value)
            End Set
        End Property

#End Region

#Region "Properties - Tracking - ITrackingTransactionLine"

        ''' <summary>
        ''' This field backs the private TrackingIsChanging interface property, so it is reachable
        ''' only through ITrackingTransactionLine.
        ''' </summary>
        Private _TrackingIsChanging As Boolean

#End Region

#End Region

#End Region

#Region "Methods"

#Region "Methods - Overrides - Process / Business Logic"

        ''' <summary>
        ''' The base processing runs first. Everything after it is skipped when nothing is credited,
        ''' so CalculateBaseStockValue is never reached from here with a zero QuantityCredit.
        ''' </summary>
        Public Overrides Sub DoProcess()
            MyBase.DoProcess()
            If Me.QuantityCredit <> 0 Then
                ' The value must be calculated before UpdateDatabaseAfterProcess, which writes
                ' BaseStockValue and HistoricalQuantityReturned as they stand.
                CalculateBaseStockValue()
                UpdateDatabaseAfterProcess()

                If Me.ProductDetails.IsDiminishingStock Then
                    ' The credited quantity is recorded against the source order line, with the
                    ' discounted base unit cost and the supplier currency's decimal places.
                    Core.Transaction.TransactionHelper.UpdateTransactionQuantities(TransactionType.PurchaseCredit, Me.SourceOrderLineId, Me.QuantityCredit, Me.BaseUnitCostExclusiveWithDiscount, SupplierDetails.Group.Currency.Decimals, TransactionType.Journal)
                End If
            End If
        End Sub

#End Region

#Region "Methods - Overrides - Transaction Line"

        'need the tracking class to know it's parent 
        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            ' The base handling runs first, so the base class's own reactions to the change happen
            ' before the tracking back-reference is set.
            MyBase.PropertyHasChanged(propertyName)

            ' Each time a tracking object is assigned, or is re-signalled by OnChildChanged, it
            ' gets this line as its owner. A Nothing value is skipped.
            If propertyName.Equals(_TrackingProperty.Name) Then
                If Not Me.Tracking Is Nothing Then Me.Tracking.TrackingTransactionLine = Me
            End If
        End Sub

#End Region

#Region "Methods - Tracking"

#Region "Methods - Tracking - Overrides - Transaction Line"

        ''' <summary>
        ''' Pre-save work for tracking. On a posted save the tracking child is forced dirty so it is
        ''' written too, and old tracking rows for this line are removed in every case.
        ''' </summary>
        Protected Overrides Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)

            If IsPosted Then
                Using BypassPropertyChecks
                    ' The call is made inside BypassPropertyChecks, so marking the child dirty
                    ' does not trigger authorization or rule checks on this line.
                    If Not Tracking Is Nothing Then Tracking.MarkAsDirty()
                End Using
            End If

            ' The casts are needed because TransactionType and TransactionLineId are implemented
            ' as private members and can only be reached through the interface.
            Me.DeleteOldTrackingDetails(CType(Me, Core.Transaction.ITrackingTransactionLine).TransactionType, CType(Me, Core.Transaction.ITrackingTransactionLine).TransactionLineId)
        End Sub

#End Region

#End Region

#Region "Methods - Private"

        ''' <summary>
        ''' This sets BaseStockValue. Without a source order line, for non-diminishing products, or
        ''' with nothing credited, the current stock cost is used. Otherwise the credit is valued
        ''' from history and the source invoice.
        ''' </summary>
        Private Sub CalculateBaseStockValue()

            If SourceOrderLineId = 0 OrElse Not ProductDetails.IsDiminishingStock OrElse QuantityCredit = 0 Then

                ' The unit cost handed to GetStockCost is the discounted base cost divided by the
                ' unit factor, for example 120 per carton of 12 gives 10 per base unit. The result
                ' is rounded to the base currency's decimals, with midpoints going away from zero.
                LoadProperty(_BaseStockValueProperty, Decimal.Round(ProductDetails.GetStockCost(Location, 0, BaseQuantity, BaseUnitCostExclusiveWithDiscount / UnitOfMeasureFactor, TrackingCommon.GetSerialNumberIds(Me)), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

            Else
                ' The value starts at zero and gathers the cost found for the credited quantity
                ' from the two lookups below.
                Dim originalStockValue As Decimal = 0D 'hold the stock cost of the invoice
                Dim historicalCost As Decimal = 0D
                Dim historicalQuantity As Decimal = 0D

                ' This first lookup fills historicalCost and historicalQuantity for the credited
                ' quantity against journal entries.
                ProductDetails.GetOrderTransactionCost(TransactionType.PurchaseCredit, Me.SourceOrderLineId, Me.QuantityCredit, historicalCost, historicalQuantity, TransactionType.Journal)

                ' The value returned in historicalQuantity is kept as the historical quantity
                ' returned. It is compared with QuantityCredit below.
                LoadProperty(PurchaseCreditLine._HistoricalQuantityReturnedProperty, historicalQuantity)

                ' historicalCost counts toward the original value only when historicalQuantity is
                ' non-zero.
                originalStockValue = If(historicalQuantity <> 0, historicalCost, originalStockValue)

                ' The part of the credit not covered above, QuantityCredit minus historicalQuantity,
                ' is valued from the purchase invoice.
                If Me.QuantityCredit > historicalQuantity Then
                    Dim invoicedCost As Decimal = 0D
                    Dim invoicedQuantity As Decimal = 0D
                    ' SourceDocumentType is compared with a type name. A credit raised from a
                    ' purchase invoice is costed against that invoice line by SourceLineId, and
                    ' any other source is costed through the order line's invoice history.
                    If SourceDocumentType = GetType(PurchaseInvoice).Name Then
                        ProductDetails.GetTransactionCost(TransactionType.PurchaseCredit, Me.SourceOrderLineId, TransactionType.PurchaseInvoice, Me.SourceLineId, Me.QuantityCredit - historicalQuantity, invoicedCost, invoicedQuantity)
                    Else
                        ProductDetails.GetOrderTransactionCost(TransactionType.PurchaseCredit, Me.SourceOrderLineId, Me.QuantityCredit - historicalQuantity, invoicedCost, invoicedQuantity, TransactionType.PurchaseInvoice)
                    End If
                    ' For example, 6 units found historically at 60 plus 4 remaining units
                    ' invoiced at 48 give an originalStockValue of 108.
                    originalStockValue = originalStockValue + invoicedCost
                End If

                ' For example, crediting 5 when history covers 6 uses historicalCost alone.
                ' Crediting 10 against 6 covered, with a total of 108 and a BaseQuantity of 10,
                ' passes a unit cost of 10.8 to GetStockCost, which prices the stock-out.
                If Me.QuantityCredit <= historicalQuantity Then
                    'all returned items were bought at a specific cost
                    LoadProperty(Of Decimal)(_BaseStockValueProperty, Decimal.Round(originalStockValue, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                Else
                    'there were some qty of unspecified cost that were returned
                    LoadProperty(Of Decimal)(_BaseStockValueProperty, Decimal.Round(ProductDetails.GetStockCost(Location, 0, BaseQuantity, Math.Round(originalStockValue / BaseQuantity, SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero), TrackingCommon.GetSerialNumberIds(Me)), BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                End If
            End If
        End Sub

#End Region

#End Region

#Region "Child Methods"

#Region "Child Methods - Tracking"

#Region "Child Methods - Tracking - Overrides - Transaction Line"

        ''' <summary>
        ''' The base handling runs first. A change inside the tracking child is then reported as a
        ''' change of the Tracking property, which resets the child's back-reference and re-runs the
        ''' rules bound to Tracking.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            If TypeOf e.ChildObject Is Core.Transaction.Tracking.TransactionLineTracking Then
                PropertyHasChanged(_TrackingProperty.Name)
            End If
        End Sub

#End Region

#End Region

#Region "Child Methods - Business and Validation Rules"

#Region "Child Methods - Business and Validation Rules - Override"

        ''' <summary>
        ''' Tracking is writable only when the product requires tracking for this line's direction,
        ''' and StockIn is always False here. The unit of measure is always writable when the line
        ''' has no source order line. Other properties follow the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_TrackingProperty.Name) Then
                Return Me.ProductDetails.IsTrackingRequired(CType(Me, Core.Transaction.ITrackingTransactionLine).StockIn)
            ElseIf propertyName.Equals(_UnitOfMeasureProperty.Name) AndAlso Me.SourceOrderLineId = 0 Then
                Return True
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' Each base rule is added first. The number on each rule sets its priority, so rules with
        ''' a lower number run before rules with a higher one; for example, the -1 cost updates on
        ''' UnitOfMeasure and Location run ahead of that property's other rules.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            Me.ValidationRules.AddRule(Of ICPurchaseCreditLine) _
                                      (AddressOf Validation.CommonRules.ValidPurchaseProduct, _AccountProperty, 0)

            Me.ValidationRules.AddRule(Of ICPurchaseCreditLine) _
                                     (AddressOf CheckStopPurchaseOrder, _QuantityBackOrderProperty, 5)

            ' The product-related fields are refreshed at priority 1, after product validity is
            ' checked at 0 and before the product cost update at 2.
            Me.ValidationRules.AddRule(Of ICPurchaseCreditLine) _
                                  (AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)

            Me.ValidationRules.AddRule(Of ICPurchaseCreditLine) _
                                       (AddressOf ValidateLocation, _LocationProperty, 0)

            ' Cost properties are recalculated whenever the product, the credited quantity, the
            ' unit or the location changes, so the line's cost stays in step with all four.
            Me.ValidationRules.AddRule(Of ICPurchaseCreditLine) _
                      (AddressOf UpdateProductCostProperties, _AccountProperty, 2)

            Me.ValidationRules.AddRule(Of ICPurchaseCreditLine) _
                                  (AddressOf UpdateProductCostProperties, _QuantityCreditProperty, 2)

            Me.ValidationRules.AddRule(Of ICPurchaseCreditLine) _
                                      (AddressOf UpdateProductCostProperties, _UnitOfMeasureProperty, -1)

            Me.ValidationRules.AddRule(Of ICPurchaseCreditLine) _
                                    (AddressOf UpdateProductCostProperties, _LocationProperty, -1)

            ' This rule has no priority given, so it is added without an explicit priority value.
            Me.ValidationRules.AddRule(Of ICPurchaseCreditLine) _
                                      (AddressOf ValidateUOM, _UnitOfMeasureProperty)
            Me.ValidationRules.AddRule(Of ICPurchaseCreditLine) _
                                       (AddressOf ValidateSupplierOrderQuantity, _QuantityBackOrderProperty, 1)

            'Check if the qty return is correct
            Me.ValidationRules.AddRule(Of ICPurchaseCreditLine) _
                               (AddressOf ValidateStockOnHand, _QuantityReturnProperty, 1)

            'Add Dependent Propeties
            Me.ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
            ' Changing the product re-checks the location, the returned quantity, the unit and the
            ' ordered quantity, because each of their rules depends on the product.
            Me.ValidationRules.AddDependentProperty(_AccountProperty, _QuantityReturnProperty)
            Me.ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)
            Me.ValidationRules.AddDependentProperty(_AccountProperty, _QuantityOrderProperty)

            ' A new location re-runs the returned-quantity rules, including the stock-on-hand
            ' check.
            Me.ValidationRules.AddDependentProperty(_LocationProperty, _QuantityReturnProperty)

            ' These are the shared tracking rules, bound to the product, the location, the
            ' returned quantity and the tracking child. Tracking changes also re-validate the
            ' returned quantity.
            Me.ValidationRules.AddTrackingRules(Of ICPurchaseCreditLine)(_AccountProperty, _LocationProperty, _QuantityReturnProperty, _TrackingProperty)
            Me.ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityReturnProperty)

        End Sub

#End Region

#End Region

#Region "Child Methods - Tracking"

#Region "Child Methods - Tracking - ITrackingTransactionLine"

        ''' <summary>
        ''' The tracking child is rebuilt from the target, but only while the line is being fetched
        ''' or is reacting to a property change. In any other rule state the call does nothing.
        ''' </summary>
        Public Sub UpdateTrackingDetails(ByVal target As Core.Transaction.ITrackingTransactionLine) Implements Core.Transaction.ITrackingTransactionLine.UpdateTrackingDetails
            If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.PropertyHasChanged Then
                Using BypassPropertyChecks
                    ' The assignment is made with property checks bypassed, so it is not refused
                    ' when CanWriteProperty denies the Tracking property.
                    Me.Tracking = Core.Transaction.Tracking.TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub

#End Region

#End Region

#Region "Child Methods - Factory Methods"

#Region "Child Methods - Factory Methods - Constructor"

        'Prevent from creating a new instance
        Protected Sub New()
        End Sub

#End Region

#Region "Child Methods - Factory Methods - Get Object"

        Protected Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As Common.CurrencyDetailInfo) As ICPurchaseCreditLine
            ' The data portal creates the line and calls Child_Fetch with the reader, the IC line
            ' type and the currency details.
            Return Csla.DataPortal.FetchChild(Of ICPurchaseCreditLine)(edr, PurchaseLineType.IC, currencyDetails)
        End Function

#End Region

#Region "Child Methods - Factory Methods - New Object"

        Protected Friend Overloads Shared Function NewObject() As ICPurchaseCreditLine
            Return Csla.DataPortal.CreateChild(Of ICPurchaseCreditLine)()
        End Function

        Protected Friend Overloads Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As ICPurchaseCreditLine
            ' The data portal routes this to the Child_Create overload that copies quantities,
            ' location and unit from the source line.
            Return Csla.DataPortal.CreateChild(Of ICPurchaseCreditLine)(source)
        End Function

#End Region

#Region "Child Methods - Factory Methods - Create"

#Region "Child Methods - Factory Methods - Create - Overridable"

        ''' <summary>
        ''' The line type is loaded before the base creation runs, so the base initialisation
        ''' already sees an IC line.
        ''' </summary>
        Private Overloads Sub Child_Create()
            'Intial any properties with default values
            LoadProperty(_AccountTypeProperty, PurchaseLineType.IC)

            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(ByVal source As IPurchaseTransactionLine)
            'Intial any properties with default values
            LoadProperty(_AccountTypeProperty, PurchaseLineType.IC)
            ' The credited, returned and back-order quantities, the location and the unit are
            ' copied with LoadProperty, so no rules fire during the copy. The base
            ' Child_Create(source) then handles the rest of the source.
            LoadProperty(_QuantityCreditProperty, source.QuantityCredit)
            LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
            LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)
            LoadProperty(_LocationProperty, source.Location)
            LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)

            MyBase.Child_Create(source)
        End Sub


#End Region

#End Region

#Region "Child Methods - Factory Methods - Fetch"

#Region "Child Methods - Factory Methods - Fetch - Overridable"

        ''' <summary>
        ''' The stock-specific columns are read first, then the shared OnFetch loads the common line
        ''' fields, and the tracking child is built last from the now-populated line.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader,
                                          ByVal accountType As PurchaseLineType,
                                          ByVal currencyDetails As Common.CurrencyDetailInfo)
            Dim Data As ExtendedSafeDataReader = edr

            ' The product id from the ProductId column becomes the line's Account.
            LoadProperty(_AccountProperty, Data.GetInteger("ProductId"))
            LoadProperty(_LocationProperty, Data.GetInteger("LocationId"))
            LoadProperty(_UnitOfMeasureProperty, Data.GetInteger("UnitOfMeasureId"))
            LoadProperty(_PricingMethodProperty, Data.GetEnum(Of PricingMethod)("PricingMethodId"))
            Data = Nothing

            OnFetch(edr, accountType, currencyDetails)

            ' The tracking child is loaded with LoadProperty, so PropertyHasChanged does not run
            ' here and the back-reference is not set at this point.
            LoadProperty(Of Core.Transaction.Tracking.TransactionLineTracking)(_TrackingProperty, Core.Transaction.Tracking.TransactionLineTracking.GetObject(Me))
        End Sub

#End Region

#End Region

#Region "Child Methods - Factory Methods - Database Portal Methods"

#Region "Child Methods - Factory Methods - Database Portal Methods - Overridable"

        ''' <summary>
        ''' Inserting and updating both go through the shared OnInsertUpdate with the parent credit
        ''' and the posted flag, which also triggers OnBeforeInsertUpdate.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As PurchaseCredit, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As PurchaseCredit, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As PurchaseCredit, ByVal IsPosted As Boolean)
            ' Deletion ignores IsPosted and passes only the parent to OnDeleteSelf.
            OnDeleteSelf(parent)
        End Sub

#End Region

#Region "Child Methods - Factory Methods - Database Portal Methods - Tracking"

        ''' <summary>
        ''' This runs on its own Platform company connection and sends this line's Id,
        ''' HistoricalQuantityReturned, BaseStockValue and foreign StockValue to a stored procedure
        ''' after processing.
        ''' </summary>
        Private Sub UpdateDatabaseAfterProcess()

            Using management = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = management.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[updatePurchaseCreditLine]"

                    With cmd
                        .Parameters.AddWithValue("@PurchaseCreditLineId", Me.Id)
                        .Parameters.AddWithValue("@QuantityReturned", Me.HistoricalQuantityReturned)
                        .Parameters.AddWithValue("@StockValue", Me.BaseStockValue)
                        .Parameters.AddWithValue("@ForeignStockValue", Me.StockValue)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using

        End Sub

#End Region

#End Region

#End Region

#End Region

#Region "Interface Implementations"

#Region "Interface Implementations - Transaction"

#Region "Interface Implementations - Transaction - Transaction Line"

#Region "Interface Implementations - Transaction - Transaction Line - Tracking"

        ''' <summary>
        ''' This member and those below implement ITrackingTransactionLine privately, so they are
        ''' reached only through the interface.
        ''' </summary>
        Private ReadOnly Property TransactionType() As Enumerations.TransactionType Implements Core.Transaction.ITrackingTransactionLine.TransactionType
            Get
                Return Enumerations.TransactionType.PurchaseCredit
            End Get
        End Property

        Private ReadOnly Property Quantity() As Decimal Implements Core.Transaction.ITrackingTransactionLine.Quantity
            Get
                ' The tracked quantity is the returned quantity in base units, rounded to four
                ' places, with midpoints going away from zero, and made positive. For example, a
                ' return of -3 with a factor of 12 gives 36.
                Return Math.Abs(Decimal.Round(QuantityReturn * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
            End Get
        End Property

        Private ReadOnly Property DestinationLocationDetails() As LocationDetailInfo Implements Core.Transaction.ITrackingTransactionLine.DestinationLocationDetails
            Get
                ' The line has no destination location, so none is reported.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property TransactionParent() As Core.Transaction.ITransaction Implements Core.Transaction.ITrackingTransactionLine.TransactionParent
            Get
                Return RootParent
            End Get
        End Property

        ''' <summary>
        ''' A purchase credit always moves stock out, which is why IsTrackingRequired in
        ''' CanWriteProperty is asked with False.
        ''' </summary>
        Private ReadOnly Property StockIn() As Boolean Implements Core.Transaction.ITrackingTransactionLine.StockIn

            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property TrackingSourceDocumentLineId() As Integer Implements Core.Transaction.ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return Me.SourceLineId
            End Get
        End Property


        Private ReadOnly Property TrackingSourceDocumentType() As Enumerations.TransactionType Implements Core.Transaction.ITrackingTransactionLine.SourceDocumentType
            Get
                ' An empty source type is reported as Journal. Otherwise ToFieldName is applied to
                ' the stored name and the result is parsed as a TransactionType member name, and
                ' Enum.Parse throws when no member matches.
                If String.IsNullOrEmpty(Me.SourceDocumentType) Then
                    Return Enumerations.TransactionType.Journal

                Else
                    Return CType([Enum].Parse(GetType(Enumerations.TransactionType), Me.SourceDocumentType.ToFieldName), Enumerations.TransactionType)
                End If

            End Get
        End Property

        Private ReadOnly Property ValidationRuleState() As ValidationRuleState Implements Core.Transaction.ITrackingTransactionLine.RuleState
            Get
                Return RuleState
            End Get
        End Property

        Private ReadOnly Property CustomerId() As Integer Implements Core.Transaction.ITrackingTransactionLine.CustomerId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property SupplierId() As Integer Implements Core.Transaction.ITrackingTransactionLine.SupplierId
            Get
                ' When no supplier details are present, Return Nothing from an Integer property
                ' yields 0.
                If Not Me.SupplierDetails Is Nothing Then
                    Return Me.SupplierDetails.Id
                End If
                Return Nothing
            End Get

        End Property

        Private ReadOnly Property JobId() As Integer Implements Core.Transaction.ITrackingTransactionLine.JobId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ServiceItemId() As Integer Implements Core.Transaction.ITrackingTransactionLine.ServiceItemId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ServiceRequestId() As Integer Implements Core.Transaction.ITrackingTransactionLine.ServiceRequestId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property TrackingTransactionDate() As Date Implements Core.Transaction.ITrackingTransactionLine.TransactionDate
            Get
                Return Me.TransactionDate
            End Get
        End Property

        Private ReadOnly Property TrackedUnitCost() As Decimal Implements Core.Transaction.ITrackingTransactionLine.TrackedUnitCost
            Get
                ' The tracked cost is the base unit cost without the discount, whereas the stock
                ' valuation above uses the discounted cost.
                Return Me.BaseUnitCostExclusive
            End Get
        End Property

        Private ReadOnly Property TransactionLineId() As Integer Implements Core.Transaction.ITrackingTransactionLine.TransactionLineId
            Get
                Return Me.Id
            End Get
        End Property

        ''' <summary>
        ''' The line reports that tracking is not written as part of processing.
        ''' </summary>
        Private ReadOnly Property WriteTrackingOnProcess() As Boolean Implements Core.Transaction.ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property TransactionNumber() As String Implements Core.Transaction.ITrackingTransactionLine.TransactionNumber
            Get
                ' A line that is not yet in a list has no parent, so it reports an empty number.
                ' Otherwise the number comes from the root transaction of the parent line list.
                If Me.Parent Is Nothing Then
                    Return String.Empty
                Else
                    Return CType(Me.Parent, IPurchaseTransactionLineList).RootParent.TransactionNumber
                End If
            End Get
        End Property

        Private ReadOnly Property UpdateTracking() As Boolean Implements Core.Transaction.ITrackingTransactionLine.UpdateTracking
            Get
                Return ProductDetails.DoesTrackingNeedUpdating()
            End Get
        End Property

        ''' <summary>
        ''' DefaultValue only describes the property. The field itself starts as False because that
        ''' is the Boolean default.
        ''' </summary>
        <DefaultValue(False)> _
        Private Property TrackingIsChanging() As Boolean Implements Core.Transaction.ITrackingTransactionLine.TrackingIsChanging
            Get
                Return _TrackingIsChanging
            End Get
            Set(ByVal value As Boolean)
                _TrackingIsChanging = value
            End Set
        End Property

        Private ReadOnly Property IncludedInStocktake() As Boolean Implements Core.Transaction.ITrackingTransactionLine.IncludedInStocktake
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property IncludedInStockTransfer() As Boolean Implements Core.Transaction.ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property ChildLineId() As Integer Implements Core.Transaction.ITrackingTransactionLine.ChildLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#End Region

#End Region

#End Region

    End Class

End Namespace
