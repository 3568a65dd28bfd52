' Case file with settable supplier, customer, project and category ids, and a links flag.
Namespace ContactManagement.Transaction
  Public Interface ICaseFile
    Property Supplier() As Integer
    Property Customer() As Integer
    Property Project() As Integer
    Property Category() As Integer
    ReadOnly Property CaseFileLinksExist() As Boolean

  End Interface
End Namespace
