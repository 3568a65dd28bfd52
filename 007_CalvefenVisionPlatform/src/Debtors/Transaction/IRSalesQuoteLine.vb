' Defines a sales quote line of the IR line type. It looks up product, location and unit of
' measure details on demand from the shared detail cache, using the line's own keys. The rules
' registered here do three things: refresh product-related fields when the account changes,
' recheck location and unit of measure against a new account, and recompute unit cost when the
' quantity or either unit charge changes. The factory methods go through the CSLA data portal to
' the private Child_ hooks, which stamp the line type and then hand loading and saving to the base
' class.
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Debtors.Transaction

  <Serializable()> _
  Public NotInheritable Class IRSalesQuoteLine
    Inherits SalesQuoteLine
    Implements IProductDetail

#Region " Business Properties & Methods "

    ''' <summary>
    ''' Looked up by the Account key on every read, so it follows whatever the cache holds for the
    ''' current account.
    ''' </summary>
    Public ReadOnly Property ProductDetails As ProductDetailInfo Implements IProductDetail.ProductDetails
      Get
        Return DetailInfoCache.GetCache.GetObject(Of ProductDetailInfo)(Account)
      End Get
    End Property

    Public ReadOnly Property LocationDetails As LocationDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of LocationDetailInfo)(Location)
      End Get
    End Property

    Public ReadOnly Property UnitOfMeasureDetails As UnitOfMeasureDetailInfo
      Get
        Return DetailInfoCache.GetCache.GetObject(Of UnitOfMeasureDetailInfo)(UnitOfMeasure)
      End Get
    End Property

    ''' <summary>
    ''' Comes from the current product's unit of measure list, so it changes as soon as Account or
    ''' UnitOfMeasure changes.
    ''' </summary>
    Public Overrides ReadOnly Property UnitOfMeasureFactor As Decimal
      Get
        Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
      End Get
    End Property

    Protected Overrides ReadOnly Property AllowNegativeLines As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property ExtendedDescription As String
      Get
        Return ProductDetails.ExtendedDescription
      End Get
    End Property

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()
      ' CSLA runs lower priority numbers first, so ValidSaleProduct (default priority 0) runs
      ' before this priority 1 refresh of product-related properties.
      ValidationRules.AddRule(Of IRSalesQuoteLine)(AddressOf UpdateProductRelatedProperties,
                                                     _AccountProperty, 1)
      ValidationRules.AddRule(Of IRSalesQuoteLine)(AddressOf CommonRules.ValidSaleProduct, _AccountProperty)
      ' Priority 5 places the stop check after the quantity's priority 1 unit cost update
      ' registered below.
      ValidationRules.AddRule(Of IRSalesQuoteLine)(AddressOf CheckStopSalesOrder,
                                                     _QuantityOrderProperty, 5)
      ValidationRules.AddRule(Of IRSalesQuoteLine)(AddressOf ValidateLocation, _LocationProperty)
      ValidationRules.AddRule(Of IRSalesQuoteLine)(AddressOf ValidateUOM, _UnitOfMeasureProperty)

      ' Re-runs the Location and UnitOfMeasure rules whenever Account changes, because a value
      ' valid for the old product may not suit the new one.
      ValidationRules.AddDependentProperty(_AccountProperty, _LocationProperty)
      ValidationRules.AddDependentProperty(_AccountProperty, _UnitOfMeasureProperty)
      ' The same cost update is attached to quantity and to both unit charges, so a change to any
      ' of them recomputes it.
      ValidationRules.AddRule(Of IRSalesQuoteLine)(AddressOf UpdateUnitCost, _QuantityOrderProperty, 1)
      ValidationRules.AddRule(Of IRSalesQuoteLine)(AddressOf UpdateUnitCost, _UnitChargeExclusiveProperty, 1)
      ValidationRules.AddRule(Of IRSalesQuoteLine)(AddressOf UpdateUnitCost, _UnitChargeInclusiveProperty, 1)
    End Sub

#End Region

#Region " Factory Methods "

    Protected Sub New()

    End Sub

    ''' <summary>
    ''' Always passes SalesLineType.IR, which Child_Fetch forwards with the reader's current row to
    ''' the base OnFetch.
    ''' </summary>
    Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal currencyDetails As CurrencyDetailInfo) As IRSalesQuoteLine
      Return DataPortal.FetchChild(Of IRSalesQuoteLine)(edr, SalesLineType.IR, currencyDetails)
    End Function

    ''' <summary>
    ''' Factory Method to instantiate a new IR SalesQuoteLine Object
    ''' </summary>
    Protected Friend Shared Function NewObject() As IRSalesQuoteLine
      Return DataPortal.CreateChild(Of IRSalesQuoteLine)()
    End Function

    ''' <summary>
    ''' Factory Method to instantiate a new IR SalesQuoteLine Object
    ''' </summary>
    Protected Friend Shared Function NewObject(ByVal source As ISalesTransactionLine) As IRSalesQuoteLine
      Return DataPortal.CreateChild(Of IRSalesQuoteLine)(source)
    End Function

    Private Overloads Sub Child_Create()
      ' The line type is set before the base create runs, so the base logic already sees an IR
      ' line.
      LoadProperty(_AccountTypeProperty, SalesLineType.IR)

      ' Ensure we can resolve
      MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Create(ByVal source As ISalesTransactionLine)
      LoadProperty(_AccountTypeProperty, SalesLineType.IR)

      ' Copy base properties
      LoadProperty(_QuantityOrderProperty, source.QuantityOrder)

      ' Product, description, location, unit and tax code are copied only from a source that is
      ' itself a product line; any other source contributes just its order quantity.
      If TypeOf source Is IProductDetail Then
        LoadProperty(_AccountProperty, source.Account)
        LoadProperty(_DescriptionProperty, source.Description)
        LoadProperty(_LocationProperty, source.Location)
        LoadProperty(_UnitOfMeasureProperty, source.UnitOfMeasure)
        LoadProperty(_TaxCodeProperty, source.TaxCode)
      End If

      MyBase.Child_Create(source)
    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal AccountType As SalesLineType, _
                            ByVal currencyDetails As CurrencyDetailInfo)
      OnFetch(edr, AccountType, currencyDetails)
    End Sub

    ''' <summary>
    ''' Insert and update share OnInsertUpdate, which receives the owning SalesQuote.
    ''' </summary>
    Private Sub Child_Insert(ByVal parent As SalesQuote)
      OnInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(ByVal parent As SalesQuote)
      OnInsertUpdate(parent)
    End Sub

    Private Sub Child_DeleteSelf(ByVal parent As SalesQuote)
      OnDeleteSelf(parent)
    End Sub

#End Region

  End Class

End Namespace
