' Keeps one editable department record (code, description, active flag) and moves it to and from
' the platform company database through the data portal. Create assigns the next id and marks the
' record active. Fetch reads one row by id through [sv].[getDepartment]. Insert and update both
' run DoInsertUpdate inside a TransactionScope, calling [sv].[mergeDepartment] and reading the
' stored id and modification time back. Saves and deletes are written to the application log, and
' a validation rule queries the table so that Code stays unique.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Validation


Namespace Service
    <Serializable()> _
    Public NotInheritable Class Department
        Inherits CalvefenBusinessBase(Of Department)
        Implements ILockableObject


#Region " Business Properties and Methods "

#Region " Properties "

        ''' <summary>
        ''' Id has no public setter. It is loaded only by DataPortal_Create, DataPortal_Fetch and
        ''' DoInsertUpdate, and the last of these takes the value the stored procedure writes back.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Code is required and capped at 25 characters. Uniqueness is checked separately in
        ''' AddBusinessRules.
        ''' </summary>
        <Required()>
        <StringLength(25)>
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Description is required and limited to 50 characters.
        ''' </summary>
        <Required()>
        <StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Maps to the IsActive column. New objects start True in DataPortal_Create, and switching
        ''' it off on a saved record triggers the inactive check in DoInsertUpdate.
        ''' </summary>
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

        ' Implemented properties from ILockable Object
        Private ReadOnly Property LockableId() As Integer Implements ILockableObject.Id
            Get
                ' ILockableObject.Id is implemented privately, so it is reachable only through the
                ' interface, and it returns the same value as the public Id.
                Return Me.Id
            End Get
        End Property
        Private ReadOnly Property LockableDescription() As String Implements ILockableObject.Description
            Get
                ' The interface Description likewise mirrors the public Description.
                Return Me.Description
            End Get
        End Property

#End Region

#Region " Validation Rules "

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            ' Adds no restrictions of its own; the base class decides.
            Return MyBase.CanWriteProperty(propertyName)

        End Function

        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' Rejects a Code that already appears in the Code column of [sv].[Department], passing
            ' DepartmentId as the key column. It is added after the base rules.
            ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[sv].[Department]", "Code", "DepartmentId"))

        End Sub

#End Region

#Region " Authorization Rules "

#End Region

#End Region

#Region " Factory Methods "

        Private Sub New()

            ' Require use of factory methods

        End Sub

        ''' <summary>
        ''' Resolves a code to its DepartmentId with a scalar query, then hands off to the id-based
        ''' GetObject overload.
        ''' </summary>
        Public Overloads Shared Function GetObject(code As String) As Department
            ' Only @Code comes from the caller and is sent as a parameter; the table and column
            ' names formatted into the SQL are constants.
            Dim Id As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code",
                                                         "DepartmentId",
                                                         "[sv].[Department]",
                                                         "Code"
                                                         ),
                                                         "@Code",
                                                         code
                                                         )
            If Id.HasValue Then
                Return Department.GetObject(Id.Value)
            Else
                ' An unknown code comes back as Nothing and raises DoesNotExistException rather
                ' than returning an empty object.
                Throw New Core.Exception.DoesNotExistException(GetType(Department))
            End If

        End Function

#End Region

#Region " Database Interaction "

#Region " Data-Access Methods "

        Protected Overrides Sub DataPortal_Create()
            ' The id and the Active default are loaded before the base create runs, so the base
            ' sees them already set.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ActiveProperty, True)

            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Reads one row by id through [sv].[getDepartment]. An empty result throws
        ''' DoesNotExistException, so a fetched Department never holds default values in place of a
        ''' row.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Department, Integer))

            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getDepartment]"
                    cmd.Parameters.AddWithValue("@DepartmentId", criteria.Value)
                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr
                            If Not .Read Then

                                Throw New Core.Exception.DoesNotExistException(GetType(Department))

                            End If

                            ' LoadProperty writes values without the checks and change tracking of
                            ' SetProperty, so the fetched object is not marked dirty.
                            LoadProperty(_IdProperty, .GetInteger("DepartmentId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                            ' The audit fields are filled from the row here; on save,
                            ' DoInsertUpdate sets them instead.
                            _createdBy = .GetString("CreatedBy")
                            _creationDateTime = .GetDateTime("CreatedOn")
                            _lastModifiedBy = .GetString("LastModifiedBy")
                            _lastModifiedDateTime = .GetDateTime("LastModifiedOn")
                        End With
                    End Using

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' The attribute makes the data portal run this inside a TransactionScope, and the same
        ''' applies to update and delete below.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()

            DoInsertUpdate()

        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()

            DoInsertUpdate()

        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of Department, Integer))

            ' Writes the application log entry for the id before the delete procedure runs, both
            ' within the method's TransactionScope.
            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), Enumerations.ApplicationLogAction.Delete)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[deleteDepartment]"
                    With cmd
                        .Parameters.AddWithValue("@DepartmentId", criteria.Value)
                        .ExecuteNonQuery()
                    End With
                End Using

            End Using

        End Sub

        ''' <summary>
        ''' Shared by insert and update, which call the same procedure. DepartmentId and
        ''' LastModifiedOn are input/output parameters, so the values the procedure settles on are
        ''' read back into the object.
        ''' </summary>
        Private Sub DoInsertUpdate()

            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                ' Only an existing record being switched to inactive goes through
                ' CanMakeRecordInactive. A new record saved inactive, or any record left active,
                ' skips it, and the check runs before the merge command is built.
                If Not IsNew Then
                    'Verify that record can be made Inactive
                    If Not Active Then
                        InactiveDeleteRule.CanMakeRecordInactive(GetType(Department), Me.Id, True)
                    End If
                End If
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[mergeDepartment]"
                    With cmd
                        Dim paramDepartmentId = .Parameters.AddWithValue("@DepartmentId", Me.Id)
                        paramDepartmentId.Direction = ParameterDirection.InputOutput
                        ' Local Now is only the value sent in; whatever the procedure writes back
                        ' ends up in _lastModifiedDateTime.
                        Dim paramLastModified = .Parameters.AddWithValue("@LastModifiedOn", Now)
                        paramLastModified.Direction = ParameterDirection.InputOutput
                        With .Parameters
                            .AddWithValue("@Code", Me.Code)
                            .AddWithValue("@Description", Me.Description)
                            .AddWithValue("@IsActive", Me.Active)
                            .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                            .AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                        End With
                        .ExecuteNonQuery()
                        ' For an insert, this replaces the id assigned at create with the value
                        ' the procedure returned.
                        LoadProperty(_IdProperty, paramDepartmentId.Value)
                        _lastModifiedDateTime = paramLastModified.Value
                        _lastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                        ' The data portal marks the object old only after DataPortal_Insert
                        ' returns, so IsNew still tells insert from update here. A new record gets
                        ' matching creation and modification stamps.
                        If IsNew Then
                            ' Objects new creation date to the last modified date
                            _creationDateTime = _lastModifiedDateTime
                            _createdBy = _lastModifiedBy
                        End If
                    End With

                    ' Uses the same IsNew test to log Creation or Update, with the id just read
                    ' back.
                    ApplicationLog.WriteEntry(Me.Id, Me.GetType(), If(IsNew, Enumerations.ApplicationLogAction.Creation, Enumerations.ApplicationLogAction.Update))

                End Using
            End Using

        End Sub

#End Region

#End Region

    End Class
End Namespace
