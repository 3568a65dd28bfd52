Namespace Core.Attributes

  ''' <summary>
  ''' The list of words a property's spell check looks up.
  ''' </summary>
  Public Enum LookupList
    None = 0
  End Enum

  ''' <summary>
  ''' Tells the user interface whether a property's text is spell checked and against which list.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False)>
  Public Class SpellCheckerPropertyAttribute
    Inherits Attribute

    Public Sub New(ByVal LookupList As LookupList, ByVal CheckSpelling As Boolean)
      _LookupList = LookupList
      _CheckSpelling = CheckSpelling
    End Sub

    Private ReadOnly _LookupList As LookupList
    Private ReadOnly _CheckSpelling As Boolean

    Public ReadOnly Property LookupList() As LookupList
      Get
        Return _LookupList
      End Get
    End Property

    Public ReadOnly Property CheckSpelling() As Boolean
      Get
        Return _CheckSpelling
      End Get
    End Property
  End Class

End Namespace
