' Specialises the generic contact-management case file history for service items, overriding only
' the object type to report ServiceItem.
Imports Calvefen.Vision.Platform.Core.Enumerations
Namespace Service.Enquiry
  <Serializable()> _
  Public Class CaseFileHistory : Inherits ContactManagement.Enquiry.CaseFileHistory(Of CaseFileHistory)
    Public Overrides ReadOnly Property ObjectType() As ObjectType
      Get
        Return Core.Enumerations.ObjectType.ServiceItem
      End Get
    End Property
  End Class
End Namespace
