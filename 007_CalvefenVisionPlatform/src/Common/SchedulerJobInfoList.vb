' Read-only list of SchedulerJobInfo built from a caller's data reader, one item per row. Its one
' mutation, UpdateHasAppointment, syncs a job's appointment flag and checks the appointment table
' before clearing it.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace Common

    <Serializable>
    Public NotInheritable Class SchedulerJobInfoList
        Inherits CalvefenReadOnlyListBase(Of SchedulerJobInfoList, SchedulerJobInfo)

        Public Sub UpdateHasAppointment(value As Boolean, JobId As Integer)

            ' A false value is ignored while any appointment row still names this job. For
            ' example, deleting one of two appointments for job 42 leaves the flag true. A true
            ' value skips the query.
            If Not value AndAlso ScalarCommand.RecordExists(String.Format("SELECT NULL FROM {0} WHERE {1} = {2}", {"[cm].[Appointment]", "JobId", JobId})) Then Exit Sub

            ' Only a matching job whose flag differs is updated; an unknown id or an unchanged
            ' flag does nothing.
            Me.FirstOrDefault(Function(obj) obj.Id = JobId AndAlso Not obj.HasAppointment = value)?.UpdateHasAppointment(value)

        End Sub

#Region "Constructors"

        Private Sub New()

            'do not allow a public constructor

        End Sub

#End Region

#Region "Provider Methods"

        Friend Shared Function GetList(edr As ExtendedSafeDataReader) As SchedulerJobInfoList

            Return DataPortal.Fetch(Of SchedulerJobInfoList)(edr)

        End Function

        Private Sub DataPortal_Fetch(edr As ExtendedSafeDataReader)

            ' The read-only list refuses Add, so it is opened first; per-item change events are
            ' muted during the load and both settings are restored afterward.
            IsReadOnly = False
            RaiseListChangedEvents = False

            While edr.Read()

                Add(SchedulerJobInfo.GetObject(edr))

            End While

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region


    End Class

End Namespace
