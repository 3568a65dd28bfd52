' Restricts a numeric property to the range from zero up to a maximum. The error message mentions
' the upper bound only when a maximum other than the type's largest value is given.
Imports System.ComponentModel.DataAnnotations

Namespace Validation

  <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)> _
  Public Class PositiveRangeAttribute
    Inherits ComponentModel.DataAnnotations.RangeAttribute

    Public Const ERROR_MESSAGE As String = "Value must be positive"
    Public Sub New()
      MyBase.New(0, Decimal.MaxValue)
      Me.ErrorMessage = ERROR_MESSAGE
    End Sub

    Public Sub New(Optional maximum As Double = Double.MaxValue)
      MyBase.New(0, maximum)
      ' For example, a maximum of 100 gives "Value must be positive and less than 100", while the
      ' default maximum gives the base text followed by a trailing space.
      Me.ErrorMessage = String.Format("{0} {1}", ERROR_MESSAGE, If(maximum = Double.MaxValue OrElse maximum = Decimal.MaxValue, "", String.Format("and less than {0}", maximum)))
    End Sub

    Public Sub New(Optional maximum As Int32 = Int32.MaxValue)
      MyBase.New(0, maximum)
      Me.ErrorMessage = String.Format("{0} {1}", ERROR_MESSAGE, If(maximum = Int32.MaxValue, "", String.Format("and less than {0}", maximum)))
    End Sub

    Public Overrides Function FormatErrorMessage(name As String) As String
      Return String.Format(Me.ErrorMessage, name)
    End Function

  End Class

End Namespace
