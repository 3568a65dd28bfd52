Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    ''' <summary>
    ''' One appointment of a scheduler ([cm].[Appointment]). Its rights come from the owning
    ''' scheduler (security), which the list sets.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class SchedulerAppointment
        Inherits CalvefenBusinessBase(Of SchedulerAppointment)

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        <NonSerialized()>
        Friend security As IAppointmentSecurity

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Sub New()
        End Sub

        Friend Shared Sub ThrowCanAddException(parent As IAppointmentSecurity)
            Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Add", GetRightsName(parent)))
        End Sub

        Friend Shared Sub ThrowCanDeleteException(parent As IAppointmentSecurity)
            Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Delete", GetRightsName(parent)))
        End Sub

        Private Shared Function GetRightsName(parent As IAppointmentSecurity) As String
            Return If(parent Is Nothing, GetType(SchedulerAppointment).Name, parent.GetParentType.Name & " appointment")
        End Function

        ''' <summary>
        ''' The reader must be positioned on a row of the appointments result set.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As SchedulerAppointment
            Dim result As New SchedulerAppointment
            result.LoadProperty(_IdProperty, edr.GetInteger("AppointmentId"))
            result.MarkOld()
            Return result
        End Function

        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of SchedulerAppointment, Integer))
            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[deleteAppointment]"
                    cmd.Parameters.AddWithValue("@AppointmentId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

    End Class

End Namespace
