Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Admin
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Data

Namespace FixedAssets
    ''' <summary>
    ''' Business object representing a property type record.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class PropertyType
        Inherits CalvefenBusinessBase(Of PropertyType)
        Implements ILockableObject



#Region " Business Methods "

        ''' <summary>
        ''' Id has a getter only; it is set through LoadProperty in create, in fetch and after the
        ''' merge procedure returns the key.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Code is required and at most 25 characters, and AddBusinessRules also checks it for
        ''' uniqueness against [fa].[PropertyType].
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        ''' <summary>
        ''' Gets or sets the Code value.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Required()> _
        <StringLength(25)> _
        Public Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_CodeProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Description is required and limited to 50 characters; it is also the value
        ''' ILockableObject.Description reports.
        ''' </summary>
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Gets or sets the Description value.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <Required()> _
        <StringLength(50)> _
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Active maps to the IsActive column. New objects start as True, and saving an existing
        ''' object with False runs the inactive check in DoInsertUpdate.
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

        ''' <summary>
        ''' The explicit ILockableObject members forward to the public Description and Id, so the
        ''' lock contract sees the same values the object shows.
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


        ''' <summary>
        ''' Adds no checks of its own; write permission is decided wholly by the base class.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean

            Return MyBase.CanWriteProperty(propertyName)

        End Function


        Protected Overrides Sub AddBusinessRules()

            ' Base rules are added first, then the duplicate-code rule. Its arguments name the
            ' table, the Code column compared and the PropertyTypeId key column.
            MyBase.AddBusinessRules()

            'Cannot save a duplicate property type.
            ValidationRules.AddRule(AddressOf Validation.CommonRules.NoDuplicatesAllowed, _
                                    New NoDuplicatesAllowedArgs(_CodeProperty, "[fa].[PropertyType]", "Code", "PropertyTypeId"))

        End Sub


#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The constructor is private, so instances come only from the data portal and the shared
        ''' factory methods.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Returns the property type with the specified Code. If the property type does not 
        ''' exist the DB, a DoesNotExistException is thrown.
        ''' </summary>
        ''' <param name="code">Property Type Code</param>
        ''' <returns></returns>
        ''' <exception cref="Calvefen.Vision.Platform.Core.Exception.DoesNotExistException">Property type does not exist</exception>
        Public Shared Function GetObject(ByVal code As String) As PropertyType
            ' A parameterized scalar query finds the key by code. A Nothing result leads to the
            ' throw below; a found key is then loaded as a full object through the general base
            ' GetObject.
            Dim id As Integer? = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "PropertyTypeId", "[fa].[PropertyType]", "Code"), "@Code", code)
            If id.HasValue Then
                Return CalvefenGeneralBusinessBase(Of PropertyType).GetObject(id.Value)

            Else
                Throw New DoesNotExistException(GetType(PropertyType))
            End If

        End Function

        Protected Overrides Sub DataPortal_Create()

            'Set the next Id number for new property types
            Me.LoadProperty(_IdProperty, Me.GetNextId())
            ' New property types start active. LoadProperty sets these defaults without running
            ' rules, and the base create runs only after both are set.
            Me.LoadProperty(_ActiveProperty, True)

            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Loads one row by PropertyTypeId, and an empty result throws, so a fetched object always
        ''' has a matching row. The audit columns (created and modified, by and on) are copied into
        ''' base-class fields alongside the registered properties.
        ''' </summary>
        Private Shadows Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of PropertyType, Integer))

            Using ctx As ConnectionManager(Of SqlClient.SqlConnection).ManagedConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * 
                             FROM {0} 
                             WHERE {1} = @Id", "[fa].[PropertyType]", "PropertyTypeId")

                    cmd.Parameters.AddWithValue("@Id", criteria.Value)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        With dr
                            If Not .Read Then
                                Throw New DoesNotExistException(GetType(PropertyType))
                            End If

                            Me.LoadProperty(_IdProperty, .GetInteger("PropertyTypeId"))
                            Me.LoadProperty(_CodeProperty, .GetString("Code"))
                            Me.LoadProperty(_DescriptionProperty, .GetString("Description"))
                            Me.LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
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
        ''' TransactionScope wraps the save in a System.Transactions transaction. Insert and update
        ''' both call the same merge procedure, which receives the current Id either way.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            Me.DoInsertUpdate()
        End Sub

        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            Me.DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' The application log entry is written first, then [fa].[deletePropertyType] is called
        ''' with the key; both run on the same connection inside the transaction scope.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of PropertyType, Integer))
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ApplicationLog.WriteEntry(criteria.Value, Me.GetType, ApplicationLogAction.Delete)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[deletePropertyType]"
                    With cmd
                        .Parameters.AddWithValue("@PropertyTypeId", criteria.Value)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Shared by insert and update. It runs the inactive check, calls [fa].[mergePropertyType],
        ''' then copies the key and timestamp the procedure returns back into the object and writes
        ''' a Create or Modify log entry.
        ''' </summary>
        Private Sub DoInsertUpdate()

            Using ctx As ConnectionManager(Of SqlClient.SqlConnection).ManagedConnection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                ' The inactive check runs only when an existing record is saved with Active False,
                ' and it runs before any write; new records and active saves skip it.
                If Not Me.IsNew AndAlso Not Active Then
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(PropertyType), Id, True)
                End If

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[mergePropertyType]"

                    With cmd

                        ' InputOutput sends the current Id (the GetNextId value for a new object)
                        ' and receives the key the procedure returns, which is loaded back after
                        ' ExecuteNonQuery. This local named Id hides the property, so Me.Id is
                        ' needed to reach the property.
                        Dim Id As SqlClient.SqlParameter = .Parameters.AddWithValue("@PropertyTypeId", Me.Id)
                        Id.Direction = ParameterDirection.InputOutput

                        ' Local clock time is sent, but the object keeps the value read back after
                        ' the call as its last-modified time.
                        Dim lastModifiedOn As SqlClient.SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", Now)
                        lastModifiedOn.Direction = ParameterDirection.InputOutput

                        With .Parameters
                            .AddWithValue("@Code", Me.Code)
                            .AddWithValue("@Description", Me.Description)
                            .AddWithValue("@IsActive", Me.Active)
                            ' The current principal's user name is sent, and the same name is
                            ' copied into _lastModifiedBy afterwards.
                            .AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                            .AddWithValue("@ApplicationKey", "APPLICATION_KEY_PLACEHOLDER")
                        End With

                        .ExecuteNonQuery()

                        ' DirectCast needs the procedure to return a non-null Int32 and a Date in
                        ' these parameters; a DBNull here would raise InvalidCastException.
                        Me.LoadProperty(_IdProperty, DirectCast(Id.Value, Int32))
                        _lastModifiedDateTime = DirectCast(lastModifiedOn.Value, Date)
                        _lastModifiedBy = Principal.CurrentPrincipal.UserName

                        ' Nothing in this method changes IsNew, so it still tells whether this
                        ' save was an insert; only then are the creation fields copied from the
                        ' modification values.
                        If Me.IsNew Then
                            _creationDateTime = _lastModifiedDateTime
                            _createdBy = _lastModifiedBy

                        End If

                        ' The log action uses the same IsNew test: Create for an insert, Modify
                        ' for an update.
                        ApplicationLog.WriteEntry(Me.Id, Me.GetType, If(Me.IsNew, ApplicationLogAction.Create, ApplicationLogAction.Modify))

                    End With
                End Using

            End Using

        End Sub

#End Region

    End Class
End Namespace
