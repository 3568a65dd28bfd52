' Represents a sales order line for an inventory product, with most of its behaviour read from the
' product's detail record, looked up by the line's Account through Core.DetailInfoCache. Weights,
' volumes, unit-of-measure factors, negative-line permission and back-to-back ordering all come
' from that record, so changing Account changes all of them. AddBusinessRules chains price, cost,
' allocation and validation rules to Account, QuantityOrder, UnitOfMeasure, Location and related
' fields. DataPortal creates, fetches and saves lines through the Child_ methods, which pass the
' work to the base class after setting the line type to IC.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data

Namespace Debtors.Transaction

    <Serializable()>
    Public NotInheritable Class ICSalesOrderLine
        Inherits SalesOrderLine

        Implements Inventory.Transaction.IProductDetail
        Implements IBackToBackOrderLine


#Region " Properties "

        Public ReadOnly Property ProductDetails As Inventory.ProductDetailInfo Implements Inventory.Transaction.IProductDetail.ProductDetails
            Get
                ' Each read looks the record up again through the cache using the current Account,
                ' so it follows any change to Account without needing a stored field.
                Return Core.DetailInfoCache.GetCache().GetObject(Of Inventory.ProductDetailInfo)(Me.Account)
            End Get
        End Property

        Public ReadOnly Property LocationDetails As Inventory.LocationDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache().GetObject(Of Inventory.LocationDetailInfo)(Me.Location)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails As Inventory.UnitOfMeasureDetailInfo
            Get
                Return Core.DetailInfoCache.GetCache().GetObject(Of Inventory.UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property

        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                ' The factor for the line's current unit of measure is taken from the product's
                ' own unit-of-measure list.
                Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Indicates whether the target transaction line instance can consist of negative line data
        ''' </summary>
        ''' <value>True if allow negative lines; otherwise, False.</value>
        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                ' Negative quantities are refused for assembly, serial-tracked, lot-tracked and
                ' gift-card products; any one of these flags makes this False.
                Return Not Me.ProductDetails.IsAssembly AndAlso Not Me.ProductDetails.IsSerialTracked AndAlso
                       Not Me.ProductDetails.IsLotTracked AndAlso Not Me.ProductDetails.IsGiftCard
            End Get
        End Property

        Public Overrides ReadOnly Property TotalVolume As Core.UnitManagement.Volume
            Get
                If Me.ProductDetails.Volume Is Nothing Then
                    Return MyBase.TotalVolume
                Else
                    ' Per-unit volume is scaled by BaseQuantity and keeps the product's measure,
                    ' e.g. BaseQuantity 12 at 0.5 litres per unit gives 6 litres.
                    Return New Core.UnitManagement.Volume With {.Value = Me.BaseQuantity * Me.ProductDetails.Volume.Value,
                                                                .Measure = Me.ProductDetails.Volume.Measure
                                                                }
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property TotalWeight As Core.UnitManagement.Mass
            Get
                If Me.ProductDetails.Mass Is Nothing Then
                    Return MyBase.TotalWeight
                Else
                    ' Per-unit mass is scaled by BaseQuantity in the same way, e.g. 4 units at 2.5
                    ' kg each give 10 kg in kilograms.
                    Return New Core.UnitManagement.Mass With {.Value = Me.BaseQuantity * Me.ProductDetails.Mass.Value,
                                                              .Measure = Me.ProductDetails.Mass.Measure
                                                              }
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return Me.ProductDetails.ExtendedDescription
            End Get
        End Property

#End Region

#Region " Methods "

        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean

            ' For allocatable products, QuantityAllocate is writable here whatever the base class
            ' would decide.
            If propertyName.Equals(_QuantityAllocateProperty.Name) AndAlso Me.ProductDetails.IsAllocatable Then

                Return True

            ElseIf propertyName.Equals(_ReserveDateProperty.Name) AndAlso Me.QuantityAllocate <> 0 AndAlso
                   Me.ProductDetails.IsAllocatable Then

                Return True

            Else

                ' For a product that is not allocatable, both allocation properties also fall
                ' through to the base class.
                Return MyBase.CanWriteProperty(propertyName)

            End If

        End Function

#Region " Business Rules "

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' The priority numbers order the rules on one property, lower first, so for Account
            ' the product-related properties are refreshed at 1 before the price is updated at 2.
            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)

            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf Validation.CommonRules.ValidSaleProduct, _AccountProperty)

            ' On QuantityOrder, price, cost and allocation updates at priority 1 run before this
            ' stop check at 5 and the negative-stock warning at 10.
            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf CheckStopSalesOrder, _QuantityOrderProperty, 5)

            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf ValidateLocation, _LocationProperty)
            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)

            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf UpdateProductPrice, _AccountProperty, 2)
            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf UpdateProductPrice, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf UpdateProductPrice, _UnitOfMeasureProperty, 1)

            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf UpdateUnitCost, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf UpdateUnitCost, _LocationProperty, 1)
            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf UpdateUnitCost, _UnitOfMeasureProperty, 3)
            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf UpdateUnitCost, _AssemblyProperty, 3)

            'Quantity allocate
            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf ValidateQuantityAllocate, _QuantityAllocateProperty, 2)
            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf UpdateQuantityAllocate, _QuantityOrderProperty, 1)

            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf ValidDepositTaxCode, _TaxCodeProperty, 1)

            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf WarnOnNegativeStock, _QuantityOrderProperty, 10)

            ' Dependent properties make a change to the first property re-run the second
            ' property's rules, so a new unit of measure or location recalculates price, cost and
            ' allocation through the QuantityOrder rules.
            ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityOrderProperty)
            ValidationRules.AddDependentProperty(_LocationProperty, _QuantityOrderProperty)
            ValidationRules.AddDependentProperty(_UnitOfMeasureProperty, _QuantityAllocateProperty)
            ValidationRules.AddDependentProperty(_QuantityOrderProperty, _QuantityAllocateProperty)

            'Reserve Date
            ValidationRules.AddRule(Of ICSalesOrderLine)(AddressOf ReserveDateValid, _ReserveDateProperty, 1)
            ValidationRules.AddDependentProperty(_LocationProperty, _QuantityAllocateProperty)
            ' A new Account re-checks Location and UnitOfMeasure, so their validation and cost
            ' rules run against the new product.
            ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)

        End Sub

        Private Shared Function PreventRulesWhenNoLocation(target As ICSalesOrderLine,
                                                           e As Csla.Validation.RuleArgs) As Boolean

            e.StopProcessing = True
            Return True

        End Function

#End Region

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Instances come only from the factory methods below, through DataPortal.
        ''' </summary>
        Protected Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Data Access "

        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader,
                                                   currencyDetails As Common.CurrencyDetailInfo) As ICSalesOrderLine

            ' The line type is passed as IC so that the shared fetch code reads the row as an
            ' inventory line.
            Return DataPortal.FetchChild(Of ICSalesOrderLine)(edr, Core.Enumerations.SalesLineType.IC, currencyDetails)

        End Function

        Protected Friend Shared Function NewObject() As ICSalesOrderLine

            Return DataPortal.CreateChild(Of ICSalesOrderLine)()

        End Function

        Protected Friend Shared Function NewObject(source As ISalesTransactionLine) As ICSalesOrderLine

            Return DataPortal.CreateChild(Of ICSalesOrderLine)(source)

        End Function

        Private Sub Child_Create()

            LoadProperty(_AccountTypeProperty, Core.Enumerations.SalesLineType.IC)

            MyBase.Child_Create()

        End Sub

        Private Sub Child_Create(source As ISalesTransactionLine)

            LoadProperty(_AccountTypeProperty, Core.Enumerations.SalesLineType.IC)
            ' Quantity is always copied, but product fields are copied only when the source is
            ' itself a product line (implements IProductDetail). LoadProperty sets the values
            ' without running rules.
            LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

            Dim pSource As Inventory.Transaction.IProductDetail = TryCast(source, Inventory.Transaction.IProductDetail)

            If pSource IsNot Nothing Then

                LoadProperty(_AccountProperty, source.Account)
                LoadProperty(_DescriptionProperty, source.Description)
                LoadProperty(_LocationProperty, source.Location)
                LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
                LoadProperty(_TaxCodeProperty, source.TaxCode)

            End If

            ' The base class runs after these fields are loaded, so it sees the copied product,
            ' location and unit of measure.
            MyBase.Child_Create(source)

        End Sub

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader,
                                AccountType As Core.Enumerations.SalesLineType,
                                currencyDetails As Common.CurrencyDetailInfo)

            OnFetch(edr, AccountType, currencyDetails)

        End Sub

        Private Sub Child_Insert(parent As SalesOrder)

            ' Insert and update share one routine, and the parent order is passed on to it.
            OnInsertUpdate(parent)

        End Sub

        Private Sub Child_Update(parent As SalesOrder)

            OnInsertUpdate(parent)

        End Sub

        Private Sub Child_DeleteSelf(parent As SalesOrder)

            OnDeleteSelf(parent)

        End Sub

#End Region

        Friend ReadOnly Property BackToBackSupplierId As Integer Implements IBackToBackOrderLine.BackToBackSupplierId
            Get
                ' The first supplier marked as back-to-back is used, and only if its ID is
                ' positive and that supplier is active; otherwise the result is 0. E.g., marked
                ' supplier 42 that is active gives 42, but if it is inactive the result is 0.
                If Me.ProductDetails.ProductSuppliers.Where(Function(obj) obj.IsBackToBackSupplier = True).Count() > 0 Then
                    Dim id = Me.ProductDetails.ProductSuppliers.Where(Function(obj) obj.IsBackToBackSupplier = True).First.ID
                    If id > 0 AndAlso Calvefen.Vision.Platform.Creditors.SupplierDetailInfo.GetObject(id).Active Then
                        Return id
                    End If
                End If
                Return 0
            End Get
        End Property

        Public ReadOnly Property BackToBackOrderingMethod As Core.Enumerations.BackToBackOrderingMethod Implements IBackToBackOrderLine.BackToBackOrderingMethod
            Get
                Return Me.ProductDetails.BackToBackOrderingMethodId
            End Get
        End Property

        Friend ReadOnly Property CanBackToBackOrderLine As Boolean Implements IBackToBackOrderLine.CanBackToBackOrderLine
            Get
                ' All three must hold: method not Never, a positive ordered quantity and a usable
                ' supplier. E.g., method not Never, quantity 3 and supplier 42 gives True, while
                ' quantity 0 gives False.
                Return Me.BackToBackOrderingMethod <> Core.Enumerations.BackToBackOrderingMethod.Never AndAlso
                        Me.QuantityOrder > 0 AndAlso Me.BackToBackSupplierId > 0
            End Get
        End Property

        Friend ReadOnly Property OrderLineNo As Integer Implements IBackToBackOrderLine.OrderLineNo
            Get
                ' The back-to-back interface gets the line's own line number.
                Return Me.LineNo
            End Get
        End Property

    End Class

End Namespace
