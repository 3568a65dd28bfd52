' Read-only list of SchedulerServiceRequestInfo built from a caller's data reader, one item per
' row. UpdateHasAppointment keeps each request's appointment flag in step with the appointment
' table, refusing to clear it while appointments remain.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    <Serializable>
    Public NotInheritable Class SchedulerServiceRequestInfoList
        Inherits CalvefenReadOnlyListBase(Of SchedulerServiceRequestInfoList, SchedulerServiceRequestInfo)


        Public Sub UpdateHasAppointment(value As Boolean, ServiceRequestId As Integer)

            ' For example, removing one of two appointments for request 7 passes false, still
            ' finds a row for 7 and leaves the flag true. A true value skips this query.
            If Not value AndAlso ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} WHERE {1} = {2}", {"[cm].[Appointment]", "ServiceRequestId", ServiceRequestId})) Then Exit Sub

            ' Only the first request with this id whose flag differs is changed; a missing id or
            ' an equal flag leaves the list unchanged.
            Me.FirstOrDefault(Function(obj) obj.Id = ServiceRequestId AndAlso Not obj.HasAppointment = value)?.UpdateHasAppointment(value)

        End Sub


#Region "Constructors"

        Private Sub New()

            'do not allow a public constructor

        End Sub

#End Region

#Region "Provider Methods"

        Friend Shared Function GetList(edr As ExtendedSafeDataReader) As SchedulerServiceRequestInfoList

            Return DataPortal.Fetch(Of SchedulerServiceRequestInfoList)(edr)

        End Function

        Private Sub DataPortal_Fetch(edr As ExtendedSafeDataReader)

            ' Adding to a locked list is refused, so the list is opened and events are muted until
            ' every row is read.
            IsReadOnly = False
            RaiseListChangedEvents = False

            While edr.Read()

                Add(SchedulerServiceRequestInfo.GetObject(edr))

            End While

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region


    End Class

End Namespace
