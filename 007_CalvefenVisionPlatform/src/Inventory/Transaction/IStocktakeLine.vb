' Declares one stocktake line, combining the tracking and IIC line contracts with product,
' location, quantity, on-hand quantity and value, unit cost, an Include flag and display strings.
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Inventory.Transaction

    Public Interface IStocktakeLine
        Inherits ITrackingTransactionLine
        Inherits IICTransactionLine

        ReadOnly Property LineNo() As Integer
        ReadOnly Property Product() As Integer

        ''' <summary>
        ''' UnitCost and Include are settable, as is Quantity below, while LastCost,
        ''' OriginalUnitCost and the on-hand figures are read-only.
        ''' </summary>
        Property UnitCost() As Decimal
        Property Include() As Boolean

        ReadOnly Property Location() As Integer
        Property Quantity() As Decimal
        ReadOnly Property QuantityOnHand() As Decimal
        ReadOnly Property ValueOnHand() As Decimal

        ReadOnly Property Group() As Integer
        ReadOnly Property SortCode() As Integer

        ReadOnly Property TotalCost() As Decimal

        ''' <summary>
        ''' CostingMethod returns the InventoryCostingMethod enum, and CostingMethodDescription
        ''' below returns a string for it.
        ''' </summary>
        ReadOnly Property LastCost() As Decimal
        ReadOnly Property OriginalUnitCost() As Decimal
        ReadOnly Property CostingMethod() As InventoryCostingMethod

        ReadOnly Property ProductCode() As String
        ReadOnly Property ProductDescription() As String
        ReadOnly Property Bin() As String
        ReadOnly Property ProductSortCodeAndDescription() As String
        ReadOnly Property ProductGroupCodeAndDescription() As String
        ReadOnly Property CostingMethodDescription() As String

    End Interface

End Namespace
