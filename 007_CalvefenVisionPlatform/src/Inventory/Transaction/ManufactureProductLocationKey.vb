' Defines value-type composite keys that compare field by field. ProductLocationKey pairs a
' product with a location, and the engine totals used stock under it. ProductLocationLineKey adds
' unit of measure and line. The = and <> operators both go through Equals, so the two comparison
' styles agree.
Namespace Inventory.Transaction

  <Serializable()>
  Public Structure ProductLocationKey

    ''' <summary>
    ''' The parameter names match the properties, so the assignments go to the backing fields
    ''' directly.
    ''' </summary>
    Public Sub New(ByVal ProductId As Integer, ByVal LocationId As Integer)
      _ProductId = ProductId
      _LocationId = LocationId
    End Sub

    Public ReadOnly Property ProductId() As Integer
    Public ReadOnly Property LocationId() As Integer

    ''' <summary>
    ''' The argument is cast to this structure, so an object of another type raises
    ''' InvalidCastException instead of returning False.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      Dim castObj = CType(obj, ProductLocationKey)
      If ProductId = castObj.ProductId AndAlso LocationId = castObj.LocationId Then
        Return True
      End If
      Return False
    End Function

    Public Shared Operator =(ByVal left As ProductLocationKey, ByVal right As ProductLocationKey) As Boolean
      Return left.Equals(right)
    End Operator

    Public Shared Operator <>(ByVal left As ProductLocationKey, ByVal right As ProductLocationKey) As Boolean
      Return Not (left = right)
    End Operator

  End Structure

  <Serializable()>
  Public Structure ProductLocationLineKey

    Public Sub New(ByVal ProductId As Integer, ByVal LocationId As Integer, ByVal UnitOfMeasureId As Integer, ByVal LineId As Integer)
      _ProductId = ProductId
      _LocationId = LocationId
      _UnitOfMeasureId = UnitOfMeasureId
      _LineId = LineId
    End Sub

    Public ReadOnly Property ProductId() As Integer
    Public ReadOnly Property LocationId() As Integer
    Public ReadOnly Property UnitOfMeasureId() As Integer
    Public ReadOnly Property LineId() As Integer

    ''' <summary>
    ''' All four fields must match; keys that differ only in unit of measure or line are distinct.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      Dim castObj = CType(obj, ProductLocationLineKey)
      If ProductId = castObj.ProductId AndAlso LocationId = castObj.LocationId AndAlso UnitOfMeasureId = castObj.UnitOfMeasureId AndAlso LineId = castObj.LineId Then
        Return True
      End If
      Return False
    End Function

    Public Shared Operator =(ByVal left As ProductLocationLineKey, ByVal right As ProductLocationLineKey) As Boolean
      Return left.Equals(right)
    End Operator

    Public Shared Operator <>(ByVal left As ProductLocationLineKey, ByVal right As ProductLocationLineKey) As Boolean
      Return Not (left = right)
    End Operator

  End Structure

End Namespace
