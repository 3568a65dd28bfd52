' An editable, lockable root object for a service area, holding a code, a description and an
' active flag. It loads, saves and deletes itself through stored procedures in the sv schema.
' Looking an area up by code first resolves its AreaId with a scalar query and then fetches by Id.
' Insert and update share DoInsertUpdate, which runs a merge procedure inside a transaction scope.
' That method reads the stored Id and modification time back from output parameters, sets the
' audit fields and writes an application log entry. Codes must be unique in the area table.
Imports Csla
Imports Calvefen.Vision.Platform.Admin.ApplicationLog
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules

Namespace Service
<Serializable()>
Public NotInheritable Class Area
    Inherits CalvefenBusinessBase(Of Area)
    Implements ILockableObject

#Region " Business Methods "

    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property


    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    ''' <summary>
    ''' The code for this area.
    ''' </summary>
    <Required, StringLength(25)>
    Public Property Code As String
        Get
            Return GetProperty(_CodeProperty)
        End Get
        Set(value As String)
            SetProperty(_CodeProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    ''' <summary>
    ''' The description of this area.
    ''' </summary>
    <Required, StringLength(50)>
    Public Property Description As String
        Get
            Return GetProperty(_DescriptionProperty)
        End Get
        Set(value As String)
            SetProperty(_DescriptionProperty, value)
        End Set
    End Property

    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    ''' <summary>
    ''' Is this area active.
    ''' </summary>
    Public Property Active As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
        Set(value As Boolean)
            SetProperty(_ActiveProperty, value)
        End Set
    End Property

#End Region

#Region " ILockableObject Properties "

    ''' <summary>
    ''' These explicit implementations only forward the lock interface's members to the public Id
    ''' and Description.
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

#Region " Over-ridable Methods "

    ''' <summary>
    ''' The override adds nothing and returns the base class's answer unchanged.
    ''' </summary>
    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        Return MyBase.CanWriteProperty(propertyName)
    End Function

#End Region

#Region " Validation Rules "

    ''' <summary>
    ''' Sets up all business and validation rules.
    ''' </summary>
    Protected Overrides Sub AddBusinessRules()

        MyBase.AddBusinessRules()

        ' Code is checked against the Code column of [sv].[Area], with AreaId given as the key
        ' column, so a second area cannot save an existing code.
        ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed,
                                New NoDuplicatesAllowedArgs(_CodeProperty, "[sv].[Area]", "Code", "AreaId"))

    End Sub

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Used to factory a new object.
    ''' </summary>
    Private Sub New()

    End Sub

    ''' <summary>
    ''' Get an existing object by the natural key, the Area Code
    ''' </summary>
    ''' <param name="code">Area Code for the required object.</param>
    ''' <returns></returns>
    Public Shared Function GetObject(ByVal code As String) As Area
        ' Only fixed table and column names are formatted into the SQL text; the caller's code is
        ' bound as @Code. When no row matches, the result has no value and DoesNotExistException
        ' is thrown.
        Dim kResult As Nullable(Of Integer) = Data.ScalarCommand.Execute(Of Integer?)(
            String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "AreaId", "[sv].[Area]", "Code"),
            "@Code", code)
        ' Found codes go through the Id-based fetch, so the full object is loaded by the
        ' [sv].[getArea] path.
        If kResult.HasValue Then Return GetObject(kResult.Value)
        Throw New DoesNotExistException(GetType(Area))
    End Function

    ''' <summary>
    ''' Used to factory a new object.
    ''' </summary>
    Protected Overrides Sub DataPortal_Create()

        ' A new area starts active with a temporary Id from GetNextId; the first save replaces
        ' that Id with the value returned by the merge procedure.
        LoadProperty(_IdProperty, GetNextId)
        LoadProperty(_ActiveProperty, True)

        MyBase.DataPortal_Create()

    End Sub

    ''' <summary>
    ''' Retrieve an existing object.
    ''' </summary>
    ''' <param name="criteria">The required criteria containing the primary key.</param>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Area, Integer))

        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cm = cn.Connection.CreateCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[sv].[getArea]"

                cm.Parameters.AddWithValue("@AreaId", criteria.Value)

                Using dr = New ExtendedSafeDataReader(cm.ExecuteReader)
                    With dr
                        ' An Id with no matching row raises DoesNotExistException instead of
                        ' returning an empty object.
                        If Not .Read Then Throw New DoesNotExistException(GetType(Area))
                        LoadProperty(_IdProperty, .GetInteger("AreaId"))
                        LoadProperty(_CodeProperty, .GetString("Code"))
                        LoadProperty(_DescriptionProperty, .GetString("Description"))
                        LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                        ' The audit values are stored in base-class fields, not registered
                        ' properties.
                        _CreatedBy = .GetString("CreatedBy")
                        _CreationDateTime = .GetDateTime("CreatedOn")
                        _LastModifiedBy = .GetString("LastModifiedBy")
                        _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                    End With
                End Using
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Insert a new object.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Insert()
        ' Both insert and update run DoInsertUpdate inside a TransactionScope, so the merge and
        ' the log write share one ambient transaction.
        DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' Update an existing object.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Protected Overrides Sub DataPortal_Update()
        DoInsertUpdate()
    End Sub

    ''' <summary>
    ''' Self delete this object.
    ''' </summary>
    <Transactional(TransactionalTypes.TransactionScope)>
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Area, Integer))
        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' The delete is logged before the delete procedure runs, and both happen within this
            ' transactional method.
            Call WriteEntry(criteria.Value, Me.GetType(), ApplicationLogAction.Delete)
            Using cm = cn.Connection.CreateCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[sv].[deleteArea]"

                With cm.Parameters
                    .AddWithValue("@AreaId", criteria.Value)
                End With

                cm.ExecuteNonQuery()
            End Using
        End Using
    End Sub

#End Region

#Region " Common Support Methods "

    ''' <summary>
    ''' Add and update code.
    ''' </summary>
    Private Sub DoInsertUpdate()
        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            ' The inactive check applies only to saved areas being set inactive; new areas and
            ' active areas skip it. Its return value is not used here.
            If Not IsNew Then
                If Not Active Then
                    Call InactiveDeleteRule.CanMakeRecordInactive(GetType(Area), Id, True)
                End If
            End If

            Using cm = cn.Connection.CreateCommand
                cm.CommandType = CommandType.StoredProcedure
                cm.CommandText = "[sv].[mergeArea]"

                With cm.Parameters
                    ' @AreaId is sent as InputOutput: the current Id, temporary for a new area,
                    ' goes in, and the stored Id comes back.
                    Dim kpID = .AddWithValue("@AreaId", Id)
                    kpID.Direction = ParameterDirection.InputOutput
                    ' @LastModifiedOn starts as the local time and returns the value the procedure
                    ' stored.
                    Dim kpLastModif = .AddWithValue("@LastModifiedOn", Now)
                    kpLastModif.Direction = ParameterDirection.InputOutput

                    .AddWithValue("@Code", Code)
                    .AddWithValue("@Description", Description)
                    .AddWithValue("@IsActive", Active)

                    .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                    .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")

                    cm.ExecuteNonQuery()

                    ' The output parameters are only readable after ExecuteNonQuery, so the Id and
                    ' timestamp are copied back here.
                    LoadProperty(_IdProperty, CType(kpID.Value, Integer))
                    _LastModifiedDateTime = CType(kpLastModif.Value, DateTime)
                    _LastModifiedBy = Principal.CurrentPrincipal.UserName

                    ' IsNew is still True at this point during an insert, because CSLA marks the
                    ' object old only after DataPortal_Insert returns. The creation fields
                    ' therefore copy the first save's values.
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If
                    ' The log action is chosen from the same IsNew state, giving Add on insert and
                    ' Update otherwise.
                    Call WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Add, ApplicationLogAction.Update))
                End With
            End Using
        End Using
    End Sub

#End Region

End Class
End Namespace
