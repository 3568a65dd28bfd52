' Defines the editable user record for the platform's admin area as a CSLA business object. It
' loads a user and its role list from stored procedures, validates the name, password
' confirmation, role assignment and deactivation, and saves through a merge procedure inside a
' transaction. Create and Fetch fill the registered properties with LoadProperty. Validation rules
' and dependent properties then re-run the UserName and ConfirmPassword checks whenever roles or
' the initial password change. Shared helpers reset passwords, look up names, clear saved state
' and guard deletion, each by running a small private command object on the data portal.
Imports System.Data.SqlClient
Imports System.Security
Imports Csla
Imports Csla.Data
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Admin
    ''' <summary>
    ''' Implements ILockableObject so locking code can identify a record by Id and show its UserName
    ''' as the description.
    ''' </summary>
    <Serializable()> Public Class User
        Inherits CalvefenBusinessBase(Of User)
        Implements ILockableObject

#Region "Constants"

        Private Const INITIALPASSWORD_EXCEPTION As String _
            = "Property InitialPassword is only available on creation of a User not edit."

#End Region

#Region " Business Methods "

        ' Fields
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _UserNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.UserName)
        ''' <summary>
        ''' A hash of this value is sent to the database only while the object is new.
        ''' CanWriteProperty refuses writes to it once the user has been saved or fetched.
        ''' </summary>
        Private Shared ReadOnly _InitialPasswordProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.InitialPassword)
        ''' <summary>
        ''' Never persisted. It exists only so ValidateConfirmPassword can compare it with
        ''' InitialPassword on a new user.
        ''' </summary>
        Private Shared ReadOnly _ConfirmPasswordProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ConfirmPassword)
        ''' <summary>
        ''' The third argument is the default value, so IsActive reads True even before Create or
        ''' Fetch loads it.
        ''' </summary>
        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive, "", True)
        Private Shared ReadOnly _CanChangePasswordProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.CanChangePassword, "", True)
        Private Shared ReadOnly _ChangePasswordProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ChangePassword, "", True)
        ''' <summary>
        ''' Defaults to False, unlike the other password flags, which default to True.
        ''' </summary>
        Private Shared ReadOnly _ChangePasswordAtIntervalsProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ChangePasswordAtIntervals, "", False)
        ''' <summary>
        ''' No default is given, so the value is 0 until loaded. DataPortal_Create also loads 0
        ''' explicitly.
        ''' </summary>
        Private Shared ReadOnly _ChangePasswordDaysProperties As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ChangePasswordDays)
        ''' <summary>
        ''' A plain field rather than a registered property, so the field manager does not track it.
        ''' It has no setter and is assigned only in DataPortal_Create and Fetch.
        ''' </summary>
        Private _IsSystemUser As Boolean = False
        ''' <summary>
        ''' Registered with RelationshipTypes.Child, so the field manager treats the role list as a
        ''' child. Its changes raise ChildChanged here, and UpdateChildren saves it after the
        ''' parent.
        ''' </summary>
        Private Shared ReadOnly _RolesProperty As PropertyInfo(Of UserRoleList) = RegisterProperty(Of UserRoleList)(Function(c) c.Roles, RelationshipTypes.Child)
        Private Shared ReadOnly _EmailAddressProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.EmailAddress)

        ' Properties
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' Read-only to callers. The value changes only through LoadProperty in Create, in
                ' Fetch, and after the merge returns the stored id.
                Return GetProperty(_IdProperty)
            End Get
        End Property

        <Required, StringLength(50)> _
        Public Property UserName() As String
            Get
                Return GetProperty(_UserNameProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_UserNameProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Although marked Required, this property can only be written while IsNew, as enforced by
        ''' CanWriteProperty.
        ''' </summary>
        <Required, StringLength(50)> _
        Public Property InitialPassword() As String
            Get
                Return GetProperty(_InitialPasswordProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_InitialPasswordProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Compared after trimming with InitialPassword. Only StringLength applies here; the match
        ''' itself is checked by a separate rule.
        ''' </summary>
        <StringLength(50)> _
        Public Property ConfirmPassword() As String
            Get
                Return GetProperty(_ConfirmPasswordProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_ConfirmPasswordProperty, value)
            End Set
        End Property

        Public Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_IsActiveProperty, value)
            End Set
        End Property

        Public Property CanChangePassword() As Boolean
            Get
                Return GetProperty(_CanChangePasswordProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_CanChangePasswordProperty, value)
            End Set
        End Property

        Public Property ChangePassword() As Boolean
            Get
                Return GetProperty(_ChangePasswordProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ChangePasswordProperty, value)
            End Set
        End Property

        Public Property ChangePasswordAtIntervals() As Boolean
            Get
                Return GetProperty(_ChangePasswordAtIntervalsProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ChangePasswordAtIntervalsProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Stored as ChangePasswordDays. DataPortal_Create starts it at 0, which lies inside the
        ''' declared range.
        ''' </summary>
        <Range(0, 365)> _
        Public Property ChangePasswordDays() As Integer
            Get
                Return GetProperty(_ChangePasswordDaysProperties)
            End Get
            Set(ByVal value As Integer)
                SetProperty(_ChangePasswordDaysProperties, value)
            End Set
        End Property

        ''' <summary>
        ''' Comes from the IsSystemUser column in Fetch and is always False for a created user.
        ''' SystemUsersAreAdministrators reads it.
        ''' </summary>
        Public ReadOnly Property IsSystemUser() As Boolean
            Get
                Return _IsSystemUser
            End Get
        End Property


        ''' <summary>
        ''' There is no setter. The list is replaced only by LoadProperty in DataPortal_Create and
        ''' Fetch.
        ''' </summary>
        Public ReadOnly Property Roles() As UserRoleList
            Get
                Return GetProperty(_RolesProperty)
            End Get
        End Property

        <StringLength(100), RegularExpression(RegExPatterns.Email)>
        Public Property EmailAddress() As String
            Get
                Return GetProperty(_EmailAddressProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_EmailAddressProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Runs the count query with the current UserName and Id. Excluding this user's own row
        ''' means an unchanged name on an existing user returns False. Example: with user 5 "ann"
        ''' and user 7 "bob", renaming user 7 to "ann" counts one row and returns True.
        ''' </summary>
        Public Function UserNameExists() As Boolean
            Return (DataPortal.Execute(New UserNameExistsCommand(UserName, Id))).Exists
        End Function

        ''' <summary>
        ''' The authorisation check comes first, so a caller who is not an administrator gets the
        ''' authorisation message even for UserId 2. An administrator asking for UserId 2 gets the
        ''' system-user SecurityException. Any other id runs ResetPasswordCommand, which hashes and
        ''' stores the new password.
        ''' </summary>
        Public Shared Sub ResetPassword(ByVal UserId As Integer, ByVal NewPassword As String)
            If CanResetPassword() Then
                If UserId <> 2 Then
                    DataPortal.Execute(New ResetPasswordCommand(NewPassword, UserId))
                Else
                    Throw New SecurityException("Cannot reset or change the ""System"" users password")
                End If
            Else
                Throw New SecurityException( _
                    String.Format("User not authorised to {0} a {1}", "Reset Password", GetType(User).Name))
            End If

        End Sub

        ''' <summary>
        ''' Returns an empty string when no user has the given id, because GetUserNameCommand falls
        ''' back to "" when no row is read.
        ''' </summary>
        Public Shared Function GetUserName(ByVal Id As Integer) As String
            Return (DataPortal.Execute(New GetUserNameCommand(Id))).UserName
        End Function

        ''' <summary>
        ''' Deletes every row in [admin].[UserState] for the given user, passing the id as a named
        ''' parameter rather than concatenating it into the SQL.
        ''' </summary>
        Public Shared Sub ClearState(ByVal UserId As Integer)
            ScalarCommand.Execute(Of Integer)("DELETE FROM [admin].[UserState] WHERE UserId = @UserId", _
                                              "@UserId", _
                                              UserId)
        End Sub

        ''' <summary>
        ''' Editing a UserRole raises ChildChanged on this object. Calling PropertyHasChanged for
        ''' Roles re-runs the Roles rules and, through the two-way dependency on UserName, the
        ''' UserName rules where HasRole and the duplicate-name check sit. Without this, role edits
        ''' would leave those broken rules stale.
        ''' </summary>
        Protected Sub ChildChanged_Event(ByVal source As Object, _
                                         ByVal listArgs As Csla.Core.ChildChangedEventArgs) Handles MyBase.ChildChanged
            If TypeOf listArgs.ChildObject Is UserRole Then
                PropertyHasChanged(_RolesProperty.Name)
            End If
        End Sub

        ''' <summary>
        ''' InitialPassword and ConfirmPassword are writable only while IsNew and only if the base
        ''' also allows it. Every other property defers entirely to the base. Example: after Fetch,
        ''' IsNew is False, so setting InitialPassword is refused even for a user the base would
        ''' permit.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Dim canWrite As Boolean

            If propertyName.Equals(_InitialPasswordProperty.Name) OrElse _
                propertyName.Equals(_ConfirmPasswordProperty.Name) Then
                canWrite = IsNew AndAlso MyBase.CanWriteProperty(propertyName)
            Else
                canWrite = MyBase.CanWriteProperty(propertyName)
            End If

            Return canWrite
        End Function

        Protected Overrides Sub AddBusinessRules()
            ' The base rules are added first, and the user-specific rules below are added on top
            ' of them.
            MyBase.AddBusinessRules()

            With ValidationRules
                ' Configured with table [admin].[User], value column UserName and key column
                ' UserId. The rule is attached to UserName, so it re-runs whenever the name
                ' changes.
                .AddRule(Of User, NoDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicatesAllowed _
                        , New NoDuplicatesAllowedArgs(_UserNameProperty, "[admin].[User]", "UserName", "UserId", Nothing))
                ' Attached to Roles, so it is re-checked when a child role changes through
                ' ChildChanged_Event.
                .AddRule(Of User)(AddressOf SystemUsersAreAdministrators, _RolesProperty)
                .AddRule(Of User)(AddressOf ValidateConfirmPassword, _ConfirmPasswordProperty)
                ' HasRole is attached to UserName rather than Roles, so a missing role shows as a
                ' broken rule on the UserName field.
                .AddRule(Of User)(AddressOf HasRole, _UserNameProperty)
                .AddRule(Of User)(AddressOf CanMakeInactive, _IsActiveProperty)
                ' The final True makes the dependency two-way. A change to Roles re-checks
                ' UserName, and a change to UserName re-checks Roles.
                .AddDependentProperty(_RolesProperty, _UserNameProperty, True)
                ' Changing InitialPassword re-runs the ConfirmPassword rule, so a mismatch appears
                ' or clears whichever field is edited last.
                .AddDependentProperty(_InitialPasswordProperty, _ConfirmPasswordProperty)
            End With

        End Sub

        ''' <summary>
        ''' An active user passes without any database work. Only a deactivation asks
        ''' InactiveDeleteRule, and any exception it throws is turned into the rule's description
        ''' instead of escaping from validation.
        ''' </summary>
        Private Shared Function CanMakeInactive(ByVal target As User, e As RuleArgs) As Boolean
            If target.IsActive Then
                Return True
            Else
                Try
                    Return InactiveDeleteRule.CanMakeRecordInactive(target.GetType, target.Id, True)

                Catch ex As System.Exception
                    e.Description = ex.Message
                    Return False
                End Try
            End If
        End Function

        ''' <summary>
        ''' Passes when the role list reports HasSelected. Otherwise it sets a fixed message and
        ''' fails.
        ''' </summary>
        Private Shared Function HasRole(ByVal target As User, ByVal e As RuleArgs) As Boolean
            If target.Roles.HasSelected Then
                Return True
            Else
                e.Description = "A user must have at least one role assigned."
                Return False
            End If
        End Function

        ''' <summary>
        ''' hasAdministratorRole starts True, so the final check only fails for system users whose
        ''' loop found no match. Example: a system user holding RoleId 3 active and RoleId 1
        ''' inactive ends the loop without returning, so the rule fails with a message naming that
        ''' user.
        ''' </summary>
        Private Shared Function SystemUsersAreAdministrators(ByVal target As User, ByVal e As RuleArgs) As Boolean
            Dim hasAdministratorRole As Boolean = True

            If target.IsSystemUser Then
                hasAdministratorRole = False

                For Each role As UserRole In target.Roles
                    ' Passes as soon as the role list holds a selected entry with RoleId 1. Users
                    ' that are not system users always pass.
                    If role.RoleId = 1 AndAlso role.Active Then
                        Return True
                    End If
                Next
            End If

            If Not hasAdministratorRole Then
                e.Description = String.Format(" ""{0}"" user must be part of the ""Administrators"" role", target.UserName)
            End If

            Return hasAdministratorRole
        End Function

        ''' <summary>
        ''' Both values are trimmed before comparing, so "abc " and "abc" count as a match. Users
        ''' that are not new always pass, because their password fields are no longer used on save.
        ''' </summary>
        Private Shared Function ValidateConfirmPassword(ByVal target As User, e As RuleArgs) As Boolean
            If target.IsNew Then
                If target.InitialPassword.Trim <> target.ConfirmPassword.Trim Then
                    e.Description = "Password and Confirmed Password does Not match."
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Decided solely by IsAnAdministrator on the current principal. ResetPassword calls it
        ''' before doing anything else.
        ''' </summary>
        Public Shared Function CanResetPassword() As Boolean
            Return Security.Principal.CurrentPrincipal.IsAnAdministrator
        End Function

        ''' <summary>
        ''' Shadows hides the base class's shared DeleteObject, so a call made through User always
        ''' runs the system-user lookup first. An id with no matching row leaves IsSystemUser False,
        ''' so the call goes on to the base delete.
        ''' </summary>
        Public Shared Shadows Sub DeleteObject(ByVal Id As Integer)
            If (DataPortal.Execute(New SystemUserCommand(Id))).IsSystemUser Then
                Throw New SecurityException("System users cannot be deleted")
            End If

            CalvefenBusinessBase(Of User).DeleteObject(Id)
        End Sub

        Private ReadOnly Property ILockableObject_Description() As String Implements ILockableObject.Description
            Get
                Return UserName
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Id() As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so instances come from the data portal, which can call non-public constructors.
        ''' </summary>
        Private Sub New()

            DisableIEditableObject = True

        End Sub

        ''' <summary>
        ''' Loads defaults for a new user. It then builds the role list by calling
        ''' [admin].[getUserRole] with the freshly allocated Id, so the list can be edited before
        ''' the user exists in the database.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            ' GetNextId supplies the Id used by the role query below and later passed as the
            ' @UserId input to the merge procedure.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_UserNameProperty, "")
            LoadProperty(_IsActiveProperty, True)
            _IsSystemUser = False

            'Set Default Values
            LoadProperty(_CanChangePasswordProperty, True)
            LoadProperty(_ChangePasswordAtIntervalsProperty, False)
            LoadProperty(_ChangePasswordDaysProperties, 0)
            LoadProperty(_ChangePasswordProperty, True)

            Using Ctx As ConnectionManager(Of SqlConnection) _
                = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Cmd As SqlCommand = Ctx.Connection.CreateCommand
                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.CommandText = "[admin].[getUserRole]"
                    Cmd.Parameters.AddWithValue("@UserID", Id)

                    Using DR As New ExtendedSafeDataReader(Cmd.ExecuteReader)
                        LoadProperty(_RolesProperty, UserRoleList.GetList(DR))
                    End Using
                End Using
            End Using

            ' The base call comes last, so anything it does sees a fully populated object,
            ' including the role list.
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' criteria.Value is the UserId passed to [admin].[getUser].
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of User, Integer))

            Using Ctx As ConnectionManager(Of SqlConnection) _
                = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Cmd As SqlCommand = Ctx.Connection.CreateCommand
                    Cmd.CommandType = CommandType.StoredProcedure
                    Cmd.CommandText = "[admin].[getUser]"
                    Cmd.Parameters.AddWithValue("@UserID", criteria.Value)

                    Using DR As New ExtendedSafeDataReader(Cmd.ExecuteReader)
                        ' When the procedure returns no row, the fetch throws
                        ' DoesNotExistException instead of leaving an empty object.
                        If DR.Read() Then
                            Fetch(DR)
                        Else
                            Throw New DoesNotExistException(Me.GetType)
                        End If
                    End Using

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Insert and Update share DoInsertUpdate. The TransactionScope attribute makes the merge
        ''' and the child role updates commit or roll back together.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' The application-log entry is written before the delete procedure runs, on the same
        ''' connection manager scope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of User, Integer))

            Using Ctx As ConnectionManager(Of SqlConnection) _
                = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

                Using Cmd As SqlCommand = Ctx.Connection.CreateCommand
                    Cmd.CommandText = "[admin].[deleteUser]"
                    Cmd.CommandType = CommandType.StoredProcedure

                    With Cmd
                        .Parameters.AddWithValue("@UserId", criteria.Value)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Expects [admin].[getUser] to return two result sets in order: one user row first, then
        ''' the role rows read after NextResult.
        ''' </summary>
        Private Sub Fetch(ByVal dr As ExtendedSafeDataReader)

            With dr

                LoadProperty(_IdProperty, .GetInt32("UserId"))
                LoadProperty(_UserNameProperty, .GetString("UserName"))
                LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
                _IsSystemUser = .GetBoolean("IsSystemUser")

                LoadProperty(_CanChangePasswordProperty, .GetBoolean("CanChangePassword"))
                LoadProperty(_ChangePasswordAtIntervalsProperty, .GetBoolean("ChangePasswordAtIntervals"))
                LoadProperty(_ChangePasswordDaysProperties, .GetInt32("ChangePasswordDays"))
                LoadProperty(_ChangePasswordProperty, .GetBoolean("ChangePassword"))
                LoadProperty(_EmailAddressProperty, .GetString("Email"))

                ' These audit fields belong to the base class. _LastModifiedDateTime is later sent
                ' back as @LastModifiedOn when saving.
                _CreatedBy = .GetString("CreatedBy")
                _CreationDateTime = .GetDateTime("CreatedOn")
                _LastModifiedBy = .GetString("LastModifiedBy")
                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                ' Moves to the second result set, so UserRoleList.GetList reads role rows rather
                ' than the user row.
                .NextResult()
                LoadProperty(_RolesProperty, UserRoleList.GetList(dr))
            End With

        End Sub

        ''' <summary>
        ''' Used for both insert and update. The IsNew checks choose between sending a hashed
        ''' initial password and an empty one, and between logging an insert and an update.
        ''' </summary>
        Private Sub DoInsertUpdate()
            If Not IsNew Then
                'Update
                If Not IsActive Then
                    ' For an existing user being deactivated, this repeats the inactive check. If
                    ' it throws, the save stops before the merge procedure runs.
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(User), Id, True)
                End If
            End If

            Using Ctx As ConnectionManager(Of SqlConnection) _
                = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using Cmd As SqlCommand = Ctx.Connection.CreateCommand
                    Cmd.CommandText = "[admin].[mergeUser]"
                    Cmd.CommandType = CommandType.StoredProcedure

                    With Cmd
                        ' An InputOutput parameter. The current Id goes in, and the value the
                        ' procedure writes back becomes the object's Id.
                        Dim parId As SqlParameter = .Parameters.AddWithValue("@UserId", ReadProperty(_IdProperty))
                        parId.Direction = ParameterDirection.InputOutput

                        ' Also InputOutput. The loaded modification time goes in, and the
                        ' procedure's new value replaces _LastModifiedDateTime afterwards.
                        Dim parLastMod As SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", _LastModifiedDateTime)
                        parLastMod.Direction = ParameterDirection.InputOutput

                        ' Stays empty for existing users, so an update passes an empty @Password.
                        ' A password is written for an existing user only through
                        ' ResetPasswordCommand.
                        Dim password As String = String.Empty

                        If IsNew Then
                            password = PasswordHash.createHash(InitialPassword)
                        End If

                        .Parameters.AddWithValue("@UserName", UserName)
                        .Parameters.AddWithValue("@Password", password)
                        .Parameters.AddWithValue("@IsActive", IsActive)
                        .Parameters.AddWithValue("@CanChangePassword", CanChangePassword)
                        .Parameters.AddWithValue("@Email", EmailAddress)
                        .Parameters.AddWithValue("@ChangePassword", ChangePassword)
                        .Parameters.AddWithValue("@ChangePasswordAtIntervals", ChangePasswordAtIntervals)
                        .Parameters.AddWithValue("@ChangePasswordDays", ChangePasswordDays)
                        .Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                        ' The same fixed application key that ResetPasswordCommand passes to its
                        ' stored procedures.
                        .Parameters.AddWithValue("@ApplicationKey", "Vision453609U")

                        .ExecuteNonQuery()

                        ' DirectCast requires the output values to come back as Integer and Date.
                        ' A DBNull returned by the procedure would throw here.
                        LoadProperty(_IdProperty, DirectCast(parId.Value, Integer))
                        _LastModifiedDateTime = DirectCast(parLastMod.Value, Date)

                        ' On insert, the creation time is set to the same timestamp the procedure
                        ' returned as the modification time.
                        If IsNew Then
                            _CreationDateTime = DirectCast(parLastMod.Value, Date)
                        End If
                    End With

                    ' Runs after the Id is reloaded, so child role rows are saved against the
                    ' final user Id, within the same transaction.
                    FieldManager.UpdateChildren(Me)
                    ' Nothing in this method clears IsNew, so on the insert path it is still True
                    ' here and the log records an Insert.
                    ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                End Using
            End Using
        End Sub

#End Region

#End Region

#Region " Criteria "

        ''' <summary>
        ''' Backs UserNameExists. It counts other users with the same name, excluding the given id.
        ''' </summary>
        <Serializable()> _
        Private Class UserNameExistsCommand
            Inherits CommandBase

            ' Fields
            Private _UserName As String
            Private _UserID As Integer
            Private _Exists As Boolean

            ' Properties
            Public ReadOnly Property Exists() As Boolean
                Get
                    Return _Exists
                End Get
            End Property

            ' Methods
            Public Sub New(ByVal UserName As String, ByVal UserId As Integer)
                MyBase.New()
                _UserName = UserName
                _UserID = UserId
            End Sub

            Protected Overrides Sub DataPortal_Execute()
                Using Ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                    Using Cmd As SqlCommand = Ctx.Connection.CreateCommand
                        Cmd.CommandType = CommandType.Text
                        Cmd.CommandText = "SELECT COUNT(*) FROM [admin].[User] WHERE UserName = @UserName AND UserId <> @UserId"
                        Cmd.Parameters.AddWithValue("@UserId", _UserID)
                        Cmd.Parameters.AddWithValue("@UserName", _UserName)

                        Using DR As New ExtendedSafeDataReader(Cmd.ExecuteReader)
                            ' COUNT(*) always yields exactly one row, so the result of Read is not
                            ' checked before reading column 0.
                            DR.Read()
                            _Exists = (DR.GetInteger(0) > 0)
                        End Using
                    End Using

                End Using
            End Sub

        End Class

        ''' <summary>
        ''' Backs the shared ResetPassword. It holds the plain new password and hashes it only when
        ''' it runs on the data portal.
        ''' </summary>
        <Serializable()> _
        Private Class ResetPasswordCommand
            Inherits CommandBase

#Region " Private Fields "

            ' Fields
            Private _Password As String
            Private _UserID As Integer

#End Region

#Region " Constructors "

            Public Sub New(ByVal Password As String, ByVal UserId As Integer)
                MyBase.New()
                _Password = Password
                _UserID = UserId
            End Sub

#End Region

            ''' <summary>
            ''' The reconciliation checks and the password update share one transaction, so a
            ''' failure in any of the three statements rolls back the whole batch.
            ''' </summary>
            <Transactional(TransactionalTypes.TransactionScope)> _
            Protected Overrides Sub DataPortal_Execute()
                Using Ctx As ConnectionManager(Of SqlConnection) _
                        = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                    Using Cmd As SqlCommand = Ctx.Connection.CreateCommand
                        Cmd.CommandType = CommandType.Text
                        ' One text batch: validate the reconciliation log for this row, update the
                        ' password hash, the modifier and PasswordLastChanged, then merge the
                        ' reconciliation log, all keyed by @UserId.
                        Cmd.CommandText = "EXEC [core].[validateReconciliationLog] @ApplicationKey, '[admin].[User]','UserId',@UserId; " & vbCrLf & _
                                          "                               UPDATE [admin].[User] SET Password = @Password, LastModifiedBy = @LastModifiedBy, PasswordLastChanged = GetDate() WHERE UserId = @UserId;" & vbCrLf & _
                                          "                               EXEC [core].[mergeReconciliationLog] @ApplicationKey, '[admin].[User]','UserId',@UserId;"


                        Cmd.Parameters.AddWithValue("@UserId", _UserID)
                        Cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                        ' The database stores only the output of PasswordHash.createHash, never
                        ' the plain value.
                        Cmd.Parameters.AddWithValue("@Password", PasswordHash.createHash(_Password))
                        Cmd.Parameters.AddWithValue("@ApplicationKey", "Vision453609U")

                        Cmd.ExecuteNonQuery()
                    End Using

                End Using
            End Sub

        End Class

        ''' <summary>
        ''' Backs GetUserName. It reads a single UserName by id.
        ''' </summary>
        <Serializable()> _
        Private Class GetUserNameCommand
            Inherits CommandBase

            ' Fields
            Private _UserName As String
            Private _UserID As Integer

            ' Properties
            Public ReadOnly Property UserName() As String
                Get
                    Return _UserName
                End Get
            End Property


            Public Sub New(ByVal UserId As Integer)
                MyBase.New()
                _UserID = UserId
            End Sub

            Protected Overrides Sub DataPortal_Execute()
                Using Ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                    Using Cmd As SqlCommand = Ctx.Connection.CreateCommand
                        Cmd.CommandType = CommandType.Text
                        Cmd.CommandText = "SELECT UserName FROM [admin].[User] WHERE UserId = @UserId"
                        Cmd.Parameters.AddWithValue("@UserId", _UserID)

                        Using DR As New ExtendedSafeDataReader(Cmd.ExecuteReader)
                            ' With no matching row, _UserName becomes an empty string rather than
                            ' staying Nothing.
                            If (DR.Read) Then
                                _UserName = DR.GetString(0)
                            Else
                                _UserName = ""
                            End If
                        End Using
                    End Using

                End Using
            End Sub

        End Class

        ''' <summary>
        ''' Backs DeleteObject. It reads the IsSystemUser flag for one id.
        ''' </summary>
        <Serializable()> _
        Private Class SystemUserCommand
            Inherits CommandBase

            ' Fields
            Private _UserId As Integer
            ''' <summary>
            ''' Keeps False when no row matches, because the assignment below happens only after a
            ''' successful Read.
            ''' </summary>
            Private _IsSystemUser As Boolean = False

            ' Properties
            Public ReadOnly Property IsSystemUser() As Boolean
                Get
                    Return _IsSystemUser
                End Get
            End Property

            ' Methods
            Public Sub New(ByVal UserId As Integer)
                MyBase.New()
                _UserId = UserId
            End Sub

            Protected Overrides Sub DataPortal_Execute()
                Using Ctx As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                    Using Cmd As SqlCommand = Ctx.Connection.CreateCommand
                        Cmd.CommandType = CommandType.Text
                        Cmd.CommandText = "SELECT IsSystemUser FROM [admin].[User] WHERE UserId = @UserId"
                        Cmd.Parameters.AddWithValue("@UserId", _UserId)

                        Using DR As New ExtendedSafeDataReader(Cmd.ExecuteReader)
                            If DR.Read Then
                                _IsSystemUser = DR.GetBoolean("IsSystemUser")
                            End If
                        End Using
                    End Using
                End Using
            End Sub

        End Class

#End Region

    End Class

End Namespace
