' Generates a run of reference numbers from a first number. It splits off the trailing digits and
' counts up from them, keeping the prefix and the zero padding. Item computes any entry on demand,
' Last gives the final one, and the nested RefNumberEnum walks indexes 0 to count − 1 so the class
' works in For Each. nextNumber builds a two-item run and returns its second item.
Imports System.Text.RegularExpressions

Namespace Core.Tracking

    <Serializable()> _
    Public Class ReferenceNumbers
        Implements IEnumerable(Of String)

#Region " Member Variables "

        Private prefix As String
        Private baseNumber As Decimal = 0
        Private padlength As Integer
        Private count As Integer
#End Region

#Region " Constructor "

        ''' <summary>
        ''' Leaves count at 0, so enumerating an instance made this way yields nothing.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' "INV0099" with count 3 gives padlength 4, prefix "INV" and base 99, producing INV0099,
        ''' INV0100, INV0101. With no trailing digits, as in "ABC", padlength and base both stay 0.
        ''' </summary>
        Public Sub New(ByVal firstNumber As String, ByVal count As Integer)
            Dim num = Regex.Match(firstNumber, "\d*$").Length
            padlength = num
            prefix = firstNumber.Substring(0, firstNumber.Length - num)
            If padlength > 0 Then
                baseNumber = Convert.ToDecimal(firstNumber.Substring(prefix.Length))
            End If
            Me.count = count
        End Sub

#End Region

#Region " Methods "

        Public Shared Function nextNumber(ByVal previousNumber As String) As String
            Return New ReferenceNumbers(previousNumber, 2).Last
        End Function

#End Region

#Region " Enumerators "

        ''' <summary>
        ''' Padding sets a minimum width, so the number can grow past it: after "A99" comes "A100".
        ''' Only the first item of a start with no digits returns the bare prefix; "ABC" then
        ''' continues as ABC1, ABC2.
        ''' </summary>
        Public Overloads Function Item(ByVal index As Integer) As String
            If baseNumber + index = 0 And padlength = 0 Then
                Return prefix
            Else
                Return prefix & (baseNumber + index).ToString.PadLeft(padlength, "0"c)
            End If
        End Function

        Public Function Last() As String
            Return Item(count - 1)
        End Function

#End Region

#Region " IEnumerable "

        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of String) Implements System.Collections.Generic.IEnumerable(Of String).GetEnumerator
            Return New RefNumberEnum(Me)
        End Function

        Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New RefNumberEnum(Me)
        End Function

#End Region

#Region " Ref Number Enum "

        Public Class RefNumberEnum
            Implements IEnumerator(Of String)

#Region " Declarations "

            Private ReadOnly numbers As ReferenceNumbers
            Private index As Integer = -1

#End Region

#Region " Constructor "

            Public Sub New(ByVal numbers As ReferenceNumbers)
                Me.numbers = numbers
            End Sub

#End Region

#Region " IEnumerator<String> "

            Public ReadOnly Property Current() As String Implements System.Collections.Generic.IEnumerator(Of String).Current
                Get
                    Return numbers.Item(index)
                End Get
            End Property

            Private ReadOnly Property Current1() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return numbers.Item(index)
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                ' Stops once index reaches count − 1. A count of 0 therefore yields nothing,
                ' because the first call finds index already at −1.
                If index = numbers.count - 1 Then
                    Return False
                End If
                index += 1
                Return True
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                index = -1
            End Sub

            Public Sub Dispose() Implements System.IDisposable.Dispose
                ' Do nothing
            End Sub

#End Region

        End Class

#End Region

    End Class


End Namespace
