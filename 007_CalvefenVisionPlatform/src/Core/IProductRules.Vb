Imports Csla.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Inventory

Namespace Core
  Public Interface IProductRules
    Inherits IEditableBusinessObject

    ReadOnly Property Id() As Integer
    ReadOnly Property Code() As String
    ReadOnly Property IsActive() As Boolean

    ReadOnly Property CostingMethod() As InventoryCostingMethod
    ReadOnly Property IsDiminishingStock() As Boolean

    ReadOnly Property GroupDetails() As ProductGroupDetailInfo

    ReadOnly Property AllowTrackingOnStockIn() As Boolean
    ReadOnly Property AllowTrackingOnStockOut() As Boolean
    ReadOnly Property IsSerialTracked() As Boolean
    ReadOnly Property IsLotTracked() As Boolean
    ReadOnly Property AllowNegativeStock() As Boolean

    ReadOnly Property LastCost() As Decimal
    ReadOnly Property StandardCost() As Decimal
    ReadOnly Property PostingMethod As InventoryPostByMethod

  End Interface
End Namespace
