' Editable asset type record stored in [fa].[AssetType], with a required unique code, a
' description and an active flag. New instances take their key from GetNextId and start out
' active. Both insert and update go through DoInsertUpdate, which calls the [fa].[mergeAssetType]
' procedure and reads back the key and modification time it returns. Loading by key reads the row
' with a text query and fills the audit fields kept by the base class; loading by code first looks
' up the key and then loads by key. Deletes write an application log entry and then run
' [fa].[deleteAssetType], and every write runs inside a transaction scope.
Imports Csla
Imports Calvefen.Vision.Platform.Admin.ApplicationLog
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports System.Data.SqlClient

Namespace FixedAssets

    <Serializable()> _
    Public NotInheritable Class AssetType
        Inherits CalvefenBusinessBase(Of AssetType)
        Implements ILockableObject

#Region " Business Methods "

#Region " Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        <Required(), StringLength(25)> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        <Required(), StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Maps to the IsActive column. New objects start with True, and saving an existing record
        ''' as False is checked in DoInsertUpdate before the merge runs.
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

        ''' <summary>
        ''' The explicit ILockableObject members are private, so callers reach them only through the
        ''' interface; both forward to the public properties.
        ''' </summary>
        Private ReadOnly Property ILockableObject_Description() As String Implements ILockableObject.Description
            Get
                Return Me.Description
            End Get
        End Property

        Private ReadOnly Property ILockableObject_Id() As Integer Implements ILockableObject.Id
            Get
                Return Me.Id
            End Get
        End Property

#End Region

#Region " Validation Rules "

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

        Protected Overrides Sub AddBusinessRules()
            ' Base rules are added first, then the duplicate check, which receives the code
            ' property, the table, the column it compares and the key column.
            MyBase.AddBusinessRules()

            ' Do not allow multiple records with the same code
            ValidationRules.AddRule(Of NoDuplicatesAllowedArgs)(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_CodeProperty, "[fa].[AssetType]", "Code", "AssetTypeId"))
        End Sub

#End Region

#Region " Authorization Rules "



#End Region

#Region " Factory Methods "

        Private Sub New()
            'Require use of factory methods
        End Sub

        ''' <summary>
        ''' Gets "this" object.
        ''' </summary>
        Public Overloads Shared Function GetObject(ByVal code As String) As AssetType
            ' Only fixed table and column names are formatted into the text; the code itself
            ' travels as the @Code parameter. An Integer? result lets a missing row come back as
            ' no value instead of zero.
            Dim foundId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "AssetTypeId", "[fa].[AssetType]", "Code"), "@Code", code)
            If foundId.HasValue Then
                Return GetObject(foundId.Value)
            Else
                ' Unlike AssetTypeDetailInfo, an unknown code raises an error here instead of
                ' returning an empty object.
                Throw New DoesNotExistException(GetType(AssetType))
            End If
        End Function

        ''' <summary>
        ''' Creates a new object of AssetType
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            ' default the ID
            LoadProperty(_IdProperty, GetNextId())
            ' New asset types default to active. The key loaded just above is provisional, because
            ' DoInsertUpdate loads whatever key the merge procedure hands back.
            LoadProperty(_ActiveProperty, True)

            MyBase.DataPortal_Create()
        End Sub


#End Region

#Region " Data Access & Factory Methods "

        Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AssetType, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command = cm.Connection.CreateCommand
                    command.CommandType = CommandType.Text
                    command.CommandText = String.Format("SELECT * 
                             FROM {0} 
                             WHERE {1} = @Id", "[fa].[AssetType]", "AssetTypeId")
                    command.Parameters.AddWithValue("@Id", criteria.Value)

                    Using dr = New ExtendedSafeDataReader(command.ExecuteReader)
                        With dr
                            ' A missing row throws, so a fetched AssetType always matches a stored
                            ' record. The four audit columns go straight into base class fields,
                            ' not into registered properties.
                            If .Read Then
                                LoadProperty(_IdProperty, .GetInteger("AssetTypeId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            Else
                                Throw New DoesNotExistException(GetType(AssetType))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate. The attribute wraps each call in a
        ''' TransactionScope, so an exception from any step, including the inactive check, leaves
        ''' the scope uncompleted.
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
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of AssetType, Integer))
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' The log entry is written before the procedure runs. It uses the key from the
                ' criteria because no properties are loaded for a delete.
                WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[deleteAssetType]"
                    With cmd
                        .Parameters.AddWithValue("@AssetTypeId", criteria.Value)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate()

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' Only an existing record being saved as inactive is checked; new records, and any
                ' save that leaves Active True, skip the check.
                If Not IsNew AndAlso Not Me.Active Then
                    ' This asset type is being made inactive
                    ' Checks if it can be made inactive and if not throws error
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(AssetType), Me.Id, True)
                End If

                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[mergeAssetType]"
                    With cmd
                        ' InputOutput lets the procedure receive the current key and return the
                        ' one it used. For example, a provisional key from GetNextId goes in and
                        ' the stored key comes out.
                        Dim paramId As SqlParameter = .Parameters.AddWithValue("@AssetTypeId", Me.Id)
                        paramId.Direction = ParameterDirection.InputOutput
                        ' The local Now is sent, but the procedure can replace it, and the object
                        ' keeps the returned value.
                        Dim paramModifiedOn As SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", Now)
                        paramModifiedOn.Direction = ParameterDirection.InputOutput
                        With .Parameters
                            .AddWithValue("@Code", Me.Code)
                            .AddWithValue("@Description", Me.Description)
                            .AddWithValue("@IsActive", Me.Active)
                            .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                            .AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")
                        End With
                        .ExecuteNonQuery()

                        ' After the call, the key and modification time come from the output
                        ' values, and the modifier is set to the same user that was sent as
                        ' @LastModifiedBy.
                        LoadProperty(_IdProperty, CInt(paramId.Value))
                        _LastModifiedDateTime = CDate(paramModifiedOn.Value)
                        _LastModifiedBy = Principal.CurrentPrincipal.UserName
                        ' Nothing in this method clears IsNew. On an insert, the creation fields
                        ' therefore copy the modification values just read, and the log action
                        ' below is Create.
                        If IsNew Then
                            _CreationDateTime = _LastModifiedDateTime
                            _CreatedBy = Me._LastModifiedBy
                        End If
                        WriteEntry(Me.Id, Me.GetType, If(IsNew, ApplicationLogAction.Create, ApplicationLogAction.Update))
                    End With
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
