Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace ContactManagement

  Public Interface ICRMLink

    ReadOnly Property ObjectType As ObjectType
    ''' <summary>
    ''' TransactionType is Nullable, so a link can have no transaction type.
    ''' </summary>
    ReadOnly Property TransactionType As TransactionType?
    ReadOnly Property ParentId As Integer
    Function CanEdit() As Boolean
    Function CanAccess() As Boolean

  End Interface
End Namespace
