' Ties the shared contract enquiry to service items by overriding ObjectType with a private field
' that starts at ServiceItem.
Namespace Service.Enquiry

  <Serializable()> _
  Public Class ContractEnquiry
    Inherits Common.Enquiry.ContractEnquiry(Of ContractEnquiry)

    Private _ObjectType As Core.Enumerations.ObjectType = Core.Enumerations.ObjectType.ServiceItem

    Public Overrides ReadOnly Property ObjectType As Platform.Core.Enumerations.ObjectType
      Get
        Return _ObjectType
      End Get
    End Property

  End Class

End Namespace
