Namespace Core

  ''' <summary>
  ''' Marks a property of a business object for commands that list its fields; HideProperty keeps it
  ''' out of that list.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
  Public Class CommandFieldAttribute
    Inherits Attribute

    Public Property HideProperty As Boolean
  End Class

End Namespace
