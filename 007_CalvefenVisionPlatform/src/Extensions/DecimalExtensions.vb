' Decimal helpers: division that returns a fallback when the denominator is zero, truncation at a
' decimal position, and a range check that accepts its bounds in either order.
Imports System.Runtime.CompilerServices

Namespace Extensions
    Public Module DecimalExtensions

        <Extension()>
        Public Function SafeDivide(Numerator As Decimal, Denominator As Decimal) As Decimal
            ' With no default given, a zero denominator returns the numerator itself, so
            ' 5.SafeDivide(0) gives 5.
            Return SafeDivide(Numerator, Denominator, Numerator)
        End Function

        <Extension()>
        Public Function SafeDivide(Numerator As Decimal, Denominator As Decimal, DefaultValue As Decimal) As Decimal
            ' Only an exact zero takes the fallback. Otherwise normal division applies, for
            ' example 10 / 4 gives 2.5.
            If Denominator = Decimal.Zero Then
                Return DefaultValue
            End If
            Return Numerator / Denominator
        End Function

        ''' <param name="Value">The decimal value to be truncated</param>
        ''' <param name="Precision">Integer value, the negative version of a round decimals</param>
        <Extension()> _
        Public Function PrecisionTruncate(Value As Decimal, Precision As Integer) As Decimal

            If Precision = 0 Then

                Throw New ArgumentOutOfRangeException("A value other than zero is required for precision")

            End If

            ' Precision 2 gives y = 100, so 3.14159 becomes 314.159, is truncated toward zero to
            ' 314, and returns 3.14. Precision -1 gives y = 0.1, so 1234 returns 1230.
            Dim y As Decimal = Convert.ToDecimal(Math.Pow(10, Precision))

            Return Math.Truncate(Value * y) / y

        End Function

        <Extension()> _
        Public Function Between(Value As Decimal, Value1 As Decimal, Value2 As Decimal) As Boolean
            ' Both bounds are inclusive and may arrive in either order, so 5.Between(10, 1) is
            ' True.
            If Value1 > Value2 Then
                Return Value >= Value2 AndAlso Value <= Value1
            Else
                Return Value >= Value1 AndAlso Value <= Value2
            End If
        End Function

    End Module

End Namespace
