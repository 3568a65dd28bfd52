' Regex validation attribute that takes either a literal pattern or a named pattern, which the
' helper module maps to a regex string. For named patterns, the error message spells out the
' pattern name.
Imports System.ComponentModel.DataAnnotations
Imports System.Text.RegularExpressions

Namespace Validation

  <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)> _
  Public Class RegularExpressionAttribute
    Inherits System.ComponentModel.DataAnnotations.RegularExpressionAttribute
    Private _pattern As RegExPatterns = RegExPatterns.None
    Public Sub New(ByVal pattern As String)
      MyBase.New(pattern)
    End Sub
    Public Sub New(ByVal pattern As RegExPatterns)
      MyBase.New(HelperFunctions.GetRegExPattern(pattern))
      _pattern = pattern
    End Sub

    Public Overrides Function FormatErrorMessage(name As String) As String
      If _pattern <> RegExPatterns.None Then
        ' The replacement inserts a space at each break from lower case to upper case, so
        ' AccountNumber becomes "Account Number".
        Return String.Format("The field {0} Is Not In {1} format.", name, Regex.Replace(_pattern.ToString, "([a-z](?=[A-Z])|[A-Z](?=[A-Z][a-z]))", "$1 "))
      Else
        Return MyBase.FormatErrorMessage(name)
      End If
    End Function

  End Class

  Public Module HelperFunctions
    Public Function GetRegExPattern(pattern As RegExPatterns) As String
      Select Case pattern
        Case RegExPatterns.Email
          ' Needs non-empty parts that contain no dots, commas, semicolons or at signs, with at
          ' least one dot after the at sign.
          Return "^[^.,;@]+(\.[^.,;@]+)*@[^.,;@]+(\.[^.,;@]+)+$"
        Case RegExPatterns.AccountNumber
          Return "^[a-zA-Z0-9- ]{1,25}$"
        Case Else
          Return String.Empty
      End Select
    End Function

  End Module

End Namespace
