Imports Csla.Core

Namespace Core.Enumerations
  ''' <summary>
  ''' Address Type.
  ''' </summary>
  Public Enum AddressType

    ''' <summary>
    ''' Physical Address.
    ''' </summary>
    Physical = 1

    ''' <summary>
    ''' Postal Address.
    ''' </summary>
    Postal = 2

    ''' <summary>
    ''' Delivery Address.
    ''' </summary>
    Delivery = 3

  End Enum
End Namespace
