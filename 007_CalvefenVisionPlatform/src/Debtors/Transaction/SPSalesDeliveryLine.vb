Imports System.ComponentModel
Imports Csla
Imports Csla.Core
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Control
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.ExceptionManagement
Imports Calvefen.Vision.Platform.Extensions.ValidationRulesExtensions
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Resources
Imports System.Data.SqlClient

Namespace Debtors.Transaction
    ''' <summary>
    ''' Sales delivery line for a structured product: Account holds the structured product and
    ''' Account2 the component product actually delivered, and most cost, weight, tracking and
    ''' material behaviour below reads through ProductDetails (Account2) rather than
    ''' StructuredProductDetails (Account).
    ''' </summary>
    <Serializable()> Public NotInheritable Class SPSalesDeliveryLine
        Inherits SalesDeliveryLine
        Implements ITrackingTransactionLine, IStructuredProductDetail, IMFTransactionLine

        ''' <summary>
        ''' Reachable only through IMFTransactionLine; it hands back the base class's
        ''' MaterialInventoryLines unchanged.
        ''' </summary>
        Private ReadOnly Property InventoryLines As IEnumerable(Of IICTransactionLine) Implements IMFTransactionLine.InventoryLines
            Get
                Return MaterialInventoryLines
            End Get
        End Property

#Region " Properties & Fields"

        Public ReadOnly Property StructuredProductDetails As StructuredProductDetailInfo Implements IStructuredProductDetail.StructuredProductDetails
            Get
                ' Read from the shared DetailInfoCache on every access and keyed by Account, so a
                ' change to Account is reflected on the next read without any local copy to
                ' refresh.
                Return DetailInfoCache.GetCache.GetObject(Of StructuredProductDetailInfo)(Account)
            End Get
        End Property

        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                ' Keyed by Account2; the unit of measure factor, volume, mass, description,
                ' negative-line policy and tracking requirement all come from this lookup.
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Account2)
            End Get
        End Property

        Public ReadOnly Property LocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        Public ReadOnly Property AssemblyDetails As AssemblyDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of AssemblyDetailInfo)(Assembly)
            End Get
        End Property

        ''' <summary>
        ''' Registered managed property: a normal set raises PropertyHasChanged, which back-links
        ''' the tracking object to this line.
        ''' </summary>
        Public Property Tracking As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(ByVal value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(SPSalesDeliveryLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))

        ''' <summary>
        ''' Only ever filled by LoadProperty in CalculateHistoricalCostDifference, so there is no
        ''' setter and no rules run when it changes.
        ''' </summary>
        Private Shared ReadOnly _BaseCostDifferenceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SPSalesDeliveryLine), New PropertyInfo(Of Decimal)("BaseCostDifference"))
        Public ReadOnly Property BaseCostDifference As Decimal
            Get
                Return GetProperty(_BaseCostDifferenceProperty)
            End Get
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                ' Factor from the line's unit of measure to base units, taken from the product's
                ' own unit list; CalculateHistoricalCostDifference and UpdateDatabaseAfterProcess
                ' multiply by it to turn per-line quantities and costs into base units.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        Private ReadOnly Property TransactionType As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                ' Fixed to SalesDelivery; OnBeforeInsertUpdate passes it to
                ' DeleteOldTrackingDetails.
                Return TransactionType.SalesDelivery
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                ' Negative lines are allowed only for plain products; being an assembly, serial
                ' tracked or lot tracked each turns it off, e.g. a lot-tracked product returns
                ' False.
                Return Not ProductDetails.IsAssembly AndAlso Not ProductDetails.IsSerialTracked AndAlso Not ProductDetails.IsLotTracked
            End Get
        End Property

        ''' <summary>
        ''' Auto-property that starts False and is exposed only through ITrackingTransactionLine.
        ''' </summary>
        <DefaultValue(False)> Private Property TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging

#End Region

#Region " Structure Costing Properties & Methods "

        Public Overrides ReadOnly Property TotalVolume() As Volume
            Get
                ' With no product volume the base calculation is used; otherwise volume per base
                ' unit times BaseQuantity, e.g. BaseQuantity 12 and volume 0.5 gives 6 in the
                ' product's own measure.
                If ProductDetails.Volume Is Nothing Then
                    Return MyBase.TotalVolume
                Else
                    Return New Volume() With {.Value = BaseQuantity * ProductDetails.Volume.Value, .Measure = ProductDetails.Volume.Measure}
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property TotalWeight() As Mass
            Get
                ' Same pattern as TotalVolume: base result when the product has no mass, else
                ' BaseQuantity times mass per base unit, e.g. 12 × 0.25 = 3.
                If ProductDetails.Mass Is Nothing Then
                    Return MyBase.TotalWeight
                Else
                    Return New Mass() With {.Value = BaseQuantity * ProductDetails.Mass.Value, .Measure = ProductDetails.Mass.Measure}
                End If
            End Get
        End Property

#End Region

    
#Region "IMFTransactionLine"
        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                ' Description comes from the delivered product (Account2), not from the structured
                ' product.
                Return ProductDetails.ExtendedDescription
            End Get
        End Property
    

#End Region


#Region " BusinessBase Overrides "

        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
            ' Base handling runs first, then the tracking back-link is restored.
            MyBase.PropertyHasChanged(propertyName)

            ' Reached both when Tracking is replaced and, via OnChildChanged, when something
            ' inside it changes; a Nothing tracking object is left alone.
            If propertyName.Equals(_TrackingProperty.Name) Then
                If Tracking IsNot Nothing Then
                    Tracking.TrackingTransactionLine = Me
                End If
            End If
        End Sub

        Protected Overrides Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)
            ' On posting, the tracking child is marked dirty under BypassPropertyChecks so it
            ' counts as changed even when the user never edited it.
            If IsPosted Then
                Using BypassPropertyChecks
                    If Tracking IsNot Nothing Then Tracking.MarkAsDirty()
                End Using
            End If
            ' Runs for posted and unposted saves alike; the casts are needed because
            ' TransactionType and TransactionLineId are private interface implementations.
            DeleteOldTrackingDetails(DirectCast(Me, ITrackingTransactionLine).TransactionType, DirectCast(Me, ITrackingTransactionLine).TransactionLineId)
        End Sub

        ''' <summary>
        ''' Works out how far the current base unit cost differs from the cost recorded against the
        ''' source order line; only lines raised from an order (SourceOrderLineId not 0) for
        ''' diminishing-stock products take part.
        ''' </summary>
        Private Sub CalculateHistoricalCostDifference()
            If SourceOrderLineId <> 0 AndAlso ProductDetails.IsDiminishingStock Then
                Dim OriginalBaseCost As Decimal = 0
                Dim NewHistoricalInvoicedQuantity As Decimal = 0
                ' Fills OriginalBaseCost and NewHistoricalInvoicedQuantity for the delivered
                ' quantity; the invoiced quantity is stored even when it turns out to be zero.
                ProductDetails.GetOrderTransactionCost(TransactionType.SalesDelivery, SourceOrderLineId, QuantityDeliver, OriginalBaseCost, NewHistoricalInvoicedQuantity, TransactionType.Journal)
                LoadProperty(_HistoricalQuantityInvoicedProperty, NewHistoricalInvoicedQuantity)
                ' A zero quantity skips the division below, leaving BaseCostDifference as it was.
                If NewHistoricalInvoicedQuantity <> 0 Then
                    ' Per-base-unit original cost to four places, e.g. OriginalBaseCost 100,
                    ' quantity 8 and factor 2.5 gives 100 / 20 = 5.0000.
                    Dim OriginalUnitCost As Decimal = Math.Round(OriginalBaseCost / (NewHistoricalInvoicedQuantity * UnitOfMeasureFactor), 4, MidpointRounding.AwayFromZero)
                    If OriginalUnitCost <> BaseUnitCost Then
                        ' Continuing the example, BaseUnitCost 5.25 gives (5.25 − 5) × 20 = 5.00,
                        ' rounded to the customer group's currency decimals; equal costs leave any
                        ' earlier difference untouched.
                        LoadProperty(_BaseCostDifferenceProperty, Math.Round((BaseUnitCost - OriginalUnitCost) * (NewHistoricalInvoicedQuantity * UnitOfMeasureFactor), CustomerDetails.Group.Currency.Decimals, MidpointRounding.AwayFromZero))
                    End If
                End If

            End If

        End Sub

        Protected Overrides Sub OnChildChanged(ByVal e As ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            ' Edits inside the tracking child surface as a Tracking change, so its rules and the
            ' dependent QuantityDeliver rules run again.
            If TypeOf e.ChildObject Is TransactionLineTracking Then PropertyHasChanged(_TrackingProperty.Name)
        End Sub

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' Tracking is writable only when the product needs tracking for stock going out, since
            ' StockIn is always False on this line.
            If propertyName.Equals(_TrackingProperty.Name) Then Return ProductDetails.IsTrackingRequired(DirectCast(Me, ITrackingTransactionLine).StockIn)
            ' Account2 stays writable while the line is unused; once used, the base class decides.
            If propertyName.Equals(_Account2Property.Name) AndAlso Not LineUsed Then Return True
            ' Materials can be edited only with a valid location and an assembly that can be
            ' manufactured on delivery.
            If propertyName.Equals("Materials") Then Return LocationIsValid AndAlso AssemblyDetails.CanManufacture AndAlso AssemblyDetails.CanManufactureOnDelivery
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        ''' <summary>
        ''' The trailing numbers order rules per property; for an Account2 change: Account2Required
        ''' (−1), then ValidSaleProduct and UpdateProductRelatedProperties (1), UpdateProductPrice
        ''' (2), UpdateUnitCost (3).
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of ISalesTransactionLine)(AddressOf Account2Required, _Account2Property, -1)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf ValidSaleProduct, _Account2Property, 1)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf CheckStopSalesOrder, _QuantityOrderProperty, 15)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf ValidStructuredProduct, _AccountProperty)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf UpdateProductRelatedProperties, _Account2Property, 1)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf UpdateProductPrice, _Account2Property, 2)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf UpdateProductPrice, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf UpdateProductPrice, _UnitOfMeasureProperty, 1)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf ValidateLocation, _LocationProperty, 0)
            ' For QuantityDeliver the order is UpdateUnitCost (1), ValidateStockOnHand (2),
            ' GenerateMaterials (5), ValidateMaterials (10), so cost is recalculated before stock
            ' and materials are checked.
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf UpdateUnitCost, _QuantityDeliverProperty, 1)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf UpdateUnitCost, _LocationProperty, 1)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf UpdateUnitCost, _Account2Property, 3)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf UpdateUnitCost, _AssemblyProperty, 3)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf ValidateStockOnHand, _QuantityDeliverProperty, 2)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty, 0)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf GenerateMaterials, _QuantityDeliverProperty, 5)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf GenerateMaterials, _AssemblyProperty, 5)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf GenerateMaterials, _LocationProperty, 5)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf ValidateMaterials, _QuantityDeliverProperty, 10)
            ' Changing location or assembly runs ResetQuantityManufacture at 3, before
            ' GenerateMaterials at 5 rebuilds the materials.
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf ResetQuantityManufacture, _LocationProperty, 3)
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf ResetQuantityManufacture, _AssemblyProperty, 3)

            ' A change to Materials reruns the QuantityDeliver rules, including ValidateMaterials.
            ValidationRules.AddDependentProperty("Materials", "QuantityDeliver")

            ' Changing the product revalidates location, delivered quantity and unit; location and
            ' unit changes in turn revalidate the delivered quantity.
            ValidationRules.AddDependentProperty(_Account2Property, _LocationProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _UnitOfMeasureProperty)
            ValidationRules.AddDependentProperty(_LocationProperty, _QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityDeliverProperty)

            ' Runs on QuantityOrder at 10, before CheckStopSalesOrder at 15; the two dependencies
            ' below make unit and location changes re-run it.
            ValidationRules.AddRule(Of SPSalesDeliveryLine)(AddressOf WarnOnNegativeStock, _QuantityOrderProperty, 10)

            ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityOrderProperty)
            ValidationRules.AddDependentProperty(_LocationProperty, _QuantityOrderProperty)

            ' Ties product, location, delivered quantity and tracking together; the next line
            ' makes tracking changes revalidate QuantityDeliver.
            ValidationRules.AddTrackingRules(Of SPSalesDeliveryLine)(_Account2Property, _LocationProperty, _QuantityDeliverProperty, _TrackingProperty)
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityDeliverProperty)

        End Sub


#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Protected so instances come only from the factory methods through the data portal.
        ''' </summary>
        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SPSalesDeliveryLine
            ' Passes SalesLineType.SP so the fetch treats the row as a structured product line.
            Return DataPortal.FetchChild(Of SPSalesDeliveryLine)(edr, SalesLineType.SP, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As SPSalesDeliveryLine
            Return DataPortal.CreateChild(Of SPSalesDeliveryLine)()
        End Function

        Protected Friend Shared Function NewObject(source As ISalesTransactionLine) As SPSalesDeliveryLine
            ' Builds a new line from another sales line; see Child_Create(source).
            Return DataPortal.CreateChild(Of SPSalesDeliveryLine)(source)

        End Function


        Private Sub Child_Create()
            ' Line type is set before the base create runs.
            LoadProperty(_AccountTypeProperty, SalesLineType.SP)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, SalesLineType.SP)
            ' Quantities are copied from any source line, whatever its type.
            LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            ' Only sources exposing product details are copied as products: Account2 takes the
            ' source account, and Account takes the structured product only when its id is
            ' positive.
            If TypeOf source Is IProductDetail Then
                Dim StructuredProduct = DirectCast(source, IProductDetail).ProductDetails.StructuredProduct
                If StructuredProduct > 0 Then LoadProperty(_AccountProperty, StructuredProduct)
                LoadProperty(_Account2Property, source.Account)

                LoadProperty(_DescriptionProperty, source.Description)
                LoadProperty(_LocationProperty, source.Location)
                LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
                LoadProperty(_TaxCodeProperty, source.TaxCode)
            End If

            ' Base create runs last, after the values above have been loaded.
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
            ' Tracking is loaded only after OnFetch has filled the line's fields.
            LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))
        End Sub

        Private Sub Child_Insert(ByVal parent As SalesDelivery, ByVal IsPosted As Boolean)
            ' Insert and update share OnInsertUpdate, passing the parent delivery and posted flag.
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_Update(ByVal parent As SalesDelivery, ByVal IsPosted As Boolean)
            OnInsertUpdate(parent, IsPosted)
        End Sub

        Private Sub Child_DeleteSelf(ByVal parent As SalesDelivery, ByVal IsPosted As Boolean)
            ' Only the parent is passed on; the posted flag plays no part in deletion.
            OnDeleteSelf(parent)
        End Sub

        ''' <summary>
        ''' Writes invoiced quantity and costs straight to the stored procedure on its own
        ''' connection; costs go out per line unit, e.g. base unit cost 5 × factor 2.5 = 12.5.
        ''' </summary>
        Private Sub UpdateDatabaseAfterProcess()
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[updateSalesDeliveryLine]"

                    With cmd
                        .Parameters.AddWithValue("@SalesDeliveryLineId", Id)
                        .Parameters.AddWithValue("@QuantityInvoiced", HistoricalQuantityInvoiced)
                        .Parameters.AddWithValue("@UnitCost", BaseUnitCost * UnitOfMeasureFactor)
                        .Parameters.AddWithValue("@ForeignUnitCost", UnitCost * UnitOfMeasureFactor)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

#End Region

#Region "ITransactionLine"

        Private Sub ITrackingTransactionLine_UpdateTrackingDetails(target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails

            ' Tracking is replaced only while the line is being fetched or its rules are cleared;
            ' at any other time the call does nothing.
            If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.Cleared Then
                ' BypassPropertyChecks lets the assignment skip write-permission checks and rule
                ' execution.
                Using BypassPropertyChecks
                    Tracking = TransactionLineTracking.GetObject(target)

                End Using
            End If
        End Sub


        Private ReadOnly Property DestinationLocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                ' A delivery has no destination location.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property TransactionParent As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return RootParent
            End Get
        End Property

        Private ReadOnly Property StockIn As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                ' A delivery takes stock out; CanWriteProperty also relies on this value.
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
                ' An empty SourceDocumentType becomes Journal; otherwise the text is converted
                ' with ToFieldName and parsed as a TransactionType name, and Enum.Parse throws on
                ' a name that does not match.
                Return If(String.IsNullOrEmpty(SourceDocumentType), TransactionType.Journal, DirectCast([Enum].Parse(GetType(TransactionType), SourceDocumentType.ToFieldName), TransactionType))
            End Get
        End Property

        Private ReadOnly Property RuleState As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return MyBase.RuleState
            End Get
        End Property

        Private ReadOnly Property CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                ' 0 when no customer is known.
                Return If(CustomerDetails Is Nothing, 0, CustomerDetails.Id)

            End Get
        End Property

        Private ReadOnly Property SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                ' Supplier, job, service item and service request ids are always 0 on a sales
                ' delivery.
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
                ' Tracking is given the base-currency unit cost, not the foreign one.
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
                ' Always True, so tracking is written when the delivery is processed.
                Return True
            End Get
        End Property

        Private ReadOnly Property TransactionNumber As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                ' Empty while the line is detached; otherwise the number comes from the root
                ' transaction above the parent line list.
                Return If(Parent Is Nothing, String.Empty, DirectCast(Parent, ISalesTransactionLineList).RootParent.TransactionNumber)
            End Get
        End Property

        Private ReadOnly Property UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                ' Decided by the product, not by this line.
                Return ProductDetails.DoesTrackingNeedUpdating
            End Get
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
                ' Absolute value, so a negative line still reports a positive quantity to
                ' tracking, e.g. −3 gives 3.
                Return Math.Abs(BaseQuantity)
            End Get
        End Property


        Private ReadOnly Property ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                ' Always 0 on this line.
                Return 0
            End Get
        End Property

#End Region

    End Class


End Namespace
