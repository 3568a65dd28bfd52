' When back-to-back ordering applies: never, always or when out of stock.
Namespace Core.Enumerations
  Public Enum BackToBackOrderingMethod
    Never = 0
    Always = 1
    WhenOutOfStock = 2
  End Enum
End Namespace
