' Scheduler enquiry for jobs, whose only addition to the shared SchedulerEnquiry base is reporting
' its object type as Job.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Common.Enquiry

Namespace JobCosting.Enquiry
    <Serializable()> Public Class JobSchedulerEnquiry
        Inherits SchedulerEnquiry(Of JobSchedulerEnquiry)
        Implements ISchedulerEnquiry

        Public Overrides ReadOnly Property ObjectType As Enumerations.ObjectType
            Get
                Return Enumerations.ObjectType.Job
            End Get
        End Property

    End Class

End Namespace
