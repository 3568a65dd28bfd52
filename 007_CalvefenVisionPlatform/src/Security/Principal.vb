Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core

Namespace Security

  ''' <summary>
  ''' Representation of an authenticated principal.
  ''' </summary>
  <Serializable()> _
  Public Class Principal
    Inherits Csla.Security.BusinessPrincipalBase

#Region " Constructors "

    ''' <summary>
    ''' Creates a new instance of principal with preset
    ''' identity
    ''' </summary>
    Private Sub New(ByVal Identity As System.Security.Principal.IIdentity, ByVal CompanyConnectionString As String, ByVal CommonConnectionString As String)

      ' Both connection strings go through CorrectConnectionString before they are stored, so
      ' CompanyConnectionString and CommonConnectionString return the amended form, or the input
      ' unchanged when it was null or blank.
      MyBase.New(Identity)
      _CompanyConnectionString = CorrectConnectionString(CompanyConnectionString)
      _CommonConnectionString = CorrectConnectionString(CommonConnectionString)

      ' _errorMessage is Shared, so building any Principal resets the process-wide message,
      ' including the unauthenticated fallbacks built in LogIn. That is why LogIn sets its failure
      ' text only after it creates the fallback principal.
      _errorMessage = ""

    End Sub

    ''' <summary>
    ''' Appends any missing setting after a semicolon. Example: "Server=a;Database=b" becomes
    ''' "Server=a;Database=b;MultipleActiveResultSets=True;Application Name=Calvefen Vision". A
    ''' string that already contains either exact setting, in any letter case, keeps it and gets no
    ''' second copy.
    ''' </summary>
    Private Function CorrectConnectionString(ByVal Connection As String) As String

      ' Null, empty or blank input is returned as it is, so the "" strings passed by LogOut and
      ' LogIn stay empty instead of becoming a settings-only string.
      If String.IsNullOrWhiteSpace(Connection) Then Return Connection

      ' Both sides are upper-cased, so the match ignores case, but it needs the exact text,
      ' including the absence of spaces around the equals sign.
      If Not Connection.ToUpper.Contains("MultipleActiveResultSets=True".ToUpper) Then
        Connection = String.Format("{0};{1}", Connection, "MultipleActiveResultSets=True")
      End If

      If Not Connection.ToUpper.Contains("Application Name=Calvefen Vision".ToUpper) Then
        Connection = String.Format("{0};{1}", Connection, "Application Name=Calvefen Vision")
      End If

      Return Connection
    End Function

#End Region

#Region " Rights "

    ''' <summary>
    ''' Loaded on first use and kept for the life of this Principal instance; each login builds a
    ''' new Principal and so loads a fresh list.
    ''' </summary>
    Private _UserRights As ActionRightInfoList
    Private ReadOnly Property UserRights() As ActionRightInfoList
      Get
        If _UserRights Is Nothing Then

          ' Goes through UserId, which reads the platform Identity; this runs only when CanExecute
          ' misses its cache and needs a rights lookup.
          _UserRights = ActionRightInfoList.GetUserRights(UserId)

        End If

        Return _UserRights

      End Get
    End Property

    ''' <summary>
    ''' Chooses which ActionRightInfo flag CanExecute tests; View maps to CanAccessView.
    ''' </summary>
    Private Enum PrivilegeType
      Add
      Edit
      Delete
      View
    End Enum

    ''' <summary>
    ''' Role-membership check run through the CSLA data portal: built with a role and a user id,
    ''' executed once, then Exists is read.
    ''' </summary>
    <Serializable()> _
    Private Class UserInRoleCommand
      Inherits Csla.CommandBase

      Private ReadOnly _RoleName As String
      Private ReadOnly _UserID As Integer
      ''' <summary>
      ''' Set only by DataPortal_Execute, so it stays False until the command has run.
      ''' </summary>
      Private _Exists As Boolean
      Public ReadOnly Property Exists() As Boolean
        Get
          Return _Exists
        End Get
      End Property

      Public Sub New(ByVal RoleName As String, ByVal UserId As Integer)
        _RoleName = RoleName
        _UserID = UserId
      End Sub

      Protected Overrides Sub DataPortal_Execute()

        ' Queries the Platform connection type from ConnectionManager, not the company connection
        ' string held by the principal.
        Using ctx = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

          Using cm = ctx.Connection.CreateCommand
            cm.CommandType = CommandType.Text
            ' The placeholders are filled only with fixed table and column names; the user id and
            ' role title go in as parameters.
            cm.CommandText = String.Format("SELECT COUNT(*)" & _
                                           "   FROM {0} " & _
                                           " INNER JOIN {1} " & _
                                           "    ON {0}.{2} = {1}.{3} " & _
                                           " WHERE {0}.{4} = @UserID " & _
                                           "   AND {1}.{5} = @RoleName", _
                                           "[admin].[UserRoles]", _
                                           "[admin].[Role]", _
                                           "RoleId", _
                                           "RoleId", _
                                           "UserId", _
                                           "Title")

            cm.Parameters.AddWithValue("@UserId", _UserID)
            cm.Parameters.AddWithValue("@RoleName", _RoleName)

            Using dr As New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
              ' COUNT(*) returns exactly one row, so one Read is enough; any count above zero
              ' means the user holds the role.
              dr.Read()
              _Exists = (dr.GetInteger(0) > 0)
            End Using

          End Using

        End Using

      End Sub
    End Class

    ''' <summary>
    ''' Assigned once by the constructor after CorrectConnectionString and only read afterwards.
    ''' </summary>
    Private _CompanyConnectionString As String
    Private _CommonConnectionString As String

#End Region

#Region " Properties & Methods "

#Region " Properties "

    ''' <summary>
    ''' Reads the current application principal rather than this instance, and returns False when
    ''' none is set; CType raises InvalidCastException if that identity is not the platform Identity
    ''' type.
    ''' </summary>
    Public ReadOnly Property MustChangePasswordAtLogin() As Boolean
      Get
        If CurrentPrincipal() Is Nothing Then
          Return False
        End If
        Dim currentIdentity As Calvefen.Vision.Platform.Security.Identity = CType(CurrentPrincipal.Identity, Calvefen.Vision.Platform.Security.Identity)
        Return currentIdentity.MustChangePasswordAtLogin
      End Get

    End Property

    ''' <summary>
    ''' Same lookup as MustChangePasswordAtLogin: it uses the current principal and returns False
    ''' when there is none.
    ''' </summary>
    Public ReadOnly Property CanChangePassword() As Boolean
      Get
        If CurrentPrincipal() Is Nothing Then
          Return False
        End If
        Dim currentIdentity As Calvefen.Vision.Platform.Security.Identity = CType(CurrentPrincipal.Identity, Calvefen.Vision.Platform.Security.Identity)
        Return currentIdentity.CanChangePassword
      End Get

    End Property

    Public ReadOnly Property UserName() As String
      Get
        Return Identity.Name
      End Get
    End Property

    ''' <summary>
    ''' TryCast gives Nothing for an identity of another type, so this property needs the platform
    ''' Identity to be present.
    ''' </summary>
    Public ReadOnly Property UserId() As Integer
      Get
        Return TryCast(Identity, Calvefen.Vision.Platform.Security.Identity).Id
      End Get
    End Property

    Public ReadOnly Property EmailAddress() As String
      Get
        Return TryCast(Identity, Calvefen.Vision.Platform.Security.Identity).EmailAddress
      End Get
    End Property

    Public ReadOnly Property CompanyConnectionString() As String
      Get
        Return _CompanyConnectionString
      End Get
    End Property

    Public ReadOnly Property CommonConnectionString() As String
      Get
        Return _CommonConnectionString
      End Get
    End Property

#End Region

#Region " Events "

    Public Delegate Sub IncorrectVersionEventHandler(ByVal sender As Object, ByVal e As IncorrectVersionEventArgs)
    ''' <summary>
    ''' The events are Shared: a handler subscribes once on the class and hears the notifications
    ''' from every LogIn call in the process.
    ''' </summary>
    Public Shared Event IncorrectVersion As IncorrectVersionEventHandler

    Public Delegate Sub InvalidSiteLicenseEventHandler()
    Public Shared Event InvalidSiteLicense As InvalidSiteLicenseEventHandler

    Public Delegate Sub InvalidSiteLicenseConstraintsEventHandler(ByVal InvalidSiteLicenseConstraintListEventArgs As Licensing.InvalidSiteLicenseConstraintsEventArgs)
    Public Shared Event InvalidSiteLicenseConstraints As InvalidSiteLicenseConstraintsEventHandler

    ''' <summary>
    ''' Handlers receive the site licence's user limit, not the number of users currently logged in.
    ''' </summary>
    Public Delegate Sub MaximumNumberOfUsersUsedEventHandler(ByVal NumberOfUsersAvailable As Integer)
    Public Shared Event MaximumNumberOfUsersUsed As MaximumNumberOfUsersUsedEventHandler

    Public Delegate Sub MaximumNumberOfDatabasesUsedEventHandler(ByVal NumberOfDatabasesAvailable As Integer)
    Public Shared Event MaximumNumberOfDatabasesUsed As MaximumNumberOfDatabasesUsedEventHandler

#End Region

#End Region

#Region " Shared Methods "

    ''' <summary>
    ''' Retrieves the current principal
    ''' </summary>
    Public Shared Function CurrentPrincipal() As Principal
      ' Returns Nothing both when no user is set and when the user is an IPrincipal of another
      ' type, so callers test for Nothing.
      If Csla.ApplicationContext.User Is Nothing Then Return Nothing

      Return TryCast(Csla.ApplicationContext.User, Principal)
    End Function

    ''' <summary>
    ''' Short form: authenticates against the company database only, leaves the common connection
    ''' string empty and clears the user's locks.
    ''' </summary>
    Public Shared Function LogIn(ByVal UserName As String, ByVal Password As String, ByVal CompanyConnectionString As String) As Boolean
      Return LogIn(Security.Identity.GetIdentity(UserName, Password, CompanyConnectionString), CompanyConnectionString, True)
    End Function

    ''' <summary>
    ''' Routes through the Friend overload with ClearLocks set to True.
    ''' </summary>
    Public Shared Function LogIn(ByVal UserName As String, ByVal Password As String, ByVal CompanyConnectionString As String, ByVal CommonConnectionString As String) As Boolean
      Return LogIn(Security.Identity.GetIdentity(UserName, Password, CompanyConnectionString), CompanyConnectionString, CommonConnectionString)
    End Function

    Public Shared Function LogIn(ByVal _Identity As Identity, ByVal CompanyConnectionString As String, ByVal CommonConnectionString As String) As Boolean
      Return LogIn(_Identity, CompanyConnectionString, CommonConnectionString, True)
    End Function

    ''' <summary>
    ''' Passing "" means the resulting principal's CommonConnectionString stays empty.
    ''' </summary>
    Friend Shared Function LogIn(ByVal _Identity As Identity, _
                          ByVal CompanyConnectionString As String, _
                          ByVal ClearLocks As Boolean) As Boolean

      Return LogIn(_Identity, CompanyConnectionString, "", ClearLocks)

    End Function

    Friend Shared Function LogIn(ByVal _Identity As Identity, _
                                 ByVal CompanyConnectionString As String, _
                                 ByVal CommonConnectionString As String, _
                                 ByVal ClearLocks As Boolean) As Boolean

      ' The new principal becomes the application user before any check runs, so the version and
      ' licence commands run under it. Every failure path then swaps in an unauthenticated
      ' principal.
      Dim newPrincipal As New Principal(_Identity, CompanyConnectionString, CommonConnectionString)
      ' Reset at the start of each login. It becomes True only for bad credentials and for user or
      ' company limit failures, whose messages a UI can show directly.
      _displayErrorMessage = False
      Csla.ApplicationContext.User = newPrincipal
      'Step 0: If Identity authenticated check version of dbase
      If _Identity.IsAuthenticated Then
        Dim oCommandVersion As CheckDatabaseVersionCommand = Nothing
        Try
          ' Checks the company database. Trace: a database version mismatch makes both
          ' IsValidDBVersion and IsValid False, so IncorrectVersion is raised and the login fails.
          ' A matching database version with a different application version passes
          ' IsValidDBVersion, so no event is raised and the login continues.
          oCommandVersion = CheckDatabaseVersionCommand.Execute(CompanyConnectionString)
          If oCommandVersion Is Nothing OrElse Not oCommandVersion.IsValidDBVersion Then
            With oCommandVersion
              ' The event arguments include IsAnAdministrator, which is evaluated through IsInRole
              ' while newPrincipal is the application user.
              RaiseEvent IncorrectVersion( _
                newPrincipal, _
                New IncorrectVersionEventArgs( _
                  .OldDatabaseVersion, _
                  .NewDatabaseVersion, _
                  .OldApplicationVersion, _
                  .NewApplicationVersion, _
                  newPrincipal.IsAnAdministrator, _
                  newPrincipal))
            End With

            ' IsValid was fixed when the command ran, so every database mismatch that reaches this
            ' line ends the login.
            If oCommandVersion Is Nothing OrElse Not oCommandVersion.IsValid Then
              Csla.ApplicationContext.User = New Principal(Security.Identity.UnauthenticatedIdentity, CompanyConnectionString, CommonConnectionString)
              _errorMessage = "Incorrect database or application version"
              Return False
            End If
          End If

        Catch ex As Csla.DataPortalException
          ' A data portal failure during the version check ends the login; the event's args are
          ' Nothing here, so handlers must allow for that.
          Csla.ApplicationContext.User = New Principal(Security.Identity.UnauthenticatedIdentity, CompanyConnectionString, CommonConnectionString)
          _errorMessage = "Unable to determine database version"
          RaiseEvent IncorrectVersion(newPrincipal, Nothing)
          Return False
        End Try

        ' Steps 2 to 4 run inside IssueOnlineUserLicenseToken; the catch below tells their
        ' failures apart by exception type.
        Try
          'Step 1: Check Number of Databases are valid
          If Platform.Core.Data.Database.CompanyDatabaseNumberExceeded Then
            Throw New Core.Exception.NumberOfDatabasesExceededException
          End If

          'Step 2: Check License Constraints are valid
          'Step 3: Check license is valid
          'Step 4: Check Number of Users is valid
          _UserLicenseTokenHandler = New Licensing.UserLicenseTokenHandler
          ' Issuing a token takes one online-user slot; LogOut hands it back through the same
          ' Shared handler.
          _UserLicenseTokenHandler.IssueOnlineUserLicenseToken()

          ' Lock clearing runs only after the token has been issued, so any licence failure leaves
          ' existing locks in place.
          If ClearLocks Then LockManager.GetManager().UnlockUser(newPrincipal.UserId)
          _errorMessage = ""
        Catch ex As System.Exception

          ' Any failure in the licence steps downgrades the user, so the IsAuthenticated test
          ' below returns False and no logon entry is written.
          Csla.ApplicationContext.User = New Principal(Security.Identity.UnauthenticatedIdentity, CompanyConnectionString, CommonConnectionString)

          If TypeOf ex Is Core.Exception.NumberOfUsersExceededException Then
            _errorMessage = "Number of Logged in Users Exceeded"
            _displayErrorMessage = True
            RaiseEvent MaximumNumberOfUsersUsed(_UserLicenseTokenHandler.SiteLicense.Limits.NumberOfUsers)
          ElseIf TypeOf ex Is Core.Exception.NumberOfDatabasesExceededException Then
            _errorMessage = "Number of linked companies exceeded"
            _displayErrorMessage = True
            RaiseEvent MaximumNumberOfDatabasesUsed(_UserLicenseTokenHandler.SiteLicense.Limits.NumberOfCompanies)
          ElseIf TypeOf ex Is Core.Exception.SiteLicenseConstraintsInvalidException Then
            _errorMessage = "Invalid License Constraint"
            RaiseEvent InvalidSiteLicenseConstraints(New Licensing.InvalidSiteLicenseConstraintsEventArgs(CType(ex, Core.Exception.SiteLicenseConstraintsInvalidException).InvalidConstraintInfoList))
          ElseIf TypeOf ex Is Core.Exception.InvalidSiteLicenseException Then
            _errorMessage = "Invalid Site License"
            RaiseEvent InvalidSiteLicense()
          Else
            ' An unrecognised exception shows only through ErrorMessage: no event is raised and
            ' DisplayErrorMessage stays False.
            _errorMessage = ex.Message
          End If

        End Try
      Else
        ' An unauthenticated identity skips every check. newPrincipal stays installed but is not
        ' authenticated, so LogIn returns False.
        _errorMessage = "Invalid Login Credentials"
        _displayErrorMessage = True
      End If

      ' Tests the installed principal rather than newPrincipal, because the failure paths replace
      ' it.
      If Csla.ApplicationContext.User.Identity.IsAuthenticated Then
        'Tracking user logging
        ApplicationLog.WriteEntry(newPrincipal.UserId, GetType(Principal), "System", Core.Enumerations.ApplicationLogAction.LogOn)
      End If

      Return Csla.ApplicationContext.User.Identity.IsAuthenticated

    End Function

    ''' <summary>
    ''' Order matters: the token is handed back and the logoff logged while the user is still
    ''' authenticated; only then are defaults invalidated, the principal replaced and the caches
    ''' emptied.
    ''' </summary>
    Public Shared Sub LogOut()
      ' Without a token handler, no token is handed in and no logoff entry is written.
      If _UserLicenseTokenHandler IsNot Nothing Then
        _UserLicenseTokenHandler.HandInOnlineUserLicenseToken()

        If Csla.ApplicationContext.User IsNot Nothing AndAlso Csla.ApplicationContext.User.Identity.IsAuthenticated Then
          'Tracking user logging
          ApplicationLog.WriteEntry(CurrentPrincipal.UserId, GetType(Principal), "System", Core.Enumerations.ApplicationLogAction.LogOff)
        End If

      End If
      Common.UserDefaultManager.GetManager().Invalidate()
      Csla.ApplicationContext.User = New Principal(Security.Identity.UnauthenticatedIdentity, "", "")
      ' New dictionaries drop every cached privilege answer, so the next user's CanAddObject and
      ' related calls recompute from their own rights.
      _AddPrivileges = New Generic.Dictionary(Of String, Boolean)
      _EditPrivileges = New Generic.Dictionary(Of String, Boolean)
      _DeletePrivileges = New Generic.Dictionary(Of String, Boolean)
      _AccessPrivileges = New Generic.Dictionary(Of String, Boolean)

      ' Clears every SqlClient connection pool in the process, not just the pools of this user's
      ' connection strings.
      System.Data.SqlClient.SqlConnection.ClearAllPools()
    End Sub

#End Region

#Region " Instance Methods "

    ''' <summary>
    ''' Acts on the current application principal, not necessarily this instance; DirectCast raises
    ''' an exception if that identity is not the platform Identity.
    ''' </summary>
    Public Sub ChangePassword(ByVal NewPassword As String)
      If CurrentPrincipal() Is Nothing Then
        Throw New System.Security.SecurityException("Cannot change password if identity is not authenticated")
      End If
      Dim currentIdentity As Security.Identity = DirectCast(CurrentPrincipal.Identity, Security.Identity)
      currentIdentity.ChangePasswordOfIdentity(NewPassword)
    End Sub

    Public Function IsAnAdministrator() As Boolean
      ' The role name is matched literally against the Title column of [admin].[Role].
      Return IsInRole("Administrators")
    End Function

    ''' <summary>
    ''' Determines if the current principal is in the given role.
    ''' </summary>
    Public Overrides Function IsInRole(ByVal role As String) As Boolean
      ' A Static local in an instance method is a single dictionary shared by all Principal
      ' instances for the life of the process and keyed by role name alone, so each role is
      ' queried at most once.
      Static cache As New Generic.Dictionary(Of String, Boolean)

      If Not cache.ContainsKey(role) Then
        If Not CurrentPrincipal() Is Nothing Then
          ' Uses the current principal's UserId, not necessarily this instance's.
          Dim cmd As UserInRoleCommand = Csla.DataPortal.Execute(Of UserInRoleCommand)(New UserInRoleCommand(role, CurrentPrincipal.UserId))
          cache.Add(role, cmd.Exists)
        End If
      End If

      Return cache(role)

    End Function

#Region " Privilege Long Hand "

    ''' <summary>
    ''' Each privilege kind has its own shared cache, so the answers for Add, Edit, Delete and View
    ''' on the same object never overwrite one another.
    ''' </summary>
    Public Function CanAddObject(ByVal BusinessObjectName As String) As Boolean
      Return CanExecute(_AddPrivileges, BusinessObjectName, PrivilegeType.Add)
    End Function

    Public Function CanEditObject(ByVal BusinessObjectName As String) As Boolean
      Return CanExecute(_EditPrivileges, BusinessObjectName, PrivilegeType.Edit)
    End Function

    Public Function CanDeleteObject(ByVal BusinessObjectName As String) As Boolean
      Return CanExecute(_DeletePrivileges, BusinessObjectName, PrivilegeType.Delete)
    End Function

    Public Function CanAccessObject(ByVal BusinessObjectName As String) As Boolean
      Return CanExecute(_AccessPrivileges, BusinessObjectName, PrivilegeType.View)
    End Function

    ''' <summary>
    ''' True only when both the module and the feature are licensed.
    ''' </summary>
    Public Shared Function IsLicensed(ByVal ModuleName As String, ByVal FeatureName As String) As Boolean
      Return Licensing.LicenseRights.ModuleRights.HasModule(ModuleName) AndAlso Licensing.LicenseRights.FeatureRights.HasFeature(FeatureName)
    End Function

    ''' <summary>
    ''' Shared across the process and overwritten by each LogIn and each Principal construction, so
    ''' read it straight after LogIn returns.
    ''' </summary>
    Friend Shared _errorMessage As String = ""

    Public Shared ReadOnly Property ErrorMessage() As String
      Get
        Return _errorMessage
      End Get
    End Property

    Friend Shared _displayErrorMessage As Boolean = False

    Public Shared ReadOnly Property DisplayErrorMessage() As Boolean
      Get
        Return _displayErrorMessage
      End Get
    End Property

    ''' <summary>
    ''' Nothing until a LogIn call has created a token handler.
    ''' </summary>
    Friend Shared ReadOnly Property License() As Licensing.SiteLicense
      Get
        If _UserLicenseTokenHandler Is Nothing Then Return Nothing

        Return _UserLicenseTokenHandler.SiteLicense
      End Get
    End Property

    Private Shared _UserLicenseTokenHandler As Licensing.UserLicenseTokenHandler

#End Region

    Private Shared _AddPrivileges As New Dictionary(Of String, Boolean)
    Private Shared _EditPrivileges As New Dictionary(Of String, Boolean)
    Private Shared _DeletePrivileges As New Dictionary(Of String, Boolean)
    Private Shared _AccessPrivileges As New Dictionary(Of String, Boolean)

    ''' <summary>
    ''' Full type names of objects that also require the inventory ledger maintenance module.
    ''' </summary>
    Private Shared icRequiredList As New List(Of String) From {GetType(Creditors.SpecialPrice).FullName, _
                                                               GetType(Creditors.Transaction.SuggestOrdersWizard).FullName, _
                                                               GetType(Debtors.SpecialPrice).FullName}

    ''' <summary>
    ''' Matches ignoring case, so a lower-cased full name of Creditors.SpecialPrice still returns
    ''' HasInventoryLedgerMaintenance; any name outside the list returns True.
    ''' </summary>
    Public Shared Function ModuleInventoryMaintenanceIsOK(ByVal ObjectTypeName As String) As Boolean

      If icRequiredList.Any(Function(obj) obj.Equals(ObjectTypeName, StringComparison.InvariantCultureIgnoreCase)) Then
        Return Licensing.LicenseRights.ModuleRights.HasInventoryLedgerMaintenance
      Else
        Return True
      End If

    End Function

    ''' <summary>
    ''' Per-instance lock around the lookup-then-add sequence in CanExecute.
    ''' </summary>
    Private ReadOnly _SyncLock As New Object

    ''' <summary>
    ''' Resolves and caches one privilege. Trace: for a non-administrator whose right has CanEdit
    ''' True, with module and feature licensed and the object not in icRequiredList, Edit gives
    ''' True; with the feature unlicensed it gives False. An administrator gets the licence result
    ''' alone, and an object with no right entry gets True.
    ''' </summary>
    Private Function CanExecute(ByVal PrivilegeList As Dictionary(Of String, Boolean), _
                                ByVal BusinessObjectName As String, _
                                ByVal MethodType As PrivilegeType) As Boolean

      SyncLock _SyncLock

        If Not PrivilegeList.ContainsKey(BusinessObjectName) Then

          ' The rights lookup ignores case, but the cache key is BusinessObjectName exactly as
          ' passed, so names that differ only in case get separate cache entries.
          Dim oRight As ActionRightInfo = UserRights.FirstOrDefault(Function(o) o.ObjectFullName.Equals(BusinessObjectName, StringComparison.InvariantCultureIgnoreCase))

          If oRight IsNot Nothing Then

            Dim oBusinessRule As Boolean = Principal.IsLicensed(oRight.Module, _
                                                                oRight.Feature) AndAlso ModuleInventoryMaintenanceIsOK(oRight.ObjectFullName)

            If IsAnAdministrator() Then
              'Administrators have implicit access
              PrivilegeList.Add(BusinessObjectName, oBusinessRule)
            Else
              Select Case MethodType
                Case PrivilegeType.Add
                  PrivilegeList.Add(BusinessObjectName, (oRight.CanAdd AndAlso oBusinessRule))
                Case PrivilegeType.Edit
                  PrivilegeList.Add(BusinessObjectName, (oRight.CanEdit AndAlso oBusinessRule))
                Case PrivilegeType.Delete
                  PrivilegeList.Add(BusinessObjectName, (oRight.CanDelete AndAlso oBusinessRule))
                Case PrivilegeType.View
                  PrivilegeList.Add(BusinessObjectName, (oRight.CanAccessView AndAlso oBusinessRule))
              End Select
            End If

          End If

        End If

        ' An object missing from the user's rights list is cached as allowed.
        If Not PrivilegeList.ContainsKey(BusinessObjectName) Then
          PrivilegeList.Add(BusinessObjectName, True)
        End If

      End SyncLock

      ' Read after the lock is released; an entry for the name exists by now, since the block
      ' either found one or added one.
      Return PrivilegeList.Item(BusinessObjectName)

    End Function

#End Region

#Region " Database Version "

#Region " Check Database Version Command "

    ''' <summary>
    ''' Reads the stored AppVersion and DbVersion of a company or common database through the data
    ''' portal and compares them with VersionDetails; instances are created only through Execute.
    ''' </summary>
    <Serializable()> _
    Public Class CheckDatabaseVersionCommand
      Inherits Csla.CommandBase

#Region " Criteria "

      Public Enum DatabaseType
        Company
        Common
      End Enum

#End Region

#Region " Business Properties and Methods "

      'declare members
      Private _Result As Boolean

      Private _DBVersion As Integer = 0
      Private _AppVersion As String = "0"

      Private _ConnectionString As String
      Private _dbtype As DatabaseType = DatabaseType.Company

#End Region

#Region " Get methods "

      Public Shared Function CanExecuteCommand() As Boolean
        Return True
      End Function

      'use this method to put in any code that needs
      'to run before Execute is sent to the server.
      Private Sub BeforeServer()
      End Sub

      Private Sub AfterServer()
        'use this method to put in any code that needs
        'to run when Execute has completed on the server.
      End Sub

      ''' <summary>
      ''' The object returned by the data portal is assigned back to args, so every result property
      ''' is read from the executed command.
      ''' </summary>
      Public Shared Function Execute(ByVal ConnectionString As String, Optional ByVal dbtype As DatabaseType = DatabaseType.Company) As CheckDatabaseVersionCommand
        Dim args As CheckDatabaseVersionCommand = New CheckDatabaseVersionCommand()
        args._dbtype = dbtype
        args._ConnectionString = ConnectionString
        args.BeforeServer()
        args = Csla.DataPortal.Execute(Of CheckDatabaseVersionCommand)(args)
        args.AfterServer()
        Return args
      End Function


#End Region

#Region " Common Constructors "

      Private Sub New()
      End Sub

#End Region

#Region " Data Access "

      Protected Overrides Sub DataPortal_Execute()

        ' Uses the connection string passed to Execute, not the current principal's.
        Using ctx = Core.Data.ConnectionManager.GetManager(_ConnectionString)
          Using cm = ctx.Connection.CreateCommand
            cm.CommandType = CommandType.Text
            If _dbtype = DatabaseType.Company Then
              ' Sorting by Key in ascending order puts 'AppVersion' before 'DbVersion', and the
              ' two positional Reads below depend on that order.
              cm.CommandText = "SELECT * FROM [core].[SystemCore] WHERE [Key] IN ('DbVersion','AppVersion') ORDER BY [Key] ASC"
            Else
              cm.CommandText = "SELECT * FROM [dbo].[SystemCore] WHERE [Key] IN ('DbVersion','AppVersion') ORDER BY [Key] ASC"
            End If
            Using dr As New Core.Data.ExtendedSafeDataReader(cm.ExecuteReader)
              ' With both keys present, the first row is AppVersion and the second is DbVersion; a
              ' row that is not read leaves its default of "0" or 0.
              If dr.Read() Then
                _AppVersion = dr.GetString("Value")
              End If
              If dr.Read() Then
                ' DbVersion is stored as text; Convert.ToInt32 raises FormatException for text
                ' that is not numeric.
                _DBVersion = Convert.ToInt32(dr.GetString("Value"))
              End If
            End Using
          End Using
        End Using

        ' Both values must match. Example: a stored DbVersion of 5 against an expected 5, with a
        ' different AppVersion, gives False.
        If _dbtype = DatabaseType.Company Then
          _Result = (_DBVersion = VersionDetails.DatabaseVersion) AndAlso _
                               (_AppVersion = VersionDetails.ApplicationFileVersion)
        Else
          _Result = (_DBVersion = VersionDetails.CommonDatabaseVersion) AndAlso _
                     (_AppVersion = VersionDetails.ApplicationFileVersion)
        End If

      End Sub

#End Region

#Region " Business Methods "

      Public ReadOnly Property IsValid() As Boolean
        Get
          Return _Result
        End Get
      End Property

      ''' <summary>
      ''' Checks only the database version, against the expected value for the selected database
      ''' type.
      ''' </summary>
      Public ReadOnly Property IsValidDBVersion() As Boolean
        Get
          If _dbtype = DatabaseType.Company Then
            Return _DBVersion = VersionDetails.DatabaseVersion
          Else
            Return _DBVersion = VersionDetails.CommonDatabaseVersion
          End If
        End Get
      End Property

      Public ReadOnly Property IsValidAppVersion() As Boolean
        Get
          Return _AppVersion = VersionDetails.ApplicationFileVersion
        End Get
      End Property

      ''' <summary>
      ''' The Old properties return the values read from the database; the New properties return the
      ''' values this build expects.
      ''' </summary>
      Public ReadOnly Property OldDatabaseVersion() As Integer
        Get
          Return _DBVersion
        End Get
      End Property

      Public ReadOnly Property NewDatabaseVersion() As Integer
        Get
          If _dbtype = DatabaseType.Company Then
            Return VersionDetails.DatabaseVersion
          Else
            Return VersionDetails.CommonDatabaseVersion
          End If
        End Get
      End Property

      Public ReadOnly Property OldApplicationVersion() As String
        Get
          Return _AppVersion
        End Get
      End Property

      Public ReadOnly Property NewApplicationVersion() As String
        Get
          Return VersionDetails.ApplicationFileVersion
        End Get
      End Property

#End Region

    End Class

#End Region

#End Region

  End Class

End Namespace
