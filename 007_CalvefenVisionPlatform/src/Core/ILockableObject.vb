' Id and description of an object that can be locked.
Namespace Core
  Public Interface ILockableObject

    ReadOnly Property Id() As Integer
    ReadOnly Property Description() As String

  End Interface
End Namespace
