' Provides the scheduler subclass for one user-defined schedule identified by an integer Id,
' loaded through the CSLA data portal from a stored procedure over a requested date window.
' Permission checks here are keyed by type name plus Id, so the inherited type-wide helpers get Id
' overloads and the parameterless forms throw. GetObject and GetObjectAsync check access before
' fetching, and DataPortal_Fetch fills the base fields through OnFetch. NeedDataRefresh asks the
' database whether the stored schedule changed since the snapshot's read time.
Imports System.Security.Principal
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception


Namespace Common
  <Serializable()> _
    Public NotInheritable Class CustomAppointmentScheduler
        Inherits AppointmentScheduler(Of CustomAppointmentScheduler)

#Region "Constructor"


#End Region

#Region "Auth Helpers"

        ''' <summary>
        ''' Each instance check uses this scheduler's own Id, so rights granted for one custom
        ''' scheduler do not carry over to another.
        ''' </summary>
        Protected Overrides Function CanAddAppointment() As Boolean
            Return CanAdd(Id)
        End Function

        Protected Overrides Function CanEditAppointment() As Boolean
            Return CanEdit(Id)
        End Function

        Protected Overrides Function CanDeleteAppointment() As Boolean
            Return CanDelete(Id)
        End Function

        Protected Overrides Function GetParentType() As Type
            Return GetType(CustomAppointmentScheduler)
        End Function

        ''' <summary>
        ''' The permission key is the type's full name, a dot and the Id; for Id 7 it is that full
        ''' name followed by ".7".
        ''' </summary>
        Public Overloads Shared Function CanAdd(ByVal Id As Int32) As Boolean
            Return Security.Principal.CurrentPrincipal.CanAddObject(String.Format("{0}.{1}", GetType(CustomAppointmentScheduler).FullName, Id))
        End Function

        ''' <summary>
        ''' Throws instead of answering, so a caller cannot fall back to a type-wide check without
        ''' naming a scheduler.
        ''' </summary>
        Public Overloads Shared Function CanAdd() As Boolean
            Throw New ArgumentOutOfRangeException("CanAdd must be called with a unique identifier value")
        End Function

        Public Overloads Shared Function CanEdit(ByVal Id As Int32) As Boolean
            Return Security.Principal.CurrentPrincipal.CanEditObject(String.Format("{0}.{1}", GetType(CustomAppointmentScheduler).FullName, Id))
        End Function

        Public Overloads Shared Function CanEdit() As Boolean
            Throw New ArgumentOutOfRangeException("CanEdit must be called with a unique identifier value")
        End Function

        Public Overloads Shared Function CanDelete(ByVal Id As Int32) As Boolean
            Return Security.Principal.CurrentPrincipal.CanDeleteObject(String.Format("{0}.{1}", GetType(CustomAppointmentScheduler).FullName, Id))
        End Function

        Public Overloads Shared Function CanDelete() As Boolean
            Throw New ArgumentOutOfRangeException("CanDelete must be called with a unique identifier value")
        End Function

        Public Overloads Shared Function CanAccess(ByVal Id As Int32) As Boolean
            Return Security.Principal.CurrentPrincipal.CanAccessObject(String.Format("{0}.{1}", GetType(CustomAppointmentScheduler).FullName, Id))
        End Function

        Public Overloads Shared Function CanAccess() As Boolean
            Throw New ArgumentOutOfRangeException("CanAccess must be called with a unique identifier value")
        End Function

#End Region


#Region "Factory Methods"
        ''' <summary>
        ''' Set only after a successful fetch; it is zero until then.
        ''' </summary>
        Private _id As Int32

   
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _id
            End Get
        End Property

        ''' <summary>
        ''' Calls the database function [admin].[CustomSchedulerNeedsRefresh] with this scheduler's
        ''' Id, its LastRead time and its date window, and returns the Boolean the function yields.
        ''' The args dictionary maps each placeholder in the SELECT text to its value.
        ''' </summary>
        Public Overrides Function NeedDataRefresh() As Boolean
            Dim args As New Dictionary(Of String, Object)
            args.Add("@CustomSchedulerId", Id)
            args.Add("@LastReadDate", LastRead)
            args.Add("@StartDate", StartDate)
            args.Add("@EndDate", EndDate)
            Return ScalarCommand.Execute(Of Boolean)( _
                           String.Format("SELECT {0}" & vbCrLf & "                                                ({1}, " & vbCrLf & "                                                 {2}, " & vbCrLf & "                                                 {3}, " & vbCrLf & "                                                 {4})", _
                           "[admin].[CustomSchedulerNeedsRefresh]", _
                           "@CustomSchedulerId", _
                "@LastReadDate", "@StartDate", "@EndDate"), args)

        End Function

        ''' <summary>
        ''' Access is checked before any database work. A denied user gets a SecurityException and
        ''' no fetch happens. Null dates are passed through unchanged in the criteria.
        ''' </summary>
        Public Shared Function GetObject(ByVal Id As Integer, ByVal StartDate As Date?, ByVal EndDate As Date?) As CustomAppointmentScheduler

            If Not CanAccess(Id) Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(CustomAppointmentScheduler).Name))
            Else
                Return DataPortal.Fetch(Of CustomAppointmentScheduler)(New TimeIntervalCriteria(Id, StartDate, EndDate))
            End If

        End Function

        Public Shared Sub GetObjectAsync(ByVal Id As Integer, _
                                         ByVal StartDate As Date?, _
                                         ByVal EndDate As Date?, _
                                         ByVal callback As EventHandler(Of DataPortalResult(Of CustomAppointmentScheduler)))

            ' The check runs on the calling thread, so a denial throws here rather than reaching
            ' the callback.
            If Not CanAccess(Id) Then
                Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "Edit", GetType(CustomAppointmentScheduler).Name))
            Else
                DataPortal.BeginFetch(Of CustomAppointmentScheduler)(New TimeIntervalCriteria(Id, StartDate, EndDate), callback)

            End If
        End Sub

        ''' <summary>
        ''' Runs on the data portal side. It opens a platform connection, calls the stored procedure
        ''' with the date window and Id, and lets OnFetch read the result sets.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As TimeIntervalCriteria)
            Using connom = ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd = connom.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[getCustomAppointmentScheduler]"
                    cmd.Parameters.AddWithValue("@StartDate", criteria.StartDate)
                    cmd.Parameters.AddWithValue("@EndDate", criteria.EndDate)
                    cmd.Parameters.AddWithValue("@CustomSchedulerId", criteria.CustomSchedulerId)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        ' The first Read puts the reader on the header row that OnFetch expects.
                        ' If there is no row, the Id does not exist, and a DoesNotExistException
                        ' is thrown.
                        If dr.Read() Then
                            OnFetch(dr, Me)
                            _id = criteria.CustomSchedulerId
                        Else
                            Throw New DoesNotExistException(GetType(CustomAppointmentScheduler))
                        End If

                    End Using
                End Using
            End Using
        End Sub


#End Region


    End Class

End Namespace
