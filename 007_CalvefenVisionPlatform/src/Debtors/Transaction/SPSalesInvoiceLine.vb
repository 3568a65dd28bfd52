' Represents a structured-product (SP) line on a sales invoice, adding inventory tracking, cost
' calculation and product-driven validation to the shared SalesInvoiceLine behaviour. Product,
' structured product, location, unit and assembly details are never stored on the line; each
' access looks them up in DetailInfoCache by the line's keys. The private Parent_ members expose
' quantity, cost, identifiers and flags to tracking code only through ITrackingTransactionLine.
' When the invoice is processed, DoProcess first recalculates unit cost, then writes the costs
' back through a stored procedure, then adjusts source order quantities for diminishing-stock
' products. AddBusinessRules orders rules by priority and links dependent properties, so that
' changing the product, location, quantity or unit re-runs pricing, costing, materials and
' tracking rules.
Imports System.ComponentModel
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Csla.Core
Imports Calvefen.Vision.Platform.Core.Data

Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions.ValidationRulesExtensions
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Inventory

Namespace Debtors.Transaction

    ''' <summary>
    ''' Serializable so CSLA can move the line through the data portal; NotInheritable because this
    ''' is the concrete SP line type.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SPSalesInvoiceLine

        Inherits SalesInvoiceLine
        Implements ITrackingTransactionLine
        Implements IStructuredProductDetail

#Region " Properties/Fields "

#Region " Details "

        ''' <summary>
        ''' Keyed by Account, which Child_Create sets to the source product's structured product id,
        ''' while ProductDetails is keyed by Account2, the actual product.
        ''' </summary>
        Public ReadOnly Property StructuredProductDetails As StructuredProductDetailInfo Implements IStructuredProductDetail.StructuredProductDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of StructuredProductDetailInfo)(Account)
            End Get
        End Property

        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Me.Account2)
            End Get
        End Property

        Public ReadOnly Property LocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Me.Location)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Factor that converts the line's unit of measure into the product's base unit, e.g. 3
        ''' delivered in a unit with factor 12 is 36 base units; tracking quantity and the stored
        ''' unit costs both depend on it.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Managed CSLA property; whenever it is replaced, PropertyHasChanged points the new
        ''' tracking object's TrackingTransactionLine back at this line.
        ''' </summary>
        <ContextMethod()> _
        Public Property Tracking() As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return MyBase.GetProperty(Of TransactionLineTracking)(_TrackingProperty)
            End Get
            Set(ByVal value As TransactionLineTracking)
                MyBase.SetProperty(_TrackingProperty, value)
            End Set
        End Property
        ''' <summary>
        ''' The registered name "Tracking" is what PropertyHasChanged and CanWriteProperty compare
        ''' against.
        ''' </summary>
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(SPSalesInvoiceLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))

        ''' <summary>
        ''' Sales invoice lines carry no supplier, job, service or destination link, so the matching
        ''' interface members below return 0, Nothing or False.
        ''' </summary>
        Private ReadOnly Property Parent_TransactionType As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                Return TransactionType.SalesInvoice
            End Get
        End Property

        Private ReadOnly Property Parent_RuleState As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return Me.RuleState
            End Get
        End Property

        ''' <summary>
        ''' Returns 0 rather than failing when no customer details are available.
        ''' </summary>
        Private ReadOnly Property Parent_CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                Dim intId As Integer = 0
                If Me.CustomerDetails IsNot Nothing Then
                    intId = Me.CustomerDetails.Id
                End If

                Return intId
            End Get
        End Property

        Private ReadOnly Property Parent_SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property Parent_JobId As Integer Implements ITrackingTransactionLine.JobId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property Parent_ServiceItemId As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property Parent_ServiceRequestId As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property Parent_TransactionDate As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                Return MyBase.TransactionDate
            End Get
        End Property

        ''' <summary>
        ''' Per base unit, as set by CalculateUnitCost.
        ''' </summary>
        Private ReadOnly Property Parent_TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                Return Me.BaseUnitCost
            End Get
        End Property

        Private ReadOnly Property Parent_Quantity As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                ' Base-unit quantity rounded to four places and stripped of sign, e.g.
                ' QuantityDeliver -2.5 with factor 0.33333 gives -0.833325, rounds to -0.8333 and
                ' returns 0.8333; direction is carried by StockIn, which is False here.
                Return Math.Abs(Decimal.Round(Me.QuantityDeliver * Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
            End Get
        End Property

        Private ReadOnly Property Parent_TransactionLineId As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property Parent_DestinationLocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property TransactionParent As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return Me.RootParent
            End Get
        End Property

        Private ReadOnly Property Parent_WriteTrackingOnProcess As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Empty while the line is not in a list; otherwise the parent must implement
        ''' ISalesTransactionLineList or DirectCast throws InvalidCastException.
        ''' </summary>
        Private ReadOnly Property Parent_TransactionNumber As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                If Me.Parent Is Nothing Then Return String.Empty
                Return DirectCast(Me.Parent, ISalesTransactionLineList).RootParent.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property Parent_UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                Return Me.ProductDetails.DoesTrackingNeedUpdating()
            End Get
        End Property

        ''' <summary>
        ''' Plain backing field, not a managed property, so toggling it does not mark the line dirty
        ''' or run rules; DefaultValue is metadata only.
        ''' </summary>
        Private _TrackingIsChanging As Boolean
        <DefaultValue(False)> _
        Private Property Parent_TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging
            Get
                Return Me._TrackingIsChanging
            End Get
            Set(ByVal value As Boolean)
                Me._TrackingIsChanging = value
            End Set
        End Property

        Private ReadOnly Property Parent_IncludedInStocktake As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property Parent_IncludedInStockTransfer As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property Parent_StockIn As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property Parent_SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' An empty source document type maps to Journal; otherwise the name is converted with
        ''' ToFieldName and parsed into TransactionType, and Enum.Parse throws ArgumentException
        ''' when no member has that name.
        ''' </summary>
        Private ReadOnly Property Parent_SourceDocumentType As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                If String.IsNullOrEmpty(Me.SourceDocumentType) Then
                    Return TransactionType.Journal
                End If
                Return CType([Enum].Parse(GetType(TransactionType), Me.SourceDocumentType.ToFieldName()), TransactionType)
            End Get
        End Property

        Private ReadOnly Property Parent_ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Negative quantities are refused for assemblies and for serial- or lot-tracked products;
        ''' every other product allows them.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                If Me.ProductDetails.IsAssembly = True Then Return False
                If Me.ProductDetails.IsSerialTracked = True Then Return False
                If Me.ProductDetails.IsLotTracked = True Then Return False
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Per-unit product volume times BaseQuantity, keeping the product's measure, e.g. 10 base
        ''' units at 0.5 gives 5; products without a volume fall back to the base calculation.
        ''' </summary>
        Public Overrides ReadOnly Property TotalVolume As Volume
            Get
                If Me.ProductDetails.Volume Is Nothing Then
                    Return MyBase.TotalVolume
                End If

                Return New Volume With {.Value = Me.BaseQuantity * Me.ProductDetails.Volume.Value, .Measure = Me.ProductDetails.Volume.Measure}
            End Get
        End Property

        ''' <summary>
        ''' Same scheme as TotalVolume, using the product's mass.
        ''' </summary>
        Public Overrides ReadOnly Property TotalWeight As Mass
            Get
                If Me.ProductDetails.Mass Is Nothing Then
                    Return MyBase.TotalWeight
                End If

                Return New Mass With {.Value = Me.BaseQuantity * Me.ProductDetails.Mass.Value, .Measure = Me.ProductDetails.Mass.Measure}
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

#End Region

#Region " Methods "

#Region " Transaction Processes "

        ''' <summary>
        ''' The base process runs first; lines with no invoiced quantity then skip costing, the
        ''' database write-back and the order update.
        ''' </summary>
        Public Overrides Sub DoProcess()
            MyBase.DoProcess()

            If Me.QuantityInvoice = 0 Then Exit Sub

            ' Must precede UpdateDatabaseAfterProcess, because the stored procedure receives the
            ' costs computed here.
            Me.CalculateUnitCost()
            Me.UpdateDatabaseAfterProcess()

            ' Only diminishing-stock products move the source order line's quantities, by the
            ' invoiced amount against a sales invoice.
            If Me.ProductDetails.IsDiminishingStock = True Then
                TransactionHelper.UpdateTransactionQuantities(TransactionType.SalesInvoice,
                              Me.SourceOrderLineId, Me.QuantityInvoice, 0, 0,
                              TransactionType.Journal)
            End If

        End Sub

        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            MyBase.PropertyHasChanged(propertyName)

            ' Keeps the tracking object's back-reference current; OnChildChanged also routes
            ' tracking edits here.
            If propertyName.Equals(_TrackingProperty.Name) Then
                If Me.Tracking IsNot Nothing Then Me.Tracking.TrackingTransactionLine = Me
            End If

        End Sub

        Protected Overrides Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)

            ' On posting, tracking is marked dirty inside BypassPropertyChecks so that it is saved
            ' even when unchanged, without authorization or rule checks.
            If IsPosted Then
                Using BypassPropertyChecks
                    If Me.Tracking IsNot Nothing Then Me.Tracking.MarkAsDirty()
                End Using
            End If

            ' Called on every insert or update, posted or not, with this line's sales invoice type
            ' and id.
            Me.DeleteOldTrackingDetails(Me.Parent_TransactionType, Me.Parent_TransactionLineId)

        End Sub

        ''' <summary>
        ''' Recalculates BaseUnitCost through LoadProperty, which sets the value without firing the
        ''' UpdateUnitCost rules again.
        ''' </summary>
        Private Sub CalculateUnitCost()
            Dim totalCost, unitCost As Decimal

            ' When the product allows unit cost edits, any user-entered cost is kept and only the
            ' order blending below can change it.
            If Me.ProductDetails.AllowUnitCostEdit = False Then
                ' Non-assembly lines and standard- or serial-costed products take the product's
                ' unit cost for this location, base quantity and serial numbers; other assemblies
                ' use their estimated cost per base unit, with zero or negative results clamped to
                ' 0.
                If Me.Assembly = 0 OrElse Me.ProductDetails.CostingMethod = InventoryCostingMethod.Standard OrElse Me.ProductDetails.CostingMethod = InventoryCostingMethod.Serial Then
                    Me.LoadProperty(_BaseUnitCostProperty, Decimal.Round(Me.ProductDetails.GetUnitCost(Me.Location, 0, Me.BaseQuantity, Nothing, TrackingCommon.GetSerialNumberIds(Me)), 4, MidpointRounding.AwayFromZero))
                Else
                    unitCost = Decimal.Round(Me.AssemblyDetails.GetEstimatedCost(Me.Location, Me.Quantity * Me.UnitOfMeasureFactor, True).SafeDivide(Me.BaseQuantity), 4, MidpointRounding.AwayFromZero)
                    Me.LoadProperty(_BaseUnitCostProperty, If(unitCost <= 0, 0, unitCost))
                End If
            End If

            ' For lines created from an order of a diminishing-stock product, cost already
            ' delivered on the order is blended with the current unit cost for the undelivered
            ' part.
            If Me.SourceOrderLineId <> 0 AndAlso Me.ProductDetails.IsDiminishingStock Then
                totalCost = 0

                Dim OrdCost, HistoryQty As Decimal
                ' OrdCost and HistoryQty are filled in by this call.
                Me.ProductDetails.GetOrderTransactionCost(TransactionType.SalesInvoice, Me.SourceOrderLineId, Me.QuantityInvoice, OrdCost, HistoryQty, TransactionType.Journal)

                ' Loaded before the blend so that HistoricalQuantityDelivered below reads the new
                ' value; DeliveredCost is converted by ExchangeRate.
                Me.LoadProperty(_HistoricalQuantityDeliveredProperty, HistoryQty)
                Me.LoadProperty(_DeliveredCostProperty, OrdCost * Me.ExchangeRate)

                If HistoryQty <> 0 Then
                    ' E.g. BaseUnitCost 2, QuantityInvoice 10, HistoryQty 4, factor 1 and OrdCost
                    ' 9 give 2 × 6 + 9 = 21, and over a BaseQuantity of 10 a unit cost of 2.1.
                    totalCost = (Me.BaseUnitCost * (Me.QuantityInvoice - Me.HistoricalQuantityDelivered) * Me.UnitOfMeasureFactor) + OrdCost

                    Me.LoadProperty(_BaseUnitCostProperty, Decimal.Round(totalCost / Me.BaseQuantity, 4, MidpointRounding.AwayFromZero))
                End If

            End If

        End Sub

        ''' <summary>
        ''' Edits inside the tracking child re-run the Tracking property path, so dependent rules
        ''' are rechecked and the back-reference is restored.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            If TypeOf e.ChildObject Is TransactionLineTracking Then
                Me.PropertyHasChanged(_TrackingProperty.Name)
            End If
        End Sub

#End Region

#Region " Validation "

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Tracking is writable only when the product requires tracking for a stock-out
            ' (StockIn is False); Account2 is always writable on an unused line; Materials needs a
            ' valid location and an assembly that can be manufactured on delivery.
            If propertyName.Equals(_TrackingProperty.Name) Then
                Return Me.ProductDetails.IsTrackingRequired(Me.Parent_StockIn)
            ElseIf propertyName.Equals(_Account2Property.Name) AndAlso Not Me.LineUsed Then
                Return True
            ElseIf propertyName.Equals("Materials") Then
                Return Me.LocationIsValid AndAlso Me.AssemblyDetails.CanManufacture AndAlso Me.AssemblyDetails.CanManufactureOnDelivery
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' Within one property CSLA runs lower priorities first, e.g. for Account2 the order is
        ''' Account2Required (-1), then ValidSaleProduct and UpdateProductRelatedProperties (1),
        ''' UpdateProductPrice (2) and UpdateUnitCost (3).
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            Me.ValidationRules.AddRule(AddressOf Account2Required, _Account2Property, -1)

            Me.ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidSaleProduct, _Account2Property, 1)
            Me.ValidationRules.AddRule(AddressOf CheckStopSalesOrder, _QuantityOrderProperty, 15)
            Me.ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidStructuredProduct, _AccountProperty, 0)
            Me.ValidationRules.AddRule(AddressOf UpdateProductRelatedProperties, _Account2Property, 1)
            Me.ValidationRules.AddRule(AddressOf UpdateProductPrice, _Account2Property, 2)
            Me.ValidationRules.AddRule(AddressOf UpdateProductPrice, _QuantityOrderProperty, 1)
            Me.ValidationRules.AddRule(AddressOf UpdateProductPrice, _UnitOfMeasureProperty, 1)
            Me.ValidationRules.AddRule(AddressOf ValidateLocation, _LocationProperty, 0)
            Me.ValidationRules.AddRule(AddressOf UpdateUnitCost, _QuantityInvoiceProperty, 1)
            Me.ValidationRules.AddRule(AddressOf UpdateUnitCost, _LocationProperty, 1)
            Me.ValidationRules.AddRule(AddressOf UpdateUnitCost, _Account2Property, 3)
            Me.ValidationRules.AddRule(AddressOf UpdateUnitCost, _AssemblyProperty, 3)
            Me.ValidationRules.AddRule(AddressOf ValidateStockOnHand, _QuantityDeliverProperty, 1)
            Me.ValidationRules.AddRule(AddressOf UpdateUnitCost, _QuantityDeliverProperty, 2)
            Me.ValidationRules.AddRule(AddressOf ValidateUOM, _UnitOfMeasureProperty)

            ' Materials are regenerated at priority 5, after the costing and stock rules on the
            ' same properties, and validated at 10 once delivered quantity has settled.
            Me.ValidationRules.AddRule(AddressOf GenerateMaterials, _QuantityDeliverProperty, 5)
            Me.ValidationRules.AddRule(AddressOf GenerateMaterials, _AssemblyProperty, 5)
            Me.ValidationRules.AddRule(AddressOf GenerateMaterials, _LocationProperty, 5)
            Me.ValidationRules.AddRule(AddressOf ValidateMaterials, _QuantityDeliverProperty, 10)

            Me.ValidationRules.AddRule(AddressOf ResetQuantityManufacture, _LocationProperty, 3)
            Me.ValidationRules.AddRule(AddressOf ResetQuantityManufacture, _AssemblyProperty, 3)

            ' Dependent properties cascade checks: a product change rechecks Location,
            ' QuantityDeliver and UnitOfMeasure, and a location change rechecks QuantityDeliver,
            ' so stock, costing and materials rules follow.
            Me.ValidationRules.AddDependentProperty("Materials", "QuantityDeliver")
            Me.ValidationRules.AddDependentProperty(_Account2Property, _LocationProperty)
            Me.ValidationRules.AddDependentProperty(_Account2Property, _QuantityDeliverProperty)
            Me.ValidationRules.AddDependentProperty(_Account2Property, _UnitOfMeasureProperty)
            Me.ValidationRules.AddDependentProperty(_LocationProperty, _QuantityDeliverProperty)

            Me.ValidationRules.AddRule(AddressOf WarnOnNegativeStock, _QuantityOrderProperty, 10)
            Me.ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityOrderProperty)
            Me.ValidationRules.AddDependentProperty(_LocationProperty, _QuantityOrderProperty)

            ' Tracking rules are tied to product, location, delivered quantity and tracking; a
            ' tracking change then rechecks QuantityDeliver.
            Me.ValidationRules.AddTrackingRules(Of SPSalesInvoiceLine)(_Account2Property, _LocationProperty, _QuantityDeliverProperty, _TrackingProperty)
            Me.ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityDeliverProperty)

        End Sub

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected so instances come only from the factory methods through the data portal.
        ''' </summary>
        Protected Sub New()

        End Sub

#End Region

#Region " Factory Methods "

        Protected Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader,
                                      ByVal currencyDetails As CurrencyDetailInfo) As SPSalesInvoiceLine

            ' The SP line type is passed along with the reader so Child_Fetch receives it as
            ' AccountType.
            Return DataPortal.FetchChild(Of SPSalesInvoiceLine)(New Object() {edr, SalesLineType.SP, currencyDetails})

        End Function

        Protected Friend Overloads Shared Function NewObject() As SPSalesInvoiceLine

            Return DataPortal.CreateChild(Of SPSalesInvoiceLine)()

        End Function

        Protected Friend Overloads Shared Function NewObject(ByVal source As ISalesTransactionLine) As SPSalesInvoiceLine

            ' Creates a line copied from another sales line through Child_Create(source).
            Return DataPortal.CreateChild(Of SPSalesInvoiceLine)(New Object() {source})

        End Function

#End Region

#Region " Data Access "

#Region " Create "

        ''' <summary>
        ''' Creates a new object.
        ''' </summary>
        Private Overloads Sub Child_Create()
            ' Line type is set before the base create runs.
            Me.LoadProperty(_AccountTypeProperty, SalesLineType.SP)

            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Creates a new object.
        ''' </summary>
        Protected Overloads Sub Child_Create(ByVal source As ISalesTransactionLine)

            ' Quantities are always copied; product, location, unit, description and tax code are
            ' copied only when the source exposes IProductDetail.
            Me.LoadProperty(_AccountTypeProperty, SalesLineType.SP)
            Me.LoadProperty(_QuantityInvoiceProperty, source.QuantityInvoice)
            Me.LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            Me.LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

            If TypeOf source Is IProductDetail Then

                ' use structure product to avoid re-converting the product
                Dim strPrdID As Integer = CType(source, IProductDetail).ProductDetails.StructuredProduct

                ' if using structure then pass the structured product as the account
                ' and the source product as account 2.
                If strPrdID > 0 Then Me.LoadProperty(_AccountProperty, strPrdID)
                ' Account2 always takes the source product; Account changes only when the source
                ' product has a structured product id above zero.
                Me.LoadProperty(_Account2Property, source.Account)

                Me.LoadProperty(_DescriptionProperty, source.Description)
                Me.LoadProperty(_LocationProperty, source.Location)
                Me.LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
                Me.LoadProperty(_TaxCodeProperty, source.TaxCode)

            End If

            ' Base create runs after these values are loaded.
            MyBase.Child_Create(source)

        End Sub

#End Region

#Region " Fetch "

        ''' <summary>
        ''' Loads a <see cref="SPSalesInvoiceLine"/> object from a datareader.
        ''' </summary>
        ''' <param name="edr">The datareader to load.</param>
        ''' <param name="AccountType">The line's account type.</param>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType,
                                ByVal currencyDetails As CurrencyDetailInfo)

            ' Base fields are loaded first, so the line already holds its own values when it is
            ' passed to TransactionLineTracking.GetObject.
            Me.OnFetch(edr, AccountType, currencyDetails)

            Me.LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))

            ' need to force update on unit cost for old transaction
            If edr.IsDBNull("UnitCost") Then Me.LoadProperty(_BaseUnitCostProperty, Me.ProductDetails.GetUnitCost(Me.Location, 0, Me.QuantityInvoice, Nothing, TrackingCommon.GetSerialNumberIds(Me)))

        End Sub

#End Region

#Region " Update "

        ''' <summary>
        ''' Insert and update share OnInsertUpdate and pass the posting flag through.
        ''' </summary>
        Private Sub Child_Insert(ByVal parent As SalesInvoice, ByVal IsPosted As Boolean)

            Me.OnInsertUpdate(parent, IsPosted)

        End Sub

        Private Sub Child_Update(ByVal parent As SalesInvoice, ByVal IsPosted As Boolean)

            Me.OnInsertUpdate(parent, IsPosted)

        End Sub

#End Region

#Region " DeleteSelf "

        ''' <summary>
        ''' IsPosted is accepted for the data portal signature, but deletion does not use it.
        ''' </summary>
        Private Sub Child_DeleteSelf(ByVal parent As SalesInvoice, ByVal IsPosted As Boolean)

            Me.OnDeleteSelf(parent)

        End Sub

#End Region

        ''' <summary>
        ''' Saves the changes after processing.
        ''' </summary>
        Protected Sub UpdateDatabaseAfterProcess()
            ' Writes delivered quantity and costs for this line id through
            ' [dr].[updateSalesInvoiceLine] on the platform connection.
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = cn.Connection.CreateCommand()
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[dr].[updateSalesInvoiceLine]"
                    With cm
                        .Parameters.AddWithValue("@SalesInvoiceLineId", Me.Id)
                        .Parameters.AddWithValue("@QuantityDelivered", Me.HistoricalQuantityDelivered)

                        'posted back to database
                        .Parameters.AddWithValue("@InvoicedCost", Me.BaseCost)
                        .Parameters.AddWithValue("@DeliveredCost", Me.BaseDeliveredCost)
                        ' Costs are held per base unit, so they are multiplied by the factor to
                        ' give cost per line unit, e.g. 0.5 × 12 = 6; Base-prefixed values map to
                        ' the plain parameters and unprefixed ones to the Foreign parameters.
                        .Parameters.AddWithValue("@UnitCost", Me.BaseUnitCost * Me.UnitOfMeasureFactor)
                        .Parameters.AddWithValue("@ForeignInvoicedCost", Me.Cost)
                        .Parameters.AddWithValue("@ForeignDeliveredCost", Me.DeliveredCost)
                        .Parameters.AddWithValue("@ForeignUnitCost", Me.UnitCost * Me.UnitOfMeasureFactor)

                        .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

#Region "TrackingTransactionLine Members"

        ''' <summary>
        ''' The tracking object is replaced only while fetching or when no rule pass is running; in
        ''' other rule states the call does nothing.
        ''' </summary>
        Private Sub UpdateTrackingDetails(ByVal target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails

            If Me.RuleState = ValidationRuleState.OnFetch OrElse Me.RuleState = ValidationRuleState.None Then
                Using BypassPropertyChecks
                    Me.Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub

#End Region

#Region " Structured Product Members "

        ''' <summary>
        ''' Gets Details for the assembly product.
        ''' </summary>
        Public ReadOnly Property AssemblyDetails As AssemblyDetailInfo
            Get
                ' Keyed by Assembly; CalculateUnitCost treats an Assembly of 0 as a non-assembly
                ' line and uses product costing instead.
                Return DetailInfoCache.GetCache().GetObject(Of AssemblyDetailInfo)(Me.Assembly)
            End Get
        End Property

#End Region

#End Region

    End Class

End Namespace
