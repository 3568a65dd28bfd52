' Specialises the shared scheduler enquiry for service items, and its ObjectType override returns
' ServiceItem directly on every call.
Namespace Service.Enquiry

  <Serializable()> _
  Public Class ServiceItemSchedulerEnquiry
    Inherits Common.Enquiry.SchedulerEnquiry(Of ServiceItemSchedulerEnquiry)
    Implements Common.Enquiry.ISchedulerEnquiry

    Public Overrides ReadOnly Property ObjectType As Platform.Core.Enumerations.ObjectType
      Get
        Return Core.Enumerations.ObjectType.ServiceItem
      End Get
    End Property

  End Class

End Namespace
