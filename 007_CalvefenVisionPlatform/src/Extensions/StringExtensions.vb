' Extension helpers for strings: converting between field names and spaced display names, testing
' a value against several candidates at once, and replacing text under a chosen StringComparison.
' Each method stands alone and keeps no shared state.
Imports System.Text
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System
Imports System.Text.RegularExpressions
Namespace Extensions
''' <summary>
''' Extension methods for String manipulation
''' </summary>
Public Module StringExtensions

    ''' <summary>
    ''' Returns the first two characters of a regex match with a space between them, so a match must
    ''' be at least two characters long or the indexing throws.
    ''' </summary>
    Private Function SpaceMatch(ByVal match As Match) As String
        Dim text As String = match.ToString()
        Return String.Format("{0} {1}", text(0), text(1))
    End Function

    ''' <summary>
    ''' Only removes spaces, so for a name like "Order Id 2" it reverses ToFriendlyName's output and
    ''' gives back "OrderId2".
    ''' </summary>
    <Extension()>
    Public Function ToFieldName(friendlyName As String) As String
        Return friendlyName.Replace(" ", "")
    End Function
    ''' <summary>
    ''' Inserts a space at a lower-to-upper change, or where a letter meets a digit. For example,
    ''' "OrderId2" becomes "Order Id 2", while "XMLFile" stays unchanged because an upper-case
    ''' letter after another upper-case letter adds no space.
    ''' </summary>
    <Extension()>
    Public Function ToFriendlyName(fieldName As String) As String
        ' A Nothing input is returned as Nothing, and an empty one returns "".
        If fieldName Is Nothing Then
            Return fieldName
        End If

        Dim letters As Char() = fieldName.ToCharArray()
        If letters.Length = 0 Then
            Return ""
        End If

        Dim result As StringBuilder = New StringBuilder()
        result.Append(letters(0))
        Dim previousLetter As Char = letters(0)

        For i As Integer = 1 To letters.Length - 1
            Dim letter As Char = letters(i)

            If (Char.IsUpper(letter) And Char.IsLower(previousLetter)) Or ((Char.IsDigit(letter) <> Char.IsDigit(previousLetter)) And Char.IsLetter(letter) <> Char.IsLetter(previousLetter)) Then
                result.Append(" "c)
            End If

            result.Append(letter)
            previousLetter = letter
        Next

        Return result.ToString()
    End Function
    ''' <summary>
    ''' True as soon as any candidate occurs inside the value. The ignore-case path upper-cases both
    ''' strings before comparing, and an empty candidate list returns False.
    ''' </summary>
    <Extension()>
    Public Function Contains(value As String, ignoreCase As Boolean, ParamArray comparissionList As String()) As Boolean
        For Each element As String In comparissionList
            If ignoreCase AndAlso value.ToUpper().Contains(element.ToUpper()) Then
                Return True
            ElseIf Not ignoreCase AndAlso value.Contains(element) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Uses an ordinal comparison, ignoring case only when asked, and returns True on the first
    ''' exact match. With no candidates it returns False.
    ''' </summary>
    <Extension()>
    Public Function [Equals](value As String, ignoreCase As Boolean, ParamArray comparissionList As String()) As Boolean
        For Each element As String In comparissionList
            If String.Equals(value, element, If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Works like String.Replace but honours comparisonType. For example, "aXbx" with "x" replaced
    ''' by "-" under OrdinalIgnoreCase gives "a-b-".
    ''' </summary>
    <Extension()>
    Public Function Replace(ByVal value As String, ByVal oldValue As String, ByVal newValue As String, ByVal comparisonType As StringComparison) As String
        If value Is Nothing Then
            Return Nothing
        End If

        If String.IsNullOrEmpty(oldValue) Then
            Return value
        End If


        ' This is only the starting capacity, capped at 4096, and the builder grows as needed.
        Dim result As New StringBuilder(Math.Min(4096, value.Length))
        Dim startingPos As Integer = 0

        While True
            Dim indexOf As Integer = value.IndexOf(oldValue, startingPos, comparisonType)
            If indexOf < 0 Then
                Exit While
            End If

            result.Append(value, startingPos, indexOf - startingPos)
            result.Append(newValue)
            ' Searching resumes after the matched text, so inserted replacement text is never
            ' searched again and overlapping matches are not replaced twice.
            startingPos = indexOf + oldValue.Length
        End While

        ' Copies whatever follows the last match; if nothing matched, this copies the whole value.
        result.Append(value, startingPos, value.Length - startingPos)

        Return result.ToString()
    End Function
End Module
End Namespace
