Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common.Transaction
  ''' <summary>
  ''' Every member is read-only, so code holding a line through this interface can read its values
  ''' but not change them.
  ''' </summary>
  Public Interface IMaterialsLine
    ReadOnly Property Id As Integer
    ReadOnly Property LineNo As Integer
    ReadOnly Property Assembly As Integer
    ReadOnly Property Location As Integer
    ReadOnly Property Account As Integer
    ''' <summary>
    ''' Quantity, UnitOfMeasureFactor and BaseQuantityManufacture are Decimal, so fractional amounts
    ''' are representable.
    ''' </summary>
    ReadOnly Property Quantity As Decimal
    ReadOnly Property Description As String
    ReadOnly Property UnitOfMeasureFactor As Decimal
    ReadOnly Property BaseQuantityManufacture As Decimal
    ''' <summary>
    ''' ParentTransactionType records which transaction type owns the line.
    ''' </summary>
    ReadOnly Property ParentTransactionType As TransactionType
  End Interface
End Namespace
