' Models an inventory product line on a sales credit, built on SalesCreditLine and exposed through
' IProductDetail. Its Account holds the product key. Product, location and unit-of-measure details
' are read from DetailInfoCache using Account, Location and UnitOfMeasure, and the UOM factor and
' extended description are taken from the product details. Rules refresh product-related values
' and validate the product, location and UOM when the account changes, and recompute unit cost
' when credit quantity or charges change. Creating from a source copies quantities, and copies
' product fields only when the source is itself a product line. Persistence goes through the base
' OnFetch, OnInsertUpdate and OnDeleteSelf.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Transaction

    ''' <summary>
    ''' Sales credit line represent inventory related line
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class IRSalesCreditLine

        Inherits SalesCreditLine
        Implements IProductDetail

#Region " Public Properties "

        ''' <summary>
        ''' Account is used as the product key for the cache lookup, so this follows whatever
        ''' account the line currently holds.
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

        ''' <summary>
        ''' Looks up the factor for the line's current unit of measure within the product's own list
        ''' of units. It therefore depends on Account resolving to cached product details.
        ''' </summary>
        Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
            Get
                Return Me.ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(Me.UnitOfMeasure)
            End Get
        End Property

        ''' <summary>
        ''' Returns True for credit lines of this type.
        ''' </summary>
        Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Comes straight from the product details, so it changes whenever Account changes.
        ''' </summary>
        Public Overrides ReadOnly Property ExtendedDescription As String
            Get
                Return ProductDetails.ExtendedDescription
            End Get
        End Property

#End Region

#Region " Business Methods "

        ''' <summary>
        ''' UpdateProductRelatedProperties runs at priority 1, after ValidSaleProduct at the default
        ''' priority. CheckStopSalesOrder is tied to back-order quantity at priority 5, so it runs
        ''' late in that property's rule list.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(Of IRSalesCreditLine) _
              (AddressOf SalesLine(Of SalesCreditLine).UpdateProductRelatedProperties, SalesLine(Of SalesCreditLine)._AccountProperty, 1)
            ValidationRules.AddRule(Of IRSalesCreditLine) _
                (AddressOf Validation.CommonRules.ValidSaleProduct, SalesLine(Of SalesCreditLine)._AccountProperty)
            ValidationRules.AddRule(Of IRSalesCreditLine) _
             (AddressOf SalesLine(Of SalesCreditLine).CheckStopSalesOrder, SalesLine(Of SalesCreditLine)._QuantityBackOrderProperty, 5)
            ValidationRules.AddRule(Of IRSalesCreditLine) _
              (AddressOf SalesLine(Of SalesCreditLine).ValidateLocation, SalesLine(Of SalesCreditLine)._LocationProperty)
            ValidationRules.AddRule(Of IRSalesCreditLine) _
                (AddressOf SalesLine(Of SalesCreditLine).ValidateUOM, SalesLine(Of SalesCreditLine)._UnitOfMeasureProperty)
            ' A product change re-runs the Location and UnitOfMeasure rules, because which
            ' location and unit are valid depends on the product.
            ValidationRules.AddDependentProperty(SalesLine(Of SalesCreditLine)._AccountProperty, SalesLine(Of SalesCreditLine)._LocationProperty)
            ValidationRules.AddDependentProperty(SalesLine(Of SalesCreditLine)._AccountProperty, SalesLine(Of SalesCreditLine)._UnitOfMeasureProperty)
            ' Unit cost is recomputed whenever the credit quantity, exclusive charge or inclusive
            ' charge changes.
            ValidationRules.AddRule(Of IRSalesCreditLine) _
              (AddressOf SalesLine(Of SalesCreditLine).UpdateUnitCost, SalesLine(Of SalesCreditLine)._QuantityCreditProperty, 1)
            ValidationRules.AddRule(Of IRSalesCreditLine) _
                (AddressOf SalesLine(Of SalesCreditLine).UpdateUnitCost, SalesLine(Of SalesCreditLine)._UnitChargeExclusiveProperty, 1)
            ValidationRules.AddRule(Of IRSalesCreditLine) _
                (AddressOf SalesLine(Of SalesCreditLine).UpdateUnitCost, SalesLine(Of SalesCreditLine)._UnitChargeInclusiveProperty, 1)
        End Sub

#End Region

#Region " Constructor "

        Protected Sub New()
            ' Prevent direct creation
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Passes SalesLineType.IR through to Child_Fetch as the account type.
        ''' </summary>
        Protected Friend Shared Function GetObject(edr As ExtendedSafeDataReader, currencyDetails As CurrencyDetailInfo) As IRSalesCreditLine
            Return DataPortal.FetchChild(Of IRSalesCreditLine)(edr, SalesLineType.IR, currencyDetails)
        End Function

        Protected Friend Shared Function NewObject() As IRSalesCreditLine
            Return DataPortal.CreateChild(Of IRSalesCreditLine)()
        End Function

        Protected Friend Shared Function NewObject(ByVal source As ISalesTransactionLine) As IRSalesCreditLine
            Return DataPortal.CreateChild(Of IRSalesCreditLine)(source)
        End Function

#End Region

#Region " Data Access Portal "

        ''' <summary>
        ''' The account type is loaded before the base call, so base creation already sees an IR
        ''' line.
        ''' </summary>
        Private Shadows Sub Child_Create()
            LoadProperty(SalesLine(Of SalesCreditLine)._AccountTypeProperty, SalesLineType.IR)
            MyBase.Child_Create()
        End Sub

        ''' <summary>
        ''' Credit, return and back-order quantities are always copied from source. Everything is
        ''' loaded before MyBase.Child_Create(source), so base handling of source can still replace
        ''' these values.
        ''' </summary>
        Private Shadows Sub Child_Create(ByVal source As ISalesTransactionLine)
            LoadProperty(SalesLine(Of SalesCreditLine)._AccountTypeProperty, SalesLineType.IR)
            LoadProperty(SalesLine(Of SalesCreditLine)._QuantityCreditProperty, source.QuantityCredit)
            LoadProperty(SalesLine(Of SalesCreditLine)._QuantityReturnProperty, source.QuantityReturn)
            LoadProperty(SalesLine(Of SalesCreditLine)._QuantityBackOrderProperty, source.QuantityBackOrder)
            ' Product, description, location, UOM and tax code are copied only when the source is
            ' a product line. Any other source line contributes quantities only.
            If TypeOf (source) Is IProductDetail Then
                LoadProperty(SalesLine(Of SalesCreditLine)._AccountProperty, source.Account)
                LoadProperty(SalesLine(Of SalesCreditLine)._DescriptionProperty, source.Description)
                LoadProperty(SalesLine(Of SalesCreditLine)._LocationProperty, source.Location)
                LoadProperty(SalesLine(Of SalesCreditLine)._UnitOfMeasureProperty, source.UnitOfMeasure)
                LoadProperty(SalesLine(Of SalesCreditLine)._TaxCodeProperty, source.TaxCode)
            End If
            MyBase.Child_Create(source)
        End Sub

        Private Shadows Sub Child_Fetch(edr As ExtendedSafeDataReader,
                                        AccountType As SalesLineType,
                                        currencyDetails As CurrencyDetailInfo)
            OnFetch(edr, AccountType, currencyDetails)
        End Sub

        Private Sub Child_Insert(parent As SalesCredit, isPosted As Boolean)
            OnInsertUpdate(parent, isPosted)
        End Sub

        Private Sub Child_Update(parent As SalesCredit, isPosted As Boolean)
            OnInsertUpdate(parent, isPosted)
        End Sub

        ''' <summary>
        ''' IsPosted is accepted to match the insert and update signatures, but only the parent
        ''' reaches OnDeleteSelf.
        ''' </summary>
        Private Sub Child_DeleteSelf(parent As SalesCredit, IsPosted As Boolean)
            OnDeleteSelf(parent)
        End Sub

#End Region

    End Class

End Namespace
