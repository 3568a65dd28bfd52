' Provides the service request appointment scheduler on top of the shared generic appointment
' scheduler base. Callers get an instance through GetObject or GetObjectAsync. Each of these
' checks CanAccess and then goes through the CSLA data portal to DataPortal_Fetch, which runs a
' stored procedure for the requested date range and hands the result to OnFetch. Later,
' NeedDataRefresh passes LastRead and the same StartDate and EndDate to a database function and
' returns its Boolean answer. Add, edit and delete permissions are passed straight on to the
' shared CanAdd, CanEdit and CanDelete checks.
Imports System.Drawing
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Service

    <Serializable()>
    Public NotInheritable Class ServiceRequestAppointmentScheduler
        Inherits Common.AppointmentScheduler(Of ServiceRequestAppointmentScheduler)

#Region " Properties "

        ''' <summary>
        ''' Returns a fixed 0, so every instance reports the same Id whatever range it was fetched
        ''' for.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property LargeImage As Drawing.Image
            Get
                Return My.Resources.ServiceRequestScheduler32
            End Get
        End Property

        Public Overrides ReadOnly Property Image As Drawing.Image
            Get
                Return My.Resources.ServiceRequestScheduler16
            End Get
        End Property

        Public Overrides ReadOnly Property Caption As String
            Get
                Return "Service Request Scheduler"
            End Get
        End Property

#End Region

        Public Overrides Function NeedDataRefresh() As Boolean
            ' The keys must match the placeholder names spliced into the SQL text below, or the
            ' function call will not bind its arguments.
            Dim Parameters As New Dictionary(Of String, Object) From {
                {"@LastReadDate", LastRead},
                {"@StartDate", StartDate},
                {"@EndDate", EndDate}
             }
            ' String.Format only builds the call text from the function name and parameter
            ' placeholders; the date values travel separately as command parameters. ScalarCommand
            ' then converts the single scalar result to Boolean.
            Return ScalarCommand.Execute(Of Boolean)(String.Format("SELECT {0}
                                                ({1}, 
                                                 {2}, 
                                                 {3})",
                                                                      "[sv].[ServiceRequestSchedulerNeedsRefresh]",
                                                                      "@LastReadDate",
                                                                      "@StartDate",
                                                                      "@EndDate"),
                                                                 Parameters)
        End Function

        Protected Overrides Function CanAddAppointment() As Boolean

            Return CanAdd()
        End Function

        Protected Overrides Function CanEditAppointment() As Boolean

            Return CanEdit()
        End Function

        Protected Overrides Function CanDeleteAppointment() As Boolean

            Return CanDelete()
        End Function

        ''' <summary>
        ''' Reports this class itself to the base class as its parent type.
        ''' </summary>
        Protected Overrides Function GetParentType() As System.Type
            Return GetType(ServiceRequestAppointmentScheduler)
        End Function

#Region " Data Access "

        Public Shared Function GetObject(StartDate As Date?, EndDate As Date?) As ServiceRequestAppointmentScheduler
            ' Authorization is checked before any connection is opened; a denied caller gets a
            ' SecurityException rather than Nothing.
            If CanAccess() Then
                Return Csla.DataPortal.Fetch(Of ServiceRequestAppointmentScheduler)(New TimeIntervalCriteria(StartDate, EndDate))
            Else
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(ServiceRequestAppointmentScheduler).Name))
            End If

        End Function

        Public Shared Sub GetObjectAsync(StartDate As Date?, EndDate As Date?, callback As EventHandler(Of DataPortalResult(Of ServiceRequestAppointmentScheduler)))
            If CanAccess() Then
                ' The access check runs synchronously, so a denied caller gets the exception on
                ' the calling thread, not through the callback; the fetched object or error
                ' arrives through the callback.
                Csla.DataPortal.BeginFetch(Of ServiceRequestAppointmentScheduler)(New TimeIntervalCriteria(StartDate, EndDate), callback)
            Else
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(ServiceRequestAppointmentScheduler).Name))
            End If

        End Sub

        ''' <summary>
        ''' Called by the data portal through Fetch or BeginFetch rather than directly; the nullable
        ''' dates from the criteria are handed to the stored procedure unchanged.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(criteria As Common.TimeIntervalCriteria)
            Using CM As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = CM.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getServiceRequestAppointmentScheduler]"
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' Only the first row is read here and passed with this instance to OnFetch
                        ' to populate it; an empty result raises DoesNotExistException instead of
                        ' yielding an empty scheduler.
                        If dr.Read Then
                            OnFetch(dr, Me)
                        Else
                            Throw New DoesNotExistException(GetType(ServiceRequestAppointmentScheduler))
                        End If
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
