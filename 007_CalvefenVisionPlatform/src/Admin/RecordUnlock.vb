' Shows current record locks and releases chosen ones. RecordUnlockList.GetList reads each lock
' row joined to its user's name and builds one RecordUnlock per row; a caller ticks Unlock on the
' locks to release. Saving the list runs DataPortal_Update inside a transaction scope. There the
' base list's Child_Update hands the children to the child data portal, and each child with Unlock
' set deletes its lock row by LockId.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace Admin

  <Serializable()>
  Public Class RecordUnlock
    Inherits Core.CalvefenBusinessBase(Of RecordUnlock)

#Region " Business Methods "

    Private Shared IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared LockedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LockedBy)
    Private Shared TypeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Type)
    Private Shared DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Private Shared LockedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.LockedOn)
    ''' <summary>
    ''' Registered with a default of False, so every lock starts unticked and nothing is deleted
    ''' unless a caller sets it.
    ''' </summary>
    Private Shared UnlockProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Unlock, "Unlock", False)

    Public Overrides ReadOnly Property Id As Integer
      Get
        Return GetProperty(IdProperty)
      End Get
    End Property

    Public ReadOnly Property LockedBy As String
      Get
        Return GetProperty(LockedByProperty)
      End Get
    End Property

    Public ReadOnly Property Type As String
      Get
        Return GetProperty(TypeProperty)
      End Get
    End Property

    Public ReadOnly Property Description As String
      Get
        Return GetProperty(DescriptionProperty)
      End Get
    End Property

    Public ReadOnly Property LockedOn As DateTime
      Get
        Return GetProperty(LockedOnProperty)
      End Get
    End Property

    Public Property Unlock As Boolean
      Get
        Return GetProperty(UnlockProperty)
      End Get
      Set(value As Boolean)
        SetProperty(UnlockProperty, value)
      End Set
    End Property

#End Region

#Region " Factory Methods "

    Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As RecordUnlock
      Return DataPortal.FetchChild(Of RecordUnlock)(dr)
    End Function

    Private Sub New()
      ' require use of factory methods
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Type goes through the ToFriendlyName extension for display; the other columns are copied as
    ''' read.
    ''' </summary>
    Private Sub Child_Fetch(dr As ExtendedSafeDataReader)
      With dr
        LoadProperty(IdProperty, .GetInteger("LockId"))
        LoadProperty(LockedByProperty, .GetString("UserName"))
        LoadProperty(TypeProperty, .GetString("ObjectType").ToFriendlyName)
        LoadProperty(DescriptionProperty, .GetString("Description"))
        LoadProperty(LockedOnProperty, .GetDateTime("CreatedOn"))
      End With
    End Sub

    ''' <summary>
    ''' Only the Unlock flag matters here, since every other property is read-only; when it is set,
    ''' the single lock row with this LockId is deleted.
    ''' </summary>
    Private Sub Child_Update()
      If Unlock Then
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
          Using cmd = ctx.Connection.CreateCommand
            cmd.CommandType = CommandType.Text
            cmd.CommandText = String.Format("DELETE {0} WHERE {1} = @LockId", "[core].[RecordLock]", "LockId")
            cmd.Parameters.AddWithValue("@LockId", Id)
            cmd.ExecuteNonQuery()
          End Using
        End Using
      End If
    End Sub

#End Region

  End Class

  <Serializable()>
  Public Class RecordUnlockList
    Inherits Core.CalvefenBusinessListBase(Of RecordUnlockList, RecordUnlock)

    Public Shared Function GetList() As RecordUnlockList
      Return DataPortal.Fetch(Of RecordUnlockList)()
    End Function

    Private Sub New()
      ' require use of factory methods
    End Sub

    Private Sub DataPortal_Fetch()
      RaiseListChangedEvents = False

      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = ctx.Connection.CreateCommand()
          cmd.CommandType = CommandType.Text
          ' Produces SELECT [core].[RecordLock].*, [admin].[User].UserName joined on matching
          ' UserId; with an inner join, locks whose UserId matches no user row are left out of the
          ' list.
          cmd.CommandText = String.Format("SELECT {0}.*, {1}.{2} FROM {0} INNER JOIN {1} ON {0}.{3} = {1}.{4}",
                                          "[core].[RecordLock]", "[admin].[User]", "UserName", "UserId", "UserId")
          Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
            While dr.Read
              Add(RecordUnlock.GetObject(dr))
            End While
          End Using
        End Using
      End Using

      RaiseListChangedEvents = True
    End Sub

    ''' <summary>
    ''' The transaction scope covers every child delete, so an exception in one rolls back the
    ''' deletes made before it.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
      ' The connection context stays open while the children update.
      Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Child_Update()
      End Using
    End Sub

  End Class

End Namespace
