' Models a sales credit line for a product inside a structured product, with serial or lot
' tracking support: Account holds the structured product and Account2 the actual product, and the
' details for both are read from the shared DetailInfoCache. Business rules registered in
' AddBusinessRules chain product, price, unit cost and materials updates onto property changes.
' When the credit is processed, DoProcess settles the base unit cost, writes the costs through a
' stored procedure and then updates quantities on the source order or invoice. Saves delete old
' tracking details first, and the private ITrackingTransactionLine members expose this line's data
' to its TransactionLineTracking child.
Imports Calvefen.Vision.Platform.Common
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exceptions
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports System.Data.SqlClient

Namespace Debtors.Transaction

    <Serializable()>
    Public NotInheritable Class SPSalesCreditLine
        Inherits SalesCreditLine
        Implements ITrackingTransactionLine, IStructuredProductDetail

        ''' <summary>
        ''' Backing field for the TrackingIsChanging interface property; it is only stored here,
        ''' never read by this class's own logic.
        ''' </summary>
        Private _TrackingIsChanging As Boolean

#Region " Properties & Methods "

#Region "Fields"
        ''' <summary>
        ''' Managed CSLA property holding the tracking child; PropertyHasChanged and OnChildChanged
        ''' keep its back reference to this line current.
        ''' </summary>
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(SPSalesCreditLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))
#End Region

#Region " Properties "

        Public ReadOnly Property StructuredProductDetails As StructuredProductDetailInfo Implements IStructuredProductDetail.StructuredProductDetails
            Get
                ' Keyed by Account, which Child_Create loads with the structured product id.
                Return DetailInfoCache.GetCache().GetObject(Of StructuredProductDetailInfo)(Me.Account)
            End Get
        End Property

        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                ' Keyed by Account2, the actual product; most cost, tracking and measure logic in
                ' this class reads these details.
                Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Me.Account2)
            End Get
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                ' Looks the factor up in the product's own unit-of-measure list, so the same unit
                ' can convert differently per product.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        Public ReadOnly Property AssemblyDetails As AssemblyDetailInfo
            Get
                ' Looked up by the line's Assembly value; DoProcess and CanWriteProperty read
                ' CanManufactureOnDelivery and CanManufacture from it.
                Return DetailInfoCache.GetCache.GetObject(Of AssemblyDetailInfo)(Assembly)
            End Get
        End Property

        Public ReadOnly Property LocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property

        Public Shadows ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                ' Shadows hides the base member rather than overriding it, so code holding a
                ' base-typed reference gets the base implementation instead.
                Return DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property


        Public Property Tracking() As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(ByVal value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

        Private ReadOnly Property TransactionTypeId As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                ' Fixed, so tracking always records this line as a sales credit.
                Return TransactionType.SalesCredit
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                ' Negative quantities are allowed only when the product is neither an assembly nor
                ' serial or lot tracked; any one of those flags forbids them.
                Return Not Me.ProductDetails.IsAssembly AndAlso Not Me.ProductDetails.IsSerialTracked AndAlso Not Me.ProductDetails.IsLotTracked
            End Get
        End Property

        Public Overrides ReadOnly Property TotalVolume As Volume
            Get
                ' Falls back to the base calculation when the product has no volume; otherwise
                ' base quantity times unit volume, e.g. 6 units at 0.5 gives 3 in the product's
                ' measure.
                If (ProductDetails.Volume Is Nothing) Then Return MyBase.TotalVolume

                Return New Volume With {.Value = (Me.BaseQuantity * ProductDetails.Volume.Value), .Measure = ProductDetails.Volume.Measure}
            End Get
        End Property

        Public Overrides ReadOnly Property TotalWeight As UnitManagement.Mass
            Get
                ' Same pattern as TotalVolume, using the product's mass per base unit.
                If (ProductDetails.Mass Is Nothing) Then Return MyBase.TotalWeight

                Return New Mass With {.Value = (Me.BaseQuantity * ProductDetails.Mass.Value), .Measure = ProductDetails.Mass.Measure}
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

#End Region

#Region "Methods"

        Public Overrides Sub DoProcess()
            MyBase.DoProcess()
            ' Credits raised from an order line for stock products that are not built on delivery
            ' take their cost from order and invoice history.
            If Me.SourceOrderLineId <> 0 AndAlso ProductDetails.IsDiminishingStock AndAlso Not Me.AssemblyDetails.CanManufactureOnDelivery Then
                Me.CalculateUnitCost()
            ElseIf Not Me.ProductDetails.AllowUnitCostEdit Then
                If Me.Assembly AndAlso Me.ProductDetails.CostingMethod <> InventoryCostingMethod.Standard AndAlso Me.ProductDetails.CostingMethod <> InventoryCostingMethod.Serial Then
                    ' Estimated assembly cost for the quantity in base units, spread per base unit
                    ' and rounded to 4 places, e.g. estimate 50 over base quantity 4 gives 12.5.
                    Dim tNewCost As Decimal = Decimal.Round(AssemblyDetails.GetEstimatedCost(Me.Location, (CType(Me, SalesCreditLine).Quantity * Me.UnitOfMeasureFactor), True).SafeDivide(Me.BaseQuantity), 4, MidpointRounding.AwayFromZero)
                    ' Negative estimates are clamped to zero.
                    If tNewCost <= 0 Then tNewCost = 0
                    ' LoadProperty sets the value without raising change notifications or running
                    ' rules.
                    LoadProperty(Of Decimal)(_BaseUnitCostProperty, tNewCost)
                Else
                    ' Only serial costing passes the current base unit cost in as the transaction
                    ' cost; other methods pass Nothing.
                    Dim tTempUnitCost As Decimal? = If(Me.ProductDetails.CostingMethod = InventoryCostingMethod.Serial, New Decimal?(Me.BaseUnitCost), Nothing)
                    LoadProperty(Of Decimal)(_BaseUnitCostProperty, Decimal.Round(Me.ProductDetails.GetUnitCost(Me.Location, Me.BaseQuantity, 0D, TransactionUnitCost:=tTempUnitCost, SerialNumberIds:=TrackingCommon.GetSerialNumberIds(Me)), 4, MidpointRounding.AwayFromZero))
                End If
            End If

            ' Must run after the unit cost is settled, so the stored procedure writes the cost
            ' just computed.
            UpdateDatabaseAfterProcess()

            If Me.ProductDetails.IsDiminishingStock Then
                ' Credits against an invoice update the invoice line by SourceLineId; any other
                ' source updates the order line by SourceOrderLineId, with amounts rounded to the
                ' customer currency's decimals.
                TransactionHelper.UpdateTransactionQuantities(TransactionType.SalesCredit, If(Me.SourceDocumentType = GetType(SalesInvoice).Name, Me.SourceLineId, Me.SourceOrderLineId), Me.QuantityCredit, Me.BaseUnitCost, Me.CustomerDetails.Group.Currency.Decimals, If(Me.SourceDocumentType = GetType(SalesInvoice).Name, Enumerations.TransactionType.SalesInvoice, Enumerations.TransactionType.SalesOrder))
            End If
        End Sub

        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            MyBase.PropertyHasChanged(propertyName)
            ' Re-points the tracking object's back reference at this line each time Tracking is
            ' replaced or reported changed.
            If propertyName.Equals(_TrackingProperty.Name) AndAlso Me.Tracking IsNot Nothing Then Me.Tracking.TrackingTransactionLine = Me
        End Sub

        Protected Overrides Sub OnBeforeInsertUpdate(IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)

            ' For posted saves the tracking child is marked dirty so it is written with the line;
            ' BypassPropertyChecks stops the CanWriteProperty check from blocking this.
            If (IsPosted) AndAlso (Not Me.Tracking Is Nothing) Then
                Using BypassPropertyChecks
                    Me.Tracking.MarkAsDirty()
                End Using
            End If

            ' Runs on every save, posted or not, clearing previous tracking details for this
            ' line's transaction type and id.
            Me.DeleteOldTrackingDetails(DirectCast(Me, ITrackingTransactionLine).TransactionType, DirectCast(Me, ITrackingTransactionLine).TransactionLineId)
        End Sub

        ''' <summary>Calculates the estimated unit cost for the tracked line / customer return</summary>
        Private Sub CalculateUnitCost()
            ' Also guarded in DoProcess; this check keeps the method safe from other callers.
            If Not ProductDetails.IsDiminishingStock Then Exit Sub

            ' A zero credit leaves the current cost; this guard also prevents the divisions below
            ' from running with nothing to cost.
            If Me.QuantityCredit = 0 Then Exit Sub

            Dim tCost As Decimal = 0D
            Dim tOrderCost As Decimal = 0D, tOrderQuantity As Decimal = 0D
            ' Fills tOrderCost and tOrderQuantity by reference with the cost and quantity found on
            ' the source order line for this credit.
            Me.ProductDetails.GetOrderTransactionCost(TransactionType.SalesCredit, Me.SourceOrderLineId, Me.QuantityCredit, tOrderCost, tOrderQuantity)
            ' The quantity found is stored as the historical quantity returned, which
            ' UpdateDatabaseAfterProcess later sends as @QuantityReturned.
            LoadProperty(_HistoricalQuantityReturnedProperty, tOrderQuantity)

            ' A decimal in an If is True when non-zero, so tCost stays 0 when no order quantity
            ' was found.
            If tOrderQuantity Then tCost = tOrderCost

            ' When more is credited than the order covers, the shortfall is costed from invoice
            ' history and added on.
            If System.Math.Abs(Me.QuantityCredit) > System.Math.Abs(tOrderQuantity) Then
                '- Bring in the remaining availble cost from the invoiced quantiies
                Dim tInvoiceCost As Decimal = 0D, tInvoiceQuantity As Decimal = 0D
                If Me.SourceDocumentType = GetType(SalesInvoice).Name Then
                    ' Invoice sources are costed from the specific invoice line; others go through
                    ' the order line, asking for invoice transactions.
                    Me.ProductDetails.GetTransactionCost(TransactionType.SalesCredit, Me.SourceOrderLineId, TransactionType.SalesInvoice, Me.SourceLineId, Me.QuantityCredit - tOrderQuantity, tInvoiceCost, tInvoiceQuantity)
                Else
                    Me.ProductDetails.GetOrderTransactionCost(TransactionType.SalesCredit, Me.SourceOrderLineId, Me.QuantityCredit - tOrderQuantity, tInvoiceCost, tInvoiceQuantity, TransactionType.SalesInvoice)
                End If
                tCost += tInvoiceCost
            End If

            ' Here tOrderQuantity cannot be zero, since QuantityCredit is non-zero and no larger
            ' in size; e.g. cost 30 over order quantity 3 with factor 2 gives 30/3/2 = 5 per base
            ' unit.
            If Math.Abs(Me.QuantityCredit) <= Math.Abs(tOrderQuantity) Then
                LoadProperty(_BaseUnitCostProperty, Decimal.Round((tCost / tOrderQuantity).SafeDivide(Me.UnitOfMeasureFactor, 0D), 4, MidpointRounding.AwayFromZero))
            Else
                ' Otherwise the blended cost per credited unit becomes the transaction cost passed
                ' to GetUnitCost, e.g. order 3 at 30 plus invoice 2 at 24 over credit 5 gives 10.8
                ' with factor 1.
                LoadProperty(_BaseUnitCostProperty, ProductDetails.GetUnitCost(Me.Location, Me.BaseQuantity, 0D, TransactionUnitCost:=Math.Round((tCost / Me.QuantityCredit).SafeDivide(Me.UnitOfMeasureFactor, 0D), 4, MidpointRounding.AwayFromZero), SerialNumberIds:=TrackingCommon.GetSerialNumberIds(Me)))
            End If
        End Sub

        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            ' Any change inside the tracking child is treated as a change to Tracking itself, so
            ' its dependent rules re-run.
            If TypeOf e.ChildObject Is TransactionLineTracking Then
                Me.PropertyHasChanged(_TrackingProperty.Name)
            End If
        End Sub

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_TrackingProperty.Name) Then
                ' Tracking is editable only when the product needs tracking for inbound stock;
                ' StockIn is always True for this line.
                Return Me.ProductDetails.IsTrackingRequired(DirectCast(Me, ITrackingTransactionLine).StockIn)
            ElseIf propertyName.Equals(_Account2Property.Name) Then
                ' Account2 is freely editable while the line is unused; once used, the base class
                ' decides.
                If Not Me.LineUsed Then Return True
            ElseIf propertyName.Equals("Materials") Then
                ' Materials can be edited only for a valid location and an assembly that can be
                ' manufactured, including on delivery.
                Return Me.LocationIsValid AndAlso Me.AssemblyDetails.CanManufacture AndAlso Me.AssemblyDetails.CanManufactureOnDelivery
            End If

            Return MyBase.CanWriteProperty(propertyName)
        End Function

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            ' Rules on the same property run in ascending priority, so an Account2 change runs
            ' Account2Required, then product checks and related properties, then price, then unit
            ' cost.
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of ISalesTransactionLine)(AddressOf Account2Required, _Account2Property, -1)
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf CommonRules.ValidSaleProduct, _Account2Property, 1)
            ' Stop-sales checking hangs off the back-order quantity.
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf CheckStopSalesOrder, _QuantityBackOrderProperty, 5)
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf CommonRules.ValidStructuredProduct, _AccountProperty)
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf UpdateProductRelatedProperties, _Account2Property, 1)
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf UpdateProductPrice, _Account2Property, 2)
            ' Price is recalculated when quantity or unit of measure changes, not only when the
            ' product changes.
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf UpdateProductPrice, _QuantityCreditProperty, 1)
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf UpdateProductPrice, _UnitOfMeasureProperty, 1)
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf ValidateLocation, _LocationProperty)
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf ValidateStockOnHand, _QuantityReturnProperty, 2)
            ' Unit cost is refreshed on changes to quantity, location, product or assembly, after
            ' price and related properties for product changes.
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf UpdateUnitCost, _QuantityCreditProperty, 1)
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf UpdateUnitCost, _LocationProperty, 1)
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf UpdateUnitCost, _Account2Property, 3)
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf UpdateUnitCost, _AssemblyProperty, 3)
            ' Materials are regenerated late, after location, assembly and quantity rules have
            ' run, and validated last at priority 10.
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf GenerateMaterials, _QuantityReturnProperty, 5)
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf GenerateMaterials, _AssemblyProperty, 5)
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf GenerateMaterials, _LocationProperty, 5)
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf ValidateMaterials, _QuantityReturnProperty, 10)
            ' Manufacturing quantity is reset when location or assembly changes, alongside the
            ' unit cost refresh.
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf ResetQuantityManufacture, _LocationProperty, 3)
            ValidationRules.AddRule(Of SPSalesCreditLine)(AddressOf ResetQuantityManufacture, _AssemblyProperty, 3)

            ValidationRules.AddDependentProperty("Materials", "QuantityReturn")
            ' Changing the product re-runs the location and unit-of-measure rules.
            ValidationRules.AddDependentProperty(_Account2Property, _LocationProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _UnitOfMeasureProperty)

            ' Registers the shared tracking rules over product, location, return quantity and the
            ' tracking child.
            ValidationRules.AddTrackingRules(Of SPSalesCreditLine)(_Account2Property, _LocationProperty, _QuantityReturnProperty, _TrackingProperty)

            ' Any change to tracking, product, location or unit of measure re-validates the return
            ' quantity, since stock and tracking checks depend on all of them.
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityReturnProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityReturnProperty)
            ValidationRules.AddDependentProperty(_LocationProperty, _QuantityReturnProperty)
            ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityReturnProperty)
        End Sub

#End Region

#End Region

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Protected so instances come through the DataPortal factory methods below.
        ''' </summary>
        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As SPSalesCreditLine
            ' The SP line type is passed so the shared fetch code reads the row as this kind of
            ' line.
            Return DataPortal.FetchChild(Of SPSalesCreditLine)(edr, SalesLineType.SP, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As SPSalesCreditLine
            Return DataPortal.CreateChild(Of SPSalesCreditLine)()
        End Function

        Protected Friend Shared Function NewObject(source As ISalesTransactionLine) As SPSalesCreditLine
            Return DataPortal.CreateChild(Of SPSalesCreditLine)(source)
        End Function

        Private Overloads Sub Child_Create()
            ' The line type is set before base creation so base defaults see this line as SP.
            LoadProperty(_AccountTypeProperty, SalesLineType.SP)

            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(ByVal source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, SalesLineType.SP)
            ' Quantities are copied for any source; product fields need the source to expose
            ' product details.
            LoadProperty(_QuantityCreditProperty, source.QuantityCredit)
            LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
            LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)

            If TypeOf source Is IProductDetail Then
                ' For a product that belongs to a structured product, Account becomes the
                ' structured product and Account2 the source product. Otherwise only the source
                ' product is loaded, into Account2.
                Dim tStructuredProduct As Integer = DirectCast(source, IProductDetail).ProductDetails.StructuredProduct
                If tStructuredProduct > 0 Then LoadProperty(_AccountProperty, tStructuredProduct)
                LoadProperty(_Account2Property, source.Account)
                LoadProperty(_DescriptionProperty, source.Description)
                LoadProperty(_LocationProperty, source.Location)
                LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
                LoadProperty(_TaxCodeProperty, source.TaxCode)
            End If

            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)
            ' Loading is fully delegated to the shared fetch in the base class.
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Overloads Sub Child_Insert(parent As SalesCredit, IsPosted As Boolean)
            ' Insert and update share one path; OnBeforeInsertUpdate runs as part of it.
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Overloads Sub Child_Update(parent As SalesCredit, IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As SalesCredit, ByVal IsPosted As Boolean)
            ' The posted flag is accepted to match the parent's call but not used.
            OnDeleteSelf(parent)
        End Sub

        Private Sub UpdateDatabaseAfterProcess()
            ' Lines with no structured product are skipped.
            If Me.Account = 0 Then Exit Sub

            Using tManager As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using tCommand As SqlCommand = tManager.Connection.CreateCommand()
                    tCommand.CommandType = CommandType.StoredProcedure
                    tCommand.CommandText = "[dr].[updateSalesCreditLine]"
                    With tCommand
                        .Parameters.AddWithValue("@SalesCreditLineId", Me.Id)
                        .Parameters.AddWithValue("@QuantityReturned", Me.HistoricalQuantityReturned)
                        .Parameters.AddWithValue("@CreditedCost", Me.BaseCost)
                        ' Returned cost is return quantity times base unit cost, rounded to the
                        ' customer currency's decimals.
                        .Parameters.AddWithValue("@ReturnedCost", Decimal.Round(Me.QuantityReturn * Me.BaseUnitCost, Me.CustomerDetails.Group.Currency.Decimals))
                        ' Unit costs are sent per transaction unit, e.g. base unit cost 2.5 with
                        ' factor 12 gives 30.
                        .Parameters.AddWithValue("@UnitCost", (Me.BaseUnitCost * Me.UnitOfMeasureFactor))
                        .Parameters.AddWithValue("@ForeignCreditedCost", Me.Cost)
                        ' The foreign-currency figures mirror the base ones using UnitCost and
                        ' Cost.
                        .Parameters.AddWithValue("@ForeignReturnedCost", Decimal.Round(Me.QuantityReturn * Me.UnitCost, Me.CustomerDetails.Group.Currency.Decimals))
                        .Parameters.AddWithValue("@ForeignUnitCost", (Me.UnitCost * Me.UnitOfMeasureFactor))
                        .Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        Private Sub UpdateTrackingDetails(target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
            ' Tracking is replaced only while fetching or before any rule state is set, so
            ' rule-driven edits are not overwritten.
            If Me.RuleState = ValidationRuleState.OnFetch OrElse Me.RuleState = Nothing Then
                Using BypassPropertyChecks
                    Me.Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If
        End Sub

        Private ReadOnly Property Quantity As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                ' Tracking works in positive base units, e.g. a return of -3 with factor 12 gives
                ' 36.
                Return Math.Abs(Decimal.Round(Me.QuantityReturn * Me.UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
            End Get
        End Property

        Private ReadOnly Property DestinationLocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                ' A credit has no destination location.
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
                ' Always inbound; CanWriteProperty passes this value to the product's tracking
                ' requirement check.
                Return True
            End Get
        End Property

        Private ReadOnly Property SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return Me.SourceLineId
            End Get
        End Property

        Private ReadOnly Property TrackingSourceDocumentType As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                ' With no source document the line is treated as a journal; otherwise the
                ' converted name must match a TransactionType member, or Enum.Parse throws.
                Return If(String.IsNullOrEmpty(Me.SourceDocumentType), TransactionType.Journal, DirectCast([Enum].Parse(GetType(TransactionType), Me.SourceDocumentType.ToFieldName), TransactionType))
            End Get
        End Property

        Private ReadOnly Property TrackingRuleState As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return Me.RuleState
            End Get
        End Property

        Private ReadOnly Property CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                ' Zero when no customer is loaded.
                Return If(Me.CustomerDetails Is Nothing, 0, Me.CustomerDetails.Id)
            End Get
        End Property

        Private ReadOnly Property SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                ' Nothing on an Integer returns 0, meaning no supplier; the job, service item and
                ' service request ids below work the same way.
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

        Private ReadOnly Property TrackingTransactionDate As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                Return Me.TransactionDate
            End Get
        End Property

        Private ReadOnly Property TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                ' Tracking records the base unit cost, which DoProcess settles.
                Return Me.BaseUnitCost
            End Get
        End Property

        Private ReadOnly Property TransactionLineId As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return Me.Id
            End Get
        End Property

        Private ReadOnly Property WriteTrackingOnProcess As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                ' Tracking is not written during processing for this line.
                Return False
            End Get
        End Property

        Private ReadOnly Property TransactionNumber As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                ' Lines not yet in a list have no transaction number.
                If Me.Parent Is Nothing Then Return String.Empty

                ' Assumes the parent is a sales line list so the root transaction's number can be
                ' reached.
                Return DirectCast(Me.Parent, ISalesTransactionLineList).RootParent.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                ' Delegated entirely to the product's setting.
                Return Me.ProductDetails.DoesTrackingNeedUpdating
            End Get
        End Property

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
            Get
                ' Nothing on a Boolean returns False, so this line never reports being in a
                ' stocktake or stock transfer.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IncludedInStockTransfer As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                ' Returns 0, meaning no child line.
                Return Nothing
            End Get
        End Property

#End Region

    End Class

End Namespace
