' Represents an inventory ("IC") line on a sales credit: it returns stock into a location, works
' out the line's cost, and tracks serial or lot details for the returned goods. Product, location,
' unit-of-measure and assembly details come from the shared detail cache and drive validation,
' write permissions and costing. CSLA business rules registered in AddBusinessRules keep prices,
' costs, materials and tracking in step as Account, Location, UnitOfMeasure, Assembly and
' quantities change. When processing, DoProcess sets the base unit cost first, then writes the
' costs through a stored procedure, then adjusts quantities on the source invoice or order line.
' The tracking members expose this line to the tracking subsystem.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Types
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Transaction

   <Serializable> _
   Public NotInheritable Class ICSalesCreditLine
      Inherits SalesCreditLine
      Implements ITrackingTransactionLine

      Public Shadows ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
         Get
            ' Product details are keyed by the line's Account, so every product-driven rule and
            ' cost below follows whatever Account currently holds.
            Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Account)
         End Get
      End Property

      Public ReadOnly Property LocationDetails() As LocationDetailInfo
         Get
            Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Location)
         End Get
      End Property

      Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
         Get
            Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
         End Get
      End Property

      '# Current Unit Of Measure Factor for current selected unit of measure 
      Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
         Get
            ' The factor converts one selected unit into base units; for example, a dozen unit
            ' with factor 12 makes 2 selected units equal 24 base units.
            Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
         End Get
      End Property

#Region " Properties "

      Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = _
          RegisterProperty(Of TransactionLineTracking)(GetType(ICSalesCreditLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))
      ''' <summary>
      ''' Holds the serial or lot allocation for the returned goods; PropertyHasChanged links each
      ''' assigned value back to this line.
      ''' </summary>
      Public Property Tracking() As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
         Get
            Return GetProperty(Of TransactionLineTracking)(_TrackingProperty)
         End Get
         Set(ByVal value As TransactionLineTracking)
            SetProperty(Of TransactionLineTracking)(_TrackingProperty, value)
         End Set
      End Property


      ''' <summary>
      ''' Backing store for ITrackingTransactionLine.TrackingIsChanging, which the tracking
      ''' subsystem reads and writes; this class never reads it itself.
      ''' </summary>
      Dim _TrackingIsChanging As Boolean = False

      Private ReadOnly Property ITrackingTransactionLine_TransactionType() As TransactionType Implements ITrackingTransactionLine.TransactionType
         Get
            Return TransactionType.SalesCredit
         End Get
      End Property

#End Region

#Region " Inherited Properties "

      Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
         Get
            ' Negative quantities are allowed only when the product is none of these: an assembly,
            ' serial tracked, lot tracked, or a gift card.
            Return (Not ProductDetails.IsAssembly AndAlso Not ProductDetails.IsSerialTracked AndAlso Not ProductDetails.IsLotTracked AndAlso Not ProductDetails.IsGiftCard)
         End Get
      End Property

      Public Overrides ReadOnly Property TotalVolume() As Volume
         Get
            If ProductDetails.Volume Is Nothing Then Return MyBase.TotalVolume

            ' Per-unit volume is scaled by base quantity and keeps the product's measure; for
            ' example, 6 base units at 0.5 give 3. When the product has no volume, the base class
            ' result is used.
            Return New Volume() With {.Value = BaseQuantity * ProductDetails.Volume.Value, .Measure = ProductDetails.Volume.Measure}
         End Get
      End Property

      Public Overrides ReadOnly Property TotalWeight() As Mass
         Get
            If ProductDetails.Mass Is Nothing Then Return MyBase.TotalWeight

            ' Same scaling as TotalVolume, using the product's mass per base unit.
            Return New Mass() With {.Value = BaseQuantity * ProductDetails.Mass.Value, .Measure = ProductDetails.Mass.Measure}
         End Get
      End Property

      Public Overrides ReadOnly Property ExtendedDescription() As String
         Get
            Return ProductDetails.ExtendedDescription
         End Get
      End Property

      Public ReadOnly Property AssemblyDetails() As AssemblyDetailInfo
         Get
            Return DetailInfoCache.GetCache.GetObject(Of AssemblyDetailInfo)(Assembly)
         End Get
      End Property

#End Region

#Region " Events "

      '######################################################################################################################
      '# Business Rules
      '######################################################################################################################

      Protected Overrides Sub AddBusinessRules()
         ' In these rules the priority argument orders the rules on one property, lowest first;
         ' for example, a new Account first refreshes product-related properties (1) and then
         ' reprices (2).
         MyBase.AddBusinessRules()

         '# Validation Rules
         ValidationRules.AddRule(AddressOf Validation.CommonRules.ValidSaleProduct, _AccountProperty)
         ' Gift cards cannot be credited on IC lines; the rule fails with a description.
         ValidationRules.AddRule(Of ICSalesCreditLine)(AddressOf CheckGiftCard, _AccountProperty)
         ' Priority 5 makes this check run after lower-priority rules on QuantityBackOrder.
         ValidationRules.AddRule(AddressOf CheckStopSalesOrder, _QuantityBackOrderProperty, 5)

         ValidationRules.AddRule(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)
         ValidationRules.AddRule(AddressOf UpdateProductPrice, _AccountProperty, 2)
         '# accumulate disc/prices as product changes
         ValidationRules.AddRule(AddressOf UpdateProductPrice, _QuantityCreditProperty, 1)
         ValidationRules.AddRule(AddressOf UpdateProductPrice, _UnitOfMeasureProperty, 1)

         ValidationRules.AddRule(AddressOf ValidateLocation, _LocationProperty)
         ValidationRules.AddRule(AddressOf ValidateUOM, _UnitOfMeasureProperty)
         ' Priority 2 lets the stock-on-hand check see the effects of any priority-1 rules on
         ' QuantityReturn.
         ValidationRules.AddRule(AddressOf ValidateStockOnHand, _QuantityReturnProperty, 2)
         ValidationRules.AddRule(AddressOf UpdateUnitCost, _QuantityCreditProperty, 1)
         ValidationRules.AddRule(AddressOf UpdateUnitCost, _LocationProperty, 1)
         ' Priority 3 lets cost recalculation for a new Assembly run after other assembly rules
         ' with lower numbers.
         ValidationRules.AddRule(AddressOf UpdateUnitCost, _AssemblyProperty, 3)


         ' A new product re-runs the Location and UnitOfMeasure rules, since both must be valid
         ' for that product.
         ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
         ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)

         ' Materials are regenerated at priority 5, after the cost and stock rules on the same
         ' properties; ValidateMaterials then runs at priority 10 on QuantityReturn.
         ValidationRules.AddRule(AddressOf GenerateMaterials, _QuantityReturnProperty, 5)
         ValidationRules.AddRule(AddressOf GenerateMaterials, _AssemblyProperty, 5)
         ValidationRules.AddRule(AddressOf GenerateMaterials, _LocationProperty, 5)


         ValidationRules.AddRule(AddressOf ValidateMaterials, _QuantityReturnProperty, 10)

         '# Manufacture On Deliver Rules
         ValidationRules.AddRule(AddressOf ResetQuantityManufacture, _LocationProperty, 3)
         ' Priority 3 resets the manufacture quantity before materials are regenerated at priority
         ' 5 on the same property.
         ValidationRules.AddRule(AddressOf ResetQuantityManufacture, _AssemblyProperty, 3)

         ValidationRules.AddRule(AddressOf ValidDepositTaxCode, _TaxCodeProperty, 1)

         '# Tracking Requirement
         ValidationRules.AddDependentProperty("Materials", "QuantityReturn")

         ' Tracking rules are tied to product, location, return quantity and the tracking object,
         ' so a change to any of these re-checks the allocation.
         ValidationRules.AddTrackingRules(
             Of ICSalesCreditLine)(
             _AccountProperty,
             _LocationProperty,
             _QuantityReturnProperty,
             _TrackingProperty)

         ' Each of these dependencies re-runs the QuantityReturn rules, including the tracking,
         ' stock and materials rules, when the named property changes.
         ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityReturnProperty)
         ValidationRules.AddDependentProperty(_AccountProperty, _QuantityReturnProperty)
         ValidationRules.AddDependentProperty(_LocationProperty, _QuantityReturnProperty)
         ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityReturnProperty)

      End Sub

      Private Shared Function CheckGiftCard(ByVal target As ICSalesCreditLine, ByVal e As RuleArgs) As Boolean
         If target.ProductDetails.IsGiftCard Then
            e.Description = "Products that are gift cards can not be credited using IC lines"
            Return False
         End If

         Return True
      End Function

      Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
         MyBase.PropertyHasChanged(propertyName)

         ' Gives each assigned tracking object a back-reference to this line so it can read
         ' quantity, location and cost through ITrackingTransactionLine.
         If propertyName.Equals(_TrackingProperty.Name) AndAlso Tracking IsNot Nothing Then
            Tracking.TrackingTransactionLine = Me
         End If
      End Sub

      Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
         MyBase.OnChildChanged(e)

         If TypeOf e.ChildObject Is TransactionLineTracking Then
            ' An edit inside the tracking object is raised as a change of Tracking itself, which
            ' re-runs its rules and, through the dependency, the QuantityReturn rules.
            PropertyHasChanged(_TrackingProperty.Name)
         End If
      End Sub

      Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
         If propertyName.Equals(_TrackingProperty.Name) Then
            ' Tracking is writable only when the product needs tracking for stock coming in
            ' (StockIn is always True here) and the location is valid.
            Return ProductDetails.IsTrackingRequired(DirectCast(Me, ITrackingTransactionLine).StockIn) AndAlso LocationIsValid
         ElseIf propertyName.Equals("Materials") Then
            ' Materials can be edited only for a valid location and an assembly that can be
            ' manufactured on delivery.
            Return LocationIsValid AndAlso AssemblyDetails.CanManufacture AndAlso AssemblyDetails.CanManufactureOnDelivery
         End If

         Return MyBase.CanWriteProperty(propertyName)
      End Function

#End Region

#Region " Methods "

      ''' <summary>
      ''' Order matters: the base class processes first, then the base unit cost is fixed, then
      ''' costs are saved, and last the source line quantities are updated using that cost.
      ''' </summary>
      Public Overrides Sub DoProcess()
         MyBase.DoProcess()

         ' A credit linked to an order line for a diminishing-stock product, and not manufactured
         ' on delivery, takes its cost from the original transactions. Otherwise the cost is
         ' recalculated only when the product does not allow unit-cost editing; an editable cost
         ' is kept as entered.
         If SourceOrderLineId <> 0 AndAlso ProductDetails.IsDiminishingStock AndAlso Not AssemblyDetails.CanManufactureOnDelivery Then
            CalculateUnitCost()
         ElseIf Not ProductDetails.AllowUnitCostEdit Then
            ' For serial costing, the current base unit cost is passed as the estimate; other
            ' costing methods pass no estimate.
            Dim estimatedUnitCost As Decimal? = If(ProductDetails.CostingMethod = InventoryCostingMethod.Serial, New Decimal?(BaseUnitCost), Nothing)

            If Assembly <> 0 AndAlso ProductDetails.CostingMethod <> InventoryCostingMethod.Standard AndAlso ProductDetails.CostingMethod <> InventoryCostingMethod.Serial Then
               ' An assembly under a costing method other than standard or serial is costed from
               ' its estimated build cost for the quantity in base units, divided by base quantity
               ' and rounded to 4 places.
               estimatedUnitCost = Decimal.Round(AssemblyDetails.GetEstimatedCost(Location, Quantity * UnitOfMeasureFactor, True).SafeDivide(BaseQuantity), 4, MidpointRounding.AwayFromZero)
               ' A zero or negative estimate is stored as 0.
               LoadProperty(_BaseUnitCostProperty, If((estimatedUnitCost <= 0).GetValueOrDefault(), New Decimal?(0D), estimatedUnitCost))
            Else
               ' Otherwise the product's own costing supplies the cost for this location and base
               ' quantity, with the line's serial numbers.
               LoadProperty(_BaseUnitCostProperty, Decimal.Round(ProductDetails.GetUnitCost(Location, BaseQuantity, 0D, estimatedUnitCost, TrackingCommon.GetSerialNumberIds(Me)), 4, MidpointRounding.AwayFromZero))
            End If
         End If

         UpdateDatabaseAfterProcess()

         If ProductDetails.IsDiminishingStock Then
            ' A credit raised from an invoice updates the invoice line; any other credit updates
            ' the order line. Amounts are rounded to the customer group's currency decimals.
            TransactionHelper.UpdateTransactionQuantities(TransactionType.SalesCredit,
                                                          If(SourceDocumentType = GetType(SalesInvoice).Name, SourceLineId, SourceOrderLineId),
                                                          QuantityCredit,
                                                          BaseUnitCost,
                                                          CustomerDetails.Group.Currency.Decimals,
                                                          If(SourceDocumentType = GetType(SalesInvoice).Name, TransactionType.SalesInvoice, TransactionType.SalesOrder))
         End If
      End Sub

      Protected Overrides Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)
         MyBase.OnBeforeInsertUpdate(IsPosted)

         If IsPosted Then
            ' Property checks are bypassed while the tracking object is touched during save.
            Using BypassPropertyChecks
               If Tracking IsNot Nothing Then
                  ' On posting, the tracking object is marked dirty so it is saved with the posted
                  ' line.
                  Tracking.MarkAsDirty()
               End If
            End Using
         End If

         ' Old tracking rows for this line's transaction type and id are cleared on every insert
         ' or update, posted or not.
         DeleteOldTrackingDetails(DirectCast(Me, ITrackingTransactionLine).TransactionType, DirectCast(Me, ITrackingTransactionLine).TransactionLineId)
      End Sub

      Private Sub CalculateUnitCost()
         ' The outer check guarantees QuantityCredit is not zero, so the divisions by
         ' QuantityCredit below cannot divide by zero.
         If ProductDetails.IsDiminishingStock AndAlso QuantityCredit <> 0 Then
            Dim totalCost As Decimal = 0D
            Dim returnedCost As Decimal = 0D
            Dim quantityReturned As Decimal = 0D

            ' First looks up cost already returned against the source order line; the values left
            ' in returnedCost and quantityReturned after the call are used below.
            ProductDetails.GetOrderTransactionCost(TransactionType.SalesCredit, SourceOrderLineId, QuantityCredit, returnedCost, quantityReturned, TransactionType.Journal)
            LoadProperty(_HistoricalQuantityReturnedProperty, quantityReturned)

            If quantityReturned <> 0 Then
               totalCost = returnedCost
            End If

            ' Magnitudes are compared so negative credits behave like positive ones. Any quantity
            ' beyond what was already returned is costed from the source invoice line, or from the
            ' order line's invoices.
            If Math.Abs(QuantityCredit) > Math.Abs(quantityReturned) Then
               Dim remainingCost As Decimal = 0D
               Dim remainingQuantity As Decimal = 0D

               If SourceDocumentType = GetType(SalesInvoice).Name Then
                  ProductDetails.GetTransactionCost(TransactionType.SalesCredit, SourceOrderLineId, TransactionType.SalesInvoice, SourceLineId, QuantityCredit - quantityReturned, remainingCost, remainingQuantity)
               Else
                  ProductDetails.GetOrderTransactionCost(TransactionType.SalesCredit, SourceOrderLineId, QuantityCredit - quantityReturned, remainingCost, remainingQuantity, TransactionType.SalesInvoice)
               End If

               totalCost = totalCost + remainingCost
            End If

            ' When earlier returns cover the credit, quantityReturned is non-zero here. For
            ' example, totalCost 40 over 4 units gives 10 per selected unit; with factor 2 that is
            ' a base unit cost of 5.0000.
            If Math.Abs(QuantityCredit) <= Math.Abs(quantityReturned) Then
               LoadProperty(_BaseUnitCostProperty, Decimal.Round((totalCost / quantityReturned).SafeDivide(UnitOfMeasureFactor, 0D), 4, MidpointRounding.AwayFromZero))
               Return
            End If

            ' Otherwise the average per credited unit becomes the estimate passed to GetUnitCost.
            ' For example, 40 already returned plus 72 remaining over 10 units gives 11.2; with
            ' factor 2 the estimate is 5.6.
            LoadProperty(_BaseUnitCostProperty, ProductDetails.GetUnitCost(Location, BaseQuantity, 0D, Math.Round((totalCost / QuantityCredit).SafeDivide(UnitOfMeasureFactor, 0D), 4, MidpointRounding.AwayFromZero), TrackingCommon.GetSerialNumberIds(Me)))
         End If
      End Sub

      Private Sub UpdateDatabaseAfterProcess()
         ' A line with no product (Account 0) writes nothing.
         If Account <> 0 Then
            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
               Using cm As SqlCommand = ctx.Connection.CreateCommand()
                  cm.CommandType = CommandType.StoredProcedure
                  cm.CommandText = "[dr].[updateSalesCreditLine]"

                  With cm
                     .Parameters.AddWithValue("@SalesCreditLineId", Id)
                     .Parameters.AddWithValue("@QuantityReturned", HistoricalQuantityReturned)
                     .Parameters.AddWithValue("@CreditedCost", BaseCost)
                     ' Returned cost uses the quantity returned, not the quantity credited. For
                     ' example, 3 units × 5.6 × factor 2 = 33.6, rounded to the currency's
                     ' decimals.
                     .Parameters.AddWithValue("@ReturnedCost", Decimal.Round(QuantityReturn * BaseUnitCost * UnitOfMeasureFactor, CustomerDetails.Group.Currency.Decimals))
                     ' Unit costs are stored per selected unit of measure by multiplying the base
                     ' unit cost by the factor.
                     .Parameters.AddWithValue("@UnitCost", BaseUnitCost * UnitOfMeasureFactor)
                     ' The foreign-currency amounts repeat the same calculations using UnitCost
                     ' and Cost instead of their base equivalents.
                     .Parameters.AddWithValue("@ForeignCreditedCost", Cost)
                     .Parameters.AddWithValue("@ForeignReturnedCost", Decimal.Round(QuantityReturn * UnitCost * UnitOfMeasureFactor, CustomerDetails.Group.Currency.Decimals))
                     .Parameters.AddWithValue("@ForeignUnitCost", UnitCost * UnitOfMeasureFactor)
                     .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                     .ExecuteNonQuery()
                  End With
               End Using
            End Using
         End If
      End Sub

#End Region

#Region " Construction Methods "

      ''' <summary>
      ''' Protected so that instances come only from the factory methods below through the CSLA data
      ''' portal.
      ''' </summary>
      Protected Sub New()
         '# Prevent Direct Create
      End Sub

      Protected Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader,
                                                           ByVal currencyDetails As CurrencyDetailInfo) As ICSalesCreditLine

         ' Fetched lines are always read as IC line types.
         Return DataPortal.FetchChild(Of ICSalesCreditLine)(edr, SalesLineType.IC, currencyDetails)
      End Function

      Protected Friend Overloads Shared Function NewObject() As ICSalesCreditLine
         Return DataPortal.CreateChild(Of ICSalesCreditLine)()
      End Function

      Protected Friend Overloads Shared Function NewObject(ByVal source As ISalesTransactionLine) As ICSalesCreditLine
         Return DataPortal.CreateChild(Of ICSalesCreditLine)(source)
      End Function

      Private Overloads Sub Child_Create()
         ' The line type is set to IC before base creation runs.
         LoadProperty(_AccountTypeProperty, SalesLineType.IC)

         MyBase.Child_Create()
      End Sub

      Private Overloads Sub Child_Create(ByVal source As ISalesTransactionLine)
         LoadProperty(_AccountTypeProperty, SalesLineType.IC)

         ' Quantities are copied from any source line; product, location, unit and tax fields are
         ' copied only when the source carries product details. LoadProperty sets them without
         ' firing rules.
         LoadProperty(_QuantityCreditProperty, source.QuantityCredit)
         LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
         LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)

         If TypeOf source Is IProductDetail Then
            LoadProperty(_AccountProperty, source.Account)
            LoadProperty(_DescriptionProperty, source.Description)

            LoadProperty(_LocationProperty, source.Location)
            LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
            LoadProperty(_TaxCodeProperty, source.TaxCode)
         End If

         MyBase.Child_Create(source)
      End Sub

      Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader,
                                        ByVal AccountType As SalesLineType,
                                        ByVal currencyDetails As CurrencyDetailInfo)
         OnFetch(edr, AccountType, currencyDetails)
      End Sub

      ''' <summary>
      ''' Insert and update share one routine, which calls OnBeforeInsertUpdate to refresh tracking.
      ''' </summary>
      Private Overloads Sub Child_Insert(ByVal parent As SalesCredit, ByVal IsPosted As Boolean)
         OnInsertUpdate(parent, IsPosted)
      End Sub

      Private Overloads Sub Child_Update(ByVal parent As SalesCredit, ByVal IsPosted As Boolean)
         OnInsertUpdate(parent, IsPosted)
      End Sub

      Private Overloads Sub Child_DeleteSelf(ByVal parent As SalesCredit, ByVal IsPosted As Boolean)
         ' Deleting ignores IsPosted; only the parent is passed on.
         OnDeleteSelf(parent)
      End Sub

#End Region

#Region " ITrackingTransactionLine "

      Private Sub UpdateTrackingDetails(ByVal target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
         ' Tracking is replaced only while fetching or when no rule processing is under way, so
         ' rebuilding it during rule runs cannot start more rule cascades.
         If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.None Then
            Using BypassPropertyChecks
               Tracking = TransactionLineTracking.GetObject(target)
            End Using
         End If
      End Sub

      Private ReadOnly Property ITrackingTransactionLine_Quantity() As Decimal Implements ITrackingTransactionLine.Quantity
         Get
            ' Tracking works in absolute base units; for example, QuantityReturn -2.5 with factor
            ' 12 gives 30.
            Return Math.Abs(Decimal.Round(QuantityReturn * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_LocationDetails() As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
         Get
            Return LocationDetails
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_DestinationLocationDetails() As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
         Get
            ' A credit moves stock into one location only, so there is no destination.
            Return Nothing
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_TransactionParent() As ITransaction Implements ITrackingTransactionLine.TransactionParent
         Get
            Return RootParent
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_StockIn() As Boolean Implements ITrackingTransactionLine.StockIn
         Get
            ' A credit brings stock back in, which decides which tracking requirement
            ' CanWriteProperty checks.
            Return True
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_SourceDocumentLineId() As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
         Get
            Return SourceLineId
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_SourceDocumentType() As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
         Get
            ' With no source document, Journal is reported. Otherwise the stored name is converted
            ' to field-name form and parsed as a TransactionType; Enum.Parse throws if it names no
            ' member.
            If String.IsNullOrEmpty(SourceDocumentType) Then
               Return TransactionType.Journal
            End If

            Return CType([Enum].Parse(GetType(TransactionType), SourceDocumentType.ToFieldName()), TransactionType)
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_RuleState() As ValidationRuleState Implements ITrackingTransactionLine.RuleState
         Get
            Return RuleState
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_CustomerId() As Integer Implements ITrackingTransactionLine.CustomerId
         Get
            ' Returns 0 when no customer details are available.
            If CustomerDetails IsNot Nothing Then
               Return CustomerDetails.Id
            End If

            Return 0
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_SupplierId() As Integer Implements ITrackingTransactionLine.SupplierId
         Get
            ' A sales credit has no supplier, job or service link, so these ids are always 0.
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
            Return 0
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_ServiceRequestId() As Integer Implements ITrackingTransactionLine.ServiceRequestId
         Get
            Return 0
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_TransactionDate() As DateTime Implements ITrackingTransactionLine.TransactionDate
         Get
            Return TransactionDate
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_TrackedUnitCost() As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
         Get
            ' Tracking records the base unit cost set during processing.
            Return BaseUnitCost
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_TransactionLineId() As Integer Implements ITrackingTransactionLine.TransactionLineId
         Get
            Return Id
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_WriteTrackingOnProcess() As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
         Get
            ' False tells the tracking subsystem not to write tracking while processing; here the
            ' tracking object is saved with the line instead.
            Return False
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_TransactionNumber() As String Implements ITrackingTransactionLine.TransactionNumber
         Get
            ' A line not yet placed in a list has no transaction number and returns an empty
            ' string.
            If Parent Is Nothing Then
               Return String.Empty
            End If

            Return DirectCast(Parent, ISalesTransactionLineList).RootParent.TransactionNumber
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_UpdateTracking() As Boolean Implements ITrackingTransactionLine.UpdateTracking
         Get
            ' Whether tracking must be refreshed is decided entirely by the product.
            Return ProductDetails.DoesTrackingNeedUpdating()
         End Get
      End Property

      <System.ComponentModel.DefaultValue(False)> _
      Private Property ITrackingTransactionLine_TrackingIsChanging() As Boolean Implements ITrackingTransactionLine.TrackingIsChanging
         Get
            Return _TrackingIsChanging
         End Get
         Set(ByVal value As Boolean)
            _TrackingIsChanging = value
         End Set
      End Property

      Private ReadOnly Property ITrackingTransactionLine_IncludedInStocktake() As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
         Get
            ' IC credit lines never report themselves as part of a stocktake or stock transfer,
            ' and have no child line.
            Return False
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_IncludedInStockTransfer() As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
         Get
            Return False
         End Get
      End Property

      Private ReadOnly Property ITrackingTransactionLine_ChildLineId() As Integer Implements ITrackingTransactionLine.ChildLineId
         Get
            Return 0
         End Get
      End Property

#End Region

   End Class

End Namespace
