Imports System.Runtime.CompilerServices

Namespace Extensions

    Public Module DateExtensions

        ''' <summary>
        ''' Will determine if a date value is between two specified dates.
        ''' The ordering of <paramref name="value1"/> and <paramref name="value2"/> is irrelevant.
        ''' </summary>
        <Extension()>
        Public Function Between(ByVal value As Date, ByVal value1 As Date, ByVal value2 As Date) As Boolean
            ' Both bounds are inclusive, and swapping them gives the same result. For example, a
            ' date equal to value2 is inside.
            If value1 > value2 Then
                Return value >= value2 AndAlso value <= value1
            Else
                Return value >= value1 AndAlso value <= value2
            End If
        End Function
    End Module
End Namespace
