' Editable CSLA business object for one staff type row in [cm].[StaffType], with code, description
' and active flag. Create assigns a new id and defaults the type to active. Fetch loads the values
' and audit fields by id. GetObject by code first resolves the id and then loads by id. Insert and
' update both run DoInsertUpdate, which calls a merge stored procedure and reads the key and
' modified time back from it. Delete runs a stored procedure. Both write paths record an
' application log entry.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Validation

Namespace JobCosting

    <Serializable()> _
    Public Class StaffType
        Inherits Core.CalvefenBusinessBase(Of StaffType)
        Implements Core.ILockableObject

#Region " Business Methods "

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overloads Overrides ReadOnly Property Id() As Integer Implements Core.ILockableObject.Id
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        <Required()> _
        <StringLength(25)> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property

#End Region

#Region " Validation Rules"

        ''' <summary>
        ''' Adds a rule that checks Code against the Code column of [cm].[StaffType], using
        ''' StaffTypeId as the key column. Priority 5 puts it after rules at the default priority,
        ''' such as the Required and StringLength checks, which run first.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, _
                                New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[cm].[StaffType]", "Code", "StaffTypeId", Nothing), 5)
        End Sub

#End Region

#End Region

#Region " Constructors "

        Private Sub New()
            MyBase.New()

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Takes two round trips: a scalar query turns the code into an id, and the integer-id
        ''' GetObject overload then loads the object.
        ''' </summary>
        Public Overloads Shared Function GetObject(code As String) As StaffType

            Dim id = Core.Data.ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}" & vbCrLf &
                                                    "                                                    WHERE {2} = @Code",
                                                    "StaffTypeId",
                                                    "[cm].[StaffType]",
                                                    "Code"),
                                                     "@Code", code)
            ' A code with no matching row leaves the id without a value, so the caller receives
            ' DoesNotExistException rather than Nothing.
            If id.HasValue Then
                Return GetObject(id.Value)
            Else
                Throw New Core.Exception.DoesNotExistException(GetType(StaffType))
            End If
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The id is taken from GetNextId before the base create runs. A new type starts active
        ''' unless the caller clears Active.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ActiveProperty, True)

            MyBase.DataPortal_Create()
        End Sub


        ''' <summary>
        ''' Fills the managed properties with LoadProperty, which bypasses rules and does not mark
        ''' the object dirty. Audit fields are written directly to the base fields.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StaffType, Integer))

            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = _
                  Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using command = ctx.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = {2}", _
                                                        "[cm].[StaffType]", _
                                                        "StaffTypeId", _
                                                        "@StaffTypeId")

                    command.Parameters.AddWithValue("@StaffTypeId", criteria.Value)

                    Using dr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                        ' Only the first row is read. If no row matches the id, the fetch throws
                        ' DoesNotExistException instead of returning an empty object.
                        If dr.Read Then
                            With dr
                                LoadProperty(_IdProperty, .GetInteger("StaffTypeId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                ' The database column is IsActive, while the property is Active.
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                            End With
                        Else
                            Throw New Core.Exception.DoesNotExistException(GetType(StaffType))
                        End If

                    End Using

                End Using
            End Using
        End Sub

        ''' <summary>
        ''' The TransactionScope attribute makes the data portal wrap the call in a
        ''' System.Transactions scope. Insert and update share DoInsertUpdate, so both run under the
        ''' same transaction setting.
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
        Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of StaffType, Integer))

            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = _
                  Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                ' The delete log entry is written before the stored procedure runs, and it is
                ' keyed by the criteria id rather than by this instance's Id.
                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Core.Enumerations.ApplicationLogAction.Delete)

                Using command = ctx.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure

                    command.CommandText = "[cm].[deleteStaffType]"

                    command.Parameters.AddWithValue("@StaffTypeId", criteria.Value)

                    command.ExecuteNonQuery()

                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Handles both insert and update with one merge procedure. IsNew tells the two apart after
        ''' the call, both for the creation fields and for the log action.
        ''' </summary>
        Private Sub DoInsertUpdate()

            Using ctx As ConnectionManager(Of SqlClient.SqlConnection) = _
                  Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                ' Only an existing record being saved as inactive is checked. New records, and
                ' records staying active, skip this step and go straight to the merge.
                If Not IsNew AndAlso Not Me.Active Then
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(StaffType), Id, True)
                End If

                Using command = ctx.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cm].[mergeStaffType]"

                    ' Sent as input and output so the procedure can hand back the key it stored.
                    ' That returned key then replaces Id.
                    Dim parId = command.Parameters.AddWithValue("@StaffTypeId", Me.Id)
                    parId.Direction = ParameterDirection.InputOutput

                    ' The local time is sent in. After the call, whatever the procedure returns in
                    ' this parameter becomes the last-modified time.
                    Dim parDateTime = command.Parameters.AddWithValue("@LastModifiedOn", Now)
                    parDateTime.Direction = ParameterDirection.InputOutput

                    With command.Parameters
                        .AddWithValue("@Description", Me.Description)
                        .AddWithValue("@Code", Me.Code)
                        .AddWithValue("@IsActive", Me.Active)
                        .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                        .AddWithValue("@ApplicationKey", "Vision453609U")
                    End With

                    command.ExecuteNonQuery()

                    ' Reloading Id from the output parameter keeps the object in step with the
                    ' stored row's key.
                    LoadProperty(_IdProperty, DirectCast(parId.Value, Integer))

                    _LastModifiedDateTime = CType(parDateTime.Value, Date)
                    _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                    ' This relies on IsNew not yet being reset while the save is still running. On
                    ' insert, the creation fields therefore copy the values just returned.
                    If Me.IsNew Then
                        'We don't query the database for the user name and times on insert
                        'For savings sakes -- so set these to the same values as lastmodified
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If

                    ' The log action is chosen by IsNew: Insert for a new object and Update
                    ' otherwise, keyed by the id the procedure returned.
                    Admin.ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, Core.Enumerations.ApplicationLogAction.Insert, Core.Enumerations.ApplicationLogAction.Update))

                End Using 'Command

            End Using 'ctx
        End Sub

#End Region

#Region " User Interface "
        ''' <summary>
        ''' Maps ILockableObject.Description to the editable Description, so locks show the current
        ''' text.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description() As [String] Implements Core.ILockableObject.Description
            Get
                Return Me.Description
            End Get
        End Property
#End Region

    End Class

End Namespace
