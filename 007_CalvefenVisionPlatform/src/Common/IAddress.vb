' Address with settable street, suburb, state, post code and country, but a read-only AddressType.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common
  Public Interface IAddress

    Property Street() As String
    Property Suburb() As String
    Property State() As String
    Property PostCode() As String
    Property Country() As String
    ReadOnly Property AddressType() As AddressType

  End Interface
End Namespace
