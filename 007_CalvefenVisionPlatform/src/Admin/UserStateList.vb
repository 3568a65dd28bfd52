' Loads every saved state for one user and touch mode through a stored procedure, one UserState
' per row, as a child list of State. Removing items is blocked, so a deletion is made by flagging
' an item's DeleteAction and saving.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin

  <Serializable()> _
  Public Class UserStateList
    Inherits CalvefenBusinessListBase(Of UserStateList, UserState)

#Region " Business Methods "

#End Region

#Region " Factory Methods "

    Public Sub New()

      MyBase.New()

    End Sub

    Friend Shared Function GetList(ByVal User As Integer, ByVal TouchMode As Boolean) As UserStateList

      Return DataPortal.FetchChild(Of UserStateList)(New StateViewCriteria(User, TouchMode))

    End Function

    ''' <summary>
    ''' Throws on every removal, so items stay in the list and their delete flags reach Child_Update
    ''' on save.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)

      Throw New InvalidProgramException("Not Supported")

    End Sub

#End Region

#Region " Data Access "

    Private Sub Child_Fetch(ByVal criteria As StateViewCriteria)
      ' List-changed events are off while rows are added, so bound views are not notified once per
      ' row.
      RaiseListChangedEvents = False
      Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd As SqlCommand = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[admin].[getUserStateForm]"
          cmd.Parameters.AddWithValue("@UserId", criteria.User)
          cmd.Parameters.AddWithValue("@TouchMode", criteria.TouchMode)

          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            Do While dr.Read
              ' Rows are added in the order the procedure returns them.
              Me.Add(UserState.GetObject(dr, criteria.User, criteria.TouchMode))
            Loop
          End Using

        End Using

      End Using
      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
