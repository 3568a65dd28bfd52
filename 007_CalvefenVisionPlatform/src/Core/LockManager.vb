' Coordinates record locks stored in [core].[RecordLock] for types that implement ILockableObject.
' A single shared LockManager remembers, for each "TypeName-Id" key, the lock id this process
' received when it took a lock. Every query runs as a private CSLA command through the data
' portal: RecordLockCommand locks or unlocks, LockEnquiryCommand checks, and UnlockUserCommand
' clears a user's locks. UnlockRecord and VerifyLock look the lock id up in that in-memory map, so
' they rely on LockRecord having been called first for the same record. A shared SyncLock object
' serialises access to the map.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data

Namespace Core

    ''' <summary>
    ''' Manages the lock information for the system
    ''' </summary>
    Public Class LockManager

#Region " Componentry "

#Region " Commands "

        ''' <summary>Handles the locking and unlocking of records in the system</summary>
        <Serializable()> _
        Private Class RecordLockCommand
            Inherits CommandBase

            ''' <summary>
            ''' Stored procedure names; which one runs depends on the constructor used.
            ''' </summary>
            Private Const LOCK_COMMAND As String = "[core].[LockRecord]"
            Private Const UNLOCK_COMMAND As String = "[core].[UnlockRecord]"

            ''' <summary>
            ''' The LockId constructor leaves this Nothing, which is how DataPortal_Execute tells an
            ''' unlock request from a lock request.
            ''' </summary>
            Private ReadOnly _ObjectType As String
            Private ReadOnly _ObjectId As Integer = 0
            Private ReadOnly _Description As String = ""
            Private _LockId As Integer = 0

            ReadOnly Property LockId() As Integer
                Get
                    Return _LockId
                End Get
            End Property

            ''' <summary>
            ''' Lock request. Only the type's simple Name is kept, so any type named Order is stored
            ''' as "Order".
            ''' </summary>
            Public Sub New(ObjectType As System.Type, ObjectId As Integer, Description As String)
                _ObjectType = ObjectType.Name
                _ObjectId = ObjectId
                _Description = Description
            End Sub

            ''' <summary>
            ''' Unlock request for a lock id returned earlier by a lock request.
            ''' </summary>
            Public Sub New(LockId As Integer)
                _LockId = LockId
            End Sub

            Protected Overrides Sub DataPortal_Execute()

                Using manager As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using command As SqlClient.SqlCommand = manager.Connection.CreateCommand

                        With command

                            If Not String.IsNullOrEmpty(Me._ObjectType) Then
                                .CommandType = CommandType.StoredProcedure
                                .CommandText = LOCK_COMMAND

                                .Parameters.AddWithValue("@ObjectType", _ObjectType)
                                .Parameters.AddWithValue("@ObjectId", _ObjectId)
                                .Parameters.AddWithValue("@Description", _Description)
                                ' The lock is recorded against the current principal's user, which
                                ' the enquiry by lock id later matches on.
                                .Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                                .Parameters.Add(New SqlClient.SqlParameter("@LockId", SqlDbType.Int) With {.Direction = ParameterDirection.Output})
                                .ExecuteNonQuery()

                                ' Read after ExecuteNonQuery; DirectCast throws if the procedure
                                ' leaves the output null.
                                _LockId = DirectCast(.Parameters("@LockId").Value, Integer)

                            Else
                                .CommandType = CommandType.StoredProcedure
                                .CommandText = UNLOCK_COMMAND

                                .Parameters.AddWithValue("@LockId", _LockId)
                                .ExecuteNonQuery()

                            End If

                        End With

                    End Using
                End Using

            End Sub

        End Class

        ''' <summary>Determines whether a record is locked and by which user</summary>
        <Serializable()> _
        Private Class LockEnquiryCommand
            Inherits CommandBase

            ''' <summary>
            ''' Finds whoever holds a lock on the given type and id, whatever the user.
            ''' </summary>
            Private Const OBJECT_LOCK_COMMAND As String = "SELECT U.UserName " + _
                                                           "FROM [core].[RecordLock] RL " + _
                                                           "INNER JOIN [admin].[User] U " + _
                                                           "ON RL.UserId = U.UserId " + _
                                                           "WHERE RL.ObjectType = @ObjectType " + _
                                                           "AND RL.ObjectId = @ObjectId"

            ''' <summary>
            ''' Matches only a lock that has the given id and belongs to the current user, so
            ''' another user's lock id returns no row.
            ''' </summary>
            Private Const SIMPLE_LOCK_COMMAND As String = "SELECT U.UserName " + _
                                                          "FROM [core].[RecordLock] RL " + _
                                                          "INNER JOIN [admin].[User] U " + _
                                                          "ON RL.UserId = U.UserId " + _
                                                          "WHERE RL.LockId = @LockId " + _
                                                          "AND RL.UserId = @UserId"

            Private ReadOnly _ObjectType As String
            Private ReadOnly _ObjectId As Integer = 0
            Private ReadOnly _LockId As Integer = 0

            ''' <summary>
            ''' Set only when a row is found; otherwise it keeps its previous value, which is
            ''' Nothing for a new command.
            ''' </summary>
            Public Property UserName() As String

            Private _IsLocked As Boolean
            ReadOnly Property IsLocked() As Boolean
                Get
                    Return _IsLocked
                End Get
            End Property

            Public Sub New(ObjectType As System.Type, ObjectId As Integer)
                _ObjectType = ObjectType.Name
                _ObjectId = ObjectId
            End Sub

            Public Sub New(LockId As Integer)
                _LockId = LockId
            End Sub


            Protected Overrides Sub DataPortal_Execute()

                Using manager As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using command As SqlClient.SqlCommand = manager.Connection.CreateCommand

                        With command

                            .CommandType = CommandType.Text

                            ' Same rule as RecordLockCommand: an empty object type selects the
                            ' lock-id query.
                            If String.IsNullOrEmpty(Me._ObjectType) Then

                                .CommandText = SIMPLE_LOCK_COMMAND

                                .Parameters.AddWithValue("@LockId", _LockId)
                                .Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)


                            Else
                                .CommandText = OBJECT_LOCK_COMMAND

                                .Parameters.AddWithValue("@ObjectType", _ObjectType)
                                .Parameters.AddWithValue("@ObjectId", _ObjectId)

                            End If

                            Using Reader As New ExtendedSafeDataReader(command.ExecuteReader())

                                ' Only the first row is used; any row at all means the record is
                                ' locked.
                                If Reader.Read() Then
                                    UserName = Reader.GetString("UserName")
                                    _IsLocked = True

                                Else
                                    _IsLocked = False

                                End If

                            End Using

                        End With

                    End Using
                End Using

            End Sub

        End Class


#End Region

#End Region

#Region " Locking "

        ''' <summary>
        ''' Created once and always returned by GetManager, so every caller in the process shares
        ''' one lock map.
        ''' </summary>
        Private Shared ReadOnly _instance As New LockManager
        ''' <summary>
        ''' The key is "TypeName-ObjectId", for example "Order-42" for type Order with id 42; the
        ''' value is the database lock id.
        ''' </summary>
        Private ReadOnly _currentLocks As System.Collections.Generic.Dictionary(Of String, Integer)
        ''' <summary>
        ''' Monitor locks are re-entrant, so a method holding this lock can still call GetLockId,
        ''' which takes it again on the same thread.
        ''' </summary>
        Private ReadOnly _threadLock As New Object()

        ''' <summary>Return the Singleton Instance of the Lock Manager</summary>
        Public Shared Function GetManager() As LockManager

            Return _instance

        End Function

        Private Sub New()

            SyncLock _threadLock
                _currentLocks = New System.Collections.Generic.Dictionary(Of String, Integer)
            End SyncLock

        End Sub

        ''' <summary>Lock a record for the current user</summary>
        Public Sub LockRecord(ObjectType As System.Type, ObjectId As Integer, Description As String)

            SyncLock _threadLock

                Dim lockCommand As RecordLockCommand

                ' Ids of zero or less, and types without ILockableObject, are skipped silently.
                ' The interface is looked up by its simple name.
                If ObjectId <= 0 OrElse ObjectType.GetInterface(GetType(ILockableObject).Name) Is Nothing Then Exit Sub

                Using manager As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                    Dim userName As String = String.Empty

                    ' Any existing lock blocks the request, including one this process holds: with
                    ' a cached lock id, the enquiry finds the current user's own lock and reports
                    ' it as locked.
                    If IsRecordLocked(ObjectType, ObjectId, userName) Then
                        If userName <> String.Empty Then
                            ' The holder's name is known only when the enquiry found a row, so the
                            ' exception names the holder when it can.
                            Throw New Exception.InvalidLockException(ObjectType.Name, userName)
                        Else
                            Throw New Exception.InvalidLockException(ObjectType.Name)
                        End If
                    End If

                    lockCommand = New RecordLockCommand(ObjectType, ObjectId, Description)
                    lockCommand = Csla.DataPortal.Execute(Of RecordLockCommand)(lockCommand)

                    ' If the key is already present, Add throws ArgumentException and the entry is
                    ' replaced with the new lock id.
                    Try
                        _currentLocks.Add(String.Format("{0}-{1}", ObjectType.Name, ObjectId), lockCommand.LockId)
                    Catch ex As ArgumentException
                        _currentLocks.Remove(String.Format("{0}-{1}", ObjectType.Name, ObjectId))
                        _currentLocks.Add(String.Format("{0}-{1}", ObjectType.Name, ObjectId), lockCommand.LockId)
                    End Try

                End Using

            End SyncLock

        End Sub

        ''' <summary>Unlock a record for the current user</summary>
        Public Sub UnlockRecord(ObjectType As System.Type, ObjectId As Integer)

            SyncLock _threadLock

                ' Same type guard as LockRecord, but the id is not checked.
                If ObjectType Is Nothing OrElse ObjectType.GetInterface(GetType(ILockableObject)?.Name) Is Nothing Then Exit Sub

                Using manager As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                    ' GetLockId gives 0 when the record was not locked through this manager, and
                    ' the unlock procedure is then called with lock id 0. Removing a missing key
                    ' from the map does nothing.
                    Csla.DataPortal.Execute(Of RecordLockCommand)(New RecordLockCommand(GetLockId(ObjectType, ObjectId)))
                    _currentLocks.Remove(String.Format("{0}-{1}", ObjectType.Name, ObjectId))

                End Using

            End SyncLock

        End Sub

        ''' <summary>
        ''' Returns 0 (Nothing for Integer) when the key is absent, which IsRecordLocked takes to
        ''' mean that no lock is held here.
        ''' </summary>
        Private Function GetLockId(ObjectType As System.Type, ObjectId As Integer) As Integer

            SyncLock _threadLock

                If Not _currentLocks.ContainsKey(String.Format("{0}-{1}", ObjectType.Name, ObjectId)) Then
                    Return Nothing
                End If
                Return _currentLocks(String.Format("{0}-{1}", ObjectType.Name, ObjectId))

            End SyncLock

        End Function

        ''' <summary>Determine whether the record is locked</summary>
        ''' <param name="UserName">By  reference inforation that can be used to identify the username for a locked record</param>
        Public Function IsRecordLocked(ObjectType As System.Type, ObjectId As Integer, ByRef UserName As String) As Boolean

            ' Types and ids outside the lockable range are reported as unlocked, and UserName is
            ' left untouched.
            If ObjectId <= 0 OrElse ObjectType.GetInterface(GetType(ILockableObject).Name) Is Nothing Then Return False


            ' When this process holds the lock id, the check narrows to that lock and the current
            ' user. Otherwise any user's lock on the type and id counts.
            If GetLockId(ObjectType, ObjectId) <> 0 Then
                Return IsRecordLocked(GetLockId(ObjectType, ObjectId), UserName)
            End If

            Dim lockCommand As New LockEnquiryCommand(ObjectType, ObjectId)
            lockCommand = Csla.DataPortal.Execute(Of LockEnquiryCommand)(lockCommand)
            ' UserName changes only when a lock is found.
            If lockCommand.IsLocked Then UserName = lockCommand.UserName
            Return lockCommand.IsLocked

        End Function

        Private Function IsRecordLocked(LockId As Integer, ByRef UserName As String) As Boolean
            Dim lockCommand As New LockEnquiryCommand(LockId)
            lockCommand = Csla.DataPortal.Execute(Of LockEnquiryCommand)(lockCommand)
            If lockCommand.IsLocked Then UserName = lockCommand.UserName
            Return lockCommand.IsLocked

        End Function

        ''' <summary>
        ''' Deletes the given user's lock rows in the database through UnlockUserCommand.
        ''' </summary>
        Friend Sub UnlockUser(ByVal UserId As Integer)

            Dim command As New UnlockUserCommand(UserId)
            Csla.DataPortal.Execute(Of UnlockUserCommand)(command)

        End Sub

        ''' <summary>
        ''' Throws InvalidLockException unless the lock id cached for this record still exists and
        ''' belongs to the current user. Non-lockable types and ids of zero or less pass without a
        ''' check.
        ''' </summary>
        Public Sub VerifyLock(ObjectType As System.Type, ObjectId As Integer)
            Dim userName As String = String.Empty

            If ObjectType.GetInterface(GetType(ILockableObject).Name) Is Nothing OrElse ObjectId <= 0 Then Exit Sub

            If Not IsRecordLocked(GetLockId(ObjectType, ObjectId), userName) Then
                If userName <> String.Empty Then
                    Throw New Exception.InvalidLockException(ObjectType.Name, userName)
                Else
                    Throw New Exception.InvalidLockException(ObjectType.Name)
                End If
            End If

        End Sub


#End Region

#Region " Commands "

        <Serializable()> _
        Private Class UnlockUserCommand
            Inherits CommandBase

            Private ReadOnly _UserId As Integer = 0

            Public Sub New(ByVal UserId As Integer)
                _UserId = UserId
            End Sub

            ''' <summary>
            ''' The delete runs inside a TransactionScope.
            ''' </summary>
            <Transactional(Csla.TransactionalTypes.TransactionScope)> _
            Protected Overrides Sub DataPortal_Execute()

                Using manager As ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                    Using command As SqlClient.SqlCommand = manager.Connection.CreateCommand

                        command.CommandType = CommandType.Text
                        ' "@UserId = -1" makes the condition true for every row, so passing -1
                        ' clears the whole table.
                        command.CommandText = "DELETE [core].[RecordLock] WHERE UserId = @UserId OR @UserId = -1"

                        With command
                            .Parameters.AddWithValue("@UserId", _UserId)
                            .ExecuteNonQuery()

                        End With

                    End Using
                End Using

            End Sub

        End Class

#End Region

    End Class

End Namespace
