' Models a user's role assignments as editable child objects, loaded from a reader that a parent
' supplies. UserRoleList.Child_Fetch reads every remaining row and creates a UserRole for each
' one. Each UserRole loads its managed properties and then runs its validation rules. On save,
' each UserRole writes itself through the [admin].[mergeUserRole] stored procedure using the
' parent User's id, then stores the UserRoleId the procedure returns. The list refuses removal,
' and Active is the only publicly settable role property.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Admin
  <Serializable()> _
  Public Class UserRole
    Inherits CalvefenGeneralBusinessBase(Of UserRole)

#Region " Elements "

#Region " Properties "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return GetProperty(_IdProperty)
      End Get
    End Property

    Private Shared ReadOnly _RoleIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.RoleId)
    Public Property RoleId() As Integer
      Get
        Return GetProperty(_RoleIdProperty)
      End Get
      Private Set(ByVal value As Integer)
        SetProperty(_RoleIdProperty, value)
      End Set
    End Property


    Private Shared ReadOnly _RoleNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.RoleName)
    Public Property RoleName() As String
      Get
        Return GetProperty(_RoleNameProperty)
      End Get
      Private Set(ByVal value As String)
        SetProperty(_RoleNameProperty, value)
      End Set
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public Property Active() As Boolean
      Get
        Return GetProperty(_ActiveProperty)
      End Get
      Set(ByVal value As Boolean)
        SetProperty(_ActiveProperty, value)
      End Set
    End Property

#End Region

#Region " Factory Methods "

    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As UserRole
      Return DataPortal.FetchChild(Of UserRole)(dr)
    End Function

    Private Sub New()
      ' Turns off the IEditableObject edit-level handling that data binding would otherwise drive
      ' on this child.
      DisableIEditableObject = True
    End Sub

#End Region

#End Region

#Region " Methods "

#Region " Data Access "

    Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
      With dr
        ' LoadProperty sets values without the checks that SetProperty performs, so the rules are
        ' run explicitly afterwards; RoleName comes from the Title column.
        LoadProperty(_IdProperty, .GetInt32("UserRoleId"))
        LoadProperty(_RoleIdProperty, .GetInt32("RoleId"))
        LoadProperty(_RoleNameProperty, .GetString("Title"))
        LoadProperty(_ActiveProperty, .GetBoolean("Active"))
        ValidationRules.CheckRules()
      End With
    End Sub


    Private Sub Child_Update(ByVal parent As User)
      Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cn.Connection.CreateCommand

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[admin].[mergeUserRole]"

          With cmd
            ' The parent User supplies the user id, while the role and the active flag are read
            ' with ReadProperty, which skips authorization checks.
            .Parameters.AddWithValue("@UserId", parent.Id)
            .Parameters.AddWithValue("@RoleId", ReadProperty(_RoleIdProperty))
            .Parameters.AddWithValue("@Active", ReadProperty(_ActiveProperty))
            ' Sent in and read back: the value the procedure leaves in @UserRoleId replaces Id
            ' after execution, and DirectCast requires that value to be an Integer.
            With .Parameters.AddWithValue("@UserRoleId", Me.Id)
              .Direction = ParameterDirection.InputOutput
            End With

            .ExecuteNonQuery()
            LoadProperty(_IdProperty, DirectCast(.Parameters.Item("@UserRoleId").Value, Integer))
          End With

        End Using
      End Using
    End Sub

#End Region

#End Region

  End Class

  <Serializable()> _
    Public Class UserRoleList
        Inherits CalvefenBusinessListBase(Of UserRoleList, UserRole)
        Public Sub New()
        End Sub

#Region " Elements "

        Friend Shared Function GetList(ByVal dr As ExtendedSafeDataReader) As UserRoleList
            Return DataPortal.FetchChild(Of UserRoleList)(dr)
        End Function

#End Region

#Region " Methods "

        ''' <summary>
        ''' Every attempt to remove a role through the list, including Remove and RemoveAt, ends
        ''' here and throws.
        ''' </summary>
        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            Throw New InvalidProgramException("This list does not support removal of items")
        End Sub

        ''' <summary>
        ''' Returns True as soon as one role is Active; an empty list, or one where every role is
        ''' inactive, returns False.
        ''' </summary>
        Friend Function HasSelected() As Boolean
            For Each Role In Me
                If Role.Active Then
                    Return True
                End If
            Next
            Return False
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            ' Reads until the reader is exhausted, so the caller must position it on the role rows
            ' and should expect it to be fully consumed afterwards; events are suppressed during
            ' the bulk add.
            Me.RaiseListChangedEvents = False
            While dr.Read
                Me.Add(UserRole.GetObject(dr))
            End While
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

End Namespace
