' Specialises the generic contact-management activity history for service items, overriding only
' the object type to report ServiceItem.
Imports Calvefen.Vision.Platform.Core.Enumerations
Namespace Service.Enquiry
  <Serializable()> _
  Public Class ActivityHistory : Inherits ContactManagement.Enquiry.ActivityHistory(Of ActivityHistory)
    Public Overrides ReadOnly Property ObjectType() As ObjectType
      Get
        Return Core.Enumerations.ObjectType.ServiceItem
      End Get
    End Property
  End Class
End Namespace
