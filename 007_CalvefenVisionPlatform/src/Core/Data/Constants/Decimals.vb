Namespace Core.Data.Constants
    ''' <summary>
    ''' Decimal places that values are rounded to on entry.
    ''' </summary>
    Public Class Decimals
        ''' <summary>
        ''' Markup percentages keep 4 places, as on ProductPrice.
        ''' </summary>
        Public Const Percentages As Integer = 4
    End Class
End Namespace
