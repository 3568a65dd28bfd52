''' <summary>
''' Declares MaintenanceTypeLookupInfo as a class with no members.
''' </summary>
Public Class MaintenanceTypeLookupInfo

End Class
