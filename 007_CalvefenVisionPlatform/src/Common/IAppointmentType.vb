' Job or service request summary for appointments, with code, customer and whether one exists.
Namespace Common
  Public Interface IAppointmentType
    ReadOnly Property JobId As Integer
    ReadOnly Property ServiceRequestId As Integer
    ReadOnly Property Code As String
    ReadOnly Property Description As String
    ReadOnly Property Customer As String
    ReadOnly Property HasAppointment As Boolean
  End Interface

End Namespace
