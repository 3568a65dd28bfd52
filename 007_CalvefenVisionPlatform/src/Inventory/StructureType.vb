' Defines the structure type records stored in [ic].[StructureType] in three forms: a read-only
' info list, a cached lookup item and list, and an editable StructureType. Both lists fill
' themselves in DataPortal_Fetch, which builds a SELECT, can limit rows to those modified on or
' after a given time, and turns each reader row into a child through that child type's GetObject.
' StructureType loads one row by id and saves through the [ic].[mergeStructureType] procedure,
' which hands back the stored id and modification time. It deletes through
' [ic].[deleteStructureType] and writes application log entries around both operations. Its Mask
' becomes read-only once any [ic].[Structure] row refers to the type.
Option Explicit On
Option Strict On

Imports Csla
Imports Csla.Security
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports System.Linq.Expressions

Namespace Inventory
''' <summary>
''' Read-only collection of StructureTypeInfo children; the private constructor means instances come
''' only from the data portal.
''' </summary>
<Serializable()> _
Public NotInheritable Class StructureTypeInfoList
    Inherits CalvefenReadOnlyListBase(Of StructureTypeInfoList, StructureTypeInfo)

#Region " Business Methods "

    Private Sub New()
    End Sub
#End Region


#Region "Data Access"

    ''' <summary>
    ''' Delegates with a null date, so no WHERE clause is added and every row in the table is
    ''' loaded.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of StructureTypeInfoList, Nullable(Of DateTime))(Nothing))
    End Sub

    ''' <summary>
    ''' The list is unlocked and change notifications are turned off while rows are added, then both
    ''' are restored once the reader and connection are closed.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of StructureTypeInfoList, Nullable(Of DateTime)))
        IsReadOnly = False
        RaiseListChangedEvents = False

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                ' Produces "SELECT StructureTypeId,Code,Description,IsActive FROM
                ' [ic].[StructureType] ", whose trailing space lets the optional WHERE clause be
                ' appended directly.
                cmd.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4} ", "StructureTypeId", _
                                                                                    "Code", _
                                                                                    "Description", _
                                                                                    "IsActive", _
                                                                                    "[ic].[StructureType]")
                ' Only a supplied date adds the filter; the comparison is inclusive, so a row
                ' whose LastModifiedOn equals the value is returned, and the value is bound as a
                ' parameter rather than placed in the SQL text.
                If criteria.Value.HasValue Then
                    cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                ' Each row read becomes one child built from the reader at its current position;
                ' the wrapped reader is disposed before the command and connection.
                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While dr.Read
                        Add(StructureTypeInfo.GetObject(dr))
                    Loop
                End Using
            End Using
        End Using

        ' Locking the list again after filling means callers cannot add or remove items.
        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region


End Class

''' <summary>
''' Lookup item holding the id, code, description and active flag of one row; it carries no Mask.
''' </summary>
<Serializable()> _
Public NotInheritable Class StructureTypeLookupInfo
    Inherits CalvefenReadOnlyBase(Of StructureTypeLookupInfo)


#Region " Business Properties and Methods "

    ''' <summary>
    ''' Backing fields are assigned only in Child_Fetch; the class exposes getters alone.
    ''' </summary>
    Private _Id As Int32
    Private _code As String
    Private _description As String
    Private _isActive As Boolean

    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Public ReadOnly Property Code() As String
        Get
            Return _code
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return _description
        End Get
    End Property

    Public ReadOnly Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
    End Property

#End Region

#Region " Business Methods "

    Private Sub New()
    End Sub

    ''' <summary>
    ''' FetchChild runs Child_Fetch with this same reader, so the caller must already have advanced
    ''' it to a row with Read.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As StructureTypeLookupInfo
        Return DataPortal.FetchChild(Of StructureTypeLookupInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' The column names must match the SELECT in StructureTypeLookupInfoList's fetch; a column left
    ''' out of that query would fail here.
    ''' </summary>
    Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
        With dr
            _Id = .GetInteger("StructureTypeId")
            _code = .GetString("Code")
            _description = .GetString("Description")
            _isActive = .GetBoolean("IsActive")
        End With
    End Sub

#End Region

End Class

<Serializable()> _
Public NotInheritable Class StructureTypeLookupInfoList
    Inherits CalvefenReadOnlyListBase(Of StructureTypeLookupInfoList, StructureTypeLookupInfo)

#Region " Cache Properties "

    ''' <summary>
    ''' Created in the constructor under the name "StructureType" and handed to the base class
    ''' through the CacheProperities override.
    ''' </summary>
    Private _cacheProperties As Cache.CacheRepository
    Friend Overrides ReadOnly Property CacheProperities() As Cache.CacheRepository
        Get
            Return _cacheProperties
        End Get
    End Property

#End Region

#Region " Business Methods "

    Private Sub New()
        _cacheProperties = New Cache.CacheRepository("StructureType", Nothing)
    End Sub
#End Region

#Region "Data Access"

    Private Overloads Sub DataPortal_Fetch()
        DataPortal_Fetch(New SingleCriteria(Of StructureTypeLookupInfoList, Nullable(Of DateTime))(Nothing))
    End Sub

    ''' <summary>
    ''' Same query and date filter as StructureTypeInfoList's fetch, but each row becomes a
    ''' StructureTypeLookupInfo.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of StructureTypeLookupInfoList, Nullable(Of DateTime)))
        IsReadOnly = False
        RaiseListChangedEvents = False

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT {0},{1},{2},{3} FROM {4} ", "StructureTypeId", _
                                                                                    "Code", _
                                                                                    "Description", _
                                                                                    "IsActive", _
                                                                                    "[ic].[StructureType]")
                If criteria.Value.HasValue Then
                    cmd.CommandText &= String.Format(" WHERE {0} >= @LastRetrievalDate", "LastModifiedOn")
                    cmd.Parameters.AddWithValue("@LastRetrievalDate", criteria.Value)
                End If

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    Do While dr.Read
                        Add(StructureTypeLookupInfo.GetObject(dr))
                    Loop
                End Using
            End Using
        End Using

        IsReadOnly = True
        RaiseListChangedEvents = True
    End Sub

#End Region


End Class

''' <summary>
''' Editable structure type exposed through the standard property registration, with ILockableObject
''' mapped onto its Id and Description.
''' </summary>
<Serializable()> _
Public NotInheritable Class StructureType
    Inherits CalvefenBusinessBase(Of StructureType)
    Implements ILockableObject


#Region " Business Properties and Methods "
    ''' <summary>
    ''' Publicly read-only; it is set only through LoadProperty during create, fetch and after a
    ''' save.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Int32
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    ''' <summary>
    ''' Beyond these attributes, AddBusinessRules also checks Code for duplicates in the table.
    ''' </summary>
    <Validation.Required()> _
    <Validation.StringLength(25)> _
    Public Property Code() As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_CodeProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    <Validation.Required()> _
    <Validation.StringLength(50)> _
    Public Property Description() As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_DescriptionProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' Required and at most 10 characters; IsValidMask limits the characters, and CanWriteProperty
    ''' blocks edits once the type is in use.
    ''' </summary>
    Private Shared ReadOnly _MaskProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mask)
    <Validation.Required()> _
    <Validation.StringLength(10)> _
    Public Property Mask() As String
        Get
            Return GetProperty(_MaskProperty)
        End Get
        Set(ByVal Value As String)
            SetProperty(_MaskProperty, Value)
        End Set
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
        Set(ByVal Value As Boolean)
            SetProperty(_ActiveProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' For Mask, each call queries [ic].[Structure] for any row carrying this Id; a match returns
    ''' False, so the mask cannot change under existing structures. Every other property falls back
    ''' to the base rules.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        If propertyName.Equals(_MaskProperty.Name) Then
            Return Not ScalarCommand.RecordExists(String.Format("SELECT TOP 1 {1} FROM {0} WHERE {1} = @StructureTypeId", "[ic].[Structure]", _
                                            "StructureTypeId"), _
                                            "@StructureTypeId", Me.Id)
        Else
            Return MyBase.CanWriteProperty(propertyName)
        End If
    End Function
#End Region

#Region "Validation Rules"

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' The numbers are rule priorities, so the mask character check (1) is ordered ahead of the
        ' duplicate code check (5).
        ValidationRules.AddRule(Of StructureType)(AddressOf IsValidMask, _MaskProperty, 1)
        ' Checks Code against the Code column of [ic].[StructureType], with StructureTypeId named
        ' as the key column.
        ValidationRules.AddRule(Of Object, NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed, _
                                                                    New NoDuplicatesAllowedArgs(_CodeProperty, _
                                                                                                "[ic].[StructureType]", _
                                                                                                "Code", _
                                                                                                "StructureTypeId", _
                                                                                                Nothing), 5)

    End Sub

    ''' <summary>
    ''' Strips every allowed character and fails if anything is left. For example, "##-AA" leaves
    ''' "-" (length 1) and fails, while "A0#" leaves "" and passes. An empty mask passes here and is
    ''' left to the Required rule.
    ''' </summary>
    Private Shared Function IsValidMask(target As StructureType, e As Csla.Validation.RuleArgs) As Boolean
        If target.Mask.Replace("A", "").Replace("#", "").Replace("0", "").Length > 0 Then
            e.Description = "The mask can only have characters consisting of #, 0, and A"
            Return False
        End If

        Return True
    End Function
#End Region

#Region " Business Methods "

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The id comes from GetNextId before the base create runs, and new records start out active.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()
        Me.LoadProperty(_IdProperty, GetNextId())
        Me.LoadProperty(_ActiveProperty, True)

        'Call the base class 
        MyBase.DataPortal_Create()
    End Sub

#End Region

#Region " Data Access "
    ''' <summary>
    ''' Loads exactly one row by id. SELECT * must return every column read below, and when no row
    ''' matches, DoesNotExistException is thrown instead of returning an empty object.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of StructureType, Int32))
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @StructureTypeId", "[ic].[StructureType]", "StructureTypeId")
                cmd.Parameters.AddWithValue("@StructureTypeId", criteria.Value)

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    If dr.Read Then
                        With dr
                            LoadProperty(_IdProperty, .GetInteger("StructureTypeId"))
                            LoadProperty(_CodeProperty, .GetString("Code"))
                            LoadProperty(_DescriptionProperty, .GetString("Description"))
                            LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            LoadProperty(_MaskProperty, .GetString("Mask"))

                            ' Audit values go straight into the base class fields instead of
                            ' registered properties.
                            _CreatedBy = .GetString("CreatedBy")
                            _CreationDateTime = .GetDateTime("CreatedOn")
                            _LastModifiedBy = .GetString("LastModifiedBy")
                            _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                        End With

                    Else
                        Throw New DoesNotExistException(GetType(StructureType))

                    End If
                End Using
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Insert and update share DoInsertUpdate and run inside a TransactionScope, because the merge
    ''' procedure handles both cases.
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
    ''' The log entry is written with the criteria id before the delete procedure executes.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of StructureType, Int32))

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            'Perform the application log (before)
            Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Enumerations.ApplicationLogAction.Delete)

            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[deleteStructureType]"
                cmd.Parameters.AddWithValue("@StructureTypeId", criteria.Value)

                cmd.ExecuteNonQuery()
            End Using

        End Using
    End Sub

    ''' <summary>
    ''' Sends the current values to the merge procedure and then copies the returned id and
    ''' timestamp back into the object.
    ''' </summary>
    Private Sub DoInsertUpdate()

        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            'Establish an inactive check
            If Not Me.IsNew AndAlso Not Me.Active Then Validation.InactiveDeleteRule.CanMakeRecordInactive(GetType(StructureType), Me.Id, True)

            Using cmd = ctx.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[mergeStructureType]"

                ' InputOutput lets the procedure return the id it actually stored, which is
                ' reloaded after execution.
                Dim idParameter = cmd.Parameters.AddWithValue("@StructureTypeId", Me.Id)
                idParameter.Direction = ParameterDirection.InputOutput
                ' The local time sent here is replaced by whatever the procedure returns in the
                ' same parameter.
                Dim lastModifiedOnParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                lastModifiedOnParameter.Direction = ParameterDirection.InputOutput

                With cmd.Parameters
                    .AddWithValue("@Code", Me.Code)
                    .AddWithValue("@Description", Me.Description)
                    .AddWithValue("@IsActive", Me.Active)
                    .AddWithValue("@Mask", Me.Mask)

                    .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal().UserName)
                    .AddWithValue("@ApplicationKey", "Vision453609U")
                End With

                cmd.ExecuteNonQuery()

                ' The returned values are converted and stored, so the object reflects the
                ' database row and not the values it sent.
                Me.LoadProperty(_IdProperty, CType(idParameter.Value, Int32))
                _LastModifiedDateTime = CType(lastModifiedOnParameter.Value, DateTime)
                _LastModifiedBy = Security.Principal.CurrentPrincipal().UserName

                ' Nothing in this method changes IsNew, so a first save copies the modification
                ' stamps into the creation stamps.
                If (Me.IsNew) Then
                    _CreationDateTime = _LastModifiedDateTime
                    _CreatedBy = _LastModifiedBy
                End If

                'Perform the application log (after)
                Admin.ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, Enumerations.ApplicationLogAction.Save, Enumerations.ApplicationLogAction.Update))
            End Using

        End Using

    End Sub
#End Region

#Region " ILockableObject "
    ''' <summary>
    ''' Explicit private implementations expose the interface members without adding public ones,
    ''' and they simply forward to Description and Id.
    ''' </summary>
    Private ReadOnly Property ILockableObjectDescription() As String Implements ILockableObject.Description
        Get
            Return Me.Description
        End Get
    End Property

    Private ReadOnly Property ILockableObjectId() As Integer Implements ILockableObject.Id
        Get
            Return Me.Id
        End Get
    End Property
#End Region

End Class
End Namespace
