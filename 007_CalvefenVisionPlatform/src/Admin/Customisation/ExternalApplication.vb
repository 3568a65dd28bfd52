' Maps one row of the [admin].[ExternalApplication] table to an editable business object: an entry
' with a path, a type, a group and title for display, an optional icon, a sort order and optional
' launch parameters. Data flows in through DataPortal_Fetch and out through DoInsertUpdate, which
' serves both insert and update through one merge procedure. The Type value drives the rest: it
' decides whether Parameters and IncludeSystemParameters can be written, resets dependent fields
' when it changes, and decides whether the website URL check applies. Objects are created and
' loaded only through the data portal, because the constructor is private.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports Csla
Imports Csla.Validation
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Validation

Namespace Admin.Customisation
<Serializable()>
Public NotInheritable Class ExternalApplication
    Inherits CalvefenBusinessBase(Of ExternalApplication)
    Implements ILockableObject

#Region "Business Properties and Methods"

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _PathProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(New PropertyInfo(Of String)("Path"))
    <Required()>
    Public Property Path As String
        Get
            Return GetProperty(_PathProperty)
        End Get
        Set
            SetProperty(_PathProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _TypeProperty As PropertyInfo(Of ExternalApplicationType) = _
        RegisterProperty(Of ExternalApplicationType)(Function(c) c.Type)
    <Required()>
    Public Property Type As ExternalApplicationType
        Get
            Return getProperty(_TypeProperty)
        End Get
        Set
            SetProperty(_TypeProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _GroupNameProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(New PropertyInfo(Of String)("GroupName"))
    <Required()>
    <StringLength(25)>
    Public Property GroupName As String
        Get
            Return GetProperty(_GroupNameProperty)
        End Get
        Set
            SetProperty(_GroupNameProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _TitleProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(New PropertyInfo(Of String)("Title"))
    <Required()>
    <StringLength(25)>
    Public Property Title As String
        Get
            Return GetProperty(_TitleProperty)
        End Get
        Set
            SetProperty(_TitleProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _ToolTipProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(New PropertyInfo(Of String)("ToolTip"))
    <StringLength(255)>
    Public Property ToolTip As String
        Get
            Return GetProperty(_ToolTipProperty)
        End Get
        Set
            SetProperty(_ToolTipProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _ParametersProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(New PropertyInfo(Of String)("Parameters"))
    <StringLength(255)>
    Public Property Parameters As String
        Get
            Return GetProperty(_ParametersProperty)
        End Get
        Set
            SetProperty(_ParametersProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _IconProperty As PropertyInfo(Of Byte()) = _
        RegisterProperty(Of Byte())(Function(c) c.Icon)
    Public Property Icon As Byte()
        Get
            Return GetProperty(_IconProperty)
        End Get
        Set(value As Byte())
            SetProperty(_IconProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.SortOrder)
    <PositiveRange()>
    Public Property SortOrder As Integer
        Get
            Return GetProperty(_SortOrderProperty)
        End Get
        Set
            SetProperty(_SortOrderProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _IncludeSystemParametersProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IncludeSystemParameters)
    Public Property IncludeSystemParameters As Boolean
        Get
            Return GetProperty(_IncludeSystemParametersProperty)
        End Get
        Set
            SetProperty(_IncludeSystemParametersProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.IsActive)
    Public Property IsActive As Boolean
        Get
            Return GetProperty(_IsActiveProperty)
        End Get
        Set
            SetProperty(_IsActiveProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' For any Type other than Application, Parameters and IncludeSystemParameters are read-only,
    ''' whatever the base class would allow. Every other property falls through to the base
    ''' decision.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        If Type <> ExternalApplicationType.Application _
            AndAlso (propertyName.Equals(_ParametersProperty.Name) OrElse propertyName.Equals(_IncludeSystemParametersProperty.Name)) Then
            Return False
        End If

        Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Checks the Title column of the table for a clash, with ExternalApplicationId as the key
        ' column. Priority 5 puts this database check after the rules that use the default
        ' priority.
        ValidationRules.AddRule(AddressOf Validation.CommonRules.NoDuplicatesAllowed, _
                                New Validation.CommonRules.NoDuplicatesAllowedArgs(_TitleProperty, _
                                                                                   "[admin].[ExternalApplication]",
                                                                                   "Title", "ExternalApplicationId", Nothing), 5)
        ' Runs whenever Type is set, so changing the type resets the fields that depend on it.
        ValidationRules.AddRule(AddressOf UpdateFields, _TypeProperty)
        ValidationRules.AddRule(AddressOf CheckWebsite, _PathProperty)
    End Sub

    ''' <summary>
    ''' BypassPropertyChecks is what lets this write Parameters and IncludeSystemParameters after
    ''' CanWriteProperty has locked them. It also keeps these writes from firing rules again. Path
    ''' is cleared for every type, so a path entered under the old type never carries over. The rule
    ''' always returns True and never reports a broken rule.
    ''' </summary>
    Private Shared Function UpdateFields(target As ExternalApplication, e As RuleArgs) As Boolean
        Using target.BypassPropertyChecks
            If target.Type <> ExternalApplicationType.Application Then
                target.IncludeSystemParameters = False
                target.Parameters = String.Empty
            End If

            target.Path = String.Empty
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Only Website entries are checked. Any other type passes with any path, including an empty
    ''' one.
    ''' </summary>
    Private Shared Function CheckWebsite(target As ExternalApplication, e As RuleArgs) As Boolean
        If target.Type = ExternalApplicationType.Website Then
            If Not Regex.IsMatch(target.Path, "^[Hh][Tt][Tt][Pp][Ss]{0,1}:\/\/") Then
                e.Description = "Website path should start with the format http:// or https://"
                ' Warning severity shows the message but, in CSLA, does not make the object
                ' invalid, so a non-URL website path can still be saved.
                e.Severity = RuleSeverity.Warning
                Return False
            End If
        End If

        Return True
    End Function

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Private, so instances come only from the data portal. Turning off IEditableObject stops data
    ''' binding from driving BeginEdit and CancelEdit on this object.
    ''' </summary>
    Private Sub New()
        DisableIEditableObject = True
    End Sub

#End Region

#Region "Factory Methods"

    ''' <summary>
    ''' Loaded through the data portal Fetch, which runs DataPortal_Fetch. Friend, so only callers in
    ''' this assembly can get it.
    ''' </summary>
    Friend Shared Function GetObject(id As Integer) As ExternalApplication
        Return DataPortal.Fetch(Of ExternalApplication)(New SingleCriteria(Of ExternalApplication, Integer)(id))
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' RunLocal keeps creation on the client. The defaults are applied with LoadProperty, so the
    ''' Type rule does not fire and clear Path here.
    ''' </summary>
    <RunLocal()>
    Private Overloads Sub DataPortal_Create()
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_IsActiveProperty, True)
        LoadProperty(_SortOrderProperty, 1)
        LoadProperty(_TypeProperty, ExternalApplicationType.Application)

        MyBase.DataPortal_Create()
    End Sub

    ''' <summary>
    ''' Reads a single row by key. If no row exists, it throws DoesNotExistException instead of
    ''' returning an empty object.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of ExternalApplication, Integer))
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                ' Only the table and column names are formatted into the SQL. The id itself goes
                ' in as a parameter.
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @ExternalApplicationId",
                                                "[admin].[ExternalApplication]",
                                                "ExternalApplicationId")

                cmd.Parameters.AddWithValue("@ExternalApplicationId",
                                            criteria.Value)

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader())
                    If Not dr.Read() Then Throw New DoesNotExistException(GetType(ExternalApplication))
                    LoadProperty(_IdProperty, dr.GetInteger("ExternalApplicationId"))
                    LoadProperty(_IsActiveProperty, dr.GetInteger("IsActive"))
                    LoadProperty(_IncludeSystemParametersProperty, dr.GetBoolean("IncludeSystemParameters"))
                    LoadProperty(_PathProperty, dr.GetString("Path"))
                    LoadProperty(_GroupNameProperty, dr.GetString("GroupName"))
                    LoadProperty(_TitleProperty, dr.GetString("Title"))
                    LoadProperty(_ToolTipProperty, dr.GetString("Tooltip"))
                    LoadProperty(_ParametersProperty, dr.GetString("Parameters"))
                    ' TryCast turns a NULL icon column into Nothing instead of failing the cast.
                    LoadProperty(_IconProperty, TryCast(dr.GetValue("Icon"), Byte()))
                    LoadProperty(_SortOrderProperty, dr.GetInteger("SortOrder"))
                    ' The stored Type value is read back as the enumeration, so it decides which
                    ' properties are writable as soon as the object is loaded.
                    LoadProperty(_TypeProperty, dr.GetEnum(Of ExternalApplicationType)("Type"))
                End Using
            End Using
        End Using
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()
        DoInsertUpdate()
    End Sub

    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
        DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' Both insert and update call the same merge procedure. It either adds the row or changes an
    ''' existing one, based on the id it is given.
    ''' </summary>
    Private Sub DoInsertUpdate()
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[admin].[mergeExternalApplication]"

                Dim param = cmd.Parameters.AddWithValue("@ExternalApplicationId", Id)
                ' InputOutput lets the procedure return the id it actually stored. A new object
                ' sends the value from GetNextId and receives the key that was written.
                param.Direction = ParameterDirection.InputOutput

                cmd.Parameters.AddWithValue("@IsActive", IsActive)
                cmd.Parameters.AddWithValue("@Path", Path)
                cmd.Parameters.AddWithValue("@GroupName", GroupName)
                cmd.Parameters.AddWithValue("@Title", Title)
                cmd.Parameters.AddWithValue("@ToolTip", ToolTip)
                cmd.Parameters.AddWithValue("@Parameters", Parameters)
                ' A missing icon is sent as DBNull. DbType is set explicitly because a DBNull
                ' value gives the command no type to infer, and the column takes binary data.
                cmd.Parameters.AddWithValue("@Icon", IIf(Icon Is Nothing, DBNull.Value, Icon)).DbType = DbType.Binary
                cmd.Parameters.AddWithValue("@IncludeSystemParameters", IncludeSystemParameters)
                cmd.Parameters.AddWithValue("@SortOrder", SortOrder)
                cmd.Parameters.AddWithValue("@Type", Type)

                cmd.ExecuteNonQuery()

                ' Replaces the local id with the stored one before logging, so the log entry and
                ' later fetches use the real key.
                LoadProperty(_IdProperty, Convert.ToInt32(param.Value))
                ' IsNew tells an insert from an amendment for the log. It works because the object
                ' is marked old only after this method returns.
                ApplicationLog.WriteEntry(Id, Me.GetType(), If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Amended))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Deletes by key alone, so the object does not need to be fetched first.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Private Overloads Sub DataPortal_Delete(criteria As SingleCriteria(Of ExternalApplication, Integer))
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' The log entry is written before the delete procedure runs, inside the same
            ' transaction scope.
            Call ApplicationLog.WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[admin].[deleteExternalApplication]"
                cmd.Parameters.AddWithValue("@ExternalApplicationId", criteria.Value)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#Region " Common "

    ''' <summary>
    ''' Implemented as a private member, so the lock interface gets the same key as the public Id
    ''' without adding a second public member.
    ''' </summary>
    Private ReadOnly Property ILockableObject_Id As Integer Implements ILockableObject.Id
        Get
            Return Id
        End Get
    End Property

    ''' <summary>
    ''' Locks show the entry's Title as their description.
    ''' </summary>
    Public ReadOnly Property Description As String Implements ILockableObject.Description
        Get
            Return Title
        End Get
    End Property

#End Region

End Class
End Namespace
