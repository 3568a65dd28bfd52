''' <summary>
''' Public class with no members, inheriting only from Object.
''' </summary>
Public Class ServiceModelServiceItemInfoList
End Class
