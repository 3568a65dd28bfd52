' String length attribute limited to properties that passes only a maximum length to the framework
' check.
Imports System.ComponentModel.DataAnnotations

Namespace Validation

  <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)> _
  Public Class StringLengthAttribute
    Inherits ComponentModel.DataAnnotations.StringLengthAttribute


    Public Sub New(ByVal maximumLength As Int32)
      MyBase.New(maximumLength)
    End Sub

  End Class
End Namespace
