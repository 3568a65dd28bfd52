Namespace Core.Enumerations

  ''' <summary>
  ''' The text shown to the user for an enumeration member.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)>
  Public Class EnumDescriptionAttribute
    Inherits Attribute

    Public Sub New(ByVal Description As String)
      _Description = Description
    End Sub

    Public Sub New(ByVal Description As String, ByVal Value As Integer)
      _Description = Description
      _Value = Value
    End Sub

    Private ReadOnly _Description As String
    Private ReadOnly _Value As Integer

    Public ReadOnly Property Value() As Integer
      Get
        Return _Value
      End Get
    End Property

    Public ReadOnly Property Description() As String
      Get
        Return _Description
      End Get
    End Property
  End Class

  ''' <summary>
  ''' The name of the image shown beside an enumeration member.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)>
  Public Class EnumImageAttribute
    Inherits Attribute

    Public Sub New(ByVal ImageName As String)
      _ImageName = ImageName
    End Sub

    Private ReadOnly _ImageName As String

    Public ReadOnly Property ImageName() As String
      Get
        Return _ImageName
      End Get
    End Property
  End Class

  ''' <summary>
  ''' Marks a transaction type whose transactions carry documents.
  ''' </summary>
  <AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)>
  Public Class EnumHasDocumentsAttribute
    Inherits Attribute
  End Class

End Namespace
