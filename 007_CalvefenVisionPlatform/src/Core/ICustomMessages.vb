' Fills in message text and severity for a property through ByRef arguments.
Namespace Core
  Public Interface ICustomMessages
    Sub GetMessage(propertyName As String, ByRef messageText As String, ByRef messageType As Csla.Validation.RuleSeverity)
  End Interface
End Namespace
