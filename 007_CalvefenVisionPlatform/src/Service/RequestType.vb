Imports Csla
Imports Csla.Data

Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Utilities
Imports Calvefen.Vision.Platform.Reporting
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Service

    ''' <summary>
    ''' Editable request type record with Code, Description and Active, saved through the [sv]
    ''' stored procedures; Code must be unique across the table. The data portal routes a new object
    ''' to DataPortal_Create, a load by Id to DataPortal_Fetch, and a save to Insert or Update (both
    ''' go through DoInsertUpdate) or to Delete.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class RequestType
        Inherits CalvefenBusinessBase(Of RequestType)
        Implements ILockableObject

#Region " Business Methods "

        ''' <summary>
        ''' The Id has no setter; it is filled only by LoadProperty, first with a provisional value
        ''' in DataPortal_Create and then with the value returned by the merge procedure after a
        ''' save.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Required and StringLength(25) run as validation rules, so a blank or longer Code leaves
        ''' the object invalid rather than failing at the database.
        ''' </summary>
        <Required()>
        <StringLength(25)>
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Required()>
        <StringLength(50)>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Active is the only property given a default in DataPortal_Create (True); an existing
        ''' record becomes inactive only after the InactiveDeleteRule check in DoInsertUpdate.
        ''' </summary>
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

#Region " ILockableObject "
        ''' <summary>
        ''' Private explicit implementations expose Id and Description only through ILockableObject,
        ''' returning the same values as the public properties.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Description As String Implements ILockableObject.Description
            Get
                Return Description
            End Get
        End Property
#End Region

        ''' <summary>
        ''' Adds no check of its own and returns whatever the base class decides for each property
        ''' name.
        ''' </summary>
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function
#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Registers the uniqueness check for Code against the Code column of
            ' [sv].[RequestType], with RequestTypeId passed as the key column; the last argument,
            ' 0, is the rule's priority.
            ValidationRules.AddRule(Of Object, NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed,
                                                               New NoDuplicatesAllowedArgs(RequestType._CodeProperty, _
                                                                                           "[sv].[RequestType]", _
                                                                                           "Code", _
                                                                                           "RequestTypeId", _
                                                                                           Nothing), 0)
        End Sub

#End Region

#Region " Authorization Rules "
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The private constructor forces creation through the data portal, so DataPortal_Create or
        ''' DataPortal_Fetch always initialises the object.
        ''' </summary>
        Private Sub New()
            'Prevent direct creation
        End Sub

        ''' <summary>
        ''' Resolves a Code to its RequestTypeId with a scalar query, then loads the full object by
        ''' Id through the shared base factory.
        ''' </summary>
        Public Shared Overloads Function GetObject(code As String) As RequestType

            ' The scalar comes back as Integer?, so a Code with no matching row yields Nothing
            ' instead of 0, which keeps "not found" distinct from a real Id of 0.
            Dim id = ScalarCommand.Execute(Of Integer?)(
                                                    String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "RequestTypeId",
                                                                        "[sv].[RequestType]",
                                                                        "Code"),
                                                    "@Code",
                                                    code)

            If id.HasValue Then
                Return CalvefenGeneralBusinessBase(Of RequestType).GetObject(id.Value)
            End If
            ' Reached only when the Code lookup returned no row; callers get an exception rather
            ' than Nothing.
            Throw New DoesNotExistException(GetType(RequestType))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' GetNextId supplies a provisional key so a new object has an Id before saving;
        ''' DoInsertUpdate replaces it with the key the merge procedure returns.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            'Code to set default property values, assign a provisional primary key 
            'and set other initial values. 
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ActiveProperty, True)

            ' The base call runs after the defaults are loaded, so any base logic sees the
            ' provisional Id and Active = True.
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Loads one row by Id through [sv].[getRequestType]; the four properties come from columns
        ''' of that row, and the audit fields go into base-class fields directly rather than through
        ''' registered properties.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of RequestType, Integer))

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = mgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getRequestType]"
                    cmd.Parameters.AddWithValue("@RequestTypeId", criteria.Value)

                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With reader
                            ' Only the first row is read; if the procedure returns none, the fetch
                            ' throws, so a loaded RequestType always matches a stored record.
                            If .Read Then

                                LoadProperty(_IdProperty, .GetInteger("RequestTypeId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")

                            Else
                                Throw New DoesNotExistException(GetType(RequestType))

                            End If
                        End With

                    End Using
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Insert and Update share DoInsertUpdate because the merge procedure handles both cases;
        ''' the attribute makes the CSLA data portal run each save inside a TransactionScope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)>
        Private Sub DataPortal_Delete(criteria As SingleCriteria(Of RequestType, Integer))

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' The log entry is written before the delete command runs, inside the same
                ' transactional data portal call.
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), Enumerations.ApplicationLogAction.Delete)

                Using cmd = mgr.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[deleteRequestType]"

                    With cmd
                        .Parameters.AddWithValue("@RequestTypeId", criteria.Value)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using

        End Sub

        ''' <summary>
        ''' Writes the object through [sv].[mergeRequestType], then copies the returned Id and
        ''' modification time back into the object and sets the audit fields, so the in-memory
        ''' object matches what was stored without a re-fetch.
        ''' </summary>
        Private Sub DoInsertUpdate()
            'This the part where we actually write our data and associated objects 
            'to the database.
            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' The inactive check runs only when an existing record is being saved as inactive;
                ' new records and active ones skip it, and it runs before the merge command is
                ' built.
                If Not IsNew AndAlso Not Active Then
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(RequestType), Id, True)
                End If

                Using cmd = mgr.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[mergeRequestType]"

                    With cmd
                        ' InputOutput sends the current Id (the provisional one for a new record)
                        ' and receives the Id the procedure settles on, which is loaded back after
                        ' the call.
                        Dim paramId = .Parameters.AddWithValue("@RequestTypeId", Id)
                        paramId.Direction = ParameterDirection.InputOutput

                        ' Now is sent as the proposed modification time; because the parameter is
                        ' InputOutput, the value read back afterwards is the one the procedure
                        ' returns.
                        Dim paramModifiedOn = .Parameters.AddWithValue("@LastModifiedOn", Now)
                        paramModifiedOn.Direction = ParameterDirection.InputOutput

                        With .Parameters
                            .AddWithValue("@Code", Code)
                            .AddWithValue("@Description", Description)
                            .AddWithValue("@IsActive", Active)
                            .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                            .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        End With

                        .ExecuteNonQuery()

                        ' DirectCast requires the returned value to be a boxed Integer; a DBNull
                        ' or other type here would throw an InvalidCastException.
                        LoadProperty(_IdProperty, DirectCast(paramId.Value, Integer))

                        _LastModifiedDateTime = DirectCast(paramModifiedOn.Value, Date)
                        _LastModifiedBy = Principal.CurrentPrincipal.UserName
                        ' Nothing in this method marks the object old, so IsNew still tells
                        ' whether this save was an insert, and only then are the creation fields
                        ' set from the modification fields just written.
                        If IsNew Then
                            _CreationDateTime = _LastModifiedDateTime
                            _CreatedBy = _LastModifiedBy
                        End If

                        ' The log records Add or Modify using the same IsNew test, with the Id
                        ' already updated from the procedure's output.
                        ApplicationLog.WriteEntry(Id, Me.GetType(), If(IsNew, Enumerations.ApplicationLogAction.Add, Enumerations.ApplicationLogAction.Modify))

                    End With
                End Using
            End Using

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only view of one request type loaded by Id; unlike RequestType, a missing row does not
    ''' throw but leaves IsValid False.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class RequestTypeDetailInfo
        Inherits CalvefenReadOnlyBase(Of RequestTypeDetailInfo)

#Region " Business Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set to True only when the fetch reads a row, so callers test IsValid instead of catching
        ''' an exception.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            'Prevent direct creation
        End Sub

        Public Shared Function GetObject(Id As Integer) As RequestTypeDetailInfo
            Return DataPortal.Fetch(Of RequestTypeDetailInfo)(New SingleCriteria(Of RequestTypeDetailInfo, Integer)(Id))
        End Function

        ''' <summary>
        ''' A Code with no match becomes Id 0 through GetValueOrDefault(0), and the fetch for Id 0
        ''' then leaves IsValid False unless a row with that Id exists.
        ''' </summary>
        Public Shared Function GetObject(code As String) As RequestTypeDetailInfo
            Return GetObject(ScalarCommand.Execute(Of Integer?)(
                                                    String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "RequestTypeId",
                                                                        "[sv].[RequestType]",
                                                                        "Code"),
                                                    "@Code",
                                                    code).GetValueOrDefault(0))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Uses the same [sv].[getRequestType] procedure as RequestType but reads no audit columns.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of RequestTypeDetailInfo, Integer))

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = mgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    ' The StoredProcedure value set here is the one in effect when the command
                    ' executes.
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[sv].[getRequestType]"
                    cmd.Parameters.AddWithValue("@RequestTypeId", criteria.Value)

                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With reader
                            If .Read Then
                                _isValid = True

                                LoadProperty(_IdProperty, .GetInteger("RequestTypeId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))

                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Lightweight read-only row built from a reader already positioned by the list that owns it;
    ''' values sit in plain fields rather than registered properties.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class RequestTypeInfo
        Inherits CalvefenReadOnlyBase(Of RequestTypeInfo)

#Region " Business Methods "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Private _Active As Boolean

        Public ReadOnly Property Active() As Boolean
            Get
                Return _Active
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            'Prevent direct creation
        End Sub

        ''' <summary>
        ''' Friend so that only code in this assembly, such as RequestTypeInfoList, builds these
        ''' items, passing a reader that must already be on a row.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As RequestTypeInfo
            Return DataPortal.FetchChild(Of RequestTypeInfo)(New Object() {dr})
        End Function

#End Region

#Region " Data Access "


        ''' <summary>
        ''' Reads the reader's current row without calling Read, so the caller controls which row
        ''' each item takes.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            With edr
                _Id = .GetInteger("RequestTypeId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
            End With

        End Sub

#End Region


    End Class

    ''' <summary>
    ''' Read-only list of every request type, or of those changed since a given date, filled with
    ''' one RequestTypeInfo per row.
    ''' </summary>
    <Serializable()> _
   Public NotInheritable Class RequestTypeInfoList
        Inherits CalvefenReadOnlyListBase(Of RequestTypeInfoList, RequestTypeInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "

        Private Sub New()
            'Prevent direct creation
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The parameterless fetch passes a Nothing date, which the criteria overload treats as
        ''' "return all rows".
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of RequestTypeInfoList, Date?)(Nothing))
        End Sub

        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of RequestTypeInfoList, Date?))
            ' The list is unlocked and change events are silenced so Add can be called during
            ' loading; both are restored after the reader closes.
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = mgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0}", "[sv].[RequestType]")

                    ' With a date, only rows whose LastModifiedOn is on or after it are returned,
                    ' for example a date of noon today brings back rows changed at noon or later.
                    If criteria.Value.HasValue Then
                        cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    ' Each Read advances the shared reader, and RequestTypeInfo.GetObject copies
                    ' the current row before the next advance.
                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While reader.Read
                            Me.Add(RequestTypeInfo.GetObject(reader))
                        End While
                    End Using
                End Using
            End Using

            ' Setting IsReadOnly again after loading keeps callers from adding or removing items.
            IsReadOnly = True
            RaiseListChangedEvents = True
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Lookup row for pick lists; the same Id, Code and Description serve ILookupInfo,
    ''' IComboCheckedList and IWebLookupInfo, while Active is exposed only through the last two.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class RequestTypeLookupInfo
        Inherits CalvefenReadOnlyBase(Of RequestTypeLookupInfo)
        Implements ILookupInfo, IComboCheckedList, IWebLookupInfo

#Region " Business Methods "

        Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer Implements ILookupInfo.Id, IComboCheckedList.Id, IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Private _Code As String
        Public ReadOnly Property Code() As String Implements ILookupInfo.Code, IComboCheckedList.Code, IWebLookupInfo.Code
            Get
                Return _Code
            End Get
        End Property

        Private _Description As String
        Public ReadOnly Property Description() As String Implements ILookupInfo.Description, IComboCheckedList.Description, IWebLookupInfo.Description
            Get
                Return _Description
            End Get
        End Property

        Private _Active As Boolean
        Public ReadOnly Property Active() As Boolean Implements _
        IComboCheckedList.Active, IWebLookupInfo.Active
            Get
                Return _Active
            End Get
        End Property

#End Region

#Region " Factory Methods "

        Private Sub New()
            'Prevent direct creation
        End Sub

        ''' <summary>
        ''' Friend so that RequestTypeLookupInfoList builds each item from the reader row it is
        ''' currently on.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As RequestTypeLookupInfo
            Return DataPortal.FetchChild(Of RequestTypeLookupInfo)(New Object() {dr})
        End Function

#End Region

#Region " Data Access "


        ''' <summary>
        ''' Copies the reader's current row into fields and never advances the reader itself.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("RequestTypeId")
                _Code = .GetString("Code")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Read-only collection of RequestTypeLookupInfo items, loaded the same way as
    ''' RequestTypeInfoList: all rows, or only those with LastModifiedOn on or after a date.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class RequestTypeLookupInfoList
        Inherits CalvefenReadOnlyListBase(Of RequestTypeLookupInfoList, RequestTypeLookupInfo)

#Region " Business Methods "

#End Region

#Region " Factory Methods "

        Private Sub New()
            'Prevent direct creation
        End Sub
#End Region

#Region " Data Access "

        ''' <summary>
        ''' A Nothing date in the criteria makes the query run with no WHERE clause.
        ''' </summary>
        Private Sub DataPortal_Fetch()
            DataPortal_Fetch(New SingleCriteria(Of RequestTypeLookupInfoList, Date?)(Nothing))
        End Sub

        ''' <summary>
        ''' Loading is done with the list unlocked and change events silenced, both restored once
        ''' all rows are added.
        ''' </summary>
        Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of RequestTypeLookupInfoList, Date?))
            IsReadOnly = False
            RaiseListChangedEvents = False

            Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = mgr.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0}", "[sv].[RequestType]")

                    ' The date filter is only appended when a value is supplied, and it is passed
                    ' as a parameter rather than formatted into the SQL text.
                    If criteria.Value.HasValue Then
                        cmd.CommandText += String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                        cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                    End If

                    Using reader As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While reader.Read
                            Me.Add(RequestTypeLookupInfo.GetObject(reader))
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
