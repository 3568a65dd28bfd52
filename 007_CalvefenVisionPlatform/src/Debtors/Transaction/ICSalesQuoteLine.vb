' Models an inventory-product line on a sales quote, layering product-specific behaviour over the
' generic quote line that does the storage work. Product, location and unit-of-measure details are
' looked up from a shared detail cache each time they are read, keyed by the line's Account,
' Location and UnitOfMeasure ids. Those details drive the unit-of-measure factor, the
' negative-quantity allowance, volume, weight and description. Factory methods go through the CSLA
' child data portal, and every create or fetch path fixes the line type to IC. Saving and deleting
' are handed to the base class's shared routines.
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Core.Serialisation
Imports Calvefen.Vision.Platform.Core.Delegates
Imports Calvefen.Vision.Platform.Core.UnitManagement

Namespace Debtors.Transaction

    <Serializable()> _
    Public NotInheritable Class ICSalesQuoteLine
        Inherits SalesQuoteLine
        Implements IProductDetail

#Region " Product Detail Info "

        ''' <summary>
        ''' Nothing is stored on the line: each read goes back to the cache for the current Account
        ''' id, so changing the product immediately changes every property derived from it.
        ''' </summary>
        Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
            Get
                Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Me.Account)
            End Get
        End Property

        Public ReadOnly Property LocationDetails() As LocationDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Me.Location)
            End Get
        End Property

        Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
            Get
                Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' The factor comes from the product's own unit-of-measure list for the line's selected
        ''' unit. That makes it valid only once both Account and UnitOfMeasure refer to that
        ''' product.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
            Get
                Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' True only when the product is none of an assembly, serial-tracked, lot-tracked or a gift
        ''' card; any one of these flags forbids negative lines.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines() As Boolean
            Get
                Return Me.ProductDetails.IsAssembly = False AndAlso _
                       Me.ProductDetails.IsSerialTracked = False AndAlso _
                       Me.ProductDetails.IsLotTracked = False AndAlso _
                       Me.ProductDetails.IsGiftCard = False
            End Get
        End Property

#Region " Volume & Mass "

        ''' <summary>
        ''' Scales the product's per-unit volume by the base quantity and keeps the product's
        ''' measure, e.g. BaseQuantity 6 with a unit volume of 0.5 gives 3. A product with no volume
        ''' falls back to the base result.
        ''' </summary>
        Public Overrides ReadOnly Property TotalVolume() As Volume
            Get
                If Me.ProductDetails.Volume Is Nothing Then Return MyBase.TotalVolume
                Return New Volume With { _
                                       .Value = (Me.BaseQuantity * Me.ProductDetails.Volume.Value), _
                                       .Measure = Me.ProductDetails.Volume.Measure _
                                      }
            End Get
        End Property

        ''' <summary>
        ''' Same rule as TotalVolume, applied to the product's mass.
        ''' </summary>
        Public Overrides ReadOnly Property TotalWeight() As Mass
            Get
                If Me.ProductDetails.Mass Is Nothing Then Return MyBase.TotalWeight
                Return New Mass With { _
                                       .Value = (Me.BaseQuantity * Me.ProductDetails.Mass.Value), _
                                       .Measure = Me.ProductDetails.Mass.Measure _
                                      }
            End Get
        End Property

#End Region

        Public Overrides ReadOnly Property ExtendedDescription() As String
            Get
                Return Me.ProductDetails.ExtendedDescription
            End Get
        End Property

#Region " Authorisation Rules "

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' The priority argument orders rules on one property, lower numbers first. When Account
        ''' changes, ValidSaleProduct (default 0) runs, then UpdateProductRelatedProperties (1),
        ''' then UpdateProductPrice (2). On QuantityOrder, price and cost (1) run before
        ''' CheckStopSalesOrder (5).
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(Of ICSalesQuoteLine)(AddressOf SalesLine(Of SalesQuoteLine).UpdateProductRelatedProperties, _AccountProperty, 1)
            ValidationRules.AddRule(Of ICSalesQuoteLine)(AddressOf CommonRules.ValidSaleProduct, _AccountProperty)

            ValidationRules.AddRule(Of ICSalesQuoteLine)(AddressOf CheckStopSalesOrder, _QuantityOrderProperty, 5)
            ValidationRules.AddRule(Of ICSalesQuoteLine)(AddressOf SalesLine(Of SalesQuoteLine).ValidateUOM, _UnitOfMeasureProperty)
            ValidationRules.AddRule(Of ICSalesQuoteLine)(AddressOf SalesLine(Of SalesQuoteLine).ValidateLocation, _LocationProperty)

            ValidationRules.AddRule(Of ICSalesQuoteLine)(AddressOf SalesLine(Of SalesQuoteLine).UpdateProductPrice, _AccountProperty, 2)
            ValidationRules.AddRule(Of ICSalesQuoteLine)(AddressOf SalesLine(Of SalesQuoteLine).UpdateProductPrice, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(Of ICSalesQuoteLine)(AddressOf SalesLine(Of SalesQuoteLine).UpdateProductPrice, _UnitOfMeasureProperty, 1)

            ValidationRules.AddRule(Of ICSalesQuoteLine)(AddressOf SalesLine(Of SalesQuoteLine).UpdateUnitCost, _QuantityOrderProperty, 1)
            ValidationRules.AddRule(Of ICSalesQuoteLine)(AddressOf SalesLine(Of SalesQuoteLine).UpdateUnitCost, _LocationProperty, 1)
            ValidationRules.AddRule(Of ICSalesQuoteLine)(AddressOf SalesLine(Of SalesQuoteLine).UpdateUnitCost, _AssemblyProperty, 3)


            ' Re-running the Location and UnitOfMeasure rules after a product change revalidates
            ' the location and unit against the new product and refreshes cost and price.
            ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
            ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)
        End Sub

#End Region

#Region " Constructor "

        Protected Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The line type is always passed as IC, so OnFetch reads the product, assembly, pricing,
        ''' unit and location columns.
        ''' </summary>
        Protected Friend Overloads Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, _
                                                             currencyDetails As CurrencyDetailInfo) _
                                                             As ICSalesQuoteLine
            Return DataPortal.FetchChild(Of ICSalesQuoteLine)(edr, SalesLineType.IC, currencyDetails)
        End Function

        Protected Friend Overloads Shared Function NewObject() As ICSalesQuoteLine
            Return DataPortal.CreateChild(Of ICSalesQuoteLine)()
        End Function

        Protected Friend Overloads Shared Function NewObject(ByVal source As ISalesTransactionLine) As ICSalesQuoteLine
            Return DataPortal.CreateChild(Of ICSalesQuoteLine)(source)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The line type is set before the base create, so base initialisation already sees an IC
        ''' line.
        ''' </summary>
        Private Overloads Sub Child_Create()
            LoadProperty(_AccountTypeProperty, SalesLineType.IC)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Quantity is always copied. Product, description, location, unit and tax fields are
        ''' copied only when the source line carries product details, so other source kinds
        ''' contribute only quantity here. LoadProperty sets values without running the rules above.
        ''' </summary>
        Private Overloads Sub Child_Create(ByVal source As ISalesTransactionLine)
            LoadProperty(_AccountTypeProperty, SalesLineType.IC)

            LoadProperty(Of Decimal)(_QuantityOrderProperty, source.QuantityOrder)

            If TypeOf source Is IProductDetail Then
                LoadProperty(Of Integer)(_AccountProperty, source.Account)
                LoadProperty(Of String)(_DescriptionProperty, source.Description)
                LoadProperty(Of Integer)(_LocationProperty, source.Location)
                LoadProperty(Of Integer)(_UnitOfMeasureProperty, source.UnitOfMeasure)
                LoadProperty(Of Integer)(_TaxCodeProperty, source.TaxCode)

            End If

            MyBase.Child_Create(source)
        End Sub

        Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, _
                                          ByVal AccountType As SalesLineType, _
                                          ByVal currencyDetails As CurrencyDetailInfo)

            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        ''' <summary>
        ''' Insert and update share one merge routine, which returns the database id for a new line.
        ''' </summary>
        Private Overloads Sub Child_Insert(ByVal parent As SalesQuote)
            OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_Update(ByVal parent As SalesQuote)
            OnInsertUpdate(parent)
        End Sub

        Private Overloads Sub Child_DeleteSelf(ByVal parent As SalesQuote)
            OnDeleteSelf(parent)
        End Sub

#End Region

    End Class

End Namespace
