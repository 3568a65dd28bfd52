' Two sealed kinds of purchase order line, SV and SP, each extending PurchaseOrderLine with its
' own detail lookups, write permissions and validation rules. Each line resolves its related
' records through DetailInfoCache, keyed by Account, Account2, UnitOfMeasure and, on SP lines,
' Location. AddBusinessRules first registers the base rules and then adds per-property checks and
' update rules, which CSLA runs in ascending priority order. Instances come only from the shared
' GetObject and NewObject factories, which call the DataPortal child methods; these set
' AccountType to the matching line type and then hand off to the base class. Insert, update and
' delete pass the parent PurchaseOrder to the base OnInsertUpdate and OnDeleteSelf.
Option Strict On
Option Explicit On
Option Infer Off
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Creditors.AccountRecon
Imports Calvefen.Vision.Platform.Creditors.Supplier
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Service.Transaction
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Csla.Core
Imports Csla
Namespace Creditors.Transaction

    <Serializable()> _
    Public NotInheritable Class SVPurchaseOrderLine
        Inherits PurchaseOrderLine
        Implements IServiceRequestDetail
        Implements IProductDetail

#Region " Properties "
        ''' <summary>
        ''' On an SV line, Account is the key for the service request, while Account2 is the key for
        ''' the product.
        ''' </summary>
        Public ReadOnly Property ServiceRequestDetails As ServiceRequestDetailInfo Implements IServiceRequestDetail.ServiceRequestDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ServiceRequestDetailInfo)(Me.Account)
            End Get
        End Property

        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Me.Account2)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Looks the factor up in the product's own unit-of-measure list, so it depends on Account2
        ''' being set to a product.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Scales the product's per-unit volume by BaseQuantity and keeps the product's measure.
        ''' For example, BaseQuantity 12 with a unit volume of 0.5 gives 6. If the product has no
        ''' volume, the base class total is used.
        ''' </summary>
        Public Overrides ReadOnly Property TotalVolume As Volume
            Get
                If Me.ProductDetails.Volume Is Nothing Then Return MyBase.TotalVolume
                Return New Volume With {.Value = Me.BaseQuantity * Me.ProductDetails.Volume.Value, .Measure = Me.ProductDetails.Volume.Measure}
            End Get
        End Property

        ''' <summary>
        ''' Built the same way as TotalVolume, from the product's per-unit mass, and falls back to
        ''' the base total when the product has no mass.
        ''' </summary>
        Public Overrides ReadOnly Property TotalWeight As Mass
            Get
                If Me.ProductDetails.Mass Is Nothing Then Return MyBase.TotalWeight
                Return New Mass With {.Value = Me.BaseQuantity * Me.ProductDetails.Mass.Value, .Measure = Me.ProductDetails.Mass.Measure}
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return ProductDetails.ExtendedDescription
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Negative lines are allowed only when the product is not an assembly and is neither
        ''' serial-tracked nor lot-tracked. For example, a serial-tracked product gives False.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                Return Not Me.ProductDetails.IsAssembly AndAlso Not Me.ProductDetails.IsSerialTracked AndAlso Not Me.ProductDetails.IsLotTracked
            End Get
        End Property

#Region " Authorization Rules "
        ''' <summary>
        ''' On SV lines, Location is never writable and Charge and Account2 are always writable.
        ''' UnitOfMeasure is writable only while the line is not used. Every other property is
        ''' decided by the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_LocationProperty.Name) Then
                Return False
            ElseIf propertyName.Equals(_ChargeProperty.Name) Then
                Return True
            ElseIf propertyName.Equals(_Account2Property.Name) OrElse (propertyName.Equals(_UnitOfMeasureProperty.Name) AndAlso Not Me.LineUsed) Then
                Return True
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function
#End Region

#Region " Business Rules "
        ''' <summary>
        ''' The last argument is the rule priority. On Account2, Account2Required runs at -1, then
        ''' ValidPurchaseProduct at 0, then ValidServiceProduct and UpdateProductRelatedProperties
        ''' at 1, then UpdateProductCostProperties and UpdateCharge at 2.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            'Although defined in the base class we need to call this extra validation methods
            'in the relevent child sepcific rule
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf ValidateServiceRequest, PurchaseLine(Of PurchaseOrderLine)._AccountProperty, 0) 'Validation order of "0" means this validation will be called before the simple validation methods
            ' Runs at priority 2, so it follows ValidateServiceRequest, which runs at 0 on the
            ' same property.
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf UpdateServiceRequestRelatedProperties, PurchaseLine(Of PurchaseOrderLine)._AccountProperty, 2)
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf CommonRules.ValidPurchaseProduct, PurchaseLine(Of PurchaseOrderLine)._Account2Property, 0)
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf CommonRules.ValidServiceProduct, PurchaseLine(Of PurchaseOrderLine)._Account2Property, 1)
            ' At priority 5 this is the last quantity rule. It runs after
            ' ValidateSupplierOrderQuantity and UpdateProductCostProperties at 1 and UpdateCharge
            ' at 2.
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf CheckStopPurchaseOrder, PurchaseLine(Of PurchaseOrderLine)._QuantityOrderProperty, 5)
            ' UpdateCharge is registered on quantity, product, service request, unit of measure
            ' and charge, so the charge rule runs again when any of these changes.
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf UpdateCharge, PurchaseLine(Of PurchaseOrderLine)._QuantityOrderProperty, 2)
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf UpdateCharge, PurchaseLine(Of PurchaseOrderLine)._Account2Property, 2)
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf UpdateCharge, PurchaseLine(Of PurchaseOrderLine)._AccountProperty, 2)
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf UpdateCharge, PurchaseLine(Of PurchaseOrderLine)._UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf UpdateCharge, PurchaseLine(Of PurchaseOrderLine)._ChargeProperty, 2)
            ' The rule is typed against IPurchaseTransactionLine instead of this class, so the
            ' same method can serve other line types.
            ValidationRules.AddRule(Of IPurchaseTransactionLine)(AddressOf Account2Required, PurchaseLine(Of PurchaseOrderLine)._Account2Property, -1)
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf UpdateProductRelatedProperties, PurchaseLine(Of PurchaseOrderLine)._Account2Property, 1)
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseOrderLine)._Account2Property, 2)
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseOrderLine)._QuantityOrderProperty, 1)
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseOrderLine)._UnitOfMeasureProperty, 2)
            ' No priority is given, so this runs at the default priority.
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf ValidateUOM, PurchaseLine(Of PurchaseOrderLine)._UnitOfMeasureProperty)
            ValidationRules.AddRule(Of SVPurchaseOrderLine)(AddressOf ValidateSupplierOrderQuantity, PurchaseLine(Of PurchaseOrderLine)._QuantityOrderProperty, 1)

            'Specify dependent properties
            ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseOrderLine)._Account2Property, PurchaseLine(Of PurchaseOrderLine)._LocationProperty)
            ' Checking Account2 also reruns the Location and QuantityOrder rules, so quantity
            ' checks such as the supplier order quantity see the newly chosen product.
            ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseOrderLine)._Account2Property, PurchaseLine(Of PurchaseOrderLine)._QuantityOrderProperty)
        End Sub
#End Region

#Region "Factory Methods"
        ''' <summary>
        ''' Protected, so outside code must use the shared factories, which go through DataPortal.
        ''' </summary>
        Protected Sub New()
            'require use of factory
        End Sub

        ''' <summary>
        ''' PurchaseLineType.SV is passed through DataPortal to Child_Fetch as its accountType
        ''' argument.
        ''' </summary>
        Protected Friend Shared Function GetObject(ByVal edr As Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SVPurchaseOrderLine
            Return DataPortal.FetchChild(Of SVPurchaseOrderLine)(edr, PurchaseLineType.SV, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As SVPurchaseOrderLine
            Return DataPortal.CreateChild(Of SVPurchaseOrderLine)()
        End Function

        Protected Friend Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As SVPurchaseOrderLine
            Return DataPortal.CreateChild(Of SVPurchaseOrderLine)(source)
        End Function

        ''' <summary>
        ''' LoadProperty sets AccountType without running rules or authorization, and it does so
        ''' before the base initialization runs.
        ''' </summary>
        Private Sub Child_Create()
            LoadProperty(_AccountTypeProperty, PurchaseLineType.SV)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Only QuantityOrder is copied here before the base copy; the SP version also copies
        ''' Location and UnitOfMeasure.
        ''' </summary>
        Private Sub Child_Create(ByVal source As IPurchaseTransactionLine)
            LoadProperty(_AccountTypeProperty, PurchaseLineType.SV)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            MyBase.Child_Create(source)
        End Sub

        ''' <summary>
        ''' DataPortal.FetchChild calls this with the reader, line type and currency details that
        ''' GetObject supplied.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal accountType As PurchaseLineType, ByVal currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, accountType, currencyDetails)
        End Sub

#End Region

#Region "Persistence Methods"
        ''' <summary>
        ''' Insert and update share one path, OnInsertUpdate, with the owning PurchaseOrder.
        ''' </summary>
        Private Sub Child_Insert(ByVal parent As PurchaseOrder)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(ByVal parent As PurchaseOrder)
            OnInsertUpdate(parent)
        End Sub

        ''' <summary>
        ''' Deletion is delegated to the base class along with the owning order.
        ''' </summary>
        Private Sub Child_DeleteSelf(ByVal parent As PurchaseOrder)
            OnDeleteSelf(parent)
        End Sub
#End Region

    End Class

    ''' <summary>
    ''' On an SP line, Account is the key for the structured product and Account2 the key for the
    ''' component product. Unlike the SV line, it also resolves Location.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SPPurchaseOrderLine
        Inherits PurchaseOrderLine
        Implements IStructuredProductDetail
        Implements IProductDetail

#Region " Properties "
        Public ReadOnly Property StructuredProductDetails As StructuredProductDetailInfo Implements IStructuredProductDetail.StructuredProductDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of StructuredProductDetailInfo)(Me.Account)
            End Get
        End Property

        Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Me.Account2)
            End Get
        End Property

        Public ReadOnly Property LocationDetails As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Me.Location)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Same rule as on the SV line: negative quantities only for products that are not
        ''' assemblies and are neither serial-tracked nor lot-tracked.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                Return Not Me.ProductDetails.IsAssembly AndAlso Not Me.ProductDetails.IsSerialTracked AndAlso Not Me.ProductDetails.IsLotTracked
            End Get
        End Property

#Region " Authorization Rules "
        ''' <summary>
        ''' Unit of measure, Location and Account2 are writable here only while the line is not
        ''' used. Once the line is used, these and all other properties fall through to the base
        ''' class check.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            If propertyName.Equals(_UnitOfMeasureProperty.Name) AndAlso Not Me.LineUsed Then
                Return True
            ElseIf propertyName.Equals(_LocationProperty.Name) AndAlso Not Me.LineUsed Then
                Return True
            ElseIf propertyName.Equals(_Account2Property.Name) AndAlso Not Me.LineUsed Then
                Return True
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function
#End Region

#Region " Business Rules "
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Registered first, at priority -1, so it runs before every other Account2 rule on
            ' this line.
            ValidationRules.AddRule(Of IPurchaseTransactionLine)(AddressOf Account2Required, PurchaseLine(Of PurchaseOrderLine)._Account2Property, -1)
            'Although defined in the base class we need to call this extra validation methods
            'in the relevent child sepcific rule
            ValidationRules.AddRule(Of SPPurchaseOrderLine)(AddressOf ValidateStructuredProduct, PurchaseLine(Of PurchaseOrderLine)._AccountProperty)
            ' Runs at priority 1 here, and SP lines have no ValidServiceProduct check.
            ValidationRules.AddRule(Of SPPurchaseOrderLine)(AddressOf CommonRules.ValidPurchaseProduct, PurchaseLine(Of PurchaseOrderLine)._Account2Property, 1)
            ValidationRules.AddRule(Of SPPurchaseOrderLine)(AddressOf CheckStopPurchaseOrder, PurchaseLine(Of PurchaseOrderLine)._QuantityOrderProperty, 5)
            ValidationRules.AddRule(Of SPPurchaseOrderLine)(AddressOf UpdateProductRelatedProperties, PurchaseLine(Of PurchaseOrderLine)._Account2Property, 1)
            ValidationRules.AddRule(Of SPPurchaseOrderLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseOrderLine)._Account2Property, 2)
            ' On SP lines, a quantity change reruns the cost update at priority 2, not at 1 as on
            ' SV lines.
            ValidationRules.AddRule(Of SPPurchaseOrderLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseOrderLine)._QuantityOrderProperty, 2)
            ValidationRules.AddRule(Of SPPurchaseOrderLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseOrderLine)._UnitOfMeasureProperty, 2)
            ValidationRules.AddRule(Of SPPurchaseOrderLine)(AddressOf ValidateLocation, PurchaseLine(Of PurchaseOrderLine)._LocationProperty)
            ValidationRules.AddRule(Of SPPurchaseOrderLine)(AddressOf ValidateUOM, PurchaseLine(Of PurchaseOrderLine)._UnitOfMeasureProperty)
            ValidationRules.AddRule(Of SPPurchaseOrderLine)(AddressOf ValidateSupplierOrderQuantity, PurchaseLine(Of PurchaseOrderLine)._QuantityOrderProperty, 1)
            ' Attached to Account, so choosing a different structured product resets the component
            ' product.
            ValidationRules.AddRule(Of SPPurchaseOrderLine)(AddressOf ClearProduct, PurchaseLine(Of PurchaseOrderLine)._AccountProperty, 0)

            'Specify dependent properties
            ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseOrderLine)._Account2Property, PurchaseLine(Of PurchaseOrderLine)._LocationProperty)
            ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseOrderLine)._Account2Property, PurchaseLine(Of PurchaseOrderLine)._QuantityOrderProperty)
        End Sub

        ''' <summary>
        ''' Returns True when the line has no root parent, so no check is made until the line
        ''' belongs to an order. If the structured product is resolved as valid but is inactive, the
        ''' rule fails whatever the common check returned. The root must implement IProcessable or
        ''' the CType cast throws.
        ''' </summary>
        Private Shared Function ValidateStructuredProduct(target As SPPurchaseOrderLine, e As Csla.Validation.RuleArgs) As Boolean
            If target.RootParent Is Nothing Then Return True
            Dim valid As Boolean = CommonRules.ValidStructuredProduct(target, e)
            If target.StructuredProductDetails.IsValid AndAlso target.StructuredProductDetails.Active = False Then
                ' An existing line on an already processed order gets a Warning, while a new line,
                ' or any line on an unprocessed order, gets an Error. For example, adding an
                ' inactive structured product to a processed order is still an Error because the
                ' line is new.
                e.Severity = If(CType(target.RootParent, IProcessable).IsProcessed AndAlso Not target.IsNew, Csla.Validation.RuleSeverity.Warning, Csla.Validation.RuleSeverity.Error)
                e.Description = "This structured product is inactive"
                Return False
            End If
            Return valid
        End Function


        ''' <summary>
        ''' Acts only when the rule runs because Account itself changed, so running all the rules
        ''' again for any other reason keeps the product. It always returns True, so it never
        ''' reports a broken rule.
        ''' </summary>
        Public Shared Function ClearProduct(target As SPPurchaseOrderLine, e As Csla.Validation.RuleArgs) As Boolean
            If target.RuleState <> Validation.ValidationRuleState.PropertyHasChanged Then
                Return True
            End If
            ' Zero clears the product key, so Account2 has to be chosen again to match the new
            ' structured product.
            target.Account2 = 0
            Return True
        End Function

#End Region

#Region "Factory Methods"
        Protected Sub New()
            'require use of factory
        End Sub

        ''' <summary>
        ''' PurchaseLineType.SP reaches Child_Fetch as the accountType argument.
        ''' </summary>
        Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SPPurchaseOrderLine
            Return DataPortal.FetchChild(Of SPPurchaseOrderLine)(edr, PurchaseLineType.SP, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As SPPurchaseOrderLine
            Return DataPortal.CreateChild(Of SPPurchaseOrderLine)()
        End Function

        Protected Friend Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As SPPurchaseOrderLine
            Return DataPortal.CreateChild(Of SPPurchaseOrderLine)(source)
        End Function

        Private Sub Child_Create()
            LoadProperty(_AccountTypeProperty, PurchaseLineType.SP)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Copies quantity, location and unit of measure from the source line before the base class
        ''' copies the rest.
        ''' </summary>
        Private Sub Child_Create(ByVal source As IPurchaseTransactionLine)
            LoadProperty(_AccountTypeProperty, PurchaseLineType.SP)
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)
            LoadProperty(_LocationProperty, source.Location)
            LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
            MyBase.Child_Create(source)
        End Sub

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal accountType As PurchaseLineType, ByVal currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, accountType, currencyDetails)
        End Sub

#End Region

#Region "Persistence Methods"
        ''' <summary>
        ''' Insert and update both go through OnInsertUpdate with the parent order.
        ''' </summary>
        Private Sub Child_Insert(ByVal parent As PurchaseOrder)
            OnInsertUpdate(parent)
        End Sub

        Private Sub Child_Update(ByVal parent As PurchaseOrder)
            OnInsertUpdate(parent)
        End Sub

        ''' <summary>
        ''' Removal is delegated to the base OnDeleteSelf with the parent order.
        ''' </summary>
        Private Sub Child_DeleteSelf(ByVal parent As PurchaseOrder)
            OnDeleteSelf(parent)
        End Sub
#End Region

    End Class

End Namespace
