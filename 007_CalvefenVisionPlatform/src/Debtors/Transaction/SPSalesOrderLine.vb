Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Debtors.Maintenance
Imports Calvefen.Vision.Platform.Creditors

Namespace Debtors.Transaction

    ''' <summary>
    ''' Sales Order Product Line
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SPSalesOrderLine

        Inherits SalesOrderLine
        Implements IProductDetail, IStructuredProductDetail

        Implements IBackToBackOrderLine

#Region "Business Properties and Methods"

#Region "Properties"


#Region "Structured Product"

        ''' <summary>
        ''' Account holds the structured product, while ProductDetails below is keyed on Account2. A
        ''' line copied from a standalone product loads only Account2 in Child_Create.
        ''' </summary>
        Public ReadOnly Property StructuredProductDetails() As StructuredProductDetailInfo _
          Implements IStructuredProductDetail.StructuredProductDetails

            Get
                Return _
                  DetailInfoCache.GetCache.GetObject(Of StructuredProductDetailInfo)(Me.Account)
            End Get

        End Property

#End Region

#Region "Inventory"

        ''' <summary>
        ''' Everything product-specific on this line (allocation, negative lines, weight, volume,
        ''' back-to-back) reads through this lookup on Account2.
        ''' </summary>
        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails

            Get
                Return _
                  DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Me.Account2)
            End Get

        End Property

        Public ReadOnly Property LocationDetails() As LocationDetailInfo

            Get
                Return _
                  DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Me.Location)
            End Get

        End Property

        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo _


            Get
                Return _
                  DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get

        End Property
#End Region

        ''' <summary>
        ''' The factor comes from the product's own unit of measure list for the line's unit, so it
        ''' changes when either Account2 or UnitOfMeasure changes.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' <see cref="SalesOrderLine.AllowNegativeLines"></see>
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                ' Negative lines are refused for assemblies and for serial or lot tracked
                ' products.
                Return _
                  Not Me.ProductDetails.IsAssembly AndAlso _
                  Not Me.ProductDetails.IsSerialTracked AndAlso Not Me.ProductDetails.IsLotTracked
            End Get
        End Property

        Public Overrides ReadOnly Property TotalVolume() As Volume
            Get
                ' The per-unit volume is multiplied by BaseQuantity, not QuantityOrder, so the
                ' unit of measure factor is already applied. For example, BaseQuantity 12 at 0.5
                ' per unit gives 6 in the product's measure. A product with no volume falls back
                ' to the base total.
                Return _
                  If(Me.ProductDetails.Volume Is Nothing, MyBase.TotalVolume, _
                  New Volume() With _
                    {.Value = Me.BaseQuantity * Me.ProductDetails.Volume.Value, _
                     .Measure = Me.ProductDetails.Volume.Measure})

            End Get
        End Property

        Public Overrides ReadOnly Property TotalWeight() As Mass
            Get
                ' This uses the same rule as TotalVolume: BaseQuantity times the per-unit mass, or
                ' the base total when the product has no mass.
                Return _
                  If(Me.ProductDetails.Mass Is Nothing, MyBase.TotalWeight, _
                  New Mass() With _
                    {.Value = Me.BaseQuantity * Me.ProductDetails.Mass.Value, _
                     .Measure = Me.ProductDetails.Mass.Measure})
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription() As String
            Get
                Return Me.ProductDetails.ExtendedDescription
            End Get
        End Property
        ''' <summary>
        ''' <see cref="BusinessBase.CanWriteProperty"></see>
        ''' </summary>
        ''' <param name="propertyName"></param>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            ' These cases grant write access before the base check is asked. A non-allocatable
            ' product or an unused-line condition that fails falls through to the base result
            ' rather than being refused here.
            If propertyName.Equals(Me._QuantityAllocateProperty.Name) AndAlso Me.ProductDetails.IsAllocatable Then
                ' Quantity to allocate is editable for allocatable product
                Return True
            ElseIf propertyName.Equals(_ReserveDateProperty.Name) AndAlso Me.QuantityAllocate <> 0 AndAlso Me.ProductDetails.IsAllocatable Then
                ' Reserved date is editable if quantity to allocate is set
                Return True
            ElseIf propertyName.Equals(_Account2Property.Name) AndAlso Not Me.LineUsed Then
                ' The product can be changed only while LineUsed is false.
                Return True
            Else
                ' Get normal result
                Return MyBase.CanWriteProperty(propertyName)
            End If

        End Function

#End Region

#End Region

#Region "Validation Rules"

        ''' <summary>
        ''' Lower priority values run first. The product is required at -1, product-related
        ''' properties are refreshed at 1, then price at 2 and cost at 3, so price and cost see the
        ''' new product's settings. The stop and negative stock checks run late at 15 and 10.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            MyBase.ValidationRules.AddRule(Of ISalesTransactionLine)(AddressOf Account2Required, Me._Account2Property, -1)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf UpdateProductRelatedProperties, Me._Account2Property, 1)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf Validation.CommonRules.ValidSaleProduct, Me._Account2Property, 1)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf CheckStopSalesOrder, Me._QuantityOrderProperty, 15)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf Validation.CommonRules.ValidStructuredProduct, Me._AccountProperty)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf IsValidProductForStructuredProduct, Me._Account2Property)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf ValidateLocation, Me._LocationProperty)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf ValidateUOM, Me._UnitOfMeasureProperty)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf UpdateProductPrice, Me._Account2Property, 2)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf UpdateProductPrice, Me._QuantityOrderProperty, 1)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf UpdateProductPrice, Me._UnitOfMeasureProperty, 1)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf UpdateUnitCost, Me._QuantityOrderProperty, 1)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf UpdateUnitCost, Me._LocationProperty, 1)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf UpdateUnitCost, Me._Account2Property, 3)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf UpdateUnitCost, Me._UnitOfMeasureProperty, 3)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf UpdateUnitCost, Me._AssemblyProperty, 3)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf ValidateQuantityAllocate, Me._QuantityAllocateProperty, 2)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf UpdateQuantityAllocate, Me._QuantityOrderProperty, 1)
            ' Changing unit, quantity or location rechecks the allocation quantity against the new
            ' values.
            MyBase.ValidationRules.AddDependentProperty(Me._UnitOfMeasureProperty, Me._QuantityAllocateProperty)
            MyBase.ValidationRules.AddDependentProperty(Me._QuantityOrderProperty, Me._QuantityAllocateProperty)
            MyBase.ValidationRules.AddDependentProperty(Me._LocationProperty, Me._QuantityAllocateProperty)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf WarnOnNegativeStock, Me._QuantityOrderProperty, 10)
            ' Changing unit or location reruns the quantity rules: price, cost, allocation and the
            ' negative stock warning.
            MyBase.ValidationRules.AddDependentProperty(Me._UnitOfMeasureProperty, Me._QuantityOrderProperty)
            MyBase.ValidationRules.AddDependentProperty(Me._LocationProperty, Me._QuantityOrderProperty)
            MyBase.ValidationRules.AddRule(Of SPSalesOrderLine)(AddressOf ReserveDateValid, Me._ReserveDateProperty, 1)
            ' Changing the product revalidates location and unit against it.
            MyBase.ValidationRules.AddDependentProperty(Me._Account2Property, Me._LocationProperty)
            MyBase.ValidationRules.AddDependentProperty(Me._Account2Property, Me._UnitOfMeasureProperty)
        End Sub


#End Region

#Region "Constructors"

        Protected Sub New()
        End Sub

#End Region

#Region "Data Access"

        Protected Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As SPSalesOrderLine
            Return DataPortal.FetchChild(Of SPSalesOrderLine)(edr, Core.Enumerations.SalesLineType.SP, currencyDetails)
        End Function

        Protected Friend Overloads Shared Function NewObject() As SPSalesOrderLine
            Return DataPortal.CreateChild(Of SPSalesOrderLine)()
        End Function

        Protected Friend Overloads Shared Function NewObject(ByVal source As ISalesTransactionLine) As SPSalesOrderLine
            Return DataPortal.CreateChild(Of SPSalesOrderLine)(source)
        End Function

#Region "DataPortal methods"

        Private Overloads Sub Child_Create()
            ' LoadProperty sets the line type without running rules, and it is set before the base
            ' initialisation.
            MyBase.LoadProperty(Of Vision.Platform.Core.Enumerations.SalesLineType)(_AccountTypeProperty, Core.Enumerations.SalesLineType.SP)
            MyBase.Child_Create()
        End Sub

        Private Overloads Sub Child_Create(ByVal source As ISalesTransactionLine)
            MyBase.LoadProperty(Of SalesLineType)(_AccountTypeProperty, SalesLineType.SP)

            ' Quantity is copied from any source line. Product fields are copied only when the
            ' source exposes product details.
            MyBase.LoadProperty(Of Decimal)(_QuantityOrderProperty, source.QuantityOrder)

            If TypeOf source Is IProductDetail Then
                Dim item As IProductDetail = CType(source, IProductDetail)

                Dim intProduct As Integer = item.ProductDetails.StructuredProduct

                ' A positive structured product means the source product belongs to one. That goes
                ' in Account with the product in Account2; otherwise only the product goes in Account2.
                If intProduct > 0 Then MyBase.LoadProperty(Of Integer)(Me._AccountProperty, intProduct)
                MyBase.LoadProperty(Of Integer)(Me._Account2Property, source.Account)

                MyBase.LoadProperty(Of String)(Me._DescriptionProperty, source.Description)
                MyBase.LoadProperty(Of Integer)(Me._LocationProperty, source.Location)
                MyBase.LoadProperty(Of Integer)(Me._UnitOfMeasureProperty, source.UnitOfMeasure)
                MyBase.LoadProperty(Of Integer)(Me._TaxCodeProperty, source.TaxCode)
            End If

            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)
            Me.OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Overloads Sub Child_Insert(ByVal parent As SalesOrder)
            Me.OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As SalesOrder)
            Me.OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As SalesOrder)
            Me.OnDeleteSelf(parent)
        End Sub

#End Region

#End Region

#Region "IBackToBackOrderLine"

        Friend Overloads ReadOnly Property BackToBackSupplierId() As Integer Implements IBackToBackOrderLine.BackToBackSupplierId
            Get
                ' Only the first supplier flagged as back-to-back is considered, and only if it is
                ' active.
                If Me.ProductDetails.ProductSuppliers.Where(Function(obj) obj.IsBackToBackSupplier).Count > 0 Then
                    Dim backtobackSupplier As Integer = Me.ProductDetails.ProductSuppliers.First(Function(obj) obj.IsBackToBackSupplier).Id
                    If backtobackSupplier > 0 AndAlso SupplierDetailInfo.GetObject(backtobackSupplier).Active Then Return backtobackSupplier
                End If

                ' Nothing becomes 0 for an Integer, so callers test for a value greater than 0.
                Return Nothing
            End Get
        End Property

        Public Overloads ReadOnly Property BackToBackOrderingMethod() As Core.Enumerations.BackToBackOrderingMethod Implements IBackToBackOrderLine.BackToBackOrderingMethod
            Get
                Return Me.ProductDetails.BackToBackOrderingMethodId
            End Get
        End Property

        Friend Overloads ReadOnly Property CanBackToBackOrderLine() As Boolean Implements IBackToBackOrderLine.CanBackToBackOrderLine
            Get
                ' Zero or negative quantities are never ordered back-to-back, even when the
                ' product has a method and an active supplier.
                Return Me.ProductDetails.BackToBackOrderingMethodId <> Core.Enumerations.BackToBackOrderingMethod.Never AndAlso Me.QuantityOrder > 0 AndAlso Me.BackToBackSupplierId > 0
            End Get
        End Property

        Friend Overloads ReadOnly Property OrderLineNo() As Integer Implements IBackToBackOrderLine.OrderLineNo
            Get
                Return Me.LineNo
            End Get
        End Property


#End Region

    End Class

End Namespace
