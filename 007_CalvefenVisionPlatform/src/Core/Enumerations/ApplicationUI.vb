' Interface layouts: Default, Compact or Touch.
Namespace Core.Enumerations
  Public Enum ApplicationUI
    [Default]
    Compact
    Touch

  End Enum
End Namespace
