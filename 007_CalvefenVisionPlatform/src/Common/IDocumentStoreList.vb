' Exposes stored documents and whether any exist.
Namespace Common
  Public Interface IDocumentStoreList
    ReadOnly Property Documents() As DocumentStoreList
    ReadOnly Property DocumentsExist() As Boolean

  End Interface
End Namespace
