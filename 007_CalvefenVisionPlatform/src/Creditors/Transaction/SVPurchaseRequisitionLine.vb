' Represents a purchase requisition line that reads service request details by Account and product
' details by Account2, adding cached lookups, product-based totals, write permissions and rules on
' top of PurchaseRequisitionLine. Detail properties look up the shared DetailInfoCache with the
' line's current field values on every read. Several properties are wired to UpdateCharge, and
' Location can never be written. Instances are made only through the Friend factories, which go
' through the CSLA DataPortal to the private Child_ methods. Those methods set the line type to SV
' and pass loading, saving and deleting to the base OnFetch, OnInsertUpdate and OnDeleteSelf.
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
Imports Calvefen.Vision.Platform.Service
Imports Calvefen.Vision.Platform.Service.Transaction
Imports Calvefen.Vision.Platform.Validation

Namespace Creditors.Transaction

  <Serializable>
  Public NotInheritable Class SVPurchaseRequisitionLine
    Inherits PurchaseRequisitionLine
    Implements IServiceRequestDetail, IProductDetail

#Region " Properties "

#Region " Cached Object Properties "

    Public ReadOnly Property ServiceRequestDetails() As ServiceRequestDetailInfo Implements IServiceRequestDetail.ServiceRequestDetails
      Get
        ' Looked up on every read by Account and never stored, so a changed Account shows at once.
        Return DetailInfoCache.GetCache().GetObject(Of ServiceRequestDetailInfo)(Me.Account)
      End Get
    End Property

    Public ReadOnly Property ProductDetails() As ProductDetailInfo Implements IProductDetail.ProductDetails
      Get
        ' UnitOfMeasureFactor, TotalVolume, TotalWeight and ExtendedDescription all read through
        ' this, each doing a fresh cache lookup by Account2.
        Return DetailInfoCache.GetCache().GetObject(Of ProductDetailInfo)(Me.Account2)
      End Get
    End Property

    Public ReadOnly Property UnitOfMeasureDetails() As UnitOfMeasureDetailInfo
      Get
        Return DetailInfoCache.GetCache().GetObject(Of UnitOfMeasureDetailInfo)(Me.UnitOfMeasure)
      End Get
    End Property

    Public Overrides ReadOnly Property UnitOfMeasureFactor() As Decimal
      Get
        ' Factor of the current UnitOfMeasure within the product's own unit list, so it changes
        ' when either Account2 or UnitOfMeasure changes.
        Return ProductDetails.ProductUnitOfMeasures.GetProductUnitOfMeasureFactor(UnitOfMeasure)
      End Get
    End Property

#End Region

#Region " Total Properties "

    Public Overrides ReadOnly Property TotalVolume As Volume
      Get
        ' With no product volume the base total is used; otherwise BaseQuantity times the per-unit
        ' volume, e.g. BaseQuantity 10 at 0.2 per unit gives 2 in the product's measure.
        Return If(ProductDetails.Volume Is Nothing, MyBase.TotalVolume, _
          New Volume With {.Value = BaseQuantity * ProductDetails.Volume.Value, _
                           .Measure = ProductDetails.Volume.Measure})
      End Get
    End Property

    Public Overrides ReadOnly Property TotalWeight As Mass
      Get
        ' Same pattern using the product's mass, e.g. BaseQuantity 3 at 1.5 per unit gives 4.5.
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

    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
      ' Location is never relevant to a service purchase requisition line
      If propertyName.Equals(PurchaseLine(Of PurchaseRequisitionLine)._LocationProperty.Name) Then
        Return False

      ElseIf propertyName.Equals(PurchaseLine(Of PurchaseRequisitionLine)._ChargeProperty.Name) Then
        Return True

      ElseIf propertyName.Equals(PurchaseLine(Of PurchaseRequisitionLine)._Account2Property.Name) OrElse _
             (propertyName.Equals(PurchaseLine(Of PurchaseRequisitionLine)._UnitOfMeasureProperty.Name) AndAlso Not LineUsed) Then
        Return True

      Else
        Return MyBase.CanWriteProperty(propertyName)
      End If

    End Function

#End Region

#Region " Validation Rules "

    Protected Overrides Sub AddBusinessRules()
      MyBase.AddBusinessRules()

      ' On Account, ValidateServiceRequest at priority 0 runs before
      ' UpdateServiceRequestRelatedProperties and UpdateCharge at 2.
      ValidationRules.AddRule(Of SVPurchaseRequisitionLine)(AddressOf ValidateServiceRequest, PurchaseLine(Of PurchaseRequisitionLine)._AccountProperty, 0)
      ValidationRules.AddRule(Of SVPurchaseRequisitionLine)(AddressOf UpdateServiceRequestRelatedProperties, PurchaseLine(Of PurchaseRequisitionLine)._AccountProperty, 2)
      ' UpdateCharge is registered at priority 2 on QuantityOrder, Account2, Account,
      ' UnitOfMeasure and Charge, so it reruns after an edit to any of them.
      ValidationRules.AddRule(Of SVPurchaseRequisitionLine)(AddressOf UpdateCharge, PurchaseLine(Of PurchaseRequisitionLine)._QuantityOrderProperty, 2)
      ValidationRules.AddRule(Of SVPurchaseRequisitionLine)(AddressOf UpdateCharge, PurchaseLine(Of PurchaseRequisitionLine)._Account2Property, 2)
      ValidationRules.AddRule(Of SVPurchaseRequisitionLine)(AddressOf UpdateCharge, PurchaseLine(Of PurchaseRequisitionLine)._AccountProperty, 2)
      ValidationRules.AddRule(Of SVPurchaseRequisitionLine)(AddressOf UpdateCharge, PurchaseLine(Of PurchaseRequisitionLine)._UnitOfMeasureProperty, 2)
      ValidationRules.AddRule(Of SVPurchaseRequisitionLine)(AddressOf UpdateCharge, PurchaseLine(Of PurchaseRequisitionLine)._ChargeProperty, 2)
      ' On Account2 the order is: required check at -1, ValidPurchaseProduct at 0,
      ' ValidServiceProduct and UpdateProductRelatedProperties at 1, then the cost and charge
      ' updates at 2.
      ValidationRules.AddRule(Of IPurchaseTransactionLine)(AddressOf Account2Required, PurchaseLine(Of PurchaseRequisitionLine)._Account2Property, -1)
      ValidationRules.AddRule(Of SVPurchaseRequisitionLine)(AddressOf CommonRules.ValidPurchaseProduct, PurchaseLine(Of PurchaseRequisitionLine)._Account2Property, 0)
      ValidationRules.AddRule(Of SVPurchaseRequisitionLine)(AddressOf CommonRules.ValidServiceProduct, PurchaseLine(Of PurchaseRequisitionLine)._Account2Property, 1)
      ' Priority 5 places this after the QuantityOrder cost update at 1 and UpdateCharge at 2.
      ValidationRules.AddRule(Of SVPurchaseRequisitionLine)(AddressOf CheckStopPurchaseOrder, PurchaseLine(Of PurchaseRequisitionLine)._QuantityOrderProperty, 5)
      ValidationRules.AddRule(Of SVPurchaseRequisitionLine)(AddressOf UpdateProductRelatedProperties, PurchaseLine(Of PurchaseRequisitionLine)._Account2Property, 1)
      ValidationRules.AddRule(Of SVPurchaseRequisitionLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseRequisitionLine)._Account2Property, 2)
      ValidationRules.AddRule(Of SVPurchaseRequisitionLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseRequisitionLine)._QuantityOrderProperty, 1)
      ValidationRules.AddRule(Of SVPurchaseRequisitionLine)(AddressOf UpdateProductCostProperties, PurchaseLine(Of PurchaseRequisitionLine)._UnitOfMeasureProperty, 2)
      ' No location rule is registered here, which matches Location never being writable on this
      ' line.
      ValidationRules.AddRule(Of SVPurchaseRequisitionLine)(AddressOf ValidateUOM, PurchaseLine(Of PurchaseRequisitionLine)._UnitOfMeasureProperty)

      ' A change to Account2 also reruns the QuantityOrder rules, including CheckStopPurchaseOrder
      ' and the QuantityOrder cost and charge updates.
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
                                               As SVPurchaseRequisitionLine

      ' DataPortal sends this to Child_Fetch, with the line type fixed to SV for OnFetch.
      Return DataPortal.FetchChild(Of SVPurchaseRequisitionLine)(edr, PurchaseLineType.SV, currencyDetails)
    End Function

    Protected Friend Shared Function NewObject() As SVPurchaseRequisitionLine
      Return DataPortal.CreateChild(Of SVPurchaseRequisitionLine)()
    End Function

    Protected Friend Shared Function NewObject(ByVal source As IPurchaseTransactionLine) As SVPurchaseRequisitionLine
      Return DataPortal.CreateChild(Of SVPurchaseRequisitionLine)(source)
    End Function

    Private Overloads Sub Child_Create()
      ' LoadProperty sets the type without running rules, and setting it before the base create
      ' means base code already sees SV.
      LoadProperty(PurchaseLine(Of PurchaseRequisitionLine)._AccountTypeProperty, PurchaseLineType.SV)
      MyBase.Child_Create()
    End Sub

    Private Overloads Sub Child_Create(ByVal source As IPurchaseTransactionLine)
      LoadProperty(PurchaseLine(Of PurchaseRequisitionLine)._AccountTypeProperty, PurchaseLineType.SV)

      ' Only QuantityOrder is copied directly from source, unlike the SP line, which also copies
      ' Location and UnitOfMeasure; source is then passed to the base create.
      LoadProperty(PurchaseLine(Of PurchaseRequisitionLine)._QuantityOrderProperty, source.QuantityOrder)

      MyBase.Child_Create(source)
    End Sub

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, _
                            ByVal accountType As PurchaseLineType, _
                            ByVal currencyDetails As CurrencyDetailInfo)

      OnFetch(edr, accountType, currencyDetails)
    End Sub

    ''' <summary>
    ''' Insert and update share OnInsertUpdate; both take the owning PurchaseRequisition.
    ''' </summary>
    Private Sub Child_Insert(ByVal parent As PurchaseRequisition)
      OnInsertUpdate(parent)
    End Sub

    Private Sub Child_Update(ByVal parent As PurchaseRequisition)
      OnInsertUpdate(parent)
    End Sub

    ''' <summary>
    ''' Deletion is passed to the base along with the owning requisition.
    ''' </summary>
    Private Sub Child_DeleteSelf(ByVal parent As PurchaseRequisition)
      OnDeleteSelf(parent)
    End Sub

#End Region

  End Class

End Namespace
