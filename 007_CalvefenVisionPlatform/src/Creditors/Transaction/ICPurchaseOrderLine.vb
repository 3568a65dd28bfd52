' Represents a purchase order line whose account is an inventory product, stocked at a location in
' a chosen unit of measure. The product, location and unit details are fetched from a shared
' detail cache by the line's ids each time they are read. The product details then supply the unit
' factor, totals, description and the negative-line policy. Validation rules link property changes
' to shared purchase-line handlers in priority order. The data-access members stamp the line type
' as IC and pass creation, fetching and saving to the base class.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction


    <Serializable()> _
    Public NotInheritable Class ICPurchaseOrderLine
        Inherits PurchaseOrderLine
        Implements Inventory.Transaction.IProductDetail


#Region " Business Properties "

        Public ReadOnly Property ProductDetails As Inventory.ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
            Get
                ' Account holds the product id, as PopulateSuggestOrderLineData shows. Every
                ' product-based property below reads through this lookup.
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.ProductDetailInfo)(Account)
            End Get
        End Property

        Public ReadOnly Property LocationDetails As Inventory.LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.LocationDetailInfo)(Location)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails As Inventory.UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of Inventory.UnitOfMeasureDetailInfo)(UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                ' The factor comes from the product's own list of units, so the same unit id can
                ' carry a different factor for each product.
                Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                ' Negative lines are allowed only when the product is none of assembly,
                ' serial-tracked or lot-tracked. Any one of these flags forbids them.
                Return Not Me.ProductDetails.IsAssembly AndAlso _
                       Not Me.ProductDetails.IsSerialTracked AndAlso _
                       Not Me.ProductDetails.IsLotTracked
            End Get
        End Property

        Public Overrides ReadOnly Property TotalVolume() As Volume
            Get
                ' A product with no volume falls back to the base calculation.
                If Me.ProductDetails.Volume Is Nothing Then Return MyBase.TotalVolume
                ' Multiplies BaseQuantity by the per-unit volume and keeps the product's measure.
                ' For example, 12 × 0.5 gives 6.
                Return New Volume With {.Value = Me.BaseQuantity * Me.ProductDetails.Volume.Value, .Measure = Me.ProductDetails.Volume.Measure}
            End Get
        End Property

        Public Overrides ReadOnly Property TotalWeight() As Mass
            Get
                ' Uses the same pattern as TotalVolume: no product mass means the base result,
                ' otherwise BaseQuantity times the unit mass.
                If Me.ProductDetails.Mass Is Nothing Then Return MyBase.TotalWeight
                Return New Mass With {.Value = Me.BaseQuantity * Me.ProductDetails.Mass.Value, .Measure = Me.ProductDetails.Mass.Measure}
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return Me.ProductDetails.ExtendedDescription
            End Get
        End Property


#End Region

#Region " Methods "

        ''' <summary>
        ''' Fills the line from suggested-order data. The analysis code and project are taken only
        ''' when the root document's creditor defaults use them at some level. Otherwise the passed
        ''' ids are ignored and the current values stay.
        ''' </summary>
        Friend Sub PopulateSuggestOrderLineData(projectId As Integer, analysisCodeId As Integer, productId As Integer, _
                                                locationId As Integer, unitOfMeasureId As Integer, _
                                                quantityOrder As Decimal, unitCostExclusive As Decimal, Optional salesOrderLineId As Integer = 0)
            ' Account is assigned first so its change rules run before the explicit location,
            ' unit, quantity and cost below are applied.
            Me.Account = productId
            If Me.RootParent.Defaults.CR.AnalysisCodeLevel <> TransactionLevelMethod.None _
            Then Me.AnalysisCode = analysisCodeId
            If Me.RootParent.Defaults.CR.ProjectLevel <> TransactionLevelMethod.None _
            Then Me.Project = projectId
            Me.Location = locationId
            Me.UnitOfMeasure = unitOfMeasureId
            Me.QuantityOrder = quantityOrder
            ' Written only when it differs, so an equal cost does not pass through the property
            ' setter.
            If unitCostExclusive <> Me.UnitCostExclusive Then Me.UnitCostExclusive = unitCostExclusive
            Me.SourceSalesOrderLineId = salesOrderLineId
        End Sub

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            ' While the line is unused, the unit of measure stays writable whatever the base
            ' allows. Once it is used, the base decides.
            If propertyName.Equals(_UnitOfMeasureProperty.Name) AndAlso Not Me.LineUsed Then
                Return True
            End If
            Return MyBase.CanWriteProperty(propertyName)
        End Function


#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' In each property's rule set, lower priority numbers run first. On Account, related
        ''' properties (1) are updated before cost (2). On QuantityOrder, the supplier quantity
        ''' check (1) runs before the cost update (2) and the stop-purchase check (5).
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of ICPurchaseOrderLine)(AddressOf CommonRules.ValidPurchaseProduct, _AccountProperty)
            ValidationRules.AddRule(Of ICPurchaseOrderLine)(AddressOf PurchaseLine(Of PurchaseOrderLine).CheckStopPurchaseOrder, _QuantityOrderProperty, 5)
            ValidationRules.AddRule(Of ICPurchaseOrderLine)(AddressOf PurchaseLine(Of PurchaseOrderLine).UpdateProductRelatedProperties, _AccountProperty, 1)
            ValidationRules.AddRule(Of ICPurchaseOrderLine)(AddressOf PurchaseLine(Of PurchaseOrderLine).UpdateProductCostProperties, _AccountProperty, 2)
            ValidationRules.AddRule(Of ICPurchaseOrderLine)(AddressOf PurchaseLine(Of PurchaseOrderLine).UpdateProductCostProperties, _QuantityOrderProperty, 2)
            ValidationRules.AddRule(Of ICPurchaseOrderLine)(AddressOf PurchaseLine(Of PurchaseOrderLine).UpdateProductCostProperties, _UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(Of ICPurchaseOrderLine)(AddressOf PurchaseLine(Of PurchaseOrderLine).UpdateProductCostProperties, _LocationProperty, 2)
            ValidationRules.AddRule(Of ICPurchaseOrderLine)(AddressOf PurchaseLine(Of PurchaseOrderLine).ValidateLocation, _LocationProperty)
            ValidationRules.AddRule(Of ICPurchaseOrderLine)(AddressOf PurchaseLine(Of PurchaseOrderLine).ValidateUOM, _UnitOfMeasureProperty)
            ValidationRules.AddRule(Of ICPurchaseOrderLine)(AddressOf PurchaseLine(Of PurchaseOrderLine).ValidateSupplierOrderQuantity, _QuantityOrderProperty, 1)
            ' Changing the product rechecks the Location and QuantityOrder rules, since both
            ' depend on it.
            ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _QuantityOrderProperty)
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Not public, so instances come only from the factory methods through the data portal.
        ''' </summary>
        Protected Sub New()
        End Sub

        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As Common.CurrencyDetailInfo) As ICPurchaseOrderLine
            ' The IC line type and currency details travel with the reader to Child_Fetch.
            Return Csla.DataPortal.FetchChild(Of ICPurchaseOrderLine)(edr, PurchaseLineType.IC, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As ICPurchaseOrderLine
            Return Csla.DataPortal.CreateChild(Of ICPurchaseOrderLine)()
        End Function

        Protected Friend Shared Function NewObject(source As IPurchaseTransactionLine) As ICPurchaseOrderLine
            Return Csla.DataPortal.CreateChild(Of ICPurchaseOrderLine)(source)
        End Function

        Private Sub Child_Create()
            ' LoadProperty sets the type without running rules, before the base creation logic
            ' runs.
            Me.LoadProperty(_AccountTypeProperty, PurchaseLineType.IC)
            MyBase.Child_Create()
        End Sub

        Private Sub Child_Create(source As IPurchaseTransactionLine)
            Me.LoadProperty(_AccountTypeProperty, PurchaseLineType.IC)
            ' The quantity, location and unit are copied directly, without rules, before the base
            ' copies the remaining source fields.
            Me.LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            Me.LoadProperty(_LocationProperty, source.Location)
            Me.LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, accountType As PurchaseLineType, currencyDetails As Common.CurrencyDetailInfo)
            Me.OnFetch(edr, accountType, currencyDetails)
        End Sub

        Private Sub Child_Insert(parent As PurchaseOrder)
            ' Insert and update share the same save path, which needs the parent order.
            Me.OnInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(parent As PurchaseOrder)
            Me.OnInsertUpdate(parent)
        End Sub

        Private Sub Child_DeleteSelf(parent As PurchaseOrder)
            Me.OnDeleteSelf(parent)
        End Sub

#End Region

    End Class


End Namespace
