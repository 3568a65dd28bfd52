Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Security

  ''' <summary>
  ''' The user a principal stands for: a row of [admin].[User] whose password matched, or the
  ''' unauthenticated identity when none did.
  ''' </summary>
  <Serializable()> _
  Public Class Identity
    Inherits CalvefenReadOnlyBase(Of Identity)
    Implements System.Security.Principal.IIdentity

#Region " Properties "

    Private _Id As Integer
    Private _Name As String = String.Empty
    Private _EmailAddress As String = String.Empty
    Private _IsAuthenticated As Boolean
    Private _CanChangePassword As Boolean
    Private _MustChangePasswordAtLogin As Boolean

    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Public ReadOnly Property Name() As String Implements System.Security.Principal.IIdentity.Name
      Get
        Return _Name
      End Get
    End Property

    Public ReadOnly Property AuthenticationType() As String Implements System.Security.Principal.IIdentity.AuthenticationType
      Get
        Return "Calvefen"
      End Get
    End Property

    Public ReadOnly Property IsAuthenticated() As Boolean Implements System.Security.Principal.IIdentity.IsAuthenticated
      Get
        Return _IsAuthenticated
      End Get
    End Property

    Public ReadOnly Property EmailAddress() As String
      Get
        Return _EmailAddress
      End Get
    End Property

    Public ReadOnly Property CanChangePassword() As Boolean
      Get
        Return _CanChangePassword
      End Get
    End Property

    Public ReadOnly Property MustChangePasswordAtLogin() As Boolean
      Get
        Return _MustChangePasswordAtLogin
      End Get
    End Property

    ''' <summary>
    ''' The identity as Base64 text, to hand to an external application on its command line.
    ''' </summary>
    Public Function Serialize() As String
      Using stream As New MemoryStream
        Call New BinaryFormatter().Serialize(stream, Me)
        Return Convert.ToBase64String(stream.ToArray)
      End Using
    End Function

    ''' <summary>
    ''' Stores the hash of the new password and clears the must-change flag.
    ''' </summary>
    Friend Sub ChangePasswordOfIdentity(ByVal NewPassword As String)
      Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = mgr.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = "UPDATE [admin].[User] SET Password = @Password, ChangePassword = 0, PasswordLastChanged = GETDATE(), LastModifiedBy = @UserId WHERE UserId = @UserId"
          cmd.Parameters.AddWithValue("@Password", PasswordHash.createHash(NewPassword))
          cmd.Parameters.AddWithValue("@UserId", _Id)
          cmd.ExecuteNonQuery()
        End Using
      End Using
      _MustChangePasswordAtLogin = False
    End Sub

#End Region

#Region " Factory Methods "

    Public Shared Function UnauthenticatedIdentity() As Identity
      Return New Identity
    End Function

    Public Shared Function GetIdentity(ByVal UserName As String, ByVal Password As String, ByVal CompanyConnectionString As String) As Identity
      Return DataPortal.Fetch(Of Identity)(New Criteria(UserName, Password, CompanyConnectionString))
    End Function

    Private Sub New()
    End Sub

#End Region

#Region " Data Access "

    <Serializable()> _
    Private Class Criteria
      Public ReadOnly UserName As String
      Public ReadOnly Password As String
      Public ReadOnly ConnectionString As String

      Public Sub New(ByVal UserName As String, ByVal Password As String, ByVal ConnectionString As String)
        Me.UserName = UserName
        Me.Password = Password
        Me.ConnectionString = ConnectionString
      End Sub
    End Class

    ''' <summary>
    ''' No principal holds the connection yet, so the connection string comes with the criteria.
    ''' </summary>
    Private Sub DataPortal_Fetch(ByVal criteria As Criteria)
      Using mgr = ConnectionManager.GetManager(criteria.ConnectionString)
        Using cmd = mgr.Connection.CreateCommand
          cmd.CommandType = CommandType.Text
          cmd.CommandText = "SELECT UserId, UserName, Password, Email, CanChangePassword, ChangePassword, ChangePasswordAtIntervals, ChangePasswordDays, PasswordLastChanged " & _
                            "FROM [admin].[User] WHERE UserName = @UserName AND IsActive = 1"
          cmd.Parameters.AddWithValue("@UserName", criteria.UserName)
          Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            If dr.Read AndAlso PasswordHash.compareHash(criteria.Password, dr.GetString("Password")) Then
              _Id = dr.GetInteger("UserId")
              _Name = dr.GetString("UserName")
              _EmailAddress = dr.GetString("Email")
              _CanChangePassword = dr.GetBoolean("CanChangePassword")
              Dim lastChanged As Date? = dr.GetNullableDateTime("PasswordLastChanged")
              _MustChangePasswordAtLogin = dr.GetBoolean("ChangePassword") OrElse _
                (dr.GetBoolean("ChangePasswordAtIntervals") AndAlso _
                 (Not lastChanged.HasValue OrElse lastChanged.Value.AddDays(dr.GetInt32("ChangePasswordDays")) <= Date.Now))
              _IsAuthenticated = True
            End If
          End Using
        End Using
      End Using
    End Sub

#End Region

  End Class

End Namespace
