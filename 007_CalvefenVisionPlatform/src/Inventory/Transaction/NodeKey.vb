Namespace Inventory.Transaction

  ''' <summary>
  ''' Value-type key pairing a line id with an assembly component id; both are set only by the
  ''' constructor and cannot change afterwards.
  ''' </summary>
  <Serializable()>
  Public Structure NodeKey

    Public Sub New(ByVal LineId As Integer, ByVal AssemblyComponentId As String)
      _LineId = LineId
      _AssemblyComponentId = AssemblyComponentId
    End Sub

    Public ReadOnly Property LineId() As Integer
    Public ReadOnly Property AssemblyComponentId() As String

    ''' <summary>
    ''' Another object type throws InvalidCastException here. The VB string "=" treats Nothing and
    ''' "" as equal ids.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
      Dim castObj = CType(obj, NodeKey)
      If LineId = castObj.LineId AndAlso AssemblyComponentId = castObj.AssemblyComponentId Then
        Return True
      End If
      Return False
    End Function

    Public Shared Operator =(ByVal left As NodeKey, ByVal right As NodeKey) As Boolean
      ' Delegates to the overridden Equals, so the operator and the method always give the same
      ' answer for the same pair of keys.
      Return left.Equals(right)
    End Operator

    Public Shared Operator <>(ByVal left As NodeKey, ByVal right As NodeKey) As Boolean
      ' Defined as the negation of =, so the two operators can never disagree.
      Return Not (left = right)
    End Operator

  End Structure

End Namespace
