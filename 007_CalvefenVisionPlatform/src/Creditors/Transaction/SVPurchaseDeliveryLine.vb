Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Service.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Csla
Imports Calvefen.Vision.Platform.Extensions


Namespace Creditors.Transaction

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Represents a service purchase delivery line
    ''' </summary>
    ''' ----------------------------------------------------------------------------
    <Serializable()>
    Public NotInheritable Class SVPurchaseDeliveryLine
        Inherits PurchaseDeliveryLine
        Implements IServiceRequestDetail
        Implements IProductDetail
        Implements ITrackingTransactionLine

#Region " Properties "

        ''' <summary>
        ''' Backing field for the interface-only TrackingIsChanging property; no other member of
        ''' this class reads or writes it, so whatever sets it does so through
        ''' ITrackingTransactionLine.
        ''' </summary>
        Private _TrackingIsChanging As Boolean

#Region " Detail Infos "

        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public ReadOnly Property ServiceRequestDetails() As ServiceRequestDetailInfo Implements IServiceRequestDetail.ServiceRequestDetails
            Get
                ' Service request details are looked up in the shared detail cache by the line's
                ' Account value, so on this line Account holds the service request id, which
                ' Child_Fetch loads from the ServiceRequestId column.
                Return DetailInfoCache.GetCache.GetObject(Of ServiceRequestDetailInfo)(Me.Account)
            End Get
        End Property

        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                ' Account2 holds the product id, loaded from the ProductId column; most of the
                ' product-driven members below go through this lookup.
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Me.Account2)
            End Get
        End Property

        <EditorBrowsable(EditorBrowsableState.Never)> _
        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                ' The factor comes from the product's own unit-of-measure list for the line's
                ' chosen unit, so changing either Account2 or UnitOfMeasure changes it.
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property TotalVolume() As Volume
            Get
                ' Falls back to the base calculation when the product has no volume; otherwise
                ' scales the product's unit volume by BaseQuantity, e.g. BaseQuantity 4 and a
                ' volume of 0.25 give 1 in the product's measure.
                If ProductDetails.Volume Is Nothing Then
                    Return MyBase.TotalVolume
                Else
                    Return New Volume() With {.Value = BaseQuantity * ProductDetails.Volume.Value,
                                              .Measure = ProductDetails.Volume.Measure}
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property TotalWeight() As Mass
            Get
                ' Same rule as TotalVolume, using the product's mass instead of its volume.
                If ProductDetails.Mass Is Nothing Then
                    Return MyBase.TotalWeight
                Else
                    Return New Mass() With {.Value = BaseQuantity * ProductDetails.Mass.Value,
                                            .Measure = ProductDetails.Mass.Measure}
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription() As String
            Get
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                ' Negative quantities are allowed only for products that are neither assemblies
                ' nor serial-tracked nor lot-tracked.
                Return Not ProductDetails.IsAssembly AndAlso
                       Not ProductDetails.IsSerialTracked AndAlso
                       Not ProductDetails.IsLotTracked
            End Get
        End Property

#End Region

#End Region

#Region " Business Methods "

        Public Overrides Sub DoProcess()

            ' Base processing runs first; the extra steps below only happen for a non-zero
            ' delivered quantity, so a zero line is processed by the base alone.
            MyBase.DoProcess()

            If QuantityDeliver <> 0 Then

                Dim historicalQuantityInvoiced As Decimal = 0

                ' The format call builds "SELECT * FROM
                ' [cr].[getPurchaseInvoiceUnitCost](@SourceOrderLineId)" for the source order
                ' line; the invoiced quantity used next is whatever historicalQuantityInvoiced
                ' holds after this call, starting from 0.
                TransactionHelper.GetCost(String.Format("SELECT * FROM {0}(@SourceOrderLineId)", "[cr].[getPurchaseInvoiceUnitCost]"),
                                          SourceOrderLineId, QuantityDeliver, 0, historicalQuantityInvoiced, Nothing)

                ' Must be loaded before UpdateDatabaseAfterProcess, which sends
                ' HistoricalQuantityInvoiced as @QuantityInvoiced.
                LoadProperty(_HistoricalQuantityInvoicedProperty, historicalQuantityInvoiced)
                UpdateDatabaseAfterProcess()

                ' Afterwards the source purchase order line's transaction quantities are adjusted
                ' by the delivered quantity.
                TransactionHelper.UpdateTransactionQuantities(TransactionType.PurchaseDelivery, SourceOrderLineId, QuantityDeliver,
                                                              0, 0, TransactionType.Journal)

            End If

        End Sub

        Private Sub UpdateDatabaseAfterProcess()

            ' Opens a platform company connection through Csla's ConnectionManager; both Using
            ' blocks dispose the command and the manager even if the procedure throws.
            Using CompanyManager As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = CompanyManager.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[updatePurchaseDeliveryLine]"

                    With cmd.Parameters
                        .AddWithValue("@PurchaseDeliveryLineId", Id)
                        .AddWithValue("@QuantityInvoiced", HistoricalQuantityInvoiced)
                        ' The delivered quantity is sent as the invoice adjustment, and both stock
                        ' values are fixed at zero.
                        .AddWithValue("@QuantityInvoiceAdjustment", QuantityDeliver)
                        .AddWithValue("@StockValue", 0D)
                        .AddWithValue("@ForeignStockValue", 0D)
#If CONFIG <> "Debug" Then
                        ' This parameter is compiled in only when the CONFIG constant is not
                        ' "Debug".
                        .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
#End If
                    End With

                    cmd.ExecuteNonQuery()

                End Using

            End Using

        End Sub

#End Region

#Region " Import Cost "

        Friend Sub SetLandedCost(ByVal value As Decimal)
            SetProperty(_LandedChargeProperty, 0D)
            ' Landed cost is rounded to four places with midpoints away from zero, e.g. 12.34565
            ' becomes 12.3457, and landed charge is set to zero around it.
            SetProperty(_LandedCostProperty, Decimal.Round(value, 4, MidpointRounding.AwayFromZero))
            SetProperty(_LandedChargeProperty, 0D)
        End Sub

        Friend Sub SetImportCost(ByVal value As Decimal)

            ' Preconditions: only diminishing-stock products with a non-negative order quantity
            ' accept an import cost; anything else throws InvalidOperationException before the
            ' cost is touched.
            If Not ProductDetails.IsDiminishingStock Then
                Throw New InvalidOperationException(String.Format("Product code '{0}' is non diminishing and import cost cannot be set", ProductDetails.Code))
            End If

            If QuantityOrder < 0 Then
                Throw New InvalidOperationException(String.Format("Line {0} has a negative quantity and import cost cannot be set", LineNo))
            End If

            SetLandedCost(value)

        End Sub

#End Region

#Region " Tracking "

        ''' <summary>
        ''' Tracking is a Csla managed property registered under the name "Tracking"; other members
        ''' compare against _TrackingProperty.Name to recognise its changes.
        ''' </summary>
        Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(GetType(SVPurchaseDeliveryLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))
        Public Property Tracking As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
            Get
                Return GetProperty(_TrackingProperty)
            End Get
            Set(ByVal value As TransactionLineTracking)
                SetProperty(_TrackingProperty, value)
            End Set
        End Property

        Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
            MyBase.OnChildChanged(e)

            ' A change inside the tracking child is reported as a change of Tracking itself, so
            ' the PropertyHasChanged override below re-links it and the rules tied to Tracking
            ' rerun.
            If TypeOf e.ChildObject Is TransactionLineTracking Then
                PropertyHasChanged(_TrackingProperty.Name)
            End If

        End Sub

        Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)

            MyBase.PropertyHasChanged(propertyName)

            If propertyName.Equals(_TrackingProperty.Name) Then

                ' Each time Tracking is reported changed, the tracking object is given a
                ' back-reference to this line; a Nothing value is skipped.
                If Tracking IsNot Nothing Then
                    Tracking.TrackingTransactionLine = Me
                End If

            End If

        End Sub

        Protected Overrides Sub OnBeforeInsertUpdate(isPosted As Boolean)

            MyBase.OnBeforeInsertUpdate(isPosted)

            ' For posted saves the tracking child is forced dirty so it is included when the line
            ' is saved, inside BypassPropertyChecks so the write rules in CanWriteProperty do not
            ' block it.
            If isPosted Then

                Using BypassPropertyChecks

                    If Tracking IsNot Nothing Then
                        Tracking.MarkAsDirty()
                    End If

                End Using

            End If

            ' Old tracking details for this transaction type and line id are deleted on every
            ' insert or update, whether posted or not.
            DeleteOldTrackingDetails(Me.TransactionType, Me.TransactionLineId)

        End Sub

#End Region

        '*************************************************************************
        ' Security
        '*************************************************************************
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' Location is never writable on this line; Charge and Account2 always are;
            ' UnitOfMeasure is writable here only while LineUsed is false and otherwise falls
            ' through to the base; Tracking is writable only when the product requires tracking
            ' for an outbound movement, since StockIn is always False here.
            If propertyName.Equals(_LocationProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_ChargeProperty.Name) Then
                Return True
            ElseIf propertyName.Equals(_Account2Property.Name) OrElse
                      (propertyName.Equals(_UnitOfMeasureProperty.Name) AndAlso
                      Not LineUsed) Then
                Return True
            ElseIf propertyName.Equals(_TrackingProperty.Name) Then
                Return ProductDetails.IsTrackingRequired(DirectCast(Me, ITrackingTransactionLine).StockIn)
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Service request rules: ValidateServiceRequest runs before
            ' UpdateServiceRequestRelatedProperties because of their priorities, 0 and 2.
            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf ValidateServiceRequest, _AccountProperty, 0)
            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf UpdateServiceRequestRelatedProperties, _AccountProperty, 2)

            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf CommonRules.ValidPurchaseProduct, _Account2Property, 0)
            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf CommonRules.ValidServiceProduct, _Account2Property, 1)

            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf CheckStopPurchaseOrder, _QuantityOrderProperty, 5)

            ' UpdateCharge reruns whenever the delivered quantity, product, service request, unit
            ' or the charge itself changes.
            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf UpdateCharge, _QuantityDeliverProperty, 2)
            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf UpdateCharge, _Account2Property, 2)
            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf UpdateCharge, _AccountProperty, 2)
            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf UpdateCharge, _UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf UpdateCharge, _ChargeProperty, 2)

            ' Rules on the same property run in priority order, so for Account2 Account2Required
            ' (-1) runs first, then ValidPurchaseProduct (0), then ValidServiceProduct and
            ' UpdateProductRelatedProperties (1), then UpdateCharge and
            ' UpdateProductCostProperties (2).
            ValidationRules.AddRule(Of IPurchaseTransactionLine)(AddressOf Account2Required, _Account2Property, -1)
            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf UpdateProductRelatedProperties, _Account2Property, 1)
            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf UpdateProductCostProperties, _Account2Property, 2)
            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf UpdateProductCostProperties, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf UpdateProductCostProperties, _UnitOfMeasureProperty, 2)

            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)
            ValidationRules.AddRule(Of SVPurchaseDeliveryLine)(AddressOf ValidateSupplierOrderQuantity, _QuantityOrderProperty, 1)

            ' Changing the product rechecks the rules on delivered quantity, unit and ordered
            ' quantity, as those rules depend on product details.
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityDeliverProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _UnitOfMeasureProperty)
            ValidationRules.AddDependentProperty(_Account2Property, _QuantityOrderProperty)

            ' Tracking rules are wired to product, location, delivered quantity and tracking; the
            ' dependency that follows reruns QuantityDeliver's rules whenever Tracking changes.
            ValidationRules.AddTrackingRules(Of SVPurchaseDeliveryLine)(_Account2Property, _LocationProperty, _QuantityDeliverProperty, _TrackingProperty)
            ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityDeliverProperty)
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Protected constructor: instances come from the factory methods below through the data
        ''' portal.
        ''' </summary>
        Protected Sub New()
            ' prevent direct creation
        End Sub

        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SVPurchaseDeliveryLine
            ' Passes PurchaseLineType.SV as accountType, so Child_Fetch and OnFetch both receive
            ' it.
            Return DataPortal.FetchChild(Of SVPurchaseDeliveryLine)(edr, PurchaseLineType.SV, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As SVPurchaseDeliveryLine
            Return DataPortal.CreateChild(Of SVPurchaseDeliveryLine)()
        End Function

        Protected Friend Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As SVPurchaseDeliveryLine
            Return DataPortal.CreateChild(Of SVPurchaseDeliveryLine)(source)
        End Function

        Private Sub Child_Create()
            ' The line type is set before base creation runs, so it is already in place for the
            ' base logic.
            LoadProperty(_AccountTypeProperty, PurchaseLineType.SV)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(ByVal source As IPurchaseTransactionLine)
            LoadProperty(_AccountTypeProperty, PurchaseLineType.SV)
            ' Only the delivered and ordered quantities are copied from the source here;
            ' everything else is left to the base overload.
            LoadProperty(_QuantityDeliverProperty, source.QuantityDeliver)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal accountType As PurchaseLineType,
                                ByVal currencyDetails As CurrencyDetailInfo)

            With edr
                ' Column mapping: ServiceRequestId fills Account and ProductId fills Account2.
                LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
                LoadProperty(_Account2Property, .GetInteger("ProductId"))
                LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
                LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
            End With

            OnFetch(edr, accountType, currencyDetails)

            ' Tracking is loaded last, once the columns and OnFetch have populated the line, since
            ' TransactionLineTracking.GetObject receives the line itself.
            LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))

        End Sub

        Private Sub Child_Insert(ByVal parent As PurchaseDelivery, ByVal isPosted As Boolean)
            ' Insert and update follow the same path, with the parent delivery and the posted
            ' flag.
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_Update(ByVal parent As PurchaseDelivery, ByVal isPosted As Boolean)
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_DeleteSelf(ByVal parent As PurchaseDelivery, ByVal isPosted As Boolean)
            ' isPosted is not passed on; deletion is given only the parent.
            OnDeleteSelf(parent)
        End Sub

#End Region

#Region " ITrackingTransactionLine "

#Region " Private Properties "

        ''' <summary>
        ''' Members in this region are private explicit implementations, reachable only through
        ''' ITrackingTransactionLine; several return fixed values: no destination location, no
        ''' customer, job, child line or source line, and never in a stocktake or stock transfer.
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

        Private ReadOnly Property StockIn As Boolean Implements ITrackingTransactionLine.StockIn
            Get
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
                ' An empty or Nothing SourceDocumentType maps to Journal; otherwise the
                ' ToFieldName result must be a TransactionType member name, since Enum.Parse
                ' throws when it is not.
                If String.IsNullOrEmpty(SourceDocumentType) Then
                    Return TransactionType.Journal
                Else
                    Return CType([Enum].Parse(GetType(TransactionType), SourceDocumentType.ToFieldName), TransactionType)
                End If
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_RuleState As Validation.ValidationRuleState Implements ITrackingTransactionLine.RuleState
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
                ' Reports 0 when no supplier details are available.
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
                ' Follows the service request cached under Account to its service item.
                Return ServiceRequestDetails.ServiceItem.Id
            End Get
        End Property

        Private ReadOnly Property ServiceRequestId As Integer Implements ITrackingTransactionLine.ServiceRequestId
            Get
                Return Account
            End Get
        End Property

        Private ReadOnly Property ITrackingTransactionLine_TransactionDate As Date Implements ITrackingTransactionLine.TransactionDate
            Get
                Return Me.TransactionDate
            End Get
        End Property

        Private ReadOnly Property TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
            Get
                ' Unit cost excludes tax and uses the delivered base quantity: BaseTotal 110,
                ' BaseTax 10 and BaseQuantityDeliver 4 give 25; the division goes through
                ' SafeDivide.
                Return (BaseTotal - BaseTax).SafeDivide(BaseQuantityDeliver)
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
                ' A line that is not yet in a list has no transaction number; otherwise the number
                ' is read from the list's root document.
                If Me.Parent Is Nothing Then
                    Return String.Empty
                Else
                    Return DirectCast(Me.Parent, IPurchaseTransactionLineList).RootParent.TransactionNumber
                End If
            End Get
        End Property

        Private ReadOnly Property UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
            Get
                ' Whether tracking needs updating is decided by the product, not by the line.
                Return ProductDetails.DoesTrackingNeedUpdating
            End Get
        End Property

        <DefaultValue(False)>
        Private Property TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging
            Get
                Return _TrackingIsChanging
            End Get
            Set(ByVal value As Boolean)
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
                ' Tracking always receives a non-negative quantity: a BaseQuantity of -3 is
                ' reported as 3.
                Return Math.Abs(BaseQuantity)
            End Get
        End Property

        Private ReadOnly Property ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
            Get
                Return 0
            End Get
        End Property

#End Region

        Private ReadOnly Property LocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
            Get
                ' The location is always the cached entry for the fixed id -2, not the line's
                ' Location property.
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(-2)
            End Get
        End Property

        Public ReadOnly Property TransactionType As TransactionType Implements ITrackingTransactionLine.TransactionType
            Get
                ' Fixed at PurchaseDelivery; OnBeforeInsertUpdate passes it to pick which old
                ' tracking details to delete.
                Return Enumerations.TransactionType.PurchaseDelivery
            End Get
        End Property

        Public Sub UpdateTrackingDetails(ByVal target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails

            ' Replaces Tracking with one built from target only while rules are in the fetch or
            ' update state; in any other state the call does nothing.
            If RuleState = ValidationRuleState.OnFetch OrElse
               RuleState = ValidationRuleState.OnUpdate Then

                Using BypassPropertyChecks
                    ' BypassPropertyChecks lets this assignment through even when CanWriteProperty
                    ' would refuse Tracking.
                    Tracking = TransactionLineTracking.GetObject(target)
                End Using

            End If

        End Sub

#End Region

    End Class

End Namespace
