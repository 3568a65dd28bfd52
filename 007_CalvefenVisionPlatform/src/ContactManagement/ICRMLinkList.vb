' Validity flag plus AddNew overloads keyed by either ObjectType or TransactionType.
Namespace ContactManagement
  Public Interface ICRMLinkList
    ReadOnly Property IsValid As Boolean
    Function AddNew(ObjectId As Integer, objectType As Core.Enumerations.ObjectType) As Object
    Function AddNew(ObjectId As Integer, transactionType As Core.Enumerations.TransactionType) As Object
  End Interface
End Namespace
