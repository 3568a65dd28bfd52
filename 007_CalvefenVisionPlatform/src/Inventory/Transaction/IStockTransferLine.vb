' Declares one stock transfer line on top of ITransactionLine: product, source and destination
' ids, cost centre, stage and cost category ids, unit of measure, quantity, cost and charge, plus
' read-only unit and original costs, destination stock value, transfer type and tracking details.
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.Enumerations


Namespace Inventory.Transaction

    Public Interface IStockTransferLine
        Inherits ITransactionLine

        ReadOnly Property LineNo() As Integer
        Property Product() As Integer
        Property Source() As Integer
        Property Destination() As Integer
        Property CostCentre() As Integer
        Property Stage() As Integer
        Property CostCategory() As Integer
        Property UnitOfMeasure() As Integer
        ReadOnly Property UnitOfMeasureFactor() As Decimal
        ReadOnly Property BaseQuantity() As Decimal
        Property Quantity() As Decimal
        Property Cost() As Decimal
        Property Charge() As Decimal
        ReadOnly Property UnitCost() As Decimal
        ReadOnly Property OriginalCost() As Decimal
        ReadOnly Property OriginalUnitCost() As Decimal
        ReadOnly Property DestinationStockValue() As Decimal
        Property TransferType() As TransferType
        Property Tracking() As TransactionLineTracking

        Sub ValidateNewLine()
        ''' <summary>
        ''' Takes only a line id, whereas the sales line version also takes a TransactionType.
        ''' </summary>
        Sub DeleteOldTrackingDetails(ByVal transactionLineId As Integer)
    End Interface

End Namespace
