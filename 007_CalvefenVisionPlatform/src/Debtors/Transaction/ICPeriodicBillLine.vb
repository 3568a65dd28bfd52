' Models a periodic bill line whose account is a product: product, location and unit-of-measure
' details are read from the shared detail cache, keyed by the line's Account, Location and
' UnitOfMeasure values. Those details decide the unit factor, the total volume and weight, the
' extended description and whether negative lines are allowed. AddBusinessRules puts product rules
' on top of the base rules, using priorities so that product fields are refreshed before price and
' cost are worked out. Factories go through the DataPortal to Child_Create and Child_Fetch, which
' set the line type to IC before the base class runs; insert, update and delete are passed to the
' base On* methods along with the owning PeriodicBill.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation
Namespace Debtors.Transaction

<Serializable()> _
Public NotInheritable Class ICPeriodicBillLine
    Inherits PeriodicBillLine
    Implements IProductDetail

    Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
        Get
            ' Nothing is held on the line; each read asks the cache again using the current
            ' Account, so a change of product shows up at once.
            Return Core.DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Me.Account)
        End Get
    End Property

    Public ReadOnly Property LocationDetails As LocationDetailInfo
        Get
            Return Core.DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Me.Location)
        End Get
    End Property

    Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
        Get
            Return Core.DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
        End Get
    End Property

    Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
        Get
            ' The factor comes from the product's own unit-of-measure list for the line's
            ' UnitOfMeasure, so the same unit can have different factors for different products.
            Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
        End Get
    End Property

    Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
        Get
            ' Negative lines are allowed only for a plain product; being diminishing stock, serial
            ' tracked, lot tracked or a gift card is each enough to forbid them.
            Return Not Me.ProductDetails.IsDiminishingStock AndAlso Not Me.ProductDetails.IsSerialTracked AndAlso Not Me.ProductDetails.IsLotTracked AndAlso Not ProductDetails.IsGiftCard
        End Get
    End Property

#Region " P r o d u c t   M e a s u r e s "

    Public Overrides ReadOnly Property TotalVolume() As Volume

        Get
            ' With no volume on the product the base total is used; otherwise, for example,
            ' BaseQuantity 12 and a product volume of 0.5 give a Value of 6 in the product's own
            ' measure.
            If Me.ProductDetails.Volume Is Nothing Then Return MyBase.TotalVolume
            Return New Volume With {.Value = Me.BaseQuantity * Me.ProductDetails.Volume.Value, .Measure = Me.ProductDetails.Volume.Measure}
        End Get

    End Property

    Public Overrides ReadOnly Property TotalWeight() As Mass

        Get
            ' Works like TotalVolume: base quantity times the product's mass per unit, keeping the
            ' product's measure, or the base total when the product has no mass.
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

    ''' <summary>
    ''' In CSLA, lower priority numbers run first, so a change of Account runs ValidSaleProduct at
    ''' 0, UpdateProductRelatedProperties at 1, ValidateProductDiminishing and UpdateProductPrice at
    ''' 2, then UpdateUnitCost at 3.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()

        ValidationRules.AddRule(AddressOf UpdateProductRelatedProperties, _AccountProperty, 1)
        ValidationRules.AddRule(AddressOf Vision.Platform.Validation.CommonRules.ValidSaleProduct, _AccountProperty)
        ValidationRules.AddRule(AddressOf CheckStopSalesOrder, _QuantityBackOrderProperty, 5)
        ValidationRules.AddRule(AddressOf ValidateProductDiminishing, _AccountProperty, 2)
        ValidationRules.AddRule(AddressOf ValidateLocation, _LocationProperty)
        ValidationRules.AddRule(AddressOf UpdateProductPrice, _AccountProperty, 2)
        ValidationRules.AddRule(AddressOf UpdateProductPrice, _QuantityOrderProperty, 1)
        ValidationRules.AddRule(AddressOf UpdateProductPrice, _UnitOfMeasureProperty, 3)
        ValidationRules.AddRule(AddressOf ValidateUOM, _UnitOfMeasureProperty)
        ValidationRules.AddRule(AddressOf UpdateUnitCost, _LocationProperty, 1)
        ValidationRules.AddRule(AddressOf UpdateUnitCost, _AccountProperty, 3)

        ' A change of Account also re-runs the Location and UnitOfMeasure rules, so the location
        ' check, the cost and the unit-of-measure price are checked again against the new product.
        ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
        ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)

    End Sub

    ''' <summary>
    ''' Stops diminishing-stock products from being billed on this line, which is the same flag that
    ''' AllowNegativeLines looks at.
    ''' </summary>
    Private Shared Function ValidateProductDiminishing(ByVal target As ICPeriodicBillLine, ByVal e As Csla.Validation.RuleArgs) As Boolean
        If target.ProductDetails.IsDiminishingStock Then
            e.Description = "The product must be non-diminishing item"
            Return False
        End If
        Return True
    End Function

#Region " C o n s t r u c t o r s "

    Protected Sub New()
        ' require use of factory methods
    End Sub

    Protected Friend Overloads Shared Function GetObject(ByVal edr As Data.ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As ICPeriodicBillLine
        ' only selects within the transaction object
        Return DataPortal.FetchChild(Of ICPeriodicBillLine)(edr, SalesLineType.IC, currencyDetails)
    End Function

    Protected Friend Overloads Shared Function NewObject() As ICPeriodicBillLine
        ' only selects within the transaction object
        Return DataPortal.CreateChild(Of ICPeriodicBillLine)()
    End Function

    Protected Friend Overloads Shared Function NewObject(ByVal source As ISalesTransactionLine) As ICPeriodicBillLine
        Return DataPortal.CreateChild(Of ICPeriodicBillLine)(source)
    End Function

#End Region

#Region " D a t a   A c c e s s "

    Private Overloads Sub Child_Create()
        ' LoadProperty sets values without running rules, so the IC line type and unit of measure
        ' id 1 are in place before the base create runs.
        MyBase.LoadProperty(Of SalesLineType)(_AccountTypeProperty, SalesLineType.IC)
        MyBase.LoadProperty(Of Integer)(_UnitOfMeasureProperty, 1)

        MyBase.Child_Create()
    End Sub

    ''' <summary>
    ''' The quantity is always copied; account, description, location, unit of measure and tax code
    ''' are copied only when the source line is also a product line, otherwise they are left for the
    ''' base create.
    ''' </summary>
    Private Overloads Sub Child_Create(ByVal source As ISalesTransactionLine)
        LoadProperty(_AccountTypeProperty, SalesLineType.IC)
        LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

        If TypeOf source Is IProductDetail Then

            LoadProperty(_AccountProperty, source.Account)

            LoadProperty(_DescriptionProperty, source.Description)
            LoadProperty(_LocationProperty, source.Location)
            LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
            LoadProperty(_TaxCodeProperty, source.TaxCode)

        End If

        MyBase.Child_Create(source)

    End Sub

    Private Overloads Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader, ByVal accountType As SalesLineType, ByVal currencyDetails As CurrencyDetailInfo)
        OnFetch(edr, accountType, currencyDetails)
    End Sub

    ''' <summary>
    ''' The DataPortal passes the owning PeriodicBill, so these handlers run only when the line is
    ''' saved under that parent type.
    ''' </summary>
    Private Overloads Sub Child_Insert(ByVal parent As PeriodicBill)
        OnInsertUpdate(parent)
    End Sub

    Private Overloads Sub Child_Update(ByVal parent As PeriodicBill)
        OnInsertUpdate(parent)
    End Sub

    Private Overloads Sub Child_DeleteSelf(ByVal parent As PeriodicBill)
        OnDeleteSelf(parent)
    End Sub

#End Region

End Class

End Namespace
