' CRM link target with type names, code, description, parent and edit or access checks; the
' nullable TransactionType can stay empty for links to non-transaction objects.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace ContactManagement

  Public Interface ICRMLink

    ReadOnly Property ObjectType As ObjectType
    ReadOnly Property TransactionType As TransactionType?
    ReadOnly Property ParentId As Integer
    ReadOnly Property ParentType As Type
    ReadOnly Property ObjectTypeName As String
    ReadOnly Property TransactionTypeName As String
    ReadOnly Property Code As String
    ReadOnly Property Description As String
    Function CanEdit() As Boolean
    Function CanAccess() As Boolean

  End Interface
End Namespace
