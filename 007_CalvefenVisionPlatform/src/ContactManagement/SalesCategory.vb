' Editable CSLA business object for one row of [crm].[SalesCategory], with a Code, a Description,
' an Active flag and audit fields kept in CalvefenBusinessBase. A new object gets its Id from
' GetNextId and starts active. An existing one is loaded by id through [crm].[getSalesCategory],
' or by code through GetObject, which first looks up the id with a scalar query. Insert and update
' both go through DoInsertUpdate, which calls [crm].[mergeSalesCategory] and copies back the id
' and modification time the procedure returns; delete calls [crm].[deleteSalesCategory]. All three
' run inside a TransactionScope and write an ApplicationLog entry.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Exception
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Namespace ContactManagement

    ''' <summary>
    ''' Sealed, with a private constructor, so instances come only from the data portal and the
    ''' shared GetObject.
    ''' </summary>
    <Serializable()> Public NotInheritable Class SalesCategory
        Inherits CalvefenBusinessBase(Of SalesCategory)
        Implements ILockableObject

#Region " Properties "

        ''' <summary>
        ''' Read-only to callers. It is set by LoadProperty in create, in fetch, and after the merge
        ''' procedure returns.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Required and at most 25 characters. AddBusinessRules also rejects a code that already
        ''' exists in the table.
        ''' </summary>
        <Required(), StringLength(25)> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_CodeProperty, Value)
            End Set
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        ''' <summary>
        ''' Required and at most 50 characters. It is also exposed as the ILockableObject
        ''' description.
        ''' </summary>
        <Required(), StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal Value As String)
                SetProperty(_DescriptionProperty, Value)
            End Set
        End Property
        ' <summary> Strongly typed member variable for property. </summary>
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        ''' <summary>
        ''' Set to True for new objects. Clearing it on an already saved object brings
        ''' InactiveDeleteRule into the save.
        ''' </summary>
        Public Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ActiveProperty, value)
            End Set
        End Property
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

#End Region

#Region " Interface Properties "

        ''' <summary>
        ''' The interface members forward to Id and Description, so the lock sees the same values
        ''' the object shows.
        ''' </summary>
        ReadOnly Property ILockableObjectId() As Integer Implements ILockableObject.Id
            Get
                Return Id
            End Get
        End Property

        ReadOnly Property ILockableObjectDescription() As String Implements ILockableObject.Description
            Get
                Return Description
            End Get
        End Property

#End Region

#Region " Permission Overrides "
        Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function
#End Region

#Region " Validation Rules "

        ''' <summary>
        ''' Base rules run first, then the duplicate check of Code against the Code column of
        ''' [crm].[SalesCategory], with SalesCategoryId named as the key column.
        ''' </summary>
        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()
            ValidationRules.AddRule(AddressOf NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_CodeProperty, "[crm].[SalesCategory]", "Code", "SalesCategoryId", Nothing))
        End Sub

#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

#Region " GetObject "

        ''' <summary>
        ''' Looks up the id for an exact Code match, passed as a parameter, then hands that id to
        ''' the base loader. When no row matches, the nullable result is empty and
        ''' DoesNotExistException is thrown rather than returning Nothing.
        ''' </summary>
        Public Shared Function GetObject(ByVal code As String) As SalesCategory
            Dim salesCategoryId As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1} WHERE {2} = @Code", "SalesCategoryId", "[crm].[SalesCategory]", "Code"), "@Code", code)
            If salesCategoryId.HasValue Then
                Return CalvefenGeneralBusinessBase(Of SalesCategory).GetObject(salesCategoryId.Value)
            Else
                Throw New DoesNotExistException(GetType(SalesCategory))
            End If
        End Function

#End Region

#End Region

#Region " Data Access "

#Region " Data Access - Create "

        ''' <summary>
        ''' Id and Active are loaded before the base create runs. LoadProperty sets them directly
        ''' instead of going through the property setters.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ActiveProperty, True)
            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region " Data Access - Fetch "

        ''' <summary>
        ''' Loads by id through the stored procedure, using only the first row; an empty result
        ''' throws DoesNotExistException. The audit values go straight into the base class fields.
        ''' </summary>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of SalesCategory, Integer))
            Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[getSalesCategory]"
                    cmd.Parameters.AddWithValue("@SalesCategoryId", criteria.Value)
                    Using edr As ExtendedSafeDataReader = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        If edr.Read = False Then
                            Throw New DoesNotExistException(GetType(SalesCategory))
                        Else
                            LoadProperty(_IdProperty, edr.GetInteger("SalesCategoryId"))
                            LoadProperty(_CodeProperty, edr.GetString("Code"))
                            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
                            LoadProperty(_ActiveProperty, edr.GetBoolean("IsActive"))
                            _CreatedBy = edr.GetString("CreatedBy")
                            _CreationDateTime = edr.GetDateTime("CreatedOn")
                            _LastModifiedBy = edr.GetString("LastModifiedBy")
                            _LastModifiedDateTime = edr.GetDateTime("LastModifiedOn")
                        End If
                    End Using
                End Using

            End Using
        End Sub

#End Region

#Region " Data Access - Insert "

        ''' <summary>
        ''' The Transactional attribute makes the data portal run the merge inside a
        ''' TransactionScope, the same as update and delete.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            DoInsertUpdate()
        End Sub

#End Region

#Region " Data Access - Update "

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

#End Region

#Region " Data Access - Delete "

        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Overloads Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of SalesCategory, Integer))
            Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)
                Using cmd As SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[deleteSalesCategory]"
                    cmd.Parameters.AddWithValue("@SalesCategoryId", criteria.Value)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

#End Region

#Region " Data Access Helper - DoInsertUpdate "

        ''' <summary>
        ''' Shared by insert and update: the merge procedure handles both cases. IsNew still
        ''' reflects the state before the save, so it decides the audit fields and the log action
        ''' below.
        ''' </summary>
        Private Sub DoInsertUpdate()
            Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' Only an existing record being switched off is checked; a record created inactive
                ' skips InactiveDeleteRule. The check runs before any command is built, so an
                ' exception from it stops the save.
                If IsNew = False AndAlso Active = False Then
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(SalesCategory), Id, True)
                End If
                Using cmd As SqlCommand = cm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[crm].[mergeSalesCategory]"
                    ' InputOutput: the current Id goes in, and the procedure's value comes back to
                    ' replace Id after execution.
                    Dim result As SqlParameter = cmd.Parameters.AddWithValue("@" & "SalesCategoryId", Id)
                    result.Direction = ParameterDirection.InputOutput

                    ' The local time sent here is replaced by the value the procedure returns, so
                    ' the object keeps the database's modification time.
                    Dim modifiedDate As SqlParameter = cmd.Parameters.AddWithValue("@LastModifiedOn", Now)
                    modifiedDate.Direction = ParameterDirection.InputOutput

                    cmd.Parameters.AddWithValue("@Code", Code)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@IsActive", Active)
                    cmd.Parameters.AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal.UserName)
                    cmd.Parameters.AddWithValue("@ApplicationKey", "<APPLICATION_KEY>")

                    cmd.ExecuteNonQuery()

                    ' The output values are read only after ExecuteNonQuery; before that they
                    ' still hold the inputs.
                    LoadProperty(_IdProperty, CInt(result.Value))
                    _LastModifiedDateTime = CDate(modifiedDate.Value)
                    _LastModifiedBy = Security.Principal.CurrentPrincipal.UserName
                    ' On insert, the creation time and user copy the modification values, because
                    ' the merge returns only one timestamp.
                    If IsNew Then
                        _CreationDateTime = _LastModifiedDateTime
                        _CreatedBy = _LastModifiedBy
                    End If
                    ' Logs Insert or Update depending on IsNew, using the Id returned by the
                    ' procedure.
                    ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, ApplicationLogAction.Insert, ApplicationLogAction.Update))
                End Using
            End Using
        End Sub

#End Region

#End Region

    End Class

End Namespace
