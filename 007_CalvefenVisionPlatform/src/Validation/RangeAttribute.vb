' Range attribute limited to properties that passes double, integer or typed string bounds
' straight to the framework range check, with no change to its message or behaviour.
Imports System.ComponentModel.DataAnnotations

Namespace Validation

  <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)> _
  Public Class RangeAttribute
    Inherits ComponentModel.DataAnnotations.RangeAttribute
    Public Sub New(ByVal minimum As Double, ByVal maximum As Double)
      MyBase.New(minimum, maximum)
    End Sub

    Public Sub New(ByVal minimum As Int32, ByVal maximum As Int32)
      MyBase.New(minimum, maximum)
    End Sub

    Public Sub New(type As Type, minimum As String, maximum As String)
      MyBase.New(type, minimum, maximum)
    End Sub
  End Class

End Namespace
