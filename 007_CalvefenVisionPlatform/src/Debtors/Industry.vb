Imports Csla
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Exception

Namespace Debtors

    ''' <summary>
    ''' Editable business object for one row of [dr].[Industry]. Id, Code, Description and Active
    ''' are CSLA managed properties. DataPortal_Fetch loads them, and both insert and update save
    ''' through one merge procedure.
    ''' </summary>
    <Serializable()>
    Public Class Industry
        Inherits Core.CalvefenBusinessBase(Of Industry)
        Implements Core.ILockableObject


#Region " Properties "


        ''' <summary>
        ''' Id has no setter. It is filled only through LoadProperty: from GetNextId in
        ''' DataPortal_Create, from the row in DataPortal_Fetch, and from the procedure's output
        ''' parameter after a save.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property


        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Code is required and may be at most 25 characters. Uniqueness across the table is
        ''' checked separately, in AddBusinessRules.
        ''' </summary>
        <Validation.Required()>
        <Validation.StringLength(25)>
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
        ''' Description is required and may be at most 50 characters.
        ''' </summary>
        <Validation.Required()>
        <Validation.StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property


        ''' <summary>
        ''' Active maps to the IsActive column. New objects start as True in DataPortal_Create.
        ''' Clearing it on an existing record triggers the inactive check in DoInsertUpdate.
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


#End Region

#Region " Methods "

        ''' <summary>
        ''' Refuses writes to Id once the object is no longer new, so the key of a fetched or saved
        ''' row cannot be changed through property authorization. Every other property falls through
        ''' to the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If Not Me.IsNew AndAlso propertyName.Equals(_IdProperty.Name) Then Return False
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Business Rules "

        ''' <summary>
        ''' The base rules are added first, then the duplicate check on Code.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()

            MyBase.AddBusinessRules()

            ' The arguments name the table, the column compared with the Code property ("Code")
            ' and the table's key column ("IndustryId").
            ValidationRules.AddRule(Of Validation.CommonRules.NoDuplicatesAllowedArgs)(AddressOf Validation.CommonRules.NoDuplicatesAllowed, _
                                New Validation.CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, _
                                "[dr].[Industry]", _
                                "Code", _
                                "IndustryId"))

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The constructor is private, so instances come only through the data portal paths.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Looks up the key for a code, then loads the full object through the Integer overload. A
        ''' code that matches no row raises DoesNotExistException instead of returning Nothing.
        ''' </summary>
        Public Shared Function GetObject(ByVal code As String) As Industry


            ' The nullable Integer lets "no matching row" be told apart from a real key value.
            Dim IndustryId = Core.Data.ScalarCommand.Execute(Of Integer?)("SELECT IndustryId FROM [dr].[Industry]" & vbCrLf & _
                                                  "WHERE Code = @Code", "@Code", code)

            If (IndustryId.HasValue) Then
                Return GetObject(IndustryId.Value)
            Else
                Throw New DoesNotExistException(GetType(Industry))
            End If


        End Function

        ''' <summary>
        ''' A new object gets its Id from GetNextId and starts active. After saving, DoInsertUpdate
        ''' replaces that Id with whatever key the merge procedure returns.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ActiveProperty, True)
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Loads one row by key with a parameterized query. The audit columns go straight into the
        ''' base class fields rather than through managed properties.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Industry, Integer))

            Using SqlConnection = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = SqlConnection.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT * FROM [dr].[Industry] WHERE IndustryId = @IndustryId"
                    cmd.Parameters.AddWithValue("@IndustryId", criteria.Value)

                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

                        ' Only the first row is read. If there is no row at all,
                        ' DoesNotExistException is raised instead of leaving an empty object.
                        If dr.Read() Then
                            With dr
                                ' LoadProperty skips authorization and validation and does not
                                ' mark the object dirty, so a freshly fetched object starts clean.
                                LoadProperty(_IdProperty, .GetInteger("IndustryId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            End With
                        Else
                            Throw New DoesNotExistException(GetType(Industry))
                        End If

                    End Using

                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate inside a TransactionScope. The merge procedure
        ''' decides which of the two happens.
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
        ''' Deletes by key through the delete procedure. The application log entry is written before
        ''' the procedure runs, inside the same TransactionScope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Industry, Integer))

            Using SqlConnection = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Core.Enumerations.ApplicationLogAction.Delete)

                Using cmd As SqlClient.SqlCommand = SqlConnection.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[deleteIndustry]"

                    cmd.Parameters.AddWithValue("@IndustryId", criteria.Value)

                    cmd.ExecuteNonQuery()
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Runs the merge procedure with Id and LastModifiedOn as in-out parameters. It then copies
        ''' the values the database hands back into the object and writes an Add or Update log
        ''' entry.
        ''' </summary>
        Private Sub DoInsertUpdate()

            Using SqlConnection = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                ' Only an existing record being switched off is checked; a new inactive record
                ' skips the check. The check runs before any command is sent.
                If Not IsNew AndAlso Active = False Then
                    Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(Industry), Id, True)
                End If

                Using cmd As SqlClient.SqlCommand = SqlConnection.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[dr].[mergeIndustry]"

                    Dim paramId = cmd.Parameters.AddWithValue("@IndustryId", Id)
                    ' After the call this parameter holds the key the procedure used, such as the
                    ' key of a newly inserted row. That key is then loaded back into Id.
                    paramId.Direction = ParameterDirection.InputOutput

                    ' The client's current time is sent, but the value the procedure returns is
                    ' what the object keeps as its modification time.
                    Dim paramLastModifiedOn = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    paramLastModifiedOn.Direction = ParameterDirection.InputOutput

                    With cmd.Parameters
                        .AddWithValue("@Code", Code)
                        .AddWithValue("@Description", Description)
                        .AddWithValue("@IsActive", Active)
                        ' The current principal's user name is sent as the modifier. The same name
                        ' is copied into _LastModifiedBy after the call.
                        .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)

                        .AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                    End With

                    cmd.ExecuteNonQuery()

                    ' Overwrites the Id set in DataPortal_Create with the key the procedure
                    ' returned.
                    LoadProperty(_IdProperty, CType(paramId.Value, Integer))

                    _LastModifiedDateTime = CType(paramLastModifiedOn.Value, DateTime)
                    _LastModifiedBy = Principal.CurrentPrincipal().UserName

                    ' IsNew is still True here because CSLA marks the object old only after
                    ' DataPortal_Insert returns. So on a first save, the creation audit fields are
                    ' set equal to the modification fields.
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If

                    ' The same IsNew test logs Add for a first save and Update for any later save.
                    Admin.ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(IsNew, Core.Enumerations.ApplicationLogAction.Add, Core.Enumerations.ApplicationLogAction.Update))


                End Using
            End Using

        End Sub

#End Region


#Region " ILockableObject "


        ''' <summary>
        ''' These private explicit implementations forward to the public Description and Id, so
        ''' ILockableObject callers see the same values.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description() As String Implements Core.ILockableObject.Description
            Get
                Return Description
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Id() As Integer Implements Core.ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

#End Region


    End Class

    ''' <summary>
    ''' Read-only projection of one industry row with plain backing fields. It is built only through
    ''' the Friend GetObject by the list classes.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class IndustryInfo
        Inherits Core.CalvefenReadOnlyBase(Of IndustryInfo)

#Region " Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _code As String
        Public ReadOnly Property Code() As String
            Get
                Return _code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Private _isActive As Boolean
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return _isActive
            End Get
        End Property


#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Inhibit direct construction.
        End Sub

        ''' <summary>
        ''' Hands the reader to a child fetch, so CSLA creates the object and calls Child_Fetch with
        ''' the reader on its current row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As IndustryInfo
            Return DataPortal.FetchChild(Of IndustryInfo)(dr)
        End Function

        ''' <summary>
        ''' Reads only the current row. The caller owns the loop and advances the reader.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("IndustryId")
                _code = .GetString("Code")
                _Description = .GetString("Description")
                _isActive = .GetBoolean("IsActive")
            End With

        End Sub

#End Region

    End Class

    <Serializable()>
    Public NotInheritable Class IndustryInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of IndustryInfoList, IndustryInfo)


#Region " Factory Methods "

        Private Sub New()
            ' Inhibit direct construction.
        End Sub

        ''' <summary>
        ''' With no criteria, a Nothing date is passed, which fetches every row.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of IndustryInfoList, Date?)(Nothing))
        End Sub

        ''' <summary>
        ''' With a date, only rows whose LastModifiedOn is at or after it are returned. For example,
        ''' passing the previous retrieval time returns just the rows changed since then.
        ''' </summary>
        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of IndustryInfoList, Date?))
            ' The list is unlocked and change notifications are paused so items can be added in
            ' bulk. Both are restored once the reader and connection are closed.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using SqlConnection = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = SqlConnection.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = "SELECT IndustryId, Code, Description, IsActive FROM " & _
                                      "[dr].[Industry]"

                    If criteria.Value.HasValue Then
                        ' The leading space keeps the WHERE clause separate from the table name.
                        cmd.CommandText &= " WHERE LastModifiedOn >= @LastRetrievalDate"
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

                        While dr.Read()
                            Me.Add(IndustryInfo.GetObject(dr))
                        End While

                    End Using
                End Using
            End Using


            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class


    ''' <summary>
    ''' Lookup row type that serves both lookup interfaces. Active is exposed only through
    ''' IWebLookupInfo.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class IndustryLookupInfo
        Inherits Core.CalvefenReadOnlyBase(Of IndustryLookupInfo)
        Implements ILookupInfo
        Implements Core.IWebLookupInfo


#Region " Properties "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer Implements Core.IWebLookupInfo.Id, ILookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _code As String
        Public ReadOnly Property Code() As String Implements ILookupInfo.Code, Core.IWebLookupInfo.Code
            Get
                Return _code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String Implements ILookupInfo.Description, Core.IWebLookupInfo.Description
            Get
                Return _Description
            End Get
        End Property

        Private _isActive As Boolean
        Public ReadOnly Property Active() As Boolean Implements Core.IWebLookupInfo.Active
            Get
                Return _isActive
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Inhibit direct construction.
        End Sub

        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As IndustryLookupInfo
            Return DataPortal.FetchChild(Of IndustryLookupInfo)(dr)
        End Function

        ''' <summary>
        ''' Uses the same column mapping as IndustryInfo.Child_Fetch.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("IndustryId")
                _code = .GetString("Code")
                _Description = .GetString("Description")
                _isActive = .GetBoolean("IsActive")
            End With

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Lookup list of industries, held under the "Industry" cache entry. It supports the same full
    ''' or incremental fetch as IndustryInfoList.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class IndustryLookupInfoList
        Inherits Core.CalvefenReadOnlyListBase(Of IndustryLookupInfoList, IndustryLookupInfo)


#Region " Business Methods "

        '     used by infrastructure to set cache properties for this list
        Private _CacheProperties As New Core.Cache.CacheRepository("Industry", Nothing)
        Friend Overrides ReadOnly Property CacheProperities() As Core.Cache.CacheRepository
            Get
                Return _CacheProperties
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            'required for serialization
        End Sub

        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of IndustryLookupInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of IndustryLookupInfoList, Date?))
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using SqlConnection = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = SqlConnection.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' Here the base text ends with a space and the appended clause has none. The
                    ' result is "... [dr].[Industry] WHERE LastModifiedOn >= @LastRetrievalDate".
                    cmd.CommandText = "SELECT IndustryId, Code, Description, IsActive FROM " & _
                                      "[dr].[Industry] "

                    If criteria.Value.HasValue Then
                        cmd.CommandText &= "WHERE LastModifiedOn >= @LastRetrievalDate"
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using dr As New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)

                        While dr.Read()
                            Me.Add(IndustryLookupInfo.GetObject(dr))
                        End While

                    End Using
                End Using
            End Using


            IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

    End Class


End Namespace
