' A purchase return line for a product (Account2) that belongs to a structured product (Account)
' and is returned from a stock location. The data portal factories create or fetch the line, and
' the product, location and unit details are read from the shared detail cache by id. Validation
' rules keep the product, location, quantity and serial/lot tracking consistent while the line is
' edited. When the return is processed, DoProcess calls CalculateBaseStockValue to cost the
' returned stock. It then writes the costed values back through a stored procedure and saves the
' tracking child, which receives transaction data through the ITrackingTransactionLine members.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Tracking
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Creditors.Transaction

    <Serializable()>
    Public NotInheritable Class SPPurchaseReturnLine : Inherits PurchaseReturnLine _
        : Implements IStructuredProductDetail _
        : Implements ITrackingTransactionLine

#Region " Business Properties & Methods "

#Region " Transaction Detail Properties "

        ''' <summary>
        ''' Converts this line's unit of measure to base units; the costing code divides unit costs
        ''' by it to get a per-base-unit cost.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        Private Shared ReadOnly _BaseStockValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("BaseStockValue"))
        Public Overrides ReadOnly Property BaseStockValue As Decimal
            Get
                Return GetProperty(_BaseStockValueProperty)
            End Get
        End Property

        ''' <summary>
        ''' Base-currency gap between the costed stock value and the stock value already invoiced
        ''' for the same quantity; set only when that gap is non-zero.
        ''' </summary>
        Private Shared ReadOnly _BaseStockValueDifferenceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(New PropertyInfo(Of Decimal)("BaseStockValueDifference"))
        Friend ReadOnly Property BaseStockValueDifference As Decimal
            Get
                Return GetProperty(_BaseStockValueDifferenceProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Shared Properties & Methods "

        ''' <summary>
        ''' Assemblies and serial- or lot-tracked products may not have negative lines, because each
        ''' unit of those must be matched to real stock or tracking records.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                Return Not ProductDetails.IsAssembly _
                    AndAlso Not ProductDetails.IsSerialTracked _
                    AndAlso Not ProductDetails.IsLotTracked
            End Get
        End Property

        ''' <summary>
        ''' Scales the product's per-unit volume by the base quantity, for example 3 base units at
        ''' 0.5 each gives 1.5 in the product's measure. It falls back to the base calculation when
        ''' the product has no volume.
        ''' </summary>
        Public Overrides ReadOnly Property TotalVolume As Core.UnitManagement.Volume
            Get
                Return If(ProductDetails.Volume Is Nothing,
                       MyBase.TotalVolume,
                       New Core.UnitManagement.Volume With {
                           .Value = BaseQuantity * ProductDetails.Volume.Value,
                           .Measure = ProductDetails.Volume.Measure
                       })
            End Get
        End Property

        ''' <summary>
        ''' Same scaling as TotalVolume, using the product's per-unit mass.
        ''' </summary>
        Public Overrides ReadOnly Property TotalWeight As Core.UnitManagement.Mass
            Get
                Return If(ProductDetails.Mass Is Nothing,
                       MyBase.TotalWeight,
                       New Core.UnitManagement.Mass With {
                           .Value = BaseQuantity * ProductDetails.Mass.Value,
                           .Measure = ProductDetails.Mass.Measure
                       })
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

#End Region

#Region " Information Portal Methods "

        ''' <summary>
        ''' Base processing runs first, so the costing below sees the processed line state.
        ''' </summary>
        Public Overrides Sub DoProcess()
            Call MyBase.DoProcess()

            ' Costing, the database write-back and the order quantity update are skipped for a
            ' zero return quantity. This also keeps CalculateBaseStockValue from dividing by
            ' QuantityReturn.
            If QuantityReturn <> 0 Then
                ' Must run before UpdateDatabaseAfterProcess, which persists the BaseStockValue
                ' and HistoricalQuantityCredited values computed here.
                Call CalculateBaseStockValue()
                Call UpdateDatabaseAfterProcess()

                ' Only diminishing-stock products reduce the quantities still outstanding against
                ' the source order line.
                If ProductDetails.IsDiminishingStock Then _
                    Call TransactionHelper.UpdateTransactionQuantities(TransactionType.PurchaseReturn, SourceOrderLineId,
                                                                       QuantityReturn, 0, 0,
                                                                           TransactionType.Journal)

            End If

            ' The tracking child is saved even when the return quantity is zero.
            Call DataPortal.UpdateChild(Tracking, Me, True)

        End Sub

        ''' <summary>
        ''' Writes the processed results onto the stored line: the quantity already credited, the
        ''' base-currency stock value, and StockValue as the foreign-currency figure.
        ''' </summary>
        Private Sub UpdateDatabaseAfterProcess()
            Using cm As Csla.Data.ConnectionManager _
            (Of System.Data.SqlClient.SqlConnection) = _
            ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[updatePurchaseReturnLine]"
                    With cmd
                        .Parameters.AddWithValue("@PurchaseReturnLineId", Id)
                        .Parameters.AddWithValue("@QuantityCredited", HistoricalQuantityCredited)
                        .Parameters.AddWithValue("@StockValue", BaseStockValue)
                        .Parameters.AddWithValue("@ForeignStockValue", StockValue)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                        .ExecuteNonQuery()

                    End With
                End Using
            End Using

        End Sub

#End Region

#Region " Child Persistence "

        ''' <summary>
        ''' Prepares the line and its tracking for saving through Child_Insert or Child_Update.
        ''' </summary>
        Protected Overrides Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)
            Call MyBase.OnBeforeInsertUpdate(IsPosted)

            ' On a posted save the tracking child is marked dirty, so it is written again even if
            ' none of its own values changed.
            If IsPosted Then
                Using BypassPropertyChecks
                    If Tracking IsNot Nothing Then Call Tracking.MarkAsDirty()
                End Using
            End If

            ' Removes the tracking detail rows already stored for this line's transaction type and
            ' id, so that they do not sit alongside the rows written for the current tracking.
            Call DeleteOldTrackingDetails(CType(Me, ITrackingTransactionLine).TransactionType, CType(Me, ITrackingTransactionLine).TransactionLineId)

        End Sub

#End Region

#Region " Calculations "

        ''' <summary>
        ''' Chooses one of two costing paths. Lines with no source order line, or products that do
        ''' not diminish stock, are costed at the line's discounted unit cost. Otherwise the cost
        ''' comes from the stock that actually arrived on the source order line, and is then blended
        ''' with whatever part has already been invoiced.
        ''' </summary>
        Private Sub CalculateBaseStockValue()

            If SourceOrderLineId = 0 OrElse Not ProductDetails.IsDiminishingStock Then
                ' The unit cost is divided by the unit-of-measure factor and rounded to 4 places
                ' before costing. The resulting stock cost is rounded to the base currency's
                ' decimal places.
                LoadProperty(_BaseStockValueProperty,
                             Decimal.Round(
                                ProductDetails.GetStockCost(
                                    Location, 0, BaseQuantity,
                                    Decimal.Round((BaseUnitCostExclusiveWithDiscount) / UnitOfMeasureFactor, 4,
                                        MidpointRounding.AwayFromZero),
                                    TrackingCommon.GetSerialNumberIds(Me)),
                                BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))


            ElseIf SourceOrderLineId <> 0 AndAlso ProductDetails.IsDiminishingStock Then
                'We need to calculate what the average stock value for the credit quantity.  If we
                'don't then we will mess up future transactions because the stock values will not
                'be calculated correctly.
                Dim creditAmount, arrivedQuantity As Decimal
                ' Returns the journal (arrival) value and quantity recorded against the source
                ' order line, for the quantity being returned.
                ProductDetails.GetOrderTransactionCost _
                (TransactionType.PurchaseReturn, SourceOrderLineId, QuantityReturn, _
                    creditAmount, arrivedQuantity, TransactionType.Journal)

                'Now we need to update the stockvalue
                LoadProperty(_BaseStockValueProperty,
                 Decimal.Round(ProductDetails.GetStockCost(
                               Location, 0, BaseQuantity,
                                    If(arrivedQuantity = 0,
                                       Decimal.Round(BaseUnitCostExclusiveWithDiscount / UnitOfMeasureFactor, 4,
                                                     MidpointRounding.AwayFromZero),
                                       (creditAmount / arrivedQuantity) / UnitOfMeasureFactor),
                               TrackingCommon.GetSerialNumberIds(Me)),
                                                 BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

                'Now we need to calculate the invoice cost of the return because the goods have been invoiced against
                Dim invoiceValue As Decimal
                Dim invoiceQuantity As Decimal
                ' Second lookup against the same source line, this time for the value and quantity
                ' already invoiced through purchase credits.
                ProductDetails.GetOrderTransactionCost _
                (TransactionType.PurchaseReturn, SourceOrderLineId, QuantityReturn, _
                    invoiceValue, invoiceQuantity, TransactionType.PurchaseCredit)

                ' Records the invoiced quantity so it is written as @QuantityCredited after
                ' processing.
                LoadProperty(_HistoricalQuantityCreditedProperty, invoiceQuantity)

                'Now we can update the stock value for the invoiced quantity
                If invoiceQuantity <> 0 Then
                    Dim RealUnitCost As Decimal
                    ' Unit cost for the part of the return that has not been invoiced, based on
                    ' the arrival average when one exists.
                    Dim RecalculateUnitCost As Decimal =
                             Decimal.Round(
                                ProductDetails.GetUnitCost(Location, 0,
                                                           BaseQuantity,
                                              If(arrivedQuantity = 0,
                                                 Decimal.Round(UnitCostExclusiveWithDiscount / UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero),
                                                 creditAmount / arrivedQuantity),
                                                           TrackingCommon.GetSerialNumberIds(Me)), 4, MidpointRounding.AwayFromZero)

                    Dim InvoiceStockValue As Decimal


                    ' Weighted unit cost over the whole return. For example, invoiceValue 100 for
                    ' 4 units, a recalculated cost of 30 and QuantityReturn 5 gives (100 + 30 × 1)
                    ' / 5 = 26.
                    RealUnitCost = Math.Round((invoiceValue + (RecalculateUnitCost * (QuantityReturn - invoiceQuantity))) / QuantityReturn, 4,
                                              MidpointRounding.AwayFromZero)

                    ' Replaces the arrival-based stock value from above with one costed at the
                    ' blended unit cost.
                    LoadProperty(_BaseStockValueProperty,
                                 Decimal.Round(ProductDetails.GetStockCost(
                                    Location, 0, BaseQuantity,
                                        Decimal.Round(RealUnitCost / UnitOfMeasureFactor, 4,
                                                      MidpointRounding.AwayFromZero),
                                    TrackingCommon.GetSerialNumberIds(Me)),
                                                   BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))

                    ' Reads the stock value booked when the source line was credited, into
                    ' InvoiceStockValue and invoiceQuantity.
                    Call TransactionHelper.GetCost(
                     "SELECT * FROM [cr].[getPurchaseCreditStockValue](@SourceOrderLineId)",
                     SourceOrderLineId, Quantity, InvoiceStockValue, invoiceQuantity, Nothing)

                    ' Per-unit gap between this return's stock value and the invoiced stock value.
                    ' For example, 130 / 5 − 96 / 4 = 26 − 24 = 2, which the next step scales to 2
                    ' × 4 = 8 over the invoiced units.
                    Dim newDifference As Decimal = Decimal.Round((BaseStockValue / QuantityReturn) -
                                                                 (InvoiceStockValue / invoiceQuantity),
                                                                 BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero)

                    If newDifference <> 0 Then
                        LoadProperty(_BaseStockValueDifferenceProperty, Decimal.Round(newDifference * invoiceQuantity, BaseCurrencyDetails.Decimals, MidpointRounding.AwayFromZero))
                    End If

                End If


            End If

        End Sub

#End Region

#Region " Validation Rules "
        ''' <summary>
        ''' After any property change, a replaced tracking object is pointed back at this line, so
        ''' its calculations read this line's data.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(propertyName As String)
            MyBase.PropertyHasChanged(propertyName)

            If propertyName.Equals(_TrackingProperty.Name) Then
                If Tracking IsNot Nothing Then _
                    Tracking.TrackingTransactionLine = Me
            End If

        End Sub

        ''' <summary>
        ''' Edits inside the tracking child are re-raised as a change to the Tracking property,
        ''' which reruns its dependent rules and relinks the child.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            If TypeOf e.ChildObject Is TransactionLineTracking Then
                PropertyHasChanged(_TrackingProperty.Name)
            End If

        End Sub

        ''' <summary>
        ''' Tracking is writable only when the product needs tracking for outgoing stock, since
        ''' StockIn is always False here. Product and unit of measure stay editable only while the
        ''' line is not tied to a source order line.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            If propertyName.Equals(_TrackingProperty.Name) Then
                Return ProductDetails.IsTrackingRequired(CType(Me, ITrackingTransactionLine).StockIn)
            ElseIf (propertyName.Equals(_UnitOfMeasureProperty.Name) OrElse propertyName.Equals(_Account2Property.Name)) _
                AndAlso SourceOrderLineId = 0 Then
                Return True
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

        ''' <summary>
        ''' The third argument is a rule priority, so Account2Required (-1) is ordered before the
        ''' product checks (0). Product-related updates (1) come before cost updates (2).
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of SPPurchaseReturnLine) _
            (AddressOf Account2Required, _Account2Property, -1)

            ValidationRules.AddRule(Of SPPurchaseReturnLine) _
            (AddressOf ValidPurchaseProduct, _Account2Property, 0)

            ValidationRules.AddRule(Of SPPurchaseReturnLine) _
            (AddressOf ValidPurchaseProduct, _Account2Property, 0)

            ValidationRules.AddRule(Of SPPurchaseReturnLine) _
            (AddressOf CheckStopPurchaseOrder, _QuantityBackOrderProperty, 5)

            ValidationRules.AddRule(Of SPPurchaseReturnLine) _
           (AddressOf ValidStructuredProduct, _AccountProperty, 0)

            ValidationRules.AddRule(Of SPPurchaseReturnLine) _
            (AddressOf UpdateProductRelatedProperties, _Account2Property, 1)

            ValidationRules.AddRule(Of SPPurchaseReturnLine) _
            (AddressOf ValidateLocation, _LocationProperty, 0)

            ValidationRules.AddRule(Of SPPurchaseReturnLine) _
            (AddressOf ValidateStockOnHand, _QuantityReturnProperty, 1)

            ValidationRules.AddRule(Of SPPurchaseReturnLine) _
            (AddressOf UpdateProductCostProperties, _Account2Property, 2)

            ValidationRules.AddRule(Of SPPurchaseReturnLine) _
            (AddressOf UpdateProductCostProperties, _QuantityReturnProperty, 2)

            ValidationRules.AddRule(Of SPPurchaseReturnLine) _
            (AddressOf UpdateProductCostProperties, _UnitOfMeasureProperty, 2)

            ValidationRules.AddRule(Of SPPurchaseReturnLine) _
            (AddressOf ValidateUOM, _UnitOfMeasureProperty)

            ValidationRules.AddRule(Of SPPurchaseReturnLine) _
            (AddressOf ValidateSupplierOrderQuantity, _QuantityBackOrderProperty, 1)

            ' These dependencies make a product change recheck the location, return quantity and
            ' back-order rules, and a location change recheck the return quantity.
            ValidationRules.AddDependentProperty(_Account2Property, _LocationProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityReturnProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityBackOrderProperty)
            ValidationRules.AddDependentProperty(_LocationProperty, _QuantityReturnProperty)

            ' Adds the serial/lot tracking rules across product, location, quantity and tracking.
            ' A quantity change also rechecks the tracking.
            ValidationRules.AddTrackingRules(Of SPPurchaseReturnLine)(_Account2Property, _LocationProperty, _QuantityReturnProperty, _TrackingProperty)
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityReturnProperty)

        End Sub

        ''' <summary>
        ''' The tracking object is rebuilt from the target only while the line is being fetched or
        ''' reacting to a property change. In other rule states the existing tracking is kept.
        ''' </summary>
        Public Sub UpdateTrackingDetails _
            (ByVal target As ITrackingTransactionLine) _
            Implements ITrackingTransactionLine.UpdateTrackingDetails

            If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.PropertyHasChanged Then
                Using BypassPropertyChecks
                    Tracking = _
                    TransactionLineTracking.GetObject(target)
                End Using
            End If

        End Sub

#End Region

#Region " Shared Factory Methods "

        Protected Sub New()
            ' Prevent direct creation.
        End Sub

        ''' <summary>
        ''' Fetches a line from the reader as a structured-product line, passing PurchaseLineType.SP
        ''' on to Child_Fetch as its account type.
        ''' </summary>
        Protected Friend Shared Function GetObject _
            (ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SPPurchaseReturnLine

            Return DataPortal.FetchChild(Of SPPurchaseReturnLine)(edr, PurchaseLineType.SP, currencyDetails)

        End Function

        Protected Friend Shared Function NewObject() As SPPurchaseReturnLine

            Return DataPortal.CreateChild(Of SPPurchaseReturnLine)()

        End Function

        ''' <summary>
        ''' Creates a line from another purchase transaction line, carrying over its return and
        ''' back-order quantities in Child_Create.
        ''' </summary>
        Protected Friend Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As SPPurchaseReturnLine

            Return DataPortal.CreateChild(Of SPPurchaseReturnLine)(source)

        End Function

#End Region

#Region " DataPortal Methods "

        Private Sub Child_Create()
            ' The line type is set before base creation, so base defaults can depend on it.
            Call LoadProperty(_AccountTypeProperty, PurchaseLineType.SP)
            Call MyBase.Child_Create()

        End Sub

        Private Sub Child_Create(ByVal source As IPurchaseTransactionLine)
            Call LoadProperty(_AccountTypeProperty, PurchaseLineType.SP)
            ' Quantities are copied from the source before the base copy runs.
            Call LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
            Call LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)
            Call MyBase.Child_Create(source)

        End Sub

        Private Sub Child_Fetch _
            (ByVal edr As ExtendedSafeDataReader, ByVal accountType As PurchaseLineType, ByVal currencyDetails As CurrencyDetailInfo)

            With edr
                ' The structured product and the component product come from separate columns and
                ' are stored as Account and Account2.
                LoadProperty(_AccountProperty, .GetInteger("StructuredProductId"))
                LoadProperty(_Account2Property, .GetInteger("ProductId"))
                LoadProperty(_LocationProperty, .GetInteger("LocationId"))
                LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))

            End With

            ' The base fetch loads the shared columns using the account type and currency details.
            Call OnFetch(edr, accountType, currencyDetails)
            ' Tracking is built last, after the line's product, location and quantities are
            ' loaded, because it reads them through this line.
            LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))

        End Sub

        Private Sub Child_Insert(ByVal parent As PurchaseReturn, ByVal IsPosted As Boolean)

            Call OnInsertUpdate(parent, IsPosted)

        End Sub

        Private Sub Child_Update(ByVal parent As PurchaseReturn, ByVal IsPosted As Boolean)

            Call OnInsertUpdate(parent, IsPosted)

        End Sub

        ''' <summary>
        ''' IsPosted is accepted for data portal matching but not passed on to the delete.
        ''' </summary>
        Private Sub Child_DeleteSelf(ByVal parent As PurchaseReturn, ByVal IsPosted As Boolean)

            Call OnDeleteSelf(parent)

        End Sub

#End Region

#Region " ITrackingTransactionLine - Backwards Compatibility "
        Private ReadOnly Property TransactionType As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                Return TransactionType.PurchaseReturn
            End Get
        End Property


        ''' <summary>
        ''' Tracking sees the return as a positive base quantity. For example, QuantityReturn −2
        ''' with a factor of 12 gives 24.
        ''' </summary>
        Private ReadOnly Property ITrackingTransactionLine_Quantity As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                Return Math.Abs(Decimal.Round(QuantityReturn * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
            End Get
        End Property

        ''' <summary>
        ''' A return has no destination location; stock only leaves Location.
        ''' </summary>
        Private ReadOnly Property DestinationLocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property TransactionParent As ITransaction Implements ITrackingTransactionLine.TransactionParent
            Get
                Return RootParent
            End Get
        End Property

        ''' <summary>
        ''' Always False: a return takes stock out. CanWriteProperty uses this when deciding whether
        ''' tracking is required.
        ''' </summary>
        Private ReadOnly Property StockIn As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                Return False
            End Get
        End Property

        Private ReadOnly Property SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return SourceLineId
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_SourceDocumentType As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                ' An empty source document type maps to Journal. Otherwise the stored text is
                ' converted with ToFieldName and parsed as a TransactionType, and Enum.Parse
                ' throws if no member matches.
                Return If(String.IsNullOrEmpty(Me.SourceDocumentType),
                          TransactionType.Journal,
                          CType([Enum].Parse(GetType(TransactionType),
                                Me.SourceDocumentType.ToFieldName), TransactionType))
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_RuleState As ValidationRuleState Implements ITrackingTransactionLine.RuleState
            Get
                Return Me.RuleState
            End Get
        End Property

        Private ReadOnly Property CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                ' Zero when no supplier details are set on the line.
                Return If(SupplierDetails IsNot Nothing,
                          SupplierDetails.Id, 0)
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

        Private ReadOnly Property ITrackingTransactionLine_TransactionDate As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                Return Me.TransactionDate
            End Get
        End Property


        ''' <summary>
        ''' Tax-exclusive base total spread over the base return quantity, divided with SafeDivide.
        ''' </summary>
        Private ReadOnly Property TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                Return (BaseTotal - BaseTax).SafeDivide(BaseQuantityReturn)
            End Get
        End Property

        Private ReadOnly Property TransactionLineId As Integer Implements ITrackingTransactionLine.TransactionLineId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property WriteTrackingOnProcess As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
            Get
                Return True
            End Get
        End Property

        Private ReadOnly Property TransactionNumber As String Implements ITrackingTransactionLine.TransactionNumber
            Get
                ' Empty while the line is not in a parent line list; otherwise the number of the
                ' root transaction.
                Return If(
                    Me.Parent Is Nothing,
                    String.Empty,
                    CType(Me.Parent, IPurchaseTransactionLineList).RootParent.TransactionNumber)
            End Get
        End Property

        Private ReadOnly Property UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                Return ProductDetails.DoesTrackingNeedUpdating()
            End Get
        End Property

        ''' <summary>
        ''' Auto-implemented flag exposed for the tracking interface; this class never sets it.
        ''' </summary>
        <System.ComponentModel.DefaultValue(False)>
        Private Property TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging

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
                Return 0
            End Get
        End Property

#End Region

#Region " IStructuredProductDetail - Backwards Compatibility "

        ''' <summary>
        ''' Cached details for Account, the structured product the component belongs to.
        ''' </summary>
        Public ReadOnly Property StructuredProductDetails As Inventory.StructuredProductDetailInfo Implements IStructuredProductDetail.StructuredProductDetails
            Get
                Return Core.DetailInfoCache.GetCache().GetObject(Of StructuredProductDetailInfo)(Account)
            End Get
        End Property

        ''' <summary>
        ''' Cached details for Account2, which drive costing, tracking requirements, volume and mass
        ''' on this line.
        ''' </summary>
        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
            Get
                Return Core.DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Account2)
            End Get
        End Property

        Public ReadOnly Property LocationDetails As Inventory.LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return Core.DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Location)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

#End Region

#Region " ITrackingTransactionLine - Backwards Compatibility "

        ''' <summary>
        ''' Child property holding the serial/lot tracking. PropertyHasChanged and OnChildChanged
        ''' keep its back-reference pointed at this line.
        ''' </summary>
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(New PropertyInfo(Of TransactionLineTracking)("Tracking"))

        Public Property Tracking As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property


#End Region

    End Class
End Namespace
