Imports Csla.Core

Namespace Core.Enumerations
  ''' <summary>
  ''' Address Parent Type.
  ''' </summary>
  Public Enum AddressParentType

    ''' <summary>
    ''' Customer.
    ''' </summary>
    Customer = 1

    ''' <summary>
    ''' Supplier.
    ''' </summary>
    Supplier = 2

    ''' <summary>
    ''' Staff.
    ''' </summary>
    Staff = 3

  End Enum
End Namespace
