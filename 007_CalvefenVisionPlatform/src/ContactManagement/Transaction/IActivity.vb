' Activity with a number, supplier, customer, type and links, carrying its case file list, with
' MarkAsDirty to flag it as changed.
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace ContactManagement.Transaction
  Public Interface IActivity
    Inherits ICaseFileStoreList
    Property ActivityNumber() As String
    Property Supplier() As Integer
    Property Customer() As Integer
    ReadOnly Property ActivityType As ActivityType
    ReadOnly Property ActivityLinks As ActivityLinkList
    ReadOnly Property ActivityLinksExist() As Boolean
    Sub MarkAsDirty()
  End Interface
End Namespace
