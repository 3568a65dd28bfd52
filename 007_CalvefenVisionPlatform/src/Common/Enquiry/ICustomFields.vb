' Custom field access: one value by name, or all names with their ExtendedPropertyType.
Imports Calvefen.Vision.Platform.Core.ExtendedProperties

Namespace Common.Enquiry
  Public Interface ICustomFields

    Function GetCustomField(name As String) As Object
    Function GetCustomFields() As IEnumerable(Of KeyValuePair(Of String, ExtendedPropertyType))

  End Interface
End Namespace
