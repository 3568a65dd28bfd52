' Reports whether notes exist and resets that status.
Namespace Core
  Public Interface INotesExist

    ReadOnly Property NotesExist() As Boolean
    Sub ResetExistsStatus()

  End Interface
End Namespace
