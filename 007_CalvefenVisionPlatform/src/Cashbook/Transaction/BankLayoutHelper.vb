Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Cashbook.Transaction

    ''' <summary>
    ''' Formatting helpers that the generated bank file formatters call (see BankLayoutInfoList).
    ''' </summary>
    Public NotInheritable Class BankLayoutHelper

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Fits a value into a fixed-width field: cut to the length, then padded on the side the
        ''' alignment names with spaces or zeroes. None only cuts.
        ''' </summary>
        Public Shared Function Align(ByVal value As String, ByVal alignment As BankAlignment, ByVal length As Integer) As String
            If value Is Nothing Then value = ""
            If value.Length > length Then value = value.Substring(0, length)
            Select Case alignment
                Case BankAlignment.LeftAlignFillWithSpaces : Return value.PadRight(length, " "c)
                Case BankAlignment.LeftAlignFillWithZeroes : Return value.PadRight(length, "0"c)
                Case BankAlignment.RightAlignFillWithSpaces : Return value.PadLeft(length, " "c)
                Case BankAlignment.RightAlignFillWithZeroes : Return value.PadLeft(length, "0"c)
                Case Else : Return value
            End Select
        End Function

        ''' <summary>
        ''' The "ND" format: an amount in cents with no decimal point, e.g. 12.34 gives "1234".
        ''' </summary>
        Public Shared Function FormatND(ByVal value As Decimal) As String
            Return Math.Round(value * 100D, MidpointRounding.AwayFromZero).ToString("0")
        End Function

    End Class

End Namespace
