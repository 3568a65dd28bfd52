' Loads read-only user summaries from the [admin].[User] table into a list of UserInfo items.
' UserInfoList runs the query, walks the reader, and passes each current row to
' UserInfo.GetObject, whose DataPortal_Fetch copies four columns into private fields. One fetch
' returns every user except UserId 2. The other returns only users whose LastModifiedOn falls on
' or after a given date. The list is unlocked for writing, with change events silenced, only while
' the rows are being added.
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin
  <Serializable()> _
  Public Class UserInfo
    Inherits Core.CalvefenReadOnlyBase(Of UserInfo)

#Region " Business Properties "

    Private _Id As Integer
    Private _UserName As String
    Private _Active As Boolean
    Private _systemUser As Boolean

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property UserName() As String
      Get
        Return _UserName
      End Get
    End Property

    Public ReadOnly Property Active() As Boolean
      Get
        Return _Active
      End Get
    End Property

    Public ReadOnly Property SystemUser() As Boolean
      Get
        Return _systemUser
      End Get
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Expects the reader to be positioned on a row already; the fetch reads only that row and does
    ''' not advance the reader.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As UserInfo
      Return DataPortal.Fetch(Of UserInfo)(dr)
    End Function

    Private Sub New()
      ' Prevent construction
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Load the object from the datasource
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal dr As ExtendedSafeDataReader)
      ' These column names must match the names selected in UserInfoList.DataPortal_Fetch,
      ' otherwise the reader lookup fails.
      With dr
        _Id = .GetInteger("UserId")
        _UserName = .GetString("UserName")
        _Active = .GetBoolean("IsActive")
        _systemUser = .GetBoolean("IsSystemUser")
      End With
    End Sub

#End Region

  End Class

  <Serializable()> _
  Public NotInheritable Class UserInfoList
    Inherits CalvefenReadOnlyListBase(Of UserInfoList, UserInfo)

    ''' <summary>
    ''' Created once in the constructor under the key "User" and exposed through the overridden
    ''' CacheProperities member of the base list.
    ''' </summary>
    Private _CacheProperties As Cache.CacheRepository
    Friend Overrides ReadOnly Property CacheProperities() As Cache.CacheRepository
      Get
        Return _CacheProperties
      End Get
    End Property

    Private Sub New()
      _CacheProperties = New Cache.CacheRepository("User", Nothing)
    End Sub

    Private Sub DataPortal_Fetch()
      ' The list is read-only once loaded, so Add would be refused unless it is unlocked here;
      ' suppressing list-changed events avoids one notification per added row.
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cn.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          ' Placeholder {0} is reused in the WHERE clause, so the filter reads UserId <> 2 and the
          ' user with that id never appears in the list.
          cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4} WHERE {0} <> 2", _
                                  "UserId", _
                                  "UserName", _
                                  "IsActive", _
                                  "IsSystemUser", _
                                  "[admin].[User]")

          Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While sdr.Read()
              Me.Add(UserInfo.GetObject(sdr))
            End While
          End Using
        End Using
      End Using

      ' Relocks the list and resumes notifications once every row has been added.
      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of UserInfoList, Date))
      IsReadOnly = False
      RaiseListChangedEvents = False

      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cn.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = String.Format("SELECT {0}, {1}, {2}, {3} FROM {4} WHERE {0} <> 2 AND {5} >= @LastModifiedOn", _
                                  "UserId", _
                                  "UserName", _
                                  "IsActive", _
                                  "IsSystemUser", _
                                  "[admin].[User]", _
                                  "LastModifiedOn")

          ' The date is bound as a parameter rather than formatted into the SQL text, and the
          ' comparison is inclusive: a value of midnight on a given day returns users changed at
          ' or after that moment.
          cmd.Parameters.AddWithValue("@LastModifiedOn", criteria.Value)

          Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            While sdr.Read()
              Me.Add(UserInfo.GetObject(sdr))
            End While
          End Using
        End Using
      End Using

      IsReadOnly = True
      RaiseListChangedEvents = True
    End Sub

  End Class
End Namespace
