Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security

Namespace Licensing
  ''' <summary>
  ''' Holds this process's concurrent-user seat. Issue, renew and hand-in all run under _LockObject,
  ''' and a heartbeat thread renews the lease before it lapses.
  ''' </summary>
  Friend Class UserLicenseTokenHandler

#Region " Thread Variables "

    Private _HeartbeatThread As Threading.Thread

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' Serializes the caller's thread and the heartbeat thread. SyncLock is re-entrant for one
    ''' thread, so the heartbeat holding it while Renew calls Issue, which locks again, does not
    ''' deadlock.
    ''' </summary>
    Private _LockObject As New Object
    Private _SiteLicense As SiteLicense
    Private _OnlineUserLicenseToken As OnlineUserLicenseToken

#End Region

#Region " Constructors "

    Public Sub New()
      Try
        _SiteLicense = SiteLicense.GetSiteLicense
      Catch ex As System.Exception
        Throw
      End Try
    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property SiteLicense As SiteLicense
      Get
        Return _SiteLicense
      End Get
    End Property

    Public ReadOnly Property OnlineUserLicenseToken As OnlineUserLicenseToken
      Get
        Return _OnlineUserLicenseToken
      End Get
    End Property

#End Region

#Region " Methods "

#Region " Document Locking "

    'This method is complete, Product security test validated under production
#Region "Documentation"
    ''' <remarks>
    '''  Description:
    '''    Issue a user license token, if a token doesn't exist in the event of an affirmative response from the product
    '''    security test.
    ''' 
    '''  License Types:
    '''    Concurrent
    ''' 
    '''  Storage Devices:
    '''    SQL Connection - Local
    ''' </remarks>
#End Region
    ''' <summary>
    ''' Expired and orphaned tokens are purged first so the count checked against NumberOfUsers
    ''' holds only live seats. An existing token for this process is just extended. Otherwise a new
    ''' one is made while seats remain, else NumberOfUsersExceededException is thrown.
    ''' </summary>
    Public Sub IssueOnlineUserLicenseToken()
      SyncLock _LockObject
        'First, delete all expired licenses
        DeleteExpiredOnlineUserLicenseTokens()

        'For enhanced protection, also remove all tokens where the process is no longer valid
        RemoveInvalidProcessIdTokens()

        ' A token is this process's own only when user name, computer, process id and site license
        ' all match.
        If OnlineUserLicenseTokenExits() Then
          'No need to validate the token as this has already been done in Even though the current token has been deleted, it hasn't yet been reflected on the sitelicense object
          If _OnlineUserLicenseToken Is Nothing Then
            ' The row exists but is not held in memory, so it is reloaded rather than creating a
            ' second row for the same process.
            _OnlineUserLicenseToken = OnlineUserLicenseToken.GetOnlineUserLicenseToken(_SiteLicense.Id)
          End If
        Else
          'If the number of available 
          If OnlineUserLicenseTokenLicensesUsed() < _SiteLicense.Limits.NumberOfUsers Then

            'Clean up the CacheDeleted table if it is a new session
            If OnlineUserLicenseTokenLicensesUsed() = 0 Then
              ScalarCommand.Execute(Of Integer)(String.Format("DELETE FROM {0}", "[core].[CacheDeleted]"))
            End If

            If _OnlineUserLicenseToken Is Nothing Then
              _OnlineUserLicenseToken = OnlineUserLicenseToken.NewOnlineUserLicenseToken(_SiteLicense.Id)
            End If
          Else
            ' Nothing has been saved at this point, and the heartbeat is not started.
            Throw New NumberOfUsersExceededException
          End If
        End If
        ' Every call, renewals included, sets expiry to now plus the lease. With a 10-minute
        ' lease, a renewal at minute 9 moves expiry to minute 19.
        _OnlineUserLicenseToken.ExpiryDateTime = New Csla.SmartDate(Date.Now.AddMinutes(Constants.OnlineLeaseTimeInMinutes))
        _OnlineUserLicenseToken = _OnlineUserLicenseToken.Save
        ' Re-read so the forced save overwrites the latest stored site license, not the copy
        ' loaded at construction.
        _SiteLicense = SiteLicense.GetSiteLicense()
        _SiteLicense.Statistics.ResetInfo()
        _SiteLicense = _SiteLicense.SaveForced()
      End SyncLock
      'Start the heartbeat
      StartOnlineTokenUpdaterHeartbeat()
    End Sub

#Region "Documentation"
    ''' <remarks>
    '''  Description:
    '''    Has to be kept as separate procedure call from initial issue call due to certain backend processing issues.
    '''    Renew the online token, if still valid, if not, just recreate. This needs to be done while handling
    '''    17/12/2010 - Also restart the heartbeat.
    ''' 
    '''  License Types:
    '''    Concurrent
    ''' 
    '''  Storage Devices:
    '''    Local
    ''' <para></para>
    ''' </remarks>
#End Region
    ''' <summary>
    ''' Renewal is a full reissue. If this process's row has been purged after its lease lapsed, a
    ''' new seat is taken, and that can throw NumberOfUsersExceededException when the limit is
    ''' reached.
    ''' </summary>
    Public Sub RenewOnlineUserLicenseToken()
      'Renew the token
      IssueOnlineUserLicenseToken()
    End Sub

#Region "Documentation"
    ''' <remarks>
    '''  Description:
    '''    Return the online token to the available pool. Note that this needs to be done even if it has expired. 
    ''' 17/12/2010 - Stop the heartbeat if it is not already stoppped.
    ''' 
    '''  License Types:
    '''    Concurrent
    ''' 
    '''  Storage Devices:
    '''    Local
    ''' 
    ''' </remarks>
#End Region
    ''' <summary>
    ''' The heartbeat is stopped before the delete so a renewal cannot re-issue the seat being
    ''' handed in. When no token exists for this process, nothing is saved and statistics are not
    ''' incremented.
    ''' </summary>
    Public Sub HandInOnlineUserLicenseToken()
      SyncLock _LockObject
        'Stop the heartbeat
        StopOnlineTokenUpdaterHeartbeat()

        'Return the token
        If OnlineUserLicenseTokenExits() Then
          If _OnlineUserLicenseToken Is Nothing Then
            _OnlineUserLicenseToken = OnlineUserLicenseToken.GetOnlineUserLicenseToken(_SiteLicense.Id)
          End If

          _SiteLicense = SiteLicense.GetSiteLicense()
          _SiteLicense.Product.Version = Security.VersionDetails.ApplicationFileVersion
          _SiteLicense.Statistics.IncrementStatistics()
          _SiteLicense = _SiteLicense.SaveForced

          ' Delete only marks the token; Save performs the removal. The field is then cleared so a
          ' later issue creates a fresh token.
          _OnlineUserLicenseToken.Delete()
          _OnlineUserLicenseToken = _OnlineUserLicenseToken.Save()
          _OnlineUserLicenseToken = Nothing
        End If
      End SyncLock
    End Sub

#Region " Storage Device Methods "

#Region " SQL Command Methods "

    'Returns true if online token exists in database
#Region "Documentation"
    ''' <remarks>
    '''  Description:
    '''    Return true if online user token is already out there.
    ''' 
    '''  License Types:
    '''    Concurrent
    ''' 
    '''  Storage Devices:
    '''    SQL Command
    ''' 
    ''' </remarks>
#End Region
    ''' <summary>
    ''' Expiry is not checked here; IssueOnlineUserLicenseToken deletes expired rows before calling
    ''' this.
    ''' </summary>
    Private Function OnlineUserLicenseTokenExits() As Boolean

      Return Csla.DataPortal.Execute(Of OnlineUserLicenseTokenExitsCommand)(New OnlineUserLicenseTokenExitsCommand(_SiteLicense.Id)).Exists

    End Function

    'Gets the number of online tokens in database
#Region "Documentation"
    ''' <remarks>
    '''  Description:
    '''    Retrieve the number of online user license tokens out there.
    ''' 
    '''  License Types:
    '''    Concurrent
    ''' 
    '''  Storage Devices:
    '''    SQL Command
    ''' 
    ''' </remarks>
#End Region
    ''' <summary>
    ''' Counts only unexpired tokens of this site license, compared against local Date.Now.
    ''' </summary>
    Private Function OnlineUserLicenseTokenLicensesUsed() As Integer

      Return Csla.DataPortal.Execute(Of OnlineUserLicenseTokensUsedCommand)(New OnlineUserLicenseTokensUsedCommand(_SiteLicense.Id)).OnlineUserLicenseTokensUsed

    End Function

    'Deletes expired tokens
#Region "Documentation"
    ''' <remarks>
    '''  Description:
    '''    Delete timed out tokens that is usually present as an aftermath of an application crash.
    ''' 
    '''  License Types:
    '''    Concurrent
    ''' 
    '''  Storage Devices:
    '''    SQL Command
    ''' 
    ''' </remarks>
#End Region
    Private Sub DeleteExpiredOnlineUserLicenseTokens()

      Csla.DataPortal.Execute(Of DeleteExpiredOnlineUserLicenseTokensCommand)(New DeleteExpiredOnlineUserLicenseTokensCommand)

    End Sub

#Region "Documentation"
    ''' <remarks>
    '''  Description:
    '''    Start the updating of license expiry by starting the heartbeat thread, if it has not yet been started.
    '''    This is used to update the expiry times on the token so that other users will not be able to acquire the token.
    ''' 
    '''  License Types:
    '''    Concurrent
    ''' 
    '''  Storage Devices:
    '''    Local
    ''' 
    ''' </remarks>
#End Region
    ''' <summary>
    ''' At most one heartbeat per handler. The heartbeat's own renewals reach this with the field
    ''' set and reuse the running thread.
    ''' </summary>
    Private Sub StartOnlineTokenUpdaterHeartbeat()
      If _HeartbeatThread Is Nothing Then
        ' Created as a foreground thread because IsBackground is not set, so it keeps the process
        ' alive until StopOnlineTokenUpdaterHeartbeat aborts it.
        _HeartbeatThread = New Threading.Thread(AddressOf OnlineTokenUpdater)
        _HeartbeatThread.Start()
      End If
    End Sub

#Region "Documentation"
    ''' <remarks>
    '''  Description:
    '''    Stop the updating of license expiry times by stopping the heartbeat.
    ''' 
    '''  License Types:
    '''    Concurrent
    ''' 
    '''  Storage Devices:
    '''    Local
    ''' 
    ''' </remarks>
#End Region
    Private Sub StopOnlineTokenUpdaterHeartbeat()
      If Not _HeartbeatThread Is Nothing Then
        _HeartbeatThread.Abort()
        _HeartbeatThread = Nothing
      End If
    End Sub

    'Updater Thread
#Region "Documentation"
    ''' <remarks>
    '''  Description:
    '''    OnlineTokenUpdater - Heartbeat method used to renew the licenses periodically before the lease expires.
    ''' 
    '''  License Types:
    '''    Concurrent
    ''' 
    '''  Storage Devices:
    '''    Thread
    ''' 
    ''' </remarks>
#End Region
    Private Sub OnlineTokenUpdater()

      Do While True
        ' Sleeps for 90% of the lease so renewal lands before expiry. The minutes argument is
        ' converted to Integer with round-half-to-even: a 10-minute lease gives 9 minutes, 540,000
        ' ms, but a 5-minute lease gives 4.5, which rounds to 4.
        Threading.Thread.Sleep(New TimeSpan(0, Constants.OnlineLeaseTimeInMinutes * 0.9, 0).TotalMilliseconds)
        ' Failures are swallowed so one failed renewal does not end the loop; the next attempt
        ' comes after another interval. A ThreadAbortException is re-raised at the end of the
        ' Catch, so Abort still ends the loop.
        Try
          'Renew the token
          SyncLock _LockObject
            RenewOnlineUserLicenseToken()
          End SyncLock
        Catch ex As System.Exception
          'Just ignore errors here
        End Try
      Loop
    End Sub

    ''' <summary>
    ''' Deletes this computer's unexpired tokens whose process no longer runs, since such rows would
    ''' otherwise hold a seat until they expire. A row whose id has been taken by another running
    ''' process is kept.
    ''' </summary>
    Private Sub RemoveInvalidProcessIdTokens()
      For Each processId As Integer In Csla.DataPortal.Execute(Of GetValidOnlineTokenProcessIdsForComputerCommand)(New GetValidOnlineTokenProcessIdsForComputerCommand(My.Computer.Name)).ProcessIDs

        Dim _proces As Process = Nothing
        Try
          ' Throws ArgumentException when no process has this id; the Finally block then deletes
          ' the row.
          _proces = Process.GetProcessById(processId, My.Computer.Name)

        Catch ex As ArgumentException
          _proces = Nothing
        Finally
          If _proces Is Nothing Then
            Csla.DataPortal.Execute(New DeleteOnlineTokenWithProcessIdForComputerCommand(My.Computer.Name, processId))
          End If
        End Try

      Next

    End Sub

    Private Sub RemoveInvalidRecordLocks()
      Csla.DataPortal.Execute(Of RemoveInvalidRecordLockCommand)(New RemoveInvalidRecordLockCommand(OnlineUserLicenseTokenLicensesUsed()))
    End Sub

#Region " Command Objects "

    <Serializable()> _
    Private Class OnlineUserLicenseTokenExitsCommand
      Inherits Csla.CommandBase

      Private _UserName As String
      Private _ClientComputer As String
      Private _ProcessId As Integer
      Private _SiteLicenseId As Integer

      Private _Exists As Boolean
      Public ReadOnly Property Exists As Boolean
        Get
          Return _Exists
        End Get
      End Property

      Public Sub New(ByVal SiteLicenseId As Integer)
        ' Token identity is captured here, on the calling side, before the command is sent through
        ' the data portal.
        _UserName = Principal.CurrentPrincipal().UserName
        _ClientComputer = My.Computer.Name
        _ProcessId = Process.GetCurrentProcess().Id
        _SiteLicenseId = SiteLicenseId
      End Sub

      Protected Overrides Sub DataPortal_Execute()
        Using connection = ConnectionManager.GetCommonManager()
          Using cmd = connection.Connection.CreateCommand()
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT COUNT(*) FROM OnlineUserLicenseTokens WHERE UserName = @UserName AND ClientComputer = @ClientComputer AND ProcessId = @ProcessId AND SiteLicenseId = @SiteLicenseId"

            'string comparisons are case sensitive for this id to be unique
            cmd.Parameters.AddWithValue("@UserName", _UserName)
            cmd.Parameters.AddWithValue("@ClientComputer", _ClientComputer)
            cmd.Parameters.AddWithValue("@ProcessId", _ProcessId)
            cmd.Parameters.AddWithValue("@SiteLicenseId", _SiteLicenseId)

            Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
              ' COUNT(*) always yields exactly one row, so a single Read is enough.
              dr.Read()
              _Exists = dr.GetInteger(0) > 0
            End Using
          End Using
        End Using
      End Sub

    End Class

    <Serializable()> _
    Private Class OnlineUserLicenseTokensUsedCommand
      Inherits Csla.CommandBase

      Private _SiteLicenseId As Integer

      Private _OnlineUserLicenseTokensUsed As Integer
      Public ReadOnly Property OnlineUserLicenseTokensUsed As Integer
        Get
          Return _OnlineUserLicenseTokensUsed
        End Get
      End Property

      Public Sub New(ByVal SiteLicenseId As Integer)
        _SiteLicenseId = SiteLicenseId
      End Sub
      Protected Overrides Sub DataPortal_Execute()
        Using connection = ConnectionManager.GetCommonManager()
          Using cmd = connection.Connection.CreateCommand()
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT COUNT(*) FROM OnlineUserLicenseTokens WHERE ExpiryDateTime > @ExpiryDateTime AND SiteLicenseId = @SiteLicenseId"

            ' Compared with local Date.Now, matching the local time that
            ' IssueOnlineUserLicenseToken writes as expiry.
            cmd.Parameters.AddWithValue("@ExpiryDateTime", Date.Now)
            cmd.Parameters.AddWithValue("@SiteLicenseId", _SiteLicenseId)

            Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
              dr.Read()
              _OnlineUserLicenseTokensUsed = dr.GetInteger(0)
            End Using
          End Using
        End Using
      End Sub

    End Class

    <Serializable()> _
    Private Class DeleteExpiredOnlineUserLicenseTokensCommand
      Inherits Csla.CommandBase

      Public Sub New()

      End Sub

      Protected Overrides Sub DataPortal_Execute()
        Using connection = ConnectionManager.GetCommonManager()
          Using cmd = connection.Connection.CreateCommand()
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "deleteExpiredOnlineUserLicenseTokens"

            cmd.Parameters.AddWithValue("@ExpiryDateTime", Date.Now)

            cmd.ExecuteNonQuery()
          End Using
        End Using
      End Sub

    End Class

    <Serializable()> _
    Private Class GetValidOnlineTokenProcessIdsForComputerCommand
      Inherits Csla.CommandBase

      Private _computerName As String

      Private _processIDs As New List(Of Integer)
      Public ReadOnly Property ProcessIDs As List(Of Integer)
        Get
          Return _processIDs
        End Get
      End Property

      Public Sub New(ByVal ComputerName As String)
        _computerName = ComputerName
      End Sub

      Protected Overrides Sub DataPortal_Execute()
        Using connection = ConnectionManager.GetCommonManager()
          Using cmd = connection.Connection.CreateCommand()
            cmd.CommandType = CommandType.Text
            cmd.CommandText = "SELECT ProcessId FROM OnlineUserLicenseTokens WHERE ClientComputer = @ComputerName AND ExpiryDateTime > @ExpiryDateTime"

            'string comparisons are case sensitive for this id to be unique
            cmd.Parameters.AddWithValue("@ComputerName", _computerName)
            cmd.Parameters.AddWithValue("@ExpiryDateTime", Date.Now)

            Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
              Do While dr.Read()
                _processIDs.Add(dr.GetInteger(0))
              Loop
            End Using
          End Using
        End Using
      End Sub

    End Class

    <Serializable()> _
    Private Class DeleteOnlineTokenWithProcessIdForComputerCommand
      Inherits Csla.CommandBase

      Private _computerName As String
      Private _processID As Integer

      Public Sub New(ByVal ComputerName As String, ByVal ProcessID As Integer)
        _computerName = ComputerName
        _processID = ProcessID
      End Sub

      Protected Overrides Sub DataPortal_Execute()
        'This section of values need to be secured by encryption. 
        Using connection = ConnectionManager.GetCommonManager()
          Using cmd = connection.Connection.CreateCommand()
            cmd.CommandType = CommandType.Text
            ' Removes every token of that process on that computer, whatever its user or site
            ' license.
            cmd.CommandText = "DELETE FROM OnlineUserLicenseTokens WHERE ClientComputer = @ComputerName AND ProcessId = @ProcessId"

            'string comparisons are case sensitive for this id to be unique
            cmd.Parameters.AddWithValue("@ComputerName", _computerName)
            cmd.Parameters.AddWithValue("@ProcessId", _processID)

            cmd.ExecuteNonQuery()
          End Using
        End Using
      End Sub

    End Class

    <Serializable()> _
    Private Class RemoveInvalidRecordLockCommand
      Inherits Csla.CommandBase

      Private _OnlineUserCount As Integer = 0

      Public Sub New(ByVal OnlineUsers As Integer)
        _OnlineUserCount = OnlineUsers
      End Sub

      Protected Overrides Sub DataPortal_Execute()
        If _OnlineUserCount = 0 Then
          'This section of values need to be secured by encryption. 
          Using connection = ConnectionManager.GetCompanyManager(Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = connection.Connection.CreateCommand()
              cmd.CommandType = CommandType.Text
              cmd.CommandText = "[core].[RecordLock]"

              cmd.ExecuteNonQuery()
            End Using
          End Using
        End If
      End Sub

    End Class

#End Region

#End Region

#End Region

#End Region

#End Region

  End Class
End Namespace
