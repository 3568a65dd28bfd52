' Ways to set an assembly's replacement quantity: existing, ratio of, or quantity of.
Namespace Core.Enumerations

  Public Enum AssemblyReplaceQuantityMethod
    ExistingQuantity
    RatioOf
    QuantityOf
  End Enum

End Namespace
