Imports Calvefen.Vision.Platform.JobCosting
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Service

Namespace Admin.Breakpoints
''' <summary>
''' Delete/Cancel event args for appointments
''' </summary>
Public Class BreakpointAppointmentCancelEventArgs
    Inherits BreakpointCancelEventArgs

    ''' <summary>
    ''' Gets the job detail line
    ''' </summary>
    Public ReadOnly Property JobDetail As JobDetailInfo = Nothing
    ''' <summary>
    ''' Gets the service request line
    ''' </summary>
    Public ReadOnly Property ServiceRequestDetail As ServiceRequestDetailInfo = Nothing
    ''' <summary>
    ''' Gets the appointment type for the item
    ''' </summary>
    Public ReadOnly Property AppointmentType As Enumerations.SchedulerAppointmentType

    ''' <summary>
    ''' Instantiates a new instance of event args
    ''' </summary>
    ''' <param name="form">Parent form</param>
    Public Sub New(form As System.Windows.Forms.IWin32Window,
                   appointmentType As Enumerations.SchedulerAppointmentType,
                   jobDetail As JobDetailInfo, serviceRequestDetail As ServiceRequestDetailInfo)
        MyBase.New(form)

        Me.AppointmentType = appointmentType
        ' AppointmentType is a flags value; each detail is kept only when its flag is set,
        ' otherwise it stays Nothing even if a value was passed. Both are kept when both flags are
        ' set.
        If appointmentType.HasFlag(Enumerations.SchedulerAppointmentType.ServiceRequest) Then Me.ServiceRequestDetail = serviceRequestDetail
        If appointmentType.HasFlag(Enumerations.SchedulerAppointmentType.Job) Then Me.JobDetail = jobDetail

    End Sub

End Class
End Namespace
