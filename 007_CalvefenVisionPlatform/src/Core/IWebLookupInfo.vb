' Read-only CSLA lookup with id, code, description and active flag; EditorBrowsable Never hides
' the type from IntelliSense.
Namespace Core
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
  Public Interface IWebLookupInfo
    Inherits Csla.Core.IReadOnlyObject

    ReadOnly Property Id() As Integer

    ReadOnly Property Code() As String
    ReadOnly Property Description() As String
    ReadOnly Property Active() As Boolean

  End Interface
End Namespace
