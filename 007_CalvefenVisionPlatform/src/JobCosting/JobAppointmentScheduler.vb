' Loads and describes a job-costing appointment scheduler for a date range, built on the generic
' AppointmentScheduler base. The shared GetObject and GetObjectAsync factories check access first,
' then hand a TimeIntervalCriteria to the CSLA DataPortal, which calls the private
' DataPortal_Fetch to run a stored procedure and pass the reader to OnFetch. NeedDataRefresh later
' asks the database whether anything changed since LastRead within the same StartDate–EndDate
' window. The add, edit and delete checks pass straight through to the base class.
Imports System.Security.Principal
Imports System.Security.Permissions
Imports Csla
Imports Csla.Data
Imports Csla.Rules

Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.Exception

Namespace JobCosting

    <Serializable()>
    Public NotInheritable Class JobAppointmentScheduler

        Inherits AppointmentScheduler(Of JobAppointmentScheduler)

#Region " Properties "

        ''' <summary>
        ''' Returns the constant 0, so every instance reports the same Id whatever range it holds.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property LargeImage As System.Drawing.Image
            Get
                Return My.Resources.JobScheduler32
            End Get
        End Property

        Public Overrides ReadOnly Property Image As System.Drawing.Image
            Get
                Return My.Resources.JobScheduler16
            End Get
        End Property

        Public Overrides ReadOnly Property Caption() As String
            Get
                Return "Job Scheduler"
            End Get
        End Property

#End Region

#Region " Methods "

        ''' <summary>
        ''' Asks the database whether cached data is stale by calling a scalar SQL function with the
        ''' last read time and the current range, returning its result as a Boolean.
        ''' </summary>
        Public Overrides Function NeedDataRefresh() As Boolean

            Dim _returnValue As Boolean

            Dim _parameters As New System.Collections.Generic.Dictionary(Of String, Object)
            _parameters.Add("@LastReadDate", Me.LastRead)
            _parameters.Add("@StartDate", Me.StartDate)
            _parameters.Add("@EndDate", Me.EndDate)

            ' String.Format only fills in the function and parameter names, giving SELECT
            ' [jc].[JobSchedulerNeedsRefresh](@LastReadDate, @StartDate, @EndDate); the actual
            ' values go in through the dictionary as parameters.
            _returnValue = Data.ScalarCommand.Execute(Of Boolean)(
                String.Format("SELECT {0}
                                                ({1}, 
                                                 {2}, 
                                                 {3})", "[jc].[JobSchedulerNeedsRefresh]", "@LastReadDate", "@StartDate", "@EndDate"), _parameters
                )

            Return _returnValue

        End Function

        ''' <summary>
        ''' The three appointment checks here defer to the base CanAdd, CanEdit and CanDelete, so
        ''' appointment rights match the scheduler's own rights.
        ''' </summary>
        Protected Overrides Function CanAddAppointment() As Boolean
            Return MyBase.CanAdd()
        End Function

        Protected Overrides Function CanEditAppointment() As Boolean
            Return MyBase.CanEdit()
        End Function

        Protected Overrides Function CanDeleteAppointment() As Boolean
            Return MyBase.CanDelete()
        End Function

        Protected Overrides Function GetParentType() As Type
            Return GetType(JobAppointmentScheduler)
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Checks access before fetching and throws SecurityException if it is denied, so no
        ''' database work starts for unauthorised users; the two dates are passed on unchanged as
        ''' the criteria.
        ''' </summary>
        Public Shared Function GetObject(ByVal StartDate As Date?, ByVal EndDate As Date?) As JobAppointmentScheduler

            If Not AppointmentScheduler(Of JobAppointmentScheduler).CanAccess() Then

                Throw New System.Security.SecurityException(
                    String.Format("User not authorised to {0} a {1}",
                                                    "Edit",
                                                    GetType(JobAppointmentScheduler).Name))

            End If

            Return DataPortal.Fetch(Of JobAppointmentScheduler)(New TimeIntervalCriteria(StartDate, EndDate))
        End Function

        ''' <summary>
        ''' The access check runs synchronously, so a denied caller gets the exception right away
        ''' and the callback is never invoked.
        ''' </summary>
        Public Shared Sub GetObjectAsync(
            ByVal StartDate As Date?, ByVal EndDate As Date?,
            ByVal callback As EventHandler(Of DataPortalResult(Of JobAppointmentScheduler))
        )

            If Not AppointmentScheduler(Of JobAppointmentScheduler).CanAccess() Then

                Throw New System.Security.SecurityException(
                    String.Format("User not authorised to {0} a {1}",
                                                    "Edit",
                                                    GetType(JobAppointmentScheduler).Name))

            End If

            DataPortal.BeginFetch(Of JobAppointmentScheduler)(New TimeIntervalCriteria(StartDate, EndDate), callback)

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Reached through DataPortal.Fetch or BeginFetch with the TimeIntervalCriteria built by
        ''' the factories.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As TimeIntervalCriteria)
            Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cm = cn.Connection.CreateCommand
                    cm.CommandType = CommandType.StoredProcedure
                    cm.CommandText = "[jc].[getJobAppointmentScheduler]"
                    cm.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cm.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                        ' An empty result set is treated as missing data and raises
                        ' DoesNotExistException instead of returning an empty scheduler.
                        If Not dr.Read Then
                            Throw New DoesNotExistException(GetType(JobAppointmentScheduler))
                        End If
                        ' The reader is passed on already positioned on the first row by the Read
                        ' call above.
                        OnFetch(dr, Me)
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
