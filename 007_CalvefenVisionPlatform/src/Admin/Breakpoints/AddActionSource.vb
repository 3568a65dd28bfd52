' Where an added item comes from: a document, a template or an import.
Namespace Admin.Breakpoints
  Public Enum AddActionSource
    Document
    Template
    Import
  End Enum
End Namespace
