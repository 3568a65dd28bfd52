' Data source for a scheduler view: a caption and images, the appointment, job, service request,
' resource and staff types, and lists of jobs, service requests, resources, labels, statuses and
' appointments. It inherits the add, edit and delete checks of IAppointmentSecurity. StartDate and
' EndDate bound the range, with LastRead and NeedDataRefresh alongside.
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports System.Drawing

Namespace Common
  Public Interface IAppointmentScheduler
    Inherits IAppointmentSecurity

    ReadOnly Property Caption As String
    ReadOnly Property Image As Image
    ReadOnly Property LargeImage As Image
    ReadOnly Property AppointmentType As SchedulerAppointmentType
    ReadOnly Property JobType As JobAppointmentType
    ReadOnly Property ServiceRequestType As ServiceRequestAppointmentType
    ReadOnly Property ResourceType As SchedulerResourceType
    ReadOnly Property StaffType As StaffResourceType
    ReadOnly Property Jobs As SchedulerJobInfoList
    ReadOnly Property ServiceRequests As SchedulerServiceRequestInfoList
    ReadOnly Property Resources As SchedulerResourceInfoList
    ReadOnly Property Labels As SchedulerLabelInfoList
    ReadOnly Property Statuses As SchedulerStatusInfoList
    ReadOnly Property Appointments As SchedulerAppointmentList

    ReadOnly Property StartDate As Date
    ReadOnly Property EndDate As Date
    ReadOnly Property LastRead As Date

    Function NeedDataRefresh() As Boolean

  End Interface
End Namespace
