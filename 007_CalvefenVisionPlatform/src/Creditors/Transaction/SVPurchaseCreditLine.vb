' A purchase credit line whose primary account is a service request and whose secondary account is
' a product. It reads service request, product and unit-of-measure details from the detail cache
' to work out unit factors, volume, weight and which properties may be edited. It also acts as a
' tracking transaction line, so serial or lot tracking can be attached and kept pointing back at
' this line. Lines are built through the factory methods, which set the SV account type, and
' fetched lines load their tracking last. Processing works out average unit cost and charge,
' writes the historical quantity returned back through a stored procedure, and then updates
' quantities on the source order line.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.DetailInfoCache
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Creditors.Transaction
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Service.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Creditors.Transaction

  <Serializable()>
  Public NotInheritable Class SVPurchaseCreditLine

    Inherits PurchaseCreditLine
    Implements IServiceRequestDetail
    Implements IProductDetail
    Implements ITrackingTransactionLine

#Region "Declarations"
    ''' <summary>
    ''' Average unit cost per historical unit, set only by DoProcess through LoadProperty; there is
    ''' no setter.
    ''' </summary>
    Protected Shared ReadOnly _AverageUnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SVPurchaseCreditLine), New PropertyInfo(Of Decimal)("AverageUnitCost"))
    ''' <summary>
    ''' Average unit charge, set with the cost in DoProcess and worked out the same way.
    ''' </summary>
    Protected Shared ReadOnly _AverageUnitChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(GetType(SVPurchaseCreditLine), New PropertyInfo(Of Decimal)("AverageUnitCharge"))
    ''' <summary>
    ''' The tracking child; it is loaded after fetch, exposed through Tracking, and kept linked back
    ''' to this line by PropertyHasChanged.
    ''' </summary>
    Private Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(GetType(SVPurchaseCreditLine), New PropertyInfo(Of TransactionLineTracking)("Tracking"))
#End Region

#Region " Business Methods "

#Region "Public Properties (getters)"

    ''' <summary>
    ''' Gets Service Request Details
    ''' </summary>
    Public ReadOnly Property ServiceRequestDetails As ServiceRequestDetailInfo Implements IServiceRequestDetail.ServiceRequestDetails
      Get
        ' Each read goes to the cache keyed by Account, the service request id loaded from
        ' ServiceRequestId on fetch.
        Return GetCache().GetObject(Of ServiceRequestDetailInfo)(Me.Account)
      End Get
    End Property

    Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
      Get
        ' Each read goes to the cache keyed by Account2, the product id; the members below read
        ' fields from this result without a Nothing check.
        Return GetCache().GetObject(Of ProductDetailInfo)(Me.Account2)
      End Get
    End Property

    ''' <summary>
    ''' Gets Unit Of Messure Details
    ''' </summary>
    Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
      Get
        Return GetCache().GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
      End Get
    End Property

    ''' <summary>
    ''' Gets the Unit of Measure factor for the selected product and unit of measure
    ''' </summary>
    Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
      Get
        ' The factor is looked up in the selected product's own unit-of-measure list, so changing
        ' either the product or the unit can change it.
        Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
      End Get
    End Property

    ''' <summary>
    ''' Gets total volume of the base quantity
    ''' </summary>
    Public Overrides ReadOnly Property TotalVolume As Volume
      Get
        ' With product volume, the total scales by base quantity, e.g. BaseQuantity 12 and volume
        ' 0.5 give 6 in the product's measure; without it the base calculation is used.
        If ProductDetails.Volume Is Nothing Then
          Return MyBase.TotalVolume
        Else
          Return New Volume With {.Value = (Me.BaseQuantity * ProductDetails.Volume.Value),
                                  .Measure = ProductDetails.Volume.Measure}
        End If
      End Get
    End Property

    ''' <summary>
    ''' Gets total weight of the base quantity
    ''' </summary>
    Public Overrides ReadOnly Property TotalWeight As Mass
      Get
        ' Same pattern as volume: BaseQuantity 4 with product mass 2.5 gives 10 in the product's
        ' mass measure, otherwise the base weight.
        If ProductDetails.Mass Is Nothing Then
          Return MyBase.TotalWeight
        Else
          Return New Mass With {.Value = (Me.BaseQuantity * ProductDetails.Mass.Value),
                                .Measure = ProductDetails.Mass.Measure}
        End If
      End Get
    End Property


    Public Overrides ReadOnly Property ExtendedDescription() As String
      Get
        ' The description comes from the product, not from anything stored on the line.
        Return ProductDetails.ExtendedDescription
      End Get
    End Property

    Public ReadOnly Property AverageUnitCost As Decimal
      Get
        Return ReadProperty(_AverageUnitCostProperty)
      End Get
    End Property

    Public ReadOnly Property AverageUnitCharge As Decimal
      Get
        Return ReadProperty(_AverageUnitChargeProperty)
      End Get
    End Property

#End Region

#Region " Validation Rules "

    Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
      Get
        ' Negative lines are refused for assembly, serial-tracked or lot-tracked products and
        ' allowed for every other product.
        Return Not (ProductDetails.IsAssembly OrElse ProductDetails.IsSerialTracked OrElse ProductDetails.IsLotTracked)
      End Get
    End Property

#End Region

#Region "Behaviours"

    ''' <summary>
    ''' Runs base processing first, then sets HistoricalQuantityReturned and the two averages before
    ''' persisting and updating the source order quantities.
    ''' </summary>
    Public Overrides Sub DoProcess()
      MyBase.DoProcess()

      ' With nothing credited or no source order, the line's own figures are used; e.g. Charge 10
      ' and QuantityCredit 3 give a unit charge of 3.3333, rounded to four places away from zero.
      If QuantityCredit = Decimal.Zero OrElse SourceOrderId = 0 Then
        LoadProperty(_HistoricalQuantityReturnedProperty, QuantityReturn)
        LoadProperty(_AverageUnitCostProperty, BaseUnitCostExclusive)
        LoadProperty(_AverageUnitChargeProperty, Decimal.Round(Charge.SafeDivide(QuantityCredit), 4, MidpointRounding.AwayFromZero))
      ElseIf QuantityCredit <> Decimal.Zero Then
        Dim averageUnitCost As Decimal = Nothing
        Dim historicalQuantity As Decimal = Nothing
        Dim averageUnitCharge As System.Nullable(Of Decimal) = 0
        ' Queries the table-valued function for the source order line; afterwards the three locals
        ' are treated as totals over the historical quantity.
        TransactionHelper.GetCost(String.Format("SELECT * FROM {0}(@SourceOrderLineId)", "[cr].[getPurchaseReturnCreditUnitCost]"),
                                SourceOrderLineId,
                                QuantityCredit,
                                averageUnitCost,
                                historicalQuantity,
                                averageUnitCharge)
        LoadProperty(_HistoricalQuantityReturnedProperty, historicalQuantity)
        ' Totals become per-unit values, e.g. total cost 50 over historical quantity 4 gives 12.5.
        LoadProperty(_AverageUnitCostProperty, averageUnitCost.SafeDivide(historicalQuantity))
        LoadProperty(_AverageUnitChargeProperty, averageUnitCharge.Value.SafeDivide(historicalQuantity))
      End If

      ' Must follow both branches, because the stored procedure writes the
      ' HistoricalQuantityReturned value just loaded above.
      UpdateDatabaseAfterProcess()
      ' Applies QuantityCredit to the source order line's purchase credit quantity; the other two
      ' quantities are passed as zero.
      TransactionHelper.UpdateTransactionQuantities(TransactionType.PurchaseCredit, SourceOrderLineId, QuantityCredit, 0, 0, TransactionType.Journal)
    End Sub

    ''' <summary>
    ''' Writes this line's HistoricalQuantityReturned against its Id, with both stock values written
    ''' as zero; the Using blocks dispose the command and connection even if execution throws.
    ''' </summary>
    Protected Sub UpdateDatabaseAfterProcess()
      'Update the historical quantity returned field
      Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = connection.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[cr].[updatePurchaseCreditLine]"
          With cmd
            .Parameters.AddWithValue("@PurchaseCreditLineId", Me.Id)
            .Parameters.AddWithValue("@QuantityReturned", Me.HistoricalQuantityReturned)
            .Parameters.AddWithValue("@StockValue", 0D)
            .Parameters.AddWithValue("@ForeignStockValue", 0D)
            .Parameters.AddWithValue("@ApplicationKey", "<application-key>")
            .ExecuteNonQuery()
          End With
        End Using
      End Using
    End Sub

    ''' <summary>
    ''' Edits made inside the tracking child are raised as a Tracking change, so rules on Tracking
    ''' and its dependent QuantityReturn run again.
    ''' </summary>
    Protected Overrides Sub OnChildChanged(ByVal e As Csla.Core.ChildChangedEventArgs)
      MyBase.OnChildChanged(e)
      If TypeOf e.ChildObject Is TransactionLineTracking Then
        PropertyHasChanged(_TrackingProperty.Name)
      End If
    End Sub

    Protected Overrides Sub PropertyHasChanged(ByVal propertyName As String)
      MyBase.PropertyHasChanged(propertyName)
      ' Whenever Tracking is set or changes, the tracking object is pointed back at this line; a
      ' Nothing tracking is skipped.
      If propertyName.Equals(_TrackingProperty.Name) Then
        If Me.Tracking IsNot Nothing Then
          Me.Tracking.TrackingTransactionLine = Me
        End If
      End If
    End Sub

    ''' <summary>
    ''' On a posted save, the tracking is marked dirty under BypassPropertyChecks so it is saved
    ''' with the line without running property checks.
    ''' </summary>
    Protected Overrides Sub OnBeforeInsertUpdate(ByVal IsPosted As Boolean)
      MyBase.OnBeforeInsertUpdate(IsPosted)
      If IsPosted Then
        Using BypassPropertyChecks
          If Me.Tracking IsNot Nothing Then
            Me.Tracking.MarkAsDirty()
          End If
        End Using
      End If

      ' Runs on every save, posted or not, clearing earlier tracking details keyed by
      ' PurchaseCredit and this line's Id.
      DeleteOldTrackingDetails(Me.TransactionType, CType(Me, ITrackingTransactionLine).TransactionLineId)
    End Sub

#End Region

#End Region

#Region "Props and Methods overrides"

    ''' <summary>
    ''' Checks run in order: Location is never writable, Charge and the product always are, and the
    ''' unit is writable only while the line is unused.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName.Equals(_LocationProperty.Name) Then
        Return False
      ElseIf propertyName.Equals(_ChargeProperty.Name) Then
        Return True
      ElseIf propertyName.Equals(_Account2Property.Name) _
      OrElse (propertyName.Equals(_UnitOfMeasureProperty.Name) AndAlso Not LineUsed) Then
        Return True
      ElseIf propertyName.Equals(_TrackingProperty.Name) Then
        ' Tracking is writable only when the product needs tracking for stock in; StockIn is
        ' always True on this line.
        Return ProductDetails.IsTrackingRequired(CType(Me, ITrackingTransactionLine).StockIn)
      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If
    End Function

#End Region

#Region "Validation Rules"

    ''' <summary>
    ''' CSLA runs rules for a property in ascending priority, so Account2Required at -1 runs before
    ''' product validation at 0 and 1, and cost and charge updates at 2 follow.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ValidationRules.AddRule(AddressOf ValidateServiceRequest, _AccountProperty, 0)
      ValidationRules.AddRule(AddressOf UpdateServiceRequestRelatedProperties, _AccountProperty, 2)

      ValidationRules.AddRule(AddressOf ValidPurchaseProduct, _Account2Property, 0)
      ValidationRules.AddRule(AddressOf ValidServiceProduct, _Account2Property, 1)

      ValidationRules.AddRule(AddressOf CheckStopPurchaseOrder, _QuantityBackOrderProperty, 5)

      ' UpdateCharge is registered on five properties, so the charge is worked out again when
      ' quantity, product, service request, unit or the charge itself changes.
      ValidationRules.AddRule(AddressOf UpdateCharge, _QuantityCreditProperty, 2)
      ValidationRules.AddRule(AddressOf UpdateCharge, _Account2Property, 2)
      ValidationRules.AddRule(AddressOf UpdateCharge, _AccountProperty, 2)
      ValidationRules.AddRule(AddressOf UpdateCharge, _UnitOfMeasureProperty, 2)
      ValidationRules.AddRule(AddressOf UpdateCharge, _ChargeProperty, 2)
      ValidationRules.AddRule(AddressOf Account2Required, _Account2Property, -1)
      ValidationRules.AddRule(AddressOf UpdateProductRelatedProperties, _Account2Property, 1)
      ValidationRules.AddRule(AddressOf UpdateProductCostProperties, _Account2Property, 2)

      ValidationRules.AddRule(AddressOf UpdateProductCostProperties, _QuantityOrderProperty, 1)
      ValidationRules.AddRule(AddressOf UpdateProductCostProperties, _UnitOfMeasureProperty, 2)

      ValidationRules.AddRule(AddressOf ValidateUOM, _UnitOfMeasureProperty)
      ValidationRules.AddRule(AddressOf ValidateSupplierOrderQuantity, _QuantityBackOrderProperty, 1)

      ' Changing the product also re-runs the rules on quantity returned, unit of measure and
      ' quantity ordered.
      ValidationRules.AddDependentProperty(_Account2Property, _QuantityReturnProperty)
      ValidationRules.AddDependentProperty(_Account2Property, _UnitOfMeasureProperty)
      ValidationRules.AddDependentProperty(_Account2Property, _QuantityOrderProperty)

      ' Tracking rules depend on product, location, quantity returned and tracking, and a tracking
      ' change re-validates quantity returned.
      ValidationRules.AddTrackingRules(Of SVPurchaseCreditLine)(_Account2Property, _LocationProperty, _QuantityReturnProperty, _TrackingProperty)
      ValidationRules.AddDependentProperty(_TrackingProperty, _QuantityReturnProperty)
    End Sub

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Protected so that instances come only through the factory methods and the DataPortal.
    ''' </summary>
    Protected Sub New()

    End Sub
#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Factory method. Loads a <see cref="SVPurchaseCreditLine" /> object, based on <see cref="ExtendedSafeDataReader" />.
    ''' </summary>
    ''' <param name="edr">The <see cref="ExtendedSafeDataReader" />.</param>
    ''' <returns>A reference to the fetched <see cref="SVPurchaseCreditLine" /> object.</returns>
    Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SVPurchaseCreditLine
      ' Passes the SV line type and currency through to Child_Fetch with the reader.
      Return DataPortal.FetchChild(Of SVPurchaseCreditLine)(edr, PurchaseLineType.SV, currencyDetails)
    End Function

    ''' <summary>
    ''' Factory method. Creates a new <see cref="SVPurchaseCreditLine" /> object.
    ''' </summary>
    ''' <returns>A reference to the created <see cref="SVPurchaseCreditLine" /> object.</returns>
    Protected Friend Shared Function NewObject() As SVPurchaseCreditLine
      ' Leads to the parameterless Child_Create, which sets the SV account type.
      Return DataPortal.CreateChild(Of SVPurchaseCreditLine)()
    End Function

    ''' <summary>
    ''' Factory method. Creates a new <see cref="SVPurchaseCreditLine" /> object and populates it with the contents of the supplied <see cref="IPurchaseTransactionLine"/>.
    ''' </summary>
    ''' <param name="source">A reference to the source <see cref="IPurchaseTransactionLine" /> object.</param>
    ''' <returns>A reference to the created <see cref="SVPurchaseCreditLine" /> object.</returns>
    Protected Friend Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As SVPurchaseCreditLine
      ' Leads to the Child_Create overload that copies quantities from the source before base
      ' creation.
      Return DataPortal.CreateChild(Of SVPurchaseCreditLine)(source)
    End Function

#End Region

#Region "Data Access"

    Private Sub Child_Create()
      ' The account type is set before base creation so the base class sees an SV line.
      LoadProperty(_AccountTypeProperty, PurchaseLineType.SV)
      MyBase.Child_Create()
    End Sub

    Private Sub Child_Create(ByVal source As IPurchaseTransactionLine)
      LoadProperty(_AccountTypeProperty, PurchaseLineType.SV)
      ' The three quantities are copied here; the base Child_Create then copies the rest of the
      ' source.
      LoadProperty(_QuantityCreditProperty, source.QuantityCredit)
      LoadProperty(_QuantityReturnProperty, source.QuantityReturn)
      LoadProperty(_QuantityBackOrderProperty, source.QuantityBackOrder)
      MyBase.Child_Create(source)
    End Sub

    ''' <summary>
    ''' Loads a <see cref="SVPurchaseCreditLine" /> object, based on <see cref="ExtendedSafeDataReader" />.
    ''' </summary>
    ''' <param name="edr">The ExtendedSafeDataReader.</param>
    Private Shadows Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal accountType As PurchaseLineType, ByVal currencyDetails As CurrencyDetailInfo)
      With edr
        ' Service request and product ids fill Account and Account2, the keys used for the cache
        ' lookups above.
        LoadProperty(_AccountProperty, .GetInteger("ServiceRequestId"))
        LoadProperty(_Account2Property, .GetInteger("ProductId"))
        LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
        LoadProperty(_PricingMethodProperty, .GetEnum(Of PricingMethod)("PricingMethodId"))
        LoadProperty(_UnitOfMeasureProperty, .GetInteger("UnitOfMeasureId"))
      End With
      ' Base fetch loads the remaining columns shared with other line types.
      OnFetch(edr, accountType, currencyDetails)

      ' Tracking is loaded last, so the line handed to it already carries every fetched value.
      LoadProperty(_TrackingProperty, TransactionLineTracking.GetObject(Me))
    End Sub

    Private Sub Child_Insert(ByVal parent As PurchaseCredit, isPosted As Boolean)
      ' Insert and update share OnInsertUpdate, which leads to OnBeforeInsertUpdate above.
      OnInsertUpdate(parent, isPosted)
    End Sub

    Private Sub Child_Update(ByVal parent As PurchaseCredit, isPosted As Boolean)
      OnInsertUpdate(parent, isPosted)
    End Sub

    Private Sub Child_DeleteSelf(ByVal parent As PurchaseCredit, isPosted As Boolean)
      ' Deletion ignores isPosted and passes only the parent.
      OnDeleteSelf(parent)
    End Sub

#End Region

#Region "ITransactionLine Members"

    Private ReadOnly Property ITrackingTransactionLine_DestinationLocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.DestinationLocationDetails
      Get
        ' A credit line gives no destination location.
        Return Nothing
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_TransactionParent As ITransaction Implements ITrackingTransactionLine.TransactionParent
      Get
        Return Me.RootParent
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_StockIn As Boolean Implements ITrackingTransactionLine.StockIn
      Get
        ' Stock is always treated as coming in; CanWriteProperty relies on this when asking
        ' whether tracking is required.
        Return True
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_SourceDocumentLineId As Integer Implements ITrackingTransactionLine.SourceDocumentLineId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_SourceDocumentType As TransactionType Implements ITrackingTransactionLine.SourceDocumentType
      Get
        ' An empty source type maps to Journal; otherwise the field-name form is parsed, and
        ' Enum.Parse throws if no TransactionType member matches.
        If String.IsNullOrEmpty(Me.SourceDocumentType) Then Return TransactionType.Journal
        Return CType([Enum].Parse(GetType(TransactionType), Me.SourceDocumentType.ToFieldName), TransactionType)
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_RuleState As ValidationRuleState Implements ITrackingTransactionLine.RuleState
      Get
        Return Me.RuleState
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_CustomerId As Integer Implements ITrackingTransactionLine.CustomerId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_SupplierId As Integer Implements ITrackingTransactionLine.SupplierId
      Get
        ' Gives 0 when no supplier details are present.
        If Me.SupplierDetails IsNot Nothing Then Return SupplierDetails.Id
        Return 0
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_JobId As Integer Implements ITrackingTransactionLine.JobId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_ServiceItemId As Integer Implements ITrackingTransactionLine.ServiceItemId
      Get
        ' Reads the service item through the cached service request details for Account.
        Return Me.ServiceRequestDetails.ServiceItem.Id
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_ServiceRequestId As Integer Implements ITrackingTransactionLine.ServiceRequestId
      Get
        Return Me.Account
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_TransactionDate As Date Implements ITrackingTransactionLine.TransactionDate
      Get
        Return Me.TransactionDate
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_TrackedUnitCost As Decimal Implements ITrackingTransactionLine.TrackedUnitCost
      Get
        ' Unit cost is divided by the unit factor, e.g. 24 with factor 12 gives 2 per base unit.
        Return Me.BaseUnitCostExclusive.SafeDivide(Me.UnitOfMeasureFactor)
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_TransactionLineId As Integer Implements ITrackingTransactionLine.TransactionLineId
      Get
        Return Me.Id
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_WriteTrackingOnProcess As Boolean Implements ITrackingTransactionLine.WriteTrackingOnProcess
      Get
        Return False
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_TransactionNumber As String Implements ITrackingTransactionLine.TransactionNumber
      Get
        ' A line not yet in a list has no transaction number; otherwise the root parent's number
        ' is read through the list.
        If Me.Parent Is Nothing Then
          Return String.Empty
        Else
          Return CType(Me.Parent, IPurchaseTransactionLineList).RootParent().TransactionNumber
        End If
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_UpdateTracking As Boolean Implements ITrackingTransactionLine.UpdateTracking
      Get
        ' Whether tracking needs updating is decided entirely by the product details.
        Return ProductDetails.DoesTrackingNeedUpdating()
      End Get
    End Property

    ''' <summary>
    ''' An auto-implemented flag that the tracking logic can set, starting at False.
    ''' </summary>
    <DefaultValue(False)>
    Private Property TrackingIsChanging As Boolean Implements ITrackingTransactionLine.TrackingIsChanging

    Private ReadOnly Property ITrackingTransactionLine_IncludedInStocktake As Boolean Implements ITrackingTransactionLine.IncludedInStocktake
      Get
        Return False
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_IncludedInStockTransfer As Boolean Implements ITrackingTransactionLine.IncludedInStockTransfer
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Gets the QuantityReturn multiplied by the factor according to the selected unit of measure
    ''' </summary>
    Private ReadOnly Property ITrackingTransactionLine_Quantity As Decimal Implements ITrackingTransactionLine.Quantity
      Get
        ' Quantity returned is scaled by the unit factor, rounded to four places and made
        ' positive, e.g. -2.5 with factor 12 gives 30.
        Return Math.Abs(Decimal.Round(QuantityReturn * UnitOfMeasureFactor, 4, MidpointRounding.AwayFromZero))
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_ChildLineId As Integer Implements ITrackingTransactionLine.ChildLineId
      Get
        Return 0
      End Get
    End Property

    Private ReadOnly Property ITrackingTransactionLine_LocationDetails As LocationDetailInfo Implements ITrackingTransactionLine.LocationDetails
      Get
        ' Always returns the cached location with id -2, whatever the line's own Location, which
        ' CanWriteProperty keeps read-only.
        Return GetCache().GetObject(Of LocationDetailInfo)(-2)
      End Get
    End Property

#End Region

#Region "Tracking"

    ''' <summary>
    ''' Shadows the base Tracking; setting it goes through SetProperty, so PropertyHasChanged links
    ''' the new tracking back to this line.
    ''' </summary>
    Public Shadows Property Tracking As TransactionLineTracking Implements ITrackingTransactionLine.Tracking
      Get
        Return GetProperty(_TrackingProperty)
      End Get
      Set(value As TransactionLineTracking)
        SetProperty(_TrackingProperty, value)
      End Set
    End Property

    Public Shadows ReadOnly Property TransactionType As TransactionType Implements ITrackingTransactionLine.TransactionType
      Get
        ' Always PurchaseCredit, which is also the key used to delete old tracking details on
        ' save.
        Return TransactionType.PurchaseCredit
      End Get
    End Property

    Public Sub UpdateTrackingDetails(ByVal target As ITrackingTransactionLine) Implements ITrackingTransactionLine.UpdateTrackingDetails
      ' The tracking is replaced only while the line is being fetched or reacting to a property
      ' change; in any other rule state the call does nothing.
      If Me.RuleState = ValidationRuleState.OnFetch OrElse Me.RuleState = ValidationRuleState.PropertyHasChanged Then
        Using BypassPropertyChecks
          Me.Tracking = TransactionLineTracking.GetObject(target)
        End Using
      End If
    End Sub

#End Region

  End Class

End Namespace
