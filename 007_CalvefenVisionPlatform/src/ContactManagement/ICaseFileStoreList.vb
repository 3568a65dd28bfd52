' Exposes stored case files and whether any exist.
Namespace ContactManagement
  Public Interface ICaseFileStoreList

    ReadOnly Property CaseFiles() As CaseFileStoreList
    ReadOnly Property CaseFilesExist() As Boolean

  End Interface
End Namespace
