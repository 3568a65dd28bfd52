' Exposes stored activities and whether any exist.
Namespace ContactManagement
  Public Interface IActivityStoreList

    ReadOnly Property Activities() As ActivityStoreList
    ReadOnly Property ActivitiesExist() As Boolean

  End Interface
End Namespace
