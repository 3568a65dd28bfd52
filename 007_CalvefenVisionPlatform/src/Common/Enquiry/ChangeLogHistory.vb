' Declares an empty enquiry class with no members or behaviour.
Namespace Common.Enquiry
Public Class ChangeLogHistory

End Class
End Namespace
