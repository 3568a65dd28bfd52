' A purchase return line for a service request (Account) and a product (Account2), with stock
' tracking support. The product's cached details drive the unit-of-measure factor, volume, weight,
' description, negative-line permission and whether tracking is required. When the line is
' processed, DoProcess does three things for lines with a non-zero return quantity: it fetches a
' stock value, writes it through a stored procedure and adjusts the source order line's
' quantities. It then always saves the tracking child. The tracking child and the line keep
' references to each other: OnChildChanged and PropertyHasChanged set the back-reference whenever
' Tracking changes. The ITrackingTransactionLine members give the tracking layer fixed answers for
' this line type, such as stock coming in and no customer or job.
Imports System.ComponentModel
Imports Csla
Imports Csla.Core.FieldManager
Imports Csla.Security
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Control
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Settings
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Creditors.Task
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Customers.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Importing
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Service.Transaction
Imports Calvefen.Vision.Platform.Tax
Imports Calvefen.Vision.Platform.Validation
Imports System.Data.SqlClient

Namespace Creditors.Transaction

    <Serializable>
    Public NotInheritable Class SVPurchaseReturnLine
        Inherits PurchaseReturnLine
        Implements IServiceRequestDetail
        Implements Inventory.Transaction.IProductDetail
        Implements ITrackingTransactionLine

#Region " Business Properties "

        ''' <summary>
        ''' Account holds the service request id, so the cached service request details are looked
        ''' up by it.
        ''' </summary>
        Public ReadOnly Property ServiceRequestDetails As ServiceRequestDetailInfo Implements IServiceRequestDetail.ServiceRequestDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ServiceRequestDetailInfo)(Account)
            End Get
        End Property

        ''' <summary>
        ''' Account2 holds the product id. Most product-based rules and properties below read
        ''' through this cached lookup.
        ''' </summary>
        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Account2)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' The factor comes from the product's own unit-of-measure list, so it depends on both the
        ''' product and the chosen unit.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Uses the base calculation when the product has no volume; otherwise it scales the
        ''' per-unit volume by base quantity. Example: base quantity 3 and a product volume of 0.5
        ''' give 1.5, in the product's measure.
        ''' </summary>
        Public Overrides ReadOnly Property TotalVolume() As Volume
            Get
                If ProductDetails.Volume Is Nothing Then
                    Return MyBase.TotalVolume
                Else
                    Return New Volume With {
                        .Value = BaseQuantity * ProductDetails.Volume.Value,
                        .Measure = ProductDetails.Volume.Measure
                    }
                End If
            End Get
        End Property

        ''' <summary>
        ''' Same pattern as TotalVolume: base quantity 4 times a per-unit mass of 2.5 gives 10, kept
        ''' in the product's own measure.
        ''' </summary>
        Public Overrides ReadOnly Property TotalWeight() As Mass
            Get
                If ProductDetails.Mass Is Nothing Then
                    Return MyBase.TotalWeight
                Else
                    Return New Mass With {
                        .Value = BaseQuantity * ProductDetails.Mass.Value,
                        .Measure = ProductDetails.Mass.Measure
                    }
                End If

            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

        ''' <summary>
        ''' Negative lines are allowed only for products that are neither assemblies nor
        ''' serial-tracked nor lot-tracked.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                Return (Not ProductDetails.IsAssembly AndAlso Not ProductDetails.IsSerialTracked AndAlso Not ProductDetails.IsLotTracked)
            End Get
        End Property

#End Region

#Region " Child Overrides "

        ''' <summary>
        ''' The base processing runs first. The database updates below run only when something is
        ''' actually returned, but tracking is saved even when QuantityReturn is zero.
        ''' </summary>
        Public Overrides Sub DoProcess()

            MyBase.DoProcess()

            If QuantityReturn <> 0 Then
                Dim stockValue As Decimal = 0
                Dim unitCost As Decimal = 0
                ' The cost lookup is keyed by the source order line and fills unitCost and
                ' stockValue; only stockValue is used afterwards.
                TransactionHelper.GetCost("SELECT * FROM [cr].[getPurchaseCreditStockValue](@SourceOrderLineId)", SourceOrderLineId, Me.Quantity, unitCost, stockValue, Nothing)

                ' LoadProperty stores the value without running rules or authorization, and
                ' UpdateDatabaseAfterProcess then reads it back through
                ' HistoricalQuantityCredited.
                LoadProperty(_HistoricalQuantityCreditedProperty, stockValue)

                UpdateDatabaseAfterProcess()

                ' Applies the returned quantity to the source order line's running totals under
                ' the PurchaseReturn transaction type.
                TransactionHelper.UpdateTransactionQuantities(TransactionType.PurchaseReturn, SourceOrderLineId, QuantityReturn, 0D, 0, TransactionType.Journal)
            End If

            ' Passes this line as the parent so the tracking child can save its details against
            ' it.
            DataPortal.UpdateChild(Tracking, Me, True)

        End Sub

        ''' <summary>
        ''' Opens its own Platform connection for one stored procedure call that writes the credited
        ''' figure for this line's Id.
        ''' </summary>
        Private Sub UpdateDatabaseAfterProcess()

            Using cnm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cnm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[updatePurchaseReturnLine]"

                    With cmd
                        .Parameters.AddWithValue("@PurchaseReturnLineId", Id)
                        .Parameters.AddWithValue("@QuantityCredited", HistoricalQuantityCredited)
                        .Parameters.AddWithValue("@StockValue", 0D)
                        .Parameters.AddWithValue("@ForeignStockValue", 0D)
                        .Parameters.AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub


#End Region

#Region " Tracking "

        ''' <summary>
        ''' Registered as a managed CSLA property so that the tracking child takes part in this
        ''' line's dirty, validation and child-changed handling.
        ''' </summary>
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) =
            RegisterProperty(Of TransactionLineTracking)(GetType(SVPurchaseReturnLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))

        Public Property Tracking As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Changes inside the tracking child are raised as a Tracking property change, so the rules
        ''' bound to Tracking run again.
        ''' </summary>
        Protected Overrides Sub OnChildChanged(e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)
            If TypeOf e.ChildObject Is TransactionLineTracking Then
                PropertyHasChanged(_TrackingProperty.Name)
            End If
        End Sub

        ''' <summary>
        ''' Each Tracking change re-points the tracking object at this line, so a newly assigned
        ''' tracking object always knows its owning line.
        ''' </summary>
        Protected Overrides Sub PropertyHasChanged(propertyName As String)
            MyBase.PropertyHasChanged(propertyName)
            If propertyName.Equals(_TrackingProperty.Name) AndAlso Tracking IsNot Nothing Then
                Tracking.TrackingTransactionLine = Me
            End If
        End Sub

        ''' <summary>
        ''' On a posted save, the tracking child is marked dirty so it is saved again. Old tracking
        ''' details for this transaction type and line id are cleared on every save, posted or not.
        ''' </summary>
        Protected Overrides Sub OnBeforeInsertUpdate(IsPosted As Boolean)
            MyBase.OnBeforeInsertUpdate(IsPosted)

            If IsPosted Then
                Using BypassPropertyChecks
                    If Tracking IsNot Nothing Then Tracking.MarkAsDirty()
                End Using
            End If

            DeleteOldTrackingDetails(TransactionType, CType(Me, ITrackingTransactionLine).TransactionLineId)
        End Sub

#End Region

#Region " Authorization Rules "

        ''' <summary>
        ''' Checks run in order and the first match wins. Location is never writable, while Charge
        ''' and Account2 always are. Unit of measure is writable only while the line is unused, and
        ''' Tracking only when the product requires tracking for incoming stock. Everything else
        ''' falls back to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            If propertyName.Equals(_LocationProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_ChargeProperty.Name) Then
                Return True
            ElseIf propertyName.Equals(_Account2Property.Name) OrElse
            (propertyName.Equals(_UnitOfMeasureProperty.Name) AndAlso Not LineUsed) Then
                Return True
            ElseIf propertyName.Equals(_TrackingProperty.Name) Then
                ' StockIn is always True for this line, so this asks whether the product needs
                ' tracking on receipt.
                Return ProductDetails.IsTrackingRequired(CType(Me, ITrackingTransactionLine).StockIn)
            End If

            Return MyBase.CanWriteProperty(propertyName)

        End Function

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' CSLA runs rules for a property from the lowest priority number to the highest. So
        ''' Account2Required (-1) and the product validity checks (0, 1) come before the update
        ''' rules at priorities 1 and 2 that derive related values from the product.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ' The service request is validated at priority 0, before its related properties and
            ' the charge are updated at priority 2.
            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf ValidateServiceRequest, _AccountProperty, 0)
            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf UpdateServiceRequestRelatedProperties, _AccountProperty, 2)
            ' The charge is recalculated whenever quantity, product, service request, unit of
            ' measure or the charge itself changes.
            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf UpdateCharge, _QuantityReturnProperty, 2)
            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf UpdateCharge, _Account2Property, 2)
            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf UpdateCharge, _AccountProperty, 2)
            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf UpdateCharge, _UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf UpdateCharge, _ChargeProperty, 2)
            ValidationRules.AddRule(Of IPurchaseTransactionLine)(
                AddressOf Account2Required, _Account2Property, -1)
            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf Validation.CommonRules.ValidPurchaseProduct, _Account2Property, 0)
            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf Validation.CommonRules.ValidServiceProduct, _Account2Property, 1)


            ' The back-order quantity is checked by supplier order quantity at priority 1 and by
            ' the stop-purchase check at priority 5.
            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf CheckStopPurchaseOrder, _QuantityBackOrderProperty, 5)

            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf UpdateProductRelatedProperties, _Account2Property, 1)
            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf UpdateProductCostProperties, _Account2Property, 2)
            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf UpdateProductCostProperties, _QuantityReturnProperty, 1)
            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf UpdateProductCostProperties, _UnitOfMeasureProperty, 2)

            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf ValidateUOM, _UnitOfMeasureProperty)

            ValidationRules.AddRule(Of SVPurchaseReturnLine)(
                AddressOf ValidateSupplierOrderQuantity, _QuantityBackOrderProperty, 1)

            ' Changing the product re-runs the rules on quantity, unit of measure and back-order
            ' quantity, because their checks depend on the product.
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityReturnProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _UnitOfMeasureProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityBackOrderProperty)

            ' The tracking rules tie together product, location, return quantity and Tracking.
            ' Changing Tracking also revalidates the return quantity.
            ValidationRules.AddTrackingRules(Of SVPurchaseReturnLine)(_Account2Property, _LocationProperty, _QuantityReturnProperty, _TrackingProperty)
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityReturnProperty)

        End Sub

#End Region

#Region " Factory Methods "

        Protected Sub New()

        End Sub

        ''' <summary>
        ''' PurchaseLineType.SV is passed through to Child_Fetch, which hands it on to OnFetch.
        ''' </summary>
        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As SVPurchaseReturnLine
            Return DataPortal.FetchChild(Of SVPurchaseReturnLine)(edr, PurchaseLineType.SV, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As SVPurchaseReturnLine
            Return DataPortal.CreateChild(Of SVPurchaseReturnLine)()
        End Function

        Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As SVPurchaseReturnLine
            Return DataPortal.CreateChild(Of SVPurchaseReturnLine)(source)
        End Function

#End Region

#Region " Common Data Access "

#Region " Create "

        ''' <summary>
        ''' The account type is set before the base create runs, so the line is already typed SV
        ''' when base initialisation happens.
        ''' </summary>
        Private Sub Child_Create()
            LoadProperty(_AccountTypeProperty, PurchaseLineType.SV)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' The return and back-order quantities are copied from the source line before the base
        ''' copy runs.
        ''' </summary>
        Private Sub Child_Create(source As IPurchaseTransactionLine)
            LoadProperty(_AccountTypeProperty, PurchaseLineType.SV)
            LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
            LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)
            MyBase.Child_Create(source)
        End Sub

#End Region

#Region " Fetch "

        ''' <summary>
        ''' ServiceRequestId maps to Account and ProductId maps to Account2.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, accountType As PurchaseLineType, currencyDetails As CurrencyDetailInfo)
            Dim sdr = edr
            LoadProperty(_AccountProperty, sdr.GetInteger("ServiceRequestId"))
            LoadProperty(_Account2Property, sdr.GetInteger("ProductId"))
            LoadProperty(_ChargeProperty, sdr.GetDecimal("Charge"))
            LoadProperty(_PricingMethodProperty, sdr.GetEnum(Of PricingMethod)("PricingMethodId"))
            LoadProperty(_UnitOfMeasureProperty, sdr.GetInteger("UnitOfMeasureId"))
            OnFetch(edr, accountType, currencyDetails)
            ' Tracking is loaded last, after OnFetch, so that it receives a fully loaded line.
            LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))
        End Sub

#End Region

#Region " Insert "

        Private Sub Child_Insert(parent As PurchaseReturn, isPosted As Boolean)
            OnInsertUpdate(parent, isPosted)
        End Sub

#End Region

#Region " Update "

        ''' <summary>
        ''' Insert and update share OnInsertUpdate. Delete ignores isPosted and passes only the
        ''' parent.
        ''' </summary>
        Private Sub Child_Update(parent As PurchaseReturn, isPosted As Boolean)
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_DeleteSelf(parent As PurchaseReturn, isPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

#End Region

#End Region

#Region " ITracking "

        ''' <summary>
        ''' A return has no destination location, so tracking receives Nothing here.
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
        ''' Always True; CanWriteProperty uses this to decide whether the product needs tracking.
        ''' </summary>
        Private ReadOnly Property StockIn As Boolean Implements ITrackingTransactionLine.StockIn
            Get
                Return True
            End Get
        End Property

        Private ReadOnly Property SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' An empty source document type maps to Journal. Otherwise the text is converted with
        ''' ToFieldName and parsed as a TransactionType, and Enum.Parse throws if no member matches.
        ''' </summary>
        Private ReadOnly Property ITrackingTransactionLine_SourceDocumentType As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
            Get
                If String.IsNullOrEmpty(Me.SourceDocumentType) Then
                    Return TransactionType.Journal
                Else
                    Return DirectCast([Enum].Parse(GetType(TransactionType), Me.SourceDocumentType.ToFieldName), TransactionType)
                End If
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

        ''' <summary>
        ''' Returns 0 when no supplier details are available.
        ''' </summary>
        Private ReadOnly Property SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
            Get
                If SupplierDetails IsNot Nothing Then
                    Return SupplierDetails.Id
                Else
                    Return 0
                End If
            End Get
        End Property

        Private ReadOnly Property JobId As Integer Implements ITrackingTransactionLine.JobId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property ServiceItemId As Integer Implements ITrackingTransactionLine.ServiceItemId
            Get
                ' Follows the cached service request details to their service item, so it depends
                ' on a valid Account.
                Return ServiceRequestDetails.ServiceItem.Id
            End Get
        End Property

        Private ReadOnly Property ServiceRequestId As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return Account
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionDate As DateTime Implements ITrackingTransactionLine.TransactionDate
            Get
                Return Me.TransactionDate
            End Get
        End Property

        ''' <summary>
        ''' Unit cost excluding tax. Example: base total 110 and base tax 10 over a base return
        ''' quantity of 4 give 25.
        ''' </summary>
        Private ReadOnly Property TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                Return (BaseTotal - BaseTax).SafeDivide(BaseQuantityReturn)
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
                ' A line not yet attached to a list has no transaction number, so an empty string
                ' is returned.
                If Parent Is Nothing Then Return String.Empty
                Return CType(Parent, IPurchaseTransactionLineList).RootParent.TransactionNumber
            End Get
        End Property

        Private ReadOnly Property UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                Return ProductDetails.DoesTrackingNeedUpdating()
            End Get
        End Property

        <DefaultValue(False)>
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

        ''' <summary>
        ''' Tracking always receives a positive quantity: a base quantity of -5 is reported as 5.
        ''' </summary>
        Private ReadOnly Property ITrackingTransactionLine_Quantity As Decimal Implements ITrackingTransactionLine.Quantity
            Get
                Return Math.Abs(BaseQuantity)
            End Get
        End Property

        Private ReadOnly Property ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property LocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(-2)
            End Get
        End Property

        ''' <summary>
        ''' Fixed as PurchaseReturn. OnBeforeInsertUpdate uses it to clear old tracking details.
        ''' </summary>
        Public ReadOnly Property TransactionType As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                Return TransactionType.PurchaseReturn
            End Get
        End Property

#End Region

#Region " Transaction Helpers "

        ''' <summary>
        ''' The tracking object is rebuilt from the target only while rules are running on fetch or
        ''' update. BypassPropertyChecks lets the assignment through even when CanWriteProperty
        ''' would refuse Tracking.
        ''' </summary>
        Public Sub UpdateTrackingDetails(target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails

            If RuleState = ValidationRuleState.OnFetch OrElse RuleState = ValidationRuleState.OnUpdate Then
                Using BypassPropertyChecks
                    Tracking = TransactionLineTracking.GetObject(target)
                End Using
            End If

        End Sub

#End Region

    End Class

End Namespace
