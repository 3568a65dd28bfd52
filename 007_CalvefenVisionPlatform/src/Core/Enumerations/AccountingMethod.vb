Imports Csla.Core

Namespace Core.Enumerations
  ''' <summary>
  ''' Accounting method.
  ''' </summary>
  Public Enum AccountingMethod

    ''' <summary>
    ''' Open item.
    ''' </summary>
    OpenItem

    ''' <summary>
    ''' Item brought forward.
    ''' </summary>
    ItemBroughtForward

  End Enum

End Namespace
