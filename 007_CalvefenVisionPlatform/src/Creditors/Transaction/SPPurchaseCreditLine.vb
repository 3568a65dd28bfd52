' Represents a purchase credit line for a structured product: the product account (Account2) and
' the structured account (Account) select cached detail objects that drive unit conversion,
' totals, cost and tracking rules. When the credit is processed, the line works out a base stock
' value from the source order's earlier returns and invoices, writes it with a stored procedure,
' and for diminishing stock pushes the credited quantity back onto the source order line. A
' TransactionLineTracking child is rebuilt on fetch and kept pointing at this line through
' PropertyHasChanged and OnChildChanged. The private tracking interface members expose this line
' as a stock-out movement with no customer, job or service links.
Imports Csla
Imports Csla.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

  <Serializable()>
  Public NotInheritable Class SPPurchaseCreditLine
    Inherits PurchaseCreditLine
    Implements IStructuredProductDetail
    Implements ITrackingTransactionLine

    ''' <summary>
    ''' Plain field rather than a registered property, so setting TrackingIsChanging raises no
    ''' property change and does not mark the line dirty.
    ''' </summary>
    Private _TrackingIsChanging As Boolean

#Region " Business Properties & Methods "

#Region "Properties"

    Public ReadOnly Property StructuredProductDetails As StructuredProductDetailInfo Implements IStructuredProductDetail.StructuredProductDetails
      <DebuggerStepThrough()> Get
        ' Each read goes to the shared cache by id and nothing is held on the line, so a new
        ' Account value is seen on the next read.
        Return DetailInfoCache.GetCache().GetObject(Of StructuredProductDetailInfo)(Me.Account)
      End Get
    End Property

    ''' <summary>
    ''' Keyed by Account2; the unit factor, negative-line rule, totals, description, costs and
    ''' tracking requirement all read from this.
    ''' </summary>
    Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
      <DebuggerStepThrough()> Get
        Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Me.Account2)
      End Get
    End Property

    Public ReadOnly Property LocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
      <DebuggerStepThrough()> Get
        Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Me.Location)
      End Get
    End Property
    Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
      <DebuggerStepThrough()> Get
        Return DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
      End Get
    End Property
#End Region

#End Region

#Region " Properties "

    ''' <summary>
    ''' Set only by CalculateBaseStockValue through LoadProperty, so loading it runs no rules and
    ''' needs no write permission.
    ''' </summary>
    Public Overrides ReadOnly Property BaseStockValue As Decimal
      Get
        Return GetProperty(_BaseStockValueProperty)
      End Get
    End Property

    Private Shared ReadOnly _BaseStockValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SPPurchaseCreditLine), New PropertyInfo(Of Decimal)("BaseStockValue"))

#End Region

#Region " Child Lists "

#End Region

#Region " Tracking "

    ''' <summary>
    ''' Writes go through SetProperty, so CanWriteProperty is consulted first, and
    ''' PropertyHasChanged then links the new tracking object back to this line.
    ''' </summary>
    Public Property Tracking As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
      Get
        Return GetProperty(_TrackingProperty)
      End Get
      Set(ByVal value As TransactionLineTracking)
        SetProperty(_TrackingProperty, value)
      End Set
    End Property
    Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(SPPurchaseCreditLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))

    ''' <summary>
    ''' Always PurchaseCredit; DeleteOldTrackingDetails uses it together with TransactionLineId to
    ''' find this line's earlier tracking rows.
    ''' </summary>
    Private ReadOnly Property TransactionType As TransactionType Implements ITrackingTransactionLine.TransactionType
      <DebuggerStepThrough()>
      Get
        Return TransactionType.PurchaseCredit
      End Get
    End Property

#End Region

#Region " ITransactionLine "

    ''' <summary>
    ''' Converts the chosen unit of measure to base units: with a factor of 12, Quantity turns a
    ''' return of 2 into 24, and the cost-based path in CalculateBaseStockValue divides the unit
    ''' cost by 12.
    ''' </summary>
    Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
      <DebuggerStepThrough()> Get
        Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
      End Get
    End Property

    Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
      <DebuggerStepThrough()>
      Get
        ' Only a product that is neither an assembly nor serial-tracked nor lot-tracked may have
        ' negative lines.
        Return Not Me.ProductDetails.IsAssembly AndAlso Not Me.ProductDetails.IsSerialTracked AndAlso Not Me.ProductDetails.IsLotTracked
      End Get
    End Property

    Public Overrides ReadOnly Property TotalVolume() As UnitManagement.Volume
      Get
        ' Without a product volume the base total is used; otherwise base quantity times unit
        ' volume in the product's measure, e.g. 10 base units at 0.5 gives 5.
        If Me.ProductDetails.Volume Is Nothing Then Return MyBase.TotalVolume
        Return New UnitManagement.Volume With {.Value = Me.BaseQuantity * Me.ProductDetails.Volume.Value, .Measure = Me.ProductDetails.Volume.Measure}
      End Get
    End Property

    Public Overrides ReadOnly Property TotalWeight() As UnitManagement.Mass
      Get
        ' Same rule as TotalVolume, using the product's mass per base unit.
        If Me.ProductDetails.Mass Is Nothing Then Return MyBase.TotalWeight
        Return New UnitManagement.Mass With {.Value = Me.BaseQuantity * Me.ProductDetails.Mass.Value, .Measure = Me.ProductDetails.Mass.Measure}
      End Get
    End Property

    Public Overrides ReadOnly Property ExtendedDescription As String
      <DebuggerStepThrough()> Get
        Return Me.ProductDetails.ExtendedDescription
      End Get
    End Property

#End Region

#Region " Transaction "

    ''' <summary>
    ''' Base processing always runs; the stock value, database update and source quantity update
    ''' below only follow for a non-zero credit.
    ''' </summary>
    Public Overrides Sub DoProcess()

      MyBase.DoProcess()

      If Me.QuantityCredit = 0D Then Exit Sub

      ' Must come before the database update, which sends HistoricalQuantityReturned and
      ' BaseStockValue as set here.
      Me.CalculateBaseStockValue()
      Me.UpdateDatabaseAfterProcess()
      ' Only diminishing-stock products push the credited quantity and discounted unit cost back
      ' onto the source order line, rounded to the supplier's currency decimals.
      If Me.ProductDetails.IsDiminishingStock Then
        TransactionHelper.UpdateTransactionQuantities(TransactionType.PurchaseCredit, _
                                        Me.SourceOrderLineId, Me.QuantityCredit, _
                                        Me.BaseUnitCostExclusiveWithDiscount, _
                                        Me.SupplierDetails.Group.Currency.Decimals, _
                                        TransactionType.Journal)
      End If
    End Sub

#End Region

#Region " Tracking "

    ''' <summary>
    ''' Keeps the tracking child's back-reference on this line whenever Tracking is replaced or
    ''' OnChildChanged relays a change inside it.
    ''' </summary>
    Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
      MyBase.PropertyHasChanged(propertyName)

      If propertyName.Equals(_TrackingProperty.Name) AndAlso Not (Me.Tracking Is Nothing) Then
        Me.Tracking.TrackingTransactionLine = Me
      End If
    End Sub

    Protected Overrides Sub OnBeforeInsertUpdate(IsPosted As Boolean)
      MyBase.OnBeforeInsertUpdate(IsPosted)

      ' On a posted save the tracking child is forced dirty so it is saved with the line; the
      ' bypass keeps rule and write checks out of this.
      If IsPosted Then
        Using BypassPropertyChecks
          If Not Tracking Is Nothing Then Tracking.MarkAsDirty()
        End Using
      End If

      ' remove existing tracking information (fix for precision issues with tracking suggestion and buffering)
      Me.DeleteOldTrackingDetails(Me.TransactionType, Me.TransactionLineId)
    End Sub


#End Region

#Region " Methods: Protected "

    ''' <summary>
    ''' Calculate the base stock value
    ''' </summary>
    Private Sub CalculateBaseStockValue()
      ' unable to determine stock value from the source transaction if the transactions was not diminishing
      ' NOTE: non associated entries are not considered to be diminishing (Purchase exists on return)
      If Me.SourceOrderLineId = 0 OrElse Not Me.ProductDetails.IsDiminishingStock OrElse Me.QuantityCredit = 0D Then
        ' Values the stock from its cost at the location instead: unit cost per base unit is the
        ' discounted cost divided by the factor (24 per box of 12 gives 2), and the result is
        ' rounded to base currency decimals with midpoints away from zero.
        LoadProperty(_BaseStockValueProperty, Math.Round(Me.ProductDetails.GetStockCost(Me.Location, 0D, Me.BaseQuantity, Me.BaseUnitCostExclusiveWithDiscount / Me.UnitOfMeasureFactor, TrackingCommon.GetSerialNumberIds(Me)), Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
        Return
      End If

      ' The cost to reverse, built from earlier returns plus any invoiced cost still to credit.
      Dim purchaseStockValue As Decimal = 0D                 'Value to return against source lines.
      ' Cost and quantity already returned against the source order line, read back from the
      ' order-cost call below.
      Dim historicalCost As Decimal
      Dim returnsAlreadyMade As Decimal

      ProductDetails.GetOrderTransactionCost(TransactionType.PurchaseCredit, SourceOrderLineId, QuantityCredit, _
                                             historicalCost, returnsAlreadyMade, TransactionType.Journal)
      ' Kept on the line so UpdateDatabaseAfterProcess can send it as the quantity returned.
      LoadProperty(_HistoricalQuantityReturnedProperty, returnsAlreadyMade)
      ' Historical cost only seeds the value when returns have already been made; otherwise it
      ' starts at zero.
      If returnsAlreadyMade <> 0 Then purchaseStockValue = historicalCost

      ' is there a need to revert the additional quantities invoiced against the line
      If Me.QuantityCredit > returnsAlreadyMade Then
        ' Receives the cost and quantity for the part of the credit that earlier returns do not
        ' cover, e.g. a credit of 10 with 4 already returned asks for 6.
        Dim invoicedCost, invoicedQuantity As Decimal
        ' A credit raised from an invoice prices that invoice line alone; any other source prices
        ' against invoices across the source order line.
        If SourceDocumentType = GetType(Calvefen.Vision.Platform.Creditors.Transaction.PurchaseInvoice).Name Then
          ProductDetails.GetTransactionCost(TransactionType.PurchaseCredit, SourceOrderLineId, TransactionType.PurchaseInvoice, SourceLineId, QuantityCredit - returnsAlreadyMade, invoicedCost, invoicedQuantity)
        Else
          ProductDetails.GetOrderTransactionCost(TransactionType.PurchaseCredit, SourceOrderLineId, QuantityCredit - returnsAlreadyMade, invoicedCost, invoicedQuantity, TransactionType.PurchaseInvoice)
        End If
        ' Adds the invoiced cost to any historical cost already taken.
        purchaseStockValue += invoicedCost
      End If

      ' is there still an outstanding credit against the line
      If Me.QuantityCredit > returnsAlreadyMade Then
        ' Some credit is still outstanding: the unit cost is the accumulated value over the base
        ' quantity rounded to supplier currency decimals, e.g. 150 over 6 gives 25, then priced
        ' through GetStockCost and rounded to base currency decimals.
        LoadProperty(_BaseStockValueProperty, Math.Round(Me.ProductDetails.GetStockCost(Me.Location, 0D, Me.BaseQuantity, Math.Round(purchaseStockValue / Me.BaseQuantity, Me.SupplierDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero), TrackingCommon.GetSerialNumberIds(Me)), Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
      Else
        ' Earlier returns cover the whole credit, so the accumulated cost is taken as it stands,
        ' rounded only.
        LoadProperty(_BaseStockValueProperty, Math.Round(purchaseStockValue, Me.BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
      End If

    End Sub


#End Region

#Region " Event Hooks "

    ''' <summary>
    ''' Changes made inside the tracking child are treated as a change of Tracking itself, so the
    ''' back-reference is restored and the rules tied to Tracking run again.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(e As ChildChangedEventArgs)
      MyBase.OnChildChanged(e)

      If TypeOf e.ChildObject Is TransactionLineTracking Then
        Me.PropertyHasChanged(_TrackingProperty.Name)

      End If
    End Sub

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
      If propertyName.Equals(_TrackingProperty.Name) Then
        ' Tracking is writable only when the product requires tracking for stock going out, since
        ' StockIn1 is always False here.
        Return Me.ProductDetails.IsTrackingRequired(Me.StockIn1)

      ElseIf propertyName.Equals(_UnitOfMeasureProperty.Name) OrElse _
              propertyName.Equals(_Account2Property.Name) Then
        ' not allowed to amend the values after an association has been made
        If SourceOrderLineId = 0 Then Return True

      End If
      ' On an associated line, product and unit of measure changes are not refused here; like
      ' every other property they are left to the base check.
      Return MyBase.CanWriteProperty(propertyName)
    End Function

    ''' <summary>
    ''' Rules on the same property run in ascending priority, so the numbers below set which checks
    ''' and updates see which values.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' note: order of values will impact the associated rules execution order 

      ' define the product account
      ValidationRules.AddRule(Of IPurchaseTransactionLine)(AddressOf Account2Required, _Account2Property, -1)
      ' Runs after Account2Required at -1, so the product is only checked for purchasing once one
      ' has been given.
      ValidationRules.AddRule(Of SPPurchaseCreditLine)(AddressOf CommonRules.ValidPurchaseProduct, _Account2Property, 1)
      ' make sure product is in stock, if the change is being flowed from the account link
      ValidationRules.AddRule(Of SPPurchaseCreditLine)(AddressOf CheckStopPurchaseOrder, _QuantityBackOrderProperty, 5)

      ' define the structured account
      ValidationRules.AddRule(Of SPPurchaseCreditLine)(AddressOf Calvefen.Vision.Platform.Validation.CommonRules.ValidStructuredProduct, _AccountProperty)

      ' process related rules
      ValidationRules.AddRule(Of SPPurchaseCreditLine)(AddressOf UpdateProductRelatedProperties, _Account2Property, 1)
      ' The location is checked at priority 0, and ValidateStockOnHand then checks the return
      ' quantity at priority 1.
      ValidationRules.AddRule(Of SPPurchaseCreditLine)(AddressOf ValidateLocation, _LocationProperty, 0)
      ValidationRules.AddRule(Of SPPurchaseCreditLine)(AddressOf ValidateStockOnHand, _QuantityReturnProperty, 1)


      ' The cost update is bound to three properties: after the product checks, after a quantity
      ' credit change, and at -1 on a unit change, so costs are refreshed before ValidateUOM runs
      ' at the default priority.
      ValidationRules.AddRule(Of SPPurchaseCreditLine)(AddressOf UpdateProductCostProperties, _Account2Property, 2)
      ValidationRules.AddRule(Of SPPurchaseCreditLine)(AddressOf UpdateProductCostProperties, _QuantityCreditProperty, 2)
      ValidationRules.AddRule(Of SPPurchaseCreditLine)(AddressOf UpdateProductCostProperties, _UnitOfMeasureProperty, -1)
      ValidationRules.AddRule(Of SPPurchaseCreditLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)
      'make sure ordered quantities dont exceed comparable order quantities for supplier
      ValidationRules.AddRule(Of SPPurchaseCreditLine)(AddressOf ValidateSupplierOrderQuantity, _QuantityBackOrderProperty, 1)

      ' A product change re-checks location, return and order quantities, and a location change
      ' re-checks the return quantity against stock there.
      ValidationRules.AddDependentProperty(_Account2Property, _LocationProperty)
      ValidationRules.AddDependentProperty(_Account2Property, _QuantityReturnProperty)
      ValidationRules.AddDependentProperty(_Account2Property, _QuantityOrderProperty)
      ValidationRules.AddDependentProperty(_LocationProperty, _QuantityReturnProperty)

      ' TRACKING: add standard rules for the tracking requirements
      ValidationRulesExtensions.AddTrackingRules(Of SPPurchaseCreditLine)(ValidationRules, _Account2Property, _LocationProperty, _QuantityReturnProperty, _TrackingProperty)
      ' Any tracking change re-runs the return quantity rules, so tracked quantities and the
      ' return stay matched.
      ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityReturnProperty)
    End Sub

#End Region

#Region " Validation "


    ''' <summary>
    ''' Rebuilds the tracking child for the given line only while fetching or reacting to a property
    ''' change; in any other rule state Tracking is left as it is.
    ''' </summary>
    Public Sub UpdateTrackingDetails(ByVal target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
      ' only update the tracking information during a 'change of transaction' or it is being loaded
      If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.PropertyHasChanged Then
        ' The bypass lets the assignment through even where CanWriteProperty would refuse Tracking
        ' for a product that does not require tracking.
        Using BypassPropertyChecks
          Tracking = TransactionLineTracking.GetObject(target)
        End Using
      End If
    End Sub
#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Kept non-public so new lines come through the factory methods and the data portal.
    ''' </summary>
    Protected Sub New()
      ' require use of factory methods
    End Sub

    Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SPPurchaseCreditLine
      ' Passes the SP line type and currency details through to Child_Fetch, which hands both to
      ' OnFetch.
      Return DataPortal.FetchChild(Of SPPurchaseCreditLine)(edr, PurchaseLineType.SP, currencyDetails)
    End Function

    Protected Friend Shared Function NewObject() As SPPurchaseCreditLine
      Return DataPortal.CreateChild(Of SPPurchaseCreditLine)()
    End Function

    Protected Friend Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As SPPurchaseCreditLine
      ' Routes to the Child_Create overload that copies quantities, location and unit of measure
      ' from the given line.
      Return DataPortal.CreateChild(Of SPPurchaseCreditLine)(source)
    End Function

    ''' <summary>
    ''' The line type is loaded before the base create runs, so it is already SP while the base
    ''' initialises.
    ''' </summary>
    Private Sub Child_Create()
      ' set the correct line type
      LoadProperty(PurchaseLine(Of PurchaseCreditLine)._AccountTypeProperty, PurchaseLineType.SP)

      MyBase.Child_Create()
    End Sub

    Private Sub Child_Create(source As IPurchaseTransactionLine)
      ' set the correct line type
      LoadProperty(PurchaseLine(Of PurchaseCreditLine)._AccountTypeProperty, PurchaseLineType.SP)

      ' prime the inheriting qualtities we will want to copy across
      LoadProperty(PurchaseLine(Of PurchaseCreditLine)._QuantityCreditProperty, source.QuantityCredit)
      ' LoadProperty primes the copied values without running rules or raising change events; the
      ' base create then runs with them in place.
      LoadProperty(PurchaseLine(Of PurchaseCreditLine)._QuantityReturnProperty, source.QuantityReturn)
      LoadProperty(PurchaseLine(Of PurchaseCreditLine)._QuantityBackOrderProperty, source.QuantityBackOrder)

      LoadProperty(PurchaseLine(Of PurchaseCreditLine)._LocationProperty, source.Location)
      LoadProperty(PurchaseLine(Of PurchaseCreditLine)._UnitOfMeasureProperty, source.UnitOfMeasure)

      MyBase.Child_Create(source)
    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal accountType As PurchaseLineType, ByVal currencyDetails As CurrencyDetailInfo)
      With edr
        ' Product, structured product, location, unit and pricing ids are loaded first so the
        ' cached detail lookups work during OnFetch.
        LoadProperty(PurchaseLine(Of PurchaseCreditLine)._Account2Property, .GetInteger("ProductId"))
        LoadProperty(PurchaseLine(Of PurchaseCreditLine)._AccountProperty, .GetInteger("StructuredProductId"))
        LoadProperty(PurchaseLine(Of PurchaseCreditLine)._LocationProperty, .GetInteger("LocationId"))
        LoadProperty(PurchaseLine(Of PurchaseCreditLine)._UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
        LoadProperty(PurchaseLine(Of PurchaseCreditLine)._PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
      End With

      OnFetch(edr, accountType, currencyDetails)

      ' Built last because GetObject is given this line, whose ids and base fields must already be
      ' loaded.
      LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))
    End Sub

    ''' <summary>
    ''' Insert and update share OnInsertUpdate, passing the parent credit and the posted flag.
    ''' </summary>
    Private Sub Child_Insert(parent As Creditors.Transaction.PurchaseCredit, IsPosted As Boolean)
      OnInsertUpdate(parent, IsPosted)
    End Sub

    Private Sub Child_Update(parent As Creditors.Transaction.PurchaseCredit, IsPosted As Boolean)
      OnInsertUpdate(parent, IsPosted)
    End Sub

    Private Sub Child_DeleteSelf(parent As Creditors.Transaction.PurchaseCredit, IsPosted As Boolean)
      ' The posted flag is not passed on for a delete.
      OnDeleteSelf(parent)
    End Sub

#End Region

#Region "Data Access"

    ''' <summary>
    ''' Writes the processed figures back to the credit line through a stored procedure on the
    ''' company's platform connection; the Using blocks dispose both the command and the manager.
    ''' </summary>
    Private Sub UpdateDatabaseAfterProcess()

      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = mgr.Connection.CreateCommand()
          cmd.CommandType = System.Data.CommandType.StoredProcedure
          cmd.CommandText = "[cr].[updatePurchaseCreditLine]"
          With cmd.Parameters
            .AddWithValue("@PurchaseCreditLineId", Me.Id)
            .AddWithValue("@QuantityReturned", HistoricalQuantityReturned)
            .AddWithValue("@StockValue", BaseStockValue)
            ' StockValue comes from the base class and is not recalculated here, unlike
            ' BaseStockValue.
            .AddWithValue("@ForeignStockValue", StockValue)
            .AddWithValue("@ApplicationKey", "APPLICATION_KEY")
          End With
          cmd.ExecuteNonQuery()
        End Using
      End Using

    End Sub

#End Region

#Region " Interfaces "

#Region " ITrackingTransactionLine Interface "

    Private ReadOnly Property Quantity As Decimal Implements ITrackingTransactionLine.Quantity
      Get
        ' Return quantity in base units rounded to four places, made positive so negative lines
        ' still give a positive tracked quantity, e.g. -2.5 × 12 = -30 gives 30.
        Return Math.Abs((Math.Round(Me.QuantityReturn * Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero)))
      End Get
    End Property

    ''' <summary>
    ''' A credit only moves stock out, so there is no destination location.
    ''' </summary>
    Private ReadOnly Property DestinationLocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
      Get
        Return Nothing
      End Get
    End Property

    Private ReadOnly Property TransactionParent As ITransaction Implements ITrackingTransactionLine.TransactionParent
      Get
        Return Me.RootParent
      End Get
    End Property

    ''' <summary>
    ''' Always False, marking this line as stock out; CanWriteProperty passes it to
    ''' IsTrackingRequired.
    ''' </summary>
    Private ReadOnly Property StockIn1 As Boolean Implements ITrackingTransactionLine.StockIn
      <System.Diagnostics.DebuggerStepThrough()> Get
        Return False
      End Get
    End Property

    Private ReadOnly Property SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
      <System.Diagnostics.DebuggerStepThrough()> Get
        Return Me.SourceLineId

      End Get
    End Property

    Private ReadOnly Property TrackingSourceDocumentType As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
      <System.Diagnostics.DebuggerStepThrough()> Get
        ' An empty source document type maps to Journal; otherwise the name, after ToFieldName,
        ' must match a TransactionType member or Enum.Parse throws.
        If String.IsNullOrEmpty(Me.SourceDocumentType) Then Return TransactionType.Journal
        Return DirectCast([Enum].Parse(GetType(TransactionType), Me.SourceDocumentType.ToFieldName), TransactionType)

      End Get
    End Property

    Private ReadOnly Property TrackingRuleState As ValidationRuleState Implements ITrackingTransactionLine.RuleState
      <System.Diagnostics.DebuggerStepThrough()> Get
        Return Me.RuleState

      End Get
    End Property

    Private ReadOnly Property CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
      <System.Diagnostics.DebuggerStepThrough()> Get
        ' Purchase credits carry no customer, job or service links, so these ids are always 0.
        Return 0

      End Get
    End Property

    Private ReadOnly Property SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
      <System.Diagnostics.DebuggerStepThrough()> Get
        ' A line without supplier details reports supplier 0.
        If Me.SupplierDetails Is Nothing Then Return 0
        Return Me.SupplierDetails.Id

      End Get
    End Property

    Private ReadOnly Property JobId As Integer Implements ITrackingTransactionLine.JobId
      <System.Diagnostics.DebuggerStepThrough()> Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property ServiceItemId As Integer Implements ITrackingTransactionLine.ServiceItemId
      <System.Diagnostics.DebuggerStepThrough()> Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property ServiceRequestId As Integer Implements ITrackingTransactionLine.ServiceRequestId
      <System.Diagnostics.DebuggerStepThrough()> Get
        Return 0
      End Get
    End Property


    Private ReadOnly Property TrackingTransactionDate As Date Implements ITrackingTransactionLine.TransactionDate
      <System.Diagnostics.DebuggerStepThrough()> Get
        Return Me.TransactionDate
      End Get
    End Property

    Private ReadOnly Property TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
      <System.Diagnostics.DebuggerStepThrough()> Get
        ' Uses the cost before discount, whereas stock value calculations use the discounted cost.
        Return Me.BaseUnitCostExclusive
      End Get
    End Property

    Private ReadOnly Property TransactionLineId As Integer Implements ITrackingTransactionLine.TransactionLineId
      <System.Diagnostics.DebuggerStepThrough()> Get
        Return Me.Id
      End Get
    End Property

    Private ReadOnly Property WriteTrackingOnProcess As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
      Get
        ' The tracking child is never written during processing for this line.
        Return False
      End Get
    End Property

    Private ReadOnly Property TransactionNumber As String Implements ITrackingTransactionLine.TransactionNumber
      <System.Diagnostics.DebuggerStepThrough()> Get
        ' A line not yet in a list has no transaction number and returns an empty string.
        If Me.Parent Is Nothing Then Return String.Empty
        Return DirectCast(Me.Parent, Calvefen.Vision.Platform.Creditors.Transaction.IPurchaseTransactionLineList).RootParent.TransactionNumber
      End Get
    End Property


    Private ReadOnly Property UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
      Get
        ' Whether tracking needs updating is left entirely to the product.
        Return ProductDetails.DoesTrackingNeedUpdating()

      End Get
    End Property

    ''' <summary>
    ''' The attribute only describes the default; the backing field already starts as False.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False)>
    Private Property TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging
      Get
        Return _TrackingIsChanging
      End Get
      Set(value As Boolean)
        _TrackingIsChanging = value
      End Set
    End Property

    Private ReadOnly Property IncludedInStocktake As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
      <DebuggerStepThrough()> Get
        ' Purchase credit lines are never part of a stocktake or stock transfer and have no child
        ' line.
        Return False
      End Get
    End Property

    Private ReadOnly Property IncludedInStockTransfer As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
      <DebuggerStepThrough()> Get
        Return False
      End Get
    End Property

    Private ReadOnly Property ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
      <DebuggerStepThrough()> Get
        Return 0
      End Get
    End Property

#End Region


#End Region

  End Class

End Namespace
