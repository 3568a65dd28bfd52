' Represents one saved state row for a user. It is read from a data reader while UserStateList
' loads and deleted from the database when flagged. All values except DeleteAction come from
' Child_Fetch. DeleteAction decides whether Child_Update calls the delete procedure.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Commands
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin

  <Serializable()> _
  Public Class UserState
    Inherits CalvefenGeneralBusinessBase(Of UserState)

#Region " Business Methods "

#Region "Properties"


    ''' <summary>
    ''' Holds the user id passed in by the list, not a row id, so every item in one list has the
    ''' same Id.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property
    Private _Id As Integer


    Public ReadOnly Property Key() As String
      Get
        Return _Key
      End Get
    End Property
    Private _Key As String

    Public ReadOnly Property [Group]() As String
      Get
        Return _Group
      End Get
    End Property
    Private _Group As String

    Public ReadOnly Property SubGroup() As String
      Get
        Return _SubGroup
      End Get
    End Property
    Private _SubGroup As String

    Public ReadOnly Property TouchMode() As Boolean
      Get
        Return _TouchMode
      End Get
    End Property
    Private _TouchMode As Boolean

    ''' <summary>
    ''' The shown name is the Description column passed through CommonCommands.TrimName together
    ''' with the group and subgroup.
    ''' </summary>
    Public ReadOnly Property Name() As String
      Get
        Return CommonCommands.TrimName(_Name, _Group, _SubGroup)
      End Get
    End Property
    Private _Name As String = String.Empty

    ''' <summary>
    ''' Setting this through SetProperty marks the item changed, so the next save of the parent
    ''' reaches Child_Update.
    ''' </summary>
    Public Property DeleteAction() As Boolean
      Get
        Return GetProperty(_DeleteActionProperty)
      End Get
      Set(ByVal Value As Boolean)
        SetProperty(_DeleteActionProperty, Value)
      End Set
    End Property
    Private Shared ReadOnly _DeleteActionProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.DeleteAction)

#End Region

#End Region

#Region " Factory Methods "

    Private Sub New()

      DisableIEditableObject = True

    End Sub

    ''' <summary>
    ''' The reader must already be on a row; the user and touch mode are copied onto the item.
    ''' </summary>
    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader, ByVal User As Integer, ByVal TouchMode As Boolean) As UserState

      Return DataPortal.FetchChild(Of UserState)(edr, User, TouchMode)

    End Function

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader, ByVal User As Integer, ByVal TouchMode As Boolean)

      _Id = User
      _TouchMode = TouchMode
      _Key = edr.GetString("StateId")
      _Name = edr.GetString("Description")
      _Group = edr.GetString("GroupDescription")
      _SubGroup = edr.GetString("SubGroupDescription")

    End Sub

    ''' <summary>
    ''' Does nothing unless DeleteAction is True. The delete is keyed by Key, the user id and
    ''' TouchMode, the same user and mode the list was fetched with.
    ''' </summary>
    Private Sub Child_Update()

      If DeleteAction Then
        Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

          Using cmd As SqlCommand = cm.Connection.CreateCommand
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "[admin].[deleteUserStateForm]"
            cmd.Parameters.AddWithValue("@Key", Key)
            cmd.Parameters.AddWithValue("@UserId", Id)
            cmd.Parameters.AddWithValue("@TouchMode", TouchMode)
            cmd.ExecuteNonQuery()

          End Using

        End Using
      End If

    End Sub
#End Region

  End Class

End Namespace
