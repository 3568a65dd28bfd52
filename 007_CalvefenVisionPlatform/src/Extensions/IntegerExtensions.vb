' Inclusive integer range test that accepts its bounds in either order, so 3.Between(5, 1) checks
' 1 ≤ 3 ≤ 5 and returns True.
Imports System.Runtime.CompilerServices

Namespace Extensions

    Public Module IntegerExtensions

        <Extension()>
        Public Function Between(ByVal value As Integer, ByVal value1 As Integer, ByVal value2 As Integer) As Boolean 
            If value1 > value2 Then 
                Return value >= value2 AndAlso value <= value1 
            Else 
                Return value >= value1 AndAlso value <= value2 
            End If 
        End Function 
    End Module
End Namespace
