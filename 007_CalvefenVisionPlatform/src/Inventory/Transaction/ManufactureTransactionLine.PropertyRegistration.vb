' Registers the CSLA property metadata for the generic manufacture transaction line. Each shared
' field below is the key that the getters, setters, validation rules and CanWriteProperty use to
' read, load or check a field. Shared fields of a generic class exist once per closed type, so
' each line type T gets its own set.
Imports System.ComponentModel.DataAnnotations.Schema
Imports Csla
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Transaction.Tracking
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory.Transaction

#Region " Manufacture Transaction Line "

    ''' <summary>
    ''' Generically represents a manufacture transaction line.
    ''' </summary>
    Partial Class ManufactureTransactionLine(Of T As ManufactureTransactionLine(Of T))
#Region " Properties "
        ''' <summary>
        ''' Must have these so can share commmon methods
        ''' </summary>
        <NotUndoable()>
        Protected Shared ReadOnly _TrackingProperty As PropertyInfo(Of TransactionLineTracking) = RegisterProperty(Of TransactionLineTracking)(Function(c) c.Tracking)
        ''' <summary>
        ''' Read-only outside the class. It is set through LoadProperty, as Copy and CloneAsNew do
        ''' with GetNextId.
        ''' </summary>
        Protected Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Most rule chains start here: UpdateAssemblyRelatedProperties runs at priority 0, then
        ''' IsValidAssembly and SetDefaultUoM at priority 1, and DestinationLocation is rechecked as
        ''' a dependent.
        ''' </summary>
        Protected Shared ReadOnly _AssemblyProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Assembly)
        ''' <summary>
        ''' When this holds 0, the Product getter loads AssemblyDetails.ProductId into it.
        ''' </summary>
        Protected Shared ReadOnly _ProductProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Product)
        Protected Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' The Quantity setter rounds to 4 places away from zero, so 1.23455 is stored as 1.2346.
        ''' </summary>
        Protected Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        ''' <summary>
        ''' WarnWhenQuantityChanged compares this with the rounded Quantity times
        ''' UnitOfMeasureFactor.
        ''' </summary>
        Protected Shared ReadOnly _MaterialBaseQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.MaterialBaseQuantity)
        ''' <summary>
        ''' Has no public setter. The QuantityChanged rule or PopulateLineData fills it.
        ''' </summary>
        Protected Shared ReadOnly _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCost)
        Protected Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)
        Protected Shared ReadOnly _DestinationLocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DestinationLocation)
        Protected Shared ReadOnly _SourceLocationProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceLocation)
        Protected Shared ReadOnly _StockValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.StockValue)
        Protected Shared ReadOnly _ExtendedPropertiesProperty As PropertyInfo(Of ExtendedPropertyList) = RegisterProperty(Of ExtendedPropertyList)(Function(c) c.ExtendedProperties)
        ''' <summary>
        ''' Non-zero marks a line populated from a manufacture order. ValueMustBePositive then
        ''' accepts a zero quantity.
        ''' </summary>
        Protected Shared ReadOnly _SourceOrderIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderId)
        Protected Shared ReadOnly _SourceOrderLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceOrderLineId)
        Protected Shared ReadOnly _QuantityOrderedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityOrdered)
        Protected Shared ReadOnly _QuantityIssuedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityIssued)
        Protected Shared ReadOnly _QuantityReturnedProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.QuantityReturned)
        Protected Shared ReadOnly _UnitOfMeasureProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.UnitOfMeasure)
        ''' <summary>
        ''' Child_Create starts it at 1, and IsValidUoM reloads it. CanWriteProperty always refuses
        ''' edits. With quantity 2.5 and factor 12, BaseQuantity is 30.
        ''' </summary>
        Protected Shared ReadOnly _UnitOfMeasureFactorProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitOfMeasureFactor)
        Protected Shared ReadOnly _SetupAndTeardownUnitCostProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.SetupAndTeardownUnitCost)
        ''' <summary>
        ''' The setter rounds a value to 4 places and leaves Nothing as Nothing.
        ''' </summary>
        Protected Shared ReadOnly _SetupAndTeardownCostProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.SetupAndTeardownCost)

#End Region

    End Class

#End Region

End Namespace
