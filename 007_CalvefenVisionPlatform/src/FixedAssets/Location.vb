' Editable Location record in [fa].[Location], with its code, description and active flag held as
' CSLA managed properties. New objects get an id from GetNextId and start active. Fetch loads one
' row by LocationId together with its audit fields. Insert and update share DoInsertUpdate, which
' calls [fa].[mergeLocation] inside a transaction and reads back the stored id and timestamp;
' delete calls [fa].[deleteLocation]. Code must be present, at most 25 characters long and unique
' in the table.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Cache
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Security


Namespace FixedAssets
''' <summary>
''' Location.
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public NotInheritable Class Location
    Inherits CalvefenBusinessBase(Of Location)
    Implements ILockableObject

    ''' <summary>
    ''' Registered through lambdas so that GetProperty, SetProperty and LoadProperty can address
    ''' these values. The data access code uses LoadProperty, not the public setters.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
    Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

#Region " Business Properties and Methods "

    ''' <summary>
    ''' Read-only to callers. It is set only by DataPortal_Create, DataPortal_Fetch and the value
    ''' that the merge procedure returns.
    ''' </summary>
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Required and limited to 25 characters. Uniqueness is checked separately in AddBusinessRules.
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
    ''' New objects start with True. Saving an existing object with False first runs the inactive
    ''' check in DoInsertUpdate.
    ''' </summary>
    Public Property Active() As Boolean
        Get
            Return GetProperty(_ActiveProperty)
        End Get
        Set(ByVal value As Boolean)
            SetProperty(_ActiveProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defines the value that represents this entity in relation to the screen lock system
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property LockDescription() As String Implements ILockableObject.Description
        Get
            ' Reachable only through ILockableObject, which sees the current Description.
            Return Me.Description
        End Get
    End Property

    Private ReadOnly Property LockIdentifier() As Integer Implements ILockableObject.Id
        Get
            ' The lock identifier is the record's own Id, so an unsaved object reports the id it
            ' got from GetNextId.
            Return Me.Id
        End Get
    End Property

    Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

        Return MyBase.CanWriteProperty(propertyName)

    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()

        ' Rejects a Code already held in the Code column of [fa].[Location]; LocationId is passed
        ' as the key column, and the rule is added at priority 0.
        ValidationRules.AddRule(AddressOf CommonRules.NoDuplicatesAllowed, New CommonRules.NoDuplicatesAllowedArgs(_CodeProperty, "[fa].[Location]", "Code", "LocationId", Nothing), 0)

    End Sub

#End Region

#Region " Factory Methods "

    Private Sub New()
        'Use Factory methods.
    End Sub

    ''' <summary>
    '''  Loads a Location by code
    ''' </summary>
    ''' <param name="code">The code parameter passed to the DataPortal.</param>
    ''' <remarks>This is used in system initialisation.</remarks>
    Public Shared Function GetObject(ByVal code As String) As Location

        ' The result is nullable so that a code with no row can be told apart from a found id.
        Dim Id As Integer? = Data.ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}" & vbCrLf & _
                                                "                                                    WHERE {2} = @Code", "LocationId", "[fa].[Location]", "Code"), "@Code", code)

        If (Id.HasValue) Then
            ' The object is then loaded by id through the shared GetObject.
            Return CalvefenGeneralBusinessBase(Of Location).GetObject(Id.Value)
        Else
            ' An unknown code raises DoesNotExistException instead of returning Nothing.
            Throw New Exception.DoesNotExistException(GetType(Location))
        End If

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    '''  Initializes a New <see cref="Location" /> object.
    ''' </summary>
    ''' <remarks>Called by the Framework when the Maintenance form is displayed in add mode.</remarks>
    Protected Overrides Sub DataPortal_Create()

        ' The id is assigned before the base create runs. Active defaults to True, so a new
        ' Location is active unless the user clears it.
        LoadProperty(_IdProperty, GetNextId())
        LoadProperty(_ActiveProperty, True)
        MyBase.DataPortal_Create()

    End Sub

    ''' <summary>
    ''' Loads a <see cref="Location" /> object from the database, based on given criteria.
    ''' </summary>
    ''' <param name="criteria">The Location criteria.</param>
    ''' <remarks></remarks>
    Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of Location, Integer))

        Using coreManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd As SqlClient.SqlCommand = coreManager.Connection.CreateCommand
                cmd.CommandType = CommandType.Text
                cmd.CommandText = String.Format("SELECT * " & vbCrLf & _
                                                "                             FROM {0} " & vbCrLf & _
                                                "                             WHERE {1} = @Id", _
                                                "[fa].[Location]", _
                                                "LocationId")

                cmd.Parameters.AddWithValue("@Id", criteria.Value)

                Using Dr As New Data.ExtendedSafeDataReader(cmd.ExecuteReader())

                    ' Only the first row is read. If no row matches, DoesNotExistException is
                    ' raised.
                    If Dr.Read() Then

                        LoadProperty(_IdProperty, Dr.GetInteger("LocationId"))
                        LoadProperty(_CodeProperty, Dr.GetString("Code"))
                        LoadProperty(_DescriptionProperty, Dr.GetString("Description"))
                        LoadProperty(_ActiveProperty, Dr.GetBoolean("IsActive"))

                        ' The audit values go into base-class fields, not managed properties.
                        Me._CreatedBy = Dr.GetString("CreatedBy")
                        Me._CreationDateTime = Dr.GetDateTime("CreatedOn")
                        Me._LastModifiedBy = Dr.GetString("LastModifiedBy")
                        Me._LastModifiedDateTime = Dr.GetDateTime("LastModifiedOn")

                    Else
                        Throw New Exception.DoesNotExistException(GetType(Location))
                    End If

                End Using

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Inserts a new <see cref="Location" /> object in the database.
    ''' </summary>
    ''' <remarks></remarks>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Insert()

        ' Insert and update share DoInsertUpdate, and both run inside a TransactionScope. Within
        ' that method, IsNew only selects the audit and log values.
        Me.DoInsertUpdate()

    End Sub

    ''' <summary>
    ''' Updates in the database all changes made to the <see cref="Location" /> object.
    ''' </summary>
    ''' <remarks></remarks>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Protected Overrides Sub DataPortal_Update()

        Me.DoInsertUpdate()

    End Sub

    ''' <summary>
    ''' Self deletes the <see cref="Location" /> object from database.
    ''' </summary>
    ''' <param name="criteria">The delete criteria.</param>
    ''' <remarks></remarks>
    <Transactional(TransactionalTypes.TransactionScope)> _
    Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of Location, Integer))

        Using coreManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            ' The delete is logged before the command runs, inside the same transaction scope.
            ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Core.Enumerations.ApplicationLogAction.Delete)

            Using cmd As SqlClient.SqlCommand = coreManager.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[fa].[deleteLocation]"

                With cmd.Parameters
                    .AddWithValue("@LocationId", criteria.Value)
                End With

                cmd.ExecuteNonQuery()

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Inserts or updates the <see cref="Location" /> object.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DoInsertUpdate()

        Using coreManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            ' The test uses the current Active value, so the check runs on every save of an
            ' existing inactive Location, not only when it is switched off. Because the check
            ' comes before the merge, anything it throws stops the save with the row unchanged.
            If Not Me.IsNew AndAlso Not Me.Active Then
                ' object was just set to not be active
                InactiveDeleteRule.CanMakeRecordInactive(GetType(Location), Me.Id, True)
            End If

            Using cmd As SqlClient.SqlCommand = coreManager.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[fa].[mergeLocation]"

                ' Sent as InputOutput so that the procedure can return the stored id. For a new
                ' object, the value sent is the one from GetNextId.
                Dim updateIdParam = cmd.Parameters.AddWithValue("@LocationId", Me.Id)
                updateIdParam.Direction = ParameterDirection.InputOutput

                ' Also InputOutput. The local Now is sent, and the value the procedure writes back
                ' becomes LastModifiedDateTime.
                Dim LastModifiedParam = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                LastModifiedParam.Direction = ParameterDirection.InputOutput

                With cmd.Parameters
                    .AddWithValue("@Code", Me.Code)
                    .AddWithValue("@Description", Me.Description)
                    .AddWithValue("@IsActive", Me.Active)
                    .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal().UserName)
                    .AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                End With

                cmd.ExecuteNonQuery()

                ' After ExecuteNonQuery, the output values replace the ones that were sent. The
                ' DirectCasts expect the procedure to return non-null values of these types.
                LoadProperty(_IdProperty, DirectCast(updateIdParam.Value, Integer))
                Me._LastModifiedDateTime = DirectCast(LastModifiedParam.Value, DateTime)
                Me._LastModifiedBy = Principal.CurrentPrincipal().UserName

                ' During an insert, IsNew is still True at this point, so a new object takes its
                ' creation time and user from the values just written back.
                If Me.IsNew Then
                    _CreationDateTime = _LastModifiedDateTime
                    _CreatedBy = _LastModifiedBy
                End If

                ' The same IsNew test chooses Create or Modify for the log entry. The entry is
                ' written only after the final id is known.
                ApplicationLog.WriteEntry(Me.Id, Me.GetType, "FixedAssetLocation", If(Me.IsNew, Core.Enumerations.ApplicationLogAction.Create, Core.Enumerations.ApplicationLogAction.Modify))
            End Using

        End Using

    End Sub

#End Region

End Class
End Namespace
