' Reports whether reminders exist and resets that status.
Namespace Core
  Public Interface IRemindersExist

    ReadOnly Property RemindersExist() As Boolean
    Sub ResetExistStatus()

  End Interface
End Namespace
