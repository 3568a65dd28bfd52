' Manages the editable maintenance type record stored in [fa].[MaintenanceType] through the CSLA
' data portal: creation assigns a new Id and marks the record active, fetch loads one row by Id,
' and insert and update both call the same stored procedure. GetObject resolves a code to its Id
' first and then hands the Id on for the actual load. Code must be present, unique in the table
' and at most 25 characters long, and Description must be present and at most 50. Create, update
' and delete each write an application log entry, and creation and modification stamps are kept in
' inherited audit fields.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Exception
Imports Calvefen.Vision.Platform.Validation
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports System.Data.SqlClient

Namespace FixedAssets

#Region " MaintenanceType (Editable Root) "

    ''' <summary>
    ''' Represents a MaintenanceType object.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class MaintenanceType
        Inherits CalvefenBusinessBase(Of MaintenanceType)
        Implements ILockableObject

#Region " Business Methods "

        ''' <summary>
        ''' These are registered managed properties; values are read with GetProperty, and the data
        ''' access code writes them with LoadProperty, which does not run the rule checks that
        ''' SetProperty triggers.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' These attributes limit Code to a required value of at most 25 characters.
        ''' </summary>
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
        ''' lock code identifies the record the same way the rest of the class does.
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

        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            Return MyBase.CanWriteProperty(propertyName)
        End Function

#End Region

#Region " Validation Rules "

        Protected Overrides Sub AddBusinessRules()
            MyBase.AddBusinessRules()

            ' Adds a duplicate-code check; the arguments name the property being checked, the
            ' table and column to search, and MaintenanceTypeId as the key column of that table.
            ValidationRules.AddRule(Of Object, NoDuplicatesAllowedArgs)(AddressOf CommonRules.NoDuplicatesAllowed, New NoDuplicatesAllowedArgs(_CodeProperty, "[fa].[MaintenanceType]", "Code", "MaintenanceTypeId", Nothing), 0)
        End Sub

#End Region

#Region " Authorization Rules "

#End Region

#Region " Factory Methods "

        Private Sub New()
            ' Prevent direct creation of objects
        End Sub

        ''' <summary>
        ''' Returns a MaintenanceType from the database
        ''' </summary>
        ''' <param name="code">The code assigned to the MaintenanceType</param>
        ''' <returns>A MaintenanceType object</returns>
        Public Shared Function GetObject(ByVal code As String) As MaintenanceType
            ' A lookup by code costs two round trips: a scalar query to find the Id, then the full
            ' load by that Id.
            Dim ret As MaintenanceType

            Dim Id = ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                    WHERE {2} = @Code", "MaintenanceTypeId", "[fa].[MaintenanceType]", "Code"), "@Code", code)

            ' A code with no matching row yields an empty Integer?, which is reported as
            ' DoesNotExistException rather than passing a default Id on.
            If Id.HasValue Then
                ret = CalvefenGeneralBusinessBase(Of MaintenanceType).GetObject(Id.Value)
            Else
                Throw New DoesNotExistException(GetType(MaintenanceType))
            End If

            Return ret
        End Function

        Protected Overrides Sub DataPortal_Create()
            ' New objects get their Id from GetNextId up front and start out active; LoadProperty
            ' sets both without running rules, and only then does the base create run.
            LoadProperty(_IdProperty, GetNextId())
            LoadProperty(_ActiveProperty, True)
            MyBase.DataPortal_Create()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a MaintenanceType object from the database.
        ''' </summary>
        ''' <param name="criteria">The chld criteria.</param>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of MaintenanceType, Integer))

            ' Loads one row by MaintenanceTypeId into the managed properties and the inherited
            ' audit fields; a missing row throws DoesNotExistException instead of returning an
            ' empty object.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * 
                             FROM {0} 
                             WHERE {1} = @Id", "[fa].[MaintenanceType]", "MaintenanceTypeId")

                    cmd.Parameters.AddWithValue("@Id", criteria.Value)

                    Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With sdr
                            If .Read Then
                                LoadProperty(_IdProperty, .GetInteger("MaintenanceTypeId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                                _CreatedBy = .GetString("CreatedBy")
                                _CreationDateTime = .GetDateTime("CreatedOn")
                                _LastModifiedBy = .GetString("LastModifiedBy")
                                _LastModifiedDateTime = .GetDateTime("LastModifiedOn")
                            Else
                                Throw New DoesNotExistException(GetType(MaintenanceType))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' insert a MaintenanceType object in the database.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Insert()
            ' Insert and update both go through DoInsertUpdate, which sends the same parameters to
            ' the same stored procedure; the TransactionScope attribute makes enlisted database
            ' work commit or roll back as one unit.
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Updates in the database all changes made to the MaintenanceType object.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Protected Overrides Sub DataPortal_Update()
            DoInsertUpdate()
        End Sub

        ''' <summary>
        ''' Self deletes the MaintenanceType object from database.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)> _
        Private Shadows Sub DataPortal_Delete(ByVal criteria As SingleCriteria(Of MaintenanceType, Integer))
            ' The audit entry is written before the delete procedure is called, and both run while
            ' the method's transaction scope is open.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' audit the object deletion
                Admin.ApplicationLog.WriteEntry(criteria.Value, Me.GetType, Core.Enumerations.ApplicationLogAction.Delete)

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[deleteMaintenanceType]"

                    With cmd
                        .Parameters.AddWithValue("@MaintenanceTypeId", criteria.Value)
                        .ExecuteNonQuery()
                    End With
                End Using
            End Using
        End Sub

        Private Sub DoInsertUpdate()
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                ' Only an existing record being switched to inactive is checked for other objects
                ' that still use it; new records and active ones skip the check.
                If IsNew = False AndAlso Active = False Then
                    ' Check if the object is being used by other objects
                    ' before making it inactive
                    InactiveDeleteRule.CanMakeRecordInactive(GetType(MaintenanceType), Id, True)
                End If

                Using cmd As SqlClient.SqlCommand = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[fa].[mergeMaintenanceType]"

                    With cmd
                        ' The Id is sent as input-output so the procedure can hand back the key it
                        ' used, which is reloaded after execution; for a new record this replaces
                        ' the value from GetNextId.
                        Dim par As SqlParameter = .Parameters.AddWithValue("@MaintenanceTypeId", Id)
                        par.Direction = ParameterDirection.InputOutput

                        ' Last modification parameters
                        Dim lastModParam As SqlParameter = .Parameters.AddWithValue("@LastModifiedOn", Now)
                        ' LastModifiedOn is sent as the local current time and read back after
                        ' execution, so the object keeps whatever timestamp the procedure leaves
                        ' in the parameter.
                        lastModParam.Direction = ParameterDirection.InputOutput

                        With .Parameters
                            .AddWithValue("@Code", Code)
                            .AddWithValue("@Description", Description)
                            .AddWithValue("@IsActive", Active)

                            ' Last modification parameters
                            .AddWithValue("@LastModifiedBy", Security.Principal.CurrentPrincipal().UserName)
                            .AddWithValue("@ApplicationKey", "YOUR_APPLICATION_KEY")
                        End With

                        .ExecuteNonQuery()
                        ' The output values are copied back only after ExecuteNonQuery has
                        ' returned, and the current principal's user name becomes the last
                        ' modifier.
                        LoadProperty(_IdProperty, CType(par.Value, Integer))
                        _LastModifiedDateTime = CType(lastModParam.Value, Date)
                        _LastModifiedBy = Security.Principal.CurrentPrincipal().UserName
                        ' IsNew is still true here because the data portal marks the object old
                        ' only after DataPortal_Insert returns, so a new record copies the
                        ' modification stamp into its creation stamp.
                        If IsNew Then
                            _CreationDateTime = _LastModifiedDateTime
                            _CreatedBy = _LastModifiedBy
                        End If

                        ' The same flag picks the logged action: Create for a new record and
                        ' Update otherwise.
                        Admin.ApplicationLog.WriteEntry(Id, Me.GetType, If(IsNew, Core.Enumerations.ApplicationLogAction.Create, Core.Enumerations.ApplicationLogAction.Update))
                    End With
                End Using
            End Using
        End Sub

#End Region

    End Class

#End Region

End Namespace
