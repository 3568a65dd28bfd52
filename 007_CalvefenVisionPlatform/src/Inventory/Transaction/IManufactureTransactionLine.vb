Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Core.ExtendedProperties

Namespace Inventory.Transaction

    ''' <summary>
    ''' Also inherits IProductDetail, so implementers must expose ProductDetails as well.
    ''' </summary>
    Public Interface IManufactureTransactionLine
        Inherits ITransactionLine
        Inherits IProductDetail
        ReadOnly Property Id() As Integer

        Property Assembly As Integer

        Property Product As Integer
        Property UnitOfMeasure As Integer
        ReadOnly Property UnitOfMeasureFactor As Decimal
        Property Description As String

        Property DestinationLocation As Integer
        Property SourceLocation As Integer
        ''' <summary>
        ''' For the assembly, this is the quantity produced.
        ''' The quantity obtained from the inventory transfer line for the destination storeage.
        ''' This includes the value in process materials, transfer line setup/teardown labour, transfer line overheads.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Property Quantity As Decimal

        ''' <summary>
        ''' For stock used at the source location.
        ''' For Each Material:
        ''' 	This value comes from Quantity Needed * BaseQuantityManufacture
        ''' 	Quantity Needed is not a property on the material line, but we could get it from the Material Line Template Source Quantity.
        ''' 	When there is no Material Line Template Source, the quantity needed is the BaseQuantityManufacture
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Property MaterialBaseQuantity As Decimal
        ''' <summary>
        ''' StockValue, UnitCost and Total are read-only on this interface.
        ''' </summary>
        ReadOnly Property StockValue As Decimal
        ReadOnly Property UnitCost As Decimal

        ReadOnly Property Total As Decimal

        ReadOnly Property LineNo() As Integer

        Property Tracking As TransactionLineTracking
        ''' <summary>
        ''' A separate settable flag next to Tracking.
        ''' </summary>
        Property TrackingIsChanging As Boolean

        ReadOnly Property StockIn() As Boolean

        ReadOnly Property ExtendedProperties() As ExtendedPropertyList

        ''' <summary>
        ''' The order quantities are read-only. SourceOrderId and SourceOrderLineId link the line to
        ''' its order.
        ''' </summary>
        ReadOnly Property QuantityOrdered() As Decimal
        ReadOnly Property QuantityIssued() As Decimal
        ReadOnly Property QuantityReturned() As Decimal
        ReadOnly Property QuantityNetIssued() As Decimal
        Property SourceOrderId() As Integer
        Property SourceOrderLineId() As Integer
        ''' <summary>
        ''' Takes the order line as IManufactureTransactionLine, mirroring the sales line method.
        ''' </summary>
        Sub UpdateTransactedQuantities(ByVal Order As IManufactureTransactionLine)
        Sub PopulateLineData(ByVal source As IManufactureTransaction, ByVal parentType As Type, ByVal line As IManufactureTransactionLine)
        Sub ValidateNewLine()

        ''' <summary>
        ''' Nullable, so Nothing is possible. In VB, arithmetic on a nullable that holds Nothing
        ''' gives Nothing, so callers must handle it before totalling.
        ''' </summary>
        ReadOnly Property SetupAndTeardownUnitCost As Decimal?
        ReadOnly Property SetupAndTeardownCost As Decimal?
    End Interface

End Namespace
