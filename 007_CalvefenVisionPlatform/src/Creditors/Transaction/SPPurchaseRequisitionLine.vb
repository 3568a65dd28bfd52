' Represents a purchase requisition line that reads structured-product details by Account and
' product details by Account2, adding cached lookups, product-based totals, write permissions and
' rules on top of PurchaseRequisitionLine. Each detail property looks up the shared
' DetailInfoCache using the line's own field values at the time of the read, so results follow
' whatever Account, Account2, Location or UnitOfMeasure currently hold. Instances are made only
' through the Friend factories, which go through the CSLA DataPortal to the private Child_
' methods. Those methods set the line type to SP and pass the actual loading, saving and deleting
' to the base OnFetch, OnInsertUpdate and OnDeleteSelf.
Option Explicit On
Option Strict On

Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.UnitManagement
Imports Calvefen.Vision.Platform.Inventory
Imports Calvefen.Vision.Platform.Inventory.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

  <Serializable>
  Public NotInheritable Class SPPurchaseRequisitionLine
    Inherits PurchaseRequisitionLine
    Implements IProductDetail, IStructuredProductDetail

#Region " Properties "

#Region " Cached Object Properties "

    Public ReadOnly Property StructuredProductDetails As StructuredProductDetailInfo Implements IStructuredProductDetail.StructuredProductDetails
      Get
        ' Looked up on every read and never stored on the line, so a changed Account shows at
        ' once.
        Return DetailInfoCache.GetCache().GetObject(Of StructuredProductDetailInfo)(Me.Account)
      End Get
    End Property

    Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
      Get
        ' UnitOfMeasureFactor, TotalVolume, TotalWeight and ExtendedDescription all go through
        ' this, each time doing a fresh cache lookup by Account2.
        Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Me.Account2)
      End Get
    End Property

    Public ReadOnly Property LocationDetails() As LocationDetailInfo
      Get
        Return DetailInfoCache.GetCache().GetObject(Of LocationDetailInfo)(Me.Location)
      End Get
    End Property

    Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
      Get
        Return DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
      End Get
    End Property

    Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
      Get
        ' Factor of the line's current UnitOfMeasure within the product's own unit list, so it
        ' depends on both Account2 and UnitOfMeasure.
        Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
      End Get
    End Property

#End Region

#Region " Total Properties "

    Public Overrides ReadOnly Property TotalVolume As Volume
      Get
        ' With no product volume the base total is used; otherwise BaseQuantity times the per-unit
        ' volume, e.g. BaseQuantity 12 at 0.5 per unit gives 6 in the product's own measure.
        Return If(ProductDetails.Volume Is Nothing, MyBase.TotalVolume, _
          New Volume With {.Value = BaseQuantity * ProductDetails.Volume.Value, _
                           .Measure = ProductDetails.Volume.Measure})
      End Get
    End Property

    Public Overrides ReadOnly Property TotalWeight As Mass
      Get
        ' Same pattern as TotalVolume using the product's mass, e.g. BaseQuantity 4 at 2.5 per
        ' unit gives 10.
        Return If(ProductDetails.Mass Is Nothing, MyBase.TotalWeight, _
          New Mass With {.Value = BaseQuantity * ProductDetails.Mass.Value, _
                           .Measure = ProductDetails.Mass.Measure})
      End Get
    End Property

#End Region

#Region " Element Properties "

    Public Overrides ReadOnly Property ExtendedDescription() As String
      Get
        Return ProductDetails.ExtendedDescription
      End Get
    End Property

#End Region

#End Region

#Region " Corresponds? "

#End Region

#Region " Display Updates "

#End Region

#Region " Property Access "

    ''' <summary>
    ''' UnitOfMeasure and Account2 are writable while LineUsed is false, even if the base would
    ''' refuse; once the line is used, or for any other property, the base class decides.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      If propertyName.Equals(PurchaseLine(Of PurchaseRequisitionLine)._UnitOfMeasureProperty.Name) OrElse _
         propertyName.Equals(PurchaseLine(Of PurchaseRequisitionLine)._Account2Property.Name) Then

        If Not LineUsed Then Return True

      End If
      Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' Rules run in ascending priority: the -1 check on Account2 comes first, then the product
      ' checks at default priority 0, then the product and cost updates at 1 and 2.
      ValidationRules.AddRule(Of IPurchaseTransactionLine)(AddressOf Account2Required, PurchaseLine(Of PurchaseRequisitionLine)._Account2Property, -1)

      ValidationRules.AddRule(Of SPPurchaseRequisitionLine)(AddressOf CommonRules.ValidPurchaseProduct, PurchaseLine(Of PurchaseRequisitionLine)._Account2Property)
      ValidationRules.AddRule(Of SPPurchaseRequisitionLine)(AddressOf CommonRules.ValidStructuredProduct, PurchaseLine(Of PurchaseRequisitionLine)._AccountProperty)
      ' Priority 5 makes this the last QuantityOrder rule, after the cost update at 1.
      ValidationRules.AddRule(Of SPPurchaseRequisitionLine)(AddressOf CheckStopPurchaseOrder, PurchaseLine(Of PurchaseRequisitionLine)._QuantityOrderProperty, 5)
      ValidationRules.AddRule(Of SPPurchaseRequisitionLine)(AddressOf UpdateProductRelatedProperties, PurchaseLine(Of PurchaseRequisitionLine)._Account2Property, 1)
      ValidationRules.AddRule(Of SPPurchaseRequisitionLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseRequisitionLine)._Account2Property, 2)
      ValidationRules.AddRule(Of SPPurchaseRequisitionLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseRequisitionLine)._QuantityOrderProperty, 1)
      ValidationRules.AddRule(Of SPPurchaseRequisitionLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseRequisitionLine)._UnitOfMeasureProperty, 2)
      ValidationRules.AddRule(Of SPPurchaseRequisitionLine)(AddressOf ValidateLocation, PurchaseLine(Of PurchaseRequisitionLine)._LocationProperty)
      ValidationRules.AddRule(Of SPPurchaseRequisitionLine)(AddressOf ValidateUOM, PurchaseLine(Of PurchaseRequisitionLine)._UnitOfMeasureProperty)

      ' A change to Account2 also reruns the QuantityOrder rules, so CheckStopPurchaseOrder and
      ' the QuantityOrder cost update see the new product.
      ValidationRules.AddDependentProperty(PurchaseLine(Of PurchaseRequisitionLine)._Account2Property, PurchaseLine(Of PurchaseRequisitionLine)._QuantityOrderProperty)
    End Sub

#End Region

#Region " Constructors "

    Protected Sub New()
      MyBase.New()
    End Sub

#End Region

#Region " Data Access & Factory Methods "

    Protected Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, _
                                               ByVal currencyDetails As CurrencyDetailInfo) _
                                               As SPPurchaseRequisitionLine

      ' DataPortal sends this to Child_Fetch, with the line type fixed to SP for OnFetch.
      Return DataPortal.FetchChild(Of SPPurchaseRequisitionLine)(edr, PurchaseLineType.SP, currencyDetails)
    End Function

    Protected Friend Shared Function NewObject() As SPPurchaseRequisitionLine
      Return DataPortal.CreateChild(Of SPPurchaseRequisitionLine)()
    End Function

    Protected Friend Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As SPPurchaseRequisitionLine
      Return DataPortal.CreateChild(Of SPPurchaseRequisitionLine)(source)
    End Function

    Private Overloads Sub Child_Create()
      ' LoadProperty sets the type without running rules or authorization, and setting it before
      ' the base create means base code already sees SP.
      LoadProperty(PurchaseLine(Of PurchaseRequisitionLine)._AccountTypeProperty, PurchaseLineType.SP)
      MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Create(ByVal source As IPurchaseTransactionLine)
      LoadProperty(PurchaseLine(Of PurchaseRequisitionLine)._AccountTypeProperty, PurchaseLineType.SP)

      ' Quantity, location and unit are copied directly; the rest of source is handed to
      ' MyBase.Child_Create.
      LoadProperty(PurchaseLine(Of PurchaseRequisitionLine)._QuantityOrderProperty, source.QuantityOrder)
      LoadProperty(PurchaseLine(Of PurchaseRequisitionLine)._LocationProperty, source.Location)
      LoadProperty(PurchaseLine(Of PurchaseRequisitionLine)._UnitOfMeasureProperty, source.UnitOfMeasure)

      MyBase.Child_Create(source)
    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, _
                            ByVal AccountType As PurchaseLineType, _
                            ByVal currencyDetails As CurrencyDetailInfo)

      OnFetch(edr, AccountType, currencyDetails)
    End Sub

    ''' <summary>
    ''' Insert and update share one path; both take the owning PurchaseRequisition.
    ''' </summary>
    Private Sub Child_Insert(ByVal parent As PurchaseRequisition)
      OnInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(ByVal parent As PurchaseRequisition)
      OnInsertUpdate(parent)
    End Sub

    ''' <summary>
    ''' Deletion is also passed to the base with the owning requisition.
    ''' </summary>
    Private Sub Child_DeleteSelf(ByVal parent As PurchaseRequisition)
      OnDeleteSelf(parent)
    End Sub

#End Region

  End Class

End Namespace
