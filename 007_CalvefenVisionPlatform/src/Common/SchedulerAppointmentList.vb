' Holds the appointments loaded for one owner and hands that owner's IAppointmentSecurity to each
' appointment, which then gates adding and deleting. GetList builds the list and Child_Fetch reads
' every reader row into it, so the security owner is set before any later add or remove; removing
' a saved appointment also deletes it through SchedulerAppointment.
Imports System.ComponentModel
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    <Serializable>
    Public NotInheritable Class SchedulerAppointmentList
        Inherits BindingList(Of SchedulerAppointment)

        ''' <summary>
        ''' Set only by Child_Fetch; while it is Nothing the null-conditional checks below yield
        ''' Nothing, the If treats that as false, and no permission exception is thrown.
        ''' </summary>
        Private parent As IAppointmentSecurity = Nothing

        ''' <summary>
        ''' Throws if called; the message points callers to other methods that create appointments.
        ''' </summary>
        Private Function AddNew() As SchedulerAppointment

            Throw New InvalidOperationException("Cannot use add new, use AddNewJobAppointment or AddNewServiceRequestAppointment")

        End Function

        Public Sub AddAppointment(appointment As SchedulerAppointment)
            If Not parent?.CanAdd Then SchedulerAppointment.ThrowCanAddException(parent)

            appointment.security = parent

            MyBase.Add(appointment)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)

            ' New items skip both the delete-permission check and the delete call. A saved item is
            ' deleted before it leaves the list, so if the delete throws, the item stays.
            If Not parent?.CanDelete AndAlso Not Me(index).IsNew Then SchedulerAppointment.ThrowCanDeleteException(parent)

            If Not Me(index).IsNew Then

                SchedulerAppointment.DeleteObject(Item(index).Id)

            End If

            MyBase.RemoveItem(index)
        End Sub

        Public Function GetAppointment(AppointmentId As Integer) As SchedulerAppointment

            Return Me.FirstOrDefault(Function(obj) obj.Id = AppointmentId)

        End Function

#Region "Constructors"

        Private Sub New()

        End Sub

#End Region

#Region "Provider Methods"

        Friend Shared Function GetList(edr As ExtendedSafeDataReader, parent As IAppointmentSecurity) As SchedulerAppointmentList

            Dim list As New SchedulerAppointmentList
            list.Child_Fetch(edr, parent)
            Return list

        End Function

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader, parent As IAppointmentSecurity)

            ' Stored before reading so that each fetched appointment, and any added later, share
            ' the same owner.
            Me.parent = parent

            While edr.Read()


                Dim obj As SchedulerAppointment = SchedulerAppointment.GetObject(edr)
                obj.security = parent

                MyBase.Add(obj)

            End While

        End Sub

#End Region

    End Class

End Namespace
