' Read-only UseAutomaticNumbering setting and a settable IsAutomatic flag.
Namespace Core
  Public Interface IAutoNoOverride

    ReadOnly Property UseAutomaticNumbering() As Boolean
    Property IsAutomatic() As Boolean

  End Interface
End Namespace
