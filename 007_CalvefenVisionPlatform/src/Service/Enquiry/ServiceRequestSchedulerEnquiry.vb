' Specialises the shared scheduler enquiry for service requests; the class adds nothing beyond the
' ObjectType it reports.
Namespace Service.Enquiry
    <Serializable()> _
    Public Class ServiceRequestSchedulerEnquiry

        Inherits Vision.Platform.Common.Enquiry.SchedulerEnquiry(Of ServiceRequestSchedulerEnquiry)
        Implements Vision.Platform.Common.Enquiry.ISchedulerEnquiry

        Public Overrides ReadOnly Property ObjectType As Vision.Platform.Core.Enumerations.ObjectType
            Get
                Return Vision.Platform.Core.Enumerations.ObjectType.ServiceRequest
            End Get
        End Property
    End Class
End Namespace
