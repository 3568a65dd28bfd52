' An inventory product line on a purchase delivery, built on the generic purchase delivery line,
' that adds stock tracking, cost and stock-value calculations, and product-specific validation.
' Lines come into being through the CSLA child factory methods, which load product, location and
' unit of measure, then run the base fetch, and only then build the tracking object from the
' loaded line. When the delivery is processed, DoProcess runs a fixed sequence: last cost, then
' stock value, then invoice adjustment quantity, then a stored-procedure write, and each step
' reads properties set by the ones before it. Product, location and unit details are looked up in
' a shared detail cache keyed by the line's ids. The line presents itself to the tracking
' subsystem through privately implemented ITrackingTransactionLine members.
Imports System.ComponentModel
Imports System.Data.SqlClient

Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Mapping.ExtendedProperties
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Names
Imports Calvefen.Vision.Platform.Creditors

Namespace Creditors.Transaction

  <Serializable()>
  Public NotInheritable Class ICPurchaseDeliveryLine
    Inherits PurchaseDeliveryLine
    Implements ITrackingTransactionLine

#Region "Fields"

    ''' <summary>
    ''' Backing field for the TrackingIsChanging interface property; the class reads and writes it
    ''' only through that property.
    ''' </summary>
    Private _TrackingIsChanging As Boolean

    ''' <summary>
    ''' CSLA managed properties registered against this type. Their Name values are what
    ''' PropertyHasChanged, CanWriteProperty and the validation rules compare against.
    ''' </summary>
    Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(ICPurchaseDeliveryLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))
    ''' <summary>
    ''' Written only by LoadProperty in CalculateBaseStockValue, so setting it runs no rules and
    ''' raises no change notification.
    ''' </summary>
    Private Shared ReadOnly _BaseStockValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(ICPurchaseDeliveryLine), New PropertyInfo(Of Decimal)("BaseStockValue"))
    Private Shared ReadOnly _BaseStockValueDifferenceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(ICPurchaseDeliveryLine), New PropertyInfo(Of Decimal)("BaseStockValueDifference"))

#End Region

#Region "Properties"

    Public ReadOnly Property ProductDetails As ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
      Get
        ' Account holds the product id (Child_Fetch loads it from the ProductId column). Each
        ' access goes back to the cache rather than keeping a copy on the line.
        Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Account)
      End Get
    End Property

    Public ReadOnly Property LocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
      Get
        Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Location)
      End Get
    End Property

    Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
      Get
        Return DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
      End Get
    End Property

    Public Property Tracking() As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
      Get
        Return Me.GetProperty(_TrackingProperty)
      End Get
      Set(ByVal value As TransactionLineTracking)
        ' SetProperty raises PropertyHasChanged, and the override there links the new tracking
        ' object back to this line.
        Me.SetProperty(_TrackingProperty, value)
      End Set
    End Property

    Public Overrides ReadOnly Property BaseStockValue As Decimal
      Get
        Return Me.GetProperty(_BaseStockValueProperty)
      End Get
    End Property

    Friend ReadOnly Property BaseStockValueDifference As Decimal
      Get
        Return Me.GetProperty(_BaseStockValueDifferenceProperty)
      End Get
    End Property

#Region "Hide ITrackingTransactionLine Properties"

    ''' <summary>
    ''' Implemented privately, so it is reached only by casting to ITrackingTransactionLine, as
    ''' OnBeforeInsertUpdate does.
    ''' </summary>
    Private ReadOnly Property TransactionType As Enumerations.TransactionType Implements ITrackingTransactionLine.TransactionType
      Get
        Return Enumerations.TransactionType.PurchaseDelivery
      End Get
    End Property

#End Region

#End Region

#Region "Calculations"

    Private ReadOnly Property BaseLandedUnitCost As Decimal
      Get
        ' Spreads the landed cost over the base-class Quantity and rounds to 4 places. For
        ' example, a landed cost of 10 over a quantity of 3 gives 3.3333.
        Return Decimal.Round(BaseLandedCost / MyBase.Quantity, 4, MidpointRounding.AwayFromZero)
      End Get
    End Property

    Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
      Get
        ' The factor for the line's unit of measure comes from the product's own unit list. Costs
        ' are divided by it to get a per-base-unit cost: a unit cost of 24 with a factor of 12
        ' gives 2.
        Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
      End Get
    End Property

#End Region

#Region "Overrides"

#Region "Properties"

    Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
      Get
        ' Negative lines are allowed only for products that are not assemblies, not serial-tracked
        ' and not lot-tracked.
        Return Not ProductDetails.IsAssembly AndAlso
               Not ProductDetails.IsSerialTracked AndAlso
               Not ProductDetails.IsLotTracked
      End Get
    End Property

    Public Overrides ReadOnly Property TotalVolume As Volume
      Get
        ' With no per-unit volume on the product, the base total is used. Otherwise the total is
        ' base quantity times unit volume in the product's measure, so 5 units at 0.2 gives 1.0.
        If ProductDetails.Volume Is Nothing Then
          Return MyBase.TotalVolume
        End If
        Return New Volume() With {
            .Value = (Me.BaseQuantity * ProductDetails.Volume.Value),
            .Measure = ProductDetails.Volume.Measure
         }
      End Get
    End Property

    Public Overrides ReadOnly Property TotalWeight As Mass
      Get
        ' Same pattern as TotalVolume: falls back to the base total when the product has no mass,
        ' otherwise returns base quantity times unit mass.
        If ProductDetails.Mass Is Nothing Then
          Return MyBase.TotalWeight
        End If
        Return New Mass() With {
            .Value = Me.BaseQuantity * ProductDetails.Mass.Value,
            .Measure = ProductDetails.Mass.Measure
         }
      End Get
    End Property

    Public Overrides ReadOnly Property ExtendedDescription() As String
      Get
        Return ProductDetails.ExtendedDescription
      End Get
    End Property

#End Region

#End Region

#Region "Process"

    Public Overrides Sub DoProcess()

      ' Base processing always runs, even when nothing was delivered.
      MyBase.DoProcess()

      ' A zero delivery stops here, so it records no last cost, no stock value and no database
      ' write.
      If QuantityDeliver = 0 Then Return

      ' The order matters. CalculateBaseStockValue sets HistoricalQuantityInvoiced and the stock
      ' values, CalculateAdjustmentQuantity sets QuantityInvoiceAdjustment, and
      ' UpdateDatabaseAfterProcess persists all of them.
      Me.UpdateLastCost()

      Me.CalculateBaseStockValue()

      Me.CalculateAdjustmentQuantity()

      Me.UpdateDatabaseAfterProcess()

      ' Only diminishing-stock products update the source order line's transaction quantities. The
      ' delivered quantity and base unit cost are passed, with the supplier group currency's
      ' decimal places.
      If ProductDetails.IsDiminishingStock Then
        TransactionHelper.UpdateTransactionQuantities(Enumerations.TransactionType.PurchaseDelivery,
                                                      Me.SourceOrderLineId,
                                                      Me.QuantityDeliver,
                                                      BaseUnitCostExclusiveWithDiscount,
                                                      SupplierDetails.Group.Currency.Decimals, Enumerations.TransactionType.Journal)
      End If

    End Sub

#End Region

#Region "Behaviors"

    Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
      MyBase.PropertyHasChanged(propertyName)

      ' Called on direct assignment and from OnChildChanged. It keeps the tracking object pointing
      ' at its owning line whenever it is replaced or edited.
      If propertyName.Equals(_TrackingProperty.Name) AndAlso Tracking IsNot Nothing Then
        Me.Tracking.TrackingTransactionLine = Me
      End If
    End Sub

    Protected Overrides Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)
      MyBase.OnBeforeInsertUpdate(IsPosted)

      ' On posting, a positive delivery marks its tracking dirty so the tracking is saved with the
      ' line even if it was not edited. Bypassing property checks keeps this from running rules or
      ' authorization.
      If Me.QuantityDeliver > 0 AndAlso IsPosted Then
        Using Me.BypassPropertyChecks
          If Tracking IsNot Nothing Then Tracking.MarkAsDirty()
        End Using
      End If

      ' Runs on every insert and update, posted or not, and clears earlier tracking details for
      ' this transaction type and line id.
      DeleteOldTrackingDetails(CType(Me, ITrackingTransactionLine).TransactionType,
                               CType(Me, ITrackingTransactionLine).TransactionLineId)
    End Sub

    ''' <summary>
    ''' Works out a last cost and saves it for the product at the line's location. It starts from
    ''' the delivery's own cost: discounted base unit cost plus landed unit cost, divided by the
    ''' unit factor. For a line linked to an order, invoiced figures replace or blend with that
    ''' cost. For example, with 100 invoiced for 10 units and 15 units delivered at a cost of 12,
    ''' the cost is (100 + 12 × 5) / 15 = 10.6667.
    ''' </summary>
    Private Sub UpdateLastCost()
      Dim cost As Decimal
      Dim unitCost As Decimal
      Dim invoicedCost As Decimal
      Dim quantityInvoiced As Decimal
      Dim otherValue As Decimal?

      ' Negative (returned) and zero deliveries leave the last cost unchanged.
      If Me.QuantityDeliver <= 0 Then Return

      cost = Decimal.Round((Me.BaseUnitCostExclusiveWithDiscount + Me.BaseLandedUnitCost) / Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)

      If Me.SourceOrderLineId <> 0 Then
        ' The table function fills invoicedCost, quantityInvoiced and otherValue by reference for
        ' the source order line.
        TransactionHelper.GetCost(String.Format("SELECT * FROM {0}({1})", "[cr].[getPurchaseInvoiceUnitCost]", "@SourceOrderLineId"),
                                  Me.SourceOrderLineId,
                                  Me.QuantityDeliver,
                                  invoicedCost,
                                  quantityInvoiced,
                                  otherValue)

        If quantityInvoiced <> 0 Then
          ' When the delivery is fully covered by invoices, the invoiced unit cost plus landed
          ' unit cost is used. Otherwise only the uninvoiced remainder is costed at the delivery
          ' cost.
          If Me.QuantityDeliver <= quantityInvoiced Then
            unitCost = Decimal.Round(invoicedCost / quantityInvoiced, 4, MidpointRounding.AwayFromZero)
            cost = unitCost + Me.BaseLandedUnitCost
          Else
            cost = Decimal.Round(((invoicedCost + (cost * (Me.QuantityDeliver - quantityInvoiced)))) / (Me.QuantityDeliver), 4, MidpointRounding.AwayFromZero)
          End If
        End If
      End If

      ' The transaction date comes from the root parent, so the line's Parent must be a
      ' PurchaseDeliveryLineList; DirectCast throws otherwise.
      ScalarCommand.ExecuteNonQuery("[ic].[updateLastCost]", New Dictionary(Of String, Object)() From {
          {"@ProductId", Me.Account},
          {"@TransactionDate", DirectCast(Me.Parent, PurchaseDeliveryLineList).RootParent.TransactionDate},
          {"@LastCost", cost},
          {"@LocationId", Me.Location}
      }, True)
    End Sub

    ''' <summary>
    ''' Sets BaseStockValue and BaseStockValueDifference. The difference is reset to 0 first, so a
    ''' line with no invoiced order history keeps a zero difference from any earlier run. The first
    ''' value prices the base quantity at the delivery's own unit cost, rounded to the base
    ''' currency's decimal places.
    ''' </summary>
    Private Sub CalculateBaseStockValue()
      Dim orderCost As Decimal
      Dim quantityInvoiced As Decimal

      LoadProperty(_BaseStockValueDifferenceProperty, 0)
      LoadProperty(_BaseStockValueProperty, Decimal.Round(Me.ProductDetails.GetStockCost(
                                                          Me.Location,
                                                          Me.BaseQuantity,
                                                          0,
                                                          (Me.BaseUnitCostExclusiveWithDiscount + Me.BaseLandedUnitCost) / Me.UnitOfMeasureFactor,
                                                          TrackingCommon.GetSerialNumberIds(Me)), Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

      ' Only diminishing-stock lines linked to an order line revisit the value using the order's
      ' invoiced cost.
      If Me.SourceOrderLineId <> 0 AndAlso ProductDetails.IsDiminishingStock Then
        Me.ProductDetails.GetOrderTransactionCost(Enumerations.TransactionType.PurchaseDelivery,
                                                  Me.SourceOrderLineId,
                                                  Me.QuantityDeliver,
                                                  orderCost,
                                                  quantityInvoiced,
                                                  Enumerations.TransactionType.Journal)

        ' Recorded even when zero, because UpdateDatabaseAfterProcess writes it back for the line.
        LoadProperty(PurchaseDeliveryLine._HistoricalQuantityInvoicedProperty, quantityInvoiced)

        If quantityInvoiced <> 0 Then
          'Proceed processing based on quantity invoiced
          Dim averageUnitCost As Decimal
          Dim creditStockValue As Decimal
          Dim unitCost As Decimal
          Dim otherValue As Decimal?

          orderCost = Decimal.Round(orderCost, 4, MidpointRounding.AwayFromZero)

          ' Blends the invoiced order cost with the delivery's unit cost for the uninvoiced part.
          ' For example, an order cost of 100 for 10 invoiced, with 15 delivered at 12, gives (100
          ' + 60) / 15 = 10.6667.
          averageUnitCost = Decimal.Round((orderCost + (Decimal.Round(Me.BaseUnitCostExclusiveWithDiscount, 4, MidpointRounding.AwayFromZero) * (Me.QuantityDeliver - quantityInvoiced))) / Me.QuantityDeliver, 4, MidpointRounding.AwayFromZero)

          ' Replaces the first stock value with one priced at the averaged unit cost plus landed
          ' unit cost.
          LoadProperty(_BaseStockValueProperty, Decimal.Round(Me.ProductDetails.GetStockCost(
                                                          Me.Location,
                                                          Me.BaseQuantity,
                                                          0,
                                                          (averageUnitCost + Me.BaseLandedUnitCost) / Me.UnitOfMeasureFactor,
                                                          TrackingCommon.GetSerialNumberIds(Me)), Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

          ' Passes the base-class Quantity and overwrites quantityInvoiced with the figure this
          ' function returns.
          TransactionHelper.GetCost(String.Format("SELECT * FROM {0}({1})", "[cr].[getPurchaseInvoiceCreditStockValue]", "@SourceOrderLineId"),
                                    Me.SourceOrderLineId,
                                    MyBase.Quantity,
                                    creditStockValue,
                                    quantityInvoiced,
                                    otherValue)

          'Use the old unit cost to recalculate the difference
          unitCost = Decimal.Round((Me.BaseStockValue / QuantityDeliver) - (creditStockValue / quantityInvoiced), 4, MidpointRounding.AwayFromZero)

          ' The difference is the per-unit gap between this line's stock value per delivered unit
          ' and the credited value per invoiced unit, times the invoiced quantity. With 160 over
          ' 15 delivered (10.6667) and 100 over 10 invoiced (10), it is 0.6667 × 10 = 6.67 at 2
          ' decimals.
          If unitCost <> 0 Then LoadProperty(_BaseStockValueDifferenceProperty, Decimal.Round(unitCost * quantityInvoiced, Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
        End If
      End If
    End Sub

    ''' <summary>
    ''' Decides how much of the delivery counts toward the invoice adjustment. The result is reset
    ''' to 0 and stays 0 unless the line is linked to an order and the product is diminishing stock
    ''' with average costing.
    ''' </summary>
    Private Sub CalculateAdjustmentQuantity()
      Dim SOH As Decimal

      LoadProperty(PurchaseDeliveryLine._QuantityInvoiceAdjustmentProperty, 0)

      If Me.SourceOrderLineId = 0 OrElse Not ProductDetails.IsDiminishingStock OrElse Me.ProductDetails.CostingMethod <> InventoryCostingMethod.Average Then Return

      SOH = Me.ProductDetails.GetStockOnHand(Me.Location)

      ' With non-negative stock on hand, or a negative delivery, the whole delivered quantity
      ' counts.
      If SOH >= 0 OrElse Me.QuantityDeliver < 0 Then
        LoadProperty(PurchaseDeliveryLine._QuantityInvoiceAdjustmentProperty, QuantityDeliver)
      ElseIf SOH + Me.QuantityDeliver > 0 Then
        LoadProperty(PurchaseDeliveryLine._QuantityInvoiceAdjustmentProperty, QuantityDeliver - System.Math.Abs(SOH))
      End If
    End Sub

    Friend Sub SetLandedCost(ByVal value As Decimal)
      ' Rounds to 4 places and uses SetProperty, so rules and change notification run as they
      ' would for a user edit.
      SetProperty(_LandedCostProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
    End Sub

    ''' <summary>
    ''' Guards the landed cost: it throws InvalidOperationException for non-diminishing products and
    ''' for lines with a negative order quantity.
    ''' </summary>
    Friend Sub SetImportCost(value As Decimal)
      If Not Me.ProductDetails.IsDiminishingStock Then Throw New InvalidOperationException(String.Format("Product code '{0}' is non diminishing and import cost cannot be set", Me.ProductDetails.Code))
      If Me.QuantityOrder < 0 Then Throw New InvalidOperationException(String.Format("Line {0} has a negative quantity and import cost cannot be set", Me.LineNo))
      Me.SetLandedCost(value)
    End Sub
#End Region

#Region "Child Events"

    Protected Overrides Sub OnChildChanged(args As Csla.Core.ChildChangedEventArgs)
      MyBase.OnChildChanged(args)

      ' Edits inside the tracking child are surfaced as a Tracking property change, so dependent
      ' rules re-run and the back-link is refreshed.
      If TypeOf args.ChildObject Is TransactionLineTracking Then PropertyHasChanged(_TrackingProperty.Name)
    End Sub

#End Region

#Region "Access Control"

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

      ' Tracking is writable only when the product requires tracking for stock coming in; StockIn
      ' is always True on this line.
      If propertyName.Equals(_TrackingProperty.Name) Then
        Return ProductDetails.IsTrackingRequired(CType(Me, ITrackingTransactionLine).StockIn)
      ElseIf propertyName.Equals(PurchaseDeliveryLine._UnitOfMeasureProperty.Name) AndAlso SourceOrderLineId = 0 Then
        Return True
      End If

      Return MyBase.CanWriteProperty(propertyName)

    End Function

#End Region

#Region "Validation"

    ''' <summary>
    ''' The trailing numbers are CSLA rule priorities, and lower values run first. When the account
    ''' changes, product-related properties are filled at priority 1 before cost properties at
    ''' priority 2. The stop-purchase check on order quantity runs at 5, after the cost update.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ValidationRules.AddRule(Of ICPurchaseDeliveryLine)(AddressOf CommonRules.ValidPurchaseProduct, _
                              PurchaseDeliveryLine._AccountProperty)

      ValidationRules.AddRule(Of ICPurchaseDeliveryLine)(AddressOf CheckStopPurchaseOrder, _
                              PurchaseDeliveryLine._QuantityOrderProperty, _
                              5)

      ValidationRules.AddRule(Of ICPurchaseDeliveryLine)(AddressOf UpdateProductRelatedProperties, _
                              PurchaseDeliveryLine._AccountProperty, _
                              1)

      ValidationRules.AddRule(Of ICPurchaseDeliveryLine)(AddressOf UpdateProductCostProperties, _
                              PurchaseDeliveryLine._AccountProperty, _
                              2)

      ValidationRules.AddRule(Of ICPurchaseDeliveryLine)(AddressOf UpdateProductCostProperties, _
                              PurchaseDeliveryLine._QuantityOrderProperty, _
                              2)

      ValidationRules.AddRule(Of ICPurchaseDeliveryLine)(AddressOf UpdateProductCostProperties, _
                              PurchaseDeliveryLine._UnitOfMeasureProperty, _
                              2)

      ValidationRules.AddRule(Of ICPurchaseDeliveryLine)(AddressOf UpdateProductCostProperties, _
                              PurchaseDeliveryLine._LocationProperty, _
                              2)

      ValidationRules.AddRule(Of ICPurchaseDeliveryLine)(AddressOf ValidateLocation, _
                              PurchaseDeliveryLine._LocationProperty)

      ValidationRules.AddRule(Of ICPurchaseDeliveryLine)(AddressOf ValidateUOM, _
                              PurchaseDeliveryLine._UnitOfMeasureProperty)

      ValidationRules.AddRule(Of ICPurchaseDeliveryLine)(AddressOf ValidateSupplierOrderQuantity, _
                              PurchaseDeliveryLine._QuantityOrderProperty, _
                              1)

      ' Dependent properties re-run the rules of the second property when the first changes. An
      ' account change rechecks location, quantities and unit of measure, and a location change
      ' rechecks the delivered quantity.
      ValidationRules.AddDependentProperty(PurchaseDeliveryLine._AccountProperty, PurchaseDeliveryLine._LocationProperty)

      ValidationRules.AddRule(Of ICPurchaseDeliveryLine)(AddressOf ValidateStockOnHand, _
                              PurchaseDeliveryLine._QuantityDeliverProperty, _
                              1)

      ValidationRules.AddDependentProperty(PurchaseDeliveryLine._AccountProperty, PurchaseDeliveryLine._LocationProperty)
      ValidationRules.AddDependentProperty(PurchaseDeliveryLine._AccountProperty, PurchaseDeliveryLine._QuantityDeliverProperty)
      ValidationRules.AddDependentProperty(PurchaseDeliveryLine._AccountProperty, PurchaseDeliveryLine._UnitOfMeasureProperty)
      ValidationRules.AddDependentProperty(PurchaseDeliveryLine._AccountProperty, PurchaseDeliveryLine._QuantityOrderProperty)
      ValidationRules.AddDependentProperty(PurchaseDeliveryLine._LocationProperty, PurchaseDeliveryLine._QuantityDeliverProperty)

      ' Ties tracking validation to account, location, delivered quantity and the tracking object
      ' itself.
      ValidationRules.AddTrackingRules(Of ICPurchaseDeliveryLine)(PurchaseDeliveryLine._AccountProperty, _
                                       PurchaseDeliveryLine._LocationProperty, _
                                       PurchaseDeliveryLine._QuantityDeliverProperty, _
                                       _TrackingProperty)

      ' A change to tracking rechecks the delivered quantity.
      ValidationRules.AddDependentProperty(_TrackingProperty, PurchaseDeliveryLine._QuantityDeliverProperty)
    End Sub

#End Region

#Region "Tracking"

    Public Sub UpdateTrackingDetails(target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
      ' Tracking is rebuilt only while rules run during a fetch or after a property change; in any
      ' other rule state the call does nothing.
      If RuleState <> ValidationRuleState.OnFetch AndAlso RuleState <> ValidationRuleState.PropertyHasChanged Then Return

      ' Bypassing property checks lets the rebuild go through even when CanWriteProperty would
      ' refuse Tracking.
      Using Me.BypassPropertyChecks
        Me.Tracking = TransactionLineTracking.GetObject(target)
      End Using
    End Sub

#End Region

#Region " Factory "

    ''' <summary>
    ''' Protected so that instances come only from the factory methods through the data portal.
    ''' </summary>
    Protected Sub New()
    End Sub

    Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As ICPurchaseDeliveryLine
      ' The argument array matches the Child_Fetch signature and fixes the line type to IC.
      Return DataPortal.FetchChild(Of ICPurchaseDeliveryLine)(
              New Object() {edr, PurchaseLineType.IC, currencyDetails})
    End Function

    Protected Friend Shared Function NewObject() As ICPurchaseDeliveryLine
      Return DataPortal.CreateChild(Of ICPurchaseDeliveryLine)()
    End Function

    Protected Friend Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As ICPurchaseDeliveryLine
      Return DataPortal.CreateChild(Of ICPurchaseDeliveryLine)(source)
    End Function

    Private Sub Child_Create()
      ' Marks the line as an IC line before the base creation runs.
      LoadProperty(_AccountTypeProperty, PurchaseLineType.IC)

      MyBase.Child_Create()
    End Sub

    Private Sub Child_Create(ByVal source As IPurchaseTransactionLine)
      LoadProperty(_AccountTypeProperty, PurchaseLineType.IC)
      ' Copies quantities, location and unit of measure from the source with LoadProperty, so no
      ' rules fire. The base then handles the rest of the source.
      LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
      LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
      LoadProperty(_LocationProperty, source.Location)
      LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)

      MyBase.Child_Create(source)
    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, accountType As PurchaseLineType, ByVal currencyDetails As CurrencyDetailInfo)
      With edr
        ' Loads product-specific columns before the base OnFetch. Tracking is built last, because
        ' TransactionLineTracking.GetObject reads the now fully loaded line.
        LoadProperty(_AccountProperty, .GetInteger("ProductId"))
        LoadProperty(_LocationProperty, .GetInteger("LocationId"))
        LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
      End With

      OnFetch(edr, accountType, currencyDetails)

      LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))
    End Sub

    Private Sub Child_Insert(ByVal parent As PurchaseDelivery, ByVal IsPosted As Boolean)
      ' Insert and update share one path; the parent and posted flag go to OnInsertUpdate.
      OnInsertUpdate(parent, IsPosted)
    End Sub

    Private Sub Child_Update(ByVal parent As PurchaseDelivery, ByVal IsPosted As Boolean)
      OnInsertUpdate(parent, IsPosted)
    End Sub

    Private Sub Child_DeleteSelf(ByVal parent As PurchaseDelivery, ByVal IsPosted As Boolean)
      ' Deletion ignores the posted flag and passes only the parent.
      OnDeleteSelf(parent)
    End Sub

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Persists the values computed by the earlier DoProcess steps through a stored procedure, on
    ''' its own platform connection. Calling it before those steps would write stale or zero values.
    ''' </summary>
    Private Sub UpdateDatabaseAfterProcess()

      Using connectManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cm As SqlCommand = connectManager.Connection.CreateCommand

          cm.CommandType = CommandType.StoredProcedure
          cm.CommandText = "[cr].[updatePurchaseDeliveryLine]"

          With cm
            .Parameters.AddWithValue("@PurchaseDeliveryLineId", Me.Id)
            .Parameters.AddWithValue("@QuantityInvoiced", Me.HistoricalQuantityInvoiced)
            .Parameters.AddWithValue("@QuantityInvoiceAdjustment", Me.QuantityInvoiceAdjustment)
            .Parameters.AddWithValue("@StockValue", Me.BaseStockValue)
            .Parameters.AddWithValue("@ForeignStockValue", Me.StockValue)
            .Parameters.AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")

            .ExecuteNonQuery()
          End With

        End Using
      End Using
    End Sub

#End Region

#Region "ITransaction Implementation"

#Region "Properties"

    Private ReadOnly Property DestinationLocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
      Get
        ' A delivery has no destination location, so none is reported to tracking.
        Return Nothing
      End Get
    End Property

    Private ReadOnly Property TransactionParent As ITransaction Implements ITrackingTransactionLine.TransactionParent
      Get
        Return Me.RootParent
      End Get
    End Property

    Private ReadOnly Property StockIn As Boolean Implements ITrackingTransactionLine.StockIn
      Get
        ' Returns True regardless of the quantity's sign.
        Return True
      End Get
    End Property


    Private ReadOnly Property SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property SourceDocumentType As Enumerations.TransactionType Implements ITrackingTransactionLine.SourceDocumentType
      Get
        ' An empty source document type is reported as Journal. Otherwise the base string is
        ' converted with ToFieldName and parsed, and Enum.Parse throws if it matches no
        ' TransactionType member.
        If String.IsNullOrEmpty(MyBase.SourceDocumentType) Then Return Enumerations.TransactionType.Journal

        Return CType([Enum].Parse(GetType(Enumerations.TransactionType), MyBase.SourceDocumentType.ToFieldName()), Enumerations.TransactionType)
      End Get
    End Property

    Private ReadOnly Property RuleState As ValidationRuleState Implements ITrackingTransactionLine.RuleState
      Get
        Return MyBase.RuleState
      End Get
    End Property

    Private ReadOnly Property CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
      Get
        ' Returns 0 when the line has no supplier details.
        If Me.SupplierDetails IsNot Nothing Then Return Me.SupplierDetails.Id
        Return 0
      End Get
    End Property

    Private ReadOnly Property JobId As Integer Implements ITrackingTransactionLine.JobId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property ServiceItemId As Integer Implements ITrackingTransactionLine.ServiceItemId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property ServiceRequestId As Integer Implements ITrackingTransactionLine.ServiceRequestId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property TransactionDate As Date Implements ITrackingTransactionLine.TransactionDate
      Get
        Return MyBase.TransactionDate
      End Get
    End Property

    Private ReadOnly Property TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
      Get
        ' Unit cost for tracking is the total less tax, plus landed cost, over the base delivered
        ' quantity. For example, a total of 115 with tax 15, landed cost 10 and 20 units gives 110
        ' / 20 = 5.5.
        Return (Me.BaseTotal - Me.BaseTax + Me.BaseLandedCost).SafeDivide(Me.BaseQuantityDeliver)
      End Get
    End Property

    Private ReadOnly Property TransactionLineId As Integer Implements ITrackingTransactionLine.TransactionLineId
      Get
        Return Me.Id
      End Get
    End Property

    Private ReadOnly Property WriteTrackingOnProcess As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
      Get
        Return True
      End Get
    End Property

    Private ReadOnly Property TransactionNumber As String Implements ITrackingTransactionLine.TransactionNumber
      Get
        ' A line not yet attached to a list reports an empty transaction number.
        If Me.Parent Is Nothing Then Return String.Empty
        Return DirectCast(Me.Parent, IPurchaseTransactionLineList).RootParent.TransactionNumber
      End Get
    End Property

    Private ReadOnly Property UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
      Get
        ' Whether tracking needs updating is decided entirely by the product.
        Return ProductDetails.DoesTrackingNeedUpdating()
      End Get
    End Property

    <DefaultValue(False)>
    Private Property TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging
      Get
        Return _TrackingIsChanging
      End Get
      Set(value As Boolean)
        _TrackingIsChanging = value
      End Set
    End Property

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

    Private ReadOnly Property Quantity As Decimal Implements ITrackingTransactionLine.Quantity
      Get
        ' Tracking always receives a non-negative count, so a base quantity of -3 is reported as
        ' 3.
        Return System.Math.Abs(Me.BaseQuantity)
      End Get
    End Property

    Private ReadOnly Property ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
      Get
        Return 0
      End Get
    End Property

#End Region

#End Region

  End Class

End Namespace
