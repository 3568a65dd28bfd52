' Validates a date property against a lower bound. Null passes or fails according to a flag, a
' Date passes only when it is strictly later than the bound, and any other type fails. The
' parameterless form uses 1 January 1900 and allows null.
Imports System.ComponentModel.DataAnnotations

Namespace Validation

  <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)> _
  Public Class MinDateAttribute
    Inherits ValidationAttribute
    Private _minimumDate As Date = New Date(1900, 1, 1)
    Private _allowNull As Boolean = True
    ''' <summary>
    ''' Creates a new instance of this attribute.
    ''' </summary>
    Public Sub New()
      ErrorMessage = String.Format("Date must be greater than {0}", _minimumDate)
    End Sub

    Public Sub New(ByVal MinimumDate As Date, ByVal AllowNull As Boolean)
      _minimumDate = MinimumDate
      _allowNull = AllowNull
      ErrorMessage = String.Format("Date must be greater than {0}", _minimumDate)

    End Sub

    ''' <summary>
    ''' Indicates if the property is valid.
    ''' </summary>
    Public Overrides Function IsValid(ByVal value As Object) As Boolean

      If value Is Nothing Then
        If (Not _allowNull) Then
          Return False
        Else
          Return True
        End If
      End If

      If TypeOf value Is Date Then
        ' The comparison is strict, so with the default bound 1900-01-01 itself fails and
        ' 1900-01-02 passes.
        Return CType(value, Date) > _minimumDate
      End If

      Return False

    End Function

  End Class

End Namespace
