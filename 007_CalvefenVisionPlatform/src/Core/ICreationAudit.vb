' Read-only record of who created and last modified an item, and when.
Namespace Core
  Public Interface ICreationAudit
    ReadOnly Property CreatedBy() As String
    ReadOnly Property CreatedOn() As Date
    ReadOnly Property LastModifiedBy() As String
    ReadOnly Property LastModifiedOn() As Date
  End Interface
End Namespace
