' Read-only list of scheduler resources, loaded either from a reader the caller supplies or from
' its own staff query. GetJobResourceList and GetServiceRequestResourceList pass an appointment
' type as criteria, and the data portal sends that to the overload that selects which active flag
' filters the staff. Both loads unlock the list, add items without events and lock it again.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common

    <Serializable>
    Public NotInheritable Class SchedulerResourceInfoList
        Inherits CalvefenReadOnlyListBase(Of SchedulerResourceInfoList, SchedulerResourceInfo)

        ''' <summary>
        ''' Reads every remaining row of the given reader into the list; the caller owns and
        ''' disposes the reader.
        ''' </summary>
        Friend Shared Function GetList(edr As ExtendedSafeDataReader) As SchedulerResourceInfoList

            Return DataPortal.Fetch(Of SchedulerResourceInfoList)(edr)

        End Function

#Region "Business Methods"

        ''' <summary>
        ''' Criteria Job selects staff whose JobActive flag is 1.
        ''' </summary>
        Public Shared Function GetJobResourceList() As SchedulerResourceInfoList

            Return DataPortal.Fetch(Of SchedulerResourceInfoList)(New SingleCriteria(Of SchedulerResourceInfoList, Enumerations.SchedulerAppointmentType)(Enumerations.SchedulerAppointmentType.Job))

        End Function

        ''' <summary>
        ''' Criteria ServiceRequest selects staff whose ServiceActive flag is 1.
        ''' </summary>
        Public Shared Function GetServiceRequestResourceList() As SchedulerResourceInfoList

            Return DataPortal.Fetch(Of SchedulerResourceInfoList)(New SingleCriteria(Of SchedulerResourceInfoList, Enumerations.SchedulerAppointmentType)(Enumerations.SchedulerAppointmentType.ServiceRequest))

        End Function

#End Region

#Region "Constructor"

        Private Sub New()
            ' Prevent direct creation
        End Sub

#End Region

#Region "Data-access"

        Private Sub DataPortal_Fetch(edr As ExtendedSafeDataReader)

            IsReadOnly = False
            RaiseListChangedEvents = False

            While edr.Read()

                Add(SchedulerResourceInfo.GetObject(edr))

            End While

            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

        ''' <summary>
        ''' Opens its own platform connection, command and reader; each Using disposes them even if
        ''' a row fails.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of SchedulerResourceInfoList, Enumerations.SchedulerAppointmentType))

            IsReadOnly = False
            RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text

                    ' Any type other than Job picks the ServiceActive column. For criteria Job the
                    ' filter becomes JobActive = 1, and Caption joins first and last name with one
                    ' space.
                    cmd.CommandText = String.Format("SELECT {0} AS ResourceId, 
                                     {1} + ' ' + {2} AS Caption 
                              FROM {3} 
                              WHERE {4} = 1",
                                                                                     {"StaffId", "FirstName", "LastName", "[cm].[Staff]", If(criteria.Value = Enumerations.SchedulerAppointmentType.Job, "JobActive", "ServiceActive")})

                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        While edr.Read

                            Add(SchedulerResourceInfo.GetObject(edr))

                        End While

                    End Using

                End Using

            End Using

            ' Restored after the Using blocks; if the query throws, these lines do not run.
            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class

End Namespace
