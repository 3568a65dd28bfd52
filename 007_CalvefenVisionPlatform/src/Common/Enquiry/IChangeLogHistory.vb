' Exposes change log text and a ClearChangeLogHistory string.
Namespace Common.Enquiry
  Public Interface IChangeLogHistory

    ReadOnly Property ClearChangeLogHistory As String
    ReadOnly Property ChangeLog As String

  End Interface
End Namespace
